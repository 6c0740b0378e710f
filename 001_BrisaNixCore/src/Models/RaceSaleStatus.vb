' Ticket sale state of a race as read from the odds list.
Namespace Models

    ''' <summary>
    ''' オッズ一覧に読み取れたレースの販売状況。
    ''' </summary>
    Public Enum RaceSaleStatus
        Unknown
        BeforeSale
        OnSale
        Closed
        Cancelled
    End Enum

End Namespace
