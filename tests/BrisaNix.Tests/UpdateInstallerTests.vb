Imports System.IO
Imports System.Diagnostics
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Threading
Imports BrisaNix.Core.Updates

Public Class UpdateInstallerTests
    Implements IDisposable

    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath(), "brisanix-update-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The installed app folder the update is applied to.
    ''' </summary>
    Private ReadOnly _app As String = Path.Combine(_root, "app")
    Private ReadOnly _downloads As String = Path.Combine(_root, "downloads")
    ''' <summary>
    ''' Zip bytes built once per test in the constructor.
    ''' </summary>
    Private ReadOnly _zip As Byte()
    ''' <summary>
    ''' Stages reported during install, in order.
    ''' </summary>
    Private ReadOnly _stages As New List(Of UpdateStage)

    Public Sub New()
        Directory.CreateDirectory(_app)
        ' Old files: the exe to be replaced and keep.txt, which the zip doesn't contain.
        File.WriteAllText(Path.Combine(_app, "BrisaNix.exe"), "old exe")
        File.WriteAllText(Path.Combine(_app, "keep.txt"), "keep")
        Using ms As New MemoryStream()
            ' leaveOpen True keeps ms usable after the archive is disposed; disposing the archive
            ' first writes the zip's central directory, so ToArray below gets a complete file.
            Using zip As New ZipArchive(ms, ZipArchiveMode.Create, True)
                ' A new exe and a file in a subfolder that doesn't exist yet.
                For Each item In {("BrisaNix.exe", "new exe"), ("lib/extra.dll", "extra")}
                    Using w As New StreamWriter(zip.CreateEntry(item.Item1).Open())
                        w.Write(item.Item2)
                    End Using
                Next
            End Using
            _zip = ms.ToArray()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_root, True)
    End Sub

    Private Async Function InstallAsync(sha As String) As Task
        ' Every request gets the zip, whatever the URL.
        Using http As New HttpClient(New CannedHttpHandler(Function(r) New HttpResponseMessage(HttpStatusCode.OK) With {.Content = New ByteArrayContent(_zip)}))
            Dim manifest As New UpdateManifest With {.Version = "9.9.9", .UpdateZipUrl = "http://127.0.0.1/files/update.zip", .UpdateZipSha256 = sha}
            Await UpdateInstaller.InstallAsync(http, manifest, _app, _downloads, New ListProgress(_stages), CancellationToken.None)
        End Using
    End Function

    <Fact>
    Public Async Function GoodHashAppliesTheZipAndCleanupRemovesTheLeftovers() As Task
        Using sha = SHA256.Create()
            ' SHA-256 of the zip as lowercase hex without dashes, the form the manifest carries.
            Await InstallAsync(BitConverter.ToString(sha.ComputeHash(_zip)).Replace("-", "").ToLowerInvariant())
        End Using
        Assert.Equal(New UpdateStage() {UpdateStage.Downloading, UpdateStage.Verifying, UpdateStage.Applying}, _stages.ToArray())
        Assert.Equal("new exe", File.ReadAllText(Path.Combine(_app, "BrisaNix.exe")))
        ' The old exe is kept beside the new one with .old appended.
        Assert.Equal("old exe", File.ReadAllText(Path.Combine(_app, "BrisaNix.exe.old")))
        ' Subfolders inside the zip are created.
        Assert.Equal("extra", File.ReadAllText(Path.Combine(_app, "lib", "extra.dll")))

        ' Removes the .old file and the downloaded files.
        UpdateInstaller.CleanupLeftovers(_app, _downloads)
        Assert.False(File.Exists(Path.Combine(_app, "BrisaNix.exe.old")))
        Assert.Empty(Directory.GetFiles(_downloads))
        ' keep.txt stays; lib/extra.dll sits in a subfolder, so GetFiles on the app folder doesn't
        ' list it.
        Assert.Equal(New String() {"BrisaNix.exe", "keep.txt"}, Directory.GetFiles(_app).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
    End Function

    <Fact>
    Public Async Function BadHashAppliesNothing() As Task
        ' 64 zeros don't match the zip's hash, so the install throws before applying anything.
        Await Assert.ThrowsAsync(Of InvalidDataException)(Function() InstallAsync(New String("0"c, 64)))
        Assert.DoesNotContain(UpdateStage.Applying, _stages)
        Assert.Equal("old exe", File.ReadAllText(Path.Combine(_app, "BrisaNix.exe")))
        Assert.False(File.Exists(Path.Combine(_app, "BrisaNix.exe.old")))
        ' Nothing from the zip was extracted.
        Assert.False(Directory.Exists(Path.Combine(_app, "lib")))
    End Function

    <Fact>
    Public Sub WaitForPreviousInstanceWaitsOnlyForTheNamedProcess()
        ' A sleep process lasting about a second; the system needs a sleep command on its path.
        Using previous = Process.Start("sleep", "1")
            ' Without RestartArgument first, the call returns without waiting.
            UpdateInstaller.WaitForPreviousInstance({"--other", previous.Id.ToString()})
            Assert.False(previous.HasExited)
            ' With RestartArgument and the process id, it waits until that process ends.
            UpdateInstaller.WaitForPreviousInstance({UpdateInstaller.RestartArgument, previous.Id.ToString()})
            Assert.True(previous.HasExited)
            ' An ended process returns at once.
            UpdateInstaller.WaitForPreviousInstance({UpdateInstaller.RestartArgument, previous.Id.ToString()})
        End Using
    End Sub

    ''' <summary>
    ''' Adds each stage to the list at once on the reporting thread, unlike Progress(Of T), which
    ''' posts to a captured context and could record stages after InstallAsync returns.
    ''' </summary>
    Private NotInheritable Class ListProgress
        Implements IProgress(Of UpdateStage)

        ''' <summary>
        ''' The test's own list, shared rather than copied.
        ''' </summary>
        Private ReadOnly _stages As List(Of UpdateStage)

        Public Sub New(stages As List(Of UpdateStage))
            _stages = stages
        End Sub

        Public Sub Report(value As UpdateStage) Implements IProgress(Of UpdateStage).Report
            _stages.Add(value)
        End Sub
    End Class
End Class
