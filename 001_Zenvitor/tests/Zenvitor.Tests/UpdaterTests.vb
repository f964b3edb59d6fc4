Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test runs Zenvitor.exe with an update XML whose package, by default the tests' installer
''' TestApp.exe, comes from a loopback server.
''' </summary>
Public Class UpdaterTests
    Implements IClassFixture(Of FullUpdate)

    ''' <summary>
    ''' Read once from TestApp.exe and served as the package by default, so whenever it runs as the
    ''' installer it appends its own file name and arguments to the record.
    ''' </summary>
    Friend Shared ReadOnly Installer As Byte() = File.ReadAllBytes(Updater.TestApp)
    ''' <summary>
    ''' WindowName puts "^" before this prefix, so a window only matches if its title begins with
    ''' it.
    ''' </summary>
    Private Const MainWindow As String = "Software Update - "
    Private ReadOnly m_fullUpdate As FullUpdate

    ''' <summary>
    ''' xUnit creates the one FullUpdate before the first test of this class and passes it to each
    ''' instance, so the tests that read m_fullUpdate all see the same finished run.
    ''' </summary>
    Public Sub New(ByVal fullUpdate As FullUpdate)
        m_fullUpdate = fullUpdate
    End Sub

    ''' <summary>
    ''' Gives 32 upper-case hex digits with the dashes of BitConverter removed; for example, bytes
    ''' 0A FF give "0AFF".
    ''' </summary>
    Friend Shared Function MD5Of(ByVal bytes As Byte()) As String
        Return BitConverter.ToString(MD5.Create().ComputeHash(bytes)).Replace("-", "")
    End Function

    <Fact>
    Public Sub ShowsTheUpdateWindow()
        ' Hold leaves the download unanswered, so the window stays open on its downloading text
        ' and Zenvitor does not exit while the test looks at it.
        Using server As New PackageServer(Installer) With {.Hold = True},
              updater As New Updater() With {.Trace = "M:System.Windows.Forms.Control:set_Text,M:Zenvitor.My.Resources.Resources:get_update_2x"}
            updater.Fields("DownloadURL") = server.Url
            updater.Fields("Advertisement") = "<p>New in 2.0</p>"
            updater.Start()
            Assert.Equal("Software Update - MyApp v2.0", updater.WindowName(MainWindow))
            ' Mono traces each set_Text with its argument and a closing "]", so this checks that
            ' the title, Cancel and the downloading text were set in this order.
            Assert.Matches("MyApp v2.0\][\s\S]*:Cancel\][\s\S]*:Downloading update\.\.\.\]", updater.Output)
            ' At the default 96 dpi the double-size image is never read; the next test reads it at
            ' 192 dpi.
            Assert.DoesNotContain("get_update_2x", updater.Output)
            ' The advertisement panel adds 300 to the 174 of the window's height.
            Assert.EndsWith("x474", updater.XDoTool($"search --name ""^{MainWindow}"" getwindowgeometry %1"))
        End Using
    End Sub

    <Fact>
    Public Sub ShowsTheDoubleSizeImageAt200PercentDpi()
        Using server As New PackageServer(Installer) With {.Hold = True},
              updater As New Updater() With {.Dpi = 192, .Trace = "M:Zenvitor.My.Resources.Resources:get_update_2x"}
            updater.Fields("DownloadURL") = server.Url
            updater.Start()
            ' 192 dpi is twice 96, which is 200 percent.
            Assert.True(Updater.WaitFor(Function() updater.Output.Contains("get_update_2x")))
        End Using
    End Sub

    <Theory>
    <InlineData("", "Error: Invalid arguments.")>
    <InlineData("missing.xml", "Error: The update configuration could not be found.")>
    Public Sub RefusesABadStart(ByVal args As String, ByVal message As String)
        ' Start passes its args as given unless they are Nothing, so "" starts Zenvitor with no
        ' argument at all, and "missing.xml" names a file that is not in the work folder.
        Using updater As New Updater() With {.Trace = "M:System.Windows.Forms.MessageBox:Show"}
            updater.Start(args)
            Assert.True(Updater.WaitFor(Function() updater.Output.Contains(message)))
        End Using
    End Sub

    <Fact>
    Public Sub DownloadsThePackageWithProgress()
        ' PauseAtHalf sends exactly half the package and then waits 1.5 s, long enough for the
        ' progress text to show 50%.
        Using server As New PackageServer(Installer) With {.PauseAtHalf = True},
              updater As New Updater() With {.Trace = "M:System.Windows.Forms.Control:set_Text"}
            updater.Fields("DownloadURL") = server.Url
            updater.Fields("MD5") = MD5Of(Installer)
            updater.Start()
            Assert.True(updater.WaitForExit())
            Assert.Contains("(50%)]", updater.Output)
            ' The record begins with the installer's name and /SILENT, which follows from
            ' InstallType "silent".
            Assert.Matches("^\w+\.exe /SILENT", updater.Record)
        End Using
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ResumesAPartialTempFileByRange(ByVal ignoreRange As Boolean)
        ' With IgnoreRange false the server answers 206 from byte 1000; with true it answers 200
        ' with the whole package. Either way the run has to end with an installer whose MD5
        ' matches.
        Using server As New PackageServer(Installer) With {.IgnoreRange = ignoreRange}, updater As New Updater()
            updater.Fields("DownloadURL") = server.Url
            updater.Fields("MD5") = MD5Of(Installer)
            ' The name that the updater gives the package: the MD5 of URL and version, unpadded hex.
            Dim hash As Byte() = MD5.Create().ComputeHash(Encoding.ASCII.GetBytes(server.Url & "2.0"))
            ' Hex writes no leading zero, so a byte 0x0A becomes "a", not "0a", which is the
            ' unpadded form of the name.
            Dim temp As String = Path.Combine(updater.Dir, "tmp", String.Concat(hash.Select(Function(b) Hex(b).ToLower())) & ".exe.temp")
            File.WriteAllBytes(temp, Installer.Take(1000).ToArray())
            updater.Start()
            Assert.True(updater.WaitForExit())
            ' A single request asking for the rest shows that the 1000 bytes already on disk were
            ' kept.
            Assert.Equal({"bytes=1000-"}, server.Ranges)
            Assert.Matches("^\w+\.exe /SILENT", updater.Record)
        End Using
    End Sub

    <Fact>
    Public Sub RetriesAShortDownload()
        ' ShortFirst makes the first answer stop after Length \ 3 bytes. For a 3000-byte package
        ' that is 1000 bytes, so the retry has to ask for "bytes=1000-". The second answer sends
        ' the rest because Ranges.Count is then 2.
        Using server As New PackageServer(Installer) With {.ShortFirst = True}, updater As New Updater()
            updater.Fields("DownloadURL") = server.Url
            updater.Fields("MD5") = MD5Of(Installer)
            updater.Start()
            Assert.True(updater.WaitForExit())
            Assert.Equal({"", $"bytes={Installer.Length \ 3}-"}, server.Ranges)
            Assert.Matches("^\w+\.exe /SILENT", updater.Record)
        End Using
    End Sub

    <Fact>
    Public Sub RetriesARequestThatFailed()
        ' DropFirst closes the first connection before any bytes are sent. With nothing saved, the
        ' second request has no Range either.
        Using server As New PackageServer(Installer) With {.DropFirst = True}, updater As New Updater()
            updater.Fields("DownloadURL") = server.Url
            updater.Start()
            Assert.True(updater.WaitForExit())
            Assert.Equal({"", ""}, server.Ranges)
            Assert.Matches("^\w+\.exe /SILENT", updater.Record)
        End Using
    End Sub

    <Fact>
    Public Sub RetriesAPackageWithTheWrongMD5ThenRefusesIt()
        Using server As New PackageServer(Installer), updater As New Updater() With {.Trace = "M:System.Windows.Forms.MessageBox:Show"}
            updater.Fields("DownloadURL") = server.Url
            ' Thirty-two zeros never match, so every download fails its check.
            updater.Fields("MD5") = New String("0"c, 32)
            updater.Start()
            Assert.True(Updater.WaitFor(Function() updater.Output.Contains(":Update failed, downloading the update package failed.")))
            ' Four requests, none with a Range, show that each attempt downloaded the package
            ' again from the start. The empty record shows that the installer never ran.
            Assert.Equal({"", "", "", ""}, server.Ranges)
            Assert.Equal("", updater.Record)
        End Using
    End Sub

    <Fact>
    Public Sub RunsTheInstallerThenStartsTheApp()
        ' Zenvitor starts the app and may exit before the app writes its line, so the test waits
        ' for that line.
        Assert.True(Updater.WaitFor(Function() m_fullUpdate.Updater.Record.Contains("MyApp.exe")))
        ' The installer's line comes before the app's, and the app gets /fromversion with
        ' InstalledVersion 1.0.
        Assert.Matches("^\w+\.exe /SILENT\nMyApp\.exe /fromversion=1\.0\n", m_fullUpdate.Updater.Record)
    End Sub

    <Fact>
    Public Sub KillsTheRunningAppByItsPath()
        Using server As New PackageServer(Installer), updater As New Updater()
            Dim running As String = Path.Combine(updater.Dir, "app", "running")
            Dim other As String = Path.Combine(updater.Dir, "other")
            ' Two copies of sleep, one at ExecutablePath and one listed in KillAppFullPaths. Each
            ' must be gone once Zenvitor exits, and WaitForExit(0) checks this without waiting.
            File.Copy("/bin/sleep", running)
            File.Copy("/bin/sleep", other)
            Dim apps As Process() = {Process.Start(running, "60"), Process.Start(other, "60")}
            updater.Fields("DownloadURL") = server.Url
            updater.Fields("ExecutablePath") = running
            updater.Fields("KillAppFullPaths") = other
            updater.Fields("StartAppFullPath") = Path.Combine(updater.Dir, "app", "MyApp.exe")
            updater.Start()
            Assert.True(updater.WaitForExit())
            Assert.All(apps, Sub(p) Assert.True(p.WaitForExit(0)))
            Assert.True(Updater.WaitFor(Function() updater.Record.Contains("MyApp.exe /fromversion=1.0")))
        End Using
    End Sub

    <Fact>
    Public Sub ExtractsAnIncrementalUpdateWith7Zip()
        Dim zip As New MemoryStream()
        ' leaveOpen True keeps the MemoryStream usable after the archive is disposed, which is
        ' when the archive finishes writing it, so ToArray below gets a complete zip.
        Using archive As New ZipArchive(zip, ZipArchiveMode.Create, True)
            Using writer As New StreamWriter(archive.CreateEntry("new.txt").Open())
                writer.Write("2.0")
            End Using
        End Using
        Using server As New PackageServer(zip.ToArray()), updater As New Updater()
            Dim zip7 As String = Path.Combine(updater.Dir, "7z")
            File.Copy("/usr/bin/7z", zip7)
            updater.Fields("DownloadURL") = server.Url
            updater.Fields("FullUpdate") = "0"
            updater.Fields("Zip7Path") = zip7
            updater.Start()
            Assert.True(updater.WaitForExit())
            Assert.Equal("2.0", File.ReadAllText(Path.Combine(updater.Dir, "app", "new.txt")))
            ' The copy of 7z at Zip7Path must be deleted after the extraction.
            Assert.False(File.Exists(zip7))
            ' String.Join of no arguments gives "", so the app's line is its name, a space and a
            ' line feed, with no installer line before it.
            Assert.True(Updater.WaitFor(Function() updater.Record = "MyApp.exe " & vbLf))
        End Using
    End Sub

    <Fact>
    Public Sub FinishesByDeletingThePackageAndOpeningTheUrl()
        Assert.True(m_fullUpdate.Exited)
        ' The temp folder is empty after the full update, so the downloaded package was removed.
        Assert.Empty(Directory.GetFiles(Path.Combine(m_fullUpdate.Updater.Dir, "tmp")))
        Assert.Contains(":http://127.0.0.1/thanks]", m_fullUpdate.Updater.Output)
    End Sub

    <Fact>
    Public Sub CancelsAfterConfirmingAndFinishes()
        Using server As New PackageServer(Installer) With {.Hold = True},
              updater As New Updater() With {.Trace = "M:System.Windows.Forms.MessageBox:Show,M:System.Diagnostics.Process:Start"}
            updater.Fields("DownloadURL") = server.Url
            updater.Fields("OpenURL") = "http://127.0.0.1/thanks"
            updater.Start()
            updater.WindowName(MainWindow)
            Assert.True(updater.PressUntilExit("space"))
            Assert.Contains(":Are you sure you want to cancel the update?]", updater.Output)
            Assert.Contains("User cancelled", updater.Log)
            Assert.Empty(Directory.GetFiles(Path.Combine(updater.Dir, "tmp")))
            Assert.Contains(":http://127.0.0.1/thanks]", updater.Output)
        End Using
    End Sub

    <Fact>
    Public Sub AddsTheArgumentsToTheUrlWhenUrlWithArgsIs1()
        Using server As New PackageServer(Installer) With {.Hold = True},
              updater As New Updater() With {.Trace = "M:System.Diagnostics.Process:Start"}
            updater.Fields("DownloadURL") = server.Url
            updater.Fields("OpenURL") = "http://127.0.0.1/thanks?from=app"
            updater.Fields("UrlWithArgs") = "1"
            updater.Start()
            updater.WindowName(MainWindow)
            Assert.True(updater.PressUntilExit("space"))
            ' "&" joins the added arguments to the existing query. appid, iver, uver and lang come
            ' from ProductID, InstalledVersion, AvalibleVersion and DisplayLanguageCode.
            Assert.Contains(":http://127.0.0.1/thanks?from=app&appid=42&iver=1.0&uver=2.0&lang=en&hash=99999999999999999999]", updater.Output)
        End Using
    End Sub

    <Fact>
    Public Sub LogsEveryStep()
        ' The steps of the shared run must be logged in this order, from loading to completion.
        Assert.Matches("UpdaterLoad: Installed Version: 1\.0, Avalible Version: 2\.0[\s\S]*" &
                       "StartDownload: Download from: http://[\s\S]*StartDownload: Move file [\s\S]*" &
                       "ExecFullUpdate: Call: [\s\S]*ExecFullUpdate: Start application: [\s\S]*" &
                       "UpdateCompleted: Update completed", m_fullUpdate.Updater.Log)
    End Sub

    <Theory>
    <InlineData("English")>
    <InlineData("Klingon")>
    Public Sub TakesTheStringsFromTheLanguageFileOrEnglish(ByVal language As String)
        ' Both cases expect the same English title, including "Klingon", which has no language
        ' file of its own.
        Using server As New PackageServer(Installer) With {.Hold = True}, updater As New Updater()
            updater.Fields("DownloadURL") = server.Url
            updater.Fields("Language") = language
            updater.Start()
            Assert.Equal("Software Update - MyApp v2.0", updater.WindowName(MainWindow))
        End Using
    End Sub
End Class

''' <summary>
''' One full update, shared by the tests that read what it did.
''' </summary>
Public Class FullUpdate
    Implements IDisposable

    ''' <summary>
    ''' Field initializers run in order before the constructor, so Server is listening before
    ''' Updater exists and Server.Url can be read in New.
    ''' </summary>
    Friend ReadOnly Server As New PackageServer(UpdaterTests.Installer)
    Friend ReadOnly Updater As New Updater() With {.Trace = "M:System.Diagnostics.Process:Start"}
    Friend ReadOnly Exited As Boolean

    Public Sub New()
        Updater.Fields("DownloadURL") = Server.Url
        Updater.Fields("MD5") = UpdaterTests.MD5Of(UpdaterTests.Installer)
        Updater.Fields("OpenURL") = "http://127.0.0.1/thanks"
        Updater.Start()
        ' Blocks for up to 60 s, so the tests read a finished run. It stays False if Zenvitor was
        ' still running by then.
        Exited = Updater.WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Updater goes first: it kills Zenvitor if it is still running, terminates Xvfb and
        ' deletes the work folder. Only then is the listener stopped.
        Updater.Dispose()
        Server.Dispose()
    End Sub
End Class
