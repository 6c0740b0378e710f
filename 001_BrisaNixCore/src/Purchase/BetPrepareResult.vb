' Carries the outcome of PrepareAsync; Status starts as Failed, so Success stays False until a
' caller sets another status.
Option Strict On
Option Explicit On

Namespace Purchase

    ''' <summary>IBetAssistant.PrepareAsync の結果。</summary>
    Public NotInheritable Class BetPrepareResult
        Public Property Status As LedgerStatus = LedgerStatus.Failed
        Public Property TotalYen As Integer
        Public Property ReceiptNo As String = ""
        Public Property Message As String = ""
        Public ReadOnly Property Success As Boolean
            Get
                ' Any status other than Failed counts as success.
                Return Status <> LedgerStatus.Failed
            End Get
        End Property
    End Class

End Namespace
