Imports System.Windows

Public Class Window_Settings

    Sub New()

        ' this call is required by the designer.
        InitializeComponent()

        ' add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Both hyperlinks share this handler; marking the event handled stops any further navigation
    ''' for it.
    ''' </summary>
    Private Sub Hyperlink_RequestNavigate(sender As Object, e As System.Windows.Navigation.RequestNavigateEventArgs)
        'catches the RequestNavigate event raised by the hyperlinks and opens the destination in the default browser
        Using p As New Process()
            p.StartInfo.FileName = e.Uri.AbsoluteUri
            ' On .NET 6 UseShellExecute defaults to False, and without True a URI cannot be
            ' started, so it would not open in the browser.
            p.StartInfo.UseShellExecute = True
            p.Start()
        End Using
        e.Handled = True
    End Sub

    Private Sub SETTINGS_CLOSE_Click(sender As Object, e As RoutedEventArgs) Handles SETTINGS_CLOSE.Click
        'catches the click and calls the close method for member
        Close()
    End Sub

    Private Sub Window_Settings_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'handles the loading of this popup, it reads the settings into the respective texts/text boxes.
        SETTINGS_FOLDER_DOWNLOAD.Text = $"{SettingsDownloadFolder}{IO.Path.DirectorySeparatorChar}"
        SETTINGS_DOWNLOAD_TEMPLATE.Text = SettingsDownloadTemplate
    End Sub

    Private Sub SETTINGS_FOLDER_Click(sender As Object, e As RoutedEventArgs) Handles SETTINGS_FOLDER.Click
        'creates a folder browsing dialogue.
        Using folderBrowser As New Forms.FolderBrowserDialog()
            folderBrowser.RootFolder = Environment.SpecialFolder.Desktop
            folderBrowser.ShowNewFolderButton = True
            ' An unset or missing folder falls back to the user's Videos folder so the dialog
            ' opens on a real directory.
            If Not IO.Directory.Exists(SettingsDownloadFolder) Then
                SettingsDownloadFolder = Environment.GetFolderPath(Environment.SpecialFolder.MyVideos)
            End If
            folderBrowser.SelectedPath = SettingsDownloadFolder
            If folderBrowser.ShowDialog() = Forms.DialogResult.OK Then
                SettingsDownloadFolder = folderBrowser.SelectedPath
            Else
                ' Cancel skips the label update and the save, so a fallback set above stays in
                ' memory only.
                Exit Sub
            End If
        End Using
        SETTINGS_FOLDER_DOWNLOAD.Text = $"{SettingsDownloadFolder}{IO.Path.DirectorySeparatorChar}"

        My.Settings.DownloadFolder = SettingsDownloadFolder
        My.Settings.Save()
    End Sub

    Private Sub SETTINGS_TEMPLATE_Click(sender As Object, e As RoutedEventArgs) Handles SETTINGS_TEMPLATE.Click
        'handles the edit of the template
        Select Case SETTINGS_DOWNLOAD_TEMPLATE_TEXTBOX.Visibility
            Case Visibility.Visible
                'Template in edit mode, means we should commit the change
                SettingsDownloadTemplate = SETTINGS_DOWNLOAD_TEMPLATE_TEXTBOX.Text.Trim
                SETTINGS_DOWNLOAD_TEMPLATE.Text = SettingsDownloadTemplate
                buttonOutputTemplateFooter.Text = "click to edit"
                SETTINGS_DOWNLOAD_TEMPLATE.Visibility = Visibility.Visible
                SETTINGS_DOWNLOAD_TEMPLATE_TEXTBOX.Visibility = Visibility.Hidden

                My.Settings.DownloadTemplate = SettingsDownloadTemplate
                My.Settings.Save()
            Case Visibility.Hidden
                'Template in read mode, means we should change to edit mode
                SETTINGS_DOWNLOAD_TEMPLATE_TEXTBOX.Text = SettingsDownloadTemplate
                buttonOutputTemplateFooter.Text = "click again to save"
                SETTINGS_DOWNLOAD_TEMPLATE.Visibility = Visibility.Hidden
                SETTINGS_DOWNLOAD_TEMPLATE_TEXTBOX.Visibility = Visibility.Visible
        End Select
    End Sub

    ''' <summary>
    ''' Keys other than Enter pass through to the TextBox unchanged.
    ''' </summary>
    Private Sub SETTINGS_DOWNLOAD_TEMPLATE_TEXTBOX_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles SETTINGS_DOWNLOAD_TEMPLATE_TEXTBOX.KeyDown
        'handles the commit of changing the template by pressing the enter key
        If e.Key = Input.Key.Enter Then

            ' Enter commits exactly like the second button click; keep both commit paths in step.
            SettingsDownloadTemplate = SETTINGS_DOWNLOAD_TEMPLATE_TEXTBOX.Text.Trim
            SETTINGS_DOWNLOAD_TEMPLATE.Text = SettingsDownloadTemplate
            buttonOutputTemplateFooter.Text = "click to edit"
            SETTINGS_DOWNLOAD_TEMPLATE.Visibility = Visibility.Visible
            SETTINGS_DOWNLOAD_TEMPLATE_TEXTBOX.Visibility = Visibility.Hidden

            My.Settings.DownloadTemplate = SettingsDownloadTemplate
            My.Settings.Save()

        End If
    End Sub

End Class
