Option Explicit On
Option Strict On

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging


Public Class VerkehrObj_VZ
    Inherits VerkehrObj_Base

    Friend pGroupObj As VerkehrObj_VZ = Nothing

    ' Backgroundobject, in which it is if VZ is within 
    Private pBackGroundObj As VerkehrObj_VZ = Nothing

    Public Sub New()
        MyBase.New
    End Sub

    Public Sub New(ByRef TrAct As Transaction, ByRef Ent As Entity)
        MyBase.New(TrAct, Ent)
        With Me
            .pID = BlockRefGetAttValue(TrAct, DirectCast(Ent, BlockReference).AttributeCollection, "DB_ID")
        End With
    End Sub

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

    Friend Overrides ReadOnly Property hasToHaveParent As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Parent-Betrachtungsobject finden
    ''' </summary>
    Public Overrides Function getParentObj(ByRef TrAct As Transaction, ByRef VerkObjs As VerkehrObjects, ByVal Reset As Boolean) As VerkehrObj_Base
        ' The parent found earlier is reused unless Reset is set; if no match is found,
        ' ParentObj stays Nothing and Nothing is returned.
        If Reset = True OrElse ParentObj Is Nothing Then
            ParentObj = Nothing
            ''''''''''''''''''''''''''''''''''''
            ' Parent Betrachtungsobjekt finden
            ''''''''''''''''''''''''''''''''''''
            If GeomObjID.IsValid AndAlso GeomObjID.IsErased = False Then
                ' The parent link comes from where this attribute's text sits, not from the
                ' block's insertion point.
                Dim AttRef As AttributeReference = BlockRefGetAttRefLike(TrAct, GeomObjID, "$BLINSLINE_MASTSICHT;*", OpenMode.ForRead)
                If AttRef IsNot Nothing Then
                    ' nur die Position des Attributes von Relation
                    Dim PosPt As Point3d
                    If getTextPositionPoint(TrAct, AttRef.ObjectId, PosPt) = True Then
                        ' ZDifferenzen verhindern
                        If PosPt.Z <> 0.0 Then
                            PosPt = New Point3d(PosPt.X, PosPt.Y, 0.0)
                        End If
                        Dim BetrType As Type = GetType(VerkehrObj_Betrachtung)
                        ' nur wenn dieser Punkt übereinstimmt ist die gleiche Beschriftung, Nummer und Standort
                        For Each VerkObj As VerkehrObj_Base In VerkObjs.VerkehrObjArr
                            ' Matching the exact type excludes subclasses of
                            ' VerkehrObj_Betrachtung; comparing IDs as strings skips this
                            ' sign's own block.
                            If GeomObjID.ToString <> VerkObj.GeomObjID.ToString AndAlso VerkObj.GetType.Equals(BetrType) = True Then
                                ' The attribute text must lie within 0.0001 drawing units of
                                ' the viewing point's position; flattening Z first keeps a
                                ' height difference from pushing the distance past this
                                ' tolerance.
                                If VerkObj.Geom2D_Pos.DistanceTo(PosPt) < 0.0001 Then
                                    If isSameRotation(VerkObj) Then
                                        Me.ParentObj = VerkObj
                                        ' The link is stored on both sides, and Exit For makes
                                        ' the first viewing point with the same position and
                                        ' rotation the only parent.
                                        VerkObj.addSlaveObj(Me)
                                        Exit For
                                    End If
                                End If
                            End If
                        Next VerkObj
                    Else
                        MessageAdd("Fehler bei Auswertung des VerweisAttributs '$BLINSLINE_MASTSICHT;...' für VZ-Handle: &h" & Hex(GeomObjID.Handle.Value), "TORTERIO.HMap.HMapVerkDB2.VerkehrObj_VZ.findParent", Nothing, MsgTypes.Err, False, Nothing)
                    End If
                Else
                    MessageAdd("Fehler bei Auswertung des ParentObjekts für Betrachtung-Handle: &h" & Hex(GeomObjID.Handle.Value), "TORTERIO.HMap.HMapVerkDB2.VerkehrObj_VZ.findParent", Nothing, MsgTypes.Err, False, Nothing)
                End If
            End If
        End If
        Return ParentObj
    End Function

    ''' <summary>
    ''' Setzen des eigenen IDs im Attribut
    ''' gleichzeitig überprüfen, ob Attribut verhanden wenn nicht dann erstellen
    ''' gleiches für die andere Attribute (ParentObjID, MaststandortID, Richtung)
    ''' </summary>
    ''' <param name="IDStr">ID-Wert </param>
    ''' <returns>True, False</returns>
    Friend Overrides Function setID(ByRef TrAct As Transaction, ByVal IDStr As String) As Boolean
        Dim Ret As Boolean = False
        Try
            ' Attribut MastID
            Dim attribXRefMastID As AttributeReference = BlockRefGetAttRef(TrAct, GeomObjID, "MAST_ID", OpenMode.ForWrite)
            ' The viewing point's own parent supplies the mast ID, so both levels must already
            ' be linked; a missing link raises an exception, which the Catch turns into a
            ' False result.
            If attribXRefMastID.TextString <> ParentObj.ParentObj.ID Then
                attribXRefMastID.TextString = ParentObj.ParentObj.ID
                ' The attribute is moved only when its value changes, so an unchanged value
                ' keeps any manual placement.
                setPositionPoint(attribXRefMastID, ParentObj.ParentObj.Geom2D_Pos)
            End If
            ' Attribut MastsichtID
            Dim attribXRefMastsichtID As AttributeReference = BlockRefGetAttRef(TrAct, GeomObjID, "MASTSICHT_ID", OpenMode.ForWrite)
            ' wenn Attribut Mastsicht nicht vorgesehen ist z.B. bei alter Version des Blockes -> zusätzliches Attribut erzeugen
            If attribXRefMastsichtID Is Nothing Then
                ' ziel Block Referenz bei alten Version des Blockes
                Dim ZielBlock As BlockReference = CType(getObjectByObjectID(TrAct, GeomObjID, OpenMode.ForRead), BlockReference)
                ' ziel Block definition um Infos zu Attributedefinition zu bekommen
                Dim ZielBlockDef As BlockTableRecord = getBlockDef(TrAct, ZielBlock, OpenMode.ForRead, True)
                Dim ZielBlockDef_MastsichtID_AttrDef As AttributeDefinition = Nothing
                ' Loop durch Attributedefinitonen der Ziel-Blocktabelle
                For Each idAttDef As ObjectId In ZielBlockDef
                    If idAttDef.IsValid AndAlso idAttDef.IsErased = False Then
                        ' Checking the DXF name before the cast keeps other entities in the
                        ' block definition out of the AttributeDefinition cast.
                        If idAttDef.ObjectClass.DxfName = "ATTDEF" Then
                            Dim ZielBlockAttDef As AttributeDefinition = CType(getObjectByObjectID(TrAct, idAttDef, OpenMode.ForRead), AttributeDefinition)
                            If ZielBlockAttDef.Tag.ToUpper = "MASTSICHT_ID" Then
                                ZielBlockDef_MastsichtID_AttrDef = ZielBlockAttDef
                                Exit For
                            End If
                        End If
                    End If
                Next idAttDef
                If ZielBlockDef_MastsichtID_AttrDef IsNot Nothing Then
                    attribXRefMastsichtID = New AttributeReference
                    attribXRefMastsichtID.SetDatabaseDefaults()
                    ' Attribut vom Ziel-Selbst kopieren und als Referenz einfügen
                    ' block reference als Transformation um Block exakt zu kopieren
                    attribXRefMastsichtID.SetAttributeFromBlock(ZielBlockDef_MastsichtID_AttrDef, ZielBlock.BlockTransform)
                    ' danach Position anpassen
                    attribXRefMastsichtID.Position = ParentObj.Geom2D_Pos
                    ' Tag-Name anpassen, damit im definierten Format
                    attribXRefMastsichtID.Tag = ZielBlockDef_MastsichtID_AttrDef.Tag
                    ' Wert eintragen
                    attribXRefMastsichtID.TextString = ParentObj.ID
                    ' Alignment must be recomputed after Position is set, otherwise
                    ' non-left-justified text is drawn at a stale point.
                    attribXRefMastsichtID.AdjustAlignment(ZielBlock.Database)
                    ' anfügen zum Block
                    If ZielBlock.IsWriteEnabled = False Then
                        ' The reference was opened for read above, and AppendAttribute needs
                        ' it open for write.
                        ZielBlock = CType(getObjectByObjectID(TrAct, GeomObjID, OpenMode.ForWrite), BlockReference)
                    End If
                    ZielBlock.AttributeCollection.AppendAttribute(attribXRefMastsichtID)
                    ' The new attribute is registered with the transaction after appending, so
                    ' it persists only if the transaction commits.
                    TrAct.AddNewlyCreatedDBObject(attribXRefMastsichtID, True)
                End If
            End If
            If attribXRefMastsichtID.TextString <> ParentObj.ID Then
                attribXRefMastsichtID.TextString = ParentObj.ID
                setPositionPoint(attribXRefMastsichtID, ParentObj.Geom2D_Pos)
            End If
            ' Attribut ID
            Dim attribXRefID As AttributeReference = BlockRefGetAttRef(TrAct, GeomObjID, "DB_ID", OpenMode.ForWrite)
            If attribXRefID.TextString <> IDStr Then
                attribXRefID.TextString = IDStr
            End If
            ' pID is updated only after all three attributes are written; any exception leaves
            ' pID unchanged and returns False.
            pID = IDStr : Ret = True
        Catch ex As Exception
            If GeomObjID.IsValid = True Then
                MessageAdd("Fehler bei Speichern des ID-Wertes in Attribut (Blockhandle: &h" & Hex(GeomObjID.Handle.Value) & ")", "TORTERIO.HMap.HMapVerkDB2.VerkehrObj_VZ.setID", ex, MsgTypes.Err, False, Nothing)
            Else
                MessageAdd("Fehler bei Speichern des ID-Wertes in Attribut", "TORTERIO.HMap.HMapVerkDB2.VerkehrObj_VZ.setID", ex, MsgTypes.Err, False, Nothing)
            End If
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Group members are computed once and cached in GroupSlaveObjs; non-group signs return
    ''' whatever GroupSlaveObjs already holds.
    ''' </summary>
    Friend Function getGroupObjects() As Collection

        Dim TestCol As Collection = GroupSlaveObjs
        If TestCol Is Nothing AndAlso isGroupVZ = True Then

            Dim BetrObj As VerkehrObj_Betrachtung = CType(ParentObj, VerkehrObj_Betrachtung)
            If BetrObj Is Nothing = False AndAlso BetrObj.SlaveObjs Is Nothing = False AndAlso
                    BetrObj.SlaveObjs.Count > 0 Then
                ' Only siblings under the same viewing point are candidates, and every slave
                ' is cast to VerkehrObj_VZ, so another slave type raises an exception.
                For Each VZ As VerkehrObj_VZ In BetrObj.SlaveObjs
                    If VZ.GeomObjID.ToString <> Me.GeomObjID.ToString AndAlso
                            VZ.isWithinExtents(Geom2D_Extents.MinPoint, Geom2D_Extents.MaxPoint) Then
                        If GroupSlaveObjs Is Nothing Then GroupSlaveObjs = New Collection
                        addGroupSlaveObj(VZ)
                        ' The member keeps a back link to its group sign.
                        VZ.pGroupObj = Me
                    End If
                Next VZ
            End If
        End If
        Return GroupSlaveObjs
    End Function

    ''' <summary>
    ''' Sucht nach Objekten, die definierten Eigenschaft z.B. Layerregex nicht matched
    ''' </summary>
    Friend Sub findObjNotLayerMatching(ByRef RetObjIDColl As ObjectIdCollection, ByRef ErrCount_VZ As Integer)

        ' Each mismatching sign adds its ID and raises the caller's counter by one.
        If matchesLayerFilter(My.Settings.HMapVerk_SaveToDB_LayerFilterVZ) = False Then
            RetObjIDColl.Add(GeomObjID)
            ErrCount_VZ += 1
        End If
    End Sub

    ''' <summary>
    ''' Geht durch alle Objekte in BackGroundObjekt, 
    ''' die dem Backgroundobjekt angehören
    ''' und stellt aufrufendes Objekt als angehörend ein
    ''' </summary>
    Public Function addToBackGround(ByRef BackGroundObj As VerkehrObj_VZ) As Boolean
        Dim TestRet As Boolean = True
        pBackGroundObj = BackGroundObj
        ' The background links back once; its own call finds the link and stops there.
        If BackGroundObj.pBackGroundObj IsNot Me Then BackGroundObj.addToBackGround(Me)
        Return TestRet
    End Function


    ''' <summary>
    ''' Prüft, ob Koordinatenpunkt innerhalb Extents liegt 
    ''' bzw. zwischen MIN- und MAX Punkt des Extents liegt
    ''' </summary>
    Public Function isWithinExtents(ByRef ExtMin As Point3d, ByRef ExtMax As Point3d) As Boolean
        Dim TestRet As Boolean = False

        ' Bounds are strict and only X and Y are tested: with extents (0,0)-(10,5), a position
        ' of (10,2) is outside.
        If ExtMin.X < Geom2D_Pos.X AndAlso ExtMax.X > Geom2D_Pos.X Then
            If ExtMin.Y < Geom2D_Pos.Y AndAlso ExtMax.Y > Geom2D_Pos.Y Then
                TestRet = True
            End If
        End If
        Return TestRet
    End Function

End Class
