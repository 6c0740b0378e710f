Imports System.Text.Json

Namespace Licensing
    ''' <summary>ライセンスサーバーの答え（JSON: allowed, message, trial, expires）。</summary>
    Public NotInheritable Class LicenseResponse
        ''' <summary>使用を認めるか。</summary>
        Public Property Allowed As Boolean
        ''' <summary>サーバーからの説明。</summary>
        Public Property Message As String = ""
        ''' <summary>お試しの許可か。</summary>
        Public Property Trial As Boolean
        ''' <summary>有効期限（"yyyy-MM-dd"）。Nothing なら期限なし。</summary>
        Public Property Expires As Date?

        ''' <summary>
        ''' Case-insensitive matching lets "allowed" in the JSON bind to Allowed; one shared options
        ''' instance is reused for every parse.
        ''' </summary>
        Private Shared ReadOnly Options As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}

        ''' <summary>JSON を読む。JSON でない・null のときは JsonException。</summary>
        Public Shared Function Parse(json As String) As LicenseResponse
            ' Deserialize yields Nothing for the JSON literal null and throws JsonException for
            ' text that is not JSON or does not fit the property types.
            Dim r = JsonSerializer.Deserialize(Of LicenseResponse)(json, Options)
            If r Is Nothing Then Throw New JsonException("ライセンスサーバーの答えが空です。")
            ' An explicit "message": null overrides the "" initializer, so it is reset here to
            ' keep Message non-null for the empty check in Decide.
            r.Message = If(r.Message, "")
            Return r
        End Function
    End Class
End Namespace
