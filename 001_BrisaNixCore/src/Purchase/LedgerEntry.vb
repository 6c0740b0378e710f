' Holds one ledger record of a bet order, with two derived flags that classify its Status for
' spending and voting checks.
Option Strict On
Option Explicit On

Imports BrisaNix.Core.Models

Namespace Purchase

    ''' <summary>台帳の1件。</summary>
    Public NotInheritable Class LedgerEntry
        Public Property OrderId As String = ""
        Public Property Fingerprint As String = ""
        Public Property Race As String = ""
        Public Property RaceName As String = ""
        Public Property BetType As BetType
        Public Property Combinations As List(Of String) = New List(Of String)()
        Public Property UnitYen As Integer
        Public Property TotalYen As Integer
        Public Property IsDryRun As Boolean
        Public Property Status As LedgerStatus
        Public Property Time As Date
        Public Property ReceiptNo As String = ""
        Public Property Message As String = ""

        ''' <summary>
        ''' True for every status except Failed and DryRun, so Prepared and Unknown entries count
        ''' toward money spent.
        ''' </summary>
        Public ReadOnly Property CountsAsSpent As Boolean
            Get
                Return Status <> LedgerStatus.Failed AndAlso Status <> LedgerStatus.DryRun
            End Get
        End Property

        ''' <summary>
        ''' Only Confirmed or Unknown qualify, so Prepared, Failed and DryRun entries are never
        ''' treated as possibly voted.
        ''' </summary>
        Public ReadOnly Property MayBeVoted As Boolean
            Get
                Return Status = LedgerStatus.Confirmed OrElse Status = LedgerStatus.Unknown
            End Get
        End Property
    End Class

End Namespace
