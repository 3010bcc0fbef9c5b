Imports System.Windows.Input

Public Class Window_Log

    Sub New()

        ' this call is required by the designer.
        InitializeComponent()

        ' add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' A press of any mouse button that reaches the window closes the log.
    ''' </summary>
    Private Sub Window_Log_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown
        'catches the click and calls the close method for member
        Close()
    End Sub

End Class
