' Time stays fixed until a caller assigns Now or calls Advance, which adds the span; negative
' spans move it backward.
Namespace Infrastructure

    ''' <summary>Deterministic IClock for tests and replay.</summary>
    Public NotInheritable Class ManualClock

        Implements IClock

        Public Property Now As Date Implements IClock.Now

        Public Sub New(now As Date)

            Me.Now = now

        End Sub

        Public Sub Advance(span As TimeSpan)

            Now = Now.Add(span)

        End Sub

    End Class

End Namespace
