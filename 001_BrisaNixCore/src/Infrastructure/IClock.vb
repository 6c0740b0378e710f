Namespace Infrastructure

    ''' <summary>
    ''' Trading-session time source. Every trigger, session clock, fire-time
    ''' stamp, and audit row reads from it - never Date.Now.
    ''' </summary>
    Public Interface IClock

        ''' <summary>Current JST wall-clock (Kind=Unspecified).</summary>
        ReadOnly Property Now As Date

    End Interface

End Namespace
