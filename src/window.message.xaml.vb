Imports System.Windows

Public Class Window_Message

    Sub New()

        ' this call is required by the designer.
        InitializeComponent()

        ' add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub Window_Message_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'Handles the case of the main window being minimised, in that case bring it forward.
        Application.Current.MainWindow.WindowState = WindowState.Normal
        ' Setting Topmost on and straight off again lifts the main window above other windows
        ' without leaving it pinned on top.
        Application.Current.MainWindow.Topmost = True
        Application.Current.MainWindow.BringIntoView()
        Application.Current.MainWindow.Topmost = False

        'Handles the position of this popup, so it opens in the middle of the main window.
        Me.Top = Application.Current.MainWindow.Top + Application.Current.MainWindow.Height / 2 - Me.Height / 2
        ' Centres the popup on the main window, e.g. Left 100, Width 800, popup Width 400 gives
        ' 100 + 400 - 200 = 300.
        Me.Left = Application.Current.MainWindow.Left + Application.Current.MainWindow.Width / 2 - Me.Width / 2
    End Sub

    ''' <summary>
    ''' WindowStyle None leaves the popup without a title bar, so this click is its only way to
    ''' close.
    ''' </summary>
    Private Sub Window_Message_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseDown
        'catches the click and calls the close method for member
        Close()

        'once the popup closes, bring the main window back to forward view.
        Application.Current.MainWindow.Topmost = True
        Application.Current.MainWindow.BringIntoView()
        Application.Current.MainWindow.Topmost = False
    End Sub

End Class
