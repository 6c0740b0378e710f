Imports System.Globalization

Namespace Keirin

    ''' <summary>
    ''' keirin.jp URL building.
    ''' </summary>
    Public Module KeirinUrls

        Public Const DefaultBaseUrl As String = "https://keirin.jp"

        ''' <summary>この環境変数が設定されていれば、公式サイトの代わりにその origin を使う（検証用）。</summary>
        Public Const BaseUrlVariable As String = "BRISANIX_KEIRIN_SITE"

        ''' <summary>公式サイトの origin。優先度: 環境変数 → 既定値。</summary>
        Public ReadOnly Property BaseUrl As String
            Get
                Dim env = Environment.GetEnvironmentVariable(BaseUrlVariable)
                ' A variable that is set but blank is ignored. A trailing "/" is dropped, as every path
                ' below starts with one.
                If Not String.IsNullOrWhiteSpace(env) Then Return env.Trim().TrimEnd("/"c)
                Return DefaultBaseUrl
            End Get
        End Property

        ''' <summary>
        ''' These derive from BaseUrl on every read, so every URL built here follows the variable.
        ''' </summary>
        Public ReadOnly Property TopPage As String
            Get
                Return BaseUrl & "/pc/top"
            End Get
        End Property
        Public ReadOnly Property JsonApi As String
            Get
                Return BaseUrl & "/pc/json"
            End Get
        End Property
        Public ReadOnly Property RacePage As String
            Get
                Return BaseUrl & "/pc/racelive"
            End Get
        End Property
        Public ReadOnly Property StreamPageBase As String
            Get
                Return BaseUrl & "/pc/racestream"
            End Get
        End Property

        ''' <summary>
        ''' Live-stream page URL for a race. bkcd is the zero-padded 2-digit
        ''' broadcast code.
        ''' </summary>
        Public Function StreamPage(raceDate As Date, broadcastCode As Integer) As String
            ' Both parts use the invariant culture. "00" pads to at least two digits, so broadcast
            ' code 7 gives "07", and 123 stays "123".
            Return $"{StreamPageBase}?kday={raceDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture)}&" &
                   $"bkcd={broadcastCode.ToString("00", CultureInfo.InvariantCulture)}"
        End Function


        ''' <summary>
        ''' Venue list for a date. Each entry carries the encp session key
        ''' that keys every per-venue/race request.
        ''' </summary>
        Public Function VenuesUrl(raceDate As Date) As String
            ' Invariant culture keeps kday as Gregorian yyyyMMdd digits, whatever the current
            ' culture's calendar.
            Return $"{JsonApi}?type=JSJ057&kday={raceDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture)}"
        End Function

        ''' <summary>Venue header with the race list. venueKey is an encp value.</summary>
        Public Function VenueHeaderUrl(venueKey As String) As String
            ' EscapeDataString keeps characters such as '+', '/' or '=' in the key as data. A
            ' Nothing key throws ArgumentNullException.
            Return $"{JsonApi}?type=JSJ001&encp={Uri.EscapeDataString(venueKey)}"
        End Function

        Public Function VenueRacesUrl(venueKey As String) As String
            Return $"{JsonApi}?type=JSJ017&encp={Uri.EscapeDataString(venueKey)}"
        End Function

        Public Function RaceCardUrl(raceKey As String) As String
            Return $"{JsonApi}?type=JSJ006&encp={Uri.EscapeDataString(raceKey)}"
        End Function

        Public Function SoldBetTypesUrl(raceKey As String) As String
            Return $"{JsonApi}?type=JST015&mode=0&encp={Uri.EscapeDataString(raceKey)}"
        End Function


        ''' <summary>
        ''' One bet type's odds. kake takes the numeric BetType code, NOT the
        ''' lowercase route key.
        ''' </summary>
        Public Function OddsUrl(raceKey As String, bt As BrisaNix.Core.Models.BetType) As String

            Return $"{JsonApi}?type=JST011&kake={KeirinParsers.OddsKindNo(bt)}&mode=0&encp={Uri.EscapeDataString(raceKey)}"

        End Function

        Public Function RaceResultUrl(raceKey As String) As String

            Return $"{JsonApi}?type=JSJ012&encp={Uri.EscapeDataString(raceKey)}"

        End Function

        ''' <summary>
        ''' Racer photo. The folders are the first 2 and the first 4 chars of
        ''' the player code. Returns Nothing for a code shorter than 4 chars.
        ''' </summary>
        Public Function RacerPhotoUrl(playerCode As String) As String

            ' Nothing is treated as empty, so it returns Nothing instead of throwing.
            Dim code As String = If(playerCode, "")

            If code.Length < 4 Then

                Return Nothing

            End If

            ' Player code "123456" gives sen12/sen1234/123456_00.jpg. Only the file-name part is
            ' escaped.
            Return $"{BaseUrl}/pc/dfw/portal/picture/sen{code.Substring(0, 2)}/sen{code.Substring(0, 4)}/{Uri.EscapeDataString(code)}_00.jpg"

        End Function

    End Module

End Namespace
