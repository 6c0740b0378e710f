Namespace Monitoring

    ''' <summary>
    ''' 注目の動いたオッズ（IG に一覧表示する変動）を測る基準。
    ''' 5分前比 / 開始時からの変化 / 前回更新からの変化 を選べる。
    ''' </summary>
    Public Enum TopMoverBasis
        ''' <summary>
        ''' FiveMinutes is the zero value, so it is the basis when none is set.
        ''' </summary>
        FiveMinutes
        SinceStart
        Previous
    End Enum

End Namespace
