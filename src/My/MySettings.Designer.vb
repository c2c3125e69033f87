Option Strict On
Option Explicit On

Namespace My
    
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.8.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
        
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property HMapVerk_ScaleVZ() As Double
            Get
                Return CType(Me("HMapVerk_ScaleVZ"),Double)
            End Get
            Set
                Me("HMapVerk_ScaleVZ") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property HMapVerk_DirectoryUserVZ() As String
            Get
                Return CType(Me("HMapVerk_DirectoryUserVZ"),String)
            End Get
            Set
                Me("HMapVerk_DirectoryUserVZ") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property DBConn_ConnectionStr() As String
            Get
                Return CType(Me("DBConn_ConnectionStr"),String)
            End Get
            Set
                Me("DBConn_ConnectionStr") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property DBConn_UserName() As String
            Get
                Return CType(Me("DBConn_UserName"),String)
            End Get
            Set
                Me("DBConn_UserName") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Configuration.SettingsProviderAttribute(GetType(Global.TORTERIO.HMap.HMapVerkDB2.My.SessionSettingsProvider)),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property DBConn_UserPWD() As String
            Get
                Return CType(Me("DBConn_UserPWD"),String)
            End Get
            Set
                Me("DBConn_UserPWD") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Oracle (dotNET Client)")>  _
        Public Property DBConn_DbAccessType() As String
            Get
                Return CType(Me("DBConn_DbAccessType"),String)
            End Get
            Set
                Me("DBConn_DbAccessType") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property HMapVerk_DirectoryOracleExport() As String
            Get
                Return CType(Me("HMapVerk_DirectoryOracleExport"),String)
            End Get
            Set
                Me("HMapVerk_DirectoryOracleExport") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property HMapVerk_DirectoryBodenmarkierungen() As String
            Get
                Return CType(Me("HMapVerk_DirectoryBodenmarkierungen"),String)
            End Get
            Set
                Me("HMapVerk_DirectoryBodenmarkierungen") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property HMapVerk_QueryfromDB_convertToGrey() As Boolean
            Get
                Return CType(Me("HMapVerk_QueryfromDB_convertToGrey"),Boolean)
            End Get
            Set
                Me("HMapVerk_QueryfromDB_convertToGrey") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property HMapVerk_SaveToDB_onlyColor() As Boolean
            Get
                Return CType(Me("HMapVerk_SaveToDB_onlyColor"),Boolean)
            End Get
            Set
                Me("HMapVerk_SaveToDB_onlyColor") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property HMapVerk_DeleteFromDB_byEndDate() As Boolean
            Get
                Return CType(Me("HMapVerk_DeleteFromDB_byEndDate"),Boolean)
            End Get
            Set
                Me("HMapVerk_DeleteFromDB_byEndDate") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("P_VT_VZ_*")>  _
        Public Property HMapVerk_SaveToDB_LayerFilterVZ() As String
            Get
                Return CType(Me("HMapVerk_SaveToDB_LayerFilterVZ"),String)
            End Get
            Set
                Me("HMapVerk_SaveToDB_LayerFilterVZ") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("P_VT_VZ_*")>  _
        Public Property HMapVerk_SaveToDB_LayerFilterBETR() As String
            Get
                Return CType(Me("HMapVerk_SaveToDB_LayerFilterBETR"),String)
            End Get
            Set
                Me("HMapVerk_SaveToDB_LayerFilterBETR") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("P_VT_VZ_*")>  _
        Public Property HMapVerk_SaveToDB_LayerFilterMAST() As String
            Get
                Return CType(Me("HMapVerk_SaveToDB_LayerFilterMAST"),String)
            End Get
            Set
                Me("HMapVerk_SaveToDB_LayerFilterMAST") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property HMapVerk_SaveToDB_onlyCorrectLayerFilter() As Boolean
            Get
                Return CType(Me("HMapVerk_SaveToDB_onlyCorrectLayerFilter"),Boolean)
            End Get
            Set
                Me("HMapVerk_SaveToDB_onlyCorrectLayerFilter") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("P_VT_MA_*")>  _
        Public Property HMapVerk_SaveToDB_LayerFilterBM() As String
            Get
                Return CType(Me("HMapVerk_SaveToDB_LayerFilterBM"),String)
            End Get
            Set
                Me("HMapVerk_SaveToDB_LayerFilterBM") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("SELECT * from VERKEHRZK.T_VERKEHRSYMB left join VERKEHRZK.Darstellung ON VS_ID=int"& _ 
            "id where (length(vs_id)=6) and (Kommentar<>'A')")>  _
        Public Property HMapVerk_DbQueryManualSqlStr() As String
            Get
                Return CType(Me("HMapVerk_DbQueryManualSqlStr"),String)
            End Get
            Set
                Me("HMapVerk_DbQueryManualSqlStr") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property HMapVerk_DbQueryDeleteExistingIDsBefore() As Boolean
            Get
                Return CType(Me("HMapVerk_DbQueryDeleteExistingIDsBefore"),Boolean)
            End Get
            Set
                Me("HMapVerk_DbQueryDeleteExistingIDsBefore") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("A")>  _
        Public Property HMapVerk_DbQueryCommentStr() As String
            Get
                Return CType(Me("HMapVerk_DbQueryCommentStr"),String)
            End Get
            Set
                Me("HMapVerk_DbQueryCommentStr") = value
            End Set
        End Property
    End Class
End Namespace
