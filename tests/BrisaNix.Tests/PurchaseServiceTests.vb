Imports System.IO
Imports System.Threading
Imports BrisaNix.Core.Infrastructure
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Purchase
Imports BrisaNix.Core.Settings

Public Class PurchaseServiceTests
    Implements IDisposable

    Private Shared ReadOnly Day As New Date(2025, 3, 1)
    Private Shared ReadOnly Key As New RaceKey(Day, 22, 5)
    ''' <summary>
    ''' A fresh folder per test instance keeps each test's ledger files apart, and Dispose deletes
    ''' it afterwards.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "brisanix-purchase-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The clock stands at 10:00 on Day, half an hour before OpenRace's deadline, so orders fall
    ''' inside the sale window until a test moves the deadline.
    ''' </summary>
    Private ReadOnly _clock As New ManualClock(Day.AddHours(10))

    Private Function OpenRace() As RaceInfo
        ' A new RaceInfo on each call, so a test can change its deadline or status without
        ' affecting other checks.
        Return New RaceInfo With {.Key = Key, .Deadline = Day.AddHours(10.5), .Status = RaceSaleStatus.OnSale}
    End Function

    Private Shared Function Order(bt As BetType, unitYen As Integer, ParamArray combos As String()) As BetOrder
        Return New BetOrder With {.Race = Key, .BetType = bt, .UnitYen = unitYen, .Combinations = combos.ToList()}
    End Function

    ''' <summary>Answers with a set status (or throws) and counts its calls.</summary>
    Private NotInheritable Class FakeAssistant
        Implements IBetAssistant
        ''' <summary>
        ''' Returned on every call unless Message is "throw".
        ''' </summary>
        Public Status As LedgerStatus
        Public Message As String = ""
        Public Calls As Integer
        Public Function PrepareAsync(orders As IReadOnlyList(Of BetOrder), mode As VoteMode, ct As CancellationToken) As Task(Of BetPrepareResult) Implements IBetAssistant.PrepareAsync
            Calls += 1
            ' The exception text is what the service is expected to record as the entry's message.
            If Message = "throw" Then Throw New InvalidOperationException("画面が応答しません")
            Return Task.FromResult(New BetPrepareResult With {.Status = Status, .Message = Message, .ReceiptNo = "R1"})
        End Function
    End Class

    <Fact>
    Public Async Function BatchIsRecordedThroughRecordOnlyAssistantAndReadBack() As Task
        Dim ledger As New PurchaseLedger(_dir)
        ' RecordOnlyAssistant answers without voting, so entries come back Prepared with its fixed
        ' message.
        Dim service As New PurchaseService(New PurchaseSettings(), ledger, New RecordOnlyAssistant(), _clock)
        Dim logs As New List(Of String)
        AddHandler service.LogMessage, Sub(s, e) logs.Add(e.Message)
        Dim orders = {Order(BetType.Trifecta, 100, "1-2-3", "1-3-2"), Order(BetType.Quinella, 500, "1=2")}

        Dim entries = Await service.PrepareBatchAsync(orders, OpenRace(), CancellationToken.None, Nothing)

        Assert.Equal(2, entries.Count)
        Assert.False(service.IsBusy)
        ' One log message per order in the batch.
        Assert.Equal(2, logs.Count)
        ' A second ledger on the same folder reads the file, so this shows the entries were
        ' written out and not only held in memory.
        Dim back = New PurchaseLedger(_dir).Entries(Day)
        Assert.Equal(entries.Select(Function(e) e.OrderId), back.Select(Function(e) e.OrderId))
        Assert.Equal("20250301-22-05", back(0).Race)
        Assert.Equal({"1-2-3", "1-3-2"}, back(0).Combinations)
        ' TotalYen is unit times combinations: 100 yen × 2 = 200; Time is the clock's Now.
        Assert.Equal((BetType.Trifecta, 100, 200, LedgerStatus.Prepared, _clock.Now, "記録のみ（投票はしていません）"),
                     (back(0).BetType, back(0).UnitYen, back(0).TotalYen, back(0).Status, back(0).Time, back(0).Message))
        ' 500 yen × 1 combination = 500.
        Assert.Equal((BetType.Quinella, 500), (back(1).BetType, back(1).TotalYen))
        Assert.Equal(entries(1).Fingerprint, back(1).Fingerprint)
        ' Entries for a day returns the same list object on repeat calls.
        Assert.Same(ledger.Entries(Day), ledger.Entries(Day))
        ' Only entered, not voted: the same orders may go in again.
        Assert.Empty(service.CheckBatch(orders, OpenRace()).Reasons)
    End Function

    <Fact>
    Public Async Function CheckBatchRefusesWhatCannotGoIn() As Task
        ' Unknown means the vote may have gone through, which later blocks the same order.
        Dim assistant As New FakeAssistant With {.Status = LedgerStatus.Unknown}
        Dim service As New PurchaseService(New PurchaseSettings(), New PurchaseLedger(_dir), assistant, _clock)
        Dim ok = Order(BetType.Trifecta, 100, "1-2-3")
        ' Runs CheckBatch and passes if any reason contains the given text; on failure the message
        ' lists every reason.
        Dim refused = Sub(orders As BetOrder(), race As RaceInfo, sold As BetType(), part As String)
                          Dim reasons = service.CheckBatch(orders, race, sold).Reasons
                          Assert.True(reasons.Any(Function(r) r.Contains(part)), $"{part} not in: {String.Join(" / ", reasons)}")
                      End Sub
        Assert.Empty(service.CheckBatch({ok}, OpenRace()).Reasons)
        refused({}, OpenRace(), Nothing, "買い目がありません")
        ' Without race info the deadline can't be checked, so the batch is refused.
        refused({ok}, Nothing, Nothing, "締切を確かめられません")
        ' Every order must be for the same race as the RaceInfo; this one mixes in race 6.
        refused({ok, New BetOrder With {.Race = New RaceKey(Day, 22, 6), .BetType = BetType.Trio, .UnitYen = 100, .Combinations = {"1=2=3"}.ToList()}},
                OpenRace(), Nothing, "別のレース")
        Dim late = OpenRace()
        ' A deadline equal to Now already counts as past, and the reason shows the deadline time.
        late.Deadline = _clock.Now
        refused({ok}, late, Nothing, "締切を過ぎています（締切 10:00）")
        Dim cancelled = OpenRace()
        cancelled.Status = RaceSaleStatus.Cancelled
        refused({ok}, cancelled, Nothing, "中止")
        ' The sold list holds only Trio, so a Trifecta order is refused.
        refused({ok}, OpenRace(), {BetType.Trio}, "3連単は、このレースでは発売していません")
        ' Trio combinations must be written in ascending order; 2=1=3 is refused rather than
        ' reordered.
        refused({Order(BetType.Trio, 100, "2=1=3")}, OpenRace(), Nothing, "形式が正しくありません（3連複 2=1=3）")
        ' 150 is not a multiple of 100.
        refused({Order(BetType.Trio, 150, "1=2=3")}, OpenRace(), Nothing, "100円単位")
        ' The same type and combination twice in one batch is refused even when the unit amounts
        ' differ.
        refused({ok, Order(BetType.Trifecta, 200, "1-2-3")}, OpenRace(), Nothing, "2度入っています: 3連単 1-2-3")
        Dim every = New BetSelection With {.BetType = BetType.Trifecta, .Method = BetMethod.Box, .BoxCars = Enumerable.Range(1, 9).ToList()}
        ' A 9-car Trifecta box is 9 × 8 × 7 = 504 combinations; two such orders make 1008, above
        ' the 999 limit.
        Dim big = every.ToOrders(Key, 100, "").Concat(every.ToOrders(Key, 200, "")).ToArray()
        refused(big, OpenRace(), Nothing, "999点 まで")

        ' An outcome that may have been voted blocks the same order, and only that order.
        Dim refusedBatch = Await service.PrepareBatchAsync({ok}, late, CancellationToken.None)
        Assert.Empty(refusedBatch)
        Assert.Equal(0, assistant.Calls)
        ' This one goes through and is recorded with the assistant's Unknown status.
        Assert.Single(Await service.PrepareBatchAsync({ok}, OpenRace(), CancellationToken.None))
        refused({ok}, OpenRace(), Nothing, "もう一度は買いません")
        ' PrepareBatchAsync applies the same block, so the call count stays at 1.
        Assert.Empty(Await service.PrepareBatchAsync({ok}, OpenRace(), CancellationToken.None))
        Assert.Equal(1, assistant.Calls)
        ' Only the same unit amount is blocked: the same combination at 200 yen passes.
        Assert.Empty(service.CheckBatch({Order(BetType.Trifecta, 200, "1-2-3")}, OpenRace()).Reasons)
        ' A failed outcome does not block.
        assistant.Status = LedgerStatus.Failed
        Dim other = Order(BetType.Exacta, 100, "1-2")
        ' A Failed entry leaves later checks of the same order free.
        Assert.Equal(LedgerStatus.Failed, (Await service.PrepareBatchAsync({other}, OpenRace(), CancellationToken.None))(0).Status)
        Assert.Empty(service.CheckBatch({other}, OpenRace()).Reasons)
    End Function

    <Fact>
    Public Async Function AFailingAssistantIsRecordedNotThrown() As Task
        Dim assistant As New FakeAssistant With {.Message = "throw"}
        ' The service reads Mode on each batch, so changing it below takes effect on the same
        ' service.
        Dim settings As New PurchaseSettings With {.Mode = VoteMode.Submit}
        Dim service As New PurchaseService(settings, New PurchaseLedger(_dir), assistant, _clock)
        ' After a submit the outcome is unclear, so it counts as possibly voted.
        Dim entry = (Await service.PrepareBatchAsync({Order(BetType.Wide, 100, "1=2")}, OpenRace(), CancellationToken.None))(0)
        Assert.Equal((LedgerStatus.Unknown, "画面が応答しません"), (entry.Status, entry.Message))
        settings.Mode = VoteMode.PrepareOnly
        ' In PrepareOnly mode the same throw is recorded as Failed.
        entry = (Await service.PrepareBatchAsync({Order(BetType.Wide, 100, "1=3")}, OpenRace(), CancellationToken.None))(0)
        Assert.Equal(LedgerStatus.Failed, entry.Status)
        ' Commas, quotes and line breaks in a message survive the file.
        assistant.Message = "入りません, ""理由""" & Environment.NewLine & "2行目"
        settings.Mode = VoteMode.DryRun
        ' DryRun entries should come back with IsDryRun set and the assistant's receipt number.
        Await service.PrepareBatchAsync({Order(BetType.Wide, 100, "2=3")}, OpenRace(), CancellationToken.None)
        Dim back = New PurchaseLedger(_dir).Entries(Day)
        Assert.Equal(3, back.Count)
        Assert.Equal((assistant.Message, True, "R1"), (back(2).Message, back(2).IsDryRun, back(2).ReceiptNo))
        ' The first entry's Unknown status survives the reload.
        Assert.Equal(LedgerStatus.Unknown, back(0).Status)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes the ledger files written inside.
        If Directory.Exists(_dir) Then Directory.Delete(_dir, True)
    End Sub
End Class
