Imports System.Text.Json

Namespace Updates
    ''' <summary>更新マニフェスト（config.json）の内容。</summary>
    Public NotInheritable Class UpdateManifest
        ''' <summary>最新版のバージョン（"1.2.3"）。</summary>
        Public Property Version As String = ""
        ''' <summary>自動更新できる最も古いバージョン。空なら制限なし。</summary>
        Public Property MinVersion As String = ""
        ''' <summary>更新 zip の URL。</summary>
        Public Property UpdateZipUrl As String = ""
        ''' <summary>更新 zip の SHA-256（16進）。</summary>
        Public Property UpdateZipSha256 As String = ""

        ''' <summary>
        ''' Case-insensitive matching lets JSON keys such as "version" or "updateZipUrl" fill these
        ''' PascalCase properties. The instance is shared, so every Parse call reuses the same
        ''' options.
        ''' </summary>
        Private Shared ReadOnly Options As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}

        ''' <summary>JSON を読む。JSON でなければ JsonException、空のオブジェクトでなければ項目は空文字。</summary>
        Public Shared Function Parse(json As String) As UpdateManifest
            ' Deserialize returns Nothing when the document is the JSON literal null, and the next
            ' line turns that into a JsonException.
            Dim m = JsonSerializer.Deserialize(Of UpdateManifest)(json, Options)
            If m Is Nothing Then Throw New JsonException("更新マニフェストが空です。")
            ' A key that is present with a null value overwrites the "" default with Nothing, so
            ' these lines restore "" and callers never see Nothing. A missing key keeps its ""
            ' initializer.
            m.Version = If(m.Version, "")
            m.MinVersion = If(m.MinVersion, "")
            m.UpdateZipUrl = If(m.UpdateZipUrl, "")
            m.UpdateZipSha256 = If(m.UpdateZipSha256, "")
            Return m
        End Function
    End Class
End Namespace
