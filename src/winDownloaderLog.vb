' Log window that closes when any mouse button is pressed on it.
Option Explicit On
Imports System.Windows
Imports System.Windows.Input
Public Class winDownloaderLog

    Private Sub winDownloaderLog_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown
        Close()
    End Sub

End Class
