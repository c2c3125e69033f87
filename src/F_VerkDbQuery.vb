''' <summary>
''' A form for querying a traffic database and pushing the results into the current AutoCAD drawing.
''' The user logs in, which enables the content panel, and runs a hand-written SQL query whose rows
''' fill the grid. From the selected rows the form can draw objects in colour or grey, zoom to their
''' combined extents, or rebuild the spatial list one object at a time. The query text, the
''' delete-before flag and the comment string are kept in user settings. setEnvObjects has to run
''' before login or import, because the two paths it stores are passed to doLogin and getVzFromDB.
''' </summary>
Public Class F_VerkDbQuery
    ''' <summary>
    ''' These are Shared, so every instance of the form sees the same paths, and they stay empty
    ''' until setEnvObjects is called.
    ''' </summary>
    Private Shared pTORTERIOAcadAppsBasePath As String = ""
    Private Shared pHMapSymbDir As String = ""
    ''' <summary>
    ''' Restores the last successful query, the delete-before choice and the comment string from
    ''' user settings.
    ''' </summary>
    Private Sub F_VerkDbQuery_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        TXT_SqlStr.Text = My.Settings.HMapVerk_DbQueryManualSqlStr
        CHK_deleteExistingIDsBefore.Checked = My.Settings.HMapVerk_DbQueryDeleteExistingIDsBefore
        TXT_CommentChar.Text = My.Settings.HMapVerk_DbQueryCommentStr
    End Sub
    ''' <summary>
    ''' Because the targets are Shared fields, calling this on one instance changes the paths used
    ''' by all instances.
    ''' </summary>
    Public Sub setEnvObjects(TORTERIOAcadAppsBasePath As String, HMapSymbDir As String)
        pTORTERIOAcadAppsBasePath = TORTERIOAcadAppsBasePath
        pHMapSymbDir = HMapSymbDir
    End Sub


    ''' <summary>
    ''' Any exception from the login is swallowed here, since HMapVerkDB2_Login shows its own error
    ''' messages.
    ''' </summary>
    Private Sub CMD_Login_Click(sender As Object, e As EventArgs) Handles CMD_Login.Click
        Try
            HMapVerkDB2_Login()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The choice is saved at once, and it is read later when objects are imported.
    ''' </summary>
    Private Sub CHK_deleteExistingIDsBefore_CheckedChanged(sender As Object, e As EventArgs) Handles CHK_deleteExistingIDsBefore.CheckedChanged
        My.Settings.HMapVerk_DbQueryDeleteExistingIDsBefore = CHK_deleteExistingIDsBefore.Checked
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Each pass asks getLoginData for credentials and then tries doLogin with the stored paths. If
    ''' getLoginData returns False, the loop stops with no connection. A failed doLogin shows a
    ''' message and logs out, then the next pass asks again.
    ''' </summary>
    Public Sub HMapVerkDB2_Login()
        Dim dbConnOK As Boolean = False
        Try
            Try
                Dim maxLoginCounter As Integer = 5
                ' With maxLoginCounter = 5 the loop runs for counters 1 to 4, so there are at most
                ' four attempts.
                For LoginCounter As Integer = 1 To maxLoginCounter - 1
                    If getLoginData() Then
                        dbConnOK = doLogin(VerkehrConfig.DBConn_ConnectionString, VerkehrConfig.DBConn_UserName,
                                           VerkehrConfig.DBConn_UserPWD, pHMapSymbDir, pTORTERIOAcadAppsBasePath)
                    Else
                        dbConnOK = False
                        Exit For
                    End If
                    If dbConnOK Then
                        Exit For
                    Else
                        MsgBox("Login zu VerkehrDB fehlerhaft, Abbruch", MsgBoxStyle.Critical)

                        ' Logging out also disables the panel, so the form stays locked between
                        ' failed attempts.
                        HMapVerkDB2_LogOut()
                    End If
                Next
            Catch ex As Exception
                MsgBox("Login zu VerkehrDB fehlerhaft (2), Abbruch", MsgBoxStyle.Critical)
            End Try
        Finally
        End Try
        ' The panel is enabled only when the last attempt succeeded. If an exception occurs,
        ' dbConnOK keeps whatever value it had before.
        setEnableState(dbConnOK)
    End Sub

    ''' <summary>
    ''' Errors during logout are reported, but the panel is disabled in every case.
    ''' </summary>
    Public Sub HMapVerkDB2_LogOut()
        Try
            doLogout()
        Catch ex As Exception
            MsgBox("Logout von VerkehrDB fehlerhaft, Abbruch", MsgBoxStyle.Critical)
        End Try
        setEnableState(False)
    End Sub
    Public Sub setEnableState(ByVal DbConnectOK As Boolean)
        PAN_DbContent.Enabled = DbConnectOK
    End Sub

    
    ''' <summary>
    ''' The query text is trimmed and saved to settings only when it returns at least one row. A
    ''' failing or empty query therefore never replaces the remembered one, and the grid keeps
    ''' showing its earlier data.
    ''' </summary>
    Private Sub CMD_SqlStrRun_Click(sender As Object, e As EventArgs) Handles CMD_SqlStrRun.Click
        Try
            Dim dt As System.Data.DataTable
            dt = getDataFromDB(TXT_SqlStr.Text.Trim)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                DGV_DbQueryResult.DataSource = dt
                My.Settings.HMapVerk_DbQueryManualSqlStr = TXT_SqlStr.Text.Trim
                My.Settings.Save()
            Else
                MsgBox("No Data returned.")
            End If
        Catch ex As Exception
            MsgBox("Unknown Error: " & vbNewLine & ex.Message)
        End Try


    End Sub


    ''' <summary>
    ''' Both draw buttons share this handler, and the button name decides the grey setting for this
    ''' run only. For example, if grey is clicked while the setting is False, it becomes True for
    ''' the import and the Finally block restores False and saves it.
    ''' </summary>
    Private Sub CMD_toDWG_Click(sender As Object, e As EventArgs) Handles CMD_toDWG_color.Click, CMD_toDWG_grey.Click
        If DGV_DbQueryResult.SelectedRows Is Nothing OrElse DGV_DbQueryResult.SelectedRows.Count <= 0 Then
            MsgBox("no rows selected, funtion cancelled!")
            Exit Sub
        End If
        Dim origColorAsGrey As Boolean = My.Settings.HMapVerk_QueryfromDB_convertToGrey
        Try
            ' LISP events are switched off while objects are drawn and switched back on in
            ' Finally, even when the import fails.
            TORTERIOAcadConn.TORTERIOAcadLisp.LispEval("(HMapLSP_EventsDisable)", "")
            My.Settings.HMapVerk_QueryfromDB_convertToGrey = (DirectCast(sender, Button).Name = CMD_toDWG_grey.Name)
            Dim VZ_idList As New List(Of String)
            For Each row As DataGridViewRow In DGV_DbQueryResult.SelectedRows
                If row.DataBoundItem IsNot Nothing Then
                    ' The grid has to be bound to a DataTable with a VS_ID column. Rows with no
                    ' bound item are skipped.
                    VZ_idList.Add(DirectCast(row.DataBoundItem, System.Data.DataRowView).Row.Item("VS_ID").ToString)
                End If
            Next
            If VZ_idList.Count > 0 Then
                LBL_LogInfo.Text = ""
                LBL_LogInfo.Refresh()
                ' DoEvents lets the cleared label repaint before the long import starts.
                Application.DoEvents()
                getVzFromDB(VZ_idList, True, False,
                            pHMapSymbDir, pTORTERIOAcadAppsBasePath, CHK_deleteExistingIDsBefore.Checked, False, LBL_LogInfo)
            Else
                Debug.Print("nothing found")
            End If
        Catch ex As Exception
            ' An exception with an empty message is dropped without a message box.
            If ex.Message <> "" Then
                MsgBox("Abfragen von VerkehrDB fehlerhaft, Abbruch" & vbNewLine & ex.Message, MsgBoxStyle.Critical)
            End If
        Finally
            TORTERIOAcadConn.TORTERIOAcadLisp.LispEval("(HMapLSP_EventsEnable)", "")
            ' Settings are written again only if this run actually changed the grey flag.
            If origColorAsGrey <> My.Settings.HMapVerk_QueryfromDB_convertToGrey Then
                My.Settings.HMapVerk_QueryfromDB_convertToGrey = origColorAsGrey
                My.Settings.Save()
            End If

            ' The screen update, the regen and the _REGEN command together refresh the view so the
            ' new objects show.
            TORTERIOAcadConn.TORTERIOAcConn.AcadDocEditor_Current.UpdateScreen()
            TORTERIOAcadConn.TORTERIOAcConn.AcadDocEditor_Current.Regen()
            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommand("_REGEN" & vbNewLine)
        End Try


    End Sub
    ''' <summary>
    ''' Builds the union of the selected rows' stored 2D extents. For example, rows with
    ''' (10,20)-(30,40) and (5,25)-(15,50) give a window of (5,20)-(30,50). Val turns a non-numeric
    ''' text value into 0.
    ''' </summary>
    Private Sub CMD_ZoomTo_Click(sender As Object, e As EventArgs) Handles CMD_ZoomTo.Click
        If DGV_DbQueryResult.SelectedRows Is Nothing OrElse DGV_DbQueryResult.SelectedRows.Count <= 0 Then
            MsgBox("no rows selected, funtion cancelled!")
            Exit Sub
        End If
        Try
            Dim xMin As Double = Double.MaxValue
            Dim yMin As Double = Double.MaxValue
            Dim xMax As Double = Double.MinValue
            Dim yMax As Double = Double.MinValue
            For Each row As DataGridViewRow In DGV_DbQueryResult.SelectedRows
                If row.DataBoundItem IsNot Nothing Then
                    If Val(DirectCast(row.DataBoundItem, System.Data.DataRowView).Row.Item("VS_Geom2D_ExtentsMinX")) < xMin Then xMin = Val(DirectCast(row.DataBoundItem, System.Data.DataRowView).Row.Item("VS_Geom2D_ExtentsMinX"))
                    If Val(DirectCast(row.DataBoundItem, System.Data.DataRowView).Row.Item("VS_Geom2D_ExtentsMinY")) < yMin Then yMin = Val(DirectCast(row.DataBoundItem, System.Data.DataRowView).Row.Item("VS_Geom2D_ExtentsMinY"))
                    If Val(DirectCast(row.DataBoundItem, System.Data.DataRowView).Row.Item("VS_Geom2D_ExtentsMaxX")) > xMax Then xMax = Val(DirectCast(row.DataBoundItem, System.Data.DataRowView).Row.Item("VS_Geom2D_ExtentsMaxX"))
                    If Val(DirectCast(row.DataBoundItem, System.Data.DataRowView).Row.Item("VS_Geom2D_ExtentsMaxY")) > yMax Then yMax = Val(DirectCast(row.DataBoundItem, System.Data.DataRowView).Row.Item("VS_Geom2D_ExtentsMaxY"))
                End If
            Next
            ' If no bound row was seen, the sentinel values are still in place and no zoom
            ' happens.
            If xMin < Double.MaxValue AndAlso yMin < Double.MaxValue AndAlso
                xMax > Double.MinValue AndAlso yMax > Double.MinValue Then
                Dim acadApp As Object = Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication
                ' ZoomWindow is called late-bound on the COM application object, with two
                ' three-element points whose z is 0.
                acadApp.GetType.InvokeMember("ZoomWindow", System.Reflection.BindingFlags.InvokeMethod Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.DeclaredOnly, Nothing, acadApp, New Object() {New Double() {xMin, yMin, 0.0}, New Double() {xMax, yMax, 0.0}})
            End If
       
        Catch ex As Exception
            If ex.Message <> "" Then
                MsgBox("Abfragen von VerkehrDB fehlerhaft, Abbruch" & vbNewLine & ex.Message, MsgBoxStyle.Critical)
            End If
        Finally
            ' LISP events are re-enabled on exit, whether or not the zoom ran.
            TORTERIOAcadConn.TORTERIOAcadLisp.LispEval("(HMapLSP_EventsEnable)", "")
        End Try


    End Sub

    ''' <summary>
    ''' Each selected row is handled alone: import its single ID, read the objects back from the
    ''' current drawing, save them to the spatial list with the comment string, then clear model
    ''' space. Grey output is forced off for the run and restored afterwards.
    ''' </summary>
    Private Sub CMD_regenSpatialDB_Click(sender As Object, e As EventArgs) Handles CMD_regenSpatialDB.Click
        If DGV_DbQueryResult.SelectedRows Is Nothing OrElse DGV_DbQueryResult.SelectedRows.Count <= 0 Then
            MsgBox("no rows selected, funtion cancelled!")
            Exit Sub
        End If
        Dim origColorAsGrey As Boolean = My.Settings.HMapVerk_QueryfromDB_convertToGrey
        Try
            TORTERIOAcadConn.TORTERIOAcadLisp.LispEval("(HMapLSP_EventsDisable)", "")
            My.Settings.HMapVerk_QueryfromDB_convertToGrey = False
            LBL_LogInfo.Text = ""
            LBL_LogInfo.Refresh()
            Application.DoEvents()
            Dim objCount As Integer = 0
            For Each row As DataGridViewRow In DGV_DbQueryResult.SelectedRows
                If row.DataBoundItem IsNot Nothing Then
                    Dim VZ_idList As New List(Of String)
                    VZ_idList.Add(DirectCast(row.DataBoundItem, System.Data.DataRowView).Row.Item("VS_ID").ToString)
                    getVzFromDB(VZ_idList, True, False,
                                pHMapSymbDir, pTORTERIOAcadAppsBasePath, CHK_deleteExistingIDsBefore.Checked, False, Nothing)
                    ' Because model space is cleared after every row, each read here picks up only
                    ' what this row's import added.
                    Dim dbObjects As VerkehrObjects = getObjectsFromDWG(TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current, Nothing, False, True)
                    SpatialList_save(dbObjects, TXT_CommentChar.Text.Trim)
                    ' delete objects just added
                    delAllFromModelspace()
                End If
                ' objCount also counts rows that have no bound item, so it always ends equal to
                ' the number of selected rows.
                objCount += 1
                If objCount Mod 20 = 0 Then
                    ' Progress is shown every 20 rows. With 45 rows selected, the label updates at
                    ' 20 and 40, and the final line reads 45 of 45.
                    LBL_LogInfo.Text = "Objekt " & objCount.ToString & " von gesamt " & DGV_DbQueryResult.SelectedRows.Count
                    LBL_LogInfo.Refresh()
                    Application.DoEvents()
                End If
            Next
            LBL_LogInfo.Text = "FINISHED ... Objekt " & objCount.ToString & " von gesamt " & DGV_DbQueryResult.SelectedRows.Count
            LBL_LogInfo.Refresh()
            Application.DoEvents()
        Catch ex As Exception
            If ex.Message <> "" Then
                MsgBox("Abfragen von VerkehrDB fehlerhaft, Abbruch" & vbNewLine & ex.Message, MsgBoxStyle.Critical)
            End If
        Finally
            TORTERIOAcadConn.TORTERIOAcadLisp.LispEval("(HMapLSP_EventsEnable)", "")
            If origColorAsGrey <> My.Settings.HMapVerk_QueryfromDB_convertToGrey Then
                My.Settings.HMapVerk_QueryfromDB_convertToGrey = origColorAsGrey
                My.Settings.Save()
            End If

            TORTERIOAcadConn.TORTERIOAcConn.AcadDocEditor_Current.UpdateScreen()
            TORTERIOAcadConn.TORTERIOAcConn.AcadDocEditor_Current.Regen()
            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommand("_REGEN" & vbNewLine)
        End Try


    End Sub

    Private Sub CMD_SelectAll_Click(sender As Object, e As EventArgs) Handles CMD_SelectAll.Click
        ' SelectAll is only called when the grid has rows.
        If DGV_DbQueryResult.RowCount > 0 Then DGV_DbQueryResult.SelectAll()


    End Sub

    Private Sub CMD_SelectNone_Click(sender As Object, e As EventArgs) Handles CMD_SelectNone.Click
        DGV_DbQueryResult.ClearSelection()
    End Sub

    Private Sub TXT_CommentChar_TextChanged(sender As Object, e As EventArgs) Handles TXT_CommentChar.TextChanged
        ' The setting is saved on every keystroke, trimmed, and used by the next spatial-list
        ' rebuild.
        My.Settings.HMapVerk_DbQueryCommentStr = TXT_CommentChar.Text.Trim()
        My.Settings.Save()
    End Sub

End Class
