Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class MainWindow

    ''' <summary>
    ''' The window has no title bar, so dragging the border moves it. DragMove throws unless the
    ''' left button is down, hence the check.
    ''' </summary>
    Private Sub MAIN_WINDOW_BORDER_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles MAIN_WINDOW_BORDER.MouseDown
        If e.LeftButton = MouseButtonState.Pressed Then
            DragMove()
        End If
    End Sub

    Private Sub BUTTON_SETTINGS_Click(sender As Object, e As RoutedEventArgs) Handles BUTTON_SETTINGS.Click
        Dim settingsWindow = New Window_Settings()

        ' 64 is the 56-pixel header row plus the 8-pixel body margin, so the dialog lines up with
        ' the top-left of the slot grid.
        settingsWindow.Top = Top + 64
        settingsWindow.Left = Left + 8
        settingsWindow.Owner = GetWindow(Me)
        ' The settings window opens fully transparent and fades itself in as it loads.
        settingsWindow.Opacity = 0
        ' Modal: this call blocks until the settings window closes, and setting the owner keeps
        ' the dialog above this window.
        settingsWindow.ShowDialog()

    End Sub

    Private Sub BUTTON_MINIMISE_Click(sender As Object, e As RoutedEventArgs) Handles BUTTON_MINIMISE.Click
        WindowState = WindowState.Minimized
    End Sub

    Private Sub BUTTON_CLOSE_Click(sender As Object, e As RoutedEventArgs) Handles BUTTON_CLOSE.Click
        Close()
    End Sub


    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        ' Should the downloader html objects share the same data values, this will cause major issues
        ' with the download process. Downloads will cross boundaries but using separate folders so any resuming
        ' of abandoned downloads will be near on impossible.

        ' To prevent this, current threading is to be investigated... currently, the source of the issue
        ' is thought to be current thread culture, somewhere between language, region, calendar, number, currency and date &
        ' time formatting options there is some element of date format (maybe) that is not standard which means
        ' that multiple downloader html objects are using the same data values causing undetermined consequences.

        ' 1. Sync date formats so to be the same values/caption strings at all times
        ' 2. Continue using thread culture processing on the download html objects so the DOTS are not COMMAS issues


        ' Setting the culture info helps to solve the "." and "," decimal issues when dealing with string containing
        ' av. speed and how that may be converted to an integer value or not.
        ' Although not desirable as targeting ONLY UK audience, sounds better for a worldwide operation!

        ' It does have potential to ellevate some souce of strange behaviour in the downloader class.

        Dim CultureBase = New CultureInfo("en-GB")
        ' Forces a dot as the decimal separator whatever the machine's regional settings. This
        ' changes only the thread running this handler; other threads keep their own culture.
        CultureBase.NumberFormat.NumberDecimalSeparator = "."

        'Choose: (GB,US etc)
        Thread.CurrentThread.CurrentCulture = CultureBase
        Thread.CurrentThread.CurrentUICulture = Thread.CurrentThread.CurrentCulture


        ' Must run before the loop below, which reads the per-slot arrays this fills.
        SettingsCheckSet()


        ' Causes are got to do with locking of resources or the local thread memory,
        ' but somewhere in the process used to download and convert the video path
        ' that the data values have crossed, and the issue as to why is at the moment
        ' unknown.

        Dim rc As Integer = 0
        ' Row and column pairs, one pair per slot, read at rc and rc + 1. Rows 1 and 3 and column
        ' 1 are the 8-pixel gaps. Twelve entries cover six slots, so more slots need more pairs.
        Dim slotCells() As Integer = {0, 0, 0, 2, 2, 0, 2, 2, 4, 0, 4, 2}

        For i As Integer = 0 To Downloader.Length - 1

            ' Tag holds the zero-based slot index, while the number shown is one-based.
            Downloader(i) = New UC_Downloader With {.Tag = i, .Opacity = 1}

            Downloader(i).THUMBNAIL_NUMBER.Text = $"{i + 1}"

            Downloader(i).COMMAND_LOG_LED.Background = Brushes.DarkSlateGray

            ' All are dimmed first so only the saved format lights. A value outside the enum
            ' leaves all six dim.
            Downloader(i).FORMAT_4K_LED.Background = Brushes.DarkSlateGray
            Downloader(i).FORMAT_2K_LED.Background = Brushes.DarkSlateGray
            Downloader(i).FORMAT_1080_LED.Background = Brushes.DarkSlateGray
            Downloader(i).FORMAT_720_LED.Background = Brushes.DarkSlateGray
            Downloader(i).FORMAT_480_LED.Background = Brushes.DarkSlateGray
            Downloader(i).FORMAT_AUDIO_LED.Background = Brushes.DarkSlateGray

            ' Select correct download format if previously set
            Select Case SettingsDownloadFormat(i)
                Case SettingsDownloadFormats.K4
                    Downloader(i).FORMAT_4K_LED.Background = Brushes.DodgerBlue
                Case SettingsDownloadFormats.K2
                    Downloader(i).FORMAT_2K_LED.Background = Brushes.DodgerBlue
                Case SettingsDownloadFormats.P1080
                    Downloader(i).FORMAT_1080_LED.Background = Brushes.DodgerBlue
                Case SettingsDownloadFormats.P720
                    Downloader(i).FORMAT_720_LED.Background = Brushes.DodgerBlue
                Case SettingsDownloadFormats.P480
                    Downloader(i).FORMAT_480_LED.Background = Brushes.DodgerBlue
                Case SettingsDownloadFormats.AUDIO
                    Downloader(i).FORMAT_AUDIO_LED.Background = Brushes.DodgerBlue
            End Select

            Select Case SettingsDownloadCaptions(i)
                Case True : Downloader(i).OPTIONS_CAPTIONS_LED.Background = Brushes.SpringGreen
                Case Else : Downloader(i).OPTIONS_CAPTIONS_LED.Background = Brushes.DarkGreen
            End Select

            Select Case SettingsDownloadMP4(i)
                Case True : Downloader(i).OPTIONS_MP4_LED.Background = Brushes.SpringGreen
                Case Else : Downloader(i).OPTIONS_MP4_LED.Background = Brushes.DarkGreen
            End Select

            ' Reset any parameters present from earlier settings
            Downloader(i).FEEDBACK_MESSAGE.Text = $"Press 'LINK' after copying your desired URL."
            Downloader(i).FEEDBACK_RATE.Text = $"-"
            Downloader(i).FEEDBACK_ETA.Text = $"-"
            Downloader(i).FEEDBACK_PROGRESS.Text = $"-"
            ' Clears per-slot state so each slot starts with no link loaded and no error.
            Downloader(i).DownloaderURL = String.Empty
            Downloader(i).DownloaderLog.Clear()
            Downloader(i).DownloaderLog.Append($"After successful scanning, you can view the various download formats available.{Environment.NewLine}You can also review warning and error messages issued from the downloader.")
            Downloader(i).DownloaderError = False
            Downloader(i).LinkLoaded = False

            Grid.SetRow(Downloader(i), slotCells(rc))
            Grid.SetColumn(Downloader(i), slotCells(rc + 1))
            GRID_BODY.Children.Add(Downloader(i))

            ' Moves on to the next row and column pair.
            rc += 2

        Next

        ' This should bring the window to the front the TOP is hit?
        Topmost = True
        ShowActivated = True

        ' Raising and then dropping Topmost brings the window to the front without pinning it
        ' above other windows.
        Topmost = False
        ShowActivated = True

        ' BETA BETA
        BetaExpired = HasBetaExpired()
        ' BETA BETA

    End Sub

    ''' <summary>
    ''' True on any local date outside June to September 2022, both months included.
    ''' </summary>
    Private Function HasBetaExpired() As Boolean

        If DateTime.Now.Year <> 2022 Then
            Return True
        End If

        If DateTime.Now.Month < 6 Or DateTime.Now.Month > 9 Then
            Return True
        End If

        Return False

    End Function

    Private Sub SettingsCheckSet()

        ' This routine checks and if necessary, resets any bad or missing containing settings and resets them to those of default value

        Dim DownloadFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.MyVideos)

        ' The default folder is the user's Videos folder.
        Dim DefaultDownloadFolder As String = DownloadFolder
        Dim DefaultDownloadTemplate As String = $"%(title)s %(id)s.%(ext)s"
        Dim DefaultDownloadFormats As String = $"3,3,3,3,3,3"
        Dim DefaultDownloadCaptions As String = "0,0,0,0,0,0"
        ' Slots 1, 3 and 5 default to MP4 on, and slots 2, 4 and 6 to off.
        Dim DefaultDownloadMP4 As String = $"1,0,1,0,1,0"

        ' Check and reset settings values if necessary
        If String.IsNullOrEmpty(My.Settings.DownloadFolder) Then My.Settings.DownloadFolder = DefaultDownloadFolder
        ' A saved folder that no longer exists is replaced by the default.
        If Not IO.Directory.Exists(My.Settings.DownloadFolder) Then My.Settings.DownloadFolder = DefaultDownloadFolder
        SettingsDownloadFolder = My.Settings.DownloadFolder

        If String.IsNullOrEmpty(My.Settings.DownloadTemplate) Then My.Settings.DownloadTemplate = DefaultDownloadTemplate
        SettingsDownloadTemplate = My.Settings.DownloadTemplate

        ' Formats
        If String.IsNullOrEmpty(My.Settings.DownloadFormats) Then My.Settings.DownloadFormats = DefaultDownloadFormats
        ' 11 characters is six single-digit values and five commas, as in "3,3,3,3,3,3". Each
        ' digit is the slot's enum value, so 3 means P720.
        If My.Settings.DownloadFormats.Length <> 11 Then My.Settings.DownloadFormats = DefaultDownloadFormats
        If Not My.Settings.DownloadFormats.Contains(",") Then My.Settings.DownloadFormats = DefaultDownloadFormats

        Dim formats = My.Settings.DownloadFormats.Split(",")
        For i As Integer = 0 To formats.Length - 1 : SettingsDownloadFormat(i) = CType(CInt(formats(i)), SettingsDownloadFormats) : Next


        ' Captions
        If String.IsNullOrEmpty(My.Settings.DownloadCaptions) Then My.Settings.DownloadCaptions = DefaultDownloadCaptions
        If Not My.Settings.DownloadCaptions.Contains(",") Then My.Settings.DownloadCaptions = DefaultDownloadCaptions

        Dim captions = My.Settings.DownloadCaptions.Split(",")
        ' CBool reads "0" as False and "1" as True, so the default turns captions off for every
        ' slot.
        For i As Integer = 0 To captions.Length - 1 : SettingsDownloadCaptions(i) = CBool(captions(i)) : Next


        ' MP4 v Unaltered
        If String.IsNullOrEmpty(My.Settings.DownloadMP4) Then My.Settings.DownloadMP4 = DefaultDownloadMP4
        If Not My.Settings.DownloadMP4.Contains(",") Then My.Settings.DownloadMP4 = DefaultDownloadMP4

        Dim mp4 = My.Settings.DownloadMP4.Split(",")
        For i As Integer = 0 To mp4.Length - 1 : SettingsDownloadMP4(i) = CBool(mp4(i)) : Next

        ' Saves any defaults written above so the next start reads them.
        My.Settings.Save()

    End Sub

End Class
