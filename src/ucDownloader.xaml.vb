Imports System.ComponentModel
Imports System.Diagnostics
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.Encoding
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Text.Json.Serialization.JsonNumberHandling
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Media.Color
Imports System.Windows.Media.Brush
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Public Class ucDownloader
    ''' <summary>
    ''' Each worker is created fresh for every run; the state methods dispose it and set it to
    ''' Nothing when a run ends, so Nothing means no run of that kind is active.
    ''' </summary>
    Public WithEvents UTD_SCAN As BackgroundWorker
    Public WithEvents UTD_DOWNLOAD As BackgroundWorker
    ''' <summary>
    ''' Trimmed clipboard text accepted by buttonURL_Click. Other slots read it to reject
    ''' duplicates, and both workers pass it to the tool with double quotes replaced by %22.
    ''' </summary>
    Public DownloaderURL As String
    ''' <summary>
    ''' Collects every non-progress output line of the current download. It is cleared when a
    ''' download starts, and it also serves as the lock object in procDataReceived because two
    ''' reader threads append to it.
    ''' </summary>
    Public DownloaderLog As New Text.StringBuilder
    ''' <summary>
    ''' Heading and body shown by buttonYTDLP_Click; each scan or download outcome overwrites both.
    ''' </summary>
    Public DownloaderLogText1 As String
    Public DownloaderLogText2 As String
    ''' <summary>
    ''' Set on a worker thread from the tool's exit code (non-zero gives True) and read by the
    ''' matching RunWorkerCompleted handler on the UI thread after the worker has finished.
    ''' </summary>
    Public DownloaderError As Boolean
    ''' <summary>
    ''' Chosen quality for this slot, read by the download worker when it builds the --format value.
    ''' </summary>
    Private _DownloaderFormat As DownloadFormats
    Property DownloaderFormat() As DownloadFormats
        Get
            Return _DownloaderFormat
        End Get
        Set(ByVal value As DownloadFormats)
            _DownloaderFormat = value
        End Set
    End Property

    ''' <summary>
    ''' Copy of DownloaderFormat taken when a download starts. procDataReceived reads this copy, so
    ''' pressing a format button mid-download does not change how Destination lines are counted.
    ''' </summary>
    Private _DownloaderFormatOriginal As DownloadFormats
    Property DownloaderFormatOriginal() As DownloadFormats
        Get
            Return _DownloaderFormatOriginal
        End Get
        Set(ByVal value As DownloadFormats)
            _DownloaderFormatOriginal = value
        End Set
    End Property

    ''' <summary>
    ''' True restricts the selector to mp4 video with m4a audio, or m4a alone for audio-only.
    ''' </summary>
    Private _DownloaderMP4 As Boolean
    Property DownloaderMP4() As Boolean
        Get
            Return _DownloaderMP4
        End Get
        Set(ByVal value As Boolean)
            _DownloaderMP4 = value
        End Set
    End Property

    ''' <summary>
    ''' True adds the auto-subtitle flags to the download command.
    ''' </summary>
    Private _DownloaderCaptions As Boolean
    Property DownloaderCaptions() As Boolean
        Get
            Return _DownloaderCaptions
        End Get
        Set(ByVal value As Boolean)
            _DownloaderCaptions = value
        End Set
    End Property

    ''' <summary>
    ''' Latest parsed rate, ETA and percentage. A progress line with no rate or ETA match leaves the
    ''' earlier value in place.
    ''' </summary>
    Public ProgressInfo As ProgressInformation
    Private DownloadingSection As DownloadingSections
    ''' <summary>
    ''' The percentage needs exactly one decimal place, so '42.5%' matches but '100%' does not. The
    ''' rate takes one to three digits and one or two decimals before KiB/s or MiB/s, and the ETA
    ''' takes m:ss or h:mm:ss style times after 'ETA'.
    ''' </summary>
    Private ReadOnly RX_PERCENT As Regex = New Regex("\d{1,3}\.\d\%")
    Private ReadOnly RX_RATE As Regex = New Regex("(\d{1,3}\.\d{1,2}KiB\/s|\d{1,3}\.\d{1,2}MiB\/s)")
    Private ReadOnly RX_ETA As Regex = New Regex("ETA\s+(\d{1,2}\:\d{1,2}\:\d{1,2}|\d{1,2}\:\d{1,2})")
    ''' <summary>
    ''' Match holder shared by every call of procDataReceived; it is only touched inside that
    ''' method's lock.
    ''' </summary>
    Private RX As Match
    Private ReadOnly RandomColour As Random = New Random()
    ''' <summary>
    ''' Drives the random-colour flashing of the URL LED while a scan runs.
    ''' </summary>
    Private ReadOnly ButtonURLFlashTimer As DispatcherTimer = New DispatcherTimer()

    ''' <summary>
    ''' Checks run in order: executable present, clipboard holds non-blank text, text looks like an
    ''' http(s) URL, and no other slot holds the same URL. The first failure shows a message and
    ''' returns before DownloaderURL changes.
    ''' </summary>
    Private Sub buttonURL_Click(sender As Object, e As RoutedEventArgs) Handles buttonURL.Click
        Dim RegexEx As String

        ' The tool is looked for under bin beside the running executable; the workers later start
        ' it relative to the startup path.
        If File.Exists(Path.Combine(Path.GetDirectoryName(Environment.ProcessPath), "bin" & Path.DirectorySeparatorChar & "yt-dlp.exe")) = False Then
            Dim DialogWindow As New winMessage With {
                .Owner = Window.GetWindow(Application.Current.MainWindow)
            }
            ' Tag is the zero-based slot index, so slot 0 is shown to the user as 1.
            DialogWindow.messageOrigin.Text = $"{"G E N E R A T E D   F R O M   D O W N L O A D E R"}   {CInt(Tag) + 1}"
            DialogWindow.messageText1.Text = $"* * *   {"F I L E   E R R O R"}   * * *"
            DialogWindow.messageText2.Text = $"The main, required, program file is missing. I'm looking for:{Environment.NewLine & Environment.NewLine}'{"yt-dlp.exe"}'{Environment.NewLine & Environment.NewLine}However, it seems to be missing, or not where it should be. I can not function without it."
            DialogWindow.ShowDialog()
            Exit Sub
        End If

        ' Validate the clipboard content and the content itself.
        If Clipboard.ContainsText = False Or String.IsNullOrWhiteSpace(Clipboard.GetText.Trim) Then
            Dim DialogWindow As New winMessage With {
                .Owner = Window.GetWindow(Application.Current.MainWindow)
            }
            DialogWindow.messageOrigin.Text = $"{"G E N E R A T E D   F R O M   D O W N L O A D E R"}   {CInt(Tag) + 1}"
            DialogWindow.messageText1.Text = $"* * *   {"T E X T   E R R O R"}   * * *"
            DialogWindow.messageText2.Text = $"{"You are trying to paste something that is not text. Maybe you copied a link but then you inadvertently copied something else overwriting your previous text."}"
            DialogWindow.ShowDialog()
            Exit Sub
        End If


        ' Regex.IsMatch is not anchored, so a match anywhere in the text passes, including a URL
        ' embedded among other words.
        RegexEx = "http(s)?://([\w+?\.\w+])+([a-zA-Z0-9\~\!\@\#\$\%\^\&\*\(\)_\-\=\+\\\/\?\.\:\;\'\,]*)?"
        If Regex.IsMatch(Clipboard.GetText.Trim, RegexEx) = False Then
            Dim DialogWindow As New winMessage With {
                .Owner = Window.GetWindow(Application.Current.MainWindow)
            }
            DialogWindow.messageOrigin.Text = $"{"G E N E R A T E D   F R O M   D O W N L O A D E R"}   {CInt(Tag) + 1}"
            DialogWindow.messageText1.Text = $"* * *   {"U R L   E R R O R"}   * * *"
            DialogWindow.messageText2.Text = $"{"You are trying to paste something that is not a valid URL. Maybe you copied a link but then inadvertently copied something else. Please re-select a valid URL."}"
            DialogWindow.ShowDialog()
            Exit Sub
        End If

        ' Check whether URL already exists in the downloaders.                   
        For i As Integer = 0 To (ucDownloaders.Length - 1)

            If i <> CInt(Tag) Then ' don't check the downloader from which the URL was taken.
                ' An exact, case-sensitive string compare against each other slot's stored URL, so
                ' the same address with different case or extra query text is not treated as a
                ' duplicate.
                If Clipboard.GetText.Trim = ucDownloaders(i).DownloaderURL Then
                    Dim DialogWindow As New winMessage With {
                        .Owner = Window.GetWindow(Application.Current.MainWindow)
                    }
                    DialogWindow.messageOrigin.Text = $"{"G E N E R A T E D   F R O M   D O W N L O A D E R"}   {CInt(Tag) + 1}"
                    DialogWindow.messageText1.Text = $"* * *   {"D U P L I C A T E   U R L   E R R O R"}   * * *"
                    DialogWindow.messageText2.Text = $"{"You are trying to paste a URL that already exists in a different downloader. You are trying to download the same thing to the same place. Not recommended!"}"
                    DialogWindow.ShowDialog()
                    Exit Sub
                End If
            End If
        Next

        ' Stored before the scan starts because the scan worker reads this field from its own
        ' thread.
        DownloaderURL = Clipboard.GetText.Trim

        ' The Scanning state disables the URL, log and download buttons and starts the LED flash.
        ' The scan worker has no cancellation, so it runs until the tool exits.
        ControlStatesScan(ScanningControls.Scanning)
        UTD_SCAN = New BackgroundWorker With {.WorkerSupportsCancellation = False}
        UTD_SCAN.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Shows whatever the last scan or download left in DownloaderLogText1 and DownloaderLogText2,
    ''' placed at a fixed offset from the main window.
    ''' </summary>
    Private Sub buttonYTDLP_Click(sender As Object, e As RoutedEventArgs) Handles buttonYTDLP.Click
        Dim DialogWindow As New winDownloaderLog With {
            .Left = Application.Current.MainWindow.Left + 4,
            .Top = Application.Current.MainWindow.Top + 48
        }
        DialogWindow.downloaderLogTitle.Text = " C L I C K   M E S S A G E   T O   C L O S E "
        DialogWindow.downloaderLogMessageText1.Text = $"{DownloaderLogText1}"
        DialogWindow.downloaderLogMessageText2.Text = $"{DownloaderLogText2}"
        DialogWindow.Owner = Window.GetWindow(Application.Current.MainWindow)
        DialogWindow.Opacity = 0
        DialogWindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' Each format button sets the format, lets ButtonFormatsUpdate blacken all six LEDs and save,
    ''' then lights its own LED. Lighting it before that call would be undone.
    ''' </summary>
    Private Sub buttonFormat4K_Click(sender As Object, e As RoutedEventArgs) Handles buttonFormat4K.Click
        DownloaderFormat = DownloadFormats.K4
        ButtonFormatsUpdate()
        buttonFormat4KLED.Fill = Brushes.DodgerBlue
    End Sub

    Private Sub buttonFormat2K_Click(sender As Object, e As RoutedEventArgs) Handles buttonFormat2K.Click
        DownloaderFormat = DownloadFormats.K2
        ButtonFormatsUpdate()
        buttonFormat2KLED.Fill = Brushes.DodgerBlue
    End Sub

    Private Sub buttonFormat1080_Click(sender As Object, e As RoutedEventArgs) Handles buttonFormat1080.Click
        DownloaderFormat = DownloadFormats.P1080
        ButtonFormatsUpdate()
        buttonFormat1080LED.Fill = Brushes.DodgerBlue
    End Sub

    Private Sub buttonFormat720_Click(sender As Object, e As RoutedEventArgs) Handles buttonFormat720.Click
        DownloaderFormat = DownloadFormats.P720
        ButtonFormatsUpdate()
        buttonFormat720LED.Fill = Brushes.DodgerBlue
    End Sub

    Private Sub buttonFormat480_Click(sender As Object, e As RoutedEventArgs) Handles buttonFormat480.Click
        DownloaderFormat = DownloadFormats.P480
        ButtonFormatsUpdate()
        buttonFormat480LED.Fill = Brushes.DodgerBlue
    End Sub

    Private Sub buttonFormatAudio_Click(sender As Object, e As RoutedEventArgs) Handles buttonFormatAudio.Click
        DownloaderFormat = DownloadFormats.AUDIO
        ButtonFormatsUpdate()
        buttonFormatAudioLED.Fill = Brushes.DodgerBlue
    End Sub

    ''' <summary>
    ''' Writes this slot's choice into the shared SettingsDownloaderFormats array at index Tag, then
    ''' saves the whole array as comma-separated enum values. For example, slots set to P1080, AUDIO
    ''' and K4 give '2,5,0'.
    ''' </summary>
    Private Sub ButtonFormatsUpdate()
        Dim SettingsSerialised As String

        buttonFormat4KLED.Fill = Brushes.Black
        buttonFormat2KLED.Fill = Brushes.Black
        buttonFormat1080LED.Fill = Brushes.Black
        buttonFormat720LED.Fill = Brushes.Black
        buttonFormat480LED.Fill = Brushes.Black
        buttonFormatAudioLED.Fill = Brushes.Black

        SettingsDownloaderFormats(CInt(Tag)) = DownloaderFormat

        SettingsSerialised = String.Empty ' Process the settings.

        For i As Integer = 0 To (SettingsDownloaderFormats.Length - 1)
            SettingsSerialised &= $"{CInt(SettingsDownloaderFormats(i))},"
        Next

        ' With at least one entry the built string always ends in a comma, which is cut here.
        SettingsSerialised = SettingsSerialised.Remove(SettingsSerialised.LastIndexOf(",")) ' Remove the last comma.

        My.Settings.DownloadFormats = SettingsSerialised
        My.Settings.Save()

    End Sub

    ''' <summary>
    ''' Toggles this slot's MP4 choice and saves all slots. CInt of a VB Boolean gives -1 for True
    ''' and 0 for False, so slots True, False, True are stored as '-1,0,-1'.
    ''' </summary>
    Private Sub buttonMP4_Click(sender As Object, e As RoutedEventArgs) Handles buttonMP4.Click
        Dim SettingsSerialised As String

        DownloaderMP4 = Not DownloaderMP4
        SettingsDownloaderMP4(CInt(Tag)) = DownloaderMP4

        Select Case DownloaderMP4
            Case True
                buttonMP4LED.Fill = Brushes.Yellow
            Case False
                buttonMP4LED.Fill = Brushes.Black
        End Select

        SettingsSerialised = String.Empty ' Process the settings.

        For i As Integer = 0 To (SettingsDownloaderMP4.Length - 1)
            SettingsSerialised &= $"{CInt(SettingsDownloaderMP4(i))},"
        Next

        SettingsSerialised = SettingsSerialised.Remove(SettingsSerialised.LastIndexOf(",")) ' Remove the last comma.

        My.Settings.DownloadMP4 = SettingsSerialised
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Same toggle-and-save pattern as buttonMP4_Click, stored in DownloadCaptions.
    ''' </summary>
    Private Sub buttonCaptions_Click(sender As Object, e As RoutedEventArgs) Handles buttonCaptions.Click
        Dim SettingsSerialised As String

        DownloaderCaptions = Not DownloaderCaptions
        SettingsDownloaderCaptions(CInt(Tag)) = DownloaderCaptions

        Select Case DownloaderCaptions
            Case True
                buttonCaptionsLED.Fill = Brushes.Yellow
            Case False
                buttonCaptionsLED.Fill = Brushes.Black
        End Select

        SettingsSerialised = String.Empty ' Process the settings.

        For i As Integer = 0 To (SettingsDownloaderCaptions.Length - 1)
            SettingsSerialised &= $"{CInt(SettingsDownloaderCaptions(i))},"
        Next

        SettingsSerialised = SettingsSerialised.Remove(SettingsSerialised.LastIndexOf(",")) ' Remove the last comma.

        My.Settings.DownloadCaptions = SettingsSerialised
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' The Downloading state clears the log, sets the section to Start and copies the format before
    ''' the worker starts, so the worker and output handler begin from a clean state.
    ''' </summary>
    Private Sub buttonDownload_Click(sender As Object, e As RoutedEventArgs) Handles buttonDownload.Click
        ControlStatesDownload(DownloadingControls.Downloading)
        UTD_DOWNLOAD = New BackgroundWorker() With {.WorkerSupportsCancellation = True, .WorkerReportsProgress = True}
        UTD_DOWNLOAD.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Only requests cancellation; the worker's polling loop does the stopping. The button is
    ''' disabled at once, though later Video or Audio progress updates can enable it again.
    ''' </summary>
    Private Sub buttonDownloading_Click(sender As Object, e As RoutedEventArgs) Handles buttonDownloading.Click
        If UTD_DOWNLOAD IsNot Nothing Then
            buttonDownloading.IsEnabled = False
            If UTD_DOWNLOAD.IsBusy Then UTD_DOWNLOAD.CancelAsync()
        End If
    End Sub

    ''' <summary>
    ''' Only the title and thumbnail fields of the tool's JSON are bound; System.Text.Json ignores
    ''' other properties by default.
    ''' </summary>
    Private Class JSON
        <JsonPropertyName("title")>
        Public Property Title As String

        <JsonPropertyName("thumbnail")>
        Public Property Thumbnail As String
    End Class

    Public Title As String
    Public ThumbNail As String

    ''' <summary>
    ''' Runs the tool with --list-formats and -J for a single item. On a zero exit e.Result holds
    ''' the whole standard output; on a non-zero exit it is replaced by the standard error text and
    ''' DownloaderError is set.
    ''' </summary>
    Private Sub UTD_SCAN_DoWork(sender As Object, e As DoWorkEventArgs) Handles UTD_SCAN.DoWork
        ' WORKER THREAD: Do work here.     
        Using Process As New Process()
            Process.StartInfo.WorkingDirectory = Forms.Application.StartupPath
            Process.StartInfo.FileName = $"bin{Path.DirectorySeparatorChar}yt-dlp.exe"
            ' Double quotes in the URL become %22 so the URL cannot end the quoted argument early.
            Process.StartInfo.Arguments = $"{"--no-playlist"} {"--list-formats -J"} ""{DownloaderURL.Replace("""", "%22")}"""
            Process.StartInfo.UseShellExecute = False
            Process.StartInfo.CreateNoWindow = True
            Process.StartInfo.RedirectStandardOutput = True
            Process.StartInfo.RedirectStandardError = True
            Process.StartInfo.StandardOutputEncoding = UTF8
            Process.StartInfo.StandardErrorEncoding = UTF8
            Process.Start()
            ' Standard error is read in the background while standard output is read to the end
            ' before WaitForExit, so the child is not left blocked on a full pipe while this
            ' thread waits.
            Dim ErrorText As Task(Of String) = Process.StandardError.ReadToEndAsync
            e.Result = Process.StandardOutput.ReadToEnd
            Process.WaitForExit()
            DownloaderError = (Process.ExitCode <> 0)
            If DownloaderError Then
                e.Result = ErrorText.Result
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Outcomes are checked in order: an exception in the worker, a non-zero tool exit, no result,
    ''' then parsing. Every failure goes through the ScanError state and leaves its heading and text
    ''' in the log fields.
    ''' </summary>
    Private Sub UTD_SCAN_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles UTD_SCAN.RunWorkerCompleted
        ' WORKER THREAD: Work is complete.      
        If e.Error IsNot Nothing Then
            ControlStatesScan(ScanningControls.ScanError)
            Dim DialogWindow As New winMessage With {
                    .Owner = Window.GetWindow(Application.Current.MainWindow)
                }
            DialogWindow.messageOrigin.Text = $"{"G E N E R A T E D   F R O M   D O W N L O A D E R"}   {CInt(Tag) + 1}"
            DialogWindow.messageText1.Text = $"* * *   {"B A C K G R O U N D   W O R K E R   E R R O R"}   * * *"
            DialogWindow.messageText2.Text = $"{e.Error.ToString}"
            DownloaderLogText1 = DialogWindow.messageText1.Text
            DownloaderLogText2 = DialogWindow.messageText2.Text
            DialogWindow.ShowDialog()
        ElseIf DownloaderError Then
            ControlStatesScan(ScanningControls.ScanError)
            Dim DialogWindow As New winMessage With {
                    .Owner = Window.GetWindow(Application.Current.MainWindow)
            }
            DialogWindow.messageOrigin.Text = $"{"G E N E R A T E D   F R O M   D O W N L O A D E R"}   {CInt(Tag) + 1}"
            DialogWindow.messageText1.Text = $"* * *   {"Y T - D L P   E R R O R   M E S S A G E"}   * * *"
            DialogWindow.messageText2.Text = $"{e.Result.ToString}"
            DownloaderLogText1 = DialogWindow.messageText1.Text
            DownloaderLogText2 = DialogWindow.messageText2.Text
            DialogWindow.ShowDialog()
        ElseIf e.Result Is Nothing Then
            ControlStatesScan(ScanningControls.ScanError)
            Dim DialogWindow As New winMessage With {
                    .Owner = Window.GetWindow(Application.Current.MainWindow)
            }
            DialogWindow.messageOrigin.Text = $"{"G E N E R A T E D   F R O M   D O W N L O A D E R"}   {CInt(Tag) + 1}"
            DialogWindow.messageText1.Text = $"* * *   {"R E S U L T   E R R O R"}   * * *"
            DialogWindow.messageText2.Text = $"{"No data was retrieved!"}"
            DownloaderLogText1 = DialogWindow.messageText1.Text
            DownloaderLogText2 = DialogWindow.messageText2.Text
            DialogWindow.ShowDialog()
        Else
            ' Output is split at its first '{'. The text before it becomes the log body, which
            ' ScanCompleted labels as the format table, and the rest is parsed as JSON. For
            ' example, 'table lines' followed by '{"title":...}' keeps only 'table lines' here.
            DownloaderLogText2 = e.Result.ToString.Substring(0, e.Result.ToString.IndexOf("{"))
            Try ' Catch processing errors.
                ' Get title and thumbnail from the JSON result.
                Dim Result = JsonSerializer.Deserialize(Of JSON)(e.Result.ToString.Substring(e.Result.ToString.IndexOf("{")))

                ' The worker is also disposed in ControlStatesScan; both places guard on Nothing,
                ' so the later pass does nothing.
                If UTD_SCAN IsNot Nothing Then
                    UTD_SCAN.Dispose()
                    UTD_SCAN = Nothing
                End If

                ' Cleared first so an empty or missing title or thumbnail does not keep the
                ' previous URL's value.
                Title = String.Empty
                ThumbNail = String.Empty

                If String.IsNullOrEmpty(Result.Title) = False Then
                    Title = Result.Title
                End If

                If String.IsNullOrEmpty(Result.Thumbnail) = False Then
                    ThumbNail = Result.Thumbnail
                End If
            Catch ex As Exception
                ControlStatesScan(ScanningControls.ScanError)
                Dim DialogWindow As New winMessage With {
                        .Owner = Window.GetWindow(Application.Current.MainWindow)
                    }
                DialogWindow.messageOrigin.Text = $"{"G E N E R A T E D   F R O M   D O W N L O A D E R"}   {CInt(Tag) + 1}"
                DialogWindow.messageText1.Text = $"* * *   {"J S O N   D E S E R I A L I S I N G   E R R O R"}   * * *"
                DialogWindow.messageText2.Text = $"{ex.Message}"
                DownloaderLogText1 = DialogWindow.messageText1.Text
                DownloaderLogText2 = DialogWindow.messageText2.Text
                DialogWindow.ShowDialog()
                Exit Sub
            End Try

            DownloadTitle.Text = Title ' Get the title from JSON results.
            ' With no thumbnail URL, the placeholder image and the 48 by 48 size set when scanning
            ' began stay in place.
            If String.IsNullOrEmpty(ThumbNail) = False Then ' Get the thumbnail from JSON results.
                imageThumbnail.Source = New BitmapImage(New Uri(ThumbNail, UriKind.Absolute))
                ' 80 by 45 is a 16:9 box, and Fill stretches the image to it.
                imageThumbnail.Height = 45
                imageThumbnail.Width = 80
                imageThumbnail.Stretch = Stretch.Fill
            End If
            ControlStatesScan(ScanningControls.ScanCompleted)

        End If
    End Sub

    ''' <summary>
    ''' Sets button enablement, LED colours and the scan worker's lifetime for each scan phase. The
    ''' log button's LED turns crimson after an error and sea-green after success.
    ''' </summary>
    Private Sub ControlStatesScan(CurrentProcess As ScanningControls)
        Select Case CurrentProcess

            Case ScanningControls.Scanning

                DownloadTitle.Text = $"D O W N L O A D E R  {CInt(Tag) + 1}"
                imageThumbnail.Source = New BitmapImage(New Uri("/Resources/videothumb.png", UriKind.Relative))
                imageThumbnail.Height = 48
                imageThumbnail.Width = 48

                buttonURLLED.Fill = Brushes.Black
                buttonURL.IsEnabled = False
                buttonYTDLPLED.Fill = Brushes.Black
                buttonYTDLP.IsEnabled = False

                buttonDownloadNotification.Text = $"{String.Empty}"
                buttonDownload.IsEnabled = False

                DownloaderLogText1 = String.Empty
                DownloaderLogText2 = String.Empty

                ' Reset here because the scan worker only sets it after the tool exits.
                DownloaderError = False

                ButtonURLFlashStart()

            Case ScanningControls.ScanError

                buttonURLLED.Fill = Brushes.Black
                buttonURL.IsEnabled = True
                buttonYTDLPLED.Fill = Brushes.Crimson
                buttonYTDLP.IsEnabled = True

                ButtonURLFlashStop()
                If UTD_SCAN IsNot Nothing Then
                    UTD_SCAN.Dispose()
                    UTD_SCAN = Nothing
                End If

            Case ScanningControls.ScanCompleted

                buttonURLLED.Fill = Brushes.Black
                buttonURL.IsEnabled = True
                buttonYTDLPLED.Fill = Brushes.LightSeaGreen
                buttonYTDLP.IsEnabled = True

                buttonDownload.Visibility = Visibility.Visible ' If we have changed URLs, overwriting one with another, then continue...
                buttonDownload.IsEnabled = True
                buttonDownloadNotification.Foreground = Brushes.LightSeaGreen
                buttonDownloadNotification.Text = $"{"R E A D Y"}"
                DownloaderLogText1 = $"* * *   {"Y T - D L P   S C A N   F O R M A T   T A B L E"}   * * *"

                ButtonURLFlashStop()
                If UTD_SCAN IsNot Nothing Then
                    UTD_SCAN.Dispose()
                    UTD_SCAN = Nothing
                End If

            Case Else


        End Select

    End Sub

    ''' <summary>
    ''' Win32 console functions from kernel32 that the download worker uses to deliver Ctrl+C to the
    ''' tool's console process rather than killing it outright.
    ''' </summary>
    Public Class CTRL

        Public Delegate Function ConsoleCtrlDelegate(ByVal CtrlType As UInt32) As Boolean
        ''' <summary>
        ''' Value 0 selects a Ctrl+C event for GenerateConsoleCtrlEvent.
        ''' </summary>
        Friend Const CTRL_C_EVENT As Integer = 0

        <DllImport("kernel32.dll", EntryPoint:="GenerateConsoleCtrlEvent")>
        Friend Shared Function GenerateConsoleCtrlEvent(ByVal dwCtrlEvent As UInt32, ByVal dwProcessGroupId As UInt32) As Boolean
        End Function

        <DllImport("kernel32.dll", EntryPoint:="AttachConsole", SetLastError:=True)>
        Friend Shared Function AttachConsole(ByVal dwProcessId As UInt32) As Boolean
        End Function

        <DllImport("kernel32.dll", ExactSpelling:=True, SetLastError:=True)>
        Friend Shared Function FreeConsole() As Boolean
        End Function

        <DllImport("kernel32.dll", EntryPoint:="SetConsoleCtrlHandler")>
        Public Shared Function SetConsoleCtrlHandler(HandlerRoutine As ConsoleCtrlDelegate, Add As Boolean) As Boolean
        End Function

    End Class

    Private Enum ScanningControls
        Scanning
        ScanError
        ScanCompleted
    End Enum

    Private Enum DownloadingControls
        Downloading
        DownloadError
        DownloadCancel
        DownloadCompleted
    End Enum

    ''' <summary>
    ''' Builds the command from the format, MP4 and caption choices, feeds output lines to
    ''' procDataReceived, and polls every 200 ms for a cancel request until the tool exits.
    ''' </summary>
    Private Sub UTD_DOWNLOAD_DoWork(sender As Object, e As DoWorkEventArgs) Handles UTD_DOWNLOAD.DoWork
        ' WORKER THREAD: Do work here.   
        Using Process As New Process()
            Process.StartInfo.WorkingDirectory = Forms.Application.StartupPath
            Process.StartInfo.FileName = $"bin{Path.DirectorySeparatorChar}yt-dlp.exe"

            Dim FormatEx As String
            Dim SubtitlesEx As String

            FormatEx = String.Empty

            ' AUDIO has no case here, so FormatEx stays empty until the block below replaces it.
            Select Case DownloaderFormat
                Case DownloadFormats.K4
                    FormatEx &= $"bestvideo[height<=2160]"
                Case DownloadFormats.K2
                    FormatEx &= $"bestvideo[height<=1440]"
                Case DownloadFormats.P1080
                    FormatEx &= $"bestvideo[height<=1080]"
                Case DownloadFormats.P720
                    FormatEx &= $"bestvideo[height<=720]"
                Case DownloadFormats.P480
                    FormatEx &= $"bestvideo[height<=480]"
            End Select

            ' Examples: P1080 with MP4 gives
            ' 'bestvideo[height<=1080][ext=mp4]+bestaudio[ext=m4a]/best', and P720 without MP4
            ' gives 'bestvideo[height<=720]+bestaudio/best'. AUDIO gives 'bestaudio[ext=m4a]' or
            ' 'bestaudio'. The '/best' part lets the tool fall back to a single best format when
            ' the pair is not available.
            Select Case DownloaderMP4
                Case True
                    FormatEx &= $"[ext=mp4]+bestaudio[ext=m4a]/best" ' If we want MP4/MPEG4.
                    If DownloaderFormat = DownloadFormats.AUDIO Then
                        FormatEx = $"bestaudio[ext=m4a]" ' If we want MP4/MPEG4.
                    End If
                Case False
                    FormatEx &= $"+bestaudio/best" ' MKV.
                    If DownloaderFormat = DownloadFormats.AUDIO Then
                        FormatEx = $"bestaudio" ' MKV.
                    End If
            End Select

            SubtitlesEx = String.Empty
            If DownloaderCaptions = True Then
                ' The trailing space keeps these flags apart from --format in the argument string.
                SubtitlesEx = $"--write-auto-sub --sub-format ass/srt/best --convert-subs srt "
            End If

            ' The output path joins DownloaderFolder and DownloaderTemplate; --ignore-errors and
            ' --no-playlist are always passed.
            Process.StartInfo.Arguments = $"--ignore-errors --no-playlist {SubtitlesEx}--format ""{FormatEx}"" ""{DownloaderURL.Replace("""", "%22")}"" -o ""{Path.Combine(DownloaderFolder, DownloaderTemplate)}"""

            Process.StartInfo.UseShellExecute = False
            Process.StartInfo.CreateNoWindow = True

            Process.StartInfo.RedirectStandardOutput = True
            Process.StartInfo.RedirectStandardError = True
            Process.StartInfo.RedirectStandardInput = True

            Process.StartInfo.StandardOutputEncoding = UTF8
            Process.StartInfo.StandardErrorEncoding = UTF8

            ' Both streams go to the same handler, so progress and messages are parsed alike
            ' whichever stream the tool writes them to.
            AddHandler Process.OutputDataReceived, AddressOf procDataReceived
            AddHandler Process.ErrorDataReceived, AddressOf procDataReceived

            Process.Start()

            Process.BeginOutputReadLine()
            Process.BeginErrorReadLine()

            Do Until Process.HasExited
                ' CancellationPending stays true after a request. If AttachConsole fails, the
                ' attempt repeats on each 200 ms pass until the tool exits on its own.
                If UTD_DOWNLOAD.IsBusy And UTD_DOWNLOAD.CancellationPending = True Then

                    If CTRL.AttachConsole(CUInt(Process.Id)) Then
                        ' Passing Nothing with True makes this process ignore Ctrl+C while
                        ' attached. The event below, sent to group 0, reaches every process
                        ' sharing the attached console, this one included.
                        CTRL.SetConsoleCtrlHandler(Nothing, True)
                        If CTRL.GenerateConsoleCtrlEvent(CTRL.CTRL_C_EVENT, 0) Then
                            Process.WaitForExit()
                        Else
                            Process.Kill()
                        End If
                        ' Restores normal Ctrl+C handling and detaches; a process can hold only
                        ' one console, so a later attach would fail while still attached.
                        CTRL.SetConsoleCtrlHandler(Nothing, False)
                        CTRL.FreeConsole()
                    End If

                    ' Marks the run as cancelled, so RunWorkerCompleted takes its Cancelled branch
                    ' ahead of the DownloaderError check.
                    e.Cancel = True

                End If
                Thread.Sleep(200)
            Loop

            ' Waits until both output readers have handled their last lines, so none are lost.
            Process.WaitForExit()

            RemoveHandler Process.OutputDataReceived, AddressOf procDataReceived
            RemoveHandler Process.ErrorDataReceived, AddressOf procDataReceived

            ' Read after exit. A cancelled run may still set it, but the Cancelled branch is
            ' checked first.
            DownloaderError = (Process.ExitCode <> 0)
        End Using
    End Sub

#Disable Warning CA1822

    ''' <summary>
    ''' Sorts each output line. Lines with a percentage update ProgressInfo and report progress,
    ''' other lines are logged and may advance DownloadingSection, and blank lines plus two kinds of
    ''' housekeeping messages are dropped.
    ''' </summary>
    Private Sub procDataReceived(sendingProcess As Object, outLine As DataReceivedEventArgs)
        ' The output and error readers call this on separate threads, so one line is handled at a
        ' time under the log's lock.
        SyncLock DownloaderLog

            If String.IsNullOrEmpty(outLine.Data) = False Then
                ' Exit Sub inside SyncLock still releases the lock.
                If outLine.Data.StartsWith("Deleting original file") = True Then Exit Sub
                If outLine.Data.StartsWith($"[info] Writing video subtitles") = True Then Exit Sub

                RX = RX_PERCENT.Match(outLine.Data)
                If RX.Success Then
                    ' Example: '12.7%' gives Val 12.7, which CInt rounds to 13. CInt rounds halves
                    ' to even, so '44.5%' gives 44. The clamps keep the value within 0 to 100.
                    ProgressInfo.Percentage = CInt(Val(RX.Value.Replace("%", String.Empty)))
                    If ProgressInfo.Percentage < 0 Then ProgressInfo.Percentage = 0
                    If ProgressInfo.Percentage > 100 Then ProgressInfo.Percentage = 100

                    RX = RX_RATE.Match(outLine.Data)
                    If RX.Success Then
                        ' Drops the last four characters, so '2.35MiB/s' is shown as '2.35M' and
                        ' '850.10KiB/s' as '850.10K'.
                        ProgressInfo.Rate = RX.Value.Substring(0, RX.Value.Length - 4)
                    End If

                    RX = RX_ETA.Match(outLine.Data)
                    If RX.Success Then
                        ' 'ETA 01:05' becomes '01:05'.
                        ProgressInfo.ETA = RX.Value.Replace("ETA", String.Empty).Trim()
                    End If

                    ' ReportProgress raises ProgressChanged on the thread that created the worker,
                    ' so labels are not touched from these reader threads.
                    If UTD_DOWNLOAD IsNot Nothing Then
                        UTD_DOWNLOAD.ReportProgress(ProgressInfo.Percentage)
                    End If

                Else ' This is a message, not a percentage change progress.

                    DownloaderLog.AppendLine($"{outLine.Data}")

                    ' A merge line reports 100 so the progress handler shows the Merge phase at
                    ' once.
                    If outLine.Data.StartsWith($"[Merger]") Then
                        DownloadingSection = DownloadingSections.Merge
                        UTD_DOWNLOAD.ReportProgress(100)
                    ElseIf outLine.Data.StartsWith($"[download] Destination:") Then

                        ' Flow says we go video -> audio -> merge. But when audio only used then audio can be processed first...
                        Select Case DownloaderFormatOriginal

                            ' For audio-only downloads the first Destination line starts the audio
                            ' phase and a second one marks it finished.
                            Case DownloadFormats.AUDIO

                                Select Case DownloadingSection
                                    Case DownloadingSections.Start
                                        DownloadingSection = DownloadingSections.Audio
                                    Case DownloadingSections.Audio
                                        DownloadingSection = DownloadingSections.Finish ' Downloading finished!
                                    Case Else
                                        ' Do nothing...
                                End Select

                            ' Otherwise Destination lines step Start to Video to Audio to Merge,
                            ' and any later ones are ignored.
                            Case Else
                                Select Case DownloadingSection
                                    Case DownloadingSections.Start
                                        DownloadingSection = DownloadingSections.Video
                                    Case DownloadingSections.Video
                                        DownloadingSection = DownloadingSections.Audio
                                    Case DownloadingSections.Audio
                                        DownloadingSection = DownloadingSections.Merge
                                    Case Else
                                        ' Do nothing...
                                End Select
                        End Select
                    End If
                End If
            End If

        End SyncLock
    End Sub
#Enable Warning CA1822

    ''' <summary>
    ''' Runs on the UI thread and shows the phase set by procDataReceived. Cancel is enabled only
    ''' while Video or Audio data arrive. The Merge block shows 100%, clears rate and ETA, disables
    ''' cancel, moves to Merging and returns early, so it runs once; later reports fall through to
    ''' the common update below.
    ''' </summary>
    Private Sub UTD_DOWNLOAD_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles UTD_DOWNLOAD.ProgressChanged

        Select Case DownloadingSection

            Case DownloadingSections.Start

                buttonDownloadingNotification.Text = $"{"S T A R T I N G"}"

            Case DownloadingSections.Video

                buttonDownloadingNotification.Text = $"{"V I D E O"}"
                buttonDownloading.IsEnabled = True

            Case DownloadingSections.Audio

                buttonDownloadingNotification.Text = $"{"A U D I O"}"
                buttonDownloading.IsEnabled = True

            Case DownloadingSections.Merge

                buttonDownloadingNotification.Text = $"{"M E R G I N G"}"

                buttonDownloadingRate.Text = $"{String.Empty}"
                buttonDownloadingETA.Text = $"{String.Empty}"
                buttonDownloadingProgress.Text = $"{"100"}%"

                DownloadingSection = DownloadingSections.Merging ' Don't process this code again unless reset when downloading again.
                buttonDownloading.IsEnabled = False

                Exit Sub

            Case DownloadingSections.Finish

                ' Do nothing...

            Case Else


        End Select

        ' Every phase except Merge reaches here and shows the latest rate, ETA and reported
        ' percentage.
        buttonDownloadingRate.Text = $"{ProgressInfo.Rate}"
        buttonDownloadingETA.Text = $"{ProgressInfo.ETA}"
        buttonDownloadingProgress.Text = $"{e.ProgressPercentage}%"

    End Sub

    ''' <summary>
    ''' Phases a download moves through. procDataReceived advances them on '[download] Destination:'
    ''' and '[Merger]' lines, ProgressChanged turns Merge into Merging, and every end state sets
    ''' Finish.
    ''' </summary>
    Private Enum DownloadingSections
        Start
        Video
        Audio
        Merge
        Merging
        Finish
    End Enum

    Public Structure ProgressInformation
        Public Rate As String
        Public ETA As String
        Public Percentage As Integer
    End Structure

    ''' <summary>
    ''' The integer values 0 to 5 are what the settings string stores, so reordering members would
    ''' change the meaning of saved settings.
    ''' </summary>
    Public Enum DownloadFormats
        K4
        K2
        P1080
        P720
        P480
        AUDIO
    End Enum

    ''' <summary>
    ''' Outcomes are checked in order: worker exception, cancellation, non-zero tool exit, then
    ''' success. Each keeps the collected log in DownloaderLogText2 for the log button.
    ''' </summary>
    Private Sub UTD_DOWNLOAD_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles UTD_DOWNLOAD.RunWorkerCompleted
        ' WORKER THREAD: Work is complete.   
        If e.Error IsNot Nothing Then

            ControlStatesDownload(DownloadingControls.DownloadError)

            DownloaderLogText1 = $"* * *   {"W O R K E R   E R R O R"}   * * *"
            DownloaderLogText2 = $"{DownloaderLog.ToString} {e.Error.ToString}"

        ElseIf e.Cancelled Then

            ControlStatesDownload(DownloadingControls.DownloadCancel)

            DownloaderLogText1 = $"* * *   {"Y O U   C A N C E L L E D   T H E   D O W N L O A D !"}   * * *"
            DownloaderLogText2 = $"{DownloaderLog.ToString}{Environment.NewLine}{"If need be, you can press the download button to resume the download."}"

        ElseIf DownloaderError Then

            ControlStatesDownload(DownloadingControls.DownloadError)

            DownloaderLogText1 = $"* * *   {"Y T - D L P   E R R O R   M E S S A G E"}   * * *"
            DownloaderLogText2 = $"{DownloaderLog.ToString}"

        Else

            DownloaderLogText1 = $"* * *   {"D O W N L O A D   C O M P L E T E"}   * * *"
            DownloaderLogText2 = $"{DownloaderLog.ToString}"

            ControlStatesDownload(DownloadingControls.DownloadCompleted)

        End If
    End Sub

    ''' <summary>
    ''' Downloading resets the per-run state that the worker and output handler rely on. Every end
    ''' state shows the download button again, hides the progress button, sets Finish and disposes
    ''' the worker. The log LED turns crimson on error, spring-green on cancel and blue on
    ''' completion.
    ''' </summary>
    Private Sub ControlStatesDownload(CurrentProcess As DownloadingControls)
        Select Case CurrentProcess

            Case DownloadingControls.Downloading

                buttonURLLED.Fill = Brushes.Black
                buttonURL.IsEnabled = False
                buttonYTDLPLED.Fill = Brushes.Black
                buttonYTDLP.IsEnabled = False

                buttonDownload.Visibility = Visibility.Hidden
                buttonDownload.IsEnabled = False
                buttonDownloading.IsEnabled = False ' Onces it says finished, do NOT allow users to press and ecort the download.
                buttonDownloading.Visibility = Visibility.Visible
                buttonDownloadNotification.Foreground = Brushes.DodgerBlue
                buttonDownloadingNotification.Text = $"{"S T A R T I N G"}"
                buttonDownloadingRate.Text = $"{String.Empty}"
                buttonDownloadingETA.Text = $"{String.Empty}"
                buttonDownloadingProgress.Text = $"{"0"}%"
                buttonDownloadingProgress.Foreground = Brushes.Yellow

                DownloaderLogText1 = String.Empty
                DownloaderLogText2 = String.Empty

                DownloaderError = False

                ' Cleared before the worker starts, so the log holds only this run's lines.
                DownloaderLog.Clear()

                ' Start is needed so the first Destination line moves the phase to Video or Audio.
                DownloadingSection = DownloadingSections.Start
                DownloaderFormatOriginal = DownloaderFormat

            Case DownloadingControls.DownloadError

                buttonURLLED.Fill = Brushes.Black
                buttonURL.IsEnabled = True
                buttonYTDLPLED.Fill = Brushes.Crimson
                buttonYTDLP.IsEnabled = True

                buttonDownload.Visibility = Visibility.Visible
                buttonDownload.IsEnabled = True
                buttonDownloadNotification.Foreground = Brushes.Crimson
                buttonDownloadNotification.Text = $"{"E R R O R !"}"
                buttonDownloading.IsEnabled = False
                buttonDownloading.Visibility = Visibility.Hidden
                buttonDownloadingNotification.Text = $"{String.Empty}"
                buttonDownloadingRate.Text = $"{String.Empty}"
                buttonDownloadingETA.Text = $"{String.Empty}"
                buttonDownloadingProgress.Text = $"{"0"}%"
                buttonDownloadingProgress.Foreground = Brushes.Black

                DownloadingSection = DownloadingSections.Finish ' Downloading finished!

                If UTD_DOWNLOAD IsNot Nothing Then
                    UTD_DOWNLOAD.Dispose()
                    UTD_DOWNLOAD = Nothing
                End If

            Case DownloadingControls.DownloadCancel

                buttonURLLED.Fill = Brushes.Black
                buttonURL.IsEnabled = True
                buttonYTDLPLED.Fill = Brushes.MediumSpringGreen
                buttonYTDLP.IsEnabled = True

                buttonDownload.Visibility = Visibility.Visible ' If we have changed URLs, overwriting one with another, then continue...
                buttonDownload.IsEnabled = True
                buttonDownloadNotification.Foreground = Brushes.MediumSpringGreen
                buttonDownloadNotification.Text = $"{"C A N C E L L E D !"}"
                buttonDownloading.IsEnabled = False
                buttonDownloading.Visibility = Visibility.Hidden
                buttonDownloadingNotification.Text = $"{String.Empty}"
                buttonDownloadingRate.Text = $"{String.Empty}"
                buttonDownloadingETA.Text = $"{String.Empty}"
                buttonDownloadingProgress.Text = $"{"0"}%"
                buttonDownloadingProgress.Foreground = Brushes.Black

                DownloadingSection = DownloadingSections.Finish ' Downloading finished!

                If UTD_DOWNLOAD IsNot Nothing Then
                    UTD_DOWNLOAD.Dispose()
                    UTD_DOWNLOAD = Nothing
                End If

            Case DownloadingControls.DownloadCompleted

                buttonURLLED.Fill = Brushes.Black
                buttonURL.IsEnabled = True
                buttonYTDLPLED.Fill = Brushes.DodgerBlue
                buttonYTDLP.IsEnabled = True

                buttonDownload.Visibility = Visibility.Visible ' Probably don't need to download the same thing twice. Add URLs.
                buttonDownload.IsEnabled = True
                buttonDownloadNotification.Foreground = Brushes.DodgerBlue
                buttonDownloadNotification.Text = $"{"F I N I S H E D"}"
                buttonDownloading.IsEnabled = False
                buttonDownloading.Visibility = Visibility.Hidden
                buttonDownloadingNotification.Text = $"{String.Empty}"
                buttonDownloadingRate.Text = $"{String.Empty}"
                buttonDownloadingETA.Text = $"{String.Empty}"
                buttonDownloadingProgress.Text = $"{"0"}%"
                buttonDownloadingProgress.Foreground = Brushes.Black

                DownloadingSection = DownloadingSections.Finish ' Downloading finished!

                If UTD_DOWNLOAD IsNot Nothing Then
                    UTD_DOWNLOAD.Dispose()
                    UTD_DOWNLOAD = Nothing
                End If

        End Select

    End Sub

#Region "URLButton Animation - Flash"

    ''' <summary>
    ''' Guarded by IsEnabled so repeated starts do not attach the Tick handler twice, which would
    ''' repaint twice per tick.
    ''' </summary>
    Private Sub ButtonURLFlashStart()
        If ButtonURLFlashTimer.IsEnabled = False Then ' Make sure not already running.
            AddHandler ButtonURLFlashTimer.Tick, AddressOf ButtonURLFlashTimer_Tick
            ButtonURLFlashTimer.Interval = TimeSpan.FromMilliseconds(150)
            ButtonURLFlashTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Removing the handler pairs with the AddHandler in ButtonURLFlashStart, so the next start
    ''' attaches it exactly once.
    ''' </summary>
    Public Sub ButtonURLFlashStop()
        ButtonURLFlashTimer.Stop()
        RemoveHandler ButtonURLFlashTimer.Tick, AddressOf ButtonURLFlashTimer_Tick
        buttonURLLED.Fill = Brushes.Black
    End Sub

    Private Sub ButtonURLFlashTimer_Tick(ByVal obj As Object, e As EventArgs)
        ' Pick random channels for each colour component.         
        Dim Red As Integer = RandomColour.Next(50, 250)
        Dim Green As Integer = RandomColour.Next(50, 200)
        Dim Blue As Integer = RandomColour.Next(50, 250)

        ' Create a random colour and assign to the button.        
        Dim Brush As New SolidColorBrush(Color.FromRgb(Red, Green, Blue))
        buttonURLLED.Fill = Brush
    End Sub

#End Region

End Class
