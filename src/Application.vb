' Declares the Application class, which has no members of its own here.
Imports System.Windows
Imports System.Windows.Threading
Imports System.Text.Json.JsonSerializer

Public Class Application

End Class
