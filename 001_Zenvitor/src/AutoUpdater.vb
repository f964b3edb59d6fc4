Imports System.Net
Imports System.IO
Imports System.ComponentModel
Imports System.Xml

''' <summary>
''' A single update run happens in this form. Load reads the XML configuration named on the command
''' line. Shown starts a background download into a resumable ".temp" file in the temp folder, and
''' that file is checked against size and MD5. ExecUpdate then hands control back to the UI thread
''' to stop running processes and start a second worker that installs the update. Every path ends
''' the process through End, either in DisplayErrorMessage or in UpdateCompleted.
''' </summary>
Public Class AutoUpdater
    Dim m_Webclient As WebClient = Nothing
    Dim m_UpdateInfo As UpdateInfo = Nothing

    Dim m_httpRequest As HttpWebRequest = Nothing
    Dim m_httpResponse As HttpWebResponse = Nothing

    Dim m_fileStream As Stream = Nothing
    ''' <summary>
    ''' Length of the existing ".temp" file when a download resumes, so it is the byte offset sent
    ''' in the HTTP Range header; it is 0 for a fresh download or after the server ignores the
    ''' range.
    ''' </summary>
    Dim m_startPos As Long = 0
    ''' <summary>
    ''' Full size of the file, computed as the remaining response length plus m_startPos, so it
    ''' stays correct when a download resumes.
    ''' </summary>
    Dim m_totalBytes As Long = 0
    ''' <summary>
    ''' Includes the resumed bytes already on disk, so progress continues from where the earlier
    ''' attempt stopped instead of restarting at zero.
    ''' </summary>
    Dim m_downloadedBytes As Long = 0
    ''' <summary>
    ''' Limits progress-bar refreshes to about one per second, so Invoke is not called for every
    ''' buffer that is read.
    ''' </summary>
    Dim m_stopWatch As Stopwatch = Nothing

    ''' <summary>
    ''' The retry loop runs from 0 to this value, which gives four attempts in total; the error box
    ''' appears only when the last attempt fails.
    ''' </summary>
    Const MAX_RETRY_COUNT As Integer = 3

    'Display error message and quit
    Private Sub DisplayErrorMessage(ByVal message As String)
        ' Marshals to the UI thread, so it can be called from the download worker. The localized
        ' generic text comes first and the detail is appended after a blank line. End then
        ' terminates the whole process once the box is closed, so callers do not resume.
        Me.Invoke(New MethodInvoker(Sub()
                                        Dim msg As String = Lang.GetLang("UpdateFailed", "Update failed, downloading the update package failed. Please check your network connection and retry.")
                                        If Not String.IsNullOrEmpty(message) Then
                                            msg &= vbCrLf & vbCrLf & message
                                        End If
                                        MsgBox(msg, MsgBoxStyle.Critical, Lang.GetLang("SoftwareUpdate", ""))
                                        End
                                    End Sub))
    End Sub

    Private Sub buttonCancel_Click(sender As Object, e As EventArgs) Handles buttonCancel.Click
        Close()
    End Sub

    Private Sub UpdaterClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Both the Cancel button and the window's close box lead here. Answering No keeps the form
        ' open. Any other answer logs the progress and runs UpdateCompleted, which deletes the
        ' partial files and ends the process.
        If MsgBox(Lang.GetLang("UpdateCancelConfirm", ""), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Lang.GetLang("SoftwareUpdate", "")) = MsgBoxResult.No Then
            e.Cancel = True
        Else
            Logger.Instance.Info($"User cancelled: DownloadedBytes: {m_downloadedBytes}, TotalBytes: {m_totalBytes}")
            UpdateCompleted(Nothing, Nothing)
        End If
    End Sub

    Public Sub New()
        ' DPI awareness is set before InitializeComponent, so the controls are created and scaled
        ' under that mode.
        ResMgr.SetDpiAware()
        InitializeComponent()
        Application.EnableVisualStyles()
    End Sub

    Private Sub UpdaterLoad(sender As Object, e As EventArgs) Handles MyBase.Load
        Control.CheckForIllegalCrossThreadCalls = False

        Icon = My.Resources.update_icon
        Me.Font = SystemFonts.DefaultFont    'Set default font

        lblDownloadStatus.Text = ""
        picImage.Image = ResMgr.ImageUpdate

        lblDownloading.Font = New Font(SystemFonts.CaptionFont.FontFamily, SystemFonts.CaptionFont.Size, FontStyle.Bold)

        Try
            ' Element 0 is the running executable, so the path of the configuration XML is
            ' expected as the first real argument.
            Dim args() As String = Environment.GetCommandLineArgs()
            If args.Length >= 2 Then
                Dim filepath As String = args(1)
                If IO.File.Exists(filepath) Then
                    Try
                        m_UpdateInfo = New UpdateInfo()

                        'Load Configuration
                        Dim xmlDoc As XmlDocument = New XmlDocument()
                        xmlDoc.Load(filepath)
                        ' Every setting comes from child values of the single /Zenvitor/Update
                        ' node. Fields that hold URLs, the log path and the HTML are stored
                        ' Base64-encoded and are decoded here.
                        Dim nodeUpdate As XmlNode = xmlDoc.SelectSingleNode("/Zenvitor/Update")
                        m_UpdateInfo.DownloadURL = Utils.Base64.Decoder(Utils.GetXmlValue(nodeUpdate, "DownloadURL"))
                        m_UpdateInfo.ProductName = Utils.GetXmlValue(nodeUpdate, "ProductName")
                        m_UpdateInfo.ProductID = Utils.GetXmlValue(nodeUpdate, "ProductID")
                        m_UpdateInfo.ProductIdentify = Utils.GetXmlValue(nodeUpdate, "ProductIdentify")
                        m_UpdateInfo.AvalibleVersion = Utils.GetXmlValue(nodeUpdate, "AvalibleVersion")
                        m_UpdateInfo.InstalledVersion = Utils.GetXmlValue(nodeUpdate, "InstalledVersion")
                        m_UpdateInfo.ExecutablePath = Utils.GetXmlValue(nodeUpdate, "ExecutablePath")
                        m_UpdateInfo.Zip7Path = Utils.GetXmlValue(nodeUpdate, "Zip7Path")
                        m_UpdateInfo.LogFile = Utils.Base64.Decoder(Utils.GetXmlValue(nodeUpdate, "LogFile"))
                        m_UpdateInfo.DisplayLanguageName = Utils.GetXmlValue(nodeUpdate, "DisplayLanguageName")
                        m_UpdateInfo.DisplayLanguageCode = Utils.GetXmlValue(nodeUpdate, "DisplayLanguageCode")
                        m_UpdateInfo.Advertisement = Utils.Base64.Decoder(Utils.GetXmlValue(nodeUpdate, "Advertisement"))
                        ' The value is stored lowercased and trimmed, so ExecFullUpdate can
                        ' compare it directly against "silent" and "verysilent".
                        m_UpdateInfo.InstallType = Utils.GetXmlValue(nodeUpdate, "InstallType").ToLower.Trim
                        m_UpdateInfo.MD5 = Utils.GetXmlValue(nodeUpdate, "MD5")
                        m_UpdateInfo.FullUpdate = Utils.GetXmlValue(nodeUpdate, "FullUpdate") = 1
                        m_UpdateInfo.OpenUrl = Utils.Base64.Decoder(Utils.GetXmlValue(nodeUpdate, "OpenURL"))
                        m_UpdateInfo.UpdateURL = Utils.Base64.Decoder(Utils.GetXmlValue(nodeUpdate, "UpdateURL"))
                        m_UpdateInfo.UrlWithArgs = Utils.Base64.Decoder(Utils.GetXmlValue(nodeUpdate, "UrlWithArgs"))
                        Dim killAppPaths As String = Utils.GetXmlValue(nodeUpdate, "KillAppFullPaths")
                        If Not String.IsNullOrEmpty(killAppPaths) Then
                            ' The value is a comma-separated list of full executable paths. When
                            ' it is empty, KillAppFullPaths stays Nothing and StartExecUpdate
                            ' skips that step.
                            m_UpdateInfo.KillAppFullPaths = killAppPaths.Split(",")
                        End If
                        m_UpdateInfo.StartAppFullPath = Utils.GetXmlValue(nodeUpdate, "StartAppFullPath")

                        'Initialize logging system
                        Logger.Instance.LogFile = m_UpdateInfo.LogFile
                        Logger.Instance.Info($"Installed Version: {m_UpdateInfo.InstalledVersion}, Avalible Version: {m_UpdateInfo.AvalibleVersion}, Display Language: {m_UpdateInfo.DisplayLanguageName}, Install Type: {m_UpdateInfo.InstallType}")

                        'Load Language
                        Lang.Load(Utils.GetXmlValue(nodeUpdate, "Language"))
                        Me.Text = $"{Lang.GetLang("SoftwareUpdate")} - {m_UpdateInfo.ProductName} v{m_UpdateInfo.AvalibleVersion}"
                        buttonCancel.Text = Lang.GetLang("Cancel")
                        lblDownloading.Text = String.Format("{0}...", Lang.GetLang("DownloadingUpdate"), m_UpdateInfo.ProductName, m_UpdateInfo.AvalibleVersion)
                        ' Centers the heading label vertically against the image; the progress bar
                        ' sits 10 pixels below the image.
                        lblDownloading.Top = picImage.Top + (picImage.Height - lblDownloading.Height) / 2
                        progressbarDownloading.Top = picImage.Bottom + 10

                        ' A sample status string of realistic length is measured, so the form is
                        ' wide enough that the progress text does not clip next to the Cancel
                        ' button.
                        Dim statusTextWidth As Integer = TextRenderer.MeasureText("111.11 MB / 241.31 MB (10.22%)", lblDownloading.Font).Width
                        ' Takes the larger of two widths, one based on the heading label and one
                        ' based on the status text plus the button, each with a 250-pixel margin.
                        Dim formWidth As Integer = Math.Max(lblDownloading.Right + 250, lblDownloading.Left + statusTextWidth + buttonCancel.Width + 250)

                        ' Pins Cancel to the bottom-right of the client area. The progress bar is
                        ' then stretched to end at the button's right edge, and the status label
                        ' is centered on the button's height.
                        buttonCancel.Location = New Point(ClientSize.Width - buttonCancel.Width - 20, ClientSize.Height - buttonCancel.Height - 10)
                        progressbarDownloading.Width = buttonCancel.Right - progressbarDownloading.Left
                        lblDownloadStatus.Top = buttonCancel.Top + (buttonCancel.Height - lblDownloadStatus.Height) / 2

                        If Not String.IsNullOrEmpty(m_UpdateInfo.Advertisement) Then
                            ' The form grows by 300 pixels only when there is advertisement HTML.
                            ' The browser is then sized to fill the space above the button.
                            Height += 300
                            webBrowser.DocumentText = m_UpdateInfo.Advertisement
                            webBrowser.Visible = True
                        Else
                            webBrowser.Visible = False
                        End If

                        webBrowser.Height = buttonCancel.Top - webBrowser.Top - 10
                        webBrowser.Width = buttonCancel.Right - webBrowser.Left
                        Width = formWidth
                        ' Centers the form on the primary screen's working area, after the final
                        ' width and height are known.
                        Me.Location = New Point((Screen.PrimaryScreen.WorkingArea.Width - Width) / 2, (Screen.PrimaryScreen.WorkingArea.Height - Height) / 2)
                    Catch ex As Exception
                        Logger.Instance.[Error](ex)
                        DisplayErrorMessage(ex.Message)
                    End Try
                Else
                    DisplayErrorMessage("Error: The update configuration could not be found.")
                    End
                End If
            Else
                DisplayErrorMessage("Error: Invalid arguments.")
                End
            End If
        Catch ex As Exception
            Logger.Instance.[Error](ex)
            DisplayErrorMessage(ex.Message)
        End Try
    End Sub

    Private Sub UpdaterShown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' The download starts in Shown rather than in Load, on a worker thread, so the form is
        ' painted before network work begins.
        Dim backgroundWorker As New BackgroundWorker()
        AddHandler backgroundWorker.DoWork, AddressOf StartDownload
        backgroundWorker.RunWorkerAsync()
        TopMost = False
    End Sub

    Private Sub StartDownload(sender As Object, e As DoWorkEventArgs)
        ' The file name is a 32-character MD5 of the URL concatenated with the version. Running
        ' the same update again therefore reaches the same ".temp" file and resumes it. A full
        ' update downloads an installer (.exe); an incremental update downloads an archive (.zip).
        If Not m_UpdateInfo.FullUpdate Then
            m_UpdateInfo.DownloadedFile = Path.Combine(Path.GetTempPath(), $"{Utils.MD5(m_UpdateInfo.DownloadURL & m_UpdateInfo.AvalibleVersion, 32)}.zip")
        Else
            m_UpdateInfo.DownloadedFile = Path.Combine(Path.GetTempPath(), $"{Utils.MD5(m_UpdateInfo.DownloadURL & m_UpdateInfo.AvalibleVersion, 32)}.exe")
        End If
        m_UpdateInfo.DownloadedTempFile = m_UpdateInfo.DownloadedFile & ".temp"
        Logger.Instance.Info($"Download from: {m_UpdateInfo.DownloadURL}")
        Logger.Instance.Info($"Write to file: {m_UpdateInfo.DownloadedFile}")

        ' These ServicePointManager settings are process-wide and apply to every request made in
        ' the retry loop below.
        ServicePointManager.DefaultConnectionLimit = 100
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12 Or SecurityProtocolType.Ssl3
        ServicePointManager.ServerCertificateValidationCallback = AddressOf Me.ValidateServerCertificate

        ' Each pass opens the temp file, requests the data and then checks the result. A success
        ' leaves through Exit For. A failure falls through to the next pass, and on the last pass
        ' the error box ends the process.
        For retry As Integer = 0 To MAX_RETRY_COUNT
            If retry > 0 Then
                Logger.Instance.Info($"Retry: {retry}")
            End If
            Try
                If Not String.IsNullOrEmpty(m_UpdateInfo.DownloadedTempFile) Then
                    If IO.File.Exists(m_UpdateInfo.DownloadedTempFile) Then
                        ' A temp file from an earlier attempt or run is reopened. Seeking by its
                        ' length from position 0 places the stream at the end, so new bytes are
                        ' appended.
                        m_fileStream = File.Open(m_UpdateInfo.DownloadedTempFile, FileMode.Open, FileAccess.ReadWrite, FileShare.Read)
                        m_startPos = m_fileStream.Length
                        m_fileStream.Seek(m_startPos, SeekOrigin.Current)
                        Logger.Instance.Info($"Continue download at position: {m_startPos}")
                    Else
                        m_fileStream = New IO.FileStream(m_UpdateInfo.DownloadedTempFile, IO.FileMode.Create, IO.FileAccess.Write)
                        m_startPos = 0
                    End If
                End If

                'Full Update: Direct download exe
                'Incremental Update: Download zip file to Path.GetTempPath() and then unzip and replace files
                m_httpRequest = CType(WebRequest.Create(m_UpdateInfo.DownloadURL), HttpWebRequest)
                m_httpRequest.Timeout = 20000
                m_httpRequest.UserAgent = "Mozilla/5.0 (AutoUpdater/2022.11.23;) HttpWebRequest"
                m_httpRequest.Headers.Add(Utils.GetHttpAcceptLanguage)
                If m_startPos > 0 Then
                    ' Requests bytes from m_startPos to the end. For example, with 1,000 bytes on
                    ' disk the server is asked for everything from offset 1000 onward.
                    m_httpRequest.AddRange(m_startPos)
                End If
                Try
                    m_httpResponse = CType(m_httpRequest.GetResponse, HttpWebResponse)
                    If m_startPos > 0 AndAlso m_httpResponse.StatusCode <> HttpStatusCode.PartialContent Then
                        'The server ignored the range and sends the whole file, so write it from the start
                        m_fileStream.SetLength(0)
                        m_startPos = 0
                    End If
                    ' The total is derived as response length plus resume offset. For example,
                    ' 1,000 bytes on disk and a 206 response with a length of 4,000 give
                    ' m_totalBytes = 5,000.
                    If m_httpResponse.ContentLength <> m_startPos Then
                        m_totalBytes = m_httpResponse.ContentLength + m_startPos
                        m_stopWatch = New Stopwatch()
                        m_stopWatch.Start()

                        Dim stream As Stream = m_httpResponse.GetResponseStream()
                        m_downloadedBytes = m_startPos
                        ' A VB array bound is the upper index, so this buffer holds 16,385 bytes,
                        ' and each Read fills at most that many.
                        Dim buffer(16384) As Byte
                        Dim readedBytes As Long = stream.Read(buffer, 0, buffer.Length)
                        While readedBytes > 0
                            m_downloadedBytes += readedBytes
                            ' A failed write sets the read count to 0, which ends the loop. The
                            ' size check below then sees a short file and lets the next attempt
                            ' resume.
                            Try
                                m_fileStream.Write(buffer, 0, readedBytes)    ' Save to file
                                readedBytes = stream.Read(buffer, 0, buffer.Length)
                                If m_stopWatch.ElapsedMilliseconds >= 1000 Then
                                    Me.Invoke(New MethodInvoker(Sub()
                                                                    If progressbarDownloading.Style = ProgressBarStyle.Marquee Then
                                                                        progressbarDownloading.Style = ProgressBarStyle.Blocks
                                                                    End If

                                                                    ' For example, 2,500,000 of 10,000,000 bytes gives
                                                                    ' 25 here. The value is rounded to two decimals for
                                                                    ' the label and converted to the bar's integer
                                                                    ' Value.
                                                                    Dim percent As Double = Math.Round(m_downloadedBytes / CDbl(m_totalBytes) * 100, 2)
                                                                    progressbarDownloading.Value = percent
                                                                    lblDownloadStatus.Text = $"{Utils.FormatSizeFromByte(m_downloadedBytes, 2)} / {Utils.FormatSizeFromByte(m_totalBytes, 2)} ({percent}%)"

                                                                    ' Restarting the stopwatch inside the UI callback
                                                                    ' makes the next refresh wait another full second.
                                                                    m_stopWatch.Reset()
                                                                    m_stopWatch.Start()
                                                                End Sub))
                                End If
                            Catch ex As Exception
                                'Write file error
                                readedBytes = 0
                            End Try
                        End While
                        If stream IsNot Nothing Then
                            stream.Close()
                        End If
                        If m_fileStream IsNot Nothing Then
                            m_fileStream.Close()
                        End If
                    End If

                    'Check file size
                    If IO.File.Exists(m_UpdateInfo.DownloadedTempFile) Then
                        Dim downloadedFileinfo As New IO.FileInfo(m_UpdateInfo.DownloadedTempFile)
                        If downloadedFileinfo.Length = m_totalBytes Then
                            If Not HasExpectedHash(m_UpdateInfo.DownloadedTempFile) Then
                                Logger.Instance.Warn($"Downloaded file hash does not match expected MD5: {m_UpdateInfo.MD5}, try again")
                                ' A file whose hash does not match is deleted rather than resumed,
                                ' so the next attempt downloads it from scratch.
                                Utils.DeleteFile(m_UpdateInfo.DownloadedTempFile)
                                If retry >= MAX_RETRY_COUNT Then
                                    DisplayErrorMessage(Lang.GetLang("UpdateFailed"))
                                End If
                                Continue For
                            End If
                            'Rename downloaded file
                            Try
                                If IO.File.Exists(m_UpdateInfo.DownloadedFile) Then
                                    Try
                                        File.Delete(m_UpdateInfo.DownloadedFile)
                                    Catch ex As Exception
                                        ' If an older file with the final name cannot be deleted,
                                        ' a random segment is inserted before the extension, and
                                        ' the new file is moved to that name instead.
                                        m_UpdateInfo.DownloadedFile = Path.Combine(Path.GetDirectoryName(m_UpdateInfo.DownloadedFile), Path.GetFileNameWithoutExtension(m_UpdateInfo.DownloadedFile) & Path.GetRandomFileName() & Path.GetExtension(m_UpdateInfo.DownloadedFile))
                                        Logger.Instance.[Error](ex)
                                    End Try
                                End If
                                IO.File.Move(m_UpdateInfo.DownloadedTempFile, m_UpdateInfo.DownloadedFile)
                                Logger.Instance.Warn($"Move file '{m_UpdateInfo.DownloadedTempFile}' to '{m_UpdateInfo.DownloadedFile}'")
                                'ExecUpdate allready handled thread calls
                                ExecUpdate()
                                Exit For
                            Catch ex As Exception
                                Logger.Instance.[Error](ex)
                                If retry >= MAX_RETRY_COUNT Then
                                    DisplayErrorMessage(ex.Message)
                                End If
                            End Try
                        Else
                            Logger.Instance.Warn($"Downloaded file length: {downloadedFileinfo.Length} <> Server response file length: {m_totalBytes}, try again")
                            If retry >= MAX_RETRY_COUNT Then
                                DisplayErrorMessage(Lang.GetLang("UpdateFailed"))
                            End If
                        End If

                    End If
                Catch ex As Exception
                    Logger.Instance.[Error](ex)
                    If m_fileStream IsNot Nothing Then
                        m_fileStream.Close()
                    End If
                    ' A protocol error from the server, such as a rejected range, leaves the
                    ' partial file unusable. The file is deleted so the next pass starts from
                    ' offset 0.
                    If ex.GetType.ToString = "System.Net.WebException" AndAlso DirectCast(ex, WebException).Status = WebExceptionStatus.ProtocolError Then
                        'The requested range was not satisfiable, delete the file and try again
                        Try
                            If m_fileStream IsNot Nothing Then
                                File.Delete(m_UpdateInfo.DownloadedTempFile)
                            End If
                        Catch ex2 As Exception
                        End Try
                    End If
                    If retry >= MAX_RETRY_COUNT Then
                        DisplayErrorMessage(ex.Message)
                    End If
                End Try
            Catch ex As Exception
                Logger.Instance.[Error](ex)
                DisplayErrorMessage(ex.Message)
            End Try
        Next
    End Sub

    Private Function HasExpectedHash(ByVal filePath As String) As Boolean
        ' An MD5 that is missing or blank skips verification and accepts any file that reaches the
        ' expected size.
        If String.IsNullOrEmpty(m_UpdateInfo.MD5) OrElse String.IsNullOrEmpty(m_UpdateInfo.MD5.Trim()) Then
            Return True
        End If
        Using hasher As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                ' The hash is built as uppercase hex with the dashes removed and then compared
                ' without regard to case, so a lowercase MD5 in the configuration also matches.
                Dim hash As String = BitConverter.ToString(hasher.ComputeHash(fs)).Replace("-", "")
                Return String.Equals(hash, m_UpdateInfo.MD5.Trim(), StringComparison.OrdinalIgnoreCase)
            End Using
        End Using
    End Function

    Private Function ValidateServerCertificate(
              ByVal sender As Object,
              ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate,
              ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain,
              ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        ' A certificate is accepted only when the platform reports no policy errors.
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    Private Sub ExecUpdate()
        Try
            ' Invoke blocks the download worker until StartExecUpdate returns, which happens once
            ' the install worker has been started. If the marshal fails, the process ends.
            Me.Invoke(New MethodInvoker(Sub() StartExecUpdate()))
        Catch ex As Exception
            End
        End Try
    End Sub

    Private Sub StartExecUpdate()
        Logger.Instance.Info("Update start...")
        lblDownloading.Text = Lang.GetLang("InstallingUpdates", "Updates are being installed...")
        lblDownloadStatus.Visible = False
        progressbarDownloading.Style = ProgressBarStyle.Marquee

        'Try kill app
        Try
            ' Processes are found by the executable's base name. Only those whose main module path
            ' matches ExecutablePath exactly, including case, are killed. Errors from this whole
            ' block are logged and installation continues.
            Dim proc As Process() = Process.GetProcessesByName(Path.GetFileNameWithoutExtension(m_UpdateInfo.ExecutablePath))
            If proc.Length > 0 Then
                For Each p As Process In proc
                    If p.MainModule.FileName = m_UpdateInfo.ExecutablePath Then
                        p.Kill()
                        Logger.Instance.Warn($"Killed process: {p.MainModule.FileName}")
                    End If
                Next
            End If
        Catch ex As Exception
            Logger.Instance.[Error](ex)
        End Try

        Try
            If m_UpdateInfo.KillAppFullPaths IsNot Nothing AndAlso m_UpdateInfo.KillAppFullPaths.Length > 0 Then
                For Each appFullPath As String In m_UpdateInfo.KillAppFullPaths
                    Logger.Instance.Warn($"Try kill process: {appFullPath}")
                    Dim proc As Process() = Process.GetProcessesByName(Path.GetFileNameWithoutExtension(appFullPath))
                    If proc.Length > 0 Then
                        For Each p As Process In proc
                            Try
                                ' Unlike the check above, this comparison ignores case. Each
                                ' process is handled in its own Try, so one inaccessible process
                                ' does not stop the others from being checked.
                                If p.MainModule.FileName.ToLower = appFullPath.ToLower Then
                                    p.Kill()
                                    Logger.Instance.Warn($"Killed process: {p.MainModule.FileName}")
                                End If
                            Catch ex As Exception
                                Logger.Instance.[Error](ex)
                            End Try
                        Next
                    End If
                Next
            End If
        Catch ex As Exception
        End Try


        Dim backgroundWorker As New BackgroundWorker()
        ' Installation runs off the UI thread so the marquee keeps animating. FullUpdate decides
        ' whether the downloaded installer is run or the archive is extracted.
        AddHandler backgroundWorker.DoWork, Sub()
                                                 If m_UpdateInfo.FullUpdate Then
                                                     ExecFullUpdate()
                                                 Else
                                                     ExecIncrementalUpdate()
                                                 End If
                                             End Sub
        ' Whichever install path runs, completion is routed to UpdateCompleted, which cleans up
        ' and ends the process.
        AddHandler backgroundWorker.RunWorkerCompleted, AddressOf UpdateCompleted
        backgroundWorker.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Runs both after installation and after the user cancels, with Nothing for both arguments. It
    ''' deletes the temp and final download files, then optionally opens OpenUrl, and always ends
    ''' the process.
    ''' </summary>
    Private Sub UpdateCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        Logger.Instance.Info("Update completed ...")
        Utils.DeleteFile(m_UpdateInfo.DownloadedTempFile)
        Utils.DeleteFile(m_UpdateInfo.DownloadedFile)
        Try
            If Not String.IsNullOrEmpty(m_UpdateInfo.OpenUrl) Then
                ' With UrlWithArgs set to "1", the product ID, both versions, the language code
                ' and a UID are added as query parameters. They are joined with "&" when the URL
                ' already has a "?", and with "?" otherwise.
                If m_UpdateInfo.UrlWithArgs = "1" Then
                    Dim args As String = $"appid={m_UpdateInfo.ProductID}&iver={m_UpdateInfo.InstalledVersion}&uver={m_UpdateInfo.AvalibleVersion}&lang={m_UpdateInfo.DisplayLanguageCode}&hash={Utils.GetUID}"
                    If m_UpdateInfo.OpenUrl.Contains("?") Then
                        m_UpdateInfo.OpenUrl = $"{m_UpdateInfo.OpenUrl}&{args}"
                    Else
                        m_UpdateInfo.OpenUrl = $"{m_UpdateInfo.OpenUrl}?{args}"
                    End If
                End If
                Process.Start(m_UpdateInfo.OpenUrl)
                Logger.Instance.Info($"Open Url: {m_UpdateInfo.OpenUrl}")
            End If
        Catch ex As Exception
            Logger.Instance.[Error](ex)
        Finally
            End
            Dim thisApp As Process = Process.GetCurrentProcess()
            thisApp.Kill()
        End Try
    End Sub

    ''' <summary>
    ''' Runs the downloaded installer and waits for it to finish. An InstallType of "silent" or
    ''' "verysilent" becomes the argument "/SILENT" or "/VERYSILENT"; any other value runs it
    ''' without arguments.
    ''' </summary>
    Private Sub ExecFullUpdate()
        Try
            Dim installer As New Process
            'Full Update: Call exe
            installer.StartInfo.FileName = m_UpdateInfo.DownloadedFile
            If m_UpdateInfo.InstallType = "silent" OrElse m_UpdateInfo.InstallType = "verysilent" Then
                installer.StartInfo.Arguments = "/" & m_UpdateInfo.InstallType.ToUpper
            End If
            Logger.Instance.Info($"Call: {installer.StartInfo.FileName} {installer.StartInfo.Arguments}")
            installer.Start()
            installer.WaitForExit()
            Logger.Instance.Info($"Call exit code: {installer.ExitCode}")
            ' A nonzero exit code shows an error box, runs the same installer again interactively
            ' without arguments, starts the application and then ends the process. The normal
            ' start below is not reached in that case.
            If installer.ExitCode <> 0 Then
                MsgBox($"A fatal error (code: {installer.ExitCode}) occurred during the actual installation process. {vbCrLf}Try to manually install this update.", MsgBoxStyle.Critical, Lang.GetLang("SoftwareUpdate"))
                installer.StartInfo.Arguments = Nothing
                installer.Start()
                installer.WaitForExit()
                'Start App
                Process.Start(m_UpdateInfo.ExecutablePath, $"/fromversion={m_UpdateInfo.InstalledVersion}") 'Version
                End
            End If
            ' StartAppFullPath takes precedence over ExecutablePath, but only when the file
            ' exists. The application receives the previously installed version in
            ' "/fromversion=".
            If Not String.IsNullOrEmpty(m_UpdateInfo.StartAppFullPath) AndAlso IO.File.Exists(m_UpdateInfo.StartAppFullPath) Then
                Process.Start(m_UpdateInfo.StartAppFullPath, $"/fromversion={m_UpdateInfo.InstalledVersion}") 'Version
            Else
                'Start App
                Process.Start(m_UpdateInfo.ExecutablePath, $"/fromversion={m_UpdateInfo.InstalledVersion}") 'Version
            End If
            Logger.Instance.Info($"Start application: {m_UpdateInfo.ExecutablePath}")
        Catch ex As Exception
            Logger.Instance.[Error](ex)
            DisplayErrorMessage(ex.Message)
        End Try
    End Sub

    Private Sub ExecIncrementalUpdate()
        Try
            unzipReplaceFiles()
            'Start App
            Process.Start(m_UpdateInfo.ExecutablePath)
            Logger.Instance.Info($"Start application: {m_UpdateInfo.ExecutablePath}")
        Catch ex As Exception
            Logger.Instance.[Error](ex)
            DisplayErrorMessage(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Extracts the downloaded archive over the application's directory with 7-Zip. "x" keeps
    ''' folder paths, "-y" answers yes to overwrite prompts, and "-o" sets the target. If Zip7Path
    ''' does not exist, nothing is extracted and no error is shown.
    ''' </summary>
    Private Sub unzipReplaceFiles()
        Try
            'Incremental Update: 7z.exe x -y source.zip
            If IO.File.Exists(m_UpdateInfo.Zip7Path) Then
                Dim args As String = $"x -y -o""{Path.GetDirectoryName(m_UpdateInfo.ExecutablePath)}"" ""{m_UpdateInfo.DownloadedFile}"""
                Dim p As Process = New Process
                With p.StartInfo
                    .FileName = m_UpdateInfo.Zip7Path
                    .UseShellExecute = False
                    .RedirectStandardOutput = True
                    .RedirectStandardError = True
                    .CreateNoWindow = True
                    .Arguments = args
                End With
                Logger.Instance.Info($"Call: {p.StartInfo.FileName} {p.StartInfo.Arguments}")

                p.Start()
                ' Both redirected pipes are read asynchronously, so their buffers keep draining
                ' while WaitForExit blocks.
                p.BeginOutputReadLine()
                p.BeginErrorReadLine()
                p.WaitForExit()
                Logger.Instance.Info($"Call exit code: {p.ExitCode}")
                If p.ExitCode <> 0 Then
                    ' Choosing Retry calls this method again recursively. It repeats until
                    ' extraction succeeds or the user cancels.
                    If MsgBox(Lang.GetLang("UpdateFailed"), MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, Lang.GetLang("SoftwareUpdate")) = MsgBoxResult.Retry Then
                        unzipReplaceFiles()
                    End If
                Else
                    ' After a successful extraction, the 7-Zip executable named in the
                    ' configuration is deleted.
                    Utils.DeleteFile(m_UpdateInfo.Zip7Path)
                End If
            End If
        Catch ex As Exception
            Logger.Instance.[Error](ex)
        End Try
    End Sub

End Class
