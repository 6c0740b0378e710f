' Plain data holders for a betting cart read-out: CartItem is one bet, CartGroup bundles
' combinations by date, venue, race and bet type, and CartScriptResult carries the groups with
' page state, counts and totals. ItemCount and ListYen are recomputed from Groups on each read, so
' they always follow the current list contents.
Namespace Voting
    ''' <summary>
    ''' 買い目（カート）1 件。
    ''' </summary>
    Public NotInheritable Class CartItem
        Public Property BetType As Models.BetType
        ''' <summary>例: "1-2" / "123"（車番の連結）。</summary>
        Public Property Combination As String = ""
        ''' <summary>100円単位の数量。</summary>
        Public Property Units As Integer
        Public Property Odds As String = ""
        Public Property OddsMax As String = ""

        ''' <summary>車券種 → サイト内部の番号。</summary>
        Public ReadOnly Property SiteBetType As String
            Get
                ' The bet type is mapped through KeirinParsers.OddsKindNo and formatted with the
                ' invariant culture so the number text does not depend on the thread culture.
                Return Keirin.KeirinParsers.OddsKindNo(BetType).ToString(System.Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property

        ''' <summary>車番のみ（"1"～"9" 以外を除去）。</summary>
        Public ReadOnly Property Digits As String
            Get
                ' Separators and zeros are dropped, so "1-2" becomes "12" and "1=2-3" becomes
                ' "123".
                Return New String(Combination.Where(Function(c) c >= "1"c AndAlso c <= "9"c).ToArray())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' 開催日・場番号・R番号・車券種で束ねた投票対象のグループ。
    ''' </summary>
    Public NotInheritable Class CartGroup
        Public Property RaceDate As String = ""
        Public Property PlaceCode As Integer
        Public Property RaceNo As Integer
        ''' <summary>サイト内部の車券種番号文字列。</summary>
        Public Property SiteBetType As String = ""
        Public Property State As String = ""
        ''' <summary>
        ''' Each entry pairs a combination with its quantity in 100-yen units, matching
        ''' CartItem.Units.
        ''' </summary>
        Public Property Items As New List(Of (Combination As String, Units As Integer))
    End Class

    ''' <summary>
    ''' カート読み取りの結果。
    ''' </summary>
    Public NotInheritable Class CartScriptResult
        Public Property State As CartScriptState
        ''' <summary>開催ページから推定した (開催日, 場番号, R番号)。</summary>
        Public Property PageRace As (RaceDate As String, PlaceCode As Integer, RaceNo As Integer)?
        Public Property Groups As New List(Of CartGroup)
        ''' <summary>件数(レース数)。</summary>
        Public Property DraftCount As Integer
        Public Property ConfirmShown As Boolean
        ''' <summary>合計金額(円)。</summary>
        Public Property TotalYen As Integer?
        Public Property Errors As String = ""
        Public Property Message As String = ""
        ''' <summary>デバッグ/診断用の生出力。</summary>
        Public Property Raw As String = ""
        ''' <summary>全グループの買い目件数合計。</summary>
        Public ReadOnly Property ItemCount As Integer
            Get
                ' Counts combinations across every group; an empty Groups list gives 0.
                Return Groups.Sum(Function(g) g.Items.Count)
            End Get
        End Property

        ''' <summary>全買い目の数量（100円単位）から算出した合計金額(円)。</summary>
        Public ReadOnly Property ListYen As Long
            Get
                ' Units are widened to Long before multiplying by 100 so large totals do not
                ' overflow Integer; groups holding 3 and 5 units give 800 yen. This is derived
                ' separately from TotalYen.
                Return Groups.Sum(Function(g) g.Items.Sum(Function(i) CLng(i.Units) * 100L))
            End Get
        End Property
    End Class
End Namespace
