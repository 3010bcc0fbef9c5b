' Exposes typed, user-scoped settings through one shared MySettings instance that callers reach as
' My.Settings. Each property reads and writes the base class's keyed store under its own name, and
' an attribute supplies its default text. In WindowsForms builds, the first read of Default
' attaches a shutdown handler that saves the settings when SaveMySettingsOnExit is set. Other
' builds save only when callers call Save themselves.
Namespace My
    
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.2.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        ''' <summary>
        ''' Created once, when the class is first used; Synchronized wraps it so that threads going
        ''' through Default share one locked instance.
        ''' </summary>
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
        
#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
    ''' <summary>
    ''' Set after the shutdown handler is attached, so the handler is added at most once.
    ''' </summary>
    Private Shared addedHandler As Boolean

    Private Shared addedHandlerLockObject As New Object

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
        ' Saves only if the application's SaveMySettingsOnExit flag is true at shutdown.
        If My.Application.SaveMySettingsOnExit Then
            My.Settings.Save()
        End If
    End Sub
#End If
#End Region
        
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                
#If _MyType = "WindowsForms" Then
               ' The outer check skips the lock on most reads. The inner check stops two threads
               ' from both attaching the handler, which would save twice at shutdown.
               If Not addedHandler Then
                    SyncLock addedHandlerLockObject
                        If Not addedHandler Then
                            AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                            addedHandler = True
                        End If
                    End SyncLock
                End If
#End If
                ' Every caller gets the same wrapped instance.
                Return defaultInstance
            End Get
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Environment.GetFolderPath(Environment.SpecialFolder.MyVideos)")>  _
        Public Property DownloadFolder() As String
            Get
                ' The key must match the property name exactly, because the indexer looks the
                ' value up by that string.
                Return CType(Me("DownloadFolder"),String)
            End Get
            Set
                Me("DownloadFolder") = value
            End Set
        End Property
        
        ''' <summary>
        ''' The default joins %(name)s placeholders for title, id and ext with a space and a dot.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("%(title)s %(id)s.%(ext)s")>  _
        Public Property DownloadTemplate() As String
            Get
                Return CType(Me("DownloadTemplate"),String)
            End Get
            Set
                Me("DownloadTemplate") = value
            End Set
        End Property
        
        ''' <summary>
        ''' Kept as a single comma-separated string of six values by default; splitting and parsing
        ''' are left to callers.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0,1,2,3,4,5")>  _
        Public Property DownloadFormats() As String
            Get
                Return CType(Me("DownloadFormats"),String)
            End Get
            Set
                Me("DownloadFormats") = value
            End Set
        End Property
        
        ''' <summary>
        ''' Same layout as DownloadFormats, with six zeros by default.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0,0,0,0,0,0")>  _
        Public Property DownloadCaptions() As String
            Get
                Return CType(Me("DownloadCaptions"),String)
            End Get
            Set
                Me("DownloadCaptions") = value
            End Set
        End Property
        
        ''' <summary>
        ''' Same layout as DownloadFormats: six comma-separated values, alternating 1 and 0 by
        ''' default.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1,0,1,0,1,0")>  _
        Public Property DownloadMP4() As String
            Get
                Return CType(Me("DownloadMP4"),String)
            End Get
            Set
                Me("DownloadMP4") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My
    
    ''' <summary>
    ''' HideModuleName lets code write My.Settings without naming MySettingsProperty.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.TUBE4.My.MySettings
            Get
                ' Going through Default means the first access also attaches the shutdown save
                ' handler in WindowsForms builds.
                Return Global.TUBE4.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
