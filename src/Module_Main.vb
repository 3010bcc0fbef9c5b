''' <summary>
''' Shared state for six downloader panels, with per-panel format, caption and MP4 arrays indexed by
''' panel number and filled from saved settings before the main window builds the panels.
''' </summary>
Module Module_Main

    Public Const DownloaderCount As Integer = 6
    Public Downloader(DownloaderCount - 1) As UC_Downloader

    Public SettingsDownloadFolder As String
    Public SettingsDownloadTemplate As String
    Public SettingsDownloadFormat(DownloaderCount - 1) As SettingsDownloadFormats
    Public SettingsDownloadCaptions(DownloaderCount - 1) As Boolean
    Public SettingsDownloadMP4(DownloaderCount - 1) As Boolean
    ''' <summary>
    ''' Members count up from zero to match the stored comma-separated digits, so the default digit
    ''' 3 selects P720.
    ''' </summary>
    Public Enum SettingsDownloadFormats
        K4
        K2
        P1080
        P720
        P480
        AUDIO
    End Enum

    Public BetaExpired As Boolean

End Module
