Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

''' <summary>
''' The start of the module: the host calls Initialize and Terminate, and runs one command per
''' job.
''' </summary>
Public Class HMapVerkDB2Start
    Implements IExtensionApplication

    Private Shared pQueryDlg As F_VerkDbQuery = Nothing

    Public Sub Initialize() Implements IExtensionApplication.Initialize
        initSymbols()
    End Sub

    Public Sub Terminate() Implements IExtensionApplication.Terminate
        DBConn.myFinalize()
    End Sub

    ''' <summary>
    ''' Reads the symbol folder setting (subfolders included); a failure is reported on the
    ''' command line.
    ''' </summary>
    Private Shared Sub initSymbols()
        Try
            VerkehrObjFunctions.init(Nothing, FileIO.SearchOption.SearchAllSubDirectories)
        Catch ex As System.Exception
            MessageAdd("Symbolverzeichnis konnte nicht gelesen werden", "TORTERIO.HMap.HMapVerkDB2.HMapVerkDB2Start.Initialize", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The plug-in's own folder, handed on as base path.
    ''' </summary>
    Private Shared Function AppsPath() As String
        Return IO.Path.GetDirectoryName(GetType(HMapVerkDB2Start).Assembly.Location)
    End Function

    ''' <summary>
    ''' The query dialog; one instance keeps the login state for all commands.
    ''' </summary>
    Private Shared Function QueryDlg() As F_VerkDbQuery
        If pQueryDlg Is Nothing OrElse pQueryDlg.IsDisposed Then pQueryDlg = New F_VerkDbQuery
        pQueryDlg.setEnvObjects(AppsPath(), VerkehrConfig.DirectoryUserVZ)
        Return pQueryDlg
    End Function

    <CommandMethod("HMAPVERKDBQUERY")>
    Public Sub cmdDbQuery()
        Application.ShowModalDialog(QueryDlg())
    End Sub

    <CommandMethod("HMAPVERKLOGIN")>
    Public Sub cmdLogin()
        QueryDlg().HMapVerkDB2_Login()
    End Sub

    <CommandMethod("HMAPVERKLOGOUT")>
    Public Sub cmdLogout()
        QueryDlg().HMapVerkDB2_LogOut()
    End Sub

    <CommandMethod("HMAPVERKGETFROMDB")>
    Public Sub cmdGetFromDB()
        VerkehrObjFunctions.getVzFromDB(True, False, VerkehrConfig.DirectoryUserVZ, AppsPath())
    End Sub

    <CommandMethod("HMAPVERKSAVETODB")>
    Public Sub cmdSaveToDB()
        DBConn.saveToDB()
    End Sub

    <CommandMethod("HMAPVERKDELETEFROMDB")>
    Public Sub cmdDeleteFromDB()
        DBConn.deleteFromDB()
    End Sub

    <CommandMethod("HMAPVERKLAYERCHECK")>
    Public Sub cmdLayerCheck()
        DBConn.getObjsWithWrongLayer()
    End Sub

    <CommandMethod("HMAPVERKCLEANBM")>
    Public Sub cmdCleanBM()
        DBConn.cleanAllBMfromDB()
    End Sub

    <CommandMethod("HMAPVERKSYNCDISPLAY")>
    Public Sub cmdSyncDisplay()
        DBConn.syncDbTable2DisplayTable()
    End Sub

    ''' <summary>
    ''' Converts the road marking of one picked part, with all parts of its group, into a block.
    ''' </summary>
    <CommandMethod("HMAPVERKBMTOBLOCK")>
    Public Sub cmdBMtoBlock()
        Dim AcDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim EntRes As PromptEntityResult = AcDoc.Editor.GetEntity(vbCrLf & "Teil der Bodenmarkierung wählen: ")
        If EntRes.Status <> PromptStatus.OK Then Exit Sub
        Dim BmObj As VerkehrObj_BMBase = Nothing
        Using TrAct As Transaction = AcDoc.TransactionManager.StartTransaction
            Dim Ent As Entity = DirectCast(TrAct.GetObject(EntRes.ObjectId, OpenMode.ForRead), Entity)
            BmObj = TryCast(VerkehrObj_Base.getVerkehrObj_from_AcadEnt(TrAct, Ent), VerkehrObj_BMBase)
        End Using
        If BmObj Is Nothing Then
            AcDoc.Editor.WriteMessage(vbCrLf & "Keine Bodenmarkierung gewählt")
        ElseIf BmObj.convertBMtoBlock(AcDoc.Editor).IsNull Then
            AcDoc.Editor.WriteMessage(vbCrLf & "Bodenmarkierung nicht umgewandelt")
        End If
    End Sub

    ''' <summary>
    ''' Sets one property of VerkehrConfig by name, through the property so that its checks run.
    ''' </summary>
    <CommandMethod("HMAPVERKCONFIG")>
    Public Sub cmdConfig()
        Dim AcEd As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim NameRes As PromptResult = AcEd.GetString(vbCrLf & "Eigenschaft: ")
        If NameRes.Status <> PromptStatus.OK Then Exit Sub
        Dim Prop As Reflection.PropertyInfo = GetType(VerkehrConfig).GetProperty(NameRes.StringResult.Trim,
            Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.IgnoreCase)
        If Prop Is Nothing OrElse Not Prop.CanWrite Then
            AcEd.WriteMessage(vbCrLf & "Unbekannte Eigenschaft: " & NameRes.StringResult)
            Exit Sub
        End If
        Dim ValRes As PromptResult = AcEd.GetString(vbCrLf & "Wert: ")
        If ValRes.Status <> PromptStatus.OK Then Exit Sub
        Prop.SetValue(Nothing, Convert.ChangeType(ValRes.StringResult, Prop.PropertyType, Globalization.CultureInfo.InvariantCulture))
        AcEd.WriteMessage(vbCrLf & Prop.Name & " = " & Prop.GetValue(Nothing).ToString)
        ' A new symbol folder is read at once.
        If Prop.Name = "DirectoryUserVZ" Then initSymbols()
    End Sub
End Class
