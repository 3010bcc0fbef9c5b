' Settings window that shows and edits the download folder and filename template stored in
' modGlobal, saving each change to My.Settings. The folder is chosen with a Windows Forms folder
' dialog. The template switches between a display text block and an edit box, and is committed by
' the template button or by Enter.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Navigation
Public Class winSettings

    Private Sub Hyperlink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs)

        ' Shell execution opens the link's address with the system's default handler.
        Using Process As New Process
            Process.StartInfo.FileName = e.Uri.AbsoluteUri
            Process.StartInfo.UseShellExecute = True
            Process.Start()
        End Using

        ' Marks the navigation as handled so the link is not processed further.
        e.Handled = True

    End Sub

    Private Sub buttonExit_Click(sender As Object, e As RoutedEventArgs) Handles buttonExit.Click
        Close()
    End Sub

    Private Sub winSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The separator is added only for display and is not stored in DownloaderFolder.
        textblockFolder.Text = $"{DownloaderFolder}{IO.Path.DirectorySeparatorChar}"
        textblockTemplate.Text = DownloaderTemplate
    End Sub

    Private Sub buttonFolder_Click(sender As Object, e As RoutedEventArgs) Handles buttonFolder.Click

        Using frmFolderDialog As New Forms.FolderBrowserDialog
            frmFolderDialog.RootFolder = Environment.SpecialFolder.Desktop
            frmFolderDialog.ShowNewFolderButton = True
            ' Falls back to the user's Videos folder when the stored folder no longer exists, so
            ' the dialog opens on a real path. This also changes DownloaderFolder if the dialog is
            ' then cancelled.
            If IO.Directory.Exists(DownloaderFolder) = False Then DownloaderFolder = Environment.GetFolderPath(Environment.SpecialFolder.MyVideos)
            frmFolderDialog.SelectedPath = DownloaderFolder
            ' Cancelling exits before the display and saved settings are updated.
            If frmFolderDialog.ShowDialog() = Forms.DialogResult.OK Then DownloaderFolder = frmFolderDialog.SelectedPath Else Exit Sub
        End Using

        textblockFolder.Text = $"{DownloaderFolder}{IO.Path.DirectorySeparatorChar}"
        My.Settings.DownloadFolder = DownloaderFolder
        My.Settings.Save()

    End Sub

    Private Sub buttonTemplate_Click(sender As Object, e As RoutedEventArgs) Handles buttonTemplate.Click

        ' The edit box's visibility acts as the edit state: Visible commits the trimmed text and
        ' saves it, and Hidden opens the editor prefilled with the current template.
        Select Case textboxTemplate.Visibility

            Case = Visibility.Visible

                DownloaderTemplate = textboxTemplate.Text.Trim
                textblockTemplate.Text = DownloaderTemplate

                textblockTemplate.Visibility = Visibility.Visible
                textboxTemplate.Visibility = Visibility.Hidden

                My.Settings.DownloadTemplate = DownloaderTemplate
                My.Settings.Save()

            Case = Visibility.Hidden

                textboxTemplate.Text = DownloaderTemplate

                textblockTemplate.Visibility = Visibility.Hidden
                textboxTemplate.Visibility = Visibility.Visible

        End Select

    End Sub

    ''' <summary>
    ''' Enter runs the same commit steps as the button's Visible case without checking which control
    ''' is shown.
    ''' </summary>
    Private Sub textboxTemplate_KeyDown(sender As Object, e As KeyEventArgs) Handles textboxTemplate.KeyDown
        If e.Key = Key.Enter Then

            DownloaderTemplate = textboxTemplate.Text.Trim
            textblockTemplate.Text = DownloaderTemplate

            textblockTemplate.Visibility = Visibility.Visible
            textboxTemplate.Visibility = Visibility.Hidden

            My.Settings.DownloadTemplate = DownloaderTemplate
            My.Settings.Save()

        End If
    End Sub

End Class
