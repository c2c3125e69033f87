' Handles road-marking objects that link drawing geometry to database records. VerkehrObj_BMBase
' reports its type as road marking and has no parent object. It keeps its database ID both in a
' "DB_ID" attribute and in extended entity data under a fixed registered application name.
' convertBMtoBlock runs a fixed sequence: getAllObjects collects the group's entities,
' getNewFilename_BODENMARKIERUNG picks the next numbered DWG in the configured directory, and the
' entities are cloned into a side database saved as that file. The file is then inserted into the
' open drawing, the originals are erased, and saveEED is run on the new reference. The three
' subclasses only pass their constructors through, and VerkehrObj_BMPoint can also set
' isPreparedForSpatialDB.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn

''' <summary>
''' Abgeleitetes Objekt der Klasse VerkehrObj_Base
''' </summary>
Public Class VerkehrObj_BMBase
    Inherits VerkehrObj_Base


    ''' <summary>
    ''' Defaults to False; in the code shown it is only set by the three-argument constructor of
    ''' VerkehrObj_BMPoint.
    ''' </summary>
    Friend isPreparedForSpatialDB As Boolean = False

    ''' <summary>
    ''' Konstruktor...checken, was gemacht werden muss
    ''' </summary>
    Public Sub New()
        ' Everything is initialised by the base class; this class adds no state beyond
        ' isPreparedForSpatialDB.
        MyBase.New()
    End Sub


    ''' <summary>
    ''' The transaction and entity go straight to the base constructor, which sets up pID, GeomObjID
    ''' and the group ID used here.
    ''' </summary>
    Public Sub New(ByRef TrAct As Transaction, ByRef Ent As Entity)
        MyBase.New(TrAct, Ent)
    End Sub


    ''' <summary>
    ''' Gibt an, ob es sich um ein Objekt des Types "Bodenmarkierung" handelt
    ''' </summary>
    Public Overrides ReadOnly Property isTypeBM() As Boolean
        Get
            ' getAllObjects checks this value in its fallback branch, so subclasses that keep True
            ' stay eligible for single-entity selection.
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Gibt an, ob es sich um ein Objekt des Types "Verkehrszeichen" handelt
    ''' </summary>
    Public Overrides ReadOnly Property isTypeVZ() As Boolean
        Get
            Return False
        End Get
    End Property


    ''' <summary>
    ''' Matches getParentObj below, which returns Nothing for every road marking.
    ''' </summary>
    Friend Overrides ReadOnly Property hasToHaveParent() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Holt übergeordnetes Objekt (quadratische oder rechteckige ZSF-Linie)
    ''' ===> gibt es bei Bodenmarkierungen nicht
    ''' </summary>
    Public Overrides Function getParentObj(ByRef TrAct As Transaction, ByRef VerkObjs As VerkehrObjects, _
                                           ByVal Reset As Boolean) As VerkehrObj_Base
        ' Callers must expect Nothing here and must not treat it as a lookup failure.
        Return Nothing
    End Function

    ''' <summary>
    ''' Setzt/Löscht Objekt-ID mit DB-ID
    ''' ===> Wert wird im Attribut gespeichert !!!!! (setID bei VerkObj_Base nicht überschreiben)
    ''' </summary>
    Friend Overrides Function setID(ByRef TrAct As Transaction, ByVal IDStr As String) As Boolean
        ' The result comes only from saveEED, so a successful attribute write followed by a failed
        ' EED write still returns False.
        Dim bRetVal As Boolean = False
        Try

            ' pID is updated before any database write, so after an exception the object holds the
            ' new ID even if the drawing does not.
            pID = IDStr

            ' The DXF name "INSERT" marks a block reference; only those get the attribute, while
            ' every other entity carries the ID only in EED.
            If GeomObjID.ObjectClass.DxfName = "INSERT" Then
                Dim BrefObj As BlockReference = getObjectByObjectID(TrAct, GeomObjID, OpenMode.ForRead)
                BlockRefSetAttValue(TrAct, BrefObj.AttributeCollection, "DB_ID", IDStr, False, False)
            End If

            'EED-Informationen setzen

            bRetVal = saveEED(TrAct)

        Catch ex As Exception
            ' Exceptions are logged and swallowed, so the caller only sees the False return value.
            TORTERIOMessaging.MessageAdd("Fehler bei Speichern des ID-Wertes in Attribut", _
                                    "TORTERIO.HMap.HMapVerkDB2.VerkehrObj_Base.setID", ex, _
                                    TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try

        Return bRetVal

    End Function


    ''' <summary>
    ''' Liefert Bodenmarkierungsgruppen-Wert aus ERWEITERTEM ATTRIBUT der Bodenmarkierung
    ''' </summary>
    Public ReadOnly Property HMapInternalBMGroupID() As String
        Get
            ' This value is also used as the EED application name when getAllObjects selects the
            ' objects of a group.
            Return pVerkehrBMGroupID
        End Get
    End Property

    ''' <summary>
    ''' Speichert die DB-Info als EED-Information am Bodenmarkierungsobjekt
    ''' </summary>
    Private Function saveEED(ByRef TrAct As Transaction) As Boolean
        ' Writes one XData block, namely the application name followed by the text "DB_ID:" plus
        ' pID. For pID "4711" the stored string is "DB_ID:4711".
        Dim bReturn As Boolean = False
        Try
            ' A new buffer is built on each call, so assigning it to XData replaces this
            ' application's earlier entry instead of adding to it.
            Dim EEDBuffer As New ResultBuffer
            EEDBuffer.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "HMap_BodenMarkierung_DBInterface2"))
            EEDBuffer.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, "DB_ID:" & pID))

            ' The entity is opened for write in the caller's transaction, so the EED only persists
            ' if that transaction is committed.
            Dim objE As Entity = getObjectByObjectID(TrAct, GeomObjID, OpenMode.ForWrite)

            Try
                objE.XData = EEDBuffer
                bReturn = True
            Catch exE1 As Exception
                'if Error = RegAppID not registered, register that ID in the Database and redo
                If exE1.Message.ToUpper Like "EREGAPPIDNOT*" Then
                    ' The table is opened for write only on this error path, so the normal case
                    ' never touches it.
                    Dim rat As RegAppTable = TrAct.GetObject(objE.Database.RegAppTableId, OpenMode.ForWrite, False)

                    ' The Has check stops a second record with the same name from being added if
                    ' the table already contains it.
                    If Not rat.Has("HMap_BodenMarkierung_DBInterface2") Then
                        Dim ratr As RegAppTableRecord = New RegAppTableRecord
                        ratr.Name = "HMap_BodenMarkierung_DBInterface2"
                        rat.Add(ratr)
                        ' Registering the new record with the transaction makes it commit or roll
                        ' back together with the XData.
                        TrAct.TransactionManager.AddNewlyCreatedDBObject(ratr, True)
                    End If
                End If

                'Finally set the EED Data
                objE.XData = EEDBuffer
                ' If the second assignment throws as well, the outer Catch logs the error and the
                ' function returns False.
                bReturn = True

            End Try

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Speichern der Datenbank-Informationen an die Bodenmarkierung", _
                                             "TORTERIO.HMap.HMapVerkDB2.VerkehrObj_BMBase.saveEED", ex, _
                                             TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try

        Return bReturn
    End Function


    ''' <summary>
    ''' Liefert ein SelectionSet, das alle Objekte enthält, die denselben BodenmarkierungsgruppenID-Wert haben
    ''' ===> Wert wird im XData gespeichert !!!!! (müsste überschrieben werden)
    ''' </summary>
    Public Function getAllObjects(ByRef AcadDocED As Editor) As SelectionSet
        ' Objects that share the group ID in their EED application name are preferred. When there
        ' are none, an ungrouped road-marking block reference falls back to a set holding only
        ' itself. In every other case the result is Nothing.
        Dim SelSet As SelectionSet = Nothing

        Try

            'Erst einmal die per XData selektierten Objekte rausschreiben....
            Dim SS As SelectionSet = TORTERIOAcTools.getSelectionSet_ByEEDAppName(AcadDocED, Me.HMapInternalBMGroupID, False, "", False)
            ' An empty selection set is treated the same as no set, so the fallback can still
            ' apply.
            If Not SS Is Nothing AndAlso SS.GetObjectIds().Length > 0 Then
                SelSet = SS
            Else
                ' The fallback applies only when the group ID is empty and the geometry is a valid
                ' block reference.
                If Me.isTypeBM AndAlso _
                   Me.HMapInternalBMGroupID = "" AndAlso _
                   Me.GeomObjID.IsValid AndAlso _
                   Me.GeomObjID.ObjectClass.DxfName = "INSERT" _
                    Then
                    ' Setting the implied selection and reading it back turns a single ObjectId
                    ' into a SelectionSet. This changes the editor's pickfirst set, which
                    ' convertBMtoBlock clears again before inserting.
                    AcadDocED.SetImpliedSelection(New ObjectId() {Me.GeomObjID})
                    SelSet = AcadDocED.SelectImplied().Value()
                Else
                    SelSet = Nothing
                End If

            End If

        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Fehler bei Abfrage der zugehörigen Objekte zu Bodenmarkierung " & _
                                    "(ID='" & Me.HMapInternalBMGroupID & "')", _
                                    "TORTERIO.HMap.HMapVerkDB2.VerkehrObj_BMBase.getAllObjects", ex, _
                                    TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try

        Return SelSet
    End Function

    ''' <summary>
    ''' Konvertiert eine zur Bodenmarkierung zugeordnete Polylinien in eine Block-Referenz des Bodenmarkierungstyps
    ''' </summary>
    Public Function convertBMtoBlock(ByRef AcadDocED As Editor) As ObjectId
        ' Stays ObjectId.Null on every path except a committed insertion with saved EED.
        Dim retVal As ObjectId = ObjectId.Null

        'Punkt, an dem der Block gesetzt werden muss
        Dim BMBasePoint As Point3d = Nothing
        'Suchen wir mal die gesperrten Bodenmarkierungs-Blöcke. Wenn einer mit gleicher ID vorhanden ist
        'diesen mit auslesen und in den neuen Block übernehmen
        Dim strBMIDLocked As String = ""
        ' The selection decides both which entities go into the block file and which are erased
        ' from the drawing afterwards.
        Dim SS As SelectionSet = getAllObjects(AcadDocED)
        If Not SS Is Nothing AndAlso SS.GetObjectIds().Length > 0 Then

            'Namen des Bodenmarkierungsbocks ermitteln (B0000001.DWG). Wenn es nicht solch eine Datei im Kartenverzeichnis gibt
            'abbrechen
            Dim sBMFilename As String = getNewFilename_BODENMARKIERUNG()
            ' An empty name means the directory setting is missing or invalid; that case is
            ' already logged, and nothing else happens.
            If sBMFilename.Length > 0 Then

                'Kopieren und Block-Konverieren in neuer Zeichnung
                Dim dbBM As Database = Nothing
                Try

                    ' A new in-memory database with default content serves as the block file
                    ' without opening a document.
                    dbBM = New Database(True, True)
                    Dim idBMMSpaceID As ObjectId = getModelSpaceID(dbBM)
                    Dim idMap As IdMapping = New IdMapping()
                    Dim ObjIDCol As New ObjectIdCollection(SS.GetObjectIds)
                    ' The entities are cloned into the side database's model space. idMap records
                    ' which clone belongs to which source, and Ignore keeps existing records such
                    ' as layers in the target.
                    dbBM.WblockCloneObjects(ObjIDCol, idBMMSpaceID, _
                                            idMap, DuplicateRecordCloning.Ignore, False)

                    ' This transaction belongs to the side database, not to the document.
                    Dim objTrans As Transaction = dbBM.TransactionManager.StartTransaction()
                    ' The block file takes the drawing units of the source database so both use
                    ' the same units.
                    dbBM.Insunits = SS.GetObjectIds()(0).Database.Insunits

                    ' The layer is created lazily, once, when the first cloned entity on layer "0"
                    ' is found.
                    Dim idLayerBM As ObjectId = ObjectId.Null

                    For Each sourceId As ObjectId In SS.GetObjectIds
                        Dim targetId As ObjectId = idMap(sourceId).Value
                        Dim objDBO As DBObject = objTrans.GetObject(targetId, OpenMode.ForRead)
                        Dim objEnt As Entity = TryCast(objDBO, Entity)
                        If Not objEnt Is Nothing Then
                            'Wenn auf Layer 0, Layer ändern
                            If objEnt.Layer = "0" Then
                                If Not idLayerBM.IsValid Then
                                    idLayerBM = createLayer(objTrans, dbBM, _
                                                              "P_VT_MA_VBBL_F_LP$_____$BodenmarkierungBlockNoPlot", _
                                                              252, _
                                                              -1, 0, _
                                                              "", False, True, 0)
                                End If
                                ' The entity was opened for read above, so it is reopened for
                                ' write to change its layer.
                                CType(objTrans.GetObject(targetId, OpenMode.ForWrite), Entity).LayerId = idLayerBM
                            End If

                            'Falls einen Blockreferenz, vorhandene DB-ID lesen
                            Dim BrefObj As BlockReference = TryCast(objEnt, BlockReference)
                            ' Only cloned block references that have a "DB_IDSTR" attribute are
                            ' handled. If several have one, the value from the last one is kept.
                            If Not BrefObj Is Nothing AndAlso Not TORTERIOAcTools.BlockRefGetAttRef(objTrans, BrefObj.AttributeCollection, "DB_IDSTR", OpenMode.ForRead) Is Nothing Then

                                'DB-IDstring merken
                                strBMIDLocked = TORTERIOAcTools.BlockRefGetAttValue(objTrans, BrefObj.AttributeCollection, "DB_IDSTR").Trim


                                'Attribute "DB_ID", "DB_IDSTR", "DATE_START" und "DATE_END" löschen
                                For Each attId As ObjectId In BrefObj.AttributeCollection
                                    Dim AttRef As AttributeReference = objTrans.GetObject(attId, OpenMode.ForRead)

                                    ' These four tags are removed from the cloned references;
                                    ' DB_ID and DB_IDSTR are added back below as empty definitions
                                    ' of the new block.
                                    Select Case AttRef.Tag.ToUpper
                                        Case "DB_ID"
                                            AttRef.UpgradeOpen()
                                            AttRef.Erase()
                                        Case "DB_IDSTR"
                                            AttRef.UpgradeOpen()
                                            AttRef.Erase()
                                        Case "DATE_START"
                                            AttRef.UpgradeOpen()
                                            AttRef.Erase()
                                        Case "DATE_END"
                                            AttRef.UpgradeOpen()
                                            AttRef.Erase()
                                    End Select

                                Next


                            End If

                        End If
                    Next

                    ' idMap is no longer needed once every clone has been visited, so it is
                    ' disposed here.
                    If Not idMap Is Nothing Then
                        idMap.Dispose()
                        idMap = Nothing
                    End If

                    'Punkt des Blocks angeben ...mittig der BM
                    dbBM.UpdateExt(True)
                    Dim pntMin As Point3d = dbBM.Extmin
                    Dim pntMax As Point3d = dbBM.Extmax
                    BMBasePoint = New Point3d((pntMin.X + pntMax.X) / 2, _
                                              (pntMin.Y + pntMax.Y) / 2, _
                                              (pntMin.Z + pntMax.Z) / 2)
                    ' The file's insertion base equals the point where it is inserted later, so
                    ' with scale 1 and rotation 0 the content lands where the originals were.
                    dbBM.Insbase = BMBasePoint

                    'Attribut "DB_ID" hizufügen (momentan noch leer)
                    Dim newAttDef As AttributeDefinition = Nothing
                    Dim TmpBlockTRec As BlockTableRecord = objTrans.GetObject(idBMMSpaceID, OpenMode.ForWrite)
                    ' The text is empty and the prompt is "---", so the ID is only filled in later
                    ' by setID or by the DB_IDSTR transfer below.
                    newAttDef = New AttributeDefinition(BMBasePoint, "", "DB_ID", "---", dbBM.Textstyle)
                    newAttDef.Height = 1
                    newAttDef.Invisible = True
                    TmpBlockTRec.AppendEntity(newAttDef)
                    objTrans.AddNewlyCreatedDBObject(newAttDef, True)

                    'Attribut "DB_IDSTR" hizufügen (momentan noch leer)
                    newAttDef = New AttributeDefinition(BMBasePoint, "", "DB_IDSTR", "---", dbBM.Textstyle)
                    newAttDef.Height = 1
                    newAttDef.Invisible = True
                    TmpBlockTRec.AppendEntity(newAttDef)
                    objTrans.AddNewlyCreatedDBObject(newAttDef, True)

                    ' The commit must come before SaveAs, otherwise the new attribute definitions
                    ' would be missing from the file.
                    objTrans.Commit()
                    objTrans.Dispose()

                    'Als DWG abspeichern
                    dbBM.SaveAs(sBMFilename, DwgVersion.Current)
                    ' CloseInput(True) reads the whole database into memory before it is disposed
                    ' in Finally.
                    dbBM.CloseInput(True)


                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd("Fehler bei Speicherung der Bodenmarkierung als Block " & _
                                            "(HMapID = '" & Me.HMapInternalBMGroupID & "')", _
                                            "TORTERIO.HMap.HMapVerkDB2.DBConn.saveToDb_BODENMARKIERUNG", ex, _
                                            TORTERIOMessaging.MsgTypes.All, False, Nothing)

                Finally
                    ' The side database is disposed whether or not saving succeeded.
                    If Not dbBM Is Nothing Then dbBM.Dispose()
                End Try


                'Block einfügen
                Dim AcDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
                Dim AcTrAct As Transaction = Nothing
                Try

                    Dim Db As Database = AcadDocED.Document.Database

                    ' The document is locked so its database can be changed from this context. The
                    ' lock is released in Finally after the transaction is disposed.
                    AcDocLock = AcadDocED.Document.LockDocument()
                    AcTrAct = Db.TransactionManager.StartTransaction()

                    ' This clears the pickfirst set, including any implied selection left by the
                    ' getAllObjects fallback.
                    AcadDocED.SetImpliedSelection(New ObjectId() {})
                    Dim AcMSPRecord As BlockTableRecord

                    AcMSPRecord = getModelSpace(AcTrAct, Db, OpenMode.ForWrite)
                    Dim idLayerBM As ObjectId = createLayer(AcTrAct, Db, _
                                                            "P_VT_MA_VBBL_F_LP$_____$BodenmarkierungBlock", _
                                                            252, _
                                                            -1, 0, _
                                                            "", True, True, 0)
                    ' The file written above is inserted at the same base point, with unit scale
                    ' and no rotation, on the block layer created just before.
                    Dim idBMBlockRef As ObjectId = BlockRefInsert(AcTrAct, AcMSPRecord, sBMFilename, _
                                                                  BMBasePoint, idLayerBM, _
                                                                  New Scale3d(1, 1, 1), 0, True, _
                                                                  TORTERIOMessaging.MsgTypes.All)
                    ' An invalid ObjectId means the insertion failed; the originals are then left
                    ' in place and an error is logged.
                    If idBMBlockRef.IsValid Then


                        'Prüfen, ob Objekte mit BodenmarkierungsID in der Zeichnung vorhanden sind und diese löschen
                        For Each tmpObjID As ObjectId In SS.GetObjectIds
                            If tmpObjID.IsValid AndAlso Not tmpObjID.IsErased Then
                                AcTrAct.GetObject(tmpObjID, OpenMode.ForWrite).Erase()
                            End If
                        Next

                        'Jetzt noch den DB-ID-Wert des gesperrten BodenmarkierungsBlockrefenzes eintragen
                        'sofern das bisher nicht geschehen ist. 
                        If strBMIDLocked <> "" Then
                            Dim BrefObj As BlockReference = getObjectByObjectID(AcTrAct, idBMBlockRef, OpenMode.ForRead)
                            BlockRefSetAttValue(AcTrAct, BrefObj.AttributeCollection, "DB_IDSTR", strBMIDLocked, False, False)
                        End If

                        Dim OrigGeomObjID As ObjectId = Me.GeomObjID
                        Me.GeomObjID = idBMBlockRef  'So könnte das EED gesichert werden
                        ' Commit happens only if the EED was saved. Otherwise disposing the
                        ' transaction discards the insertion, the erasing and the attribute value,
                        ' while the written DWG file stays in the directory, and the object points
                        ' at its original geometry again.
                        If saveEED(AcTrAct) Then
                            ' The new reference's ID is returned only after the EED has been
                            ' saved.
                            retVal = idBMBlockRef
                            AcTrAct.Commit()
                        Else
                            Me.GeomObjID = OrigGeomObjID
                        End If

                    Else
                        TORTERIOMessaging.MessageAdd("Fehler beim Einfügen der Bodenmarkierung als Block in die aktuelle Zeichnung " & _
                                                "(HMapID = '" & Me.HMapInternalBMGroupID & "')", _
                                                "TORTERIO.HMap.HMapVerkDB2.DBConn.saveToDb_BODENMARKIERUNG", Nothing, _
                                                TORTERIOMessaging.MsgTypes.All, False, Nothing)

                    End If

                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd("Fehler beim Einfügen der Bodenmarkierung als Block in die aktuelle Zeichnung " & _
                                            "(HMapID = '" & Me.HMapInternalBMGroupID & "')", _
                                            "TORTERIO.HMap.HMapVerkDB2.DBConn.saveToDb_BODENMARKIERUNG", ex, _
                                            TORTERIOMessaging.MsgTypes.All, False, Nothing)

                Finally
                    ' Disposing a transaction that was not committed rolls back every change made
                    ' in it.
                    If Not AcTrAct Is Nothing Then AcTrAct.Dispose() : AcTrAct = Nothing
                    ' The document lock is released last, after the transaction is gone.
                    If Not AcDocLock Is Nothing Then AcDocLock.Dispose() : AcDocLock = Nothing
                End Try
            End If


        End If

        Return retVal

    End Function

    ''' <summary>
    ''' Liefert einen neuen Filnamen für einen Bodenmarkierungsblock (gemäβ der VZ-Norm)
    ''' </summary>
    Private Function getNewFilename_BODENMARKIERUNG() As String

        ' The function name doubles as the return value, so an empty string signals failure to
        ' convertBMtoBlock.
        getNewFilename_BODENMARKIERUNG = ""
        If My.Settings.HMapVerk_DirectoryBodenmarkierungen.Trim.Length > 0 Then
            If My.Computer.FileSystem.DirectoryExists(My.Settings.HMapVerk_DirectoryBodenmarkierungen) Then
                ' Only files in the top level of the directory that match "B*.DWG" are considered.
                Dim DGN_FileColl As Collections.ObjectModel.ReadOnlyCollection(Of String) = _
                    My.Computer.FileSystem.GetFiles(My.Settings.HMapVerk_DirectoryBodenmarkierungen, _
                                                    FileIO.SearchOption.SearchTopLevelOnly, "B*.DWG")

                Dim FileStr As String = ""
                ' Starting at -1 means a file whose number reads as 0 still counts as found.
                Dim HighestZ As Integer = -1

                For Each dwgFi As String In DGN_FileColl
                    Dim tmpName As String = My.Computer.FileSystem.GetFileInfo(dwgFi).Name
                    ' Mid removes the leading "B", and Val then reads only the leading digits. For
                    ' example, "B0000012.dwg" becomes "0000012.dwg", which Val reads as 12.
                    tmpName = Mid(tmpName, "B".Length + 1)

                    ' A name with no leading digits reads as 0.
                    Dim tmpN As Integer = CInt(Val(tmpName))
                    If tmpN > HighestZ Then
                        HighestZ = tmpN
                        FileStr = dwgFi
                    End If
                Next

                ' No matching file yields the first name, "B" followed by six zeros and "1", which
                ' is "B0000001".
                If FileStr = "" Then
                    'Erst mal den Startfile-Namen anhand der Rasterung Blockname (B0000001)
                    FileStr = "B" & StrDup(8 - "B".Length - 1, "0") & "1"
                    getNewFilename_BODENMARKIERUNG = FileStr & ".dwg"
                Else
                    'Den Dateinamen um "1" erhöhen und bis auf die Blockname-Länge aufülen über "00...."
                    FileStr = My.Computer.FileSystem.GetFileInfo(FileStr).Name
                    ' The extension is removed so that only the prefix and the number remain.
                    If FileStr.ToUpper().EndsWith(".DWG") Then FileStr = Left(FileStr, FileStr.Length - 4)
                    ' The next number is one above the highest found. With B0000007.dwg and
                    ' B0000012.dwg present, this gives 13.
                    Dim numFileZ As Integer = CInt(Val(Mid(FileStr, "B".Length + 1))) + 1


                    Dim VZStr As String = "B"
                    Dim NumZ As String = numFileZ.ToString()
                    Dim fillUp As String = StrDup(8, "0")
                    ' The number is padded with zeros to a total length of 8 including "B": 13
                    ' becomes Right("00000000" & "13", 7), so the name is "B0000013.dwg". A number
                    ' of 8 or more digits is used unpadded and is never shortened.
                    If VZStr.Length + NumZ.Length < 8 Then
                        getNewFilename_BODENMARKIERUNG = VZStr & Right(fillUp & NumZ, 8 - VZStr.Length) & ".dwg"
                    Else
                        getNewFilename_BODENMARKIERUNG = VZStr & NumZ & ".dwg"
                    End If
                End If

            Else
                TORTERIOMessaging.MessageAdd("Verzeichnis '" & My.Settings.HMapVerk_DirectoryBodenmarkierungen & _
                                        " ungültig (gespeichert in '" & _
                                        "HMapVerk_DirectoryBodenmarkierungen' der HMap-Eigenschaften).", _
                                        "HMapVerkDB2.VerkehrObj_BMBase.getNewFilename_BODENMARKIERUNG", Nothing, _
                                        TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
        Else
            TORTERIOMessaging.MessageAdd("Kein Verzeichnis '" & "HMapVerk_DirectoryBodenmarkierungen" & _
                                    "' in den HMap-Eigenschaften angegeben", _
                                    "HMapVerkDB2.VerkehrObj_BMBase.getNewFilename_BODENMARKIERUNG", Nothing, _
                                    TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End If

        ' The directory is prefixed only when a name was produced, so the error paths still return
        ' an empty string.
        If getNewFilename_BODENMARKIERUNG.Length > 0 Then
            getNewFilename_BODENMARKIERUNG = My.Computer.FileSystem.CombinePath( _
                My.Settings.HMapVerk_DirectoryBodenmarkierungen, getNewFilename_BODENMARKIERUNG)
        End If

    End Function


End Class


''' <summary>
''' Abgeleitetes Objekt der Klasse VerkehrObj_BMBase
''' </summary>
Public Class VerkehrObj_BMFlaeche
    Inherits VerkehrObj_BMBase


    ''' <summary>
    ''' Konstruktor...checken, was gemacht werden muss
    ''' </summary>
    Public Sub New()
        ' No state of its own; the base classes do all the work.
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Konstruktor...checken, was gemacht werden muss
    ''' </summary>
    Public Sub New(ByRef TrAct As Transaction, ByRef Ent As Entity)
        ' Passes the transaction and entity through unchanged.
        MyBase.New(TrAct, Ent)
    End Sub


End Class

''' <summary>
''' Abgeleitetes Objekt der Klasse VerkehrObj_BMBase
''' </summary>
Public Class VerkehrObj_BMLinie
    Inherits VerkehrObj_BMBase


    ''' <summary>
    ''' Konstruktor...checken, was gemacht werden muss
    ''' </summary>
    Public Sub New()
        ' No state of its own; the base classes do all the work.
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Konstruktor...checken, was gemacht werden muss
    ''' </summary>
    Public Sub New(ByRef TrAct As Transaction, ByRef Ent As Entity)
        ' Passes the transaction and entity through unchanged.
        MyBase.New(TrAct, Ent)
    End Sub


End Class


''' <summary>
''' Abgeleitetes Objekt der Klasse VerkehrObj_BMBase
''' </summary>
Public Class VerkehrObj_BMPoint
    Inherits VerkehrObj_BMBase

    ''' <summary>
    ''' Konstruktor...checken, was gemacht werden muss
    ''' </summary>
    Public Sub New()
        ' No state of its own; the base classes do all the work.
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Konstruktor...checken, was gemacht werden muss
    ''' </summary>
    Public Sub New(ByRef TrAct As Transaction, ByRef Ent As Entity)
        ' Passes the transaction and entity through and leaves isPreparedForSpatialDB at False.
        MyBase.New(TrAct, Ent)
    End Sub

    ''' <summary>
    ''' Konstruktor...checken, was gemacht werden muss
    ''' </summary>
    Public Sub New(ByRef TrAct As Transaction, ByRef Ent As Entity, ByVal preparedForSpatialDB As Boolean)
        ' The base constructor runs first, then the flag is set from the argument.
        MyBase.New(TrAct, Ent)
        Me.isPreparedForSpatialDB = preparedForSpatialDB
    End Sub



End Class
