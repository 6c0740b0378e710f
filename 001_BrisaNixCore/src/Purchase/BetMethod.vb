Namespace Purchase

    ''' <summary>
    ''' 投票サイトで指定する三連単の買い目方式。<c>Normal</c> は個別指定を 1 本ずつ入れる。
    ''' </summary>
    Public Enum BetMethod
        ''' <summary>
        ''' Normal is the zero value, so an unset method enters combinations one by one.
        ''' </summary>
        Normal
        Box
        Formation
        Wheel
    End Enum

End Namespace
