''' <summary>
''' Holds program-wide downloader state: six downloader controls, the download folder and filename
''' template, and per-slot format, MP4 and caption settings, each array having indices 0 to 5.
''' </summary>
Module modGlobal

    Public ucDownloaders() As ucDownloader = New ucDownloader(5) {}
    Public DownloaderFolder As String
    Public DownloaderTemplate As String

    Enum SettingsDownloaderFormat
        K4
        K2
        P1080
        P720
        P480
        AUDIO
    End Enum
    Public SettingsDownloaderFormats As SettingsDownloaderFormat() = New SettingsDownloaderFormat(5) {}
    Public SettingsDownloaderMP4() As Boolean = New Boolean(5) {}
    Public SettingsDownloaderCaptions() As Boolean = New Boolean(5) {}

End Module
