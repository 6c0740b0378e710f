Namespace Updates
    ''' <summary>更新 zip の検証と適用。</summary>
    Public NotInheritable Class UpdateInstaller
        Private Sub New()
        End Sub

        ''' <summary>64桁の16進（SHA-256 の表記）か。</summary>
        Public Shared Function IsSha256Hex(text As String) As Boolean
            Return text IsNot Nothing AndAlso text.Length = 64 AndAlso
                   text.All(Function(c) (c >= "0"c AndAlso c <= "9"c) OrElse (c >= "a"c AndAlso c <= "f"c) OrElse (c >= "A"c AndAlso c <= "F"c))
        End Function
    End Class
End Namespace
