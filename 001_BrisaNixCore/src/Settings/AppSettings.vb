Imports System.IO
Imports BrisaNix.Core.Infrastructure
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Monitoring
Imports BrisaNix.Core.Purchase

Namespace Settings

    ''' <summary>アプリの設定（SettingsStore が JSON で保存・読み込みする）。</summary>
    Public NotInheritable Class AppSettings
        ''' <summary>
        ''' Each section starts with its defaults, so a section absent from the file keeps them; a
        ''' section written as null is repaired by SettingsStore.Load.
        ''' </summary>
        Public Property Monitor As New MonitorSettings
        Public Property Ui As New UiSettings
        Public Property Movers As New MoverSettings
        Public Property Purchase As New PurchaseSettings
        Public Property License As New LicenseSettings

        ''' <summary>ログ・取得データの保存先。</summary>
        Public Property LogDirectory As String = Path.Combine(AppPaths.SettingsDirectory, "Logs")

        ''' <summary>購入記録などの保存先。空なら既定の場所。</summary>
        Public Property DataDirectory As String = ""

        ''' <summary>
        ''' Derived from DataDirectory on every read and kept out of the saved JSON.
        ''' </summary>
        <System.Text.Json.Serialization.JsonIgnore>
        Public ReadOnly Property EffectiveDataDirectory As String
            Get
                ' A blank or whitespace-only DataDirectory falls back to the default data folder.
                Return If(String.IsNullOrWhiteSpace(DataDirectory), AppPaths.DefaultDataDirectory, DataDirectory)
            End Get
        End Property
    End Class

    ''' <summary>オッズ監視と通信の設定。</summary>
    Public NotInheritable Class MonitorSettings
        ''' <summary>監視する場コード。空ならすべての場。</summary>
        Public Property EnabledVenues As New HashSet(Of Integer)
        Public Property MaxConcurrentRequests As Integer = 2
        Public Property MinRequestIntervalMs As Integer = 500
        ''' <summary>取得した応答の見本を Raw フォルダに残す。</summary>
        Public Property SaveRawSamples As Boolean

        Public Function IsVenueEnabled(placeCode As Integer) As Boolean
            ' Nothing or an empty set lets every venue through; with {1, 5} only venues 1 and 5
            ' pass.
            Return EnabledVenues Is Nothing OrElse EnabledVenues.Count = 0 OrElse EnabledVenues.Contains(placeCode)
        End Function
    End Class

    ''' <summary>画面の状態。</summary>
    Public NotInheritable Class UiSettings
        ''' <summary>
        ''' Defaults to trifecta when the file has no value.
        ''' </summary>
        Public Property SelectedBetType As BetType = BetType.Trifecta
        ''' <summary>"X,Y,Width,Height"。空なら既定の位置。</summary>
        Public Property WindowBounds As String = ""
        Public Property Maximized As Boolean
        Public Property HideFinishedRaces As Boolean
        ''' <summary>
        ''' Defaults to on unless the file says otherwise.
        ''' </summary>
        Public Property AutoFollowNextRace As Boolean = True
        ''' <summary>
        ''' Defaults to on unless the file says otherwise.
        ''' </summary>
        Public Property AutoLive As Boolean = True
        Public Property LiveWide As Boolean
        ''' <summary>手動モードのライブの場コード（0 はなし）。</summary>
        Public Property LiveTopVenue As Integer
        Public Property LiveBottomVenue As Integer
        ''' <summary>起動時に投票サイトを開く。</summary>
        Public Property AutoOpenVoteSite As Boolean
    End Class

    ''' <summary>オッズ表の「急に下がった買い目」の条件。</summary>
    Public NotInheritable Class MoverSettings
        ''' <summary>
        ''' Defaults to 5 when the file has no value.
        ''' </summary>
        Public Property TopCount As Integer = 5
        Public Property TopBasis As TopMoverBasis = TopMoverBasis.FiveMinutes
        ''' <summary>これより高いオッズは対象外。</summary>
        Public Property MaxOdds As Double = 100
        ''' <summary>この割合（%）以上下がったものだけを対象にする。</summary>
        Public Property TopMinDropPct As Double = 5
    End Class

    ''' <summary>投票サイトでの購入の設定。</summary>
    Public NotInheritable Class PurchaseSettings
        ''' <summary>
        ''' The raw value as read from the file; callers go through CurrentMode to get a defined
        ''' mode.
        ''' </summary>
        Public Property Mode As VoteMode = VoteMode.PrepareOnly

        ''' <summary>いまの動作モード。ファイルに知らない値が書かれていれば、確認画面で止めるモード。</summary>
        Public Function CurrentMode() As VoteMode
            ' An integer the enum does not define, such as 99, yields PrepareOnly; Mode itself is
            ' left unchanged, so saving writes the same value back.
            Return If([Enum].IsDefined(GetType(VoteMode), Mode), Mode, VoteMode.PrepareOnly)
        End Function
    End Class

    ''' <summary>ライセンスの設定と、最後にサーバーが認めた内容。</summary>
    Public NotInheritable Class LicenseSettings
        ''' <summary>
        ''' Load turns a null key from the file into an empty string, so callers never see Nothing
        ''' here.
        ''' </summary>
        Public Property Key As String = ""
        ''' <summary>最後のサーバーの答えが使用を認めたか。オフラインのときはこの記録で判定する。</summary>
        Public Property Granted As Boolean
        ''' <summary>その答えがお試しの許可か。</summary>
        Public Property GrantedTrial As Boolean
        ''' <summary>その答えの有効期限。Nothing なら期限なし。</summary>
        Public Property GrantedExpires As Date?
    End Class

End Namespace
