Imports System.Globalization
Imports System.IO
Imports System.Text
Imports BrisaNix.Core.Infrastructure
Imports BrisaNix.Core.Models

Namespace Purchase

    ''' <summary>
    ''' 購入記録（台帳）。開催日ごとに1つの CSV（UTF-8 BOM付き）に追記し、読み返す。
    ''' 画面が毎秒読むので、読んだ内容は日ごとに覚えておく。
    ''' </summary>
    Public NotInheritable Class PurchaseLedger
        ''' <summary>
        ''' Handed to CsvUtil.AppendLine with each row. Read finds columns by these names, so a
        ''' column missing from a file reads as empty.
        ''' </summary>
        Private Const Header As String = "OrderId,Fingerprint,Race,RaceName,BetType,Combinations,UnitYen,TotalYen,IsDryRun,Status,Time,ReceiptNo,Message"
        ''' <summary>
        ''' Used both to write and to parse Time. A row whose time does not match this format keeps
        ''' the default Time.
        ''' </summary>
        Private Const TimeFormat As String = "yyyy-MM-dd HH:mm:ss"

        Private ReadOnly _directory As String
        ''' <summary>
        ''' Guards both _cache and the appends. Append re-enters it through Entries, which SyncLock
        ''' allows on the same thread.
        ''' </summary>
        Private ReadOnly _gate As New Object()
        ''' <summary>
        ''' Keyed by day.Date, so any time on the same day shares one entry. Nothing removes
        ''' entries, so a file changed outside Append is not re-read once its day is cached.
        ''' </summary>
        Private ReadOnly _cache As New Dictionary(Of Date, IReadOnlyList(Of LedgerEntry))

        Public Sub New(directory As String)
            _directory = directory
        End Sub

        ''' <summary>その開催日の記録ファイルの場所。</summary>
        Public Function FilePath(day As Date) As String
            ' The name uses yyyyMMdd with the invariant culture, so it ignores the time of day and
            ' does not depend on the current culture.
            Return Path.Combine(_directory, $"purchase-{day.ToString("yyyyMMdd", CultureInfo.InvariantCulture)}.csv")
        End Function

        ''' <summary>その開催日の記録（書いた順）。ファイルがなければ空。</summary>
        Public Function Entries(day As Date) As IReadOnlyList(Of LedgerEntry)
            SyncLock _gate
                Dim list As IReadOnlyList(Of LedgerEntry) = Nothing
                If Not _cache.TryGetValue(day.Date, list) Then
                    list = Read(FilePath(day))
                    _cache(day.Date) = list
                End If
                Return list
            End SyncLock
        End Function

        ''' <summary>その開催日のファイルへ1件追記する。</summary>
        Friend Sub Append(day As Date, entry As LedgerEntry)
            SyncLock _gate
                ' Loading first makes sure the cache holds the file's earlier rows. If the write
                ' throws, the cache is left as it was.
                Dim before = Entries(day)
                CsvUtil.AppendLine(FilePath(day), Header, CsvUtil.Line({
                    entry.OrderId, entry.Fingerprint, entry.Race, entry.RaceName, entry.BetType.ToString(),
                    String.Join(" ", entry.Combinations), entry.UnitYen.ToString(CultureInfo.InvariantCulture),
                    entry.TotalYen.ToString(CultureInfo.InvariantCulture), entry.IsDryRun.ToString(), entry.Status.ToString(),
                    entry.Time.ToString(TimeFormat, CultureInfo.InvariantCulture), entry.ReceiptNo, entry.Message}))
                ' A new list, so that a list already handed out never changes under its reader.
                _cache(day.Date) = before.Concat({entry}).ToList()
            End SyncLock
        End Sub

        ''' <summary>The file's rows, matched to the header by column name.</summary>
        Private Shared Function Read(file As String) As IReadOnlyList(Of LedgerEntry)
            Dim list As New List(Of LedgerEntry)
            ' A missing file gives an empty list. Otherwise the first parsed row is taken as the
            ' column names.
            If Not IO.File.Exists(file) Then Return list
            Dim rows = ParseCsv(IO.File.ReadAllText(file, Encoding.UTF8))
            If rows.Count = 0 Then Return list
            Dim names = rows(0)
            For Each row In rows.Skip(1)
                ' A missing column or a short row yields an empty string. The TryParse calls below
                ' then leave that property at its default.
                Dim field = Function(name As String)
                                Dim i = names.IndexOf(name)
                                Return If(i >= 0 AndAlso i < row.Count, row(i), "")
                            End Function
                Dim e As New LedgerEntry With {
                    .OrderId = field("OrderId"), .Fingerprint = field("Fingerprint"),
                    .Race = field("Race"), .RaceName = field("RaceName"),
                    .Combinations = field("Combinations").Split({" "c}, StringSplitOptions.RemoveEmptyEntries).ToList(),
                    .ReceiptNo = field("ReceiptNo"), .Message = field("Message")}
                Dim bt As BetType, status As LedgerStatus, n As Integer, flag As Boolean, time As Date
                ' A value that fails to parse leaves its property at the default. The row itself
                ' is still kept.
                If [Enum].TryParse(field("BetType"), bt) Then e.BetType = bt
                ' An unreadable status is read as Unknown, which counts as possibly voted.
                e.Status = If([Enum].TryParse(field("Status"), status), status, LedgerStatus.Unknown)
                If Integer.TryParse(field("UnitYen"), NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then e.UnitYen = n
                If Integer.TryParse(field("TotalYen"), NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then e.TotalYen = n
                If Boolean.TryParse(field("IsDryRun"), flag) Then e.IsDryRun = flag
                If Date.TryParseExact(field("Time"), TimeFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, time) Then e.Time = time
                list.Add(e)
            Next
            Return list
        End Function

        ''' <summary>CsvUtil の書き方（「"」で囲み、中の「"」は2つ重ねる。囲みの中は改行も可）を読む。</summary>
        Private Shared Function ParseCsv(text As String) As List(Of List(Of String))
            ' A quote switches the parser into quoted state, where commas and line breaks are kept
            ' as text and a doubled quote becomes one quote. For example, "a""b",c gives the cells
            ' a"b and c.
            Dim rows As New List(Of List(Of String))
            Dim row As New List(Of String)
            Dim cell As New StringBuilder()
            Dim quoted = False
            Dim i = 0
            While i < text.Length
                Dim c = text(i)
                If quoted Then
                    If c = """"c AndAlso i + 1 < text.Length AndAlso text(i + 1) = """"c Then
                        cell.Append(c)
                        i += 1
                    ElseIf c = """"c Then
                        quoted = False
                    Else
                        cell.Append(c)
                    End If
                ElseIf c = """"c Then
                    quoted = True
                ElseIf c = ","c Then
                    row.Add(cell.ToString())
                    cell.Clear()
                ElseIf c = ControlChars.Cr OrElse c = ControlChars.Lf Then
                    ' CR LF counts as a single line end. A lone CR or LF also ends a row.
                    If c = ControlChars.Cr AndAlso i + 1 < text.Length AndAlso text(i + 1) = ControlChars.Lf Then i += 1
                    row.Add(cell.ToString())
                    cell.Clear()
                    rows.Add(row)
                    row = New List(Of String)
                Else
                    cell.Append(c)
                End If
                i += 1
            End While
            ' A final row without a trailing line break is still kept, and a file that ends in a
            ' line break adds no empty row.
            If cell.Length > 0 OrElse row.Count > 0 Then
                row.Add(cell.ToString())
                rows.Add(row)
            End If
            Return rows
        End Function
    End Class

End Namespace
