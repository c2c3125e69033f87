Option Strict On
Option Explicit On

Namespace My

    ''' <summary>
    ''' The My.Settings accessor: the module the designer file leaves out.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        ''' <summary>
        ''' Every call goes to MySettings.Default, so code that uses My.Settings and code that uses
        ''' MySettings.Default directly reach the same settings object.
        ''' </summary>
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.TORTERIO.HMap.HMapVerkDB2.My.MySettings
            Get
                Return Global.TORTERIO.HMap.HMapVerkDB2.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
