' Models mast and mast-view (Betrachtung) block references as a three-level hierarchy: a mast
' holds Betrachtung slaves, and each Betrachtung holds VZ slaves. Each object takes its ID from a
' block attribute when it is built. A Betrachtung finds its mast by matching a 2D insertion point
' against the masts in the shared object collection, then registers itself as the mast's slave.
' The layer-filter and grey-state checks walk down the same hierarchy. Betrachtung.setID reads
' ParentObj, so getParentObj has to run first.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOTools.TORTERIOStringTools



''' <summary>
''' Top level of the hierarchy: it has no parent, and its SlaveObjs are expected to hold only
''' VerkehrObj_Betrachtung instances, because the loops below cast each slave to that type.
''' </summary>
Public Class VerkehrObj_Mast
    Inherits VerkehrObj_Base


#Region " CONSTRUCTORS + INITIALIZE + DISPOSE + UPDATE-ROUTINES"
    Sub New()

    End Sub

    ''' <summary>
    ''' Ent must be a BlockReference, or CType throws; the ID comes from the MAST_ID attribute
    ''' value.
    ''' </summary>
    Sub New(ByRef TrAct As Transaction, ByRef Ent As Entity)
        MyBase.New(TrAct, Ent)
        pID = BlockRefGetAttValue(TrAct, CType(Ent, BlockReference).AttributeCollection, "MAST_ID")

    End Sub


#End Region 'CONSTRUCTORS + INITIALIZE + DISPOSE + UPDATE-ROUTINES



    Public Overrides ReadOnly Property isTypeBM() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' A mast reports the VZ type and not the BM type, the same as the Betrachtung class below.
    ''' </summary>
    Public Overrides ReadOnly Property isTypeVZ() As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Overrides ReadOnly Property hasToHaveParent() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' A mast has no parent, so this returns Nothing whatever Reset is.
    ''' </summary>
    Public Overrides Function getParentObj(ByRef TrAct As Transaction, ByRef VerkObjs As VerkehrObjects, ByVal Reset As Boolean) As VerkehrObj_Base
        Return Nothing
    End Function

    ''' <summary>
    ''' The attribute is written only when its text differs, so an unchanged value leaves the
    ''' database object untouched. A failure, including a block with no MAST_ID attribute, is logged
    ''' and returns False with pID unchanged.
    ''' </summary>
    Friend Overrides Function setID(ByRef TrAct As Transaction, ByVal IDStr As String) As Boolean
        Dim RetBool As Boolean = False

        Try
            Dim AttRef As AttributeReference
            AttRef = BlockRefGetAttRef(TrAct, Me.GeomObjID, "MAST_ID", OpenMode.ForWrite)
            If AttRef.TextString <> IDStr Then AttRef.TextString = IDStr
            pID = IDStr
            RetBool = True
        Catch ex As Exception
            MessageAdd("Fehler bei Speichern des ID-Wertes in Attribut", "TORTERIO.HMap.HMapVerkDB2.VerkehrObj_Mast.setID", ex)
        End Try

        Return RetBool

    End Function

    ''' <summary>
    ''' True as soon as one Betrachtung reports a coloured VZ; False when SlaveObjs is Nothing or
    ''' empty.
    ''' </summary>
    Friend Function hasNoneGreyItems() As Boolean
        Dim RetBool As Boolean = False

        If SlaveObjs IsNot Nothing Then
            For Each Betr As VerkehrObj_Betrachtung In SlaveObjs
                If Betr.hasNoneGreyItems = True Then
                    RetBool = True
                    Exit For
                End If
            Next
        End If

        Return RetBool

    End Function

    ''' <summary>
    ''' True only if the mast's layer passes the MAST filter and every Betrachtung passes its own
    ''' nested check. A mast with SlaveObjs Nothing gives False, but an empty list gives True.
    ''' </summary>
    Friend Function matchesLayerFilters() As Boolean
        Dim RetBool As Boolean = False

        If Me.matchesLayerFilter(My.Settings.HMapVerk_SaveToDB_LayerFilterMAST) Then
            If SlaveObjs IsNot Nothing Then
                ' Parent-Layer passt ==> Prüfen, ob Slave-Objekte auch noch passen
                RetBool = True

                For Each Betr As VerkehrObj_Betrachtung In SlaveObjs
                    If Not Betr.matchesLayerFilters = True Then
                        RetBool = False
                        Exit For
                    End If
                Next

            Else
                ' Slave-Liste nicht vorhanden ==> d.h. VZ passt nicht zum Filter!
            End If

        Else
            ' Parent passt nicht zum Filter ==> d.h. VZ passt nicht zum Filter!
        End If

        Return RetBool

    End Function

    ''' <summary>
    ''' Adds every object in the subtree that fails its layer filter to RetObjIDColl. The three
    ''' counters are shared by reference across the whole walk, and each level increments only its
    ''' own counter.
    ''' </summary>
    Friend Sub findObjNotLayerMatching(ByRef RetObjIDColl As ObjectIdCollection, ByRef ErrCount_MAST As Integer, ByRef ErrCount_BETR As Integer, ByRef ErrCount_VZ As Integer)
        If Not Me.matchesLayerFilter(My.Settings.HMapVerk_SaveToDB_LayerFilterMAST) Then
            RetObjIDColl.Add(Me.GeomObjID)
            ErrCount_MAST += 1
        End If

        If SlaveObjs IsNot Nothing Then
            For Each Betr As VerkehrObj_Betrachtung In SlaveObjs
                Call Betr.findObjNotLayerMatching(RetObjIDColl, ErrCount_BETR, ErrCount_VZ)
            Next
        End If

    End Sub


End Class


''' <summary>
''' Middle level: its parent is a VerkehrObj_Mast and its SlaveObjs are expected to be VerkehrObj_VZ
''' instances.
''' </summary>
Public Class VerkehrObj_Betrachtung
    Inherits VerkehrObj_Base


#Region " CONSTRUCTORS + INITIALIZE + DISPOSE + UPDATE-ROUTINES"
    Sub New()

    End Sub

    ''' <summary>
    ''' The ID is read from the MASTSICHT_ID attribute of the block reference.
    ''' </summary>
    Sub New(ByRef TrAct As Transaction, ByRef Ent As Entity)
        MyBase.New(TrAct, Ent)
        pID = BlockRefGetAttValue(TrAct, CType(Ent, BlockReference).AttributeCollection, "MASTSICHT_ID")

    End Sub


#End Region 'CONSTRUCTORS + INITIALIZE + DISPOSE + UPDATE-ROUTINES


    Public Overrides ReadOnly Property isTypeBM() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property isTypeVZ() As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Overrides ReadOnly Property hasToHaveParent() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns the cached parent unless Reset is True or no parent has been found yet. For example,
    ''' a second call with Reset False returns the stored mast without scanning VerkObjs.
    ''' </summary>
    Public Overrides Function getParentObj(ByRef TrAct As Transaction, ByRef VerkObjs As VerkehrObjects, ByVal Reset As Boolean) As VerkehrObj_Base
        If Reset OrElse ParentObj Is Nothing Then
            ParentObj = Nothing

            If Me.GeomObjID.IsValid AndAlso Not Me.GeomObjID.IsErased Then
                ' CERS_BLOCK_DEF.dwg: 'VT_VZ_MASTSICHT' != 'VT_VZ_MASTSICHT_PROJ' ==> über Verweis-Attribut '$BLINSLINE_MAST;...' den Mast projektieren
                Dim VerweisAttRef As AttributeReference = BlockRefGetAttRefLike(TrAct, Me.GeomObjID, "$BLINSLINE_MAST;*", OpenMode.ForRead)
                Dim InsPoint As Point3d = Nothing
                ' Without a reference attribute, the plain VT_VZ_MASTSICHT block counts as sitting
                ' on the mast and uses its own position. In every other case the reference
                ' attribute's text position is used. If that attribute is missing, the call
                ' throws, the error is logged, and InsPoint keeps its default of the origin.
                If VerweisAttRef Is Nothing AndAlso Me.BlockName2D.ToUpper = "VT_VZ_MASTSICHT" Then
                    InsPoint = Me.Geom2D_Pos
                Else
                    Try
                        getTextPositionPoint(TrAct, VerweisAttRef.ObjectId, InsPoint)
                        ' Z is flattened to 0 so the distance test below compares plan positions.
                        If InsPoint.Z <> 0 Then InsPoint = New Point3d(InsPoint.X, InsPoint.Y, 0.0)
                    Catch ex As Exception
                        MessageAdd("Fehler bei Auswertung des VerweisAttributs '$BLINSLINE_MAST;...' für Betrachtung-Handle: &h" & Hex(Me.GeomObjID.Handle.Value), "TORTERIO.HMap.HMapVerkDB2.VerkehrObj_Betrachtung.findParent", Nothing)
                    End Try
                End If

                ' The origin serves as the "no point found" marker, so a reference point lying
                ' exactly at (0,0,0) is reported as an error.
                If InsPoint <> Point3d.Origin Then
                    ' Mast in VerkObjs finden durch punktgenaue Prüfung der Geometrie-Position
                    Dim MastType As Type = GetType(VerkehrObj_Mast)

                    ' Linear scan with an exact type match, so subclasses of VerkehrObj_Mast are
                    ' skipped. The first mast within 0.0001 units wins: a mast at (10,5,0) and
                    ' InsPoint (10.00005,5,0) are 0.00005 apart and match. The mast's Z still
                    ' counts in DistanceTo.
                    For Each ITem As VerkehrObj_Base In VerkObjs.VerkehrObjArr
                        If ITem.GetType().Equals(MastType) Then
                            If ITem.Geom2D_Pos.DistanceTo(InsPoint) < 0.0001 Then
                                ParentObj = ITem

                                ' Registers this object in the mast's slave list, which is the
                                ' list the mast's filter and grey checks iterate.
                                Call ITem.addSlaveObj(Me)
                                Exit For

                            End If
                        End If
                    Next

                Else
                    ' Fehler bei Bestimmung der Einfügepunkts des ParentObjs
                    MessageAdd("Fehler bei Auswertung des ParentObjekts für Betrachtung-Handle: &h" & Hex(Me.GeomObjID.Handle.Value), "TORTERIO.HMap.HMapVerkDB2.VerkehrObj_Betrachtung.findParent")
                End If

            End If
        End If

        Return Me.ParentObj

    End Function

    ''' <summary>
    ''' Step #1 reads ParentObj.ID. With no parent found, that throws and is caught, so the result
    ''' is False.
    ''' </summary>
    Friend Overrides Function setID(ByRef TrAct As Transaction, ByVal IDStr As String) As Boolean
        Dim RetBool As Boolean = False

        Try
            ' #1: MAST_ID-Attribut bestimmen und setzen
            Dim MastIDAttRef As AttributeReference
            MastIDAttRef = BlockRefGetAttRef(TrAct, Me.GeomObjID, "MAST_ID", OpenMode.ForWrite)
            If MastIDAttRef Is Nothing Then
                MessageAdd("Fehlerhafte Blockdefinition, Attribut 'MAST_ID' nicht in Block (Handle &h" & Hex(Me.GeomObjID.Handle.Value) & ") enthalten.", "TORTERIO.HMap.HMapVerkDB2.VerkehrObj_Betrachtung.SetID")
            Else
                If MastIDAttRef.TextString <> Me.ParentObj.ID Then
                    MastIDAttRef.TextString = Me.ParentObj.ID
                    ' The attribute is moved only when its value changes, so an already-matching
                    ' MAST_ID keeps its current position.
                    setPositionPoint(MastIDAttRef, Me.ParentObj.Geom2D_Pos) ' Einfügepunkt-Setzen (nur optisch relevant! HiddenLabels werden als sichtbare Textelemente ausgewertet!)
                End If
            End If

            ' #2: MASTSICHT_ID-Attribut bestimmen und inkl. Parent:Textobject übernehmen
            Dim IDAttRef As AttributeReference
            IDAttRef = BlockRefGetAttRef(TrAct, Me.GeomObjID, "MASTSICHT_ID", OpenMode.ForWrite)
            If IDAttRef Is Nothing Then
                ' MASTSICHT_ID gibt es nicht ==> dann AttRef dazu USERT erzeugen und übernehmen!
                ' Attributdef.an der Id-Position des Parents erzeugen)
                ' AttRef-Instanz am Masts erzeugen
                ' An Eigenschaften von Attdefinition übernehmen und IDStr einsetzen
                ' Attrref zum Block hinzufügen und committen.

                Dim BlockRef As BlockReference = getObjectByObjectID(TrAct, Me.GeomObjID, OpenMode.ForRead)
                Dim BlockDef As BlockTableRecord = getBlockDef(TrAct, BlockRef, OpenMode.ForRead, True)
                Dim AttDef_ID As AttributeDefinition = Nothing
                ' Searches the block definition for an ATTDEF whose tag matches MASTSICHT_ID
                ' case-insensitively. Erased or invalid entries are skipped.
                For Each ObjID As ObjectId In BlockDef
                    If ObjID.IsValid AndAlso Not ObjID.IsErased AndAlso ObjID.ObjectClass.DxfName = "ATTDEF" Then
                        Dim AttDef_Loop As AttributeDefinition = getObjectByObjectID(TrAct, ObjID, OpenMode.ForRead)
                        If AttDef_Loop.Tag.ToUpper = "MASTSICHT_ID" Then
                            AttDef_ID = AttDef_Loop
                            Exit For
                        End If
                    End If
                Next

                If AttDef_ID IsNot Nothing Then
                    ' AttributReference in Object umsetzen
                    ' -------------------------------------
                    IDAttRef = New AttributeReference

                    With IDAttRef
                        .SetDatabaseDefaults()
                        ' Copies the definition's properties through the block transform. The
                        ' position is then overridden so the new ID text sits at the mast.
                        .SetAttributeFromBlock(AttDef_ID, BlockRef.BlockTransform)

                        .Position = Me.ParentObj.Geom2D_Pos

                        .Tag = AttDef_ID.Tag

                        ' Jetzt noch TextString und weitere Properties zuweisen!

                        .TextString = IDStr

                        ' Recomputes the alignment point after Position and TextString change, so
                        ' aligned text lands where it was placed.
                        .AdjustAlignment(BlockRef.Database)
                    End With

                    ' The reference was opened read-only for the definition lookup, so it is
                    ' reopened for write before the attribute is appended.
                    If Not BlockRef.IsWriteEnabled Then BlockRef = getObjectByObjectID(TrAct, Me.GeomObjID, OpenMode.ForWrite) ' Schreibberechtigung holen!
                    BlockRef.AttributeCollection.AppendAttribute(IDAttRef)

                    ' The new attribute has to be registered with the transaction, or it is not
                    ' committed with it.
                    TrAct.AddNewlyCreatedDBObject(IDAttRef, True)
                End If
            End If

            ' If the definition had no MASTSICHT_ID ATTDEF, IDAttRef is still Nothing here. The
            ' access throws, is caught, and the method returns False.
            If IDAttRef.TextString <> IDStr Then IDAttRef.TextString = IDStr
            pID = IDStr
            RetBool = True
        Catch ex As Exception
            MessageAdd("Fehler bei Speichern des ID-Wertes in Attribut", "TORTERIO.HMap.HMapVerkDB2.VerkehrObj_Betrachtung.setID", ex)
        End Try

        Return RetBool

    End Function


    ''' <summary>
    ''' True when any VZ slave is drawn in colour (GreyState.isColor); False for Nothing or an empty
    ''' list.
    ''' </summary>
    Friend Function hasNoneGreyItems() As Boolean
        Dim RetBool As Boolean = False

        If SlaveObjs IsNot Nothing Then
            For Each VZ As VerkehrObj_VZ In SlaveObjs
                If VZ.isGreySymbol2D = GreyState.isColor Then
                    RetBool = True
                    Exit For
                End If
            Next
        End If

        Return RetBool

    End Function


    ''' <summary>
    ''' Unlike the mast version, each VZ is tested directly against the VZ layer filter. SlaveObjs
    ''' Nothing gives False, and an empty list gives True.
    ''' </summary>
    Friend Function matchesLayerFilters() As Boolean
        Dim RetBool As Boolean = False

        If Me.matchesLayerFilter(My.Settings.HMapVerk_SaveToDB_LayerFilterBETR) Then
            If SlaveObjs IsNot Nothing Then
                ' Parent-Layer passt ==> Prüfen, ob Slave-Objekte auch noch passen
                RetBool = True

                For Each VZ As VerkehrObj_VZ In SlaveObjs
                    If Not VZ.matchesLayerFilter(My.Settings.HMapVerk_SaveToDB_LayerFilterVZ) Then
                        RetBool = False
                        Exit For
                    End If
                Next

            Else
                ' Slave-Liste nicht vorhanden ==> d.h. VZ passt nicht zum Filter!
            End If

        Else
            ' Parent passt nicht zum Filter ==> d.h. VZ passt nicht zum Filter!
        End If

        Return RetBool

    End Function


    ''' <summary>
    ''' Logs this object against ErrCount_BETR, then passes ErrCount_VZ down to each VZ, so the
    ''' caller's counters add up across all Betrachtung objects.
    ''' </summary>
    Friend Sub findObjNotLayerMatching(ByRef RetObjIDColl As ObjectIdCollection, ByRef ErrCount_BETR As Integer, ByRef ErrCount_VZ As Integer)
        If Not Me.matchesLayerFilter(My.Settings.HMapVerk_SaveToDB_LayerFilterBETR) Then
            RetObjIDColl.Add(Me.GeomObjID)
            ErrCount_BETR += 1
        End If

        If SlaveObjs IsNot Nothing Then
            For Each VZ As VerkehrObj_VZ In SlaveObjs
                Call VZ.findObjNotLayerMatching(RetObjIDColl, ErrCount_VZ)
            Next
        End If

    End Sub

End Class
