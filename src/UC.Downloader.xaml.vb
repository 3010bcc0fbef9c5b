' Implements one downloader panel that turns a pasted link into a file by running yt-dlp twice:
' once to scan the link and once to download it. The LINK button checks the clipboard text and
' starts DLP_SCAN, which reads the title, thumbnail and live flag from yt-dlp's JSON while
' FORMATS_CYCLE animates the format LEDs. A successful scan sets LinkLoaded. The START button then
' builds the caption and format arguments and runs DLP_DOWNLOAD. Its output lines go through
' procDataReceived into a section state and progress figures, which the ProgressChanged handler
' shows. Pressing START again while that worker exists asks yt-dlp to stop with Ctrl+C. The
' panel's Tag is its index into the Module_Main setting arrays, which the format and option
' buttons change and save to My.Settings.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Class UC_Downloader
    ''' <summary>
    ''' Receives the few fields read from yt-dlp's JSON dump; the deserializer ignores other JSON
    ''' fields. Is_live is nullable, so a missing or null "is_live" leaves it without a value, which
    ''' the scan handler treats as not live.
    ''' </summary>
    Private Class VideoInfo
        <JsonPropertyName("title")>
        Public Property Title As String
        <JsonPropertyName("thumbnail")>
        Public Property Thumbnail As String

        <JsonPropertyName("is_live")>
        Public Property Is_live As Nullable(Of Boolean)
    End Class
    ''' <summary>
    ''' Stage of the running download, inferred from yt-dlp output lines. COMMAND_START_Click sets
    ''' one of the four Start values from the captions and audio settings. procDataReceived advances
    ''' the stage on each "[download] Destination:" line and sets Merge on "[Merger]". The
    ''' ProgressChanged handler turns Merge into Merging once it has shown the merge message. Finish
    ''' is set only after a successful completion.
    ''' </summary>
    Private Enum DownloadingSections
        StartVideoAudio
        StartVideoAudioCaptions
        StartAudio
        StartAudioCaptions
        Video
        Audio
        Merge
        Merging
        Finish
    End Enum
    ''' <summary>
    ''' Latest figures parsed from a progress line: Rate and ETA as trimmed text, and Percentage
    ''' clamped to 0 to 100. They are written on the output reader threads and read by the
    ''' ProgressChanged handler on the UI thread.
    ''' </summary>
    Public Structure ProgressInfos
        Public Rate As String
        Public ETA As String
        Public Percentage As Integer
    End Structure
    ''' <summary>
    ''' DLP_SCAN and DLP_DOWNLOAD are created for each run and set back to Nothing when their
    ''' completion handlers finish. A DLP_DOWNLOAD that is not Nothing is what makes the START
    ''' button act as STOP.
    ''' </summary>
    Public WithEvents DLP_SCAN As System.ComponentModel.BackgroundWorker
    Public WithEvents DLP_DOWNLOAD As System.ComponentModel.BackgroundWorker
    Public DownloaderURL As String
    Public DownloaderLogTitle As String
    ''' <summary>
    ''' Text shown by the LOG button. It is cleared when a new link is scanned or a download starts.
    ''' The scan and download result handlers append to it, and so do the output readers, which hold
    ''' SyncLock on it.
    ''' </summary>
    Public DownloaderLog As StringBuilder = New StringBuilder()
    ''' <summary>
    ''' Set from the yt-dlp exit code, nonzero meaning error, by both DoWork methods and checked by
    ''' their completion handlers.
    ''' </summary>
    Public DownloaderError As Boolean
    ''' <summary>
    ''' True only after a scan succeeds and the video is not live; COMMAND_START_Click refuses to
    ''' start while it is False.
    ''' </summary>
    Public LinkLoaded As Boolean
    Public Title As String
    Public ThumbNail As String
    Public Is_live As Boolean
    ''' <summary>
    ''' CaptionsLine holds space-separated caption options and is empty when captions are off;
    ''' CommandLine holds the yt-dlp --format selector. Both are built on the UI thread before
    ''' DLP_DOWNLOAD starts and are read by its DoWork.
    ''' </summary>
    Private CaptionsLine As String
    Private CommandLine As String
    ''' <summary>
    ''' Matches a percentage such as "45.3%" or "45%"; only the first match on a line is used.
    ''' </summary>
    Private ReadOnly RX_PERCENT As Regex = New Regex("[0-9]*\.[0-9]+%|[0-9]+%")
    ''' <summary>
    ''' Matches a rate with one to three integer digits and one or two decimals in KiB/s or MiB/s,
    ''' for example "512.00KiB/s". Other units do not match, so the previous rate stays on screen.
    ''' </summary>
    Private ReadOnly RX_RATE As Regex = New Regex("(\d{1,3}\.\d{1,2}KiB\/s|\d{1,3}\.\d{1,2}MiB\/s)")
    ''' <summary>
    ''' Matches "ETA" followed by m:s or h:m:s, for example "ETA 01:23" or "ETA 1:02:03".
    ''' </summary>
    Private ReadOnly RX_ETA As Regex = New Regex("ETA\s+(\d{1,2}\:\d{1,2}\:\d{1,2}|\d{1,2}\:\d{1,2})")
    ''' <summary>
    ''' Holds the last regex match; only procDataReceived uses it, and only inside the log lock.
    ''' </summary>
    Private RX As Match
    Public ProgressInfo As ProgressInfos
    Private DownloadingSection As DownloadingSections
    Public WithEvents FORMATS_CYCLE As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Index, 0 to 5, of the LED lit by the scan animation. FORMATS_CYCLE_DoWork advances it and
    ''' its ProgressChanged handler reads it.
    ''' </summary>
    Public CurrentFormatCycle As Integer
#Region "LINK, LOG, START"
    ''' <summary>
    ''' Win32 console functions used to stop a running yt-dlp with Ctrl+C instead of killing it.
    ''' CTRL_C_EVENT is the value GenerateConsoleCtrlEvent takes for a Ctrl+C signal.
    ''' </summary>
    Public Class CTRL
        Friend Const CTRL_C_EVENT = 0

        Public Delegate Function ConsoleCtrlDelegate(ByVal CtrlType As UInteger) As Boolean
        <DllImport("kernel32.dll")>
        Friend Shared Function GenerateConsoleCtrlEvent(ByVal dwCtrlEvent As UInteger, ByVal dwProcessGroupId As UInteger) As Boolean
        End Function
        <DllImport("kernel32.dll", SetLastError:=True)>
        Friend Shared Function AttachConsole(ByVal dwProcessId As UInteger) As Boolean
        End Function
        <DllImport("kernel32.dll", ExactSpelling:=True, SetLastError:=True)>
        Friend Shared Function FreeConsole() As Boolean
        End Function
        <DllImport("kernel32.dll")>
        Public Shared Function SetConsoleCtrlHandler(ByVal HandlerRoutine As ConsoleCtrlDelegate, ByVal Add As Boolean) As Boolean
        End Function
    End Class
    ''' <summary>
    ''' Checks the clipboard in order: beta expiry, text present, URL pattern, then not already used
    ''' by another panel. After that it resets the panel and starts the scan and the LED animation.
    ''' A failed check shows a message and returns with the current link and state unchanged.
    ''' </summary>
    Private Sub COMMAND_LINK_Click(sender As Object, e As RoutedEventArgs) Handles COMMAND_LINK.Click
        ' BETA TEST EXPIRED
        If Module_Main.BetaExpired = True Then
            ' MESSAGE
            Dim alert = New Window_Message()
            alert.MESSAGE_ORIGIN.Text = String.Format("{0}", CInt(Tag) + 1)
            alert.MESSAGE_TITLE.Text = String.Format("{0}", "TUBE4  BETA  MESSAGE")
            alert.MESSAGE_TEXT.Text = String.Format("{0}{1}{2}{3}", "Thank you for trying this program. However, this current ‘BETA’ test version of TUBE4 has expired!", Environment.NewLine, Environment.NewLine, "Please update to a newer BETA version. Thank You.")
            alert.ShowDialog()
            ' EXIT
            Exit Sub
        End If
        ' PASTE - CLIPBOARD
        If Not Clipboard.ContainsText Or String.IsNullOrWhiteSpace(Clipboard.GetText.Trim()) Then
            ' MESSAGE
            Dim alert = New Window_Message() With {.Owner = Window.GetWindow(Application.Current.MainWindow)}
            alert.MESSAGE_ORIGIN.Text = String.Format("{0}", CInt(Tag) + 1)
            alert.MESSAGE_TITLE.Text = String.Format("{0}", "TEXT  ERROR")
            alert.MESSAGE_TEXT.Text = String.Format("{0}", "You are trying to paste something that is not text. Maybe you copied a link but then you inadvertently copied something else overwriting your previous text.")
            alert.ShowDialog()
            ' EXIT
            Exit Sub
        End If
        ' TEXT - REGEX
        Dim URL_RX As String = "http(s)?://([\w+?\.\w+])+([a-zA-Z0-9\~\!\@\#\$\%\^\&\*\(\)_\-\=\+\\\/\?\.\:\;\'\,]*)?"
        ' The pattern is searched for, not anchored, so text that merely contains an http or https
        ' address passes; the whole trimmed text is what gets stored as the link.
        If Not System.Text.RegularExpressions.Regex.IsMatch(Clipboard.GetText.Trim(), URL_RX) Then
            ' MESSAGE
            Dim alert = New Window_Message() With {.Owner = Window.GetWindow(Application.Current.MainWindow)}
            alert.MESSAGE_ORIGIN.Text = String.Format("{0}", CInt(Tag) + 1)
            alert.MESSAGE_TITLE.Text = String.Format("{0}", "URL  ERROR")
            alert.MESSAGE_TEXT.Text = String.Format("{0}", "You are trying to paste something that is not a valid URL. Maybe you copied a link but then inadvertently copied something else. Please re-select a valid URL.")
            alert.ShowDialog()
            ' EXIT
            Exit Sub
        End If
        ' DUPLICATE PASTE - CLIPBOARD
        For u As Integer = 0 To Module_Main.Downloader.Length - 1
            ' The panel's own index is skipped, so pasting the link it already holds is allowed
            ' and just scans it again.
            If u <> CInt(Tag) Then
                If Clipboard.GetText.Trim() = Module_Main.Downloader(u).DownloaderURL Then
                    ' MESSAGE
                    Dim alert = New Window_Message() With {.Owner = Window.GetWindow(Application.Current.MainWindow)}
                    alert.MESSAGE_ORIGIN.Text = String.Format("{0}", CInt(Tag) + 1)
                    alert.MESSAGE_TITLE.Text = String.Format("{0}", "DUPLICATE  URL  ERROR")
                    alert.MESSAGE_TEXT.Text = String.Format("{0}", "You are trying to paste a URL that already exists in a different downloader. You are trying to download the same thing to the same place. Not recommended!")
                    alert.ShowDialog()

                    Exit Sub
                End If
            End If
        Next
        ' THUMBNAIL
        DownloaderURL = Clipboard.GetText.Trim()
        ' Restores the default thumbnail so the previous video's image is not shown while the new
        ' link is scanned.
        THUMBNAIL_IMAGE_BORDER.Background = Brushes.Transparent
        THUMBNAIL_IMAGE_DEFAULT.Source = New BitmapImage(New Uri("/Resources/videothumb.png", UriKind.Relative))
        THUMBNAIL_TOOLTIP.Text = String.Empty
        ' LOG
        COMMAND_LOG_LED.Background = Brushes.DarkSlateGray
        ' The command grid stays disabled until DLP_SCAN_RunWorkerCompleted re-enables it, so no
        ' second scan or download can start meanwhile. Clearing LinkLoaded makes START refuse if
        ' this scan fails.
        Me.COMMAND_GRID.IsEnabled = False
        DownloaderLogTitle = String.Empty
        DownloaderLog.Clear()
        DownloaderError = False
        LinkLoaded = False
        ' FEEDBACK
        FEEDBACK_MESSAGE.Text = String.Format("{0}", "Please wait... Link is being scanned.")
        ' FORMAT SET
        FORMAT_4K_LED.Background = Brushes.DarkSlateGray
        FORMAT_2K_LED.Background = Brushes.DarkSlateGray
        FORMAT_1080_LED.Background = Brushes.DarkSlateGray
        FORMAT_720_LED.Background = Brushes.DarkSlateGray
        FORMAT_480_LED.Background = Brushes.DarkSlateGray
        FORMAT_AUDIO_LED.Background = Brushes.DarkSlateGray
        ' CYCLE ANIMATION LED
        Me.FORMATS_CYCLE = New System.ComponentModel.BackgroundWorker() With {
                                        .WorkerSupportsCancellation = True,
                                        .WorkerReportsProgress = True
                                        }
        ' The animation runs until the scan completion handler cancels it; its own completion then
        ' relights the LED for the saved format.
        Me.FORMATS_CYCLE.RunWorkerAsync()
        ' BACKGROUND WORKER
        Me.DLP_SCAN = New System.ComponentModel.BackgroundWorker() With {
                                        .WorkerSupportsCancellation = False
                                        }
        ' The scan cannot be cancelled; it ends when yt-dlp exits.
        Me.DLP_SCAN.RunWorkerAsync()
    End Sub
    Private Sub DLP_SCAN_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles DLP_SCAN.DoWork
        ' START DOWNLOADER
        Using Process As Process = New Process()
            ' yt-dlp is run from the bin folder under the application's startup path. -J asks for
            ' the video's information as JSON, and --no-playlist limits it to the single video.
            ' "--" ends the options so the link is never read as one. Each ArgumentList entry is
            ' passed as a single argument, so a link with spaces or quotes is not split.
            Process.StartInfo.WorkingDirectory = System.Windows.Forms.Application.StartupPath
            Process.StartInfo.FileName = "bin" & System.IO.Path.DirectorySeparatorChar & "yt-dlp.exe"
            Process.StartInfo.ArgumentList.Add("--no-playlist")
            Process.StartInfo.ArgumentList.Add("--list-formats")
            Process.StartInfo.ArgumentList.Add("-J")
            Process.StartInfo.ArgumentList.Add("--")
            Process.StartInfo.ArgumentList.Add(DownloaderURL)
            Process.StartInfo.UseShellExecute = False
            Process.StartInfo.CreateNoWindow = True
            Process.StartInfo.RedirectStandardOutput = True
            Process.StartInfo.RedirectStandardError = True
            Process.StartInfo.StandardOutputEncoding = Encoding.UTF8
            Process.StartInfo.StandardErrorEncoding = Encoding.UTF8
            Process.Start()
            ' Standard error is read in the background while standard output is read to the end
            ' before WaitForExit, so the child is not blocked on a full pipe while this thread
            ' waits. On a nonzero exit code the result becomes the error text, which the completed
            ' handler shows.
            Dim ErrorText As Task(Of String) = Process.StandardError.ReadToEndAsync()
            e.Result = Process.StandardOutput.ReadToEnd()
            Process.WaitForExit()
            DownloaderError = Process.ExitCode <> 0
            If DownloaderError = True Then e.Result = ErrorText.Result
        End Using
    End Sub
    ''' <summary>
    ''' Runs on the UI thread after the scan. The checks run in order: worker exception, nonzero
    ''' yt-dlp exit, no result, then JSON parsing and the live-stream check. Each failure turns the
    ''' log LED crimson, records the message as the log title and text, disposes DLP_SCAN and leaves
    ''' LinkLoaded False.
    ''' </summary>
    Private Sub DLP_SCAN_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles DLP_SCAN.RunWorkerCompleted
        ' PREP
        COMMAND_LOG_LED.Background = Brushes.SpringGreen
        ' The LED and grid are reset before any check, so every outcome re-enables the controls,
        ' and cancelling FORMATS_CYCLE here ends the animation whatever the result.
        COMMAND_GRID.IsEnabled = True
        If Me.FORMATS_CYCLE.IsBusy = True Then Me.FORMATS_CYCLE.CancelAsync()
        ' ERROR - BACKGROUND WORKER
        If e.Error IsNot Nothing Then
            COMMAND_LOG_LED.Background = Brushes.Crimson
            Dim alert = New Window_Message() With {.Owner = Window.GetWindow(Application.Current.MainWindow)}
            alert.MESSAGE_ORIGIN.Text = String.Format("{0}", CInt(Tag) + 1)
            alert.MESSAGE_TITLE.Text = String.Format("{0}", "BACKGROUND  WORKER  ERROR")
            alert.MESSAGE_TEXT.Text = String.Format("{0}", e.Error.ToString())
            DownloaderLogTitle = alert.MESSAGE_TITLE.Text
            DownloaderLog.Append(alert.MESSAGE_TEXT.Text)
            alert.ShowDialog()
            If Me.DLP_SCAN IsNot Nothing Then
                Me.DLP_SCAN.Dispose()
                Me.DLP_SCAN = Nothing
            End If
            FEEDBACK_MESSAGE.Text = String.Format("{0}", "Unsuccessful! Please try again.")
            Exit Sub
        End If
        ' ERROR - DOWNLOADER
        If DownloaderError = True Then
            COMMAND_LOG_LED.Background = Brushes.Crimson
            Dim alert = New Window_Message() With {.Owner = Window.GetWindow(Application.Current.MainWindow)}
            alert.MESSAGE_ORIGIN.Text = String.Format("{0}", CInt(Tag) + 1)
            alert.MESSAGE_TITLE.Text = String.Format("{0}", "YT-DLP  ERROR  MESSAGE")
            alert.MESSAGE_TEXT.Text = String.Format("{0}", e.Result.ToString())
            DownloaderLogTitle = alert.MESSAGE_TITLE.Text
            DownloaderLog.Append(alert.MESSAGE_TEXT.Text)
            alert.ShowDialog()
            If Me.DLP_SCAN IsNot Nothing Then
                Me.DLP_SCAN.Dispose()
                Me.DLP_SCAN = Nothing
            End If
            FEEDBACK_MESSAGE.Text = String.Format("{0}", "Unsuccessful! Please try again.")
            Exit Sub
        End If
        ' ERROR - RESULT
        If e.Result Is Nothing Then
            COMMAND_LOG_LED.Background = Brushes.Crimson
            Dim alert = New Window_Message() With {.Owner = Window.GetWindow(Application.Current.MainWindow)}
            alert.MESSAGE_ORIGIN.Text = String.Format("{0}", CInt(Tag) + 1)
            alert.MESSAGE_TITLE.Text = String.Format("{0}", "RESULT  ERROR")
            alert.MESSAGE_TEXT.Text = String.Format("{0}", "No data was retrieved!")
            DownloaderLogTitle = alert.MESSAGE_TITLE.Text
            DownloaderLog.Append(alert.MESSAGE_TEXT.Text)
            alert.ShowDialog()
            If Me.DLP_SCAN IsNot Nothing Then
                Me.DLP_SCAN.Dispose()
                Me.DLP_SCAN = Nothing
            End If
            FEEDBACK_MESSAGE.Text = String.Format("{0}", "Unsuccessful! Please try again.")
            Exit Sub
        End If
        ' PROCES RESULT
        DownloaderLog.Append(e.Result.ToString.AsSpan(0, e.Result.ToString.IndexOf("{")))
        Try
            ' Any exception in this block lands in the Catch and is shown as a JSON error. This
            ' includes a JSON "null", which leaves Info as Nothing and fails on the next property
            ' read.
            Dim Info As VideoInfo = JsonSerializer.Deserialize(Of VideoInfo)(e.Result.ToString.Substring(e.Result.ToString.IndexOf("{")))
            ' The public fields are reset first, so values from an earlier link never survive a
            ' parse that lacks them; a missing or empty title or thumbnail stays an empty string.
            Title = String.Empty
            ThumbNail = String.Empty
            Is_live = False
            If Not String.IsNullOrEmpty(Info.Title) Then Title = Info.Title
            If Not String.IsNullOrEmpty(Info.Thumbnail) Then ThumbNail = Info.Thumbnail
            If Info.Is_live.HasValue Then Is_live = Info.Is_live.Value
            ' A live stream is rejected after parsing. Title and ThumbNail keep the parsed values,
            ' but LinkLoaded stays False, so START still refuses.
            If (Is_live) = True Then
                COMMAND_LOG_LED.Background = Brushes.Crimson
                Dim alert = New Window_Message() With {.Owner = Window.GetWindow(Application.Current.MainWindow)}
                alert.MESSAGE_ORIGIN.Text = String.Format("{0}", CInt(Tag) + 1)
                alert.MESSAGE_TITLE.Text = String.Format("{0}", "SOURCE  ERROR")
                alert.MESSAGE_TEXT.Text = String.Format("{0}", "You can't download a live stream!")
                DownloaderLogTitle = alert.MESSAGE_TITLE.Text
                DownloaderLog.Append(alert.MESSAGE_TEXT.Text)
                alert.ShowDialog()
                If Me.DLP_SCAN IsNot Nothing Then
                    Me.DLP_SCAN.Dispose()
                    Me.DLP_SCAN = Nothing
                End If
                FEEDBACK_MESSAGE.Text = String.Format("{0}", "Unsuccessful! Please try again.")
                If Info IsNot Nothing Then
                    Info = Nothing
                End If
                Exit Sub
            End If
            If Info IsNot Nothing Then Info = Nothing
        Catch ex As Exception
            COMMAND_LOG_LED.Background = Brushes.Crimson
            Dim alert = New Window_Message() With {.Owner = Window.GetWindow(Application.Current.MainWindow)}
            alert.MESSAGE_ORIGIN.Text = String.Format("{0}", CInt(Tag) + 1)
            alert.MESSAGE_TITLE.Text = String.Format("{0}", "JSON  ERROR")
            alert.MESSAGE_TEXT.Text = String.Format("{0}", ex.Message)
            DownloaderLogTitle = alert.MESSAGE_TITLE.Text
            DownloaderLog.Append(alert.MESSAGE_TEXT.Text)
            alert.ShowDialog()
            If Me.DLP_SCAN IsNot Nothing Then
                Me.DLP_SCAN.Dispose()
                Me.DLP_SCAN = Nothing
            End If
            FEEDBACK_MESSAGE.Text = String.Format("{0}", "Unsuccessful! Please try again.")
            Exit Sub
        End Try
        If Me.DLP_SCAN IsNot Nothing Then
            Me.DLP_SCAN.Dispose()
            Me.DLP_SCAN = Nothing
        End If
        ' Only this path sets LinkLoaded, which COMMAND_START_Click requires; the video title
        ' becomes the log title.
        LinkLoaded = True
        FEEDBACK_MESSAGE.Text = String.Format("{0}", "Select download format and click START.")
        DownloaderLogTitle = String.Format("{0}", Title)
        ' LOAD THUMBNAIL
        THUMBNAIL_TOOLTIP.Text = Title
        ' With no thumbnail URL, the default image set in COMMAND_LINK_Click stays. Otherwise the
        ' remote image is painted through an ImageBrush on the border, sized to 120 by 72, and the
        ' default image is cleared so it does not cover it.
        If Not String.IsNullOrEmpty(ThumbNail) Then
            Dim bitmap As BitmapImage = New BitmapImage(New Uri(ThumbNail, UriKind.Absolute))
            Dim imagebrush As ImageBrush = New ImageBrush()
            imagebrush.ImageSource = bitmap
            THUMBNAIL_IMAGE_BORDER.Background = imagebrush
            THUMBNAIL_IMAGE_BORDER.Width = 120
            THUMBNAIL_IMAGE_BORDER.Height = 72
            THUMBNAIL_IMAGE_DEFAULT.Source = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Opens the log window 64 units below and 8 to the right of the main window's corner. It shows
    ''' this panel's number (index plus one), the current log title and the whole log text.
    ''' </summary>
    Private Sub COMMAND_LOG_Click(sender As Object, e As RoutedEventArgs) Handles COMMAND_LOG.Click
        Dim log = New Window_Log() With {.Top = Application.Current.MainWindow.Top + 64, .Left = Application.Current.MainWindow.Left + 8, .Owner = Window.GetWindow(Application.Current.MainWindow), .Opacity = 0}
        log.MESSAGE_ORIGIN.Text = String.Format("{0}", CInt(Tag) + 1)
        log.MESSAGE_TITLE.Text = String.Format("{0}", DownloaderLogTitle)
        log.MESSAGE_TEXT.Text = String.Format("{0}", DownloaderLog)
        log.ShowDialog()
    End Sub
    ''' <summary>
    ''' One button both starts and stops. Without a loaded link it only reports the error. While
    ''' DLP_DOWNLOAD exists, it requests cancellation once and disables itself until the completion
    ''' handler re-enables it. Otherwise it clears the log and feedback, picks the starting section,
    ''' builds the format selector from this panel's settings and starts DLP_DOWNLOAD.
    ''' </summary>
    Private Sub COMMAND_START_Click(sender As Object, e As RoutedEventArgs) Handles COMMAND_START.Click
        ' START DOWNLOAD
        If LinkLoaded = False Then
            Dim alert = New Window_Message() With {.Owner = Window.GetWindow(Application.Current.MainWindow)}
            alert.MESSAGE_ORIGIN.Text = String.Format("{0}", CInt(Tag) + 1)
            alert.MESSAGE_TITLE.Text = String.Format("{0}", "USER  ERROR!")
            alert.MESSAGE_TEXT.Text = String.Format("{0}", "What are you doing?  You haven't copied a link. Please copy a URL then click the 'LINK' button.")
            DownloaderLogTitle = alert.MESSAGE_TITLE.Text
            DownloaderLog.Append(alert.MESSAGE_TEXT.Text)
            alert.ShowDialog()
        ElseIf DLP_DOWNLOAD IsNot Nothing Then
            If DLP_DOWNLOAD.CancellationPending = False Then
                Me.COMMAND_START.IsEnabled = False
                FEEDBACK_MESSAGE.Text = String.Format("{0}", "Cancel requested. Stopping gracefully...")
                If Me.DLP_DOWNLOAD.IsBusy = True Then Me.DLP_DOWNLOAD.CancelAsync()
            End If
        Else
            Me.COMMAND_LINK.IsEnabled = False
            COMMAND_LOG_LED.Background = Brushes.DarkSlateGray
            Me.COMMAND_LOG.IsEnabled = False
            Me.COMMAND_START_TEXT.Text = String.Format("{0}", "STOP")
            ' DISABLE FEEDBACK
            DownloaderLogTitle = String.Empty
            DownloaderLog.Clear()
            DownloaderError = False
            FEEDBACK_MESSAGE.Text = String.Format("{0}", "Starting download engines...")
            FEEDBACK_RATE.Text = String.Format("{0}", String.Empty)
            FEEDBACK_ETA.Text = String.Format("{0}", String.Empty)
            FEEDBACK_PROGRESS.Text = String.Format("{0}", String.Empty)
            ' DOWNLOAD CAPTIONS & LYRICS
            Select Case Module_Main.SettingsDownloadCaptions(CInt(Tag))
                Case True
                    ' Split on spaces later into five separate arguments; the trailing space
                    ' yields an empty entry that the split drops.
                    CaptionsLine = String.Format("--write-auto-sub --sub-format ass/srt/best --convert-subs srt ")
                    Select Case Module_Main.SettingsDownloadFormat(CInt(Tag))
                        Case Module_Main.SettingsDownloadFormats.AUDIO
                            DownloadingSection = DownloadingSections.StartAudioCaptions
                        Case Else
                            DownloadingSection = DownloadingSections.StartVideoAudioCaptions
                    End Select
                Case False
                    CaptionsLine = String.Empty
                    Select Case Module_Main.SettingsDownloadFormat(CInt(Tag))
                        Case Module_Main.SettingsDownloadFormats.AUDIO
                            DownloadingSection = DownloadingSections.StartAudio
                        Case Else
                            DownloadingSection = DownloadingSections.StartVideoAudio
                    End Select
            End Select
            ' DOWNLOAD OPTIONS
            CommandLine = String.Empty
            ' Worked example: 1080 with MP4 on gives
            ' "bestvideo[height<=1080][ext=mp4]+bestaudio[ext=m4a]/best", and with MP4 off it
            ' gives "bestvideo[height<=1080]+bestaudio/best". The audio format with MP4 on gives
            ' "bestaudio[ext=m4a]", and with it off plain "bestaudio".
            Select Case DownloadingSection
                Case DownloadingSections.StartVideoAudio, DownloadingSections.StartVideoAudioCaptions
                    Select Case Module_Main.SettingsDownloadFormat(CInt(Tag))
                        Case Module_Main.SettingsDownloadFormats.K4
                            CommandLine &= String.Format("bestvideo[height<=2160]")
                        Case Module_Main.SettingsDownloadFormats.K2
                            CommandLine &= String.Format("bestvideo[height<=1440]")
                        Case Module_Main.SettingsDownloadFormats.P1080
                            CommandLine &= String.Format("bestvideo[height<=1080]")
                        Case Module_Main.SettingsDownloadFormats.P720
                            CommandLine &= String.Format("bestvideo[height<=720]")
                        Case Module_Main.SettingsDownloadFormats.P480
                            CommandLine &= String.Format("bestvideo[height<=480]")
                    End Select
                    Select Case Module_Main.SettingsDownloadMP4(CInt(Tag))
                        Case True
                            CommandLine &= "[ext=mp4]+bestaudio[ext=m4a]/best"
                        Case Else
                            CommandLine &= "+bestaudio/best"
                    End Select
                Case DownloadingSections.StartAudio, DownloadingSections.StartAudioCaptions
                    Select Case Module_Main.SettingsDownloadMP4(CInt(Tag))
                        Case True
                            CommandLine &= "bestaudio[ext=m4a]"
                        Case Else
                            CommandLine &= "bestaudio"
                    End Select
            End Select
            ' BACKGROUND WORKER
            Me.DLP_DOWNLOAD = New System.ComponentModel.BackgroundWorker() With {
                                            .WorkerSupportsCancellation = True,
                                            .WorkerReportsProgress = True
                                            }
            Me.DLP_DOWNLOAD.RunWorkerAsync()
        End If
    End Sub
    ''' <summary>
    ''' Runs yt-dlp with the prepared caption, format and output arguments, streams both output
    ''' pipes into procDataReceived, and polls every 100 ms for a cancel request until the process
    ''' exits.
    ''' </summary>
    Private Sub DLP_DOWNLOAD_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles DLP_DOWNLOAD.DoWork
        Try
            Using Process As Process = New Process()
                Process.StartInfo.WorkingDirectory = System.Windows.Forms.Application.StartupPath
                Process.StartInfo.FileName = "bin" & System.IO.Path.DirectorySeparatorChar & "yt-dlp.exe"
                Process.StartInfo.ArgumentList.Add("--ignore-errors")
                Process.StartInfo.ArgumentList.Add("--no-playlist")
                ' An empty CaptionsLine adds no arguments.
                For Each CaptionsArgument As String In CaptionsLine.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
                    Process.StartInfo.ArgumentList.Add(CaptionsArgument)
                Next
                Process.StartInfo.ArgumentList.Add("--format")
                Process.StartInfo.ArgumentList.Add(CommandLine)
                Process.StartInfo.ArgumentList.Add("-o")
                ' The output path is the settings folder combined with the settings file-name
                ' template.
                Process.StartInfo.ArgumentList.Add(System.IO.Path.Combine(Module_Main.SettingsDownloadFolder, Module_Main.SettingsDownloadTemplate))
                Process.StartInfo.ArgumentList.Add("--")
                Process.StartInfo.ArgumentList.Add(DownloaderURL)
                Process.StartInfo.UseShellExecute = False
                Process.StartInfo.CreateNoWindow = True
                Process.StartInfo.RedirectStandardOutput = True
                Process.StartInfo.RedirectStandardError = True
                Process.StartInfo.RedirectStandardInput = True
                Process.StartInfo.StandardOutputEncoding = Encoding.UTF8
                Process.StartInfo.StandardErrorEncoding = Encoding.UTF8
                ' Both pipes feed the same handler, so progress and messages are parsed whichever
                ' stream yt-dlp writes them to.
                AddHandler Process.OutputDataReceived, New DataReceivedEventHandler(AddressOf procDataReceived)
                AddHandler Process.ErrorDataReceived, New DataReceivedEventHandler(AddressOf procDataReceived)
                Process.Start()
                Process.BeginOutputReadLine()
                Process.BeginErrorReadLine()
                ' On a cancel request: attach to the child's console, make this process ignore
                ' Ctrl+C, and send Ctrl+C to every process on that console (group 0). Then wait
                ' for yt-dlp to exit, or kill it if the event could not be sent, and finally
                ' restore Ctrl+C handling and detach. If attaching fails, the next poll tries
                ' again. e.Cancel makes the completion report a cancellation.
                While Not Process.HasExited
                    If Me.DLP_DOWNLOAD.IsBusy And Me.DLP_DOWNLOAD.CancellationPending Then
                        If CTRL.AttachConsole(CUInt(Process.Id)) Then
                            CTRL.SetConsoleCtrlHandler(Nothing, True)
                            If CTRL.GenerateConsoleCtrlEvent(CTRL.CTRL_C_EVENT, 0) Then
                                Process.WaitForExit()
                            Else
                                Process.Kill()
                            End If
                            CTRL.SetConsoleCtrlHandler(Nothing, False)
                            CTRL.FreeConsole()
                        End If
                        e.Cancel = True
                    End If
                    Task.Delay(100).Wait()
                End While
                ' Waits until both output readers have handled their last lines, so none are lost
                ' or arrive after completion.
                Process.WaitForExit()
                RemoveHandler Process.OutputDataReceived, New DataReceivedEventHandler(AddressOf procDataReceived)
                RemoveHandler Process.ErrorDataReceived, New DataReceivedEventHandler(AddressOf procDataReceived)
                ' Read after the final wait. The completion handler checks cancellation before
                ' this flag, so a stopped download is reported as cancelled whatever its exit
                ' code.
                DownloaderError = Process.ExitCode <> 0
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message.ToString())
            ' Thrown on, so the completed handler reports the worker error and not a success.
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Sorts one yt-dlp output line. A subtitle conversion line ends a captions start section,
    ''' "[Merger]" moves to Merge, and "[download] Destination:" advances the section. A line with a
    ''' percentage updates ProgressInfo and reports progress. Any other line goes to the log.
    ''' Progress lines themselves are never logged.
    ''' </summary>
    Private Sub procDataReceived(ByVal sendingProcess As Object, ByVal outLine As DataReceivedEventArgs)
        ' The output and error readers call this on separate threads, so one line is handled at a
        ' time under the log's lock.
        SyncLock DownloaderLog
            If String.IsNullOrEmpty(outLine.Data) Then Exit Sub
            ' These lines are dropped and do not reach the log.
            If outLine.Data.StartsWith("Deleting original file") Then Exit Sub
            ' Only in a captions start section, the first "[SubtitlesConvertor]" line is logged
            ' and switches to the plain start section, so the destination lines that follow
            ' advance as they do without captions.
            Select Case DownloadingSection
                Case DownloadingSections.StartVideoAudioCaptions
                    If outLine.Data.StartsWith("[SubtitlesConvertor]") Then DownloaderLog.AppendLine($"{outLine.Data}") : DownloadingSection = DownloadingSections.StartVideoAudio : Exit Sub
                Case DownloadingSections.StartAudioCaptions
                    If outLine.Data.StartsWith("[SubtitlesConvertor]") Then DownloaderLog.AppendLine($"{outLine.Data}") : DownloadingSection = DownloadingSections.StartAudio : Exit Sub
            End Select
            ' ReportProgress(100) raises ProgressChanged on the UI thread even if no percentage
            ' line follows, so the merge message appears.
            If outLine.Data.StartsWith("[Merger]") Then
                DownloadingSection = DownloadingSections.Merge
                If DLP_DOWNLOAD IsNot Nothing Then DLP_DOWNLOAD.ReportProgress(100)
                DownloaderLog.AppendLine($"{outLine.Data}")
            ElseIf outLine.Data.StartsWith("[download] Destination:") Then
                ' Each new destination moves one step. For video with audio: StartVideoAudio goes
                ' to Video on the first file, Video to Audio on the second, and Audio to Merge on
                ' a third. For audio only: StartAudio goes to Audio, then Merge. Merge and Merging
                ' are left unchanged.
                Select Case DownloadingSection
                    Case DownloadingSections.StartVideoAudio : DownloadingSection = DownloadingSections.Video
                    Case DownloadingSections.StartAudio : DownloadingSection = DownloadingSections.Audio
                    Case DownloadingSections.Video : DownloadingSection = DownloadingSections.Audio
                    Case DownloadingSections.Audio : DownloadingSection = DownloadingSections.Merge
                End Select
                DownloaderLog.AppendLine($"{outLine.Data}")
            Else
                RX = RX_PERCENT.Match(outLine.Data)
                If RX.Success Then
                    ' Example: "[download]  45.3% of 10.00MiB at 1.23MiB/s ETA 00:07" gives
                    ' Percentage 45, since CInt rounds. Rate becomes "1.23M" after the last four
                    ' characters "iB/s" are cut, and ETA becomes "00:07" once the label is
                    ' removed. A line without a rate or ETA leaves the previous value.
                    ProgressInfo.Percentage = CInt(RX.Value.Replace("%", String.Empty))
                    ' Clamped to 0 to 100 before it is reported and shown.
                    If ProgressInfo.Percentage < 0 Then ProgressInfo.Percentage = 0
                    If ProgressInfo.Percentage > 100 Then ProgressInfo.Percentage = 100
                    RX = RX_RATE.Match(outLine.Data)
                    If RX.Success Then ProgressInfo.Rate = RX.Value.Substring(0, RX.Value.Length - 4)
                    RX = RX_ETA.Match(outLine.Data)
                    If RX.Success Then ProgressInfo.ETA = RX.Value.Replace("ETA", String.Empty).Trim
                    If DLP_DOWNLOAD IsNot Nothing Then DLP_DOWNLOAD.ReportProgress(ProgressInfo.Percentage)
                Else
                    DownloaderLog.AppendLine($"{outLine.Data}")
                End If
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Runs on the UI thread for each ReportProgress call, and the message follows the current
    ''' section. In Merge it shows 100% with empty rate and ETA and switches to Merging. Merging has
    ''' no case here, so later progress lines fall through and show their figures again.
    ''' </summary>
    Private Sub DLP_DOWNLOAD_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles DLP_DOWNLOAD.ProgressChanged
        Select Case DownloadingSection
            Case DownloadingSections.StartVideoAudio, DownloadingSections.StartVideoAudioCaptions, DownloadingSections.StartAudio, DownloadingSections.StartAudioCaptions
                FEEDBACK_MESSAGE.Text = String.Format("{0}", "Initialising engines...")
            Case DownloadingSections.Video
                FEEDBACK_MESSAGE.Text = String.Format("{0}", "Downloading video...")
            Case DownloadingSections.Audio
                FEEDBACK_MESSAGE.Text = String.Format("{0}", "Downloading audio...")
            Case DownloadingSections.Merge
                FEEDBACK_MESSAGE.Text = String.Format("{0}", "Merging video and audio...")
                FEEDBACK_RATE.Text = String.Format("{0}", String.Empty)
                FEEDBACK_ETA.Text = String.Format("{0}", String.Empty)
                FEEDBACK_PROGRESS.Text = String.Format("{0}%", "100")
                DownloadingSection = DownloadingSections.Merging
                Exit Sub
        End Select
        FEEDBACK_RATE.Text = String.Format("{0}", ProgressInfo.Rate)
        FEEDBACK_ETA.Text = String.Format("{0}", ProgressInfo.ETA)
        FEEDBACK_PROGRESS.Text = String.Format("{0}%", e.ProgressPercentage)
    End Sub
    ''' <summary>
    ''' Restores the buttons and feedback, then reports one outcome in order: worker exception,
    ''' cancellation, nonzero exit, success. Every path disposes DLP_DOWNLOAD and sets it to
    ''' Nothing, which puts the START button back to starting a new download. LinkLoaded is kept, so
    ''' the same link can be started again.
    ''' </summary>
    Private Sub DLP_DOWNLOAD_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles DLP_DOWNLOAD.RunWorkerCompleted
        ' PREP
        Me.COMMAND_LINK.IsEnabled = True
        Me.COMMAND_LOG.IsEnabled = True
        Me.COMMAND_START.IsEnabled = True
        Me.COMMAND_START_TEXT.Text = String.Format("{0}", "START")
        FEEDBACK_RATE.Text = String.Format("{0}", "-")
        FEEDBACK_ETA.Text = String.Format("{0}", "-")
        FEEDBACK_PROGRESS.Text = String.Format("{0}", "-")
        ' ERROR - BACKGROUND WORKER
        If e.Error IsNot Nothing Then
            COMMAND_LOG_LED.Background = Brushes.Crimson
            FEEDBACK_MESSAGE.Text = String.Format("{0}", "An error has been encountered.")
            DownloaderLogTitle = String.Format("{0}", "WORKER  ERROR")
            DownloaderLog.Append(String.Format("{0}", e.Error.ToString()))
            If DLP_DOWNLOAD IsNot Nothing Then DLP_DOWNLOAD.Dispose() : DLP_DOWNLOAD = Nothing
            Exit Sub
        End If
        ' CANCEL
        If e.Cancelled = True Then
            COMMAND_LOG_LED.Background = Brushes.Gold
            FEEDBACK_MESSAGE.Text = String.Format("{0}", "The download has been cancelled.")
            DownloaderLogTitle = String.Format("{0}", "DOWNLOAD  CANCELLED!")
            DownloaderLog.Append(String.Format("{0}{1}", Environment.NewLine, "If need be, you can press the download button to resume the download."))
            If DLP_DOWNLOAD IsNot Nothing Then DLP_DOWNLOAD.Dispose() : DLP_DOWNLOAD = Nothing
            Exit Sub
        End If
        ' ERROR - DOWNLOADER
        If DownloaderError = True Then
            COMMAND_LOG_LED.Background = Brushes.Crimson
            FEEDBACK_MESSAGE.Text = String.Format("{0}", "An error has been encountered.")
            DownloaderLogTitle = String.Format("{0}", "YT-DLP  ERROR")
            If DLP_DOWNLOAD IsNot Nothing Then DLP_DOWNLOAD.Dispose() : DLP_DOWNLOAD = Nothing
            Exit Sub
        End If
        If DLP_DOWNLOAD IsNot Nothing Then DLP_DOWNLOAD.Dispose() : DLP_DOWNLOAD = Nothing
        COMMAND_LOG_LED.Background = Brushes.SpringGreen
        FEEDBACK_MESSAGE.Text = String.Format("{0}", "Download completed.")
        DownloadingSection = DownloadingSections.Finish
    End Sub
#End Region
#Region "FORMAT"
    ''' <summary>
    ''' Each format button stores its format in this panel's slot, relights the LEDs and saves the
    ''' formats of every panel.
    ''' </summary>
    Private Sub FORMAT_4K_Click(sender As Object, e As RoutedEventArgs) Handles FORMAT_4K.Click
        Module_Main.SettingsDownloadFormat(CInt(Tag)) = Module_Main.SettingsDownloadFormats.K4
        FormatClearSetLED()
        FormatSettingsSave()
    End Sub
    Private Sub FORMAT_2K_Click(sender As Object, e As RoutedEventArgs) Handles FORMAT_2K.Click
        Module_Main.SettingsDownloadFormat(CInt(Tag)) = Module_Main.SettingsDownloadFormats.K2
        FormatClearSetLED()
        FormatSettingsSave()
    End Sub
    Private Sub FORMAT_1080_Click(sender As Object, e As RoutedEventArgs) Handles FORMAT_1080.Click
        Module_Main.SettingsDownloadFormat(CInt(Tag)) = Module_Main.SettingsDownloadFormats.P1080
        FormatClearSetLED()
        FormatSettingsSave()
    End Sub
    Private Sub FORMAT_720_Click(sender As Object, e As RoutedEventArgs) Handles FORMAT_720.Click
        Module_Main.SettingsDownloadFormat(CInt(Tag)) = Module_Main.SettingsDownloadFormats.P720
        FormatClearSetLED()
        FormatSettingsSave()
    End Sub
    Private Sub FORMAT_480_Click(sender As Object, e As RoutedEventArgs) Handles FORMAT_480.Click
        Module_Main.SettingsDownloadFormat(CInt(Tag)) = Module_Main.SettingsDownloadFormats.P480
        FormatClearSetLED()
        FormatSettingsSave()
    End Sub
    Private Sub FORMAT_AUDIO_Click(sender As Object, e As RoutedEventArgs) Handles FORMAT_AUDIO.Click
        Module_Main.SettingsDownloadFormat(CInt(Tag)) = Module_Main.SettingsDownloadFormats.AUDIO
        FormatClearSetLED()
        FormatSettingsSave()
    End Sub
    ''' <summary>
    ''' Darkens all six format LEDs, then lights blue the one matching this panel's format; a value
    ''' with no matching case leaves them all dark.
    ''' </summary>
    Private Sub FormatClearSetLED()
        FORMAT_4K_LED.Background = Brushes.DarkSlateGray
        FORMAT_2K_LED.Background = Brushes.DarkSlateGray
        FORMAT_1080_LED.Background = Brushes.DarkSlateGray
        FORMAT_720_LED.Background = Brushes.DarkSlateGray
        FORMAT_480_LED.Background = Brushes.DarkSlateGray
        FORMAT_AUDIO_LED.Background = Brushes.DarkSlateGray
        Select Case Module_Main.SettingsDownloadFormat(CInt(Tag))
            Case Module_Main.SettingsDownloadFormats.K4 : FORMAT_4K_LED.Background = Brushes.DodgerBlue
            Case Module_Main.SettingsDownloadFormats.K2 : FORMAT_2K_LED.Background = Brushes.DodgerBlue
            Case Module_Main.SettingsDownloadFormats.P1080 : FORMAT_1080_LED.Background = Brushes.DodgerBlue
            Case Module_Main.SettingsDownloadFormats.P720 : FORMAT_720_LED.Background = Brushes.DodgerBlue
            Case Module_Main.SettingsDownloadFormats.P480 : FORMAT_480_LED.Background = Brushes.DodgerBlue
            Case Module_Main.SettingsDownloadFormats.AUDIO : FORMAT_AUDIO_LED.Background = Brushes.DodgerBlue
            Case Else : Exit Sub
        End Select
    End Sub
    ''' <summary>
    ''' Saves the format of every panel as their integer values joined by commas. For example, three
    ''' panels holding 2, 0 and 5 give "2,0,5", with the trailing comma removed before saving.
    ''' </summary>
    Private Sub FormatSettingsSave()
        Dim LINE As String = String.Empty
        For i As Integer = 0 To Module_Main.SettingsDownloadFormat.Length - 1
            LINE &= String.Format("{0},", CInt(Module_Main.SettingsDownloadFormat(i)))
        Next
        LINE = LINE.Remove(LINE.LastIndexOf(","))
        My.Settings.DownloadFormats = LINE
        My.Settings.Save()
    End Sub
#End Region
#Region "OPTIONS"
    ''' <summary>
    ''' Toggles captions for this panel, updates its LED and saves the flags of all panels. CInt of
    ''' a Boolean gives -1 for True and 0 for False, so two panels with captions on and off are
    ''' saved as "-1,0".
    ''' </summary>
    Private Sub OPTIONS_CAPTIONS_Click(sender As Object, e As RoutedEventArgs) Handles OPTIONS_CAPTIONS.Click
        Module_Main.SettingsDownloadCaptions(CInt(Tag)) = Not Module_Main.SettingsDownloadCaptions(CInt(Tag))
        Select Case Module_Main.SettingsDownloadCaptions(CInt(Tag))
            Case True : OPTIONS_CAPTIONS_LED.Background = Brushes.SpringGreen
            Case Else : OPTIONS_CAPTIONS_LED.Background = Brushes.DarkGreen
        End Select
        Dim LINE As String = String.Empty
        For i As Integer = 0 To Module_Main.SettingsDownloadCaptions.Length - 1
            LINE &= String.Format("{0},", CInt(Module_Main.SettingsDownloadCaptions(i)))
        Next
        LINE = LINE.Remove(LINE.LastIndexOf(","))
        My.Settings.DownloadCaptions = LINE
        My.Settings.Save()
    End Sub
    ''' <summary>
    ''' Same toggle-and-save scheme as captions, for the MP4 flag that makes COMMAND_START_Click ask
    ''' for mp4 video and m4a audio.
    ''' </summary>
    Private Sub OPTIONS_MP4_Click(sender As Object, e As RoutedEventArgs) Handles OPTIONS_MP4.Click
        Module_Main.SettingsDownloadMP4(CInt(Tag)) = Not Module_Main.SettingsDownloadMP4(CInt(Tag))
        Select Case Module_Main.SettingsDownloadMP4(CInt(Tag))
            Case True : OPTIONS_MP4_LED.Background = Brushes.SpringGreen
            Case Else : OPTIONS_MP4_LED.Background = Brushes.DarkGreen
        End Select
        Dim LINE As String = String.Empty
        For i As Integer = 0 To Module_Main.SettingsDownloadMP4.Length - 1
            LINE &= String.Format("{0},", CInt(Module_Main.SettingsDownloadMP4(i)))
        Next
        LINE = LINE.Remove(LINE.LastIndexOf(","))
        My.Settings.DownloadMP4 = LINE
        My.Settings.Save()
    End Sub
#End Region
#Region "CYCLE - TIMER"
    ''' <summary>
    ''' Advances CurrentFormatCycle from 0 to 5 and back, every 50 ms, and reports each step so the
    ''' UI thread can move the lit LED; a full sweep takes about 300 ms. It runs until the scan
    ''' completion handler cancels it.
    ''' </summary>
    Private Sub FORMATS_CYCLE_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles FORMATS_CYCLE.DoWork
        CurrentFormatCycle = 0
        While FORMATS_CYCLE.CancellationPending = False
            Task.Delay(50).Wait()
            If FORMATS_CYCLE IsNot Nothing Then FORMATS_CYCLE.ReportProgress(0)
            CurrentFormatCycle += 1
            If CurrentFormatCycle > 5 Then CurrentFormatCycle = 0
        End While
    End Sub
    ''' <summary>
    ''' Lights white the LED at the current index and darkens the one before it. At index 0 the one
    ''' before is the audio LED, which closes the loop.
    ''' </summary>
    Private Sub FORMATS_CYCLE_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles FORMATS_CYCLE.ProgressChanged
        Select Case CurrentFormatCycle
            Case 0
                FORMAT_4K_LED.Background = Brushes.White
                FORMAT_AUDIO_LED.Background = Brushes.DarkSlateGray
            Case 1
                FORMAT_2K_LED.Background = Brushes.White
                FORMAT_4K_LED.Background = Brushes.DarkSlateGray
            Case 2
                FORMAT_1080_LED.Background = Brushes.White
                FORMAT_2K_LED.Background = Brushes.DarkSlateGray
            Case 3
                FORMAT_720_LED.Background = Brushes.White
                FORMAT_1080_LED.Background = Brushes.DarkSlateGray
            Case 4
                FORMAT_480_LED.Background = Brushes.White
                FORMAT_720_LED.Background = Brushes.DarkSlateGray
            Case 5
                FORMAT_AUDIO_LED.Background = Brushes.White
                FORMAT_480_LED.Background = Brushes.DarkSlateGray
            Case Else
                Exit Sub
        End Select
    End Sub
    ''' <summary>
    ''' Clears the animation and relights the saved format, just as FormatClearSetLED does.
    ''' </summary>
    Private Sub FORMATS_CYCLE_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles FORMATS_CYCLE.RunWorkerCompleted
        FORMAT_4K_LED.Background = Brushes.DarkSlateGray
        FORMAT_2K_LED.Background = Brushes.DarkSlateGray
        FORMAT_1080_LED.Background = Brushes.DarkSlateGray
        FORMAT_720_LED.Background = Brushes.DarkSlateGray
        FORMAT_480_LED.Background = Brushes.DarkSlateGray
        FORMAT_AUDIO_LED.Background = Brushes.DarkSlateGray
        Select Case Module_Main.SettingsDownloadFormat(CInt(Tag))
            Case Module_Main.SettingsDownloadFormats.K4 : FORMAT_4K_LED.Background = Brushes.DodgerBlue
            Case Module_Main.SettingsDownloadFormats.K2 : FORMAT_2K_LED.Background = Brushes.DodgerBlue
            Case Module_Main.SettingsDownloadFormats.P1080 : FORMAT_1080_LED.Background = Brushes.DodgerBlue
            Case Module_Main.SettingsDownloadFormats.P720 : FORMAT_720_LED.Background = Brushes.DodgerBlue
            Case Module_Main.SettingsDownloadFormats.P480 : FORMAT_480_LED.Background = Brushes.DodgerBlue
            Case Module_Main.SettingsDownloadFormats.AUDIO : FORMAT_AUDIO_LED.Background = Brushes.DodgerBlue
            Case Else : Exit Sub
        End Select
    End Sub
#End Region
End Class
