Imports System.IO
Imports System.Text
Imports System.Threading

''' <summary>
''' Runs Zenvitor.exe as README starts it (stubs/zenvitor), on an Xvfb display of its own, in a
''' work folder that holds the update XML, the log, the temp folder (TMPDIR), the tests' app
''' (app/MyApp.exe) and the record that the tests' installer and app add lines to.
''' </summary>
Friend Class Updater
    Implements IDisposable

    Private Shared ReadOnly Base64Fields As String() = {"DownloadURL", "LogFile", "Advertisement", "OpenURL", "UpdateURL", "UrlWithArgs"}
    Private ReadOnly m_output As New StringBuilder()
    Private m_display As Process
    Private m_displayName As String
    Private m_process As Process

    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>The elements of /Zenvitor/Update, in plain text.</summary>
    Public ReadOnly Fields As New Dictionary(Of String, String)
    ''' <summary>Methods that Mono traces, with their arguments, to the output.</summary>
    Public Property Trace As String
    Public Property Dpi As Integer = 96

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Dir, "tmp"))
        Directory.CreateDirectory(Path.Combine(Dir, "app"))
        File.Copy(TestApp, Path.Combine(Dir, "app", "MyApp.exe"))
        Fields("ProductName") = "MyApp"
        Fields("ProductID") = "42"
        Fields("AvalibleVersion") = "2.0"
        Fields("InstalledVersion") = "1.0"
        Fields("InstallType") = "silent"
        Fields("FullUpdate") = "1"
        Fields("Language") = "English"
        Fields("DisplayLanguageCode") = "en"
        Fields("ExecutablePath") = Path.Combine(Dir, "app", "MyApp.exe")
        Fields("LogFile") = Path.Combine(Dir, "update.log")
    End Sub

    Public Shared ReadOnly Property TestApp As String
        Get
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestApp.exe")
        End Get
    End Property

    ''' <summary>Starts Zenvitor with args, by default the update XML written from Fields.</summary>
    Public Sub Start(Optional ByVal args As String = Nothing)
        Dim xml As New XElement("Zenvitor", New XElement("Update", Fields.Select(Function(f) New XElement(f.Key,
            If(Base64Fields.Contains(f.Key), Convert.ToBase64String(Encoding.UTF8.GetBytes(f.Value)), f.Value)))))
        xml.Save(Path.Combine(Dir, "update.xml"))

        m_display = New Process()
        m_display.StartInfo = New ProcessStartInfo("Xvfb", $"-displayfd 1 -dpi {Dpi} -screen 0 1280x800x24 -nolisten tcp -noreset") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        m_display.Start()
        m_displayName = ":" & m_display.StandardOutput.ReadLine()

        Dim root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", ".."))
        Dim info As New ProcessStartInfo(Path.Combine(root, "stubs", "zenvitor"), If(args, $"""{Path.Combine(Dir, "update.xml")}""")) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.EnvironmentVariables("DISPLAY") = m_displayName
        info.EnvironmentVariables("TMPDIR") = Path.Combine(Dir, "tmp")
        info.EnvironmentVariables("TESTAPP_RECORD") = Path.Combine(Dir, "record")
        info.EnvironmentVariables("MONO_ENV_OPTIONS") = If(Trace Is Nothing, "", "--trace=" & Trace)
        m_process = New Process() With {.StartInfo = info}
        AddHandler m_process.OutputDataReceived, AddressOf OnData
        AddHandler m_process.ErrorDataReceived, AddressOf OnData
        m_process.Start()
        m_process.BeginOutputReadLine()
        m_process.BeginErrorReadLine()
    End Sub

    Private Sub OnData(sender As Object, e As DataReceivedEventArgs)
        SyncLock m_output
            m_output.AppendLine(e.Data)
        End SyncLock
    End Sub

    Public ReadOnly Property Output As String
        Get
            SyncLock m_output
                Return m_output.ToString()
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property Log As String
        Get
            Return ReadText("update.log")
        End Get
    End Property

    ''' <summary>The lines of the tests' installer and app, in the order they ran.</summary>
    Public ReadOnly Property Record As String
        Get
            Return ReadText("record")
        End Get
    End Property

    Private Function ReadText(ByVal name As String) As String
        Dim file As String = Path.Combine(Dir, name)
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function

    ''' <summary>Waits up to 60 s for the condition; false when it never held.</summary>
    Public Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While Not condition()
            If watch.Elapsed.TotalSeconds > 60 Then Return False
            Thread.Sleep(200)
        End While
        Return True
    End Function

    Public Function WaitForExit() As Boolean
        Return m_process.WaitForExit(60000)
    End Function

    ''' <summary>The name of the first window on the display whose name starts with prefix.</summary>
    Public Function WindowName(ByVal prefix As String) As String
        Dim name As String = Nothing
        WaitFor(Function()
                    name = XDoTool($"search --name ""^{prefix}"" getwindowname %1")
                    Return name <> ""
                End Function)
        Return name
    End Function

    ''' <summary>Presses key on the focused window, every half second, until Zenvitor exits.</summary>
    Public Function PressUntilExit(ByVal key As String) As Boolean
        Return WaitFor(Function()
                           XDoTool("key " & key)
                           Return m_process.WaitForExit(500)
                       End Function)
    End Function

    Public Function XDoTool(ByVal args As String) As String
        Dim info As New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.EnvironmentVariables("DISPLAY") = m_displayName
        Using p As Process = Process.Start(info)
            Dim text As String = p.StandardOutput.ReadToEnd().Trim()
            p.WaitForExit()
            Return text
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_process IsNot Nothing AndAlso Not m_process.HasExited Then m_process.Kill()
        If m_display IsNot Nothing Then
            ' Terminated, not killed, so that Xvfb frees its display number for the next test.
            Process.Start("kill", m_display.Id.ToString()).WaitForExit()
            m_display.WaitForExit()
        End If
        Directory.Delete(Dir, True)
    End Sub
End Class
