' Builds an index of block drawing files from configured folders and uses it to select existing
' objects in the drawing and to redraw objects from database rows. init fills the shared
' name-to-file collection and comma list that drawObjFromDB, isVerkehrBlock and the selection
' read, so it has to run first. The getVzFromDB overloads query DBConn by window or by ID, erase
' references that carry the same ID, then descend drawFromDB_MAST, drawFromDB_BETRACHTUNG,
' drawFromDB_GROUP and drawFromDB_VZ. Each of these inserts a block through drawObjFromDB and
' links it to its parent. Road marking rows are inserted separately from a settings folder, and
' every write of a call happens in one transaction.
Option Explicit On
Option Strict On

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.HMapDB.HConst
Imports System.IO
Imports System.Text.RegularExpressions
Imports TORTERIOStringLib.stringTools
Imports acApp = Autodesk.AutoCAD.ApplicationServices.Core

''' <summary>
''' All members are Shared, so the block index and the correction cache live for the whole process
''' and every caller sees the state left by the last init call.
''' </summary>
Public Class VerkehrObjFunctions
#Region "Init + AllgFunctions"
	''' <summary>
	''' Holds the result of the last init call and stays False until init has found at least one
	''' block file.
	''' </summary>
	Private Shared pIsInitialized As Boolean = False
	''' <summary>
	''' Keyed by the upper-cased file name without '.DWG', with the full path as value; the first
	''' file found for a name wins, and later files of the same name from other folders or
	''' subfolders are skipped.
	''' </summary>
	Private Shared pBlockFullFileNames As Collection = Nothing		'Verzeichnis für Blocknamen -> Filenamen
	''' <summary>
	''' The same names joined by commas without a leading comma, e.g. 'A,B'; isVerkehrBlock reads it
	''' as a list and getObjectsFromDWG passes it to the selection.
	''' </summary>
	Private Shared pBlockNames As String = ""

	''' <summary>
	''' Cache filled by translateUnicodeCorrectionReadFromFile; it stays Nothing until the
	''' correction file has been read without error.
	''' </summary>
	Private Shared pTranslateUnicodeCorrContent As Dictionary(Of String, String) = Nothing

	''' <summary>
	''' Initialisierung der Sachdatenfkt inkl. Blocksuche
	''' </summary>
	''' <param name="BlockDirNames"></param>
	''' <returns></returns>
	Public Shared Function init(ByVal BlockDirNames As Collection, ByVal SearchType As FileIO.SearchOption) As Boolean
		Dim RetVal As Boolean = True

		''----------------
		''Zentrale Einstellungen hinzufügen
		Dim BlDirNames_ALL As Collection = BlockDirNames
		' The user folder from settings is appended to the collection the caller passed;
		' BlDirNames_ALL refers to that same Collection object, so the caller's collection grows
		' by this entry on each call. A folder that does not exist is left out without a message.
		If My.Settings.HMapVerk_DirectoryUserVZ.Length > 0 Then
			Dim curDirName As String = My.Settings.HMapVerk_DirectoryUserVZ.Trim
			If My.Computer.FileSystem.DirectoryExists(curDirName) Then
				' A caller may pass Nothing; then only the user folder is searched, and if that is
				' unset too the exception below ends init.
				If BlDirNames_ALL Is Nothing Then BlDirNames_ALL = New Collection
				BlDirNames_ALL.Add(curDirName)
			End If
		End If
		''----------------


		If (Not RetVal) OrElse BlDirNames_ALL Is Nothing OrElse BlDirNames_ALL.Count = 0 Then Throw New Exception("BlockNames is empty, initialization canceled")

		If RetVal Then
			' Each run rebuilds the index from scratch, so blocks from folders dropped since the
			' last call are no longer known.
			pBlockFullFileNames = New Collection
			pBlockNames = ""

			For Each BlDirName As String In BlDirNames_ALL
				If My.Computer.FileSystem.DirectoryExists(BlDirName) Then
					Try
						' SearchType decides whether subfolders are searched as well.
						Dim BlFileList As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(
						 BlDirName, SearchType, _
						 "*.DWG")

						''Alle gelieferten Dateien analysieren und pos. zu col. hinzufügen
						For Each curFilename As String In BlFileList
							' For example 'C:\Blocks\vz_1.dwg' gives the name 'VZ_1.DWG', and
							' cutting the last four characters leaves the key 'VZ_1'.
							Dim blockname As String = My.Computer.FileSystem.GetFileInfo(curFilename).Name.ToUpper
							If blockname.EndsWith(".DWG") Then blockname = Left(blockname, blockname.Length - 4)

							If Not pBlockFullFileNames.Contains(blockname) Then
								pBlockFullFileNames.Add(curFilename, blockname)
								pBlockNames &= "," & blockname
							Else
							End If
						Next
					Catch ex As Exception
						' A folder that throws is reported and skipped; files already added from
						' it stay in the index, and the loop goes on with the next folder.
						MessageAdd("Fehler bei Einlesen der Verkehrblöcke unterhalb des Verzeichnisses '" & BlDirName & "'", "TORTERIO.HMap.HMapVerkDB2.VerkehrObjFunctions.init", ex)
					End Try
				Else
					' A folder that does not exist is reported but does not stop init; only an
					' empty index at the end makes it fail.
					MessageAdd("Verzeichnisangabe '" & BlDirName & "' fehlerhaft, Verzeichnis existiert nicht", _
					 "TORTERIO.HMap.HMapVerkDB2.VerkehrObjFunctions.init")
				End If
			Next

			' Cuts the leading comma added with each name: ',A,B' becomes 'A,B'.
			If pBlockNames.Length > 0 Then pBlockNames = Mid(pBlockNames, 2)
		End If

		If RetVal Then
			' init returns False, and leaves pIsInitialized False, when no block file was found in
			' any folder, even though no exception was raised.
			If pBlockFullFileNames Is Nothing OrElse pBlockFullFileNames.Count = 0 Then
				MessageAdd("Blockliste von Verkehrs-Blöcken konnten nicht analysiert werden", _
				 "TORTERIO.HMap.HMapVerkDB2.VerkehrObjFunctions.init" _
				 , , MsgTypes.Err)
				RetVal = False
			End If
		End If

		pIsInitialized = RetVal

		Return RetVal
	End Function

	''' <summary>
	''' Liest die (ausgewählten) Verkehrsobjekte aus der Zeichnung ein
	''' </summary>
	''' <param name="AcadDoc">Acad-DOC</param>
	Public Shared Function getObjectsFromDWG(ByRef AcadDoc As Document,
											 ByRef TrAct As Transaction,
											 ByVal SelectManual As Boolean,
											 ByVal evalHierarchy As Boolean) As VerkehrObjects
		' Starts as an empty collection and is replaced by Nothing when nothing was selected or
		' recognised, so callers must test for Nothing.
		Dim retVerkObjs As New VerkehrObjects

		Dim CurrTrAct As Transaction = Nothing
		' A transaction is started only when the caller passes none; that private one is disposed
		' at the end without Commit, which aborts it, so nothing opened here is written back.
		If TrAct Is Nothing Then
			CurrTrAct = AcadDoc.Database.TransactionManager.StartTransaction
		Else
			CurrTrAct = TrAct
		End If

		''------------------------------------------
		'Alle selektierten NW-Blöcke die relevantem BM_TYP besitzen aufnehmen
		Dim BlockSelSet As DBObjectCollection = getSelectionSet_Verkehr(AcadDoc.Editor, CurrTrAct, pBlockNames, "*", "HMapVerkehr*", SelectManual, "Verkehrsobjekte wählen: ")

		''----------------
		''Objektliste auffüllen
		If BlockSelSet IsNot Nothing AndAlso BlockSelSet.Count > 0 Then

			''Neue Objektklassen aufbauen - von oben nach unten!!
			For Each curBlock As Entity In BlockSelSet
				' getVerkehrObj_from_AcadEnt returns Nothing for entities it does not recognise;
				' these are dropped, which narrows the broad selection filter to known objects.
				Dim newVerkObj As VerkehrObj_Base = VerkehrObj_Base.getVerkehrObj_from_AcadEnt(CurrTrAct, curBlock)

				If newVerkObj IsNot Nothing Then retVerkObjs.addVerkehrObject(newVerkObj)
			Next


			''Falls möglichg Child-Objekte den Parents zugewiesen werden sollen
			If retVerkObjs.Count = 0 Then
				''Keine erkennbaren Verkehrsobjekte ...
				AcSendMessage(vbCrLf & "Keine Verkehrsobjekte erkannt", True, False)
				retVerkObjs = Nothing
			ElseIf evalHierarchy Then
				' Parents are attached in a first full pass, so every recognised object is already
				' in retVerkObjs when getParentObj searches it.
				For Each curVerkObj As VerkehrObj_Base In retVerkObjs.VerkehrObjArr
					If curVerkObj.hasToHaveParent Then curVerkObj.getParentObj(CurrTrAct, retVerkObjs, True)
				Next

				' Group members are collected only after all parent links have been set by the
				' previous loop.
				For Each curVerkObj As VerkehrObj_Base In retVerkObjs.VerkehrObjArr
					If curVerkObj.isGroupVZ Then
						' DirectCast throws if an object reports isGroupVZ without being a
						' VerkehrObj_VZ.
						Dim CurrGroupVZ As VerkehrObj_VZ = DirectCast(curVerkObj, VerkehrObj_VZ)

						CurrGroupVZ.getGroupObjects()
					End If
				Next
			Else
				' The count message is shown only when the hierarchy is not evaluated.
				AcSendMessage(vbCrLf & retVerkObjs.Count.ToString & " Verkehrsobjekte erkannt", True, False)
			End If

		Else
			AcSendMessage(vbCrLf & "Keine Verkehrsobjekte gewählt/wählbar", True, False)
			retVerkObjs = Nothing
		End If

		' Only the transaction started above is disposed; a transaction passed in by the caller
		' stays open for it.
		If TrAct Is Nothing AndAlso CurrTrAct IsNot Nothing Then
			CurrTrAct.Dispose()
			CurrTrAct = Nothing
		End If

		Return retVerkObjs
	End Function


	''' <summary>
	''' Liefert SelSet der akt. Verkehrs-Objekte 
	''' </summary>
	''' <param name="Editor">Editor</param>
	''' <param name="TrAct">Aktuelle Transaktion</param>
	''' <param name="LayerName">Layer-Name</param>
	''' <param name="EEDAppName">EED-Appname</param>
	''' <param name="SelectManual">Manuelle Auswahl?</param>
	''' <returns>SelectionSet, Nothing wenn keine Verkehsobjekte ausgewählt wurden</returns>
	Friend Shared Function getSelectionSet_Verkehr(ByRef Editor As Editor,
												   ByRef TrAct As Transaction,
												   ByVal BlockNames As String,
												   ByVal LayerName As String,
												   ByVal EEDAppName As String,
												   ByVal SelectManual As Boolean, ByVal MsgText As String) _
			 As DBObjectCollection

		Dim retObjCol As New DBObjectCollection
		Dim blNameAdapted As String
		Dim layerNameAdapted As String
		Dim eedNameAdapted As String

		Try
			'Block und Layer adaptieren
			blNameAdapted = BlockNames.Trim
			' A given list selects every insert: road marking blocks (B0000001) are in no list and
			' carry no HMapVerkehr XData; getVerkehrObj_from_AcadEnt leaves out the others.
			If blNameAdapted.Length > 0 Then blNameAdapted = "*"
			If blNameAdapted.ToUpper.IndexOf(".DWG") >= 0 Then blNameAdapted = blNameAdapted.ToUpper.Replace(".DWG", "")
			layerNameAdapted = LayerName.Trim
			' An empty layer name is widened to '*', which matches every layer in the selection
			' filter.
			If layerNameAdapted.Length = 0 Then layerNameAdapted = "*"
			eedNameAdapted = EEDAppName.Trim
			If eedNameAdapted.Length = 0 Then eedNameAdapted = "*"

			Dim SelRes As PromptSelectionResult
			Dim SelFilterRB As New ResultBuffer

			' The filter reads: model space AND the layer AND (an INSERT of the block names OR any
			' entity with XData of EEDAppName). Operators must come in matching '<and'/'and>' and
			' '<or'/'or>' pairs, otherwise the selection is rejected.
			SelFilterRB.Add(New TypedValue(CInt(DxfCode.Operator), "<and"))
			SelFilterRB.Add(New TypedValue(CInt(DxfCode.LayoutName), "Model"))	''<----Modellbereich ist wichtig (könnten sonst Duplikate sein, z.B. fehlerhaft mehrmals auf einem Layout eingefügt)
			SelFilterRB.Add(New TypedValue(CInt(DxfCode.LayerName), layerNameAdapted))

			SelFilterRB.Add(New TypedValue(CInt(DxfCode.Operator), "<or"))
			SelFilterRB.Add(New TypedValue(CInt(DxfCode.Operator), "<and"))
			SelFilterRB.Add(New TypedValue(CInt(DxfCode.Start), "INSERT"))
			SelFilterRB.Add(New TypedValue(CInt(DxfCode.BlockName), blNameAdapted))
			SelFilterRB.Add(New TypedValue(CInt(DxfCode.Operator), "and>"))
			SelFilterRB.Add(New TypedValue(CInt(DxfCode.Operator), "<and"))
			' The XData branch selects entities of any type, not only block references, as soon as
			' they carry XData of a matching application; a pattern such as 'HMapVerkehr*' matches
			' several application names.
			SelFilterRB.Add(New TypedValue(CInt(DxfCode.ExtendedDataRegAppName), EEDAppName))
			SelFilterRB.Add(New TypedValue(CInt(DxfCode.Operator), "and>"))
			SelFilterRB.Add(New TypedValue(CInt(DxfCode.Operator), "or>"))
			SelFilterRB.Add(New TypedValue(CInt(DxfCode.Operator), "and>"))
			Dim SelFilter As New SelectionFilter(SelFilterRB.AsArray)

			' Manual mode prompts the user with the filter applied; otherwise SelectAll takes
			' every matching entity in the drawing without asking.
			If SelectManual Then
				AcSetFocus()
				Dim SelOpt As New PromptSelectionOptions
				If MsgText IsNot Nothing AndAlso MsgText.Length > 0 Then SelOpt.MessageForAdding = MsgText
				SelRes = Editor.GetSelection(SelOpt, SelFilter)
			Else
				SelRes = Editor.SelectAll(SelFilter)

			End If

			Dim TargetType As Type = GetType(BlockReference)

			'Resultat auswerten
			If SelRes IsNot Nothing AndAlso SelRes.Status = PromptStatus.OK Then
				For Each SelObjID As ObjectId In SelRes.Value.GetObjectIds
					If SelObjID.IsValid AndAlso Not SelObjID.IsErased Then
						' Objects are opened for read in the caller's transaction and are only
						' usable while that transaction is open.
						Dim currObj As Entity = DirectCast( _
								getObjectByObjectID(TrAct, SelObjID,
													OpenMode.ForRead), _
								Entity)

						retObjCol.Add(currObj)
					End If
				Next
			End If

			' Returns Nothing when no object was found. After a reported exception the collection
			' is returned as it is, possibly empty, so callers check both Nothing and Count.
			If retObjCol.Count = 0 Then retObjCol = Nothing
		Catch ex As Exception
			MessageAdd("Fehler bei Auswahl der Verkehrsobjekte", "TORTERIO.HMap.HMapVerkDB2.VerkehrObjFunctions.getSelectionSet_Verkehr", ex)
		End Try

		Return retObjCol
	End Function

	''' <summary>
	''' Liefert Liste der Verkehrsobjekts-Blockdefinitionen - nach relvanter Funktion unterteilt
	''' </summary>
	''' <param name="AcadDocDB">DB des aktuellen docs</param>
	''' <param name="TrAct">aktuelle Transaktion</param>
	''' <returns>Liste der Def-Namen</returns>
	Friend Shared Function getVerkehrBlockDefNames(ByRef AcadDocDB As Database, ByRef TrAct As Transaction, ByVal ListSeparator As String) As String()
		' Three slots: 0 holds definitions with a MAST_ID tag, 1 those with a '$BLINSLINE_MAST;'
		' tag and 2 those with a '$BLINSLINE_MASTSICHT;' tag, each as a list joined by
		' ListSeparator.
		Dim retValArr(2) As String
		Dim BlockDefs_MAST_List As String = ""
		Dim BlockDefs_GRUPPE_List As String = ""
		Dim BlockDefs_BETR_List As String = ""

		Try
			Dim CurrBT As BlockTable = DirectCast(getObjectByObjectID(TrAct, AcadDocDB.BlockTableId, OpenMode.ForRead), BlockTable)

			For Each CurrID As ObjectId In CurrBT
				If CurrID.IsValid AndAlso Not CurrID.IsErased Then
					' Layouts, external references, dynamic, proxy and anonymous definitions are
					' all skipped by the condition below, so only plain named block definitions
					' are classified.
					Dim CurrBTR As BlockTableRecord = DirectCast(getObjectByObjectID(TrAct, CurrID, OpenMode.ForRead), BlockTableRecord)

					''Layout-Definitionen ausschließen
					If Not CurrBTR.IsLayout AndAlso Not CurrBTR.IsFromExternalReference AndAlso Not CurrBTR.IsDynamicBlock AndAlso
					 Not CurrBTR.IsAProxy AndAlso Not CurrBTR.IsAnonymous Then
						Dim hasMastAtt As Boolean = False
						Dim hasGroupAtt As Boolean = False
						Dim hasBetrAtt As Boolean = False

						For Each attObjId As ObjectId In CurrBTR
							' Other entities in the definition are skipped by their DXF class name
							' without being opened.
							If attObjId.ObjectClass.DxfName.ToUpper = "ATTDEF" Then
								Dim attDef As AttributeDefinition = DirectCast(getObjectByObjectID(TrAct, attObjId, OpenMode.ForRead), AttributeDefinition)
								Dim attTag As String = attDef.Tag.ToUpper.Trim

								If attTag = "MAST_ID" Then
									hasMastAtt = True
								ElseIf attTag Like "$BLINSLINE_MAST;*" Then
									hasGroupAtt = True
								ElseIf attTag Like "$BLINSLINE_MASTSICHT;*" Then
									hasBetrAtt = True
									' A MASTSICHT tag decides the class on its own, so the scan of
									' the definition stops here.
									Exit For
								End If
							End If
						Next

						' A definition goes into one list only, by priority BETR over GRUPPE over
						' MAST; e.g. one with both MAST_ID and '$BLINSLINE_MAST;X' is listed as
						' GRUPPE.
						If hasBetrAtt Then
							BlockDefs_BETR_List &= ListSeparator & CurrBTR.Name
						ElseIf hasGroupAtt Then
							BlockDefs_GRUPPE_List &= ListSeparator & CurrBTR.Name
						ElseIf hasMastAtt Then
							BlockDefs_MAST_List &= ListSeparator & CurrBTR.Name
						End If
					End If
				End If
			Next
		Catch ex As Exception

		End Try

		' An exception ends the scan without a message, and the lists collected so far are still
		' returned. Leading separators are cut here: with ',' the list ',A,B' becomes 'A,B'.
		If BlockDefs_MAST_List.StartsWith(ListSeparator) Then BlockDefs_MAST_List = Mid(BlockDefs_MAST_List, ListSeparator.Length + 1)
		If BlockDefs_GRUPPE_List.StartsWith(ListSeparator) Then BlockDefs_GRUPPE_List = Mid(BlockDefs_GRUPPE_List, ListSeparator.Length + 1)
		If BlockDefs_BETR_List.StartsWith(ListSeparator) Then BlockDefs_BETR_List = Mid(BlockDefs_BETR_List, ListSeparator.Length + 1)

		retValArr(0) = BlockDefs_MAST_List
		retValArr(1) = BlockDefs_GRUPPE_List
		retValArr(2) = BlockDefs_BETR_List

		Return retValArr
	End Function

	''' <summary>
	''' Liefert alle Blockreferenzen, deren Attribut den gesuchten Inhalt besitzt
	''' </summary>
	''' <param name="AcadDocED">Editor des aktuellen Docs</param>
	''' <param name="TrAct">Aktuelle Transaktion</param>
	Friend Shared Function getBlockRefs_byID(ByRef AcadDocED As Editor, _
											 ByRef TrAct As Transaction, _
											 ByRef BlockNames As String, _
											 ByVal TagString As String, _
											 ByVal IDStr As String) As ObjectIdCollection
		Dim retObjIDs As New ObjectIdCollection

		Try
			' Selects all references of the named blocks on any layer; the remaining arguments go
			' to getSelectionSet_ByBlockNames as given.
			Dim SelSet As SelectionSet = getSelectionSet_ByBlockNames(AcadDocED, BlockNames, "*", True, False, "")

			'Alle ausgewählten Blöcke checken
			If SelSet IsNot Nothing AndAlso SelSet.GetObjectIds.Length > 0 Then
				For Each BlockRefID As ObjectId In SelSet.GetObjectIds
					If BlockRefID.IsValid AndAlso Not BlockRefID.IsErased Then
						Dim CurrBR As BlockReference = DirectCast(getObjectByObjectID(TrAct, BlockRefID, OpenMode.ForRead), BlockReference)
						'Attribut 'Blockname' finden
						Dim CurrAttrStr As String = BlockRefGetAttValue(TrAct, CurrBR.AttributeCollection, TagString)

						' References without the tag give Nothing and are skipped.
						If CurrAttrStr IsNot Nothing Then
							' An ID with '*' or '?' is matched as a Like pattern, e.g. 'V12*'
							' finds 'V123'; otherwise the attribute must equal IDStr exactly, case
							' included.
							If IDStr.Contains("*") OrElse IDStr.Contains("?") Then
								If CurrAttrStr Like IDStr Then retObjIDs.Add(BlockRefID) Else Continue For
							Else
								If CurrAttrStr = IDStr Then retObjIDs.Add(BlockRefID) Else Continue For
							End If
						End If
					End If

				Next
			End If
		Catch ex As Exception

		End Try

		' Errors are swallowed; the IDs found so far are returned, and an empty result becomes
		' Nothing.
		If retObjIDs.Count = 0 Then retObjIDs = Nothing

		Return retObjIDs
	End Function
#End Region


#Region "'Addon'-Objekte"

#End Region

#Region "GetFromDB"
	''' <summary>
	''' Wrapping both sides in commas matches whole names only: with pBlockNames 'AB,C', the name
	''' 'ab' becomes ',AB,' and is found, while 'A' gives ',A,' and is not.
	''' </summary>
	Public Shared Function isVerkehrBlock(ByVal BlName As String) As Boolean
		Return ("," & pBlockNames.ToUpper & ",").Contains("," & BlName.ToUpper & ",")

	End Function

	''' <summary>
	''' Liest Verkehrs-Objekte zum aktuellen Fenster aus UND zeichnet sie ein
	''' </summary>
	''' <returns></returns>
	Public Shared Function getVzFromDB(ByVal draw2D As Boolean,
										ByVal draw3D As Boolean,
										ByVal HMapSymbolDir As String,
										ByVal TORTERIOAcadAppsPath As String
										) As Boolean
		Dim RetVal As Boolean = True
		' The window query always asks for rows that are not deleted; the ID overload takes
		' getDeleted from its caller.
		Dim getDeleted As Boolean = False

		' Nothing in the drawing is touched unless a database login is active.
		If DBConn.LoginActive Then
			Dim AcadDoc As Document = Nothing
			Dim AcadDocLock As DocumentLock = Nothing
			Dim TrAct As Transaction = Nothing
			Dim CurrModSp As BlockTableRecord = Nothing

			Try
				''Init AcadDoc
				AcadDoc = acApp.Application.DocumentManager.MdiActiveDocument
				' The lock is held for the whole run and released in Finally after the transaction
				' has been disposed.
				AcadDocLock = AcadDoc.LockDocument
				TrAct = AcadDoc.TransactionManager.StartTransaction()
				' Model space is opened for write once and shared by all inserts of this run.
				CurrModSp = getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)

				Dim p1 As Point3d
				Dim tmpPosPoints3D As New Point3dCollection
				' getWindow fills two corner points; if it returns False nothing is queried and
				' the unchanged transaction is still committed.
				If getWindow(AcadDoc.Editor, vbCrLf & "Abfragefenster Position 1: ", vbCrLf & "Abfragefenster Position 2: ", tmpPosPoints3D) Then
					p1 = tmpPosPoints3D(0)
					' Two picks closer than 0.01 drawing units count as the same point and are
					' rejected with a message.
					If p1.DistanceTo(tmpPosPoints3D(1)) > 0.01 Then

						'------------------------------------------------------------
						'Verkehrs-Objekte einlesen
						Dim DrawnVzObjs As New Collection		'enthält gezeichnete Obj vom Typ VerkehrObj_Base

						' The connection is opened before the first query and closed in Finally on
						' every path.
						DBConn.openDbConn()

						''Schritt 1: Alle MAST-Objekte einlesen
						Dim DT_Mast As DataTable = DBConn.getFromDB_MAST(tmpPosPoints3D, getDeleted)
						If DT_Mast IsNot Nothing AndAlso DT_Mast.Rows.Count > 0 Then
							' The block definition lists are built once from the drawing, and all
							' three are joined with ',' into the name filter used to find old
							' references.
							Dim BlockNamesArr() As String = getVerkehrBlockDefNames(AcadDoc.Database, TrAct, ",")
							'Neue Objektklassen aufbauen - von oben nach unten!!
							For Each MastRow As DataRow In DT_Mast.Rows
								' References whose MAST_ID attribute equals the row's VS_ID are
								' erased before the row is redrawn, so repeating the query
								' replaces objects instead of adding copies.
								Dim BlockRefsToDelete As ObjectIdCollection = getBlockRefs_byID(AcadDoc.Editor, TrAct, BlockNamesArr(0) & "," & BlockNamesArr(1) & "," & BlockNamesArr(2), "MAST_ID", MastRow("VS_ID").ToString)

								If BlockRefsToDelete IsNot Nothing AndAlso BlockRefsToDelete.Count > 0 Then
									For Each curBRefToDelID As ObjectId In BlockRefsToDelete
										If curBRefToDelID.IsValid AndAlso Not curBRefToDelID.IsErased Then TrAct.GetObject(curBRefToDelID, OpenMode.ForWrite).Erase()
									Next
								End If

								' drawFromDB_MAST draws the whole tree below the mast; a Nothing
								' result means the mast block itself could not be built.
								Dim DrawnMast As VerkehrObj_Base = drawFromDB_MAST(TrAct, CurrModSp, MastRow, draw2D, draw3D, getDeleted)
								If DrawnMast IsNot Nothing Then DrawnVzObjs.Add(DrawnMast)
							Next

							' Draw order is set once for all masts of this window, after every
							' tree is complete.
							If Not setDrawOrder(AcadDoc, TrAct, DrawnVzObjs) Then
								'Error-handling
							End If
						End If


						'------------------------------------------------------------
						'Bodenmarkierungs-Objekte einlesen
						Dim DT_Bml As DataTable = DBConn.getFromDB_BM(tmpPosPoints3D, getDeleted)
						If DT_Bml IsNot Nothing AndAlso DT_Bml.Rows.Count > 0 Then
							For Each curRow As DataRow In DT_Bml.Rows
								' VS_ID identifies the marking and VS_SYMBOLNAME2D names its
								' drawing file in the marking folder, without extension.
								Dim curID As String = curRow("VS_ID").ToString
								Dim curBmlFile As String = curRow("VS_SYMBOLNAME2D").ToString

								If curID IsNot Nothing AndAlso curID.Length > 0 Then
									''Zuerst alle vorhandene BML mit der ID löschen
									Dim sset As SelectionSet = getSelectionSet_ByEEDAppName(AcadDoc.Editor, "HMap_Bodenmarkierung_DBInterface2", False, "", False)

									If sset IsNot Nothing AndAlso sset.GetObjectIds.Length > 0 Then
										For Each curObjIDFromCurSset As ObjectId In sset.GetObjectIds
											If curObjIDFromCurSset.IsValid AndAlso Not curObjIDFromCurSset.IsErased Then
												Dim curObj As DBObject = getObjectByObjectID(TrAct, curObjIDFromCurSset, OpenMode.ForRead)
												' XData starts with the application name, so index 1
												' is the first stored value, compared after removing
												' 'DB_ID:'; e.g. 'DB_ID:X1' matches curID 'X1'.
												Dim TypedValArr() As TypedValue = curObj.GetXDataForApplication("HMap_Bodenmarkierung_DBInterface2").AsArray

												Dim curContent As String = TypedValArr(1).Value.ToString
												If curID = curContent.Replace("DB_ID:", "") Then
													getObjectByObjectID(TrAct, curObjIDFromCurSset, OpenMode.ForWrite).Erase()
												End If
											End If
										Next
									End If

									If My.Settings.HMapVerk_DirectoryBodenmarkierungen.Trim.Length > 0 Then
										' The folder from settings is combined with the symbol
										' name, e.g. symbol 'M1' becomes '<folder>\M1.dwg'.
										Dim FullFileName As String = My.Computer.FileSystem.CombinePath(My.Settings.HMapVerk_DirectoryBodenmarkierungen, curBmlFile & ".dwg")
										If My.Computer.FileSystem.FileExists(FullFileName) Then
											' This Try keeps one failing marking from ending the
											' run: the error is reported and the loop goes on with
											' the next row.
											Try
												''Layer anlegen
												Dim newLayerId As ObjectId = createLayer(TrAct, AcadDoc.Database, curRow("VS_GEOM2D_LAYER").ToString, 252, -1)

												Dim BmlX, BmlY As Double
												' Val reads only '.' as a decimal point, so '12,5'
												' would give 12; replacing ',' first yields 12.5.
												BmlX = Val(curRow("VS_GEOM2D_X").ToString.Replace(",", "."))
												BmlY = Val(curRow("VS_GEOM2D_Y").ToString.Replace(",", "."))
												Dim BmlPoint As New Point3d(BmlX, BmlY, 0)

												' Inserted at scale 1 and rotation 0; only position
												' and layer come from the row, unlike drawObjFromDB,
												' which also scales and rotates.
												Dim BlRefId As ObjectId = BlockRefInsert(TrAct, CurrModSp, FullFileName, BmlPoint, newLayerId, New Scale3d(1, 1, 1), 0, True, MsgTypes.Err)

												If BlRefId.IsValid Then

													Dim BlRef As BlockReference = DirectCast( _
													getObjectByObjectID(TrAct, BlRefId, OpenMode.ForWrite), _
													 BlockReference)
													Dim newBML As New VerkehrObj_BMBase(TrAct, DirectCast(BlRef, Entity))

													' Both point arguments are Nothing, i.e. the origin,
													' and the line pass is off, so only plain values,
													' heights and width factors are written.
													drawObjFromDB_fillAttributes(TrAct, BlRef, curRow("VS_Attributes").ToString, Nothing, Nothing, False)

													newBML.setID(TrAct, curID)

													''Setzen der Id als 'XData' mit der neuen App 'HMap_Bodenmarkierung_DBInterface2'
													If My.Settings.HMapVerk_QueryfromDB_convertToGrey Then
														'Das Greyscale-Attribut wird nun auch in den Verkehrsobjekten geregelt
													End If
												Else
													MessageAdd("Fehler beim Einfügen der Bodenmarkierung als Block in die aktuelle Zeichnung (HMapID = '" & curID & "')", "TORTERIO.HMap.HMapVerkehrObjects.getVzFromDB",, MsgTypes.Err)
												End If
											Catch ex As Exception
												MessageAdd("Fehler beim Einfügen der Bodenmarkierung als Block in die aktuelle Zeichnung (HMapID = '" & curID & "')", "TORTERIO.HMap.HMapVerkehrObjects.getVzFromDB", ex, MsgTypes.Err)
											Finally
											End Try
										Else
											' A missing file is reported per row and the run
											' continues with the next row.
											MessageAdd("Fehler bei Abfrage von Bodenmarkierungen, die Bodenmarkierung mit der ID: '" & curID & "' konnte nicht gefunden werden (Filename: '" & FullFileName & "')", "TORTERIO.HMap.HMapVerkDB2.VerkehrObjFunctions.getVzFromDB",, MsgTypes.Err)
										End If
									Else
										MessageAdd("Fehler bei Abfrage von Bodenmarkierungen, kein 'Bodenmarkierungsverzeichnis' in HMap-Eigenschaften festgelegt.", "TORTERIO.HMap.HMapVerkDB2.VerkehrObjFunctions.getVzFromDB",, MsgTypes.Err)
									End If
								End If
							Next
						End If

					Else
						AcSendMessage("Angegebenes Fenster für Abfrage zeigte 2 gleiche Punkte", True, False)
					End If
				End If

				' One transaction covers all erasures and insertions and is committed only here.
				' An exception that reaches the Catch discards the whole run and returns False.
				' Errors inside the per-marking Try are only reported and do not prevent the commit.
				TrAct.Commit()
			Catch ex As Exception
				' RetVal False is the only signal to the caller; the details go to MessageAdd.
				MessageAdd("Unbekannter Fehler aufgetreten", "TORTERIO.HMap.HMapVerkDB2.DBConn.getVzFromDB", ex)
				RetVal = False
			Finally
				' The transaction is disposed before the document lock is released, and the
				' connection is closed last.
				If TrAct IsNot Nothing Then
					TrAct.Dispose()
					TrAct = Nothing

				End If
				If AcadDocLock IsNot Nothing Then
					AcadDocLock.Dispose()
					AcadDocLock = Nothing
				End If
				DBConn.closeDbConn(False)
			End Try
		Else
			MessageAdd("Datenbank nicht verbunden, Abbruch", "TORTERIO.HMap.HMapVerkDB2.DBConn.getVzFromDB",,
			 MsgTypes.Err)
			RetVal = False
		End If

		Return RetVal
	End Function

	''' <summary>
	''' Liest Verkehrs-Objekte specific ID-list aus UND zeichnet sie ein
	''' </summary>
	''' <param name="VsIDs">Liste der VsIds</param>
	''' <returns></returns>
	Public Shared Function getVzFromDB(ByVal VsIDs As List(Of String),
										ByVal draw2D As Boolean,
										ByVal draw3D As Boolean,
										ByVal HMapSymbolDir As String,
										ByVal TORTERIOAcadAppsPath As String,
										ByVal searchForExistingVZ As Boolean,
										ByVal getDeleted As Boolean,
										ByRef FormLogLabel As System.Windows.Forms.Label
										) As Boolean
		Dim RetVal As Boolean = True

		If DBConn.LoginActive Then
			Dim AcadDoc As Document = Nothing
			Dim AcadDocLock As DocumentLock = Nothing
			Dim TrAct As Transaction = Nothing
			Dim CurrModSp As BlockTableRecord = Nothing

			Try
				''Init AcadDoc
				AcadDoc = acApp.Application.DocumentManager.MdiActiveDocument
				AcadDocLock = AcadDoc.LockDocument
				TrAct = AcadDoc.TransactionManager.StartTransaction()
				CurrModSp = getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)

				Dim DrawnVzObjs As New Collection		'enthält gezeichnete Obj vom Typ VerkehrObj_Base

				DBConn.openDbConn()

				' Definitions are listed once before the loop and reused for every ID.
				Dim BlockNamesArr() As String = getVerkehrBlockDefNames(AcadDoc.Database, TrAct, ",")
				Dim progressCount As Integer = 0

				' Each ID is handled on its own; its first letter decides the branch: 'V' goes to
				' the MAST path, 'B' to the marking path, and any other ID is skipped.
				For Each currVsId As String In VsIDs
					progressCount += 1
					' The label is refreshed at every tenth ID, e.g. at 10, 20 and 30, and
					' DoEvents lets the form repaint while the long loop runs inside one
					' transaction.
					If FormLogLabel IsNot Nothing AndAlso progressCount Mod 10 = 0 Then
						FormLogLabel.Text = "Objekt " & progressCount.ToString & " von gesamt " & VsIDs.Count
						FormLogLabel.Refresh()
						System.Windows.Forms.Application.DoEvents()
					End If

					If currVsId.StartsWith("V") Then				'nur für VZ
						''Schritt 1: Alle MAST-Objekte einlesen
						Dim DT_Mast As DataTable = DBConn.getFromDB_MAST(currVsId, False, False, False)

						If DT_Mast IsNot Nothing AndAlso DT_Mast.Rows.Count > 0 Then
							'Neue Objektklassen aufbauen - von oben nach unten!!
							For Each MastRow As DataRow In DT_Mast.Rows
								' With searchForExistingVZ False nothing is erased first, so
								' references already in the drawing stay next to the new ones.
								If searchForExistingVZ Then
									Dim BlockRefsToDelete As ObjectIdCollection = getBlockRefs_byID(AcadDoc.Editor, TrAct, BlockNamesArr(0) & "," & BlockNamesArr(1) & "," & BlockNamesArr(2), "MAST_ID", MastRow("VS_ID").ToString)

									If BlockRefsToDelete IsNot Nothing AndAlso BlockRefsToDelete.Count > 0 Then
										For Each curBRefToDelID As ObjectId In BlockRefsToDelete
											If curBRefToDelID.IsValid AndAlso Not curBRefToDelID.IsErased Then getObjectByObjectID(TrAct, curBRefToDelID, OpenMode.ForWrite).Erase()
										Next
									End If
								End If
								Dim DrawnMast As VerkehrObj_Base = drawFromDB_MAST(TrAct, CurrModSp, MastRow, draw2D, draw3D, getDeleted)
								If DrawnMast IsNot Nothing Then DrawnVzObjs.Add(DrawnMast)
							Next

							' DrawnVzObjs keeps growing over all IDs, so each call here gets every
							' mast drawn so far in this run, not only the ones of this ID.
							If Not setDrawOrder(AcadDoc, TrAct, DrawnVzObjs) Then
								'Error-handling
							End If
						End If
					End If

					If currVsId.StartsWith("B") Then				'nur für BML
						Dim DT_Bml As DataTable = DBConn.getFromDB_BM(currVsId, False, False)
						If DT_Bml IsNot Nothing AndAlso DT_Bml.Rows.Count > 0 Then
							For Each curRow As DataRow In DT_Bml.Rows
								Dim curID As String = curRow("VS_ID").ToString
								Dim curBmlFile As String = curRow("VS_SYMBOLNAME2D").ToString

								If curID IsNot Nothing AndAlso curID.Length > 0 Then
									''Zuerst alle vorhandene BML mit der ID löschen
									Dim sset As SelectionSet = getSelectionSet_ByEEDAppName(AcadDoc.Editor, "HMap_Bodenmarkierung_DBInterface2", False, "", False)

									If sset IsNot Nothing AndAlso sset.GetObjectIds.Length > 0 Then
										For Each curObjIDFromCurSset As ObjectId In sset.GetObjectIds
											If curObjIDFromCurSset.IsValid AndAlso Not curObjIDFromCurSset.IsErased Then
												Dim curObj As DBObject = getObjectByObjectID(TrAct, curObjIDFromCurSset, OpenMode.ForRead)
												Dim TypedValArr() As TypedValue = curObj.GetXDataForApplication("HMap_Bodenmarkierung_DBInterface2").AsArray

												Dim curContent As String = TypedValArr(1).Value.ToString
												If curID = curContent.Replace("DB_ID:", "") Then
													getObjectByObjectID(TrAct, curObjIDFromCurSset, OpenMode.ForWrite).Erase()
												End If
											End If
										Next
									End If

									If My.Settings.HMapVerk_DirectoryBodenmarkierungen.Trim.Length > 0 Then
										Dim FullFileName As String = My.Computer.FileSystem.CombinePath(My.Settings.HMapVerk_DirectoryBodenmarkierungen, curBmlFile & ".dwg")
										If My.Computer.FileSystem.FileExists(FullFileName) Then
											Try
												''Layer anlegen
												Dim newLayerId As ObjectId = createLayer(TrAct, AcadDoc.Database,
																				 curRow("VS_GEOM2D_LAYER").ToString,
																				 252, -1)

												Dim BmlX, BmlY As Double
												BmlX = Val(curRow("VS_GEOM2D_X").ToString.Replace(",", "."))
												BmlY = Val(curRow("VS_GEOM2D_Y").ToString.Replace(",", "."))
												Dim BmlPoint As New Point3d(BmlX, BmlY, 0)

												' Like the window overload, the marking is inserted
												' unscaled and unrotated at the row's position.
												Dim BlRefId As ObjectId = BlockRefInsert(TrAct, CurrModSp, FullFileName, BmlPoint, newLayerId, New Scale3d(1, 1, 1), 0, True, MsgTypes.Err)

												If BlRefId.IsValid Then

													Dim BlRef As BlockReference = DirectCast( _
													getObjectByObjectID(TrAct, BlRefId, OpenMode.ForWrite), _
													BlockReference)


													Dim newBML As New VerkehrObj_BMBase(TrAct, DirectCast(BlRef, Entity))

													drawObjFromDB_fillAttributes(TrAct, BlRef, curRow("VS_Attributes").ToString, Nothing, Nothing, False)

													newBML.setID(TrAct, curID)

													''Setzen der Id als 'XData' mit der neuen App 'HMap_Bodenmarkierung_DBInterface2'
													If My.Settings.HMapVerk_QueryfromDB_convertToGrey Then
														'Das Greyscale-Attribut wird nun auch in den Verkehrsobjekten geregelt

													End If
												Else
													MessageAdd("Fehler beim Einfügen der Bodenmarkierung als Block in die aktuelle Zeichnung (HMapID = '" & curID & "')", "TORTERIO.HMap.HMapVerkehrObjects.getVzFromDB",, MsgTypes.Err)
												End If
											Catch ex As Exception
												MessageAdd("Fehler beim Einfügen der Bodenmarkierung als Block in die aktuelle Zeichnung (HMapID = '" & curID & "')", "TORTERIO.HMap.HMapVerkehrObjects.getVzFromDB", ex, MsgTypes.Err)
											Finally
											End Try
										Else
											MessageAdd("Fehler bei Abfrage von Bodenmarkierungen, die Bodenmarkierung mit der ID: '" & curID & "' konnte nicht gefunden werden (Filename: '" & FullFileName & "')", "TORTERIO.HMap.HMapVerkDB2.VerkehrObjFunctions.getVzFromDB",, MsgTypes.Err)
										End If
									Else
										MessageAdd("Fehler bei Abfrage von Bodenmarkierungen, kein 'Bodenmarkierungsverzeichnis' in HMap-Eigenschaften festgelegt.", "TORTERIO.HMap.HMapVerkDB2.VerkehrObjFunctions.getVzFromDB",, MsgTypes.Err)
									End If
								End If
							Next
						End If
					End If
				Next

				' Committed once after all IDs; an exception outside the per-marking Try discards
				' the work of every ID handled before it.
				TrAct.Commit()

				' The final label shows the full count, also when it is not a multiple of ten.
				If FormLogLabel IsNot Nothing Then
					FormLogLabel.Text = "FINISHED ... Objekt " & progressCount.ToString & " von gesamt " & VsIDs.Count
					FormLogLabel.Refresh()
					System.Windows.Forms.Application.DoEvents()
				End If
			Catch ex As Exception
				MessageAdd("Unbekannter Fehler aufgetreten", "TORTERIO.HMap.HMapVerkDB2.DBConn.getVzFromDB", ex)
				RetVal = False
			Finally
				If TrAct IsNot Nothing Then
					TrAct.Dispose()
					TrAct = Nothing

				End If
				If AcadDocLock IsNot Nothing Then
					AcadDocLock.Dispose()
					AcadDocLock = Nothing
				End If
				DBConn.closeDbConn(False)

				' UpdateScreen and the prompt run after the lock has been released, also after an
				' error.
				If AcadDoc IsNot Nothing Then
					AcadDoc.Editor.UpdateScreen()
					AcSendCommandPrompt()
				End If
			End Try
		Else
			MessageAdd("Datenbank nicht verbunden, Abbruch", "TORTERIO.HMap.HMapVerkDB2.DBConn.getVzFromDB",, MsgTypes.Err)
			RetVal = False
		End If

		Return RetVal
	End Function

	''' <summary>
	''' Schiebt die wichtigsten Elemente nach vorn (verdeckende Schilder etc.)
	''' Schiebt übergeordnete Elemente (MAST) an den Anfang
	''' </summary>
	''' <param name="AcadDoc">aktuelles Doc</param>
	''' <param name="TrAct">akt. Transaktion</param>
	''' <returns>Erfolgreich?</returns>
	Private Shared Function setDrawOrder(ByVal AcadDoc As Document, ByVal TrAct As Transaction, ByRef MastObjs As Collection) As Boolean
		' Returns False only when there is no document or no drawn mast; True as soon as the ID
		' lists have been handed over.
		Dim retBo As Boolean = False
		' IDs collected here go as the first list to VerkehrObj_Base.setDrawOrder, those in
		' MastIds_V_TRANS_Hinten as the second.
		Dim MastIds_V_TRANS_20mal As New ObjectIdCollection
		Dim MastIds_V_TRANS_Hinten As New ObjectIdCollection

		If AcadDoc IsNot Nothing AndAlso MastObjs IsNot Nothing AndAlso MastObjs.Count > 0 Then
			Dim MastIds_ALL As New ObjectIdCollection
			' Each item is cast to VerkehrObj_Mast, so the collection must hold only objects
			' returned by drawFromDB_MAST; the slaves below are cast to VerkehrObj_Betrachtung and
			' their slaves to VerkehrObj_VZ.
			For Each curMastObj As VerkehrObj_Mast In MastObjs
				If curMastObj.SlaveObjs IsNot Nothing Then
					For Each curSlaveObj As VerkehrObj_Betrachtung In curMastObj.SlaveObjs
						If curSlaveObj.SlaveObjs IsNot Nothing Then
							For Each curGrpSlaveObj As VerkehrObj_VZ In curSlaveObj.SlaveObjs
								' Group and background objects go to the second list and group
								' ends to the first; any other child goes to neither and keeps its
								' place.
								If curGrpSlaveObj.isGroupVZ OrElse curGrpSlaveObj.isBackgroundVZ Then
									MastIds_V_TRANS_Hinten.Add(curGrpSlaveObj.GeomObjID)
								ElseIf curGrpSlaveObj.isGroupEndVZ Then
									MastIds_V_TRANS_20mal.Add(curGrpSlaveObj.GeomObjID)
								Else

								End If
							Next
						End If
						' Per mast the first list gets the group ends of each Betrachtung, then
						' the Betrachtung itself and the mast last, e.g. [end, Betr, Mast] for one
						' mast with one Betrachtung holding one group end.
						MastIds_V_TRANS_20mal.Add(curSlaveObj.GeomObjID)
					Next
				End If

				MastIds_V_TRANS_20mal.Add(curMastObj.GeomObjID)
			Next
			VerkehrObj_Base.setDrawOrder(AcadDoc.Database, TrAct, MastIds_V_TRANS_20mal, MastIds_V_TRANS_Hinten)

			retBo = True
		End If

		Return retBo
	End Function

	''' <summary>
	''' Zeichnet das Verkehr-Mast-Objekt und erzeugt die Slaves
	''' </summary>
	''' <param name="TrAct">Transaktion</param>
	''' <param name="ModSp">Modelspace</param>
	''' <param name="Row">Objekt-Daten</param>
	''' <param name="draw2D">2D=TRUE</param>
	''' <param name="draw3D">3D=TRUE</param>
	''' <param name="getDeleted">Nur gelöschte zeichnen</param>
	''' <returns></returns>
	Public Shared Function drawFromDB_MAST(ByVal TrAct As Transaction, _
										   ByVal ModSp As BlockTableRecord, _
										   ByRef Row As DataRow, _
										   ByVal draw2D As Boolean, _
										   ByVal draw3D As Boolean, _
										   ByVal getDeleted As Boolean) As VerkehrObj_Base
		' Nothing for both point parameters passes the Point3d default, the origin, since a mast
		' has no parent position.
		Dim retObj As VerkehrObj_Base = drawObjFromDB(TrAct, ModSp, Row, draw2D, draw3D, Nothing, Nothing)

		If retObj IsNot Nothing Then
			' Children are only queried when the mast block was built, so a failed mast leaves its
			' whole tree undrawn.
			Dim DT_ZUG As DataTable = DBConn.getFromDB_BETRACHTUNG(Row("VS_ID").ToString, getDeleted)
			If DT_ZUG IsNot Nothing AndAlso DT_ZUG.Rows.Count > 0 Then
				For Each Zeile As DataRow In DT_ZUG.Rows
					' Each row draws one BETRACHTUNG with its groups and VZ; linking happens
					' inside, so the returned value is not needed here.
					drawFromDB_BETRACHTUNG(TrAct, ModSp, DirectCast(retObj, VerkehrObj_Mast), Zeile, draw2D, draw3D, getDeleted)
				Next
			End If
		End If

		Return retObj
	End Function

	''' <summary>
	''' '''Zeichnet das BETRACHTUNG-Objekt und erzeugt die Slaves
	''' </summary>
	''' <param name="TrAct">Transaktion</param>
	''' <param name="ModSp">Modelspace</param>
	'''  <param name="MastObj">Übergeordnetes Objekt vom Typ Mast</param>
	''' <param name="Row">Objekt-Daten</param>
	''' <param name="draw2D">2D=TRUE</param>
	''' <param name="draw3D">3D=TRUE</param>
	''' <param name="getDeleted">Nur gelöschte zeichnen</param>
	''' <returns></returns>
	Public Shared Function drawFromDB_BETRACHTUNG(ByVal TrAct As Transaction, _
												  ByVal ModSp As BlockTableRecord, _
												  ByRef MastObj As VerkehrObj_Mast, _
												  ByRef Row As DataRow, _
												  ByVal draw2D As Boolean, _
												  ByVal draw3D As Boolean, _
												  ByVal getDeleted As Boolean) As VerkehrObj_Base
		' The mast's 2D position is passed so the '$BLINSLINE_MAST;' attribute of this block is
		' moved onto the mast by drawObjFromDB_fillAttributes.
		Dim retObj As VerkehrObj_Base = drawObjFromDB(TrAct, ModSp, Row, draw2D, draw3D, MastObj.Geom2D_Pos, Nothing)

		If retObj IsNot Nothing Then
			MastObj.addSlaveObj(retObj)

			' Groups are drawn before the plain VZ rows of this BETRACHTUNG; both queries use the
			' BETRACHTUNG's VS_ID.
			Dim DT_Gruppe As DataTable = DBConn.getFromDB_GRUPPE(Row("VS_ID").ToString, getDeleted)
			If DT_Gruppe IsNot Nothing AndAlso DT_Gruppe. _
					Rows.Count > 0 Then
				For Each Zeile As DataRow In DT_Gruppe.Rows
					drawFromDB_GROUP(TrAct, ModSp,
									 MastObj,
									 DirectCast(retObj, VerkehrObj_Betrachtung),
									 Zeile,
									 draw2D, draw3D, getDeleted)
				Next
			End If

			Dim DT_VS As DataTable = DBConn.getFromDB_VZ(Row("VS_ID").ToString, getDeleted)
			If DT_VS IsNot Nothing AndAlso DT_VS.Rows.Count > 0 Then
				For Each Zeile As DataRow In DT_VS.Rows
					drawFromDB_VZ(TrAct, ModSp,
								  MastObj,
								  DirectCast(retObj, VerkehrObj_Betrachtung),
								  Zeile,
								  draw2D, draw3D, getDeleted)
				Next
			End If
		End If


		Return retObj
	End Function

	''' <summary>
	''' Zeichnet das GROUP-Objekt und erzeugt die Slaves
	''' </summary>
	''' <param name="TrAct">Transaktion</param>
	''' <param name="ModSp">Modelspace</param>
	''' <param name="MastObj">Zugehöriges MAST-Objekt</param>
	''' <param name="BetrObj">Zugehöriges Betrachrungs-Objekt</param>
	''' <param name="Row">Objekt-Daten</param>
	''' <param name="draw2D">2D=TRUE</param>
	''' <param name="draw3D">3D=TRUE</param>
	''' <returns></returns>
	Public Shared Function drawFromDB_GROUP(ByVal TrAct As Transaction, _
											ByVal ModSp As BlockTableRecord, _
											ByRef MastObj As VerkehrObj_Mast, _
											ByRef BetrObj As VerkehrObj_Betrachtung, _
											ByRef Row As DataRow, _
											ByVal draw2D As Boolean, _
											ByVal draw3D As Boolean, _
											ByVal getDeleted As Boolean) As VerkehrObj_Base
		' Groups and their VZ receive the positions of both the mast and the BETRACHTUNG for their
		' line attributes.
		Dim retObj As VerkehrObj_Base = drawObjFromDB(TrAct, ModSp, Row, draw2D, draw3D, MastObj.Geom2D_Pos, BetrObj.Geom2D_Pos)

		If retObj IsNot Nothing Then
			BetrObj.addSlaveObj(retObj)

			' The VZ rows of a group are queried by the group's own VS_ID, not by the
			' BETRACHTUNG's.
			Dim DT_VS As DataTable = DBConn.getFromDB_VZ(Row("VS_ID").ToString, getDeleted)
			If DT_VS IsNot Nothing AndAlso DT_VS.Rows.Count > 0 Then
				For Each Zeile As DataRow In DT_VS.Rows
					Dim newVzObj As VerkehrObj_Base = drawFromDB_VZ(TrAct, ModSp, MastObj, BetrObj, Zeile, draw2D, draw3D, getDeleted)
					If newVzObj IsNot Nothing Then
						' Each VZ of the group is linked twice: drawFromDB_VZ already added it to
						' BetrObj, and here it is added to the group as well.
						retObj.addGroupSlaveObj(DirectCast(newVzObj, VerkehrObj_VZ))
					End If
				Next
			End If
		End If

		Return retObj
	End Function

	''' <summary>
	''' Zeichnet das VZ-Objekt und erzeugt die Slaves
	''' </summary>
	''' <param name="TrAct">Transaktion</param>
	''' <param name="ModSp">Modelspace</param>
	''' <param name="MastObj">Zugehöriges MAST-Objekt</param>
	''' <param name="BetrObj">Zugehöriges Betrachrungs-Objekt</param>
	''' <param name="Row">Objekt-Daten</param>
	''' <param name="draw2D">2D=TRUE</param>
	''' <param name="draw3D">3D=TRUE</param>
	''' <returns></returns>
	Public Shared Function drawFromDB_VZ(ByVal TrAct As Transaction,
										 ByVal ModSp As BlockTableRecord,
										 ByRef MastObj As VerkehrObj_Mast,
										 ByRef BetrObj As VerkehrObj_Betrachtung,
										 ByRef Row As DataRow,
										 ByVal draw2D As Boolean,
										 ByVal draw3D As Boolean,
										 ByVal getDeleted As Boolean) As VerkehrObj_Base
		' Returned to the caller so that drawFromDB_GROUP can also attach it to its group.
		Dim retObj As VerkehrObj_Base = drawObjFromDB(TrAct, ModSp, Row, draw2D, draw3D, MastObj.Geom2D_Pos, BetrObj.Geom2D_Pos)

		If retObj IsNot Nothing Then
			BetrObj.addSlaveObj(retObj)
		End If

		Return retObj
	End Function

	''' <summary>
	''' Zeichnet das Objekt und erzeugt die Geometrie (2D oder 3D)
	''' </summary>
	''' <param name="Tract">Transaktion</param>
	''' <param name="ModSp">Modelspace</param>
	''' <param name="Row">Datensatz</param>
	''' <param name="MastInsPnt">Einfügepunkt des MAST-Objekts</param>
	''' <param name="BetrInsPnt">Einfügepunkt des Betrachtungs-Objekts</param>
	''' <returns>Erstelltes Verkehrsobjekt</returns>
	''' <remarks></remarks>
	Private Shared Function drawObjFromDB(ByVal Tract As Transaction,
										  ByVal ModSp As BlockTableRecord,
										  ByRef Row As DataRow,
										  ByVal draw2D As Boolean,
										  ByVal draw3D As Boolean,
										  ByVal MastInsPnt As Point3d,
										  ByVal BetrInsPnt As Point3d) As VerkehrObj_Base
		Dim retVerkObj As VerkehrObj_Base = Nothing

		If Row IsNot Nothing AndAlso pBlockNames IsNot Nothing Then
			If draw2D Then
				Dim CurrSymbolName As String = Row("VS_SymbolName2D").ToString
				' In grey mode the '_SW' variant of the symbol is used unless the name already
				' contains it, e.g. 'A1' becomes 'A1_SW'; that variant must be in the index, or
				' the row is reported as missing.
				If My.Settings.HMapVerk_QueryfromDB_convertToGrey AndAlso Not CurrSymbolName.ToUpper.Contains("_SW") Then
					CurrSymbolName &= "_SW"
				End If

				''Block muss bekannt sein, sonst kein Einfügen
				If pBlockFullFileNames.Contains(CurrSymbolName.ToUpper) Then
					Dim BlockFullFilename As String = pBlockFullFileNames(CurrSymbolName.ToUpper).ToString
					' Z is always 0, so the block is placed in the XY plane whatever the row
					' holds.
					Dim InsPnt As New Point3d(Val(Row("VS_Geom2D_X")), _
											  Val(Row("VS_Geom2D_Y")), _
											  0)


					''Layer für Einfügung
					Dim LayerId As ObjectId
					' A row without a layer name puts the block on the database's current layer.
					If Row("VS_Geom2D_Layer").ToString.Trim.Length > 0 Then
						LayerId = createLayer(Tract, ModSp.Database, Row("VS_Geom2D_Layer").ToString, 7, -1)
					Else
						LayerId = ModSp.Database.Clayer
					End If

					Dim BlkRefID As ObjectId = BlockRefInsert(Tract, ModSp, BlockFullFilename, InsPnt, LayerId, New Scale3d(1, 1, 1), 0, True, MsgTypes.Err)

					''Objekt erzeugen
					If BlkRefID.IsValid Then
						Dim BlkRef As BlockReference = DirectCast(getObjectByObjectID(Tract, BlkRefID, OpenMode.ForWrite), BlockReference)

						Dim BlockSize() As Double = VerkehrObj_Base.getBlockRefSize(BlkRef)
						Dim FactorX As Double = Val(Row("VS_Geom2D_SizeX"))
						' The target size from the row is divided by the block extent, e.g. SizeX
						' 2 on a block 0.5 wide gives 4; with an extent of 0 the raw size is kept,
						' and an empty or zero size falls back to 1.
						If BlockSize(0) > 0 Then FactorX /= BlockSize(0)
						If FactorX = 0 Then FactorX = 1
						Dim FactorY As Double = Val(Row("VS_Geom2D_SizeY"))
						If BlockSize(1) > 0 Then FactorY /= BlockSize(1)
						If FactorY = 0 Then FactorY = 1
						Dim scFact As New Scale3d(FactorX, FactorY, 1)

						' When X and Y differ by less than 0.1 percent the X factor is used on all
						' three axes, e.g. 4 and 4.002 give a uniform 4; otherwise Z stays 1.
						If Math.Abs(1 - FactorX / FactorY) < 0.001 Then
							scFact = New Scale3d(FactorX, FactorX, FactorX)
						End If

						' Scaled first, then rotated by the row's angle in radians.
						BlockRefScaleCOM(BlkRef, scFact)
						BlockRefRotation(Tract, BlkRef, Val(Row("VS_Geom2D_RotRad")))

						' The wrapper is only built when every attribute was filled; after a
						' failed fill the reference stays in model space but Nothing is returned,
						' so no children are drawn for it.
						If drawObjFromDB_fillAttributes(Tract, BlkRef, Row("VS_Attributes").ToString, MastInsPnt, BetrInsPnt, True) Then
							retVerkObj = VerkehrObj_Base.getVerkehrObj_from_AcadEnt(Tract, DirectCast(BlkRef, Entity))

						End If
					Else
						' An insert that gives no valid ID is reported with the row's VS_ID and
						' yields Nothing.
						MessageAdd("Fehler bei Einfügen des Blocks: '" & Row("VS_ID").ToString & "'",
						 "TORTERIO.HMap.HMapVerkDB2.VerkehrObjFunctions.drawObjFromDB",, MsgTypes.Err)
					End If
				Else
					MessageAdd("Block nicht vorhanden: '" & CurrSymbolName & "'",
					 "TORTERIO.HMap.HMapVerkDB2.VerkehrObjFunctions.drawObjFromDB",, MsgTypes.Err)
				End If
			End If

			If draw3D Then

			End If
		Else

		End If

		Return retVerkObj
	End Function

	''' <summary>
	''' Fügt die Attribute ein
	''' </summary>
	''' <param name="TrAct">Akt. Transaktion</param>
	''' <param name="BlRef">Akt. Blockreferenz</param>
	''' <param name="AttStringComplete">String, der alle Attribute enthält (getrennt durch '^^^', Attribut und Inhalt getrennt durch '\\')</param>
	''' <param name="MastInsPnt">Einfügepunkt MAST</param>
	''' <param name="BetrInsPnt">Einfügepunkt Sbetrachtung</param>
	''' <param name="UpdateAtt_BLINSLINE">Attribute für korrekte Balkeneinfügung (Mast/Betr) aktualisieren</param>
	''' <returns>Erfolgreich? True/False</returns>
	''' <remarks></remarks>
	Private Shared Function drawObjFromDB_fillAttributes(ByVal TrAct As Transaction,
														 ByVal BlRef As BlockReference,
														 ByVal AttStringComplete As String,
														 ByVal MastInsPnt As Point3d,
														 ByVal BetrInsPnt As Point3d,
														 ByVal UpdateAtt_BLINSLINE As Boolean) As Boolean
		Dim retBo As Boolean = True

		' Parts are separated by '^^^', and each part is 'TAG\\value\\height\\widthfactor' with
		' the last two optional, e.g. 'NR\\12\\2,5\\0,8' sets NR to '12', height 2.5 and width
		' factor 0.8.
		Dim atts() As String = Split(AttStringComplete, "^^^")

		'Attribute durchgehen und füllen
		If atts.GetUpperBound(0) > 0 Then
			For Each curAtt As String In atts
				Try
					Dim tmpAttArr() As String = Split(curAtt, "\\")
					Dim attNameInBl As String = tmpAttArr(0).Trim.ToUpper
					' A part without '\\' is ignored; -1 marks height and width factor as not
					' given, and only values above 0 are applied.
					If tmpAttArr.GetUpperBound(0) > 0 Then
						Dim Att_ValStr As String = tmpAttArr(1).Trim

						Dim Att_Height As Double = -1
						If tmpAttArr.GetUpperBound(0) >= 2 Then
							Att_Height = Val(tmpAttArr(2).ToString.Replace(",", "."))
						End If
						Dim Att_WidthF As Double = -1
						If tmpAttArr.GetUpperBound(0) >= 3 Then
							Att_WidthF = Val(tmpAttArr(3).ToString.Replace(",", "."))
						End If


						''Attribut in Block finden und setzen (Kopie nötig im Falle von Protoyp-Replacements)
						Dim BlRefAttRef As AttributeReference
						' The attribute is looked up by its upper-cased tag and opened for write;
						' Nothing means the reference has no such tag.
						BlRefAttRef = BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, attNameInBl, OpenMode.ForWrite)

						If BlRefAttRef IsNot Nothing Then
							' Line tags get the text 'X' instead of the stored value and are moved
							' to the parent's position.
							If BlRefAttRef.Tag.ToUpper Like "$BLINSLINE_MAST;*" Then
								BlRefAttRef.TextString = "X"
								setPositionPoint(BlRefAttRef, MastInsPnt)
							ElseIf BlRefAttRef.Tag.ToUpper Like "$BLINSLINE_MASTSICHT;*" Then
								BlRefAttRef.TextString = "X"
								setPositionPoint(BlRefAttRef, BetrInsPnt)
							Else

								' Only plain text values go through the correction table.
								Att_ValStr = translateUnicodeCorrections(Att_ValStr)

								' Each property is written only when it differs, so attributes
								' that are already right stay unchanged.
								If BlRefAttRef.TextString <> Att_ValStr Then BlRefAttRef.TextString = Att_ValStr
								If BlRefAttRef.Height <> Att_Height AndAlso Att_Height > 0 Then BlRefAttRef.Height = Att_Height
								If BlRefAttRef.WidthFactor <> Att_WidthF AndAlso Att_WidthF > 0 Then BlRefAttRef.WidthFactor = Att_WidthF

							End If

						Else			 	 ''Error: Attribut nicht gefunden
							' A missing attribute is tolerated for a zero VZROT value and for
							' blocks named like 'VT_VZ_HZ53_14C_INDIVIDUELL*'; any other missing
							' tag is reported and makes the result False, while the remaining
							' parts are still filled.
							If attNameInBl = "VZROT" AndAlso Val(Att_ValStr) = 0 Then
								'Attribute wurden in Version 7 (?) eingeführt, in evtl. noch nicht verwendeten (umgestalteten) Blöcken ist dieses noch nicht vorhanden
								'Wenn Inhalte === 0 -> Warnung unterdrücken
							ElseIf BlRef.Name.ToUpper Like "VT_VZ_HZ53_14C_INDIVIDUELL*" Then
								'alter Block - kein Drehwinkel vorhanden
							Else
								MessageAdd("Fehler bei Attributsbefüllung in Block (Handle: &h" & Hex(BlRef.Handle.Value) & ")" & vbCrLf &
								 "Attribut '" & attNameInBl & "' existiert nicht in Blockdefinition",
								 "TORTERIO.HMap.HMapVerkDB2.VerkehrObjFunctions.drawObjFromDB_fillAttributes",, MsgTypes.Err)
								retBo = False
							End If
						End If
					End If
				Catch ex As Exception
					' An exception in one part is reported with the block handle in hex, and the
					' loop continues with the next part.
					MessageAdd("Fehler bei Attributsbefüllung in Block (Handle: &h" & Hex(BlRef.Handle.Value) & ")",
					 "TORTERIO.HMap.HMapVerkDB2.VerkehrObjFunctions.drawObjFromDB_fillAttributes", ex, MsgTypes.Err)
					retBo = False
				End Try
			Next
		End If

		''Jetzt Attribute BLINSLINE_MAST |  BLINSLINE_MASTSICHT
		'Texte sind vorhanden, sonst Exception beim Anlegen, Koorinaten werden geändert
		If UpdateAtt_BLINSLINE Then
			' This pass also reaches line attributes that were not in the string: every
			' '$BLINSLINE_' attribute of the block gets the text 'X' and its parent's position,
			' and those already handled are set again to the same values.
			For Each curAttId As ObjectId In BlRef.AttributeCollection
				If curAttId.IsValid AndAlso Not curAttId.IsErased Then
					Dim CurrAttDef As AttributeReference = DirectCast(getObjectByObjectID(TrAct, curAttId, OpenMode.ForWrite), AttributeReference)
					If CurrAttDef IsNot Nothing Then
						If CurrAttDef.Tag.ToUpper Like "$BLINSLINE_MAST;*" Then
							CurrAttDef.TextString = "X"
							setPositionPoint(CurrAttDef, MastInsPnt)
						ElseIf CurrAttDef.Tag.ToUpper Like "$BLINSLINE_MASTSICHT;*" Then
							CurrAttDef.TextString = "X"
							setPositionPoint(CurrAttDef, BetrInsPnt)
						End If
					End If
				End If
			Next
		End If

		Return retBo
	End Function

	Private Shared Function translateUnicodeCorrections(ByVal Str As String) As String
		Dim RetStr As String = Str
		' The correction table is loaded or taken from the cache for each non-blank string; while
		' the file is missing or unreadable the cache stays Nothing and the file is checked again
		' on every call.
		If RetStr.Trim.Length > 0 AndAlso translateUnicodeCorrectionReadFromFile.Count > 0 Then
			For Each curItem As KeyValuePair(Of String, String) In translateUnicodeCorrectionReadFromFile
				' Keys are stored as '*text*', so Like finds any string containing the text; the
				' outer '*' are then cut and each '?' becomes the regex '.', e.g. key '*A?C*'
				' gives pattern 'A.C', and 'AxC' is replaced by the value.
				If RetStr Like curItem.Key Then
					'Platzhalter nun anders behandeln 
					RetStr = Regex.Replace(RetStr, Mid(curItem.Key, 2, curItem.Key.Length - 2).Replace("?", "."), curItem.Value)
				End If
			Next
		End If

		Return RetStr

	End Function


	Private Shared Function translateUnicodeCorrectionReadFromFile() As Dictionary(Of String, String)
		Dim RetVal As Dictionary(Of String, String) = pTranslateUnicodeCorrContent
		If RetVal Is Nothing Then
			RetVal = New Dictionary(Of String, String)

			Dim FullFilePath As String = ""
			Try
				' The file is looked up in the parent folder of the application's folder.
				FullFilePath = My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, ".."), "VZUnicodeCorr.txt")
				If My.Computer.FileSystem.FileExists(FullFilePath) Then
					' Encoding.Default reads the file in the system's ANSI code page.
					Dim tmpStr As String = My.Computer.FileSystem.ReadAllText(FullFilePath, System.Text.Encoding.Default)
					' LF characters are dropped and the text is split at CR, so CRLF and CR line
					' ends give one line each.
					Dim tmpArr() As String = Split(tmpStr.Replace(vbLf, ""), vbCr)

					For Each curStr As String In tmpArr
						If curStr.Trim.Length > 0 Then
							If curStr.Contains(";") Then
								' A line 'A;B' adds key '*A*' with value 'B'; parts after a second
								' ';' are ignored, and a line without ';' is skipped.
								Dim tmpSubArr() As String = Split(curStr, ";")

								' A repeated left side makes Add throw; the Catch reports it, the
								' cache is not set, and the entries read so far serve this call
								' only.
								RetVal.Add("*" & tmpSubArr(0) & "*", tmpSubArr(1))
							End If
						End If
					Next

					' Caching only after a complete read means a file that failed is read again on
					' the next call.
					pTranslateUnicodeCorrContent = RetVal
				End If
			Catch ex As Exception
				MessageAdd("Fehler beim Einlesen der Unicode-Korrekturdatei '" & FullFilePath & ".", "TORTERIO.HMap.HMapVerkDB2.VerkehrObjFunctions.translateCorrectionReadFromFile", ex)
			End Try
		End If

		Return RetVal
	End Function

	''' <summary>
	''' Zeichnet die Verweislinie einer Betrachtung: der Block, den das Attribut '$BLINSLINE_MAST;<Block>'
	''' nennt, wird an der Attributposition (Mast) eingefügt, zur Betrachtung gedreht und auf den Abstand
	''' skaliert (Blocklänge 1 in X)
	''' </summary>
	''' <param name="AcadDoc">aktuelles Doc</param>
	''' <param name="TrAct">akt. Transaktion</param>
	''' <param name="ModSp">Modelspace</param>
	''' <param name="BlRef">Blockreferenz der Betrachtung</param>
	''' <param name="AttRef">Verweis-Attribut '$BLINSLINE_MAST;...' der Betrachtung</param>
	''' <param name="draw3D">3D=TRUE (wie in drawObjFromDB wird nur 2D gezeichnet)</param>
	''' <returns>ID der Verweislinie, ObjectId.Null wenn keine gezeichnet werden kann</returns>
	Public Shared Function updateVerweisLinie(ByVal AcadDoc As Document,
											  ByVal TrAct As Transaction,
											  ByVal ModSp As BlockTableRecord,
											  ByVal BlRef As BlockReference,
											  ByVal AttRef As AttributeReference,
											  ByVal draw3D As Boolean) As ObjectId
		Dim RetID As ObjectId = ObjectId.Null
		If BlRef Is Nothing OrElse AttRef Is Nothing Then Return RetID

		' The block name follows the first ';' of the tag: for '$BLINSLINE_MAST;L1' IndexOf gives
		' 15, and Mid, which counts from 1, starts at 17 and yields 'L1'.
		Dim LineBlName As String = Mid(AttRef.Tag, AttRef.Tag.IndexOf(";") + 2).Trim.ToUpper
		Dim MastPnt As Point3d = Nothing
		' getTextPositionPoint supplies the attribute's position; without a name or a position no
		' line is drawn.
		If LineBlName.Length = 0 OrElse Not getTextPositionPoint(TrAct, AttRef.ObjectId, MastPnt) Then Return RetID
		' Both ends are flattened to Z 0, so length and angle are measured in the XY plane.
		MastPnt = New Point3d(MastPnt.X, MastPnt.Y, 0)
		Dim BetrPnt As New Point3d(BlRef.Position.X, BlRef.Position.Y, 0)
		Dim LineLength As Double = MastPnt.DistanceTo(BetrPnt)
		' Ends closer than 0.0001 give no line, which also avoids an X scale of about zero.
		If LineLength < 0.0001 Then Return RetID

		' The symbol file is taken from the block list of init; a block already in the drawing
		' is used as it is.
		Dim LineBlFile As String = LineBlName
		If pBlockFullFileNames IsNot Nothing AndAlso pBlockFullFileNames.Contains(LineBlName) Then
			LineBlFile = pBlockFullFileNames(LineBlName).ToString
		End If
		' The angle points from mast to BETRACHTUNG, e.g. mast (0,0) and BETRACHTUNG (3,4) give
		' length 5, X scale 5 and about 0.927 radians; the line goes on the BETRACHTUNG's layer.
		RetID = BlockRefInsert(TrAct, ModSp, LineBlFile, MastPnt, BlRef.LayerId, New Scale3d(LineLength, 1, 1),
							   Math.Atan2(BetrPnt.Y - MastPnt.Y, BetrPnt.X - MastPnt.X), True, MsgTypes.Err)
		' An invalid ID from BlockRefInsert is turned into ObjectId.Null, which callers can test.
		If Not RetID.IsValid Then RetID = ObjectId.Null

		Return RetID
	End Function

	Public Shared Function delAllFromModelspace() As Boolean
		Dim RetBo As Boolean = True
		Dim AcadDoc As Document = Nothing
		Dim AcadDocLock As DocumentLock = Nothing
		Dim TrAct As Transaction = Nothing
		Dim CurrModSp As BlockTableRecord = Nothing

		Try
			''Init Acad
			AcadDoc = acApp.Application.DocumentManager.MdiActiveDocument
			' Lock and transaction are set up like in getVzFromDB and released in Finally.
			AcadDocLock = AcadDoc.LockDocument
			TrAct = AcadDoc.TransactionManager.StartTransaction()
			CurrModSp = getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)

			''Erase current objects
			For Each curEnt As ObjectId In CurrModSp
				' Every model space entity is erased except those whose DXF class name begins with
				' 'AEC', which stay in place.
				If curEnt.IsValid AndAlso Not curEnt.IsErased AndAlso Not curEnt.ObjectClass.DxfName.ToUpper.StartsWith("AEC") Then
					TrAct.GetObject(curEnt, OpenMode.ForWrite).Erase()
				End If
			Next

			' All erasures are committed together; on an exception none of them take effect.
			TrAct.Commit()
		Catch ex As Exception
			MessageAdd("Unbekannter Fehler aufgetreten", "TORTERIO.HMap.HMapVerkDB2.DBConn.delAllFromModelspace", ex)
			RetBo = False
		Finally
			If TrAct IsNot Nothing Then
				TrAct.Dispose()
				TrAct = Nothing
			End If
			If AcadDocLock IsNot Nothing Then
				AcadDocLock.Dispose()
				AcadDocLock = Nothing
			End If
			' closeDbConn is called here as in the getVzFromDB overloads, followed by a screen
			' update and a fresh prompt.
			DBConn.closeDbConn(False)

			If AcadDoc IsNot Nothing Then
				AcadDoc.Editor.UpdateScreen()
				AcSendCommandPrompt()
			End If
		End Try

		Return RetBo
	End Function

#End Region
End Class
