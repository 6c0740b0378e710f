Namespace Updates
    ''' <summary>
    ''' アプリのバージョン番号（[System.Version] = major.minor.build.revision）を
    ''' 比較・表示するためのユーティリティ。
    '''
    ''' <para>
    ''' 比較は [System.Version] に任せる。<see cref="Normalize"/> を通すと省略された
    ''' Build/Revision に 0 が補われるため、"0.1.2" と "0.1.2.0" は同じ値として比較される。
    ''' 不正な文字列かどうかは [Parse] が Nothing を返すかで判定できる。
    ''' </para>
    ''' </summary>
    Public NotInheritable Class AppVersion
        Private Sub New()
        End Sub

        ''' <summary>
        ''' [v] の Build/Revision が負の値（省略）の場合に 0 を補う。
        ''' 比較したいときや表示を同じ形に揃えたいときに使う。
        ''' </summary>
        Public Shared Function Normalize(v As Version) As Version
            If v Is Nothing Then Return Nothing
            Dim b = Math.Max(0, v.Build)
            Dim r = Math.Max(0, v.Revision)
            Return New Version(v.Major, v.Minor, b, r)
        End Function

        ''' <summary>
        ''' "0.1.2.3" のような入力を [Version] に変える。
        ''' <para>
        ''' 結果は <see cref="Normalize"/> 済み（省略された Build/Revision は 0）。
        ''' 空文字や不正な文字列の場合は Nothing を返す。
        ''' </para>
        ''' </summary>
        Public Shared Function Parse(text As String) As Version
            Dim v As Version = Nothing
            ' The text is trimmed before parsing, so surrounding spaces are accepted. Empty,
            ' whitespace-only or malformed input returns Nothing instead of throwing.
            If String.IsNullOrWhiteSpace(text) OrElse Not Version.TryParse(text.Trim(), v) Then Return Nothing
            Return Normalize(v)
        End Function

        ''' <summary>
        ''' ユーザー向け表示文字列: Revision == 0 なら "m.n.b"、それ以外は "m.n.b.r"。
        ''' Build/Revision が負（省略された）場合は 0 として扱う。
        ''' </summary>
        Public Shared Function ToDisplay(v As Version) As String
            Dim n = Normalize(v)
            If n Is Nothing Then Return ""
            If n.Revision = 0 Then
                Return String.Format("{0}.{1}.{2}", n.Major, n.Minor, n.Build)
            End If
            Return n.ToString()
        End Function
    End Class
End Namespace
