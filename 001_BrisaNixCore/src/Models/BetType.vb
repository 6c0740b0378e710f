' Lists the kinds a ticket can be bought as, including bracket bets.
Namespace Models

    ''' <summary>
    ''' 車券の種別。
    ''' </summary>
    Public Enum BetType
        Trifecta
        Trio
        Exacta
        Quinella
        Wide
        BracketExacta
        BracketQuinella
    End Enum

End Namespace
