' Moves traffic objects (masts, views, sign groups, signs and road markings) between the active
' AutoCAD drawing and the T_VerkehrSymb table. getLoginData and doLogin pick one of three SQL
' dialects and test the connection through HMapDB.DBConn2. saveToDB and deleteFromDB read objects
' from the drawing, assign hierarchical IDs derived from the table's current maxima, and insert,
' update, end-date or delete rows, while the getFromDB_ functions build filtered SELECTs. With
' spatial export on, saved objects and deleted IDs wait in shared lists that SpatialList_save
' flushes, and closeDbConn triggers that flush before closing. All state is Shared, so login must
' come before any save, load or delete.
Option Strict Off
Option Explicit On
Imports Autodesk.AutoCAD.Geometry

Public Class DBConn
    ''' <summary>
    ''' Appended after an ID in LIKE patterns, so one statement reaches an object and every row
    ''' whose ID starts with it. Deleting 'V00012' matches 'V00012%', which covers the mast row and
    ''' rows such as 'V00012-001' and 'V00012-001-000-003'.
    ''' </summary>
    Private Const DBWildChar As String = "%"
    ''' <summary>
    ''' Table name used by the query builders below; cleanAllBMfromDB and syncDbTable2DisplayTable
    ''' spell their table names out literally instead.
    ''' </summary>
    Private Const TabName_VerkehrSymb As String = "T_VerkehrSymb"
    '
    Public Const IDStructureStart_BM As String = "B"
    ''' <summary>
    ''' Prefix letters of the two ID families. 'B' starts road-marking IDs and 'V' starts mast IDs.
    ''' View, group and sign IDs extend a mast ID with '-' and three digits per level, e.g.
    ''' 'V00012', 'V00012-001', 'V00012-001-002', 'V00012-001-002-004'. deleteObjInDb_byUser refuses
    ''' IDs that begin with neither letter.
    ''' </summary>
    Public Const IDStructureStart_VZ As String = "V"
    ''' <summary>
    ''' Separator between hierarchy levels; its length enters the level sums below, e.g. a group ID
    ''' is 6 + 3 + 3 + 2 × 1 = 14 characters.
    ''' </summary>
    Private Const IDStructureSeparator As String = "-"
    ''' <summary>
    ''' Full mast-ID length including the prefix letter: getNewID_MAST formats the running number
    ''' with five digits, so 'V' &amp; Format(13, "00000") gives 'V00013'.
    ''' </summary>
    Private Const IDStructureLength_Befestigung As Short = 6
    ''' <summary>
    ''' Digits of the view level. A view ID is the mast ID, '-' and three digits, so 6 + 1 + 3 = 10
    ''' characters, e.g. 'V00013-002'.
    ''' </summary>
    Private Const IDStructureLength_Betrachtung As Short = 3
    ''' <summary>
    ''' Full road-marking length including 'B'. getNewID_BODENMARKIERUNG pads the number to seven
    ''' digits, and the BM queries filter on LENGTH/LEN(VS_ID) = 8, so a number past seven digits
    ''' would give a row that getFromDB_BM does not return.
    ''' </summary>
    Public Const IDStructureLength_Bodenmarkierung As Short = 8
    ''' <summary>
    ''' Digits of the group level. getNewID_VzNotGrouped uses '000' as the pseudo-group of ungrouped
    ''' signs, and real groups begin at '001'.
    ''' </summary>
    Private Const IDStructureLength_Gruppe As Short = 3
    ''' <summary>
    ''' Digits of the sign level, giving 18-character sign IDs such as 'V00013-002-000-005' for an
    ''' ungrouped sign.
    ''' </summary>
    Private Const IDStructureLength_VZ As Short = 3
    '
    Public Const AttSep1 As String = "^^^"
    ''' <summary>
    ''' Passed with AttSep1 to getAttributesAsDbString whenever VS_Attributes is built for an insert
    ''' or update. Changing either value changes how newly stored attribute strings are delimited,
    ''' while rows written earlier keep the old delimiters.
    ''' </summary>
    Public Const AttSep2 As String = "\\"
    '
    '---------------------------------------------------------
    '
    Private Shared pObjsToSelect() As Autodesk.AutoCAD.DatabaseServices.ObjectId
    '
    Private Shared pLoginActive As Boolean = False
    ''' <summary>
    ''' Dialect selector read by nearly every method: 1, 2 or 3, set by getLoginData from the
    ''' access-type setting (text containing ORACLE, OLEDB or MS-SQL respectively). It decides SQL
    ''' syntax such as SUBSTR/LENGTH versus LEFT/LEN, and which DBConn2 connection object and string
    ''' are used. When a confirmed login matches no keyword it keeps its previous value, starting at
    ''' 1.
    ''' </summary>
    Private Shared pDbConnType As Integer = 1
    ''' <summary>
    ''' Set by getLoginData when the same setting contains SPATIALEXPORT. When False,
    ''' SpatialList_addItem and SpatialList_deleteItem queue nothing, SpatialList_save only clears
    ''' the lists, and doLogin skips the spatial connection test.
    ''' </summary>
    Private Shared pDbSpatialExport As Boolean = False ' soll in Spatial-DB gesichert werden
    '
    Private Shared pDBConnUser As String = ""
    ''' <summary>
    ''' Kept from doLogin together with pDBConnUser. SpatialList_save passes both, together with the
    ''' stored DBConn2 connection string, to SaveElements2DB, so they must stay set for as long as a
    ''' session exports spatial data.
    ''' </summary>
    Private Shared pDBConnPwd As String = ""
    ''' <summary>
    ''' Objects saved during the current session and waiting for spatial export. SpatialList_addItem
    ''' creates it lazily; SpatialList_save and closeDbConn empty it and set it to Nothing. It can
    ''' hold the same object more than once when that object is saved repeatedly before a flush.
    ''' </summary>
    Private Shared pDbSpatialList_toSave As Collections.Generic.List(Of VerkehrObj_Base) = Nothing
    ''' <summary>
    ''' IDs waiting to be sent to the spatial store as deletions. SpatialList_deleteItem adds each
    ''' ID at most once, and the flush turns each one into a delete element without geometry.
    ''' </summary>
    Private Shared pDbSpatialList_toDelete As Collections.Generic.List(Of String) = Nothing
    '
    Private Shared pHMapSymbolDir As String = ""
    ''' <summary>
    ''' Directory values from doLogin. SpatialList_save passes them, together with pHMapSymbolDir,
    ''' to the grey/colour conversion calls on traffic objects.
    ''' </summary>
    Private Shared pTORTERIOAcadAppsPath As String = ""
    '
    Private Shared pSaveCount_MAST As Integer = 0
    ''' <summary>
    ''' Per-run counters for masts, views, signs and markings. saveToDB resets all four and prints
    ''' them as Mast/Betr/Vz/Bm at the end. pSaveCount_VZ grows only in the ungrouped saveToDb_VZ
    ''' overload, so signs inside a group are not counted.
    ''' </summary>
    Private Shared pSaveCount_BETR As Integer = 0
    Private Shared pSaveCount_VZ As Integer = 0
    Private Shared pSaveCount_BM As Integer = 0
    '
    Private Shared pObjsEditor As Autodesk.AutoCAD.EditorInput.Editor = Nothing
    '
    Public Overloads Shared Sub myFinalize()
        ' Closes with disposal. closeDbConn first hands any queued spatial entries to
        ' SpatialList_save, which needs the drawing the queued objects came from to still be
        ' active; otherwise the flush stops with a message box and the queue is dropped.
        closeDbConn(True)
    End Sub
    '
    '-------------------------------------------------------------------------------
    ' GDI-Handling hier
    '-------------------------------------------------------------------------------
    '
    Public Shared Function getLoginData() As Boolean
        ' Shows the login dialog and, on OK, derives pDbConnType and pDbSpatialExport from the
        ' DBConn_DbAccessType setting; it does not connect. The result is True only when the
        ' dialog was confirmed and the setting matched one of the three keywords. doLogin must
        ' follow with the connection template and the credentials.
        Dim RetValue As Boolean = False
        '
        Dim DbLoginDlg = New F_VerkDbLogin()
        ' ShowDialog blocks until the form closes; the dialog's own flags, not the returned
        ' DialogResult, are evaluated next.
        Call DbLoginDlg.ShowDialog()
        '
        If Not DbLoginDlg.DialogIsCancelled Then
            ' Both flags are required. A dialog that is neither cancelled nor confirmed with OK
            ' leaves pDbConnType and pDbSpatialExport untouched and returns False.
            If DbLoginDlg.DialogResultOK Then
                '
                If My.Settings.DBConn_DbAccessType.ToUpper Like "*" & "ORACLE" & "*" Then
                    ' Like with '*' on both sides is a substring test on the upper-cased setting,
                    ' and the first match wins, e.g. 'ORACLE-OLEDB' gives 1. The SPATIALEXPORT
                    ' test after this chain does not depend on the keyword: 'MS-SQL SPATIALEXPORT'
                    ' gives type 3 with export on, and a setting with no keyword still updates the
                    ' export flag.
                    pDbConnType = 1
                    RetValue = True
                ElseIf My.Settings.DBConn_DbAccessType.ToUpper Like "*" & "OLEDB" & "*" Then
                    pDbConnType = 2
                    RetValue = True
                ElseIf My.Settings.DBConn_DbAccessType.ToUpper Like "*" & "MS-SQL" & "*" Then
                    pDbConnType = 3
                    RetValue = True
                End If
                '
                pDbSpatialExport = My.Settings.DBConn_DbAccessType.ToUpper.Contains("SPATIALEXPORT")
            End If
        End If
        '
        If DbLoginDlg IsNot Nothing Then
            ' The form is disposed on both the confirmed and the cancelled path, since it was
            ' created above in either case.
            If Not DbLoginDlg.IsDisposed Then
                DbLoginDlg.Dispose()
            End If
            DbLoginDlg = Nothing
        End If
        Return RetValue
    End Function
    '
    Public Shared Function doLogin(ByRef ConnectionStr As String, ByVal UserName As String, ByVal UserPwd As String, ByVal HMapSymbolDir As String, _
                                      ByVal TORTERIOAcadAppsPath As String) As Boolean
        '
        Dim RetValue As Boolean = False
        ' Starts as the raw template, so the spatial test further down gets a value even if no
        ' Case matched; each Case replaces it with the credential-filled string.
        Dim ActFullConnString As String = ConnectionStr
        '
        pHMapSymbolDir = HMapSymbolDir
        ' Stored before any connection test, so these paths persist even when the login fails.
        pTORTERIOAcadAppsPath = TORTERIOAcadAppsPath
        '
        pDBConnUser = UserName
        ' Also stored whatever the outcome; SpatialList_save later sends them to the spatial store
        ' with the DBConn2 connection string.
        pDBConnPwd = UserPwd
        '
        Dim foundErr As Boolean = False
        Dim errExc As Exception = Nothing
        '
        Select Case pDbConnType
            ' Type 1. If a type-1 connection object exists for a different template, it is closed
            ' and disposed before testing. That close also flushes queued spatial entries.
            Case 1
                If HMapDB.DBConn2.DBConnOraOBJ IsNot Nothing Then
                    ' DbConnOraStr is compared with the unsubstituted template ConnectionStr, not
                    ' with the credential-filled string built below.
                    If HMapDB.DBConn2.DbConnOraStr <> ConnectionStr Then
                        '-1. DB-Connect schliessen
                        Call closeDbConn(True)
                    End If
                End If
                '
                Try
                    ' Fills the placeholders: 'User Id=%USER%;Password=%PWD%' with user 'abc' and
                    ' password 'x1' becomes 'User Id=abc;Password=x1'. Replace is case-sensitive,
                    ' so '%user%' stays unchanged.
                    ActFullConnString = ConnectionStr.Replace("%USER%", UserName).Replace("%PWD%", UserPwd)
                    'add unicode-Connectionstring to force ORADB-Driver to use unicode
                    If Not ActFullConnString.ToUpper.Contains("UNICODE") Then
                        ' Appends the flag, then collapses ';;', so a template already ending in
                        ' ';' gives '...;unicode=true' rather than '...;;unicode=true'. The
                        ' Contains test ignores case, so an existing 'Unicode=false' suppresses
                        ' the append. Only this Case adds the flag.
                        ActFullConnString = (ActFullConnString & ";unicode=true").Replace(";;", ";")
                    End If
                    ' Both strings are handed over. A returned Nothing counts as success; a
                    ' returned exception object counts as failure.
                    errExc = HMapDB.DBConn2.testConnORA(ConnectionStr, ActFullConnString)
                    RetValue = (errExc Is Nothing)
                Catch ex As Exception
                    ' foundErr is set only in this Catch, and this Case's Finally tests foundErr.
                    ' Here only a thrown exception is reported and closes the connection, while a
                    ' returned error object just yields False. Cases 2 and 3 test errExc instead
                    ' and react to both.
                    foundErr = True
                    errExc = ex
                Finally
                    If foundErr Then
                        'Exception aufgetreten
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Verbindung zu Datenbank", errExc)
                        ' Disposing close after a failure; it also flushes any queued spatial
                        ' entries first.
                        Call closeDbConn(True)
                    End If
                End Try
            Case 2
                ' Type 2 follows the same close, substitute and test sequence as type 1, without
                ' the unicode flag.
                If HMapDB.DBConn2.DbConnOleOBJ IsNot Nothing Then
                    If HMapDB.DBConn2.DBConnOleStr <> ConnectionStr Then
                        '-1. DB-Connect schliessen
                        Call closeDbConn(True)
                    End If
                End If
                '
                Try
                    ActFullConnString = ConnectionStr.Replace("%USER%", UserName).Replace("%PWD%", UserPwd)
                    errExc = HMapDB.DBConn2.testConnOLE(ConnectionStr, ActFullConnString)
                    RetValue = (errExc Is Nothing)
                Catch ex As Exception
                    foundErr = True
                    errExc = ex
                Finally
                    ' Reports and closes whenever errExc is set, whether testConnOLE returned it
                    ' or the Catch stored it.
                    If errExc IsNot Nothing Then
                        'Exception aufgetreten
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Verbindung zu Datenbank", errExc)
                        Call closeDbConn(True)
                    End If
                End Try
            Case 3
                ' Type 3 mirrors type 2 with DBConnMsSqlOBJ, DBConnMsSqlStr and testConnMSSQL.
                If HMapDB.DBConn2.DBConnMsSqlOBJ IsNot Nothing Then
                    If HMapDB.DBConn2.DBConnMsSqlStr <> ConnectionStr Then
                        '-1. DB-Connect schliessen
                        Call closeDbConn(True)
                    End If
                End If
                '
                Try
                    ActFullConnString = ConnectionStr.Replace("%USER%", UserName).Replace("%PWD%", UserPwd)
                    errExc = HMapDB.DBConn2.testConnMSSQL(ConnectionStr, ActFullConnString)
                    RetValue = (errExc Is Nothing)
                Catch ex As Exception
                    foundErr = True
                    errExc = ex
                Finally
                    If errExc IsNot Nothing Then
                        'Exception aufgetreten
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Verbindung zu Datenbank", errExc)
                        Call closeDbConn(True)
                    End If
                End Try
        End Select
        '
        If RetValue Then
            ' The spatial test runs only after the table connection succeeded and only with export
            ' enabled. It receives the credential-filled string plus the raw credentials, and its
            ' failure turns the whole login into False.
            If pDbSpatialExport Then
                Try
                    'testconnection spatial.data
                    RetValue = (TORTERIO.TORTERIO_Dwg2Spatial.cMain.testConndata(ActFullConnString, UserName, UserPwd))
                Catch ex As Exception
                    Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Verbindung zum SpatialData-Server", ex)
                    RetValue = False
                Finally

                End Try

            End If
        End If
        '
        pLoginActive = RetValue
        ' pLoginActive holds the combined result, so a passing database test with a failing
        ' spatial test leaves LoginActive False.
        Return RetValue
    End Function
    '
    Public Shared Function doLogout() As Boolean
        ' Logout is a disposing close, including the spatial flush.
        Return closeDbConn(True)
    End Function
    '
    Public Shared ReadOnly Property LoginActive() As Boolean
        Get
            ' Within this class, only doLogin assigns it; closeDbConn passes it to
            ' DBConn2.closeDbConn but does not reset it itself.
            Return pLoginActive
        End Get
    End Property
    '
    Public Shared Function openDbConn() As Boolean
        ' Opens the connection of the current dialect through DBConn2. The save, delete and
        ' cleanup routines call this before issuing SQL and call closeDbConn(False) afterwards.
        Return HMapDB.DBConn2.openDbConn(pDbConnType)
    End Function
    '
    Public Shared Function closeDbConn(ByVal doDispose As Boolean) As Boolean
        ' The result stays True; exceptions from the flush or from DBConn2 are caught below
        ' without being passed to the caller.
        Dim RetValue As Boolean = True
        Try
            'spatialImport
            If (pDbSpatialList_toDelete IsNot Nothing AndAlso pDbSpatialList_toDelete.Count > 0) OrElse (pDbSpatialList_toSave IsNot Nothing AndAlso pDbSpatialList_toSave.Count > 0) Then
                ' The flush comes first because it uses the stored connection string and the
                ' active drawing. Passing False leaves both lists as Nothing afterwards, since
                ' SpatialList_save clears them in its Finally.
                Call SpatialList_save(False)
            End If
            ' After a flush both lists are already Nothing; these blocks handle lists that exist
            ' but are empty and therefore skipped the flush.
            If pDbSpatialList_toDelete IsNot Nothing Then
                If pDbSpatialList_toDelete.Count > 0 Then
                    pDbSpatialList_toDelete.Clear()
                End If
                pDbSpatialList_toDelete = Nothing
            End If
            If pDbSpatialList_toSave IsNot Nothing Then
                If pDbSpatialList_toSave.Count > 0 Then
                    pDbSpatialList_toSave.Clear()
                End If
                pDbSpatialList_toSave = Nothing
            End If
            '
            Call HMapDB.DBConn2.closeDbConn(doDispose, pLoginActive)
        Catch ex As Exception
        End Try
        Return RetValue
    End Function

    '
    Public Shared Function cleanAllBMfromDB() As Boolean
        ' Removes every row whose ID begins with 'B'. For type 1 it first removes the matching
        ' VERKEHRZK.DARSTELLUNG rows. It runs only when a type-1 or type-2 connection object
        ' exists, and it reports a message whenever RetValue ends up False.
        Dim RetValue As Boolean = False
        ' Collects step markers and error text for the single message shown at the end when the
        ' result is False.
        Dim MsgStr As String = ""
        '
        Try
            ' Only the DBConn2 objects for types 2 and 1 are tested here. When neither exists, the
            ' method returns False and still reports the message, with an empty detail text.
            If HMapDB.DBConn2.DbConnOleOBJ IsNot Nothing OrElse HMapDB.DBConn2.DBConnOraOBJ IsNot Nothing Then
                If openDbConn() Then
                    '
                    Select Case pDbConnType
                        Case 1
                            RetValue = True
                            MsgStr = "Step1:"
                            Dim SqlStr As String = ""
                            ' Display rows go first, matched by INTID prefix; LIKE 'B%' matches
                            ' any ID starting with B, whatever its length.
                            SqlStr = "DELETE FROM VERKEHRZK.DARSTELLUNG WHERE DARSTELLUNG.INTID like 'B%'"
                            MsgStr &= vbCrLf & "Step1:"
                            ' Only this first statement's result enters RetValue through And.
                            RetValue = RetValue And HMapDB.DBConn2.executeCommand(pDbConnType, SqlStr, False)
                            '
                            SqlStr = "DELETE FROM VERKEHRZK.T_VERKEHRSYMB WHERE T_VERKEHRSYMB.VS_ID like 'B%'"
                            HMapDB.DBConn2.executeCommand(pDbConnType, SqlStr, False)
                            RetValue = True
                            '
                        Case 2
                            RetValue = True
                            Dim SqlStr As String = ""
                            SqlStr = ""
                            SqlStr &= "DELETE * FROM T_VerkehrSymb"
                            SqlStr &= "       WHERE VS_ID like 'B%'"
                            HMapDB.DBConn2.executeCommand(pDbConnType, SqlStr, False)
                            RetValue = True
                        Case 3
                            RetValue = True
                            Dim SqlStr As String = ""
                            SqlStr = ""
                            SqlStr &= "DELETE * FROM T_VerkehrSymb"
                            SqlStr &= "       WHERE VS_ID like 'B%'"
                            HMapDB.DBConn2.executeCommand(pDbConnType, SqlStr, False)
                            RetValue = True
                    End Select
                Else
                    MsgStr &= vbCrLf & "Keine Verbindung zur Datenbank aufzubauen, bitte vorher einloggen"
                End If
            End If
        Catch ex As Exception
            MsgStr &= vbCrLf & "Exception: " & ex.Message
        Finally
            ' Non-disposing close on every path, which also flushes pending spatial entries.
            Call closeDbConn(False)
        End Try
        If Not RetValue Then TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler beim Leeren der Bodenmarkierungen in der Datenbank: " & vbCrLf & MsgStr, Nothing)
        '
        Return RetValue
    End Function
    '
    Public Shared Function syncDbTable2DisplayTable() As Boolean
        ' Deletes rows from VERKEHRZK.darstellung whose intID is not the VS_ID of any
        ' T_VERKEHRSYMB row with a NULL end date, so display rows of end-dated or removed symbols
        ' disappear. Type 2 issues nothing, so it returns False together with the message.
        Dim RetValue As Boolean = False
        Dim MsgStr As String = ""
        '
        Try
            If HMapDB.DBConn2.DbConnOleOBJ IsNot Nothing OrElse HMapDB.DBConn2.DBConnOraOBJ IsNot Nothing Then
                If openDbConn() Then
                    '
                    Select Case pDbConnType
                        Case 1
                            MsgStr = ""
                            Dim SqlStr As String = ""
                            ' Example: with active row V00001 and end-dated row V00002, display
                            ' rows for V00002 are deleted and those for V00001 are kept. A display
                            ' row whose ID never existed in the symbol table is deleted as well.
                            SqlStr = "DELETE FROM VERKEHRZK.darstellung WHERE verkehrzk.darstellung.intID NOT IN(select distinct VS_ID from VERKEHRZK.t_verkehrsymb WHERE vs_validdateend is null)"
                            MsgStr &= vbCrLf & "Step1:"
                            Call HMapDB.DBConn2.executeCommand(pDbConnType, SqlStr, False)
                            '
                            RetValue = True
                            '
                        Case 2

                        ' Type 3 sends the same statement text as type 1.
                        Case 3
                            Dim SqlStr As String = ""
                            SqlStr = "DELETE FROM VERKEHRZK.darstellung WHERE verkehrzk.darstellung.intID NOT IN(select distinct VS_ID from VERKEHRZK.t_verkehrsymb WHERE vs_validdateend is null)"
                            MsgStr &= vbCrLf & "Step1:"
                            Call HMapDB.DBConn2.executeCommand(pDbConnType, SqlStr, False)
                            '
                            RetValue = True
                    End Select
                Else
                    MsgStr &= vbCrLf & "Keine Verbindung zur Datenbank aufzubauen, bitte vorher einloggen"
                End If
            End If
        Catch ex As Exception
            MsgStr &= vbCrLf & "Exception: " & ex.Message
        Finally
            Call closeDbConn(False)
        End Try
        ' Reported through MessageAdd with this method's name as the source, whereas
        ' cleanAllBMfromDB uses MessageAdd2 without one.
        If Not RetValue Then TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unbekannter Fehler beim Leeren der Bodenmarkierungen in der Datenbank: " & vbCrLf & MsgStr, "syncDbTable2DisplayTable")
        '
        Return RetValue
    End Function
    '
    Friend Shared Function SpatialList_addItem(ByRef VerkehrObj As VerkehrObj_Base) As Boolean
        ' Queues an object for the next spatial flush when export is on. The result is True in
        ' every case, because failures are only reported. saveObjToDb calls this after each insert
        ' or update that completes.
        Dim RetValue As Boolean = True
        If pDbSpatialExport AndAlso RetValue Then
            Try
                ' Lazy creation; after a flush the list is Nothing unless SpatialList_save was
                ' told to recreate it.
                If pDbSpatialList_toSave Is Nothing Then
                    pDbSpatialList_toSave = New Collections.Generic.List(Of VerkehrObj_Base)
                End If
                '
                pDbSpatialList_toSave.Add(VerkehrObj)
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei hinzufügen eines Items (ID='" & VerkehrObj.ID & "') aus SpatialData", "TORTERIO.HMap.HMapVerkDB2.DBConn.SpatialList_addItem", ex)
            End Try
        End If
        '
        Return RetValue
    End Function
    '
    Friend Shared Function SpatialList_deleteItem(ByVal ID As String) As Boolean
        ' Queues an ID for spatial deletion; the Contains test keeps each ID once until the next
        ' flush, so queuing 'V00012-001' twice leaves one entry. The result is True in every case.
        Dim RetValue As Boolean = True
        If pDbSpatialExport AndAlso RetValue Then
            Try
                If pDbSpatialList_toDelete Is Nothing Then
                    pDbSpatialList_toDelete = New Collections.Generic.List(Of String)
                End If
                If Not pDbSpatialList_toDelete.Contains(ID) Then
                    pDbSpatialList_toDelete.Add(ID)
                End If
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei löschen eines Items (ID='" & ID & "') aus SpatialData", "TORTERIO.HMap.HMapVerkDB2.DBConn.SpatialList_deleteItem", ex)
            End Try
        End If
        Return RetValue
    End Function
    '
    Friend Shared Function SpatialList_save(ByVal createNewEmptyList As Boolean) As Boolean
        ' Flushes the session queue to the spatial store in three stages. First, inside one
        ' transaction, it brings the drawing into export appearance (grey signs to colour,
        ' coloured marking parts to grey, fresh reference lines for views) and builds one element
        ' per queued object plus one per deleted ID. After the commit, the elements go to
        ' SaveElements2DB. A second transaction then restores the switched colour modes and erases
        ' the temporary reference lines. The Finally clears both lists whatever happened.
        Dim RetValue As Boolean = False
        ' The active document is used throughout; the queued objects must belong to it, which the
        ' check below verifies on the first entry.
        Dim AcDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim AcLck As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
        '
        Try
            If pDbSpatialExport Then
                Dim Success As Boolean = True
                '
                Dim vkobjs As New Collections.Generic.List(Of VerkehrObj_Base)
                ' Reference-line block references returned by updateVerweisLinie during the
                ' export; the last stage erases them.
                Dim updBlkRefIdList As New Collections.Generic.List(Of Autodesk.AutoCAD.DatabaseServices.ObjectId)
                ' Elements handed to SaveElements2DB: delete elements first, then, per queued
                ' object, the reference-line element (for views) and the main element.
                Dim spzData As New Collections.Generic.List(Of TORTERIO.TORTERIO_Dwg2Spatial.TORTERIODarstElement)
                '
                'check documents and write-lock acadDocument
                If Success AndAlso pDbSpatialList_toSave IsNot Nothing AndAlso pDbSpatialList_toSave.Count > 0 Then
                    ' Only the first queued object is checked, on the basis that the queue belongs
                    ' to one drawing. An invalid ObjectId, or a database file name different from
                    ' the active document's, aborts the whole flush after a message box, queued
                    ' deletions included, and the Finally then discards both lists.
                    Dim TestVkObj As VerkehrObj_Base = pDbSpatialList_toSave(0)
                    If (Not TestVkObj.GeomObjID.IsValid) OrElse TestVkObj.GeomObjID.Database.Filename <> AcDoc.Database.Filename Then
                        'cachefile der falschen Zeichnung zugeordnet -> abbrechen
                        MsgBox("CacheDaten aus Verkehrsdatenbanksicherung vorhanden" & vbCrLf & _
                               "Die zugehörige Zeichnung ist nicht mehr geöffnet, die Daten können damit nicht mehr in der Datenbank abgebildet werden", _
                               MsgBoxStyle.Critical, Nothing)
                        Success = False
                    End If
                End If
                '
                'delete data regarding delete list
                If Success AndAlso pDbSpatialList_toDelete IsNot Nothing AndAlso pDbSpatialList_toDelete.Count > 0 Then
                    For Each TestEleID As String In pDbSpatialList_toDelete
                        ' A delete element carries only the ID and the delete flag True; no
                        ' geometry id or attributes are given.
                        spzData.Add(New TORTERIO.TORTERIO_Dwg2Spatial.TORTERIODarstElement(TestEleID, Nothing, True, Nothing))
                    Next
                End If
                '
                If Success AndAlso pDbSpatialList_toSave IsNot Nothing AndAlso pDbSpatialList_toSave.Count > 0 Then
                    '
                    AcLck = AcDoc.LockDocument()
                    ' The document was locked just before. This transaction spans all drawing
                    ' changes made for the export, so they are committed together before
                    ' SaveElements2DB runs.
                    TrAct = AcDoc.TransactionManager.StartTransaction
                    Dim AcDB As Autodesk.AutoCAD.DatabaseServices.Database = AcDoc.Database
                    ' updateVerweisLinie below receives this model space, opened for read.
                    Dim AcBtr As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, AcDB, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    '
                    'Bodenmarkierungen f. Spatial speichern in Temp-Bereich verschieben
                    For Each VkObj As VerkehrObj_Base In pDbSpatialList_toSave
                        ' Grey signs are switched to colour for the export and remembered in
                        ' vkobjs, so the last stage can reset them.
                        If VkObj.isTypeVZ AndAlso VkObj.isGreySymbol2D = VerkehrObj_Base.GreyState.isGrey Then
                            'Verkehrszeichen steht auf grau, auf Bunt zurueckstellen
                            If VkObj.isTypeVZ Then
                                'VZ wieder auf Color ruecksetzen
                                Call VkObj.convertToColor2D(AcDoc, TrAct, pHMapSymbolDir, pTORTERIOAcadAppsPath, False)
                                vkobjs.Add(VkObj)
                            End If
                        End If
                        '
                        Dim BlRefIDUp As Autodesk.AutoCAD.DatabaseServices.ObjectId
                        '
                        If VkObj.isTypeVZ AndAlso (TypeOf VkObj Is VerkehrObj_Betrachtung) Then
                            'vorhandene Verweislinien bei Objekten für das Spatial-Update löschen
                            Try
                                ' For sign-type views, the block reference and its attribute whose
                                ' tag matches '$BlInsLine_MAST;*' are read and passed to
                                ' updateVerweisLinie, which returns an ObjectId.
                                Dim BlRef As Autodesk.AutoCAD.DatabaseServices.BlockReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, VkObj.GeomObjID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                                Dim BlAttRef As Autodesk.AutoCAD.DatabaseServices.AttributeReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRefLike(TrAct, BlRef.AttributeCollection, "$BlInsLine_MAST;*", Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                                BlRefIDUp = VerkehrObjFunctions.updateVerweisLinie(AcDoc, TrAct, AcBtr, BlRef, BlAttRef, False)
                                ' A valid returned id is both recorded for erasure and exported as
                                ' an extra element under the view's own ID. Such a view therefore
                                ' contributes two elements: this one and its main element below.
                                If BlRefIDUp.IsValid Then
                                    updBlkRefIdList.Add(BlRefIDUp)
                                    '
                                    spzData.Add(New TORTERIO.TORTERIO_Dwg2Spatial.TORTERIODarstElement(VkObj.ID, BlRefIDUp, False, getMagLinzGZ(TrAct, VkObj.GeomObjID)))
                                End If
                            Catch ex As Exception
                                ' Failures here go only to debug output; the view still gets its
                                ' main element.
                                System.Diagnostics.Debug.Print("Fehler bei Verweislinien-Erstellung")
                            End Try
                        End If
                        '
                        If VkObj.isTypeBM Then
                            'farbige Markierungen wieder auf grau zurueckstellen
                            Dim tmpItm As VerkehrObj_BMBase = VkObj
                            ' For road markings, each part found by getAllObjects is wrapped anew
                            ' in VerkehrObj_BMBase. Parts currently in colour are turned grey for
                            ' the export and remembered for the reset; erased or invalid ids are
                            ' skipped.
                            Dim tstObjSet As Autodesk.AutoCAD.EditorInput.SelectionSet = tmpItm.getAllObjects(AcDoc.Editor)
                            If tstObjSet IsNot Nothing AndAlso tstObjSet.GetObjectIds.Length > 0 Then
                                For Each ObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId In tstObjSet.GetObjectIds
                                    If ObjID.IsValid AndAlso (Not ObjID.IsErased) Then
                                        Dim TestEnt As Autodesk.AutoCAD.DatabaseServices.Entity = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, ObjID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                                        Dim TestVkObj As VerkehrObj_Base = New HMapVerkDB2.VerkehrObj_BMBase(TrAct, TestEnt)
                                        '
                                        If TestVkObj.isGreySymbol2D = VerkehrObj_Base.GreyState.isColor Then
                                            Call TestVkObj.convertToGrey2D(AcDoc, TrAct, pHMapSymbolDir, pTORTERIOAcadAppsPath, False)
                                            vkobjs.Add(TestVkObj)
                                        End If
                                    End If
                                Next
                            End If
                        End If
                        '
                        spzData.Add(New TORTERIO.TORTERIO_Dwg2Spatial.TORTERIODarstElement(VkObj.ID, VkObj.GeomObjID, False, getMagLinzGZ(TrAct, VkObj.GeomObjID)))
                    Next
                    '
                    TrAct.Commit()
                    ' Disposing and clearing TrAct here keeps the Finally from disposing it a
                    ' second time; Regen redraws the changed colours.
                    TrAct.Dispose()
                    TrAct = Nothing
                    AcDoc.Editor.Regen()
                End If
                '
                'save DWG-Data
                If Success AndAlso spzData IsNot Nothing AndAlso spzData.Count > 0 Then
                    'Save data from collection
                    Try
                        ' The stored connection string of the current dialect goes with the login
                        ' credentials. An exception is reported but leaves the result True, and
                        ' the reset stage still runs.
                        Select Case pDbConnType
                            Case 1
                                Call TORTERIO.TORTERIO_Dwg2Spatial.cMain.SaveElements2DB(spzData, HMapDB.DBConn2.DbConnOraStr, pDBConnUser, pDBConnPwd, True)
                            Case 2
                                Call TORTERIO.TORTERIO_Dwg2Spatial.cMain.SaveElements2DB(spzData, HMapDB.DBConn2.DBConnOleStr, pDBConnUser, pDBConnPwd, True)
                            Case 3
                                Call TORTERIO.TORTERIO_Dwg2Spatial.cMain.SaveElements2DB(spzData, HMapDB.DBConn2.DBConnMsSqlStr, pDBConnUser, pDBConnPwd, True)
                        End Select
                    Catch ex As Exception
                        Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Sichern der GeomDaten in Spatial-DB fehlerhaft", "TORTERIO.HMap.HMapVerkDB2.DBConn.SpatialList_save", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler)
                    End Try
                End If
                '
                'update symbol colors back to color, therefor delete updatesymbols in the first step
                If Success AndAlso (vkobjs.Count > 0 OrElse updBlkRefIdList.Count > 0) Then
                    ' Second transaction under the same document lock, started only when something
                    ' was switched or created.
                    TrAct = AcDoc.TransactionManager.StartTransaction
                    If vkobjs.Count > 0 Then
                        For Each vkobj As VerkehrObj_Base In vkobjs
                            ' Restores each switched object's colour mode after the data went to
                            ' the spatial store.
                            Call vkobj.resetColorMode2D(AcDoc, TrAct, pHMapSymbolDir, pTORTERIOAcadAppsPath)
                        Next
                    End If
                    '
                    If updBlkRefIdList.Count > 0 Then
                        For Each UpdBlkRefID As Autodesk.AutoCAD.DatabaseServices.ObjectId In updBlkRefIdList
                            'eleminate updated attached Verweislinien
                            Call TrAct.GetObject(UpdBlkRefID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite).Erase()
                        Next
                    End If
                    '
                    TrAct.Commit()
                    TrAct.Dispose()
                    TrAct = Nothing
                    AcDoc.Editor.Regen()
                End If
                '
                RetValue = True
            Else
                ' Export disabled: nothing to send, the result is True, and the Finally still
                ' clears any lists.
                RetValue = True
            End If
        Catch ex As Exception
            Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Sicherung der Spatial-Data", "TORTERIO.HMap.HMapVerkDB2.DBConn.SpatialList_save", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler)
        Finally
            ' Clearing happens on failure too, so queued entries of a failed flush are not retried
            ' later.
            If pDbSpatialList_toDelete IsNot Nothing Then
                pDbSpatialList_toDelete.Clear()
                pDbSpatialList_toDelete = Nothing
            End If
            If pDbSpatialList_toSave IsNot Nothing Then
                pDbSpatialList_toSave.Clear()
                pDbSpatialList_toSave = Nothing
            End If
            ' A non-Nothing TrAct here means an exception interrupted a transaction; disposing an
            ' uncommitted AutoCAD transaction aborts it and rolls back the colour and
            ' reference-line changes made so far.
            If TrAct IsNot Nothing Then
                TrAct.Dispose()
                TrAct = Nothing
            End If
            ' The document lock is released last, after the transaction.
            If AcLck IsNot Nothing Then
                AcLck.Dispose()
                AcLck = Nothing
            End If
        End Try
        ' True leaves fresh empty lists; False leaves Nothing, and the add functions recreate the
        ' lists lazily.
        If createNewEmptyList Then
            pDbSpatialList_toDelete = New Collections.Generic.List(Of String)
            pDbSpatialList_toSave = New Collections.Generic.List(Of VerkehrObj_Base)
        End If
        Return RetValue
    End Function
    '
    Friend Shared Function SpatialList_save(ByRef VerkehrObjs As VerkehrObjects, ByVal CommentStr As String) As Boolean
        ' Exports the given objects directly, bypassing the queue and any colour or reference-line
        ' handling, and passes CommentStr to SaveElements2DB. The result is False for Nothing or
        ' an empty collection and after an exception in the drawing stage; an exception inside the
        ' store call is only reported and still yields True.
        Dim RetValue As Boolean = False
        '
        If VerkehrObjs IsNot Nothing AndAlso VerkehrObjs.Count > 0 Then
            '
            Dim AcDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            Dim AcLck As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
            '
            Try
                Dim Success As Boolean = True
                Dim spzData As New Collections.Generic.List(Of TORTERIO.TORTERIO_Dwg2Spatial.TORTERIODarstElement)
                '
                If Success Then
                    '
                    AcLck = AcDoc.LockDocument()
                    ' The transaction serves the attribute reads in getMagLinzGZ and is committed
                    ' right after the loop.
                    TrAct = AcDoc.TransactionManager.StartTransaction
                    Dim AcDB As Autodesk.AutoCAD.DatabaseServices.Database = AcDoc.Database
                    Dim AcBtr As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, AcDB, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    '
                    For Each TmpObj As VerkehrObj_Base In VerkehrObjs.VerkehrObjArr
                        ' One element per object with its main geometry id; this overload produces
                        ' no delete elements.
                        spzData.Add(New TORTERIO.TORTERIO_Dwg2Spatial.TORTERIODarstElement(TmpObj.ID, TmpObj.GeomObjID, False, getMagLinzGZ(TrAct, TmpObj.GeomObjID)))
                    Next
                    '
                    TrAct.Commit()
                    TrAct.Dispose()
                    TrAct = Nothing
                    AcDoc.Editor.Regen()
                End If
                '
                'save DWG-Data
                If Success AndAlso spzData IsNot Nothing AndAlso spzData.Count > 0 Then
                    'Save data from collection
                    Try
                        ' Same dialect-based choice of connection string as the queue flush, plus
                        ' the comment text.
                        Select Case pDbConnType
                            Case 1
                                Call TORTERIO.TORTERIO_Dwg2Spatial.cMain.SaveElements2DB(spzData, HMapDB.DBConn2.DbConnOraStr, pDBConnUser, pDBConnPwd, True, CommentStr)
                            Case 2
                                Call TORTERIO.TORTERIO_Dwg2Spatial.cMain.SaveElements2DB(spzData, HMapDB.DBConn2.DBConnOleStr, pDBConnUser, pDBConnPwd, True, CommentStr)
                            Case 3
                                Call TORTERIO.TORTERIO_Dwg2Spatial.cMain.SaveElements2DB(spzData, HMapDB.DBConn2.DBConnMsSqlStr, pDBConnUser, pDBConnPwd, True, CommentStr)
                        End Select
                    Catch ex As Exception
                        Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Sichern der GeomDaten in Spatial-DB fehlerhaft", "TORTERIO.HMap.HMapVerkDB2.DBConn.SpatialList_save", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler)
                    End Try
                End If
                '
                RetValue = True
            Catch ex As Exception
                Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Sicherung der Spatial-Data", "TORTERIO.HMap.HMapVerkDB2.DBConn.SpatialList_save", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler)
                RetValue = False
            Finally
                If TrAct IsNot Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
                If AcLck IsNot Nothing Then
                    AcLck.Dispose()
                    AcLck = Nothing
                End If
            End Try
        End If
        Return RetValue
    End Function
    '
    Private Shared Function getMagLinzGZ(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal BlRefID As Autodesk.AutoCAD.DatabaseServices.ObjectId) As System.Collections.Specialized.NameValueCollection
        ' Builds the attribute collection for one export element. It reads the DB_IDSTR attribute,
        ' splits it on '|', keeps the text after each 'GZ:' part and joins those values with ';'
        ' under the key ELAKID. The result always holds exactly one ELAKID entry, empty when
        ' nothing was found. Example: 'A:1|GZ:123|gz:45' gives ELAKID = '123;45'.
        Dim RetValue As New System.Collections.Specialized.NameValueCollection
        '
        Dim TestAttRef As Autodesk.AutoCAD.DatabaseServices.AttributeReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(TrAct, BlRefID, "DB_IDSTR", Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
        ' A missing attribute, a Nothing text or whitespace-only text go straight to the dummy
        ' entry.
        If TestAttRef IsNot Nothing AndAlso TestAttRef.TextString IsNot Nothing AndAlso TestAttRef.TextString.Trim.Length > 0 Then
            ' Case-insensitive pre-check, so 'gz:' also qualifies.
            If TestAttRef.TextString.ToUpper.Contains("GZ:") Then
                Dim TestArr() As String = Split(TestAttRef.TextString, "|")
                Dim ResStr As String = ""
                For Each TestStr As String In TestArr
                    ' Substring(3) drops the three-character prefix and keeps the rest as written,
                    ' so 'gz:45' gives '45'.
                    If TestStr.ToUpper.StartsWith("GZ:") Then
                        ResStr &= TestStr.Substring(3) & ";"
                    End If
                Next
                ' Removes the separator left after the last value.
                If ResStr.EndsWith(";") Then
                    ResStr = ResStr.Substring(0, ResStr.Length - 1)
                End If
                ' A lone 'GZ:' leaves ';', which shrinks to ''; no value is added and the dummy
                ' follows.
                If ResStr.Trim.Length > 0 Then
                    RetValue.Add("ELAKID", ResStr)
                End If
            End If
        End If
        If RetValue.Count = 0 Then
            'Dummy hinzufügen
            RetValue.Add("ELAKID", "")
        End If
        '
        Return RetValue
    End Function
    '
    '---------------------------------------------------------------------------
    '
    Public Shared Function saveToDB() As Boolean
        ' Saves the masts and road markings found by getObjectsFromDWG, subject to the colour and
        ' layer filters from the settings; a connection object of any dialect must exist. Masts
        ' cascade into their views, groups and signs through saveToDb_MAST, and markings go
        ' through saveToDb_BODENMARKIERUNG. The run shares one timestamp, one AutoCAD transaction
        ' and the counters printed at the end. The result is False only when no connection object
        ' exists; other failures are reported as messages.
        Dim RetValue As Boolean = True
        '
        If HMapDB.DBConn2.DbConnOleOBJ IsNot Nothing OrElse HMapDB.DBConn2.DBConnOraOBJ IsNot Nothing OrElse HMapDB.DBConn2.DBConnMsSqlOBJ IsNot Nothing Then
            'DB-Zugriff aktiv, Speicherung möglich
            'Counter für Zeichenblätter und Verkehrszeichen setzen
            pSaveCount_MAST = 0
            ' Counters restart for each run; the saving routines below increment them.
            pSaveCount_BETR = 0
            pSaveCount_VZ = 0
            pSaveCount_BM = 0
            '
            Dim SaveDateStr As String = Format(Now, "yyyyMMddHHmmss")
            '
            Dim AcDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
            Dim AcLck As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
            '
            Try
                ' SaveDateStr (yyyyMMddHHmmss, 14 digits) becomes the start date of inserted rows
                ' and the end date of rows replaced during this run, so all changes of one run
                ' share one timestamp.
                AcDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
                ' The lock and the transaction stay open across all database writes, because the
                ' save routines receive TrAct for attribute reads and for setID.
                AcLck = AcDoc.LockDocument()
                TrAct = AcDoc.TransactionManager.StartTransaction
                '
                Dim ZsObjs As VerkehrObjects = VerkehrObjFunctions.getObjectsFromDWG(AcDoc, TrAct, True, True)
                If ZsObjs IsNot Nothing AndAlso ZsObjs.Count > 0 Then
                    'DWG-Verkehrszeichen, Befestigungen und Bodenmarkierungen sichern
                    If openDbConn() Then
                        '
                        For Each ZsObj As VerkehrObj_Base In ZsObjs.VerkehrObjArr
                            ' Exact type match, so a subclass of VerkehrObj_Mast is not handled by
                            ' this branch.
                            If ZsObj.GetType.Equals(GetType(VerkehrObj_Mast)) Then
                                Dim MastObj As VerkehrObj_Mast = ZsObj
                                ' With HMapVerk_SaveToDB_onlyColor set, a mast is saved only when
                                ' hasNoneGreyItems is True; without the setting every mast passes
                                ' this gate.
                                Dim onlyColor As Boolean = True
                                If My.Settings.HMapVerk_SaveToDB_onlyColor Then
                                    onlyColor = MastObj.hasNoneGreyItems
                                End If
                                '
                                If My.Settings.HMapVerk_SaveToDB_onlyCorrectLayerFilter Then
                                    ' With the layer-filter setting, a mast that fails
                                    ' matchesLayerFilters is reported with its position and
                                    ' skipped, overriding the colour gate.
                                    If Not MastObj.matchesLayerFilters Then
                                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Sichern von Mastobjekt, (zumindest) einer der Objekt-Layer dieses Mastes entspricht nicht der Layerstruktur." & vbCrLf & _
                                                                             ZsObj.Geom2D_Pos.ToString, "TORTERIO.HMap.HMapVerkDB2.DBConn.saveToDB")
                                        onlyColor = False
                                    End If
                                End If
                                '
                                If onlyColor Then
                                    ' Saves the mast and, on success, its whole subtree; a False
                                    ' result is reported with the mast's ID.
                                    If Not saveToDb_MAST(TrAct, MastObj, SaveDateStr) Then
                                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Sichern von '" & ZsObj.ID & "'", "TORTERIO.HMap.HMapVerkDB2.DBConn.saveToDB")
                                    End If
                                End If
                            End If


                            ' Road markings are recognised by their class name prefix compared in
                            ' upper case and then cast to VerkehrObj_BMBase, so every class named
                            ' VerkehrObj_BM… must derive from that class.
                            If ZsObj.GetType.Name.ToUpper Like "VerkehrObj_BM*".ToUpper Then
                                Dim dolayerCheck As Boolean = True
                                Dim tmpItm As VerkehrObj_BMBase = CType(ZsObj, VerkehrObj_BMBase)
                                If My.Settings.HMapVerk_SaveToDB_onlyCorrectLayerFilter Then
                                    ' Markings are checked against the separate
                                    ' HMapVerk_SaveToDB_LayerFilterBM setting; a mismatch skips
                                    ' the save with a message.
                                    If Not tmpItm.matchesLayerFilter(My.Settings.HMapVerk_SaveToDB_LayerFilterBM) Then
                                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Sichern von '" & ZsObj.ID & "', Bodenmarkierungs-Layer entspricht nicht der Layerstruktur.", "TORTERIO.HMap.HMapVerkDB2.DBConn.saveToDB")
                                        dolayerCheck = False
                                    End If
                                End If
                                '
                                If dolayerCheck Then
                                    'speicherung der Bodenmarkierung
                                    If Not saveToDb_BODENMARKIERUNG(AcDoc.Editor, TrAct, tmpItm, SaveDateStr) Then
                                        ' Markings are identified in this message by their drawing
                                        ' handle in hex.
                                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Sichern von Bodenmarkierung Handle=&h'" & Hex(ZsObj.GeomObjID.Handle.Value) & "'", "TORTERIO.HMap.HMapVerkDB2.DBConn.saveToDB")
                                    End If
                                End If
                            End If
                        Next
                        'DB-Connection schliessen
                        Call closeDbConn(False)
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Zugriff auf Datenbank", "TORTERIO.HMap.HMapVerkDB2.DBConn.saveToDB")
                    End If
                Else
                    Call TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "Keine Verkehrszeichen/Bodenmarkierungen gewählt oder verfügbar", True, False, True)
                End If

                ' Commit keeps the drawing changes the save steps made through TrAct. On an
                ' exception the Finally disposes TrAct uncommitted, which aborts those changes,
                ' while rows already sent through DBConn2 are not part of this AutoCAD
                ' transaction.
                TrAct.Commit()
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unbekannter Fehler aufgetreten", "TORTERIO.HMap.HMapVerkDB2.DBConn.saveToDB", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler)
            Finally
                If TrAct IsNot Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
                If AcLck IsNot Nothing Then
                    AcLck.Dispose()
                    AcLck = Nothing
                End If
                ' Second close in the Finally; after the close in the loop branch the spatial
                ' queue is already flushed, so this one matters mainly on exception paths.
                Call closeDbConn(False)
            End Try
            ' Anzahl Zeichenblätter und Verkehrszeichen melden
            AcDoc.Editor.WriteMessage(vbCrLf & "Gespeichert (Mast/Betr/Vz/Bm): " & pSaveCount_MAST.ToString & "/" & pSaveCount_BETR.ToString & "/" & pSaveCount_VZ.ToString & "/" & pSaveCount_BM.ToString)
        Else
            ' Without any connection object nothing is read from the drawing, and the result is
            ' False.
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Datenbank nicht verbunden, Abbruch", "TORTERIO.HMap.HMapVerkDB2.DBConn.saveToDB")
            RetValue = False
        End If
        '
        Return RetValue
    End Function
    '
    Public Shared Function deleteFromDB() As Boolean
        ' Deletes the selected traffic objects from the drawing and from the table. For each mast,
        ' view or sign it erases block references whose MAST_ID, MASTSICHT_ID or DB_ID attribute
        ' starts with the object's ID and collects their IDs; a road marking erases its own
        ' geometry. deleteObjInDb_byUser then removes or end-dates each collected ID, and its LIKE
        ' pattern also reaches descendant rows. The result is False only when no connection object
        ' exists.
        Dim RetValue As Boolean = True
        '
        If HMapDB.DBConn2.DbConnOleOBJ IsNot Nothing OrElse HMapDB.DBConn2.DBConnOraOBJ IsNot Nothing OrElse HMapDB.DBConn2.DBConnMsSqlOBJ IsNot Nothing Then
            'DB-Zugriff aktiv, Speicherung möglich
            '
            Dim SaveDateStr As String = Format(Now, "yyyyMMddHHmmss")
            '
            Dim AcDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
            Dim AcLck As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
            '
            Try
                AcDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
                AcLck = AcDoc.LockDocument()
                ' Erasures happen inside this transaction and persist only through the Commit at
                ' the end of the Try.
                TrAct = AcDoc.TransactionManager.StartTransaction
                '
                Dim ZsObjs As VerkehrObjects = VerkehrObjFunctions.getObjectsFromDWG(AcDoc, TrAct, True, True)
                If ZsObjs IsNot Nothing AndAlso ZsObjs.Count > 0 Then
                    'DWG-Verkehrszeichen, Befestigungen und Bodenmarkierungen löschen
                    If openDbConn() Then
                        '
                        Dim AcDB As Autodesk.AutoCAD.DatabaseServices.Database = AcDoc.Database
                        ' getVerkehrBlockDefNames returns an array whose first three entries serve
                        ' as the HW, GS and ZS block-definition name lists; the searches below
                        ' join them with commas.
                        Dim verkBlockDef_Tags() As String = VerkehrObjFunctions.getVerkehrBlockDefNames(AcDB, TrAct, ",")
                        Dim BlockDefHW As String = verkBlockDef_Tags(0)
                        Dim BlockDefGS As String = verkBlockDef_Tags(1)
                        Dim BlockDefZS As String = verkBlockDef_Tags(2)
                        '
                        Dim DbIDColl As New Collection
                        '
                        For Each ZsObj As VerkehrObj_Base In ZsObjs.VerkehrObjArr
                            ' DbIDColl is a VB Collection keyed by ID; an ID already collected
                            ' through an earlier object's search is skipped, e.g. a view erased
                            ' while its mast was processed.
                            If ZsObj.GetType.Equals(GetType(VerkehrObj_Mast)) Then
                                'getting all objects with DB_ID of the Mast
                                Dim MastID As String = ZsObj.ID
                                If DbIDColl.Contains(MastID) Then
                                    Continue For
                                End If
                                '
                                Dim TestIDsAll As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = VerkehrObjFunctions.getBlockRefs_byID(AcDoc.Editor, TrAct, BlockDefHW & "," & BlockDefGS & "," & BlockDefZS, "MAST_ID", MastID & "*")
                                If TestIDsAll IsNot Nothing Then
                                    For Each TestID As Autodesk.AutoCAD.DatabaseServices.ObjectId In TestIDsAll
                                        If TestID.IsValid AndAlso Not TestID.IsErased Then
                                            Dim TestVz As Autodesk.AutoCAD.DatabaseServices.BlockReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, TestID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                                            Dim tmpEnt As Autodesk.AutoCAD.DatabaseServices.Entity = TestVz
                                            Dim TestVkObj As VerkehrObj_Base = VerkehrObj_Base.getVerkehrObj_from_AcadEnt(TrAct, tmpEnt)
                                            ' A block whose object has an empty ID is left alone.
                                            ' The first block found for an ID is erased and its ID
                                            ' recorded, and later blocks with an already recorded
                                            ' ID stay in the drawing.
                                            If TestVkObj.ID <> "" AndAlso Not DbIDColl.Contains(TestVkObj.ID) Then
                                                DbIDColl.Add(TestVkObj.ID, TestVkObj.ID)
                                                TestVz.Erase()
                                            End If
                                        End If
                                    Next
                                End If
                            ElseIf ZsObj.GetType.Equals(GetType(VerkehrObj_Betrachtung)) Then
                                'getting all objects with ID of the Mast-View
                                Dim MastObjID As String = ZsObj.ID
                                If DbIDColl.Contains(MastObjID) Then
                                    Continue For
                                End If
                                '
                                Dim TestIDsAll As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = VerkehrObjFunctions.getBlockRefs_byID(AcDoc.Editor, TrAct, BlockDefGS & "," & BlockDefZS, "MASTSICHT_ID", MastObjID & "*")
                                If TestIDsAll IsNot Nothing Then
                                    For Each TestID As Autodesk.AutoCAD.DatabaseServices.ObjectId In TestIDsAll
                                        If TestID.IsValid AndAlso Not TestID.IsErased Then
                                            Dim TestVz As Autodesk.AutoCAD.DatabaseServices.BlockReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, TestID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                                            Dim tmpEnt As Autodesk.AutoCAD.DatabaseServices.Entity = TestVz
                                            Dim TestVkObj As VerkehrObj_Base = VerkehrObj_Base.getVerkehrObj_from_AcadEnt(TrAct, tmpEnt)
                                            If TestVkObj.ID <> "" AndAlso Not DbIDColl.Contains(TestVkObj.ID) Then
                                                DbIDColl.Add(TestVkObj.ID, TestVkObj.ID)
                                                TestVz.Erase()
                                            End If
                                        End If
                                    Next
                                End If
                            ElseIf ZsObj.GetType.Equals(GetType(VerkehrObj_VZ)) Then
                                'getting all objects with ID of the VZ
                                Dim VzObjID As String = ZsObj.ID
                                If DbIDColl.Contains(VzObjID) Then
                                    Continue For
                                End If
                                '
                                Dim TestIDsAll As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = VerkehrObjFunctions.getBlockRefs_byID(AcDoc.Editor, TrAct, BlockDefZS, "DB_ID", VzObjID & "*")
                                If TestIDsAll IsNot Nothing Then
                                    For Each TestID As Autodesk.AutoCAD.DatabaseServices.ObjectId In TestIDsAll
                                        If TestID.IsValid AndAlso Not TestID.IsErased Then
                                            Dim TestVz As Autodesk.AutoCAD.DatabaseServices.BlockReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, TestID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                                            Dim tmpEnt As Autodesk.AutoCAD.DatabaseServices.Entity = TestVz
                                            Dim TestVkObj As VerkehrObj_Base = VerkehrObj_Base.getVerkehrObj_from_AcadEnt(TrAct, tmpEnt)
                                            If TestVkObj.ID <> "" AndAlso Not DbIDColl.Contains(TestVkObj.ID) Then
                                                DbIDColl.Add(TestVkObj.ID, TestVkObj.ID)
                                                TestVz.Erase()
                                            End If
                                        End If
                                    Next
                                End If
                            ElseIf ZsObj.GetType.Name.ToUpper Like "VerkehrObj_BM*".ToUpper Then
                                'getting object with ID of the Bodenmarkierung
                                Dim BmObjID As String = ZsObj.ID
                                If DbIDColl.Contains(BmObjID) Then
                                    Continue For
                                End If
                                '
                                If ZsObj.GeomObjID.IsValid AndAlso Not ZsObj.GeomObjID.IsErased Then
                                    ' A road marking erases just its own geometry object, provided
                                    ' it is still valid and not erased.
                                    Call TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, ZsObj.GeomObjID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite).Erase()
                                End If
                                DbIDColl.Add(BmObjID)
                            End If
                        Next
                        '
                        If DbIDColl IsNot Nothing AndAlso DbIDColl.Count > 0 Then
                            ' Each ID is deleted with the run's timestamp. Since the LIKE pattern
                            ' includes descendants, a mast ID also affects its view and sign rows,
                            ' and the later calls for those IDs then match no active rows.
                            For Each TmpID As String In DbIDColl
                                Call deleteObjInDb_byUser(TmpID, SaveDateStr)
                            Next
                        End If
                        'DB-Connection schliessen
                        Call closeDbConn(False)
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Zugriff auf Datenbank", "TORTERIO.HMap.HMapVerkDB2.DBConn.saveToDB")
                    End If
                Else
                    Call TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "Keine Verkehrszeichen/Bodenmarkierungen gewählt oder verfügbar", True, False, True)
                End If

                ' Commit makes the erasures permanent; on an exception the Finally aborts them,
                ' while database deletions already issued remain.
                TrAct.Commit()
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unbekannter Fehler aufgetreten", "TORTERIO.HMap.HMapVerkDB2.DBConn.saveToDB", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler)
            Finally
                If TrAct IsNot Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
                If AcLck IsNot Nothing Then
                    AcLck.Dispose()
                    AcLck = Nothing
                End If
                Call closeDbConn(False)
            End Try
        Else
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Datenbank nicht verbunden, Abbruch", "TORTERIO.HMap.HMapVerkDB2.DBConn.saveToDB")
            RetValue = False
        End If
        '
        Return RetValue
    End Function
    '
    Public Shared Sub getObjsWithWrongLayer()
        ' Lists masts whose parts do not match the layer filters. findObjNotLayerMatching adds
        ' offending ObjectIds to elebuildColl and increments the three counters passed by
        ' reference. EventHandlerForSelection selects those ids later, when the editor next enters
        ' its quiescent state, and the counts are printed at the end.
        Dim FoundErr As Boolean = True
        '
        Dim EleCnt_MAST As Integer = 0
        Dim EleCnt_BETR As Integer = 0
        Dim EleCnt_VZ As Integer = 0
        '
        Dim AcDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
        Dim AcLck As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
        '
        Try
            AcDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            AcLck = AcDoc.LockDocument()
            TrAct = AcDoc.TransactionManager.StartTransaction
            '
            'holen der VZ-Objekte
            Dim ZsObjs As VerkehrObjects = VerkehrObjFunctions.getObjectsFromDWG(AcDoc, TrAct, True, True)
            If ZsObjs IsNot Nothing AndAlso ZsObjs.Count > 0 Then
                Dim elebuildColl As New Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection
                '
                For Each ZsObj As VerkehrObj_Base In ZsObjs.VerkehrObjArr
                    If ZsObj.GetType.Equals(GetType(VerkehrObj_Mast)) Then
                        Dim MastVZ As VerkehrObj_Mast = ZsObj
                        ' The counters are shared across all masts, so the printed totals sum over
                        ' the whole set read from the drawing.
                        MastVZ.findObjNotLayerMatching(elebuildColl, EleCnt_MAST, EleCnt_BETR, EleCnt_VZ)
                    End If
                Next
                '
                If elebuildColl IsNot Nothing AndAlso elebuildColl.Count > 0 Then
                    'copy the collected ids into an array for the later selection
                    Dim objsToSelect(elebuildColl.Count - 1) As Autodesk.AutoCAD.DatabaseServices.ObjectId
                    ' SetImpliedSelection takes an ObjectId array, so the collection is copied
                    ' into one and then disposed.
                    Call elebuildColl.CopyTo(objsToSelect, 0)
                    'release and free the collection
                    Call elebuildColl.Dispose()
                    '
                    pObjsEditor = AcDoc.Editor
                    pObjsToSelect = objsToSelect
                    ' The ids and the editor are parked in shared fields and the handler is
                    ' subscribed, so the selection is applied when the editor next enters the
                    ' quiescent state.
                    AddHandler pObjsEditor.EnteringQuiescentState, AddressOf EventHandlerForSelection
                Else
                End If
            Else
                ' Without objects only a message follows, and no handler is subscribed.
                Call TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "Keine Verkehrszeichen gewählt oder verfügbar", True, False, True)
            End If
            '
            TrAct.Dispose()
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unbekannter Fehler aufgetreten", "TORTERIO.HMap.HMapVerkDB2.DBConn.getObjsWithWrongLayer", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler)
        Finally
            If TrAct IsNot Nothing Then
                TrAct.Dispose()
                TrAct = Nothing
            End If
            If AcLck IsNot Nothing Then
                AcLck.Dispose()
                AcLck = Nothing
            End If
        End Try
        '
        AcDoc.Editor.WriteMessage(vbCrLf & "Fehlerhafte Layer: (Mast/Betr/Vz): " & EleCnt_MAST.ToString & "/" & EleCnt_BETR.ToString & "/" & EleCnt_VZ.ToString)
    End Sub
    '
    Private Shared Sub EventHandlerForSelection(ByVal sender As Object, ByVal e As System.EventArgs)
        ' One-shot handler: it unsubscribes itself before acting, so it runs once per
        ' subscription. Without a stored editor it only unsubscribes from the active document's
        ' editor; otherwise it sets the stored ids as the implied selection, refreshes the screen
        ' and clears both shared fields.
        If pObjsEditor Is Nothing Then
            'no editor stored, take the active one and remove handler
            pObjsEditor = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor
            RemoveHandler pObjsEditor.EnteringQuiescentState, AddressOf EventHandlerForSelection
        Else
            'remove handler
            RemoveHandler pObjsEditor.EnteringQuiescentState, AddressOf EventHandlerForSelection
            '
            'add objects to selection
            pObjsEditor.SetImpliedSelection(pObjsToSelect)
            pObjsEditor.UpdateScreen()
            pObjsToSelect = Nothing
            pObjsEditor = Nothing
        End If
    End Sub
    '
    Public Shared Function getFromDB_BM(ByVal WindowPnts As Point3dCollection, ByVal getDeleted As Boolean) As System.Data.DataTable
        ' Loads current road-marking rows, or with getDeleted also end-dated ones, optionally
        ' restricted to a window. Rows are identified by first character 'B' and total length 8.
        ' When given, WindowPnts needs at least two points. After a command-line message, the
        ' result is Nothing when no row matched.
        Dim ResTable As System.Data.DataTable = Nothing
        '
        'SELECT Bodenmarkierung
        Dim SqlStr As String = ""
        SqlStr = "SELECT DISTINCT * FROM " & TabName_VerkehrSymb
        ' Type 1 uses SUBSTR/LENGTH and types 2 and 3 use LEFT/LEN, with the same meaning.
        Select Case pDbConnType
            Case 1
                SqlStr &= "       WHERE    (SUBSTR(VS_ID,1,1) = '" & IDStructureStart_BM & "')"
                SqlStr &= "         AND    (LENGTH(VS_ID) = " & IDStructureLength_Bodenmarkierung.ToString & ")"
            Case 2
                SqlStr &= "       WHERE    (LEFT(VS_ID,1) = '" & IDStructureStart_BM & "')"
                SqlStr &= "         AND    (LEN(VS_ID) = " & IDStructureLength_Bodenmarkierung.ToString & ")"
            Case 3
                SqlStr &= "       WHERE    (LEFT(VS_ID,1) = '" & IDStructureStart_BM & "')"
                SqlStr &= "         AND    (LEN(VS_ID) = " & IDStructureLength_Bodenmarkierung.ToString & ")"
        End Select
        '
        If WindowPnts IsNot Nothing Then
            '
            Dim WinMinX As Double = CDbl(IIf(WindowPnts.Item(0).X < WindowPnts.Item(1).X, WindowPnts.Item(0).X, WindowPnts.Item(1).X))
            Dim WinMaxX As Double = CDbl(IIf(WindowPnts.Item(0).X > WindowPnts.Item(1).X, WindowPnts.Item(0).X, WindowPnts.Item(1).X))
            Dim WinMinY As Double = CDbl(IIf(WindowPnts.Item(0).Y < WindowPnts.Item(1).Y, WindowPnts.Item(0).Y, WindowPnts.Item(1).Y))
            Dim WinMaxY As Double = CDbl(IIf(WindowPnts.Item(0).Y > WindowPnts.Item(1).Y, WindowPnts.Item(0).Y, WindowPnts.Item(1).Y))
            '
            SqlStr &= "      AND    (VS_Geom2D_ExtentsMaxX >= " & getDoubleToSqlStr(WinMinX) & ")"
            SqlStr &= "      AND    (VS_Geom2D_ExtentsMaxY >= " & getDoubleToSqlStr(WinMinY) & ")"
            SqlStr &= "      AND    (VS_Geom2D_ExtentsMinX <= " & getDoubleToSqlStr(WinMaxX) & ")"
            SqlStr &= "      AND    (VS_Geom2D_ExtentsMinY <= " & getDoubleToSqlStr(WinMaxY) & ")"
        End If
        If Not getDeleted Then
            ' A row counts as current when its end date is empty or later than now; comparing the
            ' 14-digit strings as text gives the same order as comparing the times.
            Dim ActDateStr As String = Format(Now, "yyyyMMddHHmmss")
            SqlStr &= "      " & getFilterStr_ENDDATEgreaterThan(ActDateStr)
        End If
        '
        Dim tmpDatatable As System.Data.DataTable = getDataFromDB(SqlStr)
        If tmpDatatable IsNot Nothing AndAlso tmpDatatable.Rows.Count > 0 Then
            ' A non-empty result is announced with its row count.
            Call TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & tmpDatatable.Rows.Count.ToString & " Bodenmarkierungen vorhanden", True, False, True)
            ResTable = tmpDatatable
        Else
            Call TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "Keine Bodenmarkierungen in diesem Bereich gefunden", True, False, True)
        End If
        '
        Return ResTable
    End Function
    '
    Public Shared Function getFromDB_BM(ByVal VS_ID As String, ByVal getDeleted As Boolean, ByVal outputErrMsg As Boolean) As System.Data.DataTable
        ' Loads one road marking by exact ID and also requires prefix 'B' and length 8, so 'B42'
        ' finds nothing even if such a row exists. The no-match message appears only with
        ' outputErrMsg, while the found-count message appears on every hit.
        Dim ResTable As System.Data.DataTable = Nothing
        '
        'SELECT Bodenmarkierung
        Dim SqlStr As String = ""
        SqlStr = "SELECT DISTINCT * FROM " & TabName_VerkehrSymb
        Select Case pDbConnType
            Case 1
                SqlStr &= "       WHERE    (SUBSTR(VS_ID,1,1) = '" & IDStructureStart_BM & "')"
                SqlStr &= "         AND    (LENGTH(VS_ID) = " & IDStructureLength_Bodenmarkierung.ToString & ")"
                ' getTextToSqlStr doubles quotes inside the ID before it is embedded.
                SqlStr &= "         AND    (VS_ID = '" & getTextToSqlStr(VS_ID) & "')"
            Case 2
                SqlStr &= "       WHERE    (LEFT(VS_ID,1) = '" & IDStructureStart_BM & "')"
                SqlStr &= "         AND    (LEN(VS_ID) = " & IDStructureLength_Bodenmarkierung.ToString & ")"
                SqlStr &= "         AND    (VS_ID = '" & getTextToSqlStr(VS_ID) & "')"
            Case 3
                SqlStr &= "       WHERE    (LEFT(VS_ID,1) = '" & IDStructureStart_BM & "')"
                SqlStr &= "         AND    (LEN(VS_ID) = " & IDStructureLength_Bodenmarkierung.ToString & ")"
                SqlStr &= "         AND    (VS_ID = '" & getTextToSqlStr(VS_ID) & "')"
        End Select
        If Not getDeleted Then
            Dim ActDateStr As String = Format(Now, "yyyyMMddHHmmss")
            SqlStr &= "      " & getFilterStr_ENDDATEgreaterThan(ActDateStr)
        End If
        Dim tmpDatatable As System.Data.DataTable = getDataFromDB(SqlStr)
        If tmpDatatable IsNot Nothing AndAlso tmpDatatable.Rows.Count > 0 Then
            Call TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & tmpDatatable.Rows.Count.ToString & " Bodenmarkierungen vorhanden", True, False, True)
            ResTable = tmpDatatable
        Else
            If outputErrMsg Then Call TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "Keine Bodenmarkierungen mit der ID " & VS_ID & " gefunden", True, False, True)
        End If
        '
        Return ResTable
    End Function
    '
    Public Shared Function getFromDB_MAST(ByVal WindowPnts As Point3dCollection, ByVal getDeleted As Boolean) As System.Data.DataTable
        ' Loads mast rows: prefix 'V' and length 6, which excludes view, group and sign rows
        ' sharing the prefix. Unlike the marking query, the window test requires the insertion
        ' point VS_Geom2D_X/Y to lie inside the window, bounds inclusive.
        Dim ResTable As System.Data.DataTable = Nothing
        '
        'SELECT Befestigung (Mast, Schilderbrücke, Masttraverse)
        Dim SqlStr As String = ""
        SqlStr = "SELECT DISTINCT * FROM " & TabName_VerkehrSymb
        Select Case pDbConnType
            Case 1
                SqlStr &= "       WHERE    (SUBSTR(VS_ID,1,1) = '" & IDStructureStart_VZ & "')"
                SqlStr &= "         AND    (LENGTH(VS_ID) = " & IDStructureLength_Befestigung.ToString & ")"
            Case 2
                SqlStr &= "       WHERE    (LEFT(VS_ID,1) = '" & IDStructureStart_VZ & "')"
                SqlStr &= "         AND    (LEN(VS_ID) = " & IDStructureLength_Befestigung.ToString & ")"
            Case 3
                SqlStr &= "       WHERE    (LEFT(VS_ID,1) = '" & IDStructureStart_VZ & "')"
                SqlStr &= "         AND    (LEN(VS_ID) = " & IDStructureLength_Befestigung.ToString & ")"
        End Select
        '
        If WindowPnts IsNot Nothing Then
            Dim WinMinX As Double = CDbl(IIf(WindowPnts.Item(0).X < WindowPnts.Item(1).X, WindowPnts.Item(0).X, WindowPnts.Item(1).X))
            Dim WinMaxX As Double = CDbl(IIf(WindowPnts.Item(0).X > WindowPnts.Item(1).X, WindowPnts.Item(0).X, WindowPnts.Item(1).X))
            Dim WinMinY As Double = CDbl(IIf(WindowPnts.Item(0).Y < WindowPnts.Item(1).Y, WindowPnts.Item(0).Y, WindowPnts.Item(1).Y))
            Dim WinMaxY As Double = CDbl(IIf(WindowPnts.Item(0).Y > WindowPnts.Item(1).Y, WindowPnts.Item(0).Y, WindowPnts.Item(1).Y))
            '
            SqlStr &= "      AND    (VS_Geom2D_X >= " & getDoubleToSqlStr(WinMinX) & ")"
            SqlStr &= "      AND    (VS_Geom2D_Y >= " & getDoubleToSqlStr(WinMinY) & ")"
            SqlStr &= "      AND    (VS_Geom2D_X <= " & getDoubleToSqlStr(WinMaxX) & ")"
            SqlStr &= "      AND    (VS_Geom2D_Y <= " & getDoubleToSqlStr(WinMaxY) & ")"
        End If
        If Not getDeleted Then
            Dim ActDateStr As String = Format(Now, "yyyyMMddHHmmss")
            SqlStr &= "      " & getFilterStr_ENDDATEgreaterThan(ActDateStr)
        End If
        '
        Dim tmpDatatable As System.Data.DataTable = getDataFromDB(SqlStr)
        If tmpDatatable IsNot Nothing AndAlso tmpDatatable.Rows.Count > 0 Then
            Call TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & tmpDatatable.Rows.Count.ToString & " Befestigungen vorhanden", True, False, True)
            ResTable = tmpDatatable
        Else
            Call TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "Keine Befestigungen in diesem Bereich gefunden", True, False, True)
        End If
        '
        Return ResTable
    End Function
    '
    Public Shared Function getFromDB_MAST(ByVal VS_ID As String, ByVal getDeleted As Boolean, ByVal outputOkMsg As Boolean, ByVal outputErrMsg As Boolean) As System.Data.DataTable
        ' Same filters as the window variant but by exact ID; outputOkMsg and outputErrMsg control
        ' the two messages separately.
        Dim ResTable As System.Data.DataTable = Nothing
        '
        'SELECT Befestigung (Mast, Schilderbrücke, Masttraverse)
        Dim SqlStr As String = ""
        SqlStr = "SELECT DISTINCT * FROM " & TabName_VerkehrSymb
        Select Case pDbConnType
            Case 1
                SqlStr &= "       WHERE    (SUBSTR(VS_ID,1,1) = '" & IDStructureStart_VZ & "')"
                SqlStr &= "         AND    (LENGTH(VS_ID) = " & IDStructureLength_Befestigung.ToString & ")"
                SqlStr &= "         AND    (VS_ID = '" & getTextToSqlStr(VS_ID) & "')"
            Case 2
                SqlStr &= "       WHERE    (LEFT(VS_ID,1) = '" & IDStructureStart_VZ & "')"
                SqlStr &= "         AND    (LEN(VS_ID) = " & IDStructureLength_Befestigung.ToString & ")"
                SqlStr &= "         AND    (VS_ID = '" & getTextToSqlStr(VS_ID) & "')"
            Case 3
                SqlStr &= "       WHERE    (LEFT(VS_ID,1) = '" & IDStructureStart_VZ & "')"
                SqlStr &= "         AND    (LEN(VS_ID) = " & IDStructureLength_Befestigung.ToString & ")"
                SqlStr &= "         AND    (VS_ID = '" & getTextToSqlStr(VS_ID) & "')"
        End Select
        If Not getDeleted Then
            Dim ActDateStr As String = Format(Now, "yyyyMMddHHmmss")
            SqlStr &= "      " & getFilterStr_ENDDATEgreaterThan(ActDateStr)
        End If
        Dim tmpDatatable As System.Data.DataTable = getDataFromDB(SqlStr)
        If tmpDatatable IsNot Nothing AndAlso tmpDatatable.Rows.Count > 0 Then
            If outputOkMsg Then Call TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & tmpDatatable.Rows.Count.ToString & " Befestigungen vorhanden", True, False, True)
            ResTable = tmpDatatable
        Else
            If outputErrMsg Then Call TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "Keine Befestigungen mit der ID " & VS_ID & " gefunden", True, False, True)
        End If
        '
        Return ResTable
    End Function
    '
    Public Shared Function getFromDB_BETRACHTUNG(ByVal MAST_ID As String, _
                                                 ByVal getDeleted As Boolean) As System.Data.DataTable
        ' Returns the rows whose VS_ParentID equals MAST_ID, with no ID-length filter, so the
        ' result depends on which rows saveObjToDb gave that parent. Returns Nothing without a
        ' message when nothing matches.
        Dim ResTable As System.Data.DataTable = Nothing
        '
        Dim SqlStr As String = ""
        SqlStr = "SELECT DISTINCT * FROM " & TabName_VerkehrSymb
        SqlStr &= "       WHERE    (VS_ParentID = '" & getTextToSqlStr(MAST_ID) & "')"

        If Not getDeleted Then
            Dim ActDateStr As String = Format(Now, "yyyyMMddHHmmss")
            ' The filter string begins with AND, so it extends the WHERE clause directly.
            SqlStr &= "    " & getFilterStr_ENDDATEgreaterThan(ActDateStr)
        End If

        Dim tmpDatatable As System.Data.DataTable = getDataFromDB(SqlStr)
        If tmpDatatable IsNot Nothing AndAlso tmpDatatable.Rows.Count > 0 Then
            ResTable = tmpDatatable
        End If
        '
        Return ResTable
    End Function
    '
    Public Shared Function getFromDB_GRUPPE(ByVal BETRACHTUNG_ID As String, ByVal getDeleted As Boolean) As System.Data.DataTable
        ' Group rows of a view: the parent equals the view ID and the ID has exactly 14
        ' characters, e.g. 'V00012-001-002'. Ungrouped signs of the same view, like
        ' 'V00012-001-000-003', have 18 characters and drop out.
        Dim ResTable As System.Data.DataTable = Nothing
        '
        Dim SearchIDLength As Integer = IDStructureLength_Befestigung + IDStructureLength_Betrachtung + IDStructureLength_Gruppe + 2 * IDStructureSeparator.Length '6 + 3 + 3 + 2*1 = 14
        '
        Dim SqlStr As String = ""
        SqlStr = "SELECT DISTINCT * FROM " & TabName_VerkehrSymb
        SqlStr &= "       WHERE    (VS_ParentID = '" & getTextToSqlStr(BETRACHTUNG_ID) & "')"
        '
        Select Case pDbConnType
            Case 1
                SqlStr &= "         AND    (LENGTH(VS_ID) = " & SearchIDLength.ToString & ")"
            Case 2
                SqlStr &= "         AND    (LEN(VS_ID) = " & SearchIDLength.ToString & ")"
            Case 3
                SqlStr &= "         AND    (LEN(VS_ID) = " & SearchIDLength.ToString & ")"
        End Select
        If Not getDeleted Then
            Dim ActDateStr As String = Format(Now, "yyyyMMddHHmmss")
            SqlStr &= "      " & getFilterStr_ENDDATEgreaterThan(ActDateStr)
        End If
        Dim tmpDatatable As System.Data.DataTable = getDataFromDB(SqlStr)
        If tmpDatatable IsNot Nothing AndAlso tmpDatatable.Rows.Count > 0 Then
            ResTable = tmpDatatable
        End If
        '
        Return ResTable
    End Function
    '
    Public Shared Function getFromDB_VZ(ByVal PARENT_ID As String, ByVal getDeleted As Boolean) As System.Data.DataTable
        '
        Dim ResTable As System.Data.DataTable = Nothing
        '
        Dim SearchIDLength As Integer = IDStructureLength_Befestigung + IDStructureLength_Betrachtung + IDStructureLength_Gruppe + IDStructureLength_VZ + 3 * IDStructureSeparator.Length '6 + 3 + 3 + 3 + 3 * 1 = 18
        '
        Dim SqlStr As String = ""
        ' Sign rows: the parent equals PARENT_ID and the ID has 18 characters. saveObjToDb stores
        ' the group ID as parent for grouped signs and the parent object's ID otherwise, so
        ' callers pass whichever applies.
        SqlStr = "SELECT DISTINCT * FROM " & TabName_VerkehrSymb
        SqlStr &= "       WHERE    (VS_ParentID = '" & getTextToSqlStr(PARENT_ID) & "')"
        '
        Select Case pDbConnType
            Case 1
                SqlStr &= "         AND    (LENGTH(VS_ID) = " & SearchIDLength.ToString & ")"
            Case 2
                SqlStr &= "         AND    (LEN(VS_ID) = " & SearchIDLength.ToString & ")"
            Case 3
                SqlStr &= "         AND    (LEN(VS_ID) = " & SearchIDLength.ToString & ")"
        End Select
        If Not getDeleted Then
            Dim ActDateStr As String = Format(Now, "yyyyMMddHHmmss")
            SqlStr &= "     " & getFilterStr_ENDDATEgreaterThan(ActDateStr)
        End If
        Dim tmpDatatable As System.Data.DataTable = getDataFromDB(SqlStr)
        If tmpDatatable IsNot Nothing AndAlso tmpDatatable.Rows.Count > 0 Then
            ResTable = tmpDatatable
        End If
        '
        Return ResTable
    End Function
    '
    '------------------------------------------------------------------------------
    '
    Friend Shared Function getDataFromDB(ByRef SqlStr As String) As System.Data.DataTable
        ' Delegates with the current dialect, so DBConn2 runs the SQL on the matching connection.
        Return HMapDB.DBConn2.getDataFromDB(pDbConnType, SqlStr)
    End Function
    '
    '------------------------------------------------------------------------------
    '
    Private Shared Function saveToDb_BODENMARKIERUNG(ByRef AcadDocED As Autodesk.AutoCAD.EditorInput.Editor, _
                                                     ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, _
                                                     ByRef FirstBmObj As VerkehrObj_BMBase, _
                                                     ByVal SaveDate As String) As Boolean
        'ERSTE Bodenmarkierung aus der Gruppierung sichern
        Dim RetValue As Boolean = False
        ' Saves the first block of a road-marking grouping. The block must be a BlockReference
        ' whose name starts with 'B' (any case) and that has a DB_ID attribute; otherwise nothing
        ' happens and the result is False, without a message. The ID comes from DB_ID when it is
        ' non-empty and known in the table, else a new one is generated. Rows under that ID are
        ' replaced, and the extents come from the block itself.
        Dim FirstBl As Autodesk.AutoCAD.DatabaseServices.BlockReference
        '
        Dim FirstBlID As String
        Dim ExtMinPnt As Point3d
        Dim ExtMaxPnt As Point3d
        Try
            FirstBl = TryCast(TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, FirstBmObj.GeomObjID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.BlockReference)
            If FirstBl IsNot Nothing AndAlso FirstBl.Name.ToUpper Like "B*".ToUpper AndAlso TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(TrAct, FirstBl.AttributeCollection, "DB_ID", Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) IsNot Nothing Then
                ' FirstBl ist "offizielle" Bodenmarkierung (hat "DB_ID")
                '
                'ID aus der Zeichnung holen, falls vorhanden
                FirstBlID = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(TrAct, FirstBl.AttributeCollection, "DB_ID")
                'checking if ID exists
                If FirstBlID.Length = 0 OrElse Not existsInDb(FirstBlID, True) Then
                    ' A new ID is drawn when DB_ID is empty or no row in any state carries it; an
                    ' ID whose row was only end-dated is reused, so 'B0000042' stays 'B0000042'.
                    FirstBlID = getNewID_BODENMARKIERUNG(TrAct, FirstBmObj)
                End If
                ' Removes or end-dates rows with this ID prefix, depending on the setting, so
                ' saveObjToDb then finds no active row and inserts a fresh one.
                If FirstBlID.Length > 0 Then
                    'deleting existing before update
                    deleteObjInDb_ForUpdate(FirstBlID, SaveDate)
                End If
                'save ID in Vkobjekt
                FirstBmObj.setID(TrAct, FirstBlID)
                'Geometriedaten aus erster Teilmarkierung holen
                Call TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getBlockRefExtents(TrAct, FirstBl, False, ExtMinPnt, ExtMaxPnt, True)
                ' Daten sichern
                If saveObjToDb(TrAct, FirstBmObj, SaveDate, My.Settings.HMapVerk_DeleteFromDB_byEndDate, ExtMinPnt.ToArray, ExtMaxPnt.ToArray) Then
                    ' Daten ohne Fehler gesichert, zählen
                    RetValue = True
                    ' Counted only when the save succeeded.
                    pSaveCount_BM += 1
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Speicherung der Bodenmarkierung (Handle: &h" & Hex(FirstBl.Handle.Value) & ")", "TORTERIO.HMap.HMapVerkDB2.DBConn.saveToDb_BODENMARKIERUNG")
                End If
            Else
                ' keine Bodenmarkierung vorhanden, fertig
            End If
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Speicherung der Bodenmarkierung", "TORTERIO.HMap.HMapVerkDB2.DBConn.saveToDb_BODENMARKIERUNG", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler)
        End Try
        Return RetValue
    End Function
    '
    Private Shared Function saveToDb_MAST(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, _
                                      ByRef MastObj As VerkehrObj_Mast, _
                                      ByVal SaveDate As String) As Boolean
        '
        Dim RetValue As Boolean = True
        '
        Dim SaveID As String = MastObj.ID.Trim
        ' Keeps the trimmed drawing ID when a row in any state has it, and otherwise generates the
        ' next mast number; a mast copied from another drawing therefore keeps its ID only if the
        ' table knows it.
        If SaveID.Length = 0 OrElse Not existsInDb(SaveID, True) Then
            SaveID = getNewID_MAST(TrAct, MastObj)
        End If
        ' setID is called only when the ID changed, so unchanged masts are not touched.
        If SaveID <> MastObj.ID Then
            MastObj.setID(TrAct, SaveID)
        End If
        '
        Dim Success As Boolean = True
        '
        If Success Then
            ' The LIKE prefix reaches the mast row and all rows under it: 'V00012%' covers
            ' 'V00012-001' and 'V00012-001-000-003'. The cascade below re-inserts the views,
            ' groups and signs still in the drawing, so children removed from the drawing end up
            ' deleted or end-dated.
            Success = deleteObjInDb_ForUpdate(MastObj.ID, SaveDate)
        End If
        '
        If Success Then
            ' Passes the end-date setting as deleteExistingBefore. After the previous step no
            ' active row with this ID remains in either mode, so saveObjToDb inserts.
            Success = saveObjToDb(TrAct, MastObj, SaveDate, My.Settings.HMapVerk_DeleteFromDB_byEndDate)
        End If
        '
        If Success Then
            ' Views are saved only after the mast row succeeded; saveToDb_BETRACHTUNG reports
            ' their failures, and they leave this function's result unchanged.
            pSaveCount_MAST += 1
            '
            MastObj.isSavedInDB = True
            If MastObj.SlaveObjs IsNot Nothing AndAlso MastObj.SlaveObjs.Count > 0 Then
                For Each BetrObj As VerkehrObj_Betrachtung In MastObj.SlaveObjs
                    If saveToDb_BETRACHTUNG(TrAct, MastObj, BetrObj, SaveDate) Then
                        BetrObj.isSavedInDB = True
                    End If
                Next
            End If

        End If
        '
        If Not Success Then
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Speichern eines Mastes in DB (ID=" & MastObj.ID & "')", "TORTERIO.HMap.HMapVerkDB2.DBConn.saveToDb_MAST")
            Success = False
            RetValue = False
        End If
        '
        Return RetValue
    End Function
    '
    Private Shared Function saveToDb_BETRACHTUNG(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, _
                                      ByRef MastObj As VerkehrObj_Mast, _
                                      ByRef BetrObj As VerkehrObj_Betrachtung, _
                                      ByVal SaveDate As String) As Boolean
        '
        Dim RetValue As Boolean = True
        '
        Dim SaveID As String = BetrObj.ID.Trim
        ' A new view number is drawn when the ID is empty, does not start with the mast's ID (e.g.
        ' 'V00007-002' now under mast 'V00012') or is unknown in the table.
        If SaveID.Length = 0 OrElse Not SaveID.StartsWith(MastObj.ID) OrElse Not existsInDb(SaveID, True) Then
            ' getNewID_BETRACHTUNG builds the ID from BetrObj.ParentObj.ID, which has to be the
            ' mast passed here.
            SaveID = getNewID_BETRACHTUNG(TrAct, BetrObj)
        End If
        If SaveID <> BetrObj.ID Then
            BetrObj.setID(TrAct, SaveID)
        End If
        '
        Dim Success As Boolean = True
        '
        If saveObjToDb(TrAct, BetrObj, SaveDate, My.Settings.HMapVerk_DeleteFromDB_byEndDate) Then
            ' Counted for each view written without error.
            BetrObj.isSavedInDB = True
            pSaveCount_BETR += 1
        Else
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Speichern einer Betrachtung in DB", "TORTERIO.HMap.HMapVerkDB2.DBConn.saveToDb_BETRACHTUNG")
            Success = False
            RetValue = False
        End If
        '
        If Success Then
            ' Groups are saved before loose signs, so the group IDs that prefix their members' IDs
            ' exist first; the second pass then skips every slave the first pass already flagged
            ' as saved.
            If BetrObj.SlaveObjs IsNot Nothing AndAlso BetrObj.SlaveObjs.Count > 0 Then
                For Each VzObj As VerkehrObj_VZ In BetrObj.SlaveObjs
                    'VZ-Gruppen ohne deren Elemente speichern
                    If VzObj.isGroupVZ Then
                        ' saveToDb_GROUP also saves the group's members.
                        If saveToDb_GROUP(TrAct, BetrObj, VzObj, SaveDate) Then VzObj.isSavedInDB = True
                    End If
                Next
            End If
            If BetrObj.SlaveObjs IsNot Nothing AndAlso BetrObj.SlaveObjs.Count > 0 Then
                For Each VzObj As VerkehrObj_VZ In BetrObj.SlaveObjs
                    'VZ-Gruppen-Elemente nach Gruppen sichern, falls noch nicht gesichert
                    If Not VzObj.isSavedInDB Then
                        ' Overload resolution picks the ungrouped saveToDb_VZ because BetrObj is a
                        ' VerkehrObj_Betrachtung, which gives IDs in the '000' pseudo-group.
                        If saveToDb_VZ(TrAct, BetrObj, VzObj, SaveDate) Then VzObj.isSavedInDB = True
                    End If
                Next
            End If
        End If
        '
        Return RetValue
    End Function
    '
    Private Shared Function saveToDb_GROUP(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, _
                                      ByRef BetrObj As VerkehrObj_Betrachtung, _
                                      ByRef GroupObj As VerkehrObj_VZ, _
                                      ByVal SaveDate As String) As Boolean
        '
        Dim RetValue As Boolean = True
        '
        Dim SaveID As String = GroupObj.ID.Trim
        ' A group keeps its ID only when the ID starts with the view's ID and a row in any state
        ' has it; otherwise getNewID_GROUP draws the next group number under
        ' GroupObj.ParentObj.ID.
        If SaveID.Length = 0 OrElse Not SaveID.StartsWith(BetrObj.ID) OrElse Not existsInDb(SaveID, True) Then
            SaveID = getNewID_GROUP(TrAct, GroupObj)
        End If
        If SaveID <> GroupObj.ID Then
            GroupObj.setID(TrAct, SaveID)
        End If
        '
        Dim Success As Boolean = True
        '
        If saveObjToDb(TrAct, GroupObj, SaveDate, My.Settings.HMapVerk_DeleteFromDB_byEndDate) Then
            GroupObj.isSavedInDB = True
        Else
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Speichern einer Gruppierung in DB", "TORTERIO.HMap.HMapVerkDB2.DBConn.saveToDb_GROUP")
            Success = False
            RetValue = False
        End If
        '
        If Success Then
            If GroupObj.getGroupObjects IsNot Nothing AndAlso GroupObj.getGroupObjects.Count > 0 Then
                For Each VSubObj As VerkehrObj_VZ In GroupObj.GroupSlaveObjs
                    ' Overload resolution picks the grouped saveToDb_VZ because GroupObj is a
                    ' VerkehrObj_VZ, so member IDs extend the group ID.
                    If saveToDb_VZ(TrAct, GroupObj, VSubObj, SaveDate) Then VSubObj.isSavedInDB = True
                Next
            End If
        End If
        Return RetValue
    End Function
    '
    ' ########### The following Function is for VZ with groups ############
    Private Shared Function saveToDb_VZ(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, _
                                      ByRef GroupObj As VerkehrObj_VZ, _
                                      ByRef VzObj As VerkehrObj_VZ, _
                                      ByVal SaveDate As String) As Boolean
        '
        Dim RetValue As Boolean = False
        '
        Dim SaveID As String = VzObj.ID.Trim
        ' Example: in group 'V00012-001-002', sign 'V00012-001-002-004' keeps its ID if the table
        ' knows it, while 'V00012-001-000-004' fails the prefix test and gets the next number
        ' under the group.
        If SaveID.Length = 0 OrElse Not SaveID.StartsWith(GroupObj.ID) OrElse Not existsInDb(SaveID, True) Then
            SaveID = getNewID_VzGrouped(TrAct, VzObj, GroupObj)
        End If
        If SaveID <> VzObj.ID Then
            VzObj.setID(TrAct, SaveID)
        End If
        '
        Dim Success As Boolean = True
        '
        If saveObjToDb(TrAct, VzObj, SaveDate, My.Settings.HMapVerk_DeleteFromDB_byEndDate) Then
            ' Flagged as saved; this overload does not change pSaveCount_VZ.
            VzObj.isSavedInDB = True
            RetValue = True
        Else
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Speichern eines gruppierten VZ in DB", "TORTERIO.HMap.HMapVerkDB2.DBConn.saveToDb_VZ")
            Success = False
            RetValue = False
        End If
        '
        Return RetValue
    End Function
    '
    ' ########## The following Function is for VZ without groups ################
    Private Shared Function saveToDb_VZ(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, _
                                      ByRef BetrObj As VerkehrObj_Betrachtung, _
                                      ByRef VzObj As VerkehrObj_VZ, _
                                      ByVal SaveDate As String) As Boolean
        '
        Dim RetValue As Boolean = False
        '
        Dim SaveID As String = VzObj.ID.Trim
        ' A loose sign keeps an ID that starts with the view's ID and exists in any state in the
        ' table; otherwise it gets the next number in the view's '000' pseudo-group, e.g.
        ' 'V00012-001-000-006'.
        If SaveID.Length = 0 OrElse Not SaveID.StartsWith(BetrObj.ID) OrElse Not existsInDb(SaveID, True) Then
            SaveID = getNewID_VzNotGrouped(TrAct, VzObj, BetrObj)
        End If
        If SaveID <> VzObj.ID Then
            VzObj.setID(TrAct, SaveID)
        End If
        '
        Dim Success As Boolean = True
        '
        If saveObjToDb(TrAct, VzObj, SaveDate, My.Settings.HMapVerk_DeleteFromDB_byEndDate) Then
            VzObj.isSavedInDB = True
            ' This overload is the one that counts signs in pSaveCount_VZ.
            pSaveCount_VZ += 1
            RetValue = True
        Else
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Speichern eines gruppierten VZ in DB", "TORTERIO.HMap.HMapVerkDB2.DBConn.saveToDb_VZ")
            Success = False
            RetValue = False
        End If
        '
        Return RetValue
    End Function
    '
    Private Shared Function saveObjToDb(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, _
                                               ByRef VerkObj As VerkehrObj_Base, _
                                               ByVal SaveDate As String, _
                                               ByVal deleteExistingBefore As Boolean, _
                                       Optional ByVal ExtMinPnt() As Double = Nothing, _
                                       Optional ByVal ExtMaxPnt() As Double = Nothing, _
                                       Optional ByVal LayerNameOverride As String = "" _
                                               ) As Boolean
        ' Writes one object row. When no active row with its ID exists, it builds an INSERT;
        ' otherwise an UPDATE restricted to the active row. With deleteExistingBefore,
        ' deleteObjInDb_ForUpdate first end-dates or removes an active row, which forces an
        ' insert. Text goes through getTextToSqlStr, numbers through getDoubleToSqlStr, and dates
        ' are cut to 14 characters. On success the object is queued for spatial export.
        Dim RetValue As Boolean = False
        '
        Dim SaveID As String = VerkObj.ID.Trim
        ' With includeDelMarkedRecords False only rows without an end date count, so an end-dated
        ' history row does not block a new insert under the same ID.
        Dim RecExists As Boolean = existsInDb(SaveID, False)
        '
        If deleteExistingBefore AndAlso RecExists Then
            'delete existing with save-ID
            Call deleteObjInDb_ForUpdate(SaveID, SaveDate)
            'insert data after delete, so RecExists-flag will be set to false
            RecExists = False
        End If

        If Not RecExists Then
            Dim InsertSql As String
            Try
                ' Sets the object's start date to the run timestamp before the row is built, so
                ' the inserted VS_ValidDateStart equals VS_SaveSourceDATE.
                VerkObj.Valid_DateStart = SaveDate
                'Data saving, SavedID exists
                InsertSql = "INSERT INTO " & TabName_VerkehrSymb & "("
                ' Tabellenfelder fuellen
                InsertSql &= "VS_ID,"
                ' The column list holds 26 names and the VALUES part below appends 26 values in
                ' the same order, so adding or moving a column needs the same change in both
                ' parts.
                InsertSql &= "VS_ParentID,"
                InsertSql &= "VS_STATUS,"
                InsertSql &= "VS_ValidDateStart,"
                InsertSql &= "VS_ValidDateEnd,"
                InsertSql &= "VS_SaveSourceDWG,"
                InsertSql &= "VS_SaveSourceUSER,"
                InsertSql &= "VS_SaveSourcePC,"
                InsertSql &= "VS_SaveSourceDATE,"
                InsertSql &= "VS_Geom2D_X,"
                InsertSql &= "VS_Geom2D_Y,"
                InsertSql &= "VS_Geom2D_RotRad,"
                InsertSql &= "VS_Geom2D_SizeX,"
                InsertSql &= "VS_Geom2D_SizeY,"
                InsertSql &= "VS_Geom2D_ExtentsMinX,"
                InsertSql &= "VS_Geom2D_ExtentsMinY,"
                InsertSql &= "VS_Geom2D_ExtentsMaxX,"
                InsertSql &= "VS_Geom2D_ExtentsMaxY,"
                InsertSql &= "VS_Geom2D_Layer,"
                InsertSql &= "VS_Geom3D_Z,"
                InsertSql &= "VS_Geom3D_Z_RelToParent,"
                InsertSql &= "VS_Geom3D_Layer,"
                InsertSql &= "VS_Attributes,"
                InsertSql &= "VS_SymbolName2D,"
                InsertSql &= "VS_SymbolName3D,"
                InsertSql &= "VS_Documentation) "

                ' Tabellen-Werte bereitstellen
                InsertSql &= "  VALUES   ("
                ' ID
                InsertSql &= "'" & getTextToSqlStr(VerkObj.ID) & "',"
                ' ParentID (for getting group-id for group dependent VZ objs, else normal parent id) 
                If VerkObj.GetType.Equals(GetType(VerkehrObj_VZ)) AndAlso DirectCast(VerkObj, VerkehrObj_VZ).pGroupObj IsNot Nothing Then
                    ' A grouped sign stores its group's ID as parent, e.g. 'V00012-001-002' for
                    ' sign 'V00012-001-002-004'; getFromDB_VZ filters on this value.
                    InsertSql &= "'" & getTextToSqlStr(DirectCast(VerkObj, VerkehrObj_VZ).pGroupObj.ID) & "',"
                ElseIf VerkObj.ParentObj IsNot Nothing Then
                    InsertSql &= "'" & getTextToSqlStr(VerkObj.ParentObj.ID) & "',"
                Else
                    ' An object with neither group nor parent stores an empty parent string.
                    InsertSql &= "'',"
                End If
                ' Status
                InsertSql &= " " & CStr(VerkObj.Status) & ","
                'Valid DateTimeStart, as text generation
                InsertSql &= "'" & getTextToSqlStr(Left(VerkObj.Valid_DateStart, 14)) & "',"
                'Valid DateTimeEnd, as text generation
                InsertSql &= "'" & getTextToSqlStr(Left(VerkObj.Valid_DateEnd, 14)) & "',"
                ' CAD-File for save-source
                InsertSql &= "'" & getTextToSqlStr(VerkObj.GeomObjID.Database.Filename) & "',"
                ' Namen des Benutzers
                InsertSql &= "'" & getTextToSqlStr(My.Application.GetEnvironmentVariable("USERNAME")) & "',"
                ' Namen des Arbeitsplatzes
                InsertSql &= "'" & getTextToSqlStr(My.Computer.Name) & "',"
                ' Aid-Datum
                InsertSql &= "'" & Left(SaveDate, 14) & "',"
                ' X-Koordinate 2D-Geometrie -- Einfügepunt
                InsertSql &= " " & getDoubleToSqlStr(VerkObj.Geom2D_Pos.X) & ","
                ' Y-Koordinate 2D-Geometrie -- Einfügepunt
                InsertSql &= " " & getDoubleToSqlStr(VerkObj.Geom2D_Pos.Y) & ","
                ' RotationsWinkel (Radiant)
                InsertSql &= " " & getDoubleToSqlStr(VerkObj.Geom2D_RotRad) & ","
                ' Breite
                InsertSql &= " " & getDoubleToSqlStr(VerkObj.Geom2D_Size(0)) & ","
                ' Höhe
                InsertSql &= " " & getDoubleToSqlStr(VerkObj.Geom2D_Size(1)) & ","
                '2D-Goemetrie-Extents
                If ExtMinPnt IsNot Nothing AndAlso ExtMaxPnt IsNot Nothing Then
                    'using overloaded values
                    InsertSql &= " " & getDoubleToSqlStr(ExtMinPnt(0)) & ","
                    ' Explicit extents take precedence over the object's own;
                    ' saveToDb_BODENMARKIERUNG supplies the block's measured extents this way,
                    ' with index 0 as X and 1 as Y from Point3d.ToArray.
                    InsertSql &= " " & getDoubleToSqlStr(ExtMinPnt(1)) & ","
                    InsertSql &= " " & getDoubleToSqlStr(ExtMaxPnt(0)) & ","
                    InsertSql &= " " & getDoubleToSqlStr(ExtMaxPnt(1)) & ","
                Else
                    'using initial values
                    InsertSql &= " " & getDoubleToSqlStr(VerkObj.Geom2D_Extents.MinPoint.X) & ","
                    ' Without explicit extents, the object's stored Geom2D_Extents are written.
                    InsertSql &= " " & getDoubleToSqlStr(VerkObj.Geom2D_Extents.MinPoint.Y) & ","
                    InsertSql &= " " & getDoubleToSqlStr(VerkObj.Geom2D_Extents.MaxPoint.X) & ","
                    InsertSql &= " " & getDoubleToSqlStr(VerkObj.Geom2D_Extents.MaxPoint.Y) & ","
                End If
                'Layer or override Layer
                If LayerNameOverride.Length > 0 Then
                    'use that layer-override
                    InsertSql &= "'" & getTextToSqlStr(LayerNameOverride) & "',"
                Else
                    'use calc layer
                    InsertSql &= "'" & getTextToSqlStr(VerkObj.Geom2D_Layer) & "',"
                End If
                ' Z-Wert 3D-Geometrie
                InsertSql &= " " & getDoubleToSqlStr(VerkObj.Geom3D_Z) & " ,"
                ' Z-Wert relativ zur nächst höheren Objektstufe
                InsertSql &= " " & getDoubleToSqlStr(VerkObj.Geom3D_Z_RelToParent) & " ,"
                ' 3D-Layer
                InsertSql &= "'" & getTextToSqlStr(VerkObj.Geom3D_Layer) & "',"
                ' Attribute
                InsertSql &= "'" & getTextToSqlStr(VerkObj.getAttributesAsDbString(TrAct, AttSep1, AttSep2)) & "',"
                ' Name 2D Symbol
                InsertSql &= "'" & getTextToSqlStr(VerkObj.BlockName2D) & "',"
                ' Name 3D Symbol
                InsertSql &= "'" & getTextToSqlStr(VerkObj.BlockName3D) & "',"
                ' Dokumentationnsstring
                InsertSql &= "'" & getTextToSqlStr(VerkObj.ExternalDocs) & "')"
                '
                ' Insert in DB
                Select Case pDbConnType
                    ' The three dialects send the same statement. executeCommand's result is not
                    ' evaluated, so RetValue becomes True once the statement was issued without an
                    ' exception.
                    Case 1
                        Call HMapDB.DBConn2.executeCommand(pDbConnType, InsertSql, False)
                    Case 2
                        Call HMapDB.DBConn2.executeCommand(pDbConnType, InsertSql, False)
                    Case 3
                        Call HMapDB.DBConn2.executeCommand(pDbConnType, InsertSql, False)
                End Select

                RetValue = True
                ' add to Spatial-Data-List
                If pDbSpatialExport Then
                    ' With export on, the result is that of SpatialList_addItem, which returns
                    ' True.
                    RetValue = SpatialList_addItem(VerkObj)
                End If
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unbekannter Fehler beim Speichern von Daten (ID: " & VerkObj.ID & ")", "TORTERIO.HMap.HMapVerkDB2.DBConn.saveObjToDb", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler)
            End Try
        Else
            ' Datensatz vorhanden, Daten-Update einspielen
            '
            ' Update-Skript generieren
            Try
                ' The update rewrites every column of the active row from the object, VS_ID
                ' included. It uses the object's own extents and layer, so ExtMinPnt, ExtMaxPnt
                ' and LayerNameOverride apply to inserts only.
                Dim UpdateSQL As String = "UPDATE " & TabName_VerkehrSymb & " SET "
                '
                UpdateSQL &= "VS_ID = '" & getTextToSqlStr(VerkObj.ID) & "',"
                '
                If VerkObj.GetType.Equals(GetType(VerkehrObj_VZ)) AndAlso DirectCast(VerkObj, VerkehrObj_VZ).pGroupObj IsNot Nothing Then
                    UpdateSQL &= "VS_ParentID = '" & getTextToSqlStr(DirectCast(VerkObj, VerkehrObj_VZ).pGroupObj.ID) & "',"
                ElseIf VerkObj.ParentObj IsNot Nothing Then
                    UpdateSQL &= "VS_ParentID = '" & getTextToSqlStr(VerkObj.ParentObj.ID) & "',"
                Else
                    UpdateSQL &= "VS_ParentID = '',"
                End If
                '
                UpdateSQL &= "VS_STATUS = " & CStr(VerkObj.Status) & ","
                ' Valid_DateStart is not reset on this path, so the row takes the start date the
                ' object currently holds.
                UpdateSQL &= "VS_ValidDateStart = '" & getTextToSqlStr(Left(VerkObj.Valid_DateStart, 14)) & "',"
                UpdateSQL &= "VS_ValidDateEnd = '" & getTextToSqlStr(Left(VerkObj.Valid_DateEnd, 14)) & "',"
                UpdateSQL &= "VS_SaveSourceDWG = '" & getTextToSqlStr(VerkObj.GeomObjID.Database.Filename) & "',"
                UpdateSQL &= "VS_SaveSourceUSER = '" & getTextToSqlStr(My.Application.GetEnvironmentVariable("USERNAME")) & "',"
                UpdateSQL &= "VS_SaveSourcePC = '" & getTextToSqlStr(My.Computer.Name) & "',"
                UpdateSQL &= "VS_SaveSourceDATE = '" & Left(SaveDate, 14) & "',"
                ' 2D-Geometrie
                UpdateSQL &= "VS_Geom2D_X = " & getDoubleToSqlStr(VerkObj.Geom2D_Pos.X) & ","
                UpdateSQL &= "VS_Geom2D_Y = " & getDoubleToSqlStr(VerkObj.Geom2D_Pos.Y) & ","
                UpdateSQL &= "VS_Geom2D_RotRad = " & getDoubleToSqlStr(VerkObj.Geom2D_RotRad) & ","
                UpdateSQL &= "VS_Geom2D_SizeX = " & getDoubleToSqlStr(VerkObj.Geom2D_Size(0)) & ","
                UpdateSQL &= "VS_Geom2D_SizeY = " & getDoubleToSqlStr(VerkObj.Geom2D_Size(1)) & ","
                UpdateSQL &= "VS_Geom2D_ExtentsMinX = " & getDoubleToSqlStr(VerkObj.Geom2D_Extents.MinPoint.X) & ","
                UpdateSQL &= "VS_Geom2D_ExtentsMinY = " & getDoubleToSqlStr(VerkObj.Geom2D_Extents.MinPoint.Y) & ","
                UpdateSQL &= "VS_Geom2D_ExtentsMaxX = " & getDoubleToSqlStr(VerkObj.Geom2D_Extents.MaxPoint.X) & ","
                UpdateSQL &= "VS_Geom2D_ExtentsMaxY = " & getDoubleToSqlStr(VerkObj.Geom2D_Extents.MaxPoint.Y) & ","
                UpdateSQL &= "VS_Geom2D_Layer = '" & getTextToSqlStr(VerkObj.Geom2D_Layer) & "',"
                ' 3D-Geometrie
                UpdateSQL &= "VS_Geom3D_Z = " & getDoubleToSqlStr(VerkObj.Geom3D_Z) & " ,"
                UpdateSQL &= "VS_Geom3D_Z_RelToParent = " & getDoubleToSqlStr(VerkObj.Geom3D_Z_RelToParent) & " ,"
                UpdateSQL &= "VS_Geom3D_Layer = '" & getTextToSqlStr(VerkObj.Geom3D_Layer) & "',"
                ' Attributierung
                UpdateSQL &= "VS_Attributes ='" & getTextToSqlStr(VerkObj.getAttributesAsDbString(TrAct, AttSep1, AttSep2)) & "',"
                UpdateSQL &= "VS_SymbolName2D ='" & getTextToSqlStr(VerkObj.BlockName2D) & "',"
                UpdateSQL &= "VS_SymbolName3D ='" & getTextToSqlStr(VerkObj.BlockName3D) & "',"
                UpdateSQL &= "VS_Documentation ='" & getTextToSqlStr(VerkObj.ExternalDocs) & "'"
                ' The active-row filter limits the update to the current version; end-dated
                ' history rows with the same ID stay unchanged.
                UpdateSQL &= " WHERE VS_ID = '" & getTextToSqlStr(VerkObj.ID) & "'" & getFilterStr_ENDDATEempty()
                '
                ' Update des Datensatzes
                Select Case pDbConnType
                    Case 1
                        Call HMapDB.DBConn2.executeCommand(pDbConnType, UpdateSQL, False)
                    Case 2
                        Call HMapDB.DBConn2.executeCommand(pDbConnType, UpdateSQL, False)
                    Case 3
                        Call HMapDB.DBConn2.executeCommand(pDbConnType, UpdateSQL, False)
                End Select

                RetValue = True
                ' add to Spatial-Data-List
                If pDbSpatialExport Then
                    RetValue = SpatialList_addItem(VerkObj)
                End If
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unbekannter Fehler beim Speichern von Daten (ID: " & VerkObj.ID & ")", "TORTERIO.HMap.HMapVerkDB2.DBConn.saveObjToDb", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler)
            End Try
        End If
        '
        Return RetValue
    End Function
    '
    Private Shared Function deleteObjInDb_ForUpdate(ByVal ID As String, ByVal SaveDateStr As String) As Boolean
        ' Replaces rows ahead of a re-save. With HMapVerk_DeleteFromDB_byEndDate, active rows
        ' whose ID starts with ID are end-dated; otherwise all such rows are deleted. The result
        ' is True when the statement was issued or skipped, and False after an exception.
        Dim RetValue As Boolean = False
        ' delete Data-record
        If ID.Trim.Length >= 5 Then
            ' The enclosing length check skips IDs shorter than five characters with True; an
            ' empty ID would otherwise make the pattern '%' and reach every row.
            Try
                'physically delete or setting VS_ValidDateTimeEnd-Date?
                If My.Settings.HMapVerk_DeleteFromDB_byEndDate Then
                    'setting VS_ValidDateTimeEnd-Date
                    '
                    Dim DeleteSql As String = ""
                    ' Example: ID 'V00012' gives SET VS_ValidDateEnd to the run timestamp WHERE
                    ' VS_ID like 'V00012%' plus the no-end-date filter, closing the mast and the
                    ' rows under it in one statement.
                    DeleteSql = DeleteSql & "UPDATE " & TabName_VerkehrSymb & " SET VS_ValidDateEnd = '" & getEndDateStr(SaveDateStr) & "' "
                    DeleteSql = DeleteSql & "       WHERE VS_ID like '" & getTextToSqlStr(ID) & DBWildChar & "'" & getFilterStr_ENDDATEempty()
                    'execute Sql-command
                    Select Case pDbConnType
                        Case 1
                            Call HMapDB.DBConn2.executeCommand(pDbConnType, DeleteSql, False)
                        Case 2
                            Call HMapDB.DBConn2.executeCommand(pDbConnType, DeleteSql, False)
                        Case 3
                            Call HMapDB.DBConn2.executeCommand(pDbConnType, DeleteSql, False)
                    End Select
                Else
                    'physically delete Data-record
                    Select Case pDbConnType
                        Case 1
                            ' Physical deletion here has no end-date filter, so history rows under
                            ' the prefix are removed as well.
                            Dim DeleteSql As String = ""
                            DeleteSql = DeleteSql & "DELETE FROM " & TabName_VerkehrSymb
                            DeleteSql = DeleteSql & "       WHERE VS_ID like '" & getTextToSqlStr(ID) & DBWildChar & "'"
                            Call HMapDB.DBConn2.executeCommand(pDbConnType, DeleteSql, False)
                        Case 2
                            Dim DeleteSql As String = ""
                            DeleteSql = ""
                            ' Type 2 uses the DELETE * FROM form; types 1 and 3 use DELETE FROM.
                            DeleteSql &= "DELETE * FROM " & TabName_VerkehrSymb
                            DeleteSql &= "       WHERE VS_ID like '" & getTextToSqlStr(ID) & DBWildChar & "'"
                            Call HMapDB.DBConn2.executeCommand(pDbConnType, DeleteSql, False)
                        Case 3
                            Dim DeleteSql As String = ""
                            DeleteSql = ""
                            DeleteSql &= "DELETE FROM " & TabName_VerkehrSymb
                            DeleteSql &= "       WHERE VS_ID like '" & getTextToSqlStr(ID) & DBWildChar & "'"
                            Call HMapDB.DBConn2.executeCommand(pDbConnType, DeleteSql, False)
                    End Select
                End If
                RetValue = True
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unbekannter Fehler beim Löschen von Daten (ID: " & ID & ")", "TORTERIO.HMap.HMapVerkDB2.DBConn.deleteObjInDb_ForUpdate", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler)
            End Try
        Else
            RetValue = True
        End If
        '
        Return RetValue
    End Function
    '
    Private Shared Function deleteObjInDb_byUser(ByVal ID As String, ByVal SaveDateStr As String) As Boolean
        ' User-triggered deletion of an ID and everything under its prefix. The ID must start with
        ' 'B' or 'V' (any case) and have at least five characters; otherwise only an error message
        ' follows. With export on, every matching VS_ID is queued for spatial deletion first. Then
        ' the active rows are end-dated or deleted, depending on the setting.
        Dim RetValue As Boolean = False
        ' delete Data-record
        If (ID.ToUpper.StartsWith(IDStructureStart_BM) OrElse ID.ToUpper.StartsWith(IDStructureStart_VZ)) AndAlso ID.Length >= 5 Then
            '
            If pDbSpatialExport Then
                'delete all spatial data first
                Try
                    Select Case pDbConnType
                        Case 1
                            ' The SELECT has no end-date filter, so the IDs of history rows are
                            ' queued too; each branch closes its reader after use.
                            Dim SelSql As String = "SELECT DISTINCT VS_ID FROM " & TabName_VerkehrSymb & " WHERE VS_ID like '" & getTextToSqlStr(ID) & DBWildChar & "'"
                            Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelSql)
                            If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                                While (ReadSqr.Read())
                                    ' SpatialList_deleteItem drops duplicates, e.g. an ID reached
                                    ' both through its mast and through its own call.
                                    SpatialList_deleteItem(ReadSqr.Item(0).ToString)
                                End While
                            End If
                            If ReadSqr IsNot Nothing Then
                                ReadSqr.Close()
                            End If
                        Case 2
                            Dim SelSql As String = "SELECT DISTINCT VS_ID FROM " & TabName_VerkehrSymb & " WHERE VS_ID like '" & getTextToSqlStr(ID) & DBWildChar & "'"
                            Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelSql)
                            If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                                While (ReadSqr.Read())
                                    SpatialList_deleteItem(ReadSqr.Item(0).ToString)
                                End While
                            End If
                            If ReadSqr IsNot Nothing Then
                                ReadSqr.Close()
                            End If
                        Case 3
                            Dim SelSql As String = "SELECT DISTINCT VS_ID FROM " & TabName_VerkehrSymb & " WHERE VS_ID like '" & getTextToSqlStr(ID) & DBWildChar & "'"
                            Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelSql)
                            If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                                While (ReadSqr.Read())
                                    SpatialList_deleteItem(ReadSqr.Item(0).ToString)
                                End While
                            End If
                            If ReadSqr IsNot Nothing Then
                                ReadSqr.Close()
                            End If
                    End Select
                Catch ex As Exception
                    Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler beim Löschen von Spatial-Daten (ID: " & ID & ")", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler)
                End Try
            End If
            '
            'delete and add id to delete-list for later spatialImport
            Try
                'physically delete or setting VS_ValidDateTimeEnd-Date?
                If My.Settings.HMapVerk_DeleteFromDB_byEndDate Then
                    'setting VS_ValidDateTimeEnd-Date
                    '
                    Dim DeleteSql As String = ""
                    ' Same end-dating as in deleteObjInDb_ForUpdate, using the run timestamp or,
                    ' when that is empty, the current time.
                    DeleteSql = DeleteSql & "UPDATE " & TabName_VerkehrSymb & " SET VS_ValidDateEnd = '" & getEndDateStr(SaveDateStr) & "' "
                    DeleteSql = DeleteSql & "       WHERE VS_ID like '" & getTextToSqlStr(ID) & DBWildChar & "'" & getFilterStr_ENDDATEempty()
                    Select Case pDbConnType
                        Case 1
                            Call HMapDB.DBConn2.executeCommand(pDbConnType, DeleteSql, False)
                        Case 2
                            Call HMapDB.DBConn2.executeCommand(pDbConnType, DeleteSql, False)
                        Case 3
                            Call HMapDB.DBConn2.executeCommand(pDbConnType, DeleteSql, False)
                    End Select
                Else
                    'physically delete Data-record
                    Select Case pDbConnType
                        Case 1
                            Dim DeleteSql As String = ""
                            DeleteSql = DeleteSql & "DELETE FROM " & TabName_VerkehrSymb
                            ' Unlike deleteObjInDb_ForUpdate, physical deletion here is limited to
                            ' rows without an end date, so history rows stay.
                            DeleteSql = DeleteSql & "       WHERE VS_ID like '" & getTextToSqlStr(ID) & DBWildChar & "'" & getFilterStr_ENDDATEempty()
                            Call HMapDB.DBConn2.executeCommand(pDbConnType, DeleteSql, False)
                        Case 2
                            Dim DeleteSql As String = ""
                            DeleteSql = ""
                            DeleteSql &= "DELETE * FROM " & TabName_VerkehrSymb
                            DeleteSql &= "       WHERE VS_ID like '" & getTextToSqlStr(ID) & DBWildChar & "'" & getFilterStr_ENDDATEempty()
                            Call HMapDB.DBConn2.executeCommand(pDbConnType, DeleteSql, False)
                        Case 3
                            Dim DeleteSql As String = ""
                            DeleteSql = ""
                            DeleteSql &= "DELETE FROM " & TabName_VerkehrSymb
                            DeleteSql &= "       WHERE VS_ID like '" & getTextToSqlStr(ID) & DBWildChar & "'" & getFilterStr_ENDDATEempty()
                            Call HMapDB.DBConn2.executeCommand(pDbConnType, DeleteSql, False)
                    End Select
                End If
                ' True once the statement was issued without an exception.
                RetValue = True
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler beim Löschen von Daten (ID: " & ID & ")", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler)
            End Try
        Else
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehlerhafte ID beim Löschen von Daten (ID: " & ID & ")", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler)
        End If
        '
        Return RetValue
    End Function
    '
    Private Shared Function existsInDb(ByRef ID As String, ByVal includeDelMarkedRecords As Boolean) As Boolean
        ' Search Database if record with ID exists
        Dim RetValue As Boolean = False
        '
        If Not includeDelMarkedRecords Then
            ' Without includeDelMarkedRecords only rows lacking an end date count. The first
            ' returned VS_ID must equal ID in a .NET string comparison, which is case-sensitive.
            Select Case pDbConnType
                Case 1
                    Dim SelectSql As String = "SELECT DISTINCT VS_ID FROM " & TabName_VerkehrSymb & " WHERE VS_ID = '" & getTextToSqlStr(ID) & "'" & getFilterStr_ENDDATEempty()
                    Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelectSql)
                    If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                        Call ReadSqr.Read()
                        RetValue = (ReadSqr.Item(0).ToString = ID)
                    End If
                    If ReadSqr IsNot Nothing Then
                        ReadSqr.Close()
                    End If
                Case 2
                    Dim SelectSql As String = "SELECT DISTINCT VS_ID FROM " & TabName_VerkehrSymb & " WHERE VS_ID = '" & getTextToSqlStr(ID) & "'" & getFilterStr_ENDDATEempty()
                    Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelectSql)
                    If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                        Call ReadSqr.Read()
                        RetValue = (ReadSqr.Item(0).ToString = ID)
                    End If
                    If ReadSqr IsNot Nothing Then
                        ReadSqr.Close()
                    End If
                Case 3
                    Dim SelectSql As String = "SELECT DISTINCT VS_ID FROM " & TabName_VerkehrSymb & " WHERE VS_ID = '" & getTextToSqlStr(ID) & "'" & getFilterStr_ENDDATEempty()
                    Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelectSql)
                    If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                        Call ReadSqr.Read()
                        RetValue = (ReadSqr.Item(0).ToString = ID)
                    End If
                    If ReadSqr IsNot Nothing Then
                        ReadSqr.Close()
                    End If
            End Select
        Else
            ' With includeDelMarkedRecords every row counts, end-dated ones included; callers then
            ' keep such IDs instead of drawing new numbers.
            Select Case pDbConnType
                Case 1
                    Dim SelectSql As String = "SELECT DISTINCT VS_ID FROM " & TabName_VerkehrSymb & " WHERE VS_ID = '" & getTextToSqlStr(ID) & "'"
                    Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelectSql)
                    If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                        Call ReadSqr.Read()
                        RetValue = (ReadSqr.Item(0).ToString = ID)
                    End If
                    If ReadSqr IsNot Nothing Then
                        ReadSqr.Close()
                    End If
                Case 2
                    Dim SelectSql As String = "SELECT DISTINCT VS_ID FROM " & TabName_VerkehrSymb & " WHERE VS_ID = '" & getTextToSqlStr(ID) & "'"
                    Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelectSql)
                    If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                        Call ReadSqr.Read()
                        RetValue = (ReadSqr.Item(0).ToString = ID)
                    End If
                    If ReadSqr IsNot Nothing Then
                        ReadSqr.Close()
                    End If
                Case 3
                    Dim SelectSql As String = "SELECT DISTINCT VS_ID FROM " & TabName_VerkehrSymb & " WHERE VS_ID = '" & getTextToSqlStr(ID) & "'"
                    Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelectSql)
                    If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                        Call ReadSqr.Read()
                        RetValue = (ReadSqr.Item(0).ToString = ID)
                    End If
                    If ReadSqr IsNot Nothing Then
                        ReadSqr.Close()
                    End If
            End Select
        End If

        '
        Return RetValue
    End Function
    '
    Private Shared Function getNewID_MAST(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef MastObj As VerkehrObj_Mast) As String
        ' Next mast ID. It takes the highest six-character prefix among all 'V' rows, including
        ' views, signs and end-dated rows, so numbers in use are not handed out again. Example:
        ' highest 'V00012-003' gives prefix 'V00012', Mid from position 2 gives '00012', Val gives
        ' 12, so the next is 13 and the result 'V00013'. A table without 'V' rows gives 'V00001'.
        Dim RetValue As String = ""
        ' BEFESTIGUNG MIT GRÖSSTER FORTLAUFENDER NUMMER HERAUS SUCHEN
        Dim SearchIDLength As Short = IDStructureLength_Befestigung
        Dim FoundMaxID As String = ""
        ' SELECT Befestigung (Mast, Schilderbrücke, Masttraverse)
        Dim SelectSql As String = ""

        Select Case pDbConnType
            Case 1
                ' MAX works on text; all prefixes have the same length and zero padding, so text
                ' order equals numeric order.
                SelectSql = "SELECT MAX(SUBSTR(VS_ID,1," & SearchIDLength.ToString & ")) as MAX_VS_ID FROM " & TabName_VerkehrSymb
                SelectSql = SelectSql & " WHERE SUBSTR(VS_ID,1," & (IDStructureStart_VZ.Length).ToString & ") = '" & IDStructureStart_VZ & "'"
                Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelectSql)
                If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                    If (ReadSqr.Read) Then FoundMaxID = ReadSqr.Item(0).ToString
                End If
                If ReadSqr IsNot Nothing Then
                    ReadSqr.Close()
                End If
            Case 2
                SelectSql = "SELECT MAX(LEFT(VS_ID,"
                SelectSql &= SearchIDLength.ToString
                SelectSql &= ")) as MAX_VS_ID FROM "
                SelectSql &= TabName_VerkehrSymb
                SelectSql &= " WHERE LEFT(VS_ID,"
                SelectSql &= (IDStructureStart_VZ.Length).ToString
                SelectSql &= ") = '"
                SelectSql &= IDStructureStart_VZ
                SelectSql &= "'"
                Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelectSql)
                If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                    If (ReadSqr.Read) Then
                        FoundMaxID = ReadSqr.Item(0).ToString
                    End If
                End If
                If ReadSqr IsNot Nothing Then
                    ReadSqr.Close()
                End If
            Case 3
                SelectSql = "SELECT MAX(LEFT(VS_ID,"
                SelectSql &= SearchIDLength.ToString
                SelectSql &= ")) as MAX_VS_ID FROM "
                SelectSql &= TabName_VerkehrSymb
                SelectSql &= " WHERE LEFT(VS_ID,"
                SelectSql &= (IDStructureStart_VZ.Length).ToString
                SelectSql &= ") = '"
                SelectSql &= IDStructureStart_VZ
                SelectSql &= "'"
                Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelectSql)
                If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                    If (ReadSqr.Read) Then
                        FoundMaxID = ReadSqr.Item(0).ToString
                    End If
                End If
                If ReadSqr IsNot Nothing Then
                    ReadSqr.Close()
                End If
        End Select
        '
        If FoundMaxID = "" Then
            ' No 'V' row: 'V' & StrDup(4, "0") & "1" gives 'V00001'.
            RetValue = IDStructureStart_VZ & StrDup(IDStructureLength_Befestigung - 2, "0") & "1"
        Else
            Dim LastNr As Integer = CInt(Val(Mid(FoundMaxID, IDStructureStart_VZ.Length + 1)))
            LastNr = LastNr + 1
            ' Format with "00000" pads to five digits; numbers above 99999 produce IDs longer than
            ' IDStructureLength_Befestigung.
            RetValue = IDStructureStart_VZ & Format(LastNr, StrDup(IDStructureLength_Befestigung - 1, "0"))
        End If
        '
        Return RetValue
    End Function
    '
    Private Shared Function getNewID_BETRACHTUNG(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef BetrObj As VerkehrObj_Betrachtung) As String
        ' Next view ID under the view's parent mast. It searches IDs like '<mast>-%', takes the
        ' highest 10-character prefix and increments its last three digits. Example:
        ' 'V00012-003-000-001' gives prefix 'V00012-003', Mid from position 8 gives '003', result
        ' 'V00012-004'; a mast without child rows gives 'V00012-001'. End-dated rows take part, so
        ' numbers are not reused.
        Dim RetValue As String = ""
        '
        Dim ParentID As String = BetrObj.ParentObj.ID
        Dim SearchIDLength As Short = IDStructureLength_Befestigung + IDStructureLength_Betrachtung + IDStructureSeparator.Length
        Dim FoundMaxID As String = ""
        Dim SelectSql As String = ""

        Select Case pDbConnType
            Case 1
                SelectSql = "SELECT MAX(SUBSTR(VS_ID,1," & SearchIDLength.ToString & ")) as MAX_VS_ID FROM " & TabName_VerkehrSymb
                SelectSql = SelectSql & " WHERE VS_ID like '" & getTextToSqlStr(ParentID) & IDStructureSeparator & DBWildChar & "'"
                Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelectSql)
                If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                    If (ReadSqr.Read) Then FoundMaxID = ReadSqr.Item(0).ToString
                End If
                If ReadSqr IsNot Nothing Then
                    ReadSqr.Close()
                End If
            Case 2
                SelectSql = "SELECT MAX(LEFT(VS_ID,"
                SelectSql &= SearchIDLength.ToString
                SelectSql &= ")) as MAX_VS_ID FROM "
                SelectSql &= TabName_VerkehrSymb
                SelectSql &= " WHERE VS_ID like '"
                SelectSql &= getTextToSqlStr(ParentID) & IDStructureSeparator & DBWildChar
                SelectSql &= "'"
                Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelectSql)
                If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                    If (ReadSqr.Read) Then
                        FoundMaxID = ReadSqr.Item(0).ToString
                    End If
                End If
                If ReadSqr IsNot Nothing Then
                    ReadSqr.Close()
                End If
            Case 3
                SelectSql = "SELECT MAX(LEFT(VS_ID,"
                SelectSql &= SearchIDLength.ToString
                SelectSql &= ")) as MAX_VS_ID FROM "
                SelectSql &= TabName_VerkehrSymb
                SelectSql &= " WHERE VS_ID like '"
                SelectSql &= getTextToSqlStr(ParentID) & IDStructureSeparator & DBWildChar
                SelectSql &= "'"
                Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelectSql)
                If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                    If (ReadSqr.Read) Then
                        FoundMaxID = ReadSqr.Item(0).ToString
                    End If
                End If
                If ReadSqr IsNot Nothing Then
                    ReadSqr.Close()
                End If
        End Select
        '
        If FoundMaxID = "" Then
            RetValue = ParentID & IDStructureSeparator & StrDup(IDStructureLength_Betrachtung - 1, "0") & "1"
        Else
            Dim LastNr As Integer = CInt(Val(Mid(FoundMaxID, IDStructureLength_Befestigung + IDStructureSeparator.Length + 1)))
            LastNr = LastNr + 1
            RetValue = ParentID & IDStructureSeparator & Format(LastNr, StrDup(IDStructureLength_Betrachtung, "0"))
        End If
        '
        Return RetValue
    End Function
    '
    Private Shared Function getNewID_GROUP(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef GroupObj As VerkehrObj_VZ) As String
        ' Next group ID under GroupObj.ParentObj.ID: the highest 14-character prefix of IDs like
        ' '<view>-%', with the digits read from position 12. Loose-sign rows give '…-000'
        ' prefixes, so groups continue after the highest real group: with 'V00012-001-000-002' and
        ' 'V00012-001-003' the result is 'V00012-001-004'; with only loose signs it is
        ' 'V00012-001-001'.
        Dim RetValue As String = ""
        '
        Dim ParentID As String = GroupObj.ParentObj.ID
        Dim SearchIDLength As Short = IDStructureLength_Befestigung + IDStructureLength_Betrachtung + IDStructureLength_Gruppe + 2 * IDStructureSeparator.Length
        Dim FoundMaxID As String = ""
        '
        Dim SelectSql As String = ""
        Select Case pDbConnType
            Case 1
                ' No column alias here, unlike the mast and view queries; the value is read by
                ' position either way.
                SelectSql = "SELECT MAX(SUBSTR(VS_ID,1," & SearchIDLength.ToString & ")) FROM " & TabName_VerkehrSymb
                SelectSql = SelectSql & " WHERE VS_ID like '" & getTextToSqlStr(ParentID) & IDStructureSeparator & DBWildChar & "'"
                Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelectSql)
                If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                    If (ReadSqr.Read) Then FoundMaxID = ReadSqr.Item(0).ToString
                End If
                If ReadSqr IsNot Nothing Then
                    ReadSqr.Close()
                End If
            Case 2
                SelectSql = "SELECT MAX(LEFT(VS_ID,"
                SelectSql &= SearchIDLength.ToString
                SelectSql &= ")) FROM "
                SelectSql &= TabName_VerkehrSymb
                SelectSql &= " WHERE VS_ID like '"
                SelectSql &= getTextToSqlStr(ParentID) & IDStructureSeparator & DBWildChar
                SelectSql &= "'"
                Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelectSql)
                If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                    If (ReadSqr.Read) Then
                        FoundMaxID = ReadSqr.Item(0).ToString
                    End If
                End If
                If ReadSqr IsNot Nothing Then
                    ReadSqr.Close()
                End If
            Case 3
                SelectSql = "SELECT MAX(LEFT(VS_ID,"
                SelectSql &= SearchIDLength.ToString
                SelectSql &= ")) FROM "
                SelectSql &= TabName_VerkehrSymb
                SelectSql &= " WHERE VS_ID like '"
                SelectSql &= getTextToSqlStr(ParentID) & IDStructureSeparator & DBWildChar
                SelectSql &= "'"
                Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelectSql)
                If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                    If (ReadSqr.Read) Then
                        FoundMaxID = ReadSqr.Item(0).ToString
                    End If
                End If
                If ReadSqr IsNot Nothing Then
                    ReadSqr.Close()
                End If
        End Select
        '
        If FoundMaxID = "" Then
            RetValue = ParentID & IDStructureSeparator & StrDup(IDStructureLength_Gruppe - 1, "0") & "1"
        Else
            Dim LastNr As Integer = CInt(Val(Mid(FoundMaxID, IDStructureLength_Befestigung + IDStructureLength_Betrachtung + 2 * IDStructureSeparator.Length + 1)))
            LastNr = LastNr + 1
            RetValue = ParentID & IDStructureSeparator & Format(LastNr, StrDup(IDStructureLength_Gruppe, "0"))
        End If
        '
        Return RetValue
    End Function
    '
    Private Shared Function getNewID_VzGrouped(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef VzObj As VerkehrObj_VZ, ByRef GroupObj As VerkehrObj_VZ) As String
        ' Next member ID inside a group: the highest 18-character prefix of IDs like '<group>-%',
        ' with the digits read from position 16. Example: 'V00012-001-004-007' gives
        ' 'V00012-001-004-008'; an empty group gives 'V00012-001-004-001'.
        Dim RetValue As String = ""
        '
        Dim ParentID As String = GroupObj.ID
        Dim SearchIDLength As Short = IDStructureLength_Befestigung + IDStructureLength_Betrachtung + IDStructureLength_Gruppe + IDStructureLength_VZ + 3 * IDStructureSeparator.Length
        Dim FoundMaxID As String = ""
        '
        Dim SelectSql As String = ""
        Select Case pDbConnType
            Case 1
                SelectSql = "SELECT MAX(SUBSTR(VS_ID,1," & SearchIDLength.ToString & ")) FROM " & TabName_VerkehrSymb
                SelectSql = SelectSql & " WHERE VS_ID like '" & getTextToSqlStr(ParentID) & IDStructureSeparator & DBWildChar & "'"
                Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelectSql)
                If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                    If (ReadSqr.Read) Then FoundMaxID = ReadSqr.Item(0).ToString
                End If
                If ReadSqr IsNot Nothing Then
                    ReadSqr.Close()
                End If
            Case 2
                SelectSql = "SELECT MAX(LEFT(VS_ID,"
                SelectSql &= SearchIDLength.ToString
                SelectSql &= ")) FROM "
                SelectSql &= TabName_VerkehrSymb
                SelectSql &= " WHERE VS_ID like '"
                SelectSql &= getTextToSqlStr(ParentID) & IDStructureSeparator & DBWildChar
                SelectSql &= "'"
                Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelectSql)
                If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                    If (ReadSqr.Read) Then
                        FoundMaxID = ReadSqr.Item(0).ToString
                    End If
                End If
                If ReadSqr IsNot Nothing Then
                    ReadSqr.Close()
                End If
            Case 3
                SelectSql = "SELECT MAX(LEFT(VS_ID,"
                SelectSql &= SearchIDLength.ToString
                SelectSql &= ")) FROM "
                SelectSql &= TabName_VerkehrSymb
                SelectSql &= " WHERE VS_ID like '"
                SelectSql &= getTextToSqlStr(ParentID) & IDStructureSeparator & DBWildChar
                SelectSql &= "'"
                Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelectSql)
                If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                    If (ReadSqr.Read) Then
                        FoundMaxID = ReadSqr.Item(0).ToString
                    End If
                End If
                If ReadSqr IsNot Nothing Then
                    ReadSqr.Close()
                End If
        End Select
        '
        If FoundMaxID = "" Then
            RetValue = ParentID & IDStructureSeparator & StrDup(IDStructureLength_VZ - 1, "0") & "1"
        Else
            Dim LastNr As Integer = CInt(Val(Mid(FoundMaxID, IDStructureLength_Befestigung + IDStructureLength_Betrachtung + IDStructureLength_Gruppe + 3 * IDStructureSeparator.Length + 1)))
            LastNr = LastNr + 1
            RetValue = ParentID & IDStructureSeparator & Format(LastNr, StrDup(IDStructureLength_VZ, "0"))
        End If
        '
        Return RetValue
    End Function
    '
    Private Shared Function getNewID_VzNotGrouped(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef VzObj As VerkehrObj_VZ, ByRef BetrObj As VerkehrObj_Betrachtung) As String
        ' Next loose-sign ID. The view ID plus '-000' acts as a pseudo-group, so view 'V00012-001'
        ' searches 'V00012-001-000-%'. The highest 'V00012-001-000-005' gives
        ' 'V00012-001-000-006', and no match gives 'V00012-001-000-001'.
        Dim RetValue As String = ""
        '
        Dim ParentID As String = BetrObj.ID & IDStructureSeparator & StrDup(IDStructureLength_Gruppe, "0")
        Dim SearchIDLength As Short = IDStructureLength_Befestigung + IDStructureLength_Betrachtung + IDStructureLength_Gruppe + IDStructureLength_VZ + 3 * IDStructureSeparator.Length
        Dim FoundMaxID As String = ""
        '
        Dim SelectSql As String = ""
        Select Case pDbConnType
            Case 1
                SelectSql = "SELECT MAX(SUBSTR(VS_ID,1," & SearchIDLength.ToString & ")) as MAX_VS_ID FROM " & TabName_VerkehrSymb
                SelectSql = SelectSql & " WHERE VS_ID like '" & getTextToSqlStr(ParentID) & IDStructureSeparator & DBWildChar & "'"
                Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelectSql)
                If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                    If (ReadSqr.Read) Then FoundMaxID = ReadSqr.Item(0).ToString
                End If
                If ReadSqr IsNot Nothing Then
                    ReadSqr.Close()
                End If
            Case 2
                SelectSql = "SELECT MAX(LEFT(VS_ID,"
                SelectSql &= SearchIDLength.ToString
                SelectSql &= ")) as MAX_VS_ID FROM "
                SelectSql &= TabName_VerkehrSymb
                SelectSql &= " WHERE VS_ID like '"
                SelectSql &= getTextToSqlStr(ParentID) & IDStructureSeparator & DBWildChar
                SelectSql &= "'"
                Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelectSql)
                If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                    If (ReadSqr.Read) Then
                        FoundMaxID = ReadSqr.Item(0).ToString
                    End If
                End If
                If ReadSqr IsNot Nothing Then
                    ReadSqr.Close()
                End If
            Case 3
                SelectSql = "SELECT MAX(LEFT(VS_ID,"
                SelectSql &= SearchIDLength.ToString
                SelectSql &= ")) as MAX_VS_ID FROM "
                SelectSql &= TabName_VerkehrSymb
                SelectSql &= " WHERE VS_ID like '"
                SelectSql &= getTextToSqlStr(ParentID) & IDStructureSeparator & DBWildChar
                SelectSql &= "'"
                Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelectSql)
                If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                    If (ReadSqr.Read) Then
                        FoundMaxID = ReadSqr.Item(0).ToString
                    End If
                End If
                If ReadSqr IsNot Nothing Then
                    ReadSqr.Close()
                End If
        End Select
        '
        If FoundMaxID = "" Then
            RetValue = ParentID & IDStructureSeparator & StrDup(IDStructureLength_VZ - 1, "0") & "1"
        Else
            Dim LastNr As Integer = CInt(Val(Mid(FoundMaxID, IDStructureLength_Befestigung + IDStructureLength_Betrachtung + IDStructureLength_Gruppe + 3 * IDStructureSeparator.Length + 1)))
            LastNr = LastNr + 1
            RetValue = ParentID & IDStructureSeparator & Format(LastNr, StrDup(IDStructureLength_VZ, "0"))
        End If
        '
        Return RetValue
    End Function
    '
    Private Shared Function getNewID_BODENMARKIERUNG(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef BmObj As VerkehrObj_BMBase) As String
        ' Next road-marking ID: the numeric maximum of the part after 'B' across all 'B' rows,
        ' end-dated ones included, plus one, padded to seven digits. Example: highest 'B0000041'
        ' gives 'B0000042', and no rows give 'B0000001'. A NULL or non-numeric maximum reads as 0
        ' through Val and also gives 'B0000001'.
        Dim RetValue As String = ""
        '
        Dim SearchIDLength As Short = IDStructureLength_Bodenmarkierung
        Dim FoundMaxID As Integer = 0
        '
        ' SELECT Bodenmarkierung
        Dim SelectSql As String = ""
        Select Case pDbConnType

            Case 1
                ' Each dialect converts the suffix to a number before MAX (TO_NUMBER, val(mid()),
                ' CAST AS INT), so the maximum is taken numerically.
                SelectSql = "SELECT MAX(TO_NUMBER(SUBSTR(VS_ID," & (IDStructureStart_BM.Length + 1).ToString & "))) as MAX_VS_ID FROM " & TabName_VerkehrSymb
                SelectSql &= " WHERE SUBSTR(VS_ID,1," & (IDStructureStart_BM.Length).ToString & ") = '" & IDStructureStart_BM & "'"
                Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelectSql)
                If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                    If (ReadSqr.Read) Then FoundMaxID = CInt(Val(ReadSqr.Item(0).ToString))
                End If
                If ReadSqr IsNot Nothing Then
                    ReadSqr.Close()
                End If
            Case 2
                SelectSql = "SELECT MAX(val(mid(VS_ID,"
                SelectSql &= (IDStructureStart_BM.Length + 1).ToString
                SelectSql &= "))) as MAX_VS_ID FROM "
                SelectSql &= TabName_VerkehrSymb
                SelectSql &= " WHERE LEFT(VS_ID,"
                SelectSql &= (IDStructureStart_BM.Length).ToString
                SelectSql &= ") = '"
                SelectSql &= IDStructureStart_BM
                SelectSql &= "'"
                Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelectSql)
                If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                    If (ReadSqr.Read) Then FoundMaxID = CInt(Val(ReadSqr.Item(0).ToString))
                End If
                If ReadSqr IsNot Nothing Then
                    ReadSqr.Close()
                End If
            Case 3
                SelectSql = "SELECT MAX(CAST(SUBSTRING(VS_ID,"
                SelectSql &= (IDStructureStart_BM.Length + 1).ToString
                SelectSql &= ",99) as INT)) as MAX_VS_ID FROM "
                SelectSql &= TabName_VerkehrSymb
                SelectSql &= " WHERE LEFT(VS_ID,"
                SelectSql &= (IDStructureStart_BM.Length).ToString
                SelectSql &= ") = '"
                SelectSql &= IDStructureStart_BM
                SelectSql &= "'"
                Dim ReadSqr As System.Data.Common.DbDataReader = HMapDB.DBConn2.getDataReaderFromDB(pDbConnType, SelectSql)
                If (ReadSqr IsNot Nothing AndAlso ReadSqr.HasRows) Then
                    If (ReadSqr.Read) Then FoundMaxID = CInt(Val(ReadSqr.Item(0).ToString))
                End If
                If ReadSqr IsNot Nothing Then
                    ReadSqr.Close()
                End If
        End Select
        '
        If FoundMaxID = 0 Then
            ' StrDup(6, "0") between 'B' and '1' gives 'B0000001'.
            RetValue = IDStructureStart_BM & StrDup(IDStructureLength_Bodenmarkierung - 2, "0") & "1"
        Else
            Dim LastNr As Integer = FoundMaxID + 1
            RetValue = IDStructureStart_BM & Format(LastNr, StrDup(IDStructureLength_Bodenmarkierung - 1, "0"))
        End If
        '
        Return RetValue
    End Function
    '
    Private Shared Function getFilterStr_ENDDATEempty() As String
        ' Returns an AND clause with a leading space that selects rows without an end date in the
        ' current dialect; type 3 treats NULL and '' alike through ISNULL. It is appended directly
        ' after a WHERE condition, and an unknown dialect returns ''.
        Dim RetValue As String = ""
        '
        Select Case pDbConnType
            Case 1
                RetValue = " AND (concat(VS_ValidDateEnd,'') IS NULL)"
            Case 2
                RetValue = " AND ('' + VS_ValidDateEnd = '')"
            Case 3
                RetValue = " AND (ISNULL(VS_ValidDateEnd,'') = '')"
        End Select
        '
        Return RetValue
    End Function
    '
    Private Shared Function getFilterStr_ENDDATEgreaterThan(ByVal DateTimeStr As String) As String
        ' Current-or-future filter: rows without an end date or with one later than DateTimeStr.
        ' Both sides are 14-digit yyyyMMddHHmmss strings, so text order is time order, and a row
        ' ending one second after DateTimeStr still passes.
        Dim RetValue As String = ""
        '
        Select Case pDbConnType
            Case 1
                RetValue = " AND ((concat(VS_ValidDateEnd,'') IS NULL) or (VS_ValidDateEnd > '" & DateTimeStr & "'))"
            Case 2
                RetValue = " AND (( ('' + VS_ValidDateEnd) = '') or (('' + VS_ValidDateEnd) > '" & DateTimeStr & "'))"
            Case 3
                RetValue = " AND ((ISNULL(VS_ValidDateEnd,'') = '') or (ISNULL(VS_ValidDateEnd,'') > '" & DateTimeStr & "'))"
        End Select
        '
        Return RetValue
    End Function
    '
    Private Shared Function getEndDateStr(ByVal SaveDateStr As String) As String
        ' An empty or whitespace-only SaveDateStr falls back to the current time in the same
        ' 14-digit format.
        Dim RetValue As String = SaveDateStr.Trim
        If RetValue.Length <= 0 Then
            RetValue = Format(Now, "yyyyMMddHHmmss")
        End If
        Return RetValue
    End Function
    '
    Private Shared Function getDoubleToSqlStr(ByVal Val As Double) As String
        ' Double.ToString follows the current culture; under a comma-decimal culture 1234.5
        ' becomes '1234,5', which this turns into '1234.5' for the SQL text.
        Return Val.ToString.Replace(",", ".")
    End Function
    '
    Private Shared Function getTextToSqlStr(ByVal Txt As String) As String
        ' Nothing becomes '', and single quotes are doubled so the text stays one SQL literal:
        ' "Bahnhof's" becomes "Bahnhof''s".
        If Txt Is Nothing Then Return ""
        Return Txt.Replace("'", "''")
    End Function
End Class
