Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports BrisaNix.Core.Infrastructure
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Settings

Namespace Purchase

    ''' <summary>
    ''' 買い目の束を確かめ（<see cref="CheckBatch"/>）、投票アシスタントに渡し、結果を台帳に記録する。
    ''' </summary>
    Public NotInheritable Class PurchaseService
        Private ReadOnly _settings As PurchaseSettings
        Private ReadOnly _ledger As PurchaseLedger
        Private ReadOnly _assistant As IBetAssistant
        Private ReadOnly _clock As IClock
        ''' <summary>
        ''' Counts the PrepareBatchAsync calls in progress. It is changed only through Interlocked
        ''' and read with Volatile.Read.
        ''' </summary>
        Private _busy As Integer

        ''' <summary>経過の知らせ（UI スレッド以外から届くことがある）。</summary>
        Public Event LogMessage As EventHandler(Of PurchaseLogEventArgs)

        Public Sub New(settings As PurchaseSettings, ledger As PurchaseLedger, assistant As IBetAssistant, clock As IClock)
            _settings = settings
            _ledger = ledger
            _assistant = assistant
            _clock = clock
        End Sub

        ''' <summary>いまの動作モード（設定を毎回読む）。</summary>
        Public ReadOnly Property Mode As VoteMode
            Get
                Return _settings.CurrentMode()
            End Get
        End Property

        ''' <summary>買い目を投票サイトに入れて記録している途中か。</summary>
        Public ReadOnly Property IsBusy As Boolean
            Get
                Return Volatile.Read(_busy) > 0
            End Get
        End Property

        ''' <summary>
        ''' 買い目の束を入れてよいか確かめる。何も変えないので毎秒呼んでよい。
        ''' </summary>
        ''' <param name="soldBetTypes">このレースで発売している券種。Nothing は「分からない」で、券種は確かめない。</param>
        Public Function CheckBatch(orders As IReadOnlyList(Of BetOrder), race As RaceInfo,
                                   Optional soldBetTypes As IReadOnlyList(Of BetType) = Nothing) As PurchaseCheck
            Dim reasons As New List(Of String)
            ' Empty orders return at once. Every later check adds its reason and continues, so all
            ' problems are reported together.
            If orders Is Nothing OrElse orders.Count = 0 Then
                reasons.Add("買い目がありません。")
                Return New PurchaseCheck(reasons)
            End If
            ' Without race information the deadline cannot be checked, but the remaining checks
            ' still run.
            If race Is Nothing Then
                reasons.Add("レースの情報がないため、締切を確かめられません。")
            Else
                If orders.Any(Function(o) o.Race <> race.Key) Then reasons.Add("別のレースの買い目が混ざっています。")
                Select Case race.Status
                    Case RaceSaleStatus.Cancelled : reasons.Add("このレースは中止になりました。")
                    Case RaceSaleStatus.BeforeSale : reasons.Add("このレースはまだ発売していません。")
                    Case RaceSaleStatus.Closed : reasons.Add($"締切を過ぎています（締切 {race.Deadline:HH:mm}）。")
                    ' A status other than the three above is checked against the injected clock.
                    ' The test is >=, so a deadline of 15:30 is refused from exactly 15:30:00.
                    Case Else
                        If _clock.Now >= race.Deadline Then reasons.Add($"締切を過ぎています（締切 {race.Deadline:HH:mm}）。")
                End Select
            End If
            If soldBetTypes IsNot Nothing Then
                ' Each unsold bet type is reported once, however many orders use it.
                For Each bt In orders.Select(Function(o) o.BetType).Distinct().Where(Function(b) Not soldBetTypes.Contains(b))
                    reasons.Add($"{BetTypeInfo.DisplayName(bt)}は、このレースでは発売していません。")
                Next
            End If
            For Each o In orders
                If Not BetSelection.IsValidUnit(o.UnitYen) Then _
                    reasons.Add($"1点の金額は100円単位で、{Voting.VoteCartScript.MaxUnits * 100:#,0}円までです（{o.UnitYen:#,0}円）。")
                For Each c In o.Combinations.Where(Function(x) Not PurchaseGuard.IsValidCombination(o.BetType, x))
                    reasons.Add($"買い目の形式が正しくありません（{BetTypeInfo.DisplayName(o.BetType)} {c}）。")
                Next
            Next
            ' Items span all orders and are keyed by display name and combination. The same
            ' combination at two unit prices therefore counts as a repeat.
            Dim items = orders.SelectMany(Function(o) o.Combinations.Select(Function(c) $"{BetTypeInfo.DisplayName(o.BetType)} {c}")).ToList()
            If items.Count > Voting.VoteCartScript.MaxItems Then _
                reasons.Add($"1回に入れられるのは {Voting.VoteCartScript.MaxItems}点 までです（{items.Count}点）。")
            ' The vote site's cart holds each combination once, so a repeat would make the cart check fail.
            Dim twice = items.GroupBy(Function(x) x).Where(Function(g) g.Count() > 1).Select(Function(g) g.Key).ToList()
            ' Only the first ten repeats are shown.
            If twice.Count > 0 Then reasons.Add($"同じ買い目が2度入っています: {String.Join("、", twice.Take(10))}")
            ' An order whose fingerprint matches an entry that was, or may have been, voted is refused.
            Dim voted = _ledger.Entries(orders(0).Race.RaceDate).Where(Function(e) e.MayBeVoted).Select(Function(e) e.Fingerprint).ToHashSet()
            ' The ledger is read for the first order's race date only. Orders for another race
            ' were already refused above.
            For Each o In orders.Where(Function(x) voted.Contains(Fingerprint(x)))
                reasons.Add($"同じ買い目は、もう一度は買いません（投票済みか、成立を確かめられなかった買い目です）: {o.Describe()}")
            Next
            Return New PurchaseCheck(reasons)
        End Function

        ''' <summary>
        ''' 確かめてから投票アシスタントに渡し、買い目ごとに1件を台帳に書く。書いた記録を返す。
        ''' 入れなかったときは空。例外は投げない。
        ''' </summary>
        ''' <param name="soldBetTypes"><see cref="CheckBatch"/> と同じ。</param>
        Public Async Function PrepareBatchAsync(orders As IReadOnlyList(Of BetOrder), race As RaceInfo, ct As CancellationToken,
                                                Optional soldBetTypes As IReadOnlyList(Of BetType) = Nothing) As Task(Of IReadOnlyList(Of LedgerEntry))
            ' Incremented before any check, so IsBusy stays true for the whole call. The Finally
            ' decrements it even after an early return.
            Interlocked.Increment(_busy)
            Try
                Dim check = CheckBatch(orders, race, soldBetTypes)
                Dim raceName = If(race Is Nothing, "", race.Key.DisplayName)
                ' A refused batch is logged and nothing is written to the ledger.
                If check.Reasons.Count > 0 Then
                    Log($"{raceName} 入れませんでした: {String.Join(" ", check.Reasons)}")
                    Return Array.Empty(Of LedgerEntry)()
                End If
                ' Mode is read once, so the log, the assistant call and every ledger entry agree
                ' even if the settings change meanwhile.
                Dim mode = Me.Mode
                Log($"{raceName} {orders.Count}件 {orders.Sum(Function(o) o.Combinations.Count)}点 {orders.Sum(Function(o) o.TotalYenLong):#,0}円を投票サイトに入れます（{ModeName(mode)}）。")
                Dim result As BetPrepareResult = Nothing
                Dim failure As String = Nothing
                ' Any exception from the assistant, including a cancellation through ct, becomes
                ' the failure message instead of escaping.
                Try
                    result = Await _assistant.PrepareAsync(orders, mode, ct)
                Catch ex As Exception
                    failure = ex.Message
                End Try
                If result Is Nothing Then
                    ' After a submit it is not known whether OK was pressed, so the batch counts as possibly voted.
                    result = New BetPrepareResult With {
                        .Status = If(mode = VoteMode.Submit, LedgerStatus.Unknown, LedgerStatus.Failed),
                        .Message = If(failure, "投票の結果が返りませんでした。")}
                End If
                Dim entries As New List(Of LedgerEntry)
                ' The assistant returns one result per batch, so every order gets its own entry
                ' with the same status, receipt number and message.
                For Each o In orders
                    Dim entry As New LedgerEntry With {
                        .OrderId = Guid.NewGuid().ToString("N"), .Fingerprint = Fingerprint(o),
                        .Race = o.Race.ToString(), .RaceName = o.Race.DisplayName, .BetType = o.BetType,
                        .Combinations = o.Combinations.ToList(), .UnitYen = o.UnitYen,
                        .TotalYen = CInt(Math.Min(o.TotalYenLong, Integer.MaxValue)),
                        .IsDryRun = mode = VoteMode.DryRun, .Status = result.Status, .Time = _clock.Now,
                        .ReceiptNo = If(result.ReceiptNo, ""), .Message = If(result.Message, "")}
                    entries.Add(entry)
                    ' An I/O or access error while writing is logged, and the entry is still
                    ' returned.
                    Try
                        _ledger.Append(o.Race.RaceDate, entry)
                    Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                        Log($"{raceName} 購入記録を書けませんでした（{_ledger.FilePath(o.Race.RaceDate)}）: {ex.Message}")
                    End Try
                Next
                Log($"{raceName} {StatusName(result.Status)}: {result.Message}" &
                    If(String.IsNullOrEmpty(result.ReceiptNo), "", $"（受付番号 {result.ReceiptNo}）"))
                Return entries
            Finally
                Interlocked.Decrement(_busy)
            End Try
        End Function

        ''' <summary>同じ買い目の印（レース・券種・1点の金額・組番の集まり）。</summary>
        Private Shared Function Fingerprint(o As BetOrder) As String
            ' Distinct and CombinationOrder make the text independent of the entry order and of
            ' repeats. The text is hashed with SHA-256 and written as 64 lowercase hex digits.
            Dim combos = o.Combinations.Distinct().OrderBy(Function(c) BetTypeInfo.CombinationOrder(c))
            Dim text = $"{o.Race}|{o.BetType}|{o.UnitYen.ToString(CultureInfo.InvariantCulture)}|{String.Join(" ", combos)}"
            Using sha = SHA256.Create()
                Return String.Concat(sha.ComputeHash(Encoding.UTF8.GetBytes(text)).Select(Function(b) b.ToString("x2")))
            End Using
        End Function

        Private Shared Function ModeName(mode As VoteMode) As String
            ' Any mode other than Submit or DryRun is described as stopping before the
            ' confirmation screen.
            Select Case mode
                Case VoteMode.Submit : Return "投票まで"
                Case VoteMode.DryRun : Return "動作確認"
                Case Else : Return "確認画面の手前まで"
            End Select
        End Function

        ''' <summary>台帳の状態の表示名（成立・要確認・動作確認・入力のみ・失敗）。</summary>
        Public Shared Function StatusName(status As LedgerStatus) As String
            Select Case status
                Case LedgerStatus.Confirmed : Return "成立"
                Case LedgerStatus.Unknown : Return "要確認"
                Case LedgerStatus.DryRun : Return "動作確認"
                Case LedgerStatus.Prepared : Return "入力のみ"
                Case LedgerStatus.Failed : Return "失敗"
                ' An unlisted status falls back to its enum name.
                Case Else : Return status.ToString()
            End Select
        End Function

        Private Sub Log(message As String)
            ' Handlers run synchronously inside Log, so a slow handler delays the purchase flow.
            ' The message is trimmed first.
            RaiseEvent LogMessage(Me, New PurchaseLogEventArgs(message.Trim()))
        End Sub
    End Class

    ''' <summary><see cref="PurchaseService.CheckBatch"/> の結果。</summary>
    Public NotInheritable Class PurchaseCheck
        Public Sub New(reasons As IReadOnlyList(Of String))
            ' Keeps the list as given. CheckBatch passes a new list on each call.
            Me.Reasons = reasons
        End Sub

        ''' <summary>入れられない理由。空なら入れてよい。</summary>
        Public ReadOnly Property Reasons As IReadOnlyList(Of String)
    End Class

    ''' <summary><see cref="PurchaseService.LogMessage"/> の知らせ。</summary>
    Public NotInheritable Class PurchaseLogEventArgs
        Inherits EventArgs

        Public Sub New(message As String)
            Me.Message = message
        End Sub

        Public ReadOnly Property Message As String
    End Class

End Namespace
