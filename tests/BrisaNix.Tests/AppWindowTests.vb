Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Text.Json
Imports System.Threading
Imports System.Windows.Forms
Imports BrisaNix.App
Imports BrisaNix.Core.Infrastructure
Imports BrisaNix.Core.Keirin
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Monitoring
Imports BrisaNix.Core.Purchase
Imports BrisaNix.Core.Results
Imports BrisaNix.Core.Settings
Imports BrisaNix.Core.Updates
Imports BrisaNix.Core.Voting

''' <summary>Driving the windows: private fields and handlers, and a pumped UI thread.</summary>
Friend Module Ui
    ''' <summary>
    ''' These flags reach private and protected instance members only, which is what Field and
    ''' CallPrivate use. Static members are not found with them.
    ''' </summary>
    Private Const Hidden As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    ''' <summary>
    ''' Reads an instance field by name and casts it to T. If no such field exists on the object's
    ''' runtime type, GetField returns Nothing and the call ends in a NullReferenceException.
    ''' </summary>
    Function Field(Of T)(obj As Object, name As String) As T
        Return CType(obj.GetType().GetField(name, Hidden).GetValue(obj), T)
    End Function

    ''' <summary>
    ''' Invokes a non-public instance method with the given arguments. GetMethod without parameter
    ''' types needs the name to match one method only, or it throws AmbiguousMatchException.
    ''' </summary>
    Function CallPrivate(obj As Object, name As String, ParamArray args As Object()) As Object
        Return obj.GetType().GetMethod(name, Hidden).Invoke(obj, args)
    End Function

    ''' <summary>
    ''' The UI thread's context for awaits, run by WaitUntil. Mono's WindowsFormsSynchronizationContext posts
    ''' to the thread that first touched it, seldom the test's own, and each new control installs it.
    ''' </summary>
    NotInheritable Class PumpedContext
        Inherits SynchronizationContext
        ''' <summary>
        ''' Continuations posted by awaits wait here until Run is called on the pumping thread, so
        ''' they all run on that thread.
        ''' </summary>
        Private ReadOnly _queue As New Collections.Concurrent.ConcurrentQueue(Of Action)

        ''' <summary>
        ''' Post only queues. Send is not overridden, so it runs the callback at once as the base
        ''' class does.
        ''' </summary>
        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            _queue.Enqueue(Sub() d(state))
        End Sub

        ''' <summary>
        ''' Keeps dequeuing until the queue is empty, so callbacks queued by the callbacks it runs
        ''' also run in the same pass.
        ''' </summary>
        Sub Run()
            Dim item As Action = Nothing
            While _queue.TryDequeue(item)
                item()
            End While
        End Sub
    End Class

    ''' <summary>Pumps the UI thread until the condition holds or the time is up.</summary>
    Function WaitUntil(condition As Func(Of Boolean), Optional seconds As Double = 10) As Boolean
        ' The time limit is taken in UTC, so a change of local clock does not stretch or cut it.
        Dim until = Date.UtcNow.AddSeconds(seconds)
        Do
            ' Window messages such as clicks, timer ticks and closes are handled first, then the
            ' posted continuations.
            Application.DoEvents()
            ' Only a PumpedContext is drained. Under any other context this step does nothing and
            ' awaits depend on that context.
            TryCast(SynchronizationContext.Current, PumpedContext)?.Run()
            If condition() Then Return True
            ' Sleeping 10 ms between passes keeps the loop from spinning. The condition is tried
            ' once more after time runs out, so a condition that turns true during the last sleep
            ' still counts.
            Thread.Sleep(10)
        Loop While Date.UtcNow < until
        Return condition()
    End Function

    ''' <summary>
    ''' Walks the control tree depth first, each control before its own children. It returns every
    ''' descendant of type T but never root itself.
    ''' </summary>
    Function All(Of T As Control)(root As Control) As IEnumerable(Of T)
        Return root.Controls.Cast(Of Control)().SelectMany(Function(c) If(TypeOf c Is T, New T() {DirectCast(c, T)}, Array.Empty(Of T)()).Concat(All(Of T)(c)))
    End Function

    Function Shown(Of T As Form)(form As T) As T
        form.Show()
        Return form
    End Function

    ''' <summary>
    ''' Exact text match on the first descendant of type T. First throws when none matches, which
    ''' fails the calling test.
    ''' </summary>
    Function Find(Of T As Control)(root As Control, text As String) As T
        Return All(Of T)(root).First(Function(c) c.Text = text)
    End Function

    Sub DoubleClickRow(grid As DataGridView, row As Integer)
        ' Calls the grid's protected OnCellDoubleClick for column 0 of the row, raising
        ' CellDoubleClick as a user's double-click would, with no mouse involved.
        CallPrivate(grid, "OnCellDoubleClick", New DataGridViewCellEventArgs(0, row))
    End Sub

    Function FreePort() As Integer
        ' Binding to port 0 lets the system pick a free port, which is read and released at once.
        ' It is free when returned, but nothing holds it for the caller.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ''' <summary>Acts on the dialog of type T from inside its modal loop; closes it if it is still open a tick later, so no test hangs.</summary>
    Function WhenShown(Of T As Form)(act As Action(Of T)) As Windows.Forms.Timer
        ' A WinForms timer keeps ticking inside a modal dialog's own message loop, so the action
        ' runs while ShowDialog is still waiting. The caller disposes the timer after the dialog
        ' returns, which stops it.
        Dim timer As New Windows.Forms.Timer() With {.Interval = 50}
        Dim acted = False
        AddHandler timer.Tick,
            Sub()
                ' Only a visible form of type T counts. Ticks before it appears return and wait
                ' for the next one.
                Dim f = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(x) x.Visible)
                If f Is Nothing Then Return
                ' The first tick that finds the form runs the action. Any later tick that still
                ' finds it open closes it, so a dialog the action leaves open ends about 50 ms
                ' later.
                If acted Then f.Close() Else act(f)
                acted = True
            End Sub
        timer.Start()
        Return timer
    End Function
End Module

''' <summary>A unique settings folder, the site variables and a UI synchronization context; all put back on Dispose.</summary>
Friend NotInheritable Class AppSandbox
    Implements IDisposable

    ''' <summary>
    ''' These are the three environment variables that point the app at a site. Their values are
    ''' captured before New changes them and are restored in Dispose.
    ''' </summary>
    Private Shared ReadOnly Variables As String() = {KeirinUrls.BaseUrlVariable, LicenseManager.LicenseUrlVariable, UpdateChecker.ManifestUrlVariable}
    ''' <summary>
    ''' Captured at construction, index for index with Variables. An unset variable gives Nothing,
    ''' and setting Nothing back in Dispose removes it again.
    ''' </summary>
    Private ReadOnly _saved As String() = Variables.Select(Function(v) Environment.GetEnvironmentVariable(v)).ToArray()
    ''' <summary>
    ''' The context current before the sandbox. It is restored near the end of Dispose.
    ''' </summary>
    Private ReadOnly _context As SynchronizationContext = SynchronizationContext.Current
    Public ReadOnly Folder As String

    Public Sub New(Optional site As String = Nothing)
        ' A new GUID folder name keeps each test's settings, ledgers and results apart from every
        ' other test and from the app's normal folder.
        AppPaths.UseFolderName("BrisaNixWindowTest-" & Guid.NewGuid().ToString("N"))
        Folder = AppPaths.SettingsDirectory
        ' With AutoInstall off, controls created later no longer replace the PumpedContext set
        ' next. Awaits in the windows then post to the queue that WaitUntil drains.
        WindowsFormsSynchronizationContext.AutoInstall = False
        SynchronizationContext.SetSynchronizationContext(New PumpedContext())
        ' Without a site only the folder and the context change. The variables stay as they were
        ' and no settings file is written.
        If site Is Nothing Then Return
        Environment.SetEnvironmentVariable(KeirinUrls.BaseUrlVariable, site)
        Environment.SetEnvironmentVariable(LicenseManager.LicenseUrlVariable, site & "/keirin/api/license.php")
        ' The stand-in serves no files here, so the update check fails quietly.
        Environment.SetEnvironmentVariable(UpdateChecker.ManifestUrlVariable, site & "/manifest.json")
        Dim settings As New AppSettings()
        ' Saved before any window opens, with 20 ms between requests, so loading the site's day is
        ' quick.
        settings.Monitor.MinRequestIntervalMs = 20
        SettingsStore.Save(settings, Nothing)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closed first, so that their timers stop as when the user closes them.
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            f.Close()
            f.Dispose()
        Next
        ' _saved lines up with Variables by index, so each variable gets back its own value.
        For i = 0 To Variables.Length - 1
            Environment.SetEnvironmentVariable(Variables(i), _saved(i))
        Next
        RaceDisplay.CurrentSettings = Nothing
        LicenseManager.Current = Nothing
        ' The live panels keep one browser environment per process, with its folder under this sandbox.
        GetType(LivePanel).GetField("_environment", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
        ' Points AppPaths back to the app's normal folder name before the context and AutoInstall
        ' are restored.
        AppPaths.UseFolderName(AppPaths.AppFolderName)
        SynchronizationContext.SetSynchronizationContext(_context)
        WindowsFormsSynchronizationContext.AutoInstall = True
        ' The folder may still have a file open. An IOException is ignored and leaves the folder
        ' behind, while other exceptions still fail the test.
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class

''' <summary>The official-site stand-in, started from its own build folder as start.sh starts it.</summary>
Public NotInheritable Class KeirinSiteFixture
    Implements IDisposable

    ''' <summary>
    ''' The site process. Its output and error are read asynchronously, so full pipes never stall
    ''' it.
    ''' </summary>
    Private ReadOnly _process As Process
    Public ReadOnly Url As String

    Public Sub New()
        ' Starts in the test binaries folder and climbs parent by parent until it finds the folder
        ' holding BrisaNix.sln.
        Dim bin = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar))
        Dim root = bin
        While root IsNot Nothing AndAlso Not File.Exists(Path.Combine(root.FullName, "BrisaNix.sln"))
            root = root.Parent
        End While
        ' If the tests run from …/bin/Debug/net48, bin is net48 and its parent is Debug, so the
        ' exe is looked for under stubs/KeirinSite/bin/Debug/net48. When no solution folder is
        ' found, the path starts from an empty root and the check below throws.
        Dim exe = Path.Combine(If(root?.FullName, ""), "stubs", "KeirinSite", "bin", bin.Parent.Name, "net48", "KeirinSite.exe")
        If Not File.Exists(exe) Then Throw New FileNotFoundException("the stand-in is not built", exe)
        Dim port = FreePort()
        Url = $"http://127.0.0.1:{port}"
        ' The exe runs under the mono runtime with the port as its only argument, without the
        ' shell, so its output can be redirected.
        _process = Process.Start(New ProcessStartInfo("mono", $"""{exe}"" {port}") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        _process.BeginOutputReadLine()
        _process.BeginErrorReadLine()
        ' Waits up to 20 seconds for the port to accept a TCP connection or the process to exit.
        ' An exited process counts as a failure even if the port answers, and Dispose kills and
        ' releases it before the throw.
        If Not WaitUntil(Function() _process.HasExited OrElse Answers(port), 20) OrElse _process.HasExited Then
            Dispose()
            Throw New TimeoutException("the stand-in did not start")
        End If
    End Sub

    ''' <summary>
    ''' A connection that is accepted and dropped at once means the site is listening. A refused
    ''' connection returns False and WaitUntil tries again after its next pause.
    ''' </summary>
    Private Shared Function Answers(port As Integer) As Boolean
        Try
            Using New TcpClient("127.0.0.1", port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kills the process only if it is still running, then waits up to five seconds for it to
        ' end before releasing its handle.
        If Not _process.HasExited Then _process.Kill()
        _process.WaitForExit(5000)
        _process.Dispose()
    End Sub
End Class

''' <summary>
''' Shares a collection with AppWindowTests, so xUnit never runs the two in parallel. Both change
''' process-wide environment variables, the app folder and the synchronization context.
''' </summary>
<Collection("KeirinSiteVariable")>
Public Class MainWindowTests
    Implements IClassFixture(Of KeirinSiteFixture)

    ''' <summary>
    ''' One fixture, and so one site process on one port, serves every test in this class. Each test
    ''' builds its own AppSandbox on that URL.
    ''' </summary>
    Private ReadOnly _site As KeirinSiteFixture

    Public Sub New(site As KeirinSiteFixture)
        _site = site
    End Sub

    ''' <summary>
    ''' Shows a new main window and pumps until the site's day has loaded and a race has been
    ''' chosen, failing the test otherwise.
    ''' </summary>
    Private Shared Function StartMain() As MainForm
        Dim form = Shown(New MainForm())
        ' Read once, because the list control stays the same while its items fill in. The wait
        ' checks for three venue boxes, 30 races and a chosen race.
        Dim list = Field(Of RaceListView)(form, "_raceList")
        ' data.tsv: three venues with 12 + 11 + 7 races; the window follows the next open race.
        Assert.True(WaitUntil(Function() Field(Of Control)(form, "_venueStrip").Controls.Count = 3 AndAlso
                                         list.Items.Count = 30 AndAlso Field(Of RaceKey?)(form, "_selectedRace").HasValue), "the day did not load")
        Return form
    End Function

    Private Shared Sub CloseMain(form As MainForm)
        ' Close starts the window's shutdown. The wait pumps until it is disposed, so its pending
        ' awaits finish inside this test.
        form.Close()
        Assert.True(WaitUntil(Function() form.IsDisposed), "the main window did not close")
    End Sub

    ''' <summary>Chooses venue 22's race of the day before, as the results window does: the stand-in has finished its first races at any hour.</summary>
    Private Shared Function ChooseYesterday(form As MainForm, raceNo As Integer) As RaceKey
        ' The day comes from the window's own clock minus one day, at venue 22, whatever the time
        ' of day.
        Dim key As New RaceKey(Field(Of IClock)(form, "_clock").Now.Date.AddDays(-1), 22, raceNo)
        ' Goes through the same private method the results window's callback uses. The wait
        ' confirms the window really moved to that race.
        CallPrivate(form, "SelectRaceFromOutside", key)
        Assert.True(WaitUntil(Function() Field(Of RaceKey?)(form, "_selectedRace").Equals(key)), "the race of the day before was not chosen")
        Return key
    End Function

    <Fact>
    Public Sub MainWindowFillsWithTheSitesDayFollowsTheNextRaceAndKeepsTheVenueChoice()
        Using New AppSandbox(_site.Url)
            Dim form = StartMain()
            Dim monitor = Field(Of OddsMonitor)(form, "_monitor")
            Dim now = Field(Of IClock)(form, "_clock").Now
            Dim selected = Field(Of RaceKey)(form, "_selectedRace")
            ' The expected race is the earliest deadline after the window's now among all the
            ' races the monitor knows.
            Dim nextRace = monitor.GetRaces().Where(Function(r) r.Deadline > now).OrderBy(Function(r) r.Deadline).First()
            Assert.Equal(nextRace.Key, selected)
            Assert.Equal(selected.DisplayName, Field(Of Label)(form, "_raceTitle").Text)

            ' Unchecking a venue stores the others and drops its races from the list.
            Dim strip = Field(Of Control)(form, "_venueStrip")
            ' Each venue box carries its place code in Tag, laid out in order 22, 35, 81.
            Assert.Equal({22, 35, 81}, strip.Controls.Cast(Of Control)().Select(Function(c) CInt(c.Tag)))
            ' Unchecking venue 81 removes its 7 races, so 30 − 7 = 23 remain in the list.
            strip.Controls.Cast(Of CheckBox)().Single(Function(c) CInt(c.Tag) = 81).Checked = False
            Dim list = Field(Of RaceListView)(form, "_raceList")
            Assert.Equal(23, list.Items.Count)
            CloseMain(form)
            ' After the window closes, the saved settings hold only the two venues still checked.
            Assert.Equal({22, 35}, SettingsStore.Load(Nothing).Monitor.EnabledVenues.OrderBy(Function(v) v))
        End Using
    End Sub

    <Fact>
    Public Sub MainWindowOpensItsWindowsForTheSelectedRaceAndReappliesSettings()
        Using New AppSandbox(_site.Url)
            Dim form = StartMain()
            ' Tool buttons are found by their exact caption anywhere in the window.
            Dim tool = Function(caption As String) Find(Of ToolButton)(form, caption)
            Dim selected = Field(Of RaceKey)(form, "_selectedRace")

            For Each caption In {"車券を買う", "購入記録", "レース結果"}
                tool(caption).PerformClick()
            Next
            ' Each window opened by a tool button is held in a private field of the main window.
            ' Here they are buy, purchase history and results.
            Dim buy = Field(Of BuyTicketForm)(form, "_buyForm")
            Dim results = Field(Of ResultsForm)(form, "_resultsForm")
            Assert.True(buy.Visible AndAlso results.Visible AndAlso Field(Of Form)(form, "_purchaseHistoryForm").Visible)
            Assert.Equal(selected, buy.TargetRace)

            ' A race chosen in the results window becomes the main window's race.
            Dim list = Field(Of RaceListView)(form, "_raceList")
            Dim other = list.Items.Cast(Of RaceKey)().First(Function(k) k <> selected)
            ' Invokes the callback the results window was given, the same one its row double-click
            ' uses.
            Field(Of Action(Of RaceKey))(results, "_selectRace").Invoke(other)
            Assert.Equal(other, Field(Of RaceKey)(form, "_selectedRace"))
            Assert.Equal(other, list.SelectedRace.Key)

            ' The race list's menu item opens the buy-ticket window for the clicked race.
            Dim index = Enumerable.Range(list.TopIndex, 2).First(Function(i) CType(list.Items(i), RaceKey) <> buy.TargetRace)
            Dim rect = list.GetItemRectangle(index)
            ' A right mouse-up 5 px inside the row's rectangle, the way a right click on that row
            ' arrives.
            CallPrivate(form, "OnRaceListMouseUp", list, New MouseEventArgs(MouseButtons.Right, 1, rect.X + 5, rect.Y + 5, 0))
            Dim menu = Field(Of ContextMenuStrip)(form, "_raceMenu")
            menu.Items(0).PerformClick()
            menu.Close()
            ' The menu opens a new buy window for the clicked race. The earlier buy window is
            ' disposed rather than retargeted.
            Assert.Equal(CType(list.Items(index), RaceKey), Field(Of BuyTicketForm)(form, "_buyForm").TargetRace)
            Assert.True(buy.IsDisposed)

            ' After OK in the settings dialog the client takes the new interval and the settings are saved.
            Using WhenShown(Of SettingsForm)(
                Sub(f)
                    ' Runs inside the settings dialog's modal loop, driven by the WhenShown timer.
                    Field(Of TextBox)(f, "_interval").Text = "700"
                    DirectCast(f.AcceptButton, Button).PerformClick()
                End Sub)
                ' PerformClick shows the dialog modally and returns only after OK. The Using then
                ' disposes the timer.
                tool("設定").PerformClick()
            End Using
            ' The running client takes the new request interval at once, and the same value is on
            ' disk.
            Assert.Equal(TimeSpan.FromMilliseconds(700), Field(Of KeirinClient)(form, "_client").MinInterval)
            Assert.Equal(700, SettingsStore.Load(Nothing).Monitor.MinRequestIntervalMs)
            CloseMain(form)
        End Using
    End Sub

    <Fact>
    Public Sub HelpNamesTheMainWindowsButtonsAndChoices()
        Using New AppSandbox()
            ' Neither window is shown. Only their control trees and texts are read.
            Using form As New MainForm(), help As New HelpForm()
                Dim text = All(Of TextBox)(help).Single().Text
                ' Captions are compared up to their first parenthesis, as the help quotes them.
                Dim captions = All(Of ButtonBase)(form).Select(Function(b) b.Text.Split("（"c)(0).Trim()).Where(Function(t) t <> "").Distinct().ToList()
                Assert.Contains("レース結果", captions)
                ' The test fails if any caption is missing from the help text.
                Assert.Empty(captions.Where(Function(c) Not text.Contains(c)))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub LicenseWindowGivesOkOnlyWhenTheServerGrants()
        Using New AppSandbox(_site.Url)
            ' Shows the form, types the key, clicks check, and waits until the button is enabled
            ' again, which marks the check as done. It returns the message shown.
            Dim check =
                Function(form As LicenseForm, key As String) As String
                    Shown(form)
                    Field(Of TextBox)(form, "_keyBox").Text = key
                    Dim button = Field(Of Button)(form, "_checkButton")
                    button.PerformClick()
                    Assert.True(WaitUntil(Function() button.Enabled), "the check did not finish")
                    Return Field(Of Label)(form, "_message").Text
                End Function

            ' The stand-in refuses: a required dialog stays open and only ends the program.
            Using form As New LicenseForm(SettingsStore.Load(Nothing), True)
                Assert.Equal("このライセンスキーは登録されていません。", check(form, " KEY-1 "))
                Assert.NotEqual(DialogResult.OK, form.DialogResult)
                Dim close = Field(Of Button)(form, "_closeButton")
                ' A required dialog's close button ends the program, labelled as such and with
                ' Cancel as its result.
                Assert.Equal(("終了する", DialogResult.Cancel), (close.Text, close.DialogResult))
            End Using
            ' A refusal still saves the key, marked as not granted.
            Dim saved = SettingsStore.Load(Nothing).License
            Assert.Equal(("KEY-1", False), (saved.Key, saved.Granted))

            ' No server at all grants nothing either.
            Environment.SetEnvironmentVariable(LicenseManager.LicenseUrlVariable, $"http://127.0.0.1:{FreePort()}/keirin/api/license.php")
            ' The port was just freed and has no listener, so the check cannot connect at all.
            Using form As New LicenseForm(SettingsStore.Load(Nothing), False)
                Assert.Contains("接続できません", check(form, "KEY-1"))
            End Using

            ' A grant answered within this test closes a required dialog with OK.
            Dim port = FreePort()
            ' A local HttpListener answers the license request within the test in place of the
            ' site.
            Using listener As New HttpListener()
                listener.Prefixes.Add($"http://127.0.0.1:{port}/")
                listener.Start()
                ' BeginGetContext is called once, so only the first request is answered. A second
                ' check would wait with no reply.
                listener.BeginGetContext(
                    Sub(ar)
                        ' Stopping the listener at the end of the Using completes a pending call
                        ' with an exception. Only those two kinds are swallowed.
                        Try
                            Dim ctx = listener.EndGetContext(ar)
                            ' Grants a non-trial license with an expiry. The window shows that
                            ' expiry as its status, with the year, month and day separated by
                            ' slashes.
                            Dim body = Encoding.UTF8.GetBytes("{""allowed"": true, ""message"": ""ok"", ""trial"": false, ""expires"": ""2099-12-31""}")
                            ctx.Response.OutputStream.Write(body, 0, body.Length)
                            ctx.Response.Close()
                        Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
                        End Try
                    End Sub, Nothing)
                ' The URL points at the listener's root. The listener serves any path under its
                ' prefix.
                Environment.SetEnvironmentVariable(LicenseManager.LicenseUrlVariable, $"http://127.0.0.1:{port}/")
                Using form As New LicenseForm(SettingsStore.Load(Nothing), True)
                    check(form, "KEY-2")
                    ' A granted required dialog closes itself with OK, unlike the refusal above.
                    Assert.Equal(DialogResult.OK, form.DialogResult)
                    Assert.Equal("ライセンス 2099/12/31 まで", Field(Of Label)(form, "_status").Text)
                End Using
            End Using
            ' The grant is saved, as the refused key was saved not granted.
            Assert.True(SettingsStore.Load(Nothing).License.Granted)
        End Using
    End Sub

    <Fact>
    Public Sub OddsGraphChartsTheTopCombinationsOrTheSelectedRows()
        Using New AppSandbox(_site.Url)
            Dim form = StartMain()
            ' The previous day's race 1 has finished at the site at any hour, so its odds history
            ' is complete.
            Dim race = ChooseYesterday(form, 1)
            Dim monitor = Field(Of OddsMonitor)(form, "_monitor")
            Dim bt = Field(Of BetType)(form, "_selectedBetType")
            Dim grid = Field(Of OddsGrid)(form, "_grid")
            ' Waits for at least one odds sample of the chosen bet type, and for more than two
            ' grid rows because rows 0 and 2 are selected later.
            Assert.True(WaitUntil(Function() monitor.History.Series(race, bt).Count > 0 AndAlso grid.RowCount > 2), "the race's odds did not arrive")

            Find(Of ToolButton)(form, "推移グラフ").PerformClick()
            Dim graph = Field(Of OddsGraphForm)(form, "_graphForm")
            Assert.StartsWith($"{race.DisplayName}  {BetTypeInfo.DisplayName(bt)}", Field(Of Label)(graph, "_caption").Text)
            ' Each plotted line's legend starts with its combination, cut at the first space. The
            ' list keeps plot order.
            Dim charted = Function() Field(Of ScottPlot.WinForms.FormsPlot)(graph, "_plot").Plot.GetPlottables().
                OfType(Of ScottPlot.Plottables.Scatter)().Select(Function(line) line.LegendText.Split(" "c)(0)).ToList()
            ' With no rows chosen: the ten most popular three-car combinations, a line each.
            Dim latest = monitor.History.Series(race, bt).Last()
            ' With no rows selected, the chart takes the latest sample's ranking, skips entries
            ' without a popularity above 0, and keeps the first ten in rank order.
            Assert.Equal(latest.Ranked().Where(Function(r) r.Popularity > 0).Take(10).Select(Function(r) r.Combination), charted())

            grid.ClearSelection()
            grid.Rows(0).Selected = True
            grid.Rows(2).Selected = True
            Dim menu = Field(Of ContextMenuStrip)(form, "_gridMenu")
            ' Called directly so the menu items are prepared for the current selection as when the
            ' menu opens, since the menu is never shown.
            CallPrivate(form, "OnGridMenuOpening", menu, New System.ComponentModel.CancelEventArgs())
            menu.Items.Cast(Of ToolStripItem)().Single(Function(item) item.Text = "推移グラフを見る").PerformClick()
            ' Column 1 holds the combination, so the chart now shows exactly the two selected
            ' rows, in row order.
            Assert.Equal({0, 2}.Select(Function(i) CStr(grid.Rows(i).Cells(1).Value)), charted())
            CloseMain(form)
        End Using
    End Sub

    <Fact>
    Public Sub LiveOpensTheVenuesStreamAndTheColumnSwapsItsPanels()
        Using New AppSandbox(_site.Url)
            Dim form = StartMain()
            Dim race = ChooseYesterday(form, 1)
            ' The live button opens one window per venue, keyed by place code in _liveWindows.
            Field(Of Button)(form, "_liveRaceButton").PerformClick()
            Dim live = Field(Of Dictionary(Of Integer, LiveWindow))(form, "_liveWindows")(race.PlaceCode)
            ' The browser control is reached through the live window's panel. Null propagation in
            ' the wait covers it not existing yet.
            Dim web = Function() Field(Of Microsoft.Web.WebView2.WinForms.WebView2)(Field(Of LivePanel)(live, "_panel"), "_web")
            Assert.True(WaitUntil(Function() web()?.Source IsNot Nothing), "the live window opened no page")
            ' The expected address is the site URL with racestream, the race day as yyyyMMdd and
            ' the place code, for example bkcd=22 for venue 22.
            Assert.Equal($"{_site.Url}/pc/racestream?kday={race.RaceDate:yyyyMMdd}&bkcd={race.PlaceCode}", web().Source.AbsoluteUri)

            ' The column shows the day's last closed races at two venues; the lower panel's button swaps them.
            Dim races = Function() (Field(Of LivePanel)(form, "_liveTop").Race, Field(Of LivePanel)(form, "_liveBottom").Race)
            ' Both column panels must have a race before the swap is tried.
            Assert.True(WaitUntil(Function() races().Item1.HasValue AndAlso races().Item2.HasValue), "the live column shows no two races")
            Dim before = races()
            ' The swap button sits on the lower panel.
            Find(Of Button)(Field(Of LivePanel)(form, "_liveBottom"), "▲ 上と入れ替え").PerformClick()
            ' Still swapped after the next ticks.
            WaitUntil(Function() False, 1.5)
            ' The first WaitUntil never succeeds and just pumps for 1.5 seconds, so any timed
            ' refresh has run by now. The swap must still hold afterwards.
            Assert.Equal((before.Item2, before.Item1), races())
            CloseMain(form)
        End Using
    End Sub

    <Fact>
    Public Sub BetsBoxJudgesTheRecordedBetsByTheResult()
        Using New AppSandbox(_site.Url)
            Dim form = StartMain()
            Dim hitRace = ChooseYesterday(form, 1)
            ' Race 2 at the same venue on the same day, where only the reversed order is recorded,
            ' so it must be judged a miss.
            Dim missRace As New RaceKey(hitRace.RaceDate, hitRace.PlaceCode, 2)
            Dim results = Field(Of ResultsService)(form, "_results")
            ' The first trifecta payout in the stored results for that race, or Nothing until they
            ' include it.
            Dim paid = Function(key As RaceKey) results.GetResults(key.RaceDate).Where(Function(r) r.Race = key).SelectMany(Function(r) r.PayoutsOf(BetType.Trifecta)).FirstOrDefault()
            Assert.True(WaitUntil(Function() paid(hitRace) IsNot Nothing AndAlso paid(missRace) IsNot Nothing, 20), "the stand-in's results did not arrive")
            ' Recorded as the buy window records them, at 300 yen a combination; the reversed order of the winners never wins.
            Dim ledger = Field(Of PurchaseLedger)(form, "_purchaseLedger")
            ' Appends through the ledger's private Append under the race's day. Each call adds a
            ' confirmed trifecta entry of one combination at 300 yen.
            Dim record = Sub(key As RaceKey, combination As String) CallPrivate(ledger, "Append", key.RaceDate, New LedgerEntry With {
                .Race = key.ToString(), .BetType = BetType.Trifecta, .Combinations = New List(Of String) From {combination},
                .UnitYen = 300, .TotalYen = 300, .Status = LedgerStatus.Confirmed})
            ' For example, winners 3-1-2 give 2-1-3. Three different cars reversed never form the
            ' winning order.
            Dim reversed = Function(key As RaceKey) String.Join("-", paid(key).Combination.Split("-"c).Reverse())
            record(hitRace, paid(hitRace).Combination)
            record(hitRace, reversed(hitRace))
            record(missRace, reversed(missRace))

            ' Manual live with both panels showing nothing puts the box in their place.
            Field(Of CheckBox)(form, "_autoLive").Checked = False
            ' Manual live with both panels set to venue 0 leaves the panels showing nothing, which
            ' is when the bets box takes their place.
            Field(Of LivePanel)(form, "_liveTop").SelectedVenue = 0
            Field(Of LivePanel)(form, "_liveBottom").SelectedVenue = 0
            Dim box = Field(Of TextBox)(form, "_betsBox")
            Assert.True(WaitUntil(Function() box.Visible AndAlso box.Text.Contains("的中！")), "the bets box did not judge the race")
            ' The payout per 100 yen times 3 for the 300-yen stake, with thousands separators. For
            ' example, a 12,340-yen payout would read 37,020円.
            Assert.EndsWith($"的中！ 3連単 {paid(hitRace).Combination} {paid(hitRace).PayoutYen * 3:#,0}円", box.Text)

            ' Moving the window to the miss race makes the box show that race's recorded bet and
            ' end with a miss.
            CallPrivate(form, "SelectRaceFromOutside", missRace)
            Assert.True(WaitUntil(Function() box.Text.Contains(reversed(missRace))), "the bets box did not follow the race")
            Assert.EndsWith(Environment.NewLine & "はずれ", box.Text)
            CloseMain(form)
        End Using
    End Sub
End Class

''' <summary>
''' In the same collection as MainWindowTests, so the two never run in parallel over the environment
''' variables and app folder.
''' </summary>
<Collection("KeirinSiteVariable")>
Public Class AppWindowTests
    ''' <summary>
    ''' The one day used by the saved results file, the ledger file names and every manual clock
    ''' below.
    ''' </summary>
    Private Shared ReadOnly Day As New Date(2025, 3, 1)

    ''' <summary>
    ''' A results source that records how many times the finished-race list is requested and always
    ''' returns an empty one, so only the saved file supplies results.
    ''' </summary>
    Private NotInheritable Class CountingSource
        Implements IResultsSource
        Public Passes As Integer

        Public Function GetFinishedRacesAsync(raceDate As Date, ct As CancellationToken) As Task(Of IReadOnlyList(Of RaceResult)) Implements IResultsSource.GetFinishedRacesAsync
            ' Incremented with Interlocked because the collector may call from another thread
            ' while the test reads the count.
            Interlocked.Increment(Passes)
            Return Task.FromResult(Of IReadOnlyList(Of RaceResult))(New List(Of RaceResult)())
        End Function

        Public Function GetRaceResultAsync(race As RaceKey, ct As CancellationToken) As Task(Of RaceResult) Implements IResultsSource.GetRaceResultAsync
            Return Task.FromResult(Of RaceResult)(Nothing)
        End Function
    End Class

    ''' <summary>
    ''' Each payout is given as a (type, combination, yen) triple for the shared day.
    ''' </summary>
    Private Shared Function Result(placeCode As Integer, raceNo As Integer, detailed As Boolean, ParamArray payouts As (BetType, String, Integer)()) As RaceResult
        Dim r As New RaceResult With {.RaceDate = Day, .PlaceCode = placeCode, .RaceNo = raceNo, .IsDetailed = detailed}
        r.Payouts.AddRange(payouts.Select(Function(p) New PayoutEntry With {.BetType = p.Item1, .Combination = p.Item2, .PayoutYen = p.Item3}))
        Return r
    End Function

    ''' <summary>22-1 settled with its finish, 22-2 not yet paid, 35-4 paid without the finish; saved as the service saves them.</summary>
    Private Shared Function SavedResults(dir As String, source As IResultsSource) As ResultsService
        Dim first = Result(22, 1, True, (BetType.Trifecta, "3-1-2", 12340), (BetType.Wide, "1=3", 250), (BetType.Wide, "2=3", 400))
        first.Finishers.AddRange({New FinisherEntry With {.Position = "1", .Car = 3, .Technique = "捲り"},
                                  New FinisherEntry With {.Position = "2", .Car = 1}, New FinisherEntry With {.Position = "3", .Car = 2}})
        ' Written as JSON under the day's file name in the order 35-4, 22-1, 22-2. The results
        ' window lists them as 22-1, 22-2, 35-4.
        File.WriteAllText(Path.Combine(dir, "results-20250301.json"), JsonSerializer.Serialize(
            New List(Of RaceResult) From {Result(35, 4, False, (BetType.Trifecta, "2-5-7", 5600)), first, Result(22, 2, False)}))
        Return New ResultsService(source, dir)
    End Function

    Private Shared Function Cells(grid As DataGridView, row As Integer) As String()
        Return grid.Rows(row).Cells.Cast(Of DataGridViewCell)().Select(Function(c) CStr(c.Value)).ToArray()
    End Function

    <Fact>
    Public Sub ResultsWindowListsTheDayRefreshesAndSelectsARace()
        Using box As New AppSandbox()
            Dim source As New CountingSource()
            Dim results = SavedResults(box.Folder, source)
            ' The collector's clock is a day ahead, so the results day is already over when the
            ' collector starts.
            Dim collector As New ResultsCollector(results, New ManualClock(Day.AddDays(1)))
            collector.Start(Day)
            Dim chosen As New List(Of RaceKey)
            ' The monitor is built with no client. The window only needs it present here.
            Using form = Shown(New ResultsForm(results, collector, New OddsMonitor(Nothing, New ManualClock(Day), New MonitorSettings()),
                                               New AppSettings(), New ManualClock(Day.AddDays(1)), Day, AddressOf chosen.Add))
                Dim grid = Field(Of DataGridView)(form, "_grid")
                Dim info = Field(Of Label)(form, "_info")
                ' The bet-type columns are named after the BetType members.
                Dim column = Function(bt As BetType) grid.Columns(bt.ToString()).Index
                Assert.Equal(3, grid.Rows.Count)
                Dim settled = Cells(grid, 0)
                Assert.Equal({New RaceKey(Day, 22, 1).VenueName, "1R", "3-1-2", "捲り"}, settled.Take(4))
                Assert.Equal("3-1-2 12,340円", settled(column(BetType.Trifecta)))
                Assert.Equal("1=3 250円 / 2=3 400円", settled(column(BetType.Wide)))
                Assert.Equal("結果待ち", Cells(grid, 1)(2))
                Assert.Equal("2-5-7　※着順は取得中", Cells(grid, 2)(2))
                ' 22-1 and 35-4 have payouts and 22-2 has none, so two races are settled and one
                ' is waiting.
                Assert.StartsWith("払戻の確定 2 レース・結果待ち 1 レース", info.Text)

                ' Waits until the first pass from Start has finished, so the refresh below is a
                ' second pass.
                Assert.True(WaitUntil(Function() source.Passes = 1))
                Field(Of Button)(form, "_refreshButton").PerformClick()
                ' The message is set at the moment of the click, before the pass runs.
                Assert.Equal("結果を取り直しています…", info.Text)
                Assert.True(WaitUntil(Function() source.Passes = 2), "the refresh did not reach the collector")

                ' Row 2 is 35-4, so its double-click passes that race to the callback.
                DoubleClickRow(grid, 2)
                Assert.Equal({New RaceKey(Day, 35, 4)}, chosen)
                ' Closed, not only disposed, so that its timer stops as when the user closes it.
                form.Close()
            End Using
            ' StopAsync resumes on this UI thread, so it is pumped rather than blocked on.
            Dim stopping = collector.StopAsync()
            ' WaitUntil pumps the queued continuations, so StopAsync can finish on this thread.
            Assert.True(WaitUntil(Function() stopping.IsCompleted))
        End Using
    End Sub

    <Fact>
    Public Sub PurchaseHistoryTotalsWhatWasSpentAndReturned()
        Using box As New AppSandbox()
            ' Written with a UTF-8 byte order mark. It holds four entries: a confirmed trifecta of
            ' two combinations at 200 each, a failed wide, a prepared trio and a dry-run trifecta.
            File.WriteAllLines(Path.Combine(box.Folder, "purchase-20250301.csv"), {
                "OrderId,Fingerprint,Race,RaceName,BetType,Combinations,UnitYen,TotalYen,IsDryRun,Status,Time,ReceiptNo,Message",
                "a,,20250301-22-01,,Trifecta,1-2-3 3-1-2,200,400,False,Confirmed,2025-03-01 10:00:00,,",
                "b,,20250301-22-01,,Wide,1=3,100,100,False,Failed,2025-03-01 10:01:00,,",
                "c,,20250301-22-02,,Trio,1=2=3,300,300,False,Prepared,2025-03-01 10:02:00,,",
                "d,,20250301-35-04,,Trifecta,2-5-7,100,100,True,DryRun,2025-03-01 10:03:00,,"}, New UTF8Encoding(True))
            Dim chosen As New List(Of RaceKey)
            Using form = Shown(New PurchaseHistoryForm(New PurchaseLedger(box.Folder), SavedResults(box.Folder, New CountingSource()), New ManualClock(Day), Day, AddressOf chosen.Add))
                ' The totals only count confirmed and prepared entries. Spending is 400 + 300 =
                ' 700 yen, the return is 12,340 × 200 / 100 = 24,680 yen, and the balance is
                ' 24,680 − 700 = +23,980 yen.
                Dim grid = Field(Of DataGridView)(form, "_grid")
                ' A hit pays per 100 yen times the unit; failed and dry-run entries neither spend nor return.
                Assert.StartsWith("4件　購入 700円　払戻 24,680円　収支 +23,980円", Field(Of Label)(form, "_totals").Text)
                Assert.StartsWith("的中！ 3連単 3-1-2", Cells(grid, 0)(8))
                Assert.Equal({"はずれ（結果 3-1-2）", "結果待ち", "はずれ（結果 2-5-7）"}, Enumerable.Range(1, 3).Select(Function(i) Cells(grid, i)(8)))
                ' Rows keep file order, so row 2 is race 22-2.
                DoubleClickRow(grid, 2)
                Assert.Equal({New RaceKey(Day, 22, 2)}, chosen)
                form.Close()
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub BuyTicketWindowRecordsTypedBetsInTheLedger()
        Using box As New AppSandbox()
            ' The clock is at 10:00 on the day. The race's deadline is ten minutes later, it is on
            ' sale, and it has seven cars.
            Dim clock As New ManualClock(Day.AddHours(10))
            Dim key As New RaceKey(Day, 22, 5)
            Dim race As New RaceInfo With {.Key = key, .Deadline = clock.Now.AddMinutes(10), .Status = RaceSaleStatus.OnSale}
            race.Racers.AddRange(Enumerable.Range(1, 7).Select(Function(c) New RacerEntry With {.Car = c, .Bracket = c}))
            Dim ledger As New PurchaseLedger(box.Folder)
            ' The record-only assistant lets placing write entries to the ledger without buying
            ' anything.
            Dim purchase As New PurchaseService(New PurchaseSettings(), ledger, New RecordOnlyAssistant(), clock)
            Dim form = Shown(New BuyTicketForm(purchase, ledger, New OddsHistoryStore(), clock, key, Function() race, BetType.Trifecta))
            ' Switches the window to typed combinations.
            Find(Of RadioButton)(form, "組番を入力").Checked = True
            Dim text = Field(Of TextBox)(form, "_textBox")
            Dim place = Field(Of Button)(form, "_placeButton")
            Dim problems = Field(Of Label)(form, "_problems")
            ' An amount off the 100-yen step leaves no orders; the reason is shown all the same.
            Field(Of ComboBox)(form, "_unitCombo").Text = "150"
            ' With a 150-yen unit, the problems label shows only the step rule.
            text.Text = "1-2-3"
            Assert.Equal("・1点の金額は100円単位で入れてください", problems.Text)
            Field(Of ComboBox)(form, "_unitCombo").Text = "200"

            ' Car 9 in a seven-car race is refused and placing is disabled.
            text.Text = "1-2-9"
            Assert.Contains("このレースは7車立てです", problems.Text)
            Assert.False(place.Enabled)

            text.Text = "1-2-3"
            ' Adds 1-2-3 at 200 yen as a pending set. The typed 2-1-3 that follows is summarised
            ' on its own.
            Field(Of Button)(form, "_addToListButton").PerformClick()
            Assert.Equal("追加済みの買い目: 1セット  合計 200円", Field(Of Label)(form, "_pendingLabel").Text)
            text.Text = "2-1-3"
            Assert.Equal("3連単  1点 × 200円 = 200円", Field(Of Label)(form, "_summary").Text)
            Assert.True(place.Enabled)
            ' Placing records the pending set and the typed combination together.
            place.PerformClick()
            ' Entries that were only put in close the window.
            Assert.True(WaitUntil(Function() form.IsDisposed), "the window did not close after recording")
            ' Both entries are kept in the order entered, at 200 yen each and in the Prepared
            ' state.
            Dim entries = ledger.Entries(Day)
            Assert.Equal({"1-2-3", "2-1-3"}, entries.Select(Function(e) String.Join(" ", e.Combinations)))
            Assert.All(entries, Sub(e) Assert.Equal((key.ToString(), 200, LedgerStatus.Prepared), (e.Race, e.TotalYen, e.Status)))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsWindowRefusesBadValuesAndEditsInPlace()
        Using box As New AppSandbox()
            Dim settings As New AppSettings()
            Using form = Shown(New SettingsForm(settings))
                Dim input = Function(name As String) Field(Of TextBox)(form, name)
                Dim errorText = Field(Of Label)(form, "_error")
                Dim ok = DirectCast(form.AcceptButton, Button)
                ' Each case sets one bad value, clicks OK, expects the named field at the start of
                ' the error and the dialog still open, then restores the value so the next case
                ' has only its own fault.
                For Each bad In {("_interval", "99", "通信の間隔"), ("_concurrent", "9", "同時に行う通信の数"), ("_logDir", "Logs", "保存先"),
                                 ("_topCount", "0", "下落TOPの件数"), ("_maxOdds", "0.5", "オッズの上限"), ("_minDrop", "100", "下落の下限")}
                    Dim before = input(bad.Item1).Text
                    input(bad.Item1).Text = bad.Item2
                    ok.PerformClick()
                    Assert.StartsWith(bad.Item3, errorText.Text)
                    Assert.Equal(DialogResult.None, form.DialogResult)
                    input(bad.Item1).Text = before
                Next
                ' After every refusal the settings object still holds the default interval of 500.
                Assert.Equal(500, settings.Monitor.MinRequestIntervalMs)

                input("_interval").Text = "1500"
                ' A full path under the sandbox is accepted where a bare "Logs" was refused.
                input("_logDir").Text = Path.Combine(box.Folder, "Logs")
                input("_minDrop").Text = "7.5"
                ' The items follow TopMoverBasis's declaration order, so the enum's index picks
                ' SinceStart.
                Field(Of ComboBox)(form, "_topBasis").SelectedIndex = Array.IndexOf([Enum].GetValues(GetType(TopMoverBasis)), TopMoverBasis.SinceStart)
                ' Each mode button carries its VoteMode in Tag.
                All(Of RadioButton)(form).Single(Function(r) CType(r.Tag, VoteMode) = VoteMode.DryRun).Checked = True
                Field(Of CheckBox)(form, "_saveRaw").Checked = True
                ok.PerformClick()
                Assert.Equal(DialogResult.OK, form.DialogResult)
            End Using
            ' OK writes into the same AppSettings object the form was given.
            Assert.Equal((1500, True, Path.Combine(box.Folder, "Logs"), 7.5, TopMoverBasis.SinceStart, VoteMode.DryRun),
                         (settings.Monitor.MinRequestIntervalMs, settings.Monitor.SaveRawSamples, settings.LogDirectory,
                          settings.Movers.TopMinDropPct, settings.Movers.TopBasis, settings.Purchase.Mode))
        End Using
    End Sub

    <Fact>
    Public Sub CredentialWindowValidatesSavesAndDeletes()
        Using New AppSandbox()
            Dim store As New VoteCredentialStore()
            ' Opens a new credential window on the same store for each step.
            Dim open = Function() Shown(New VoteCredentialForm(store))
            Dim deleteButton = Function(f As Form) Find(Of Button)(f, "保存した情報を消す")
            Using form = open()
                ' Nothing is stored yet, so deleting is disabled.
                Assert.False(deleteButton(form).Enabled)
                Dim entered =
                    Sub(id As String, password As String, pin As String)
                        Field(Of TextBox)(form, "_userId").Text = id
                        Field(Of TextBox)(form, "_password").Text = password
                        Field(Of TextBox)(form, "_pincode").Text = pin
                        DirectCast(form.AcceptButton, Button).PerformClick()
                    End Sub
                ' A two-letter ID is refused. The later case with a letter in the PIN is refused
                ' for the PIN.
                entered("ab", "pass1", "")
                Assert.Equal("認証IDは半角英数字4〜16文字です。", Field(Of Label)(form, "_error").Text)
                entered("user01", "pass1", "12a4")
                Assert.Equal("暗証番号は半角数字4桁です。", Field(Of Label)(form, "_error").Text)
                ' The refusals stored nothing.
                Assert.False(store.Exists())
                entered("user01", "pass1", "1234")
                Assert.Equal(DialogResult.OK, form.DialogResult)
            End Using
            ' Each Load reads the stored values back as entered.
            Assert.Equal(("user01", "pass1", "1234"), (store.Load().UserId, store.Load().Password, store.Load().Pincode))

            Using form = open()
                ' A stored ID is filled in when the window opens.
                Assert.Equal("user01", Field(Of TextBox)(form, "_userId").Text)
                ' Deleting removes the stored information and also closes the window with OK.
                deleteButton(form).PerformClick()
                Assert.Equal(DialogResult.OK, form.DialogResult)
            End Using
            Assert.False(store.Exists())
        End Using
    End Sub

End Class
