' Message window that centres itself over the main window when it loads and closes on a mouse
' press, bringing the main window forward both times.
Option Explicit On
Imports System.Windows
Imports System.Windows.Input
Public Class winMessage

    Private Sub winMessage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Application.Current.MainWindow.WindowState = WindowState.Normal

        ' Setting Topmost and then clearing it pulls the main window to the front without leaving
        ' it pinned above other windows.
        Application.Current.MainWindow.Topmost = True
        Application.Current.MainWindow.BringIntoView()
        Application.Current.MainWindow.Topmost = False

        ' For example, a main window at Top 100 and Height 600 with this window's Height 200 gives
        ' Top 300.
        Top = Application.Current.MainWindow.Top + (Application.Current.MainWindow.Height / 2) - (Height / 2)
        Left = Application.Current.MainWindow.Left + (Application.Current.MainWindow.Width / 2) - (Width / 2)

    End Sub

    Private Sub winMessage_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown

        Close()

        Application.Current.MainWindow.Topmost = True
        Application.Current.MainWindow.BringIntoView()
        Application.Current.MainWindow.Topmost = False

    End Sub

End Class
