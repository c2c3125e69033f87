' Replacement for the maker's AutoCAD helper library (TORTERIO.TORTERIOAcadConn, module TORTERIOAcTools), written from its callers.
' Opening objects, block and layer tables, inserting blocks, attributes, extents and selections.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOTools

Namespace TORTERIO.TORTERIOAcadConn

    Public Module TORTERIOAcTools

#Region "Objects and tables"

        ''' <summary>Opens the object with ObjID in TrAct in the given mode.</summary>
        Public Function getObjectByObjectID(ByVal TrAct As Transaction, ByVal ObjID As ObjectId, ByVal Mode As OpenMode) As DBObject
            Return TrAct.GetObject(ObjID, Mode)
        End Function

        ''' <summary>Opens the entity with ObjID in TrAct in the given mode.</summary>
        Public Function getEntityByObjectID(ByVal TrAct As Transaction, ByVal ObjID As ObjectId, ByVal Mode As OpenMode) As Entity
            Return DirectCast(TrAct.GetObject(ObjID, Mode), Entity)
        End Function

        ''' <summary>The id of the model space block of Db.</summary>
        Public Function getModelSpaceID(ByVal Db As Database) As ObjectId
            Return SymbolUtilityServices.GetBlockModelSpaceId(Db)
        End Function

        ''' <summary>Opens the model space block of Db.</summary>
        Public Function getModelSpace(ByVal TrAct As Transaction, ByVal Db As Database, ByVal Mode As OpenMode) As BlockTableRecord
            Return DirectCast(TrAct.GetObject(getModelSpaceID(Db), Mode), BlockTableRecord)
        End Function

        ''' <summary>Opens the block definition named BlName in Db; Nothing when there is none.</summary>
        Public Function getBlockDef(ByVal TrAct As Transaction, ByVal Db As Database, ByVal BlName As String, ByVal Mode As OpenMode) As BlockTableRecord
            Dim BT As BlockTable = DirectCast(TrAct.GetObject(Db.BlockTableId, OpenMode.ForRead), BlockTable)
            If Not BT.Has(BlName) Then Return Nothing
            Return DirectCast(TrAct.GetObject(BT(BlName), Mode), BlockTableRecord)
        End Function

        ''' <summary>
        ''' Opens the block definition of BlRef; with Effective, that of the dynamic block it comes
        ''' from (for a dynamic block reference).
        ''' </summary>
        Public Function getBlockDef(ByVal TrAct As Transaction, ByVal BlRef As BlockReference, ByVal Mode As OpenMode, ByVal Effective As Boolean) As BlockTableRecord
            Dim DefID As ObjectId = BlRef.BlockTableRecord
            If Effective AndAlso BlRef.IsDynamicBlock Then DefID = BlRef.DynamicBlockTableRecord
            Return DirectCast(TrAct.GetObject(DefID, Mode), BlockTableRecord)
        End Function

        ''' <summary>
        ''' The name of BlRef's block; with Effective, the name of the dynamic block it comes from.
        ''' Without a transaction one is started for reading that name.
        ''' </summary>
        Public Function getBlockName(ByVal TrAct As Transaction, ByVal BlRef As BlockReference, ByVal Effective As Boolean) As String
            If Not (Effective AndAlso BlRef.IsDynamicBlock) Then Return BlRef.Name
            If TrAct IsNot Nothing Then Return getBlockDef(TrAct, BlRef, OpenMode.ForRead, True).Name
            Using OwnTr As Transaction = BlRef.Database.TransactionManager.StartTransaction()
                Return getBlockDef(OwnTr, BlRef, OpenMode.ForRead, True).Name
            End Using
        End Function

        ''' <summary>True when the drawing of Doc has a block definition named BlName.</summary>
        Public Function BlockExistsInDocument(ByVal TrAct As Transaction, ByVal Doc As Document, ByVal BlName As String) As Boolean
            Dim BT As BlockTable = DirectCast(TrAct.GetObject(Doc.Database.BlockTableId, OpenMode.ForRead), BlockTable)
            Return BT.Has(BlName)
        End Function

        ''' <summary>Opens the layer named LayerName in Db; Nothing when there is none.</summary>
        Public Function getLayerDef(ByVal TrAct As Transaction, ByVal Db As Database, ByVal LayerName As String, ByVal Mode As OpenMode) As LayerTableRecord
            Dim LT As LayerTable = DirectCast(TrAct.GetObject(Db.LayerTableId, OpenMode.ForRead), LayerTable)
            If Not LT.Has(LayerName) Then Return Nothing
            Return DirectCast(TrAct.GetObject(LT(LayerName), Mode), LayerTableRecord)
        End Function

        ''' <summary>
        ''' The id of the layer LayerName in Db. A missing layer is made with the ACI colour
        ''' ColorIndex and the further settings: line weight (when not negative), transparency in
        ''' percent (when above 0), line type (when named and loaded), plottable, on, locked (when
        ''' not 0). An existing layer is returned as it is.
        ''' </summary>
        Public Function createLayer(ByVal TrAct As Transaction, ByVal Db As Database, ByVal LayerName As String, ByVal ColorIndex As Short, _
                                    Optional ByVal LineWeightValue As Integer = -1, _
                                    Optional ByVal TransparencyPercent As Integer = 0, _
                                    Optional ByVal LinetypeName As String = "", _
                                    Optional ByVal IsPlottable As Boolean = True, _
                                    Optional ByVal IsOn As Boolean = True, _
                                    Optional ByVal LockedFlag As Integer = 0) As ObjectId
            Dim LT As LayerTable = DirectCast(TrAct.GetObject(Db.LayerTableId, OpenMode.ForRead), LayerTable)
            If LT.Has(LayerName) Then Return LT(LayerName)

            Dim Layer As New LayerTableRecord
            Layer.Name = LayerName
            Layer.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, ColorIndex)
            If LineWeightValue >= 0 Then Layer.LineWeight = CType(LineWeightValue, LineWeight)
            If TransparencyPercent > 0 Then Layer.Transparency = New Autodesk.AutoCAD.Colors.Transparency(CByte(255 * (100 - TransparencyPercent) \ 100))
            If LinetypeName.Length > 0 Then
                Dim LtT As LinetypeTable = DirectCast(TrAct.GetObject(Db.LinetypeTableId, OpenMode.ForRead), LinetypeTable)
                If LtT.Has(LinetypeName) Then Layer.LinetypeObjectId = LtT(LinetypeName)
            End If
            Layer.IsPlottable = IsPlottable
            Layer.IsOff = Not IsOn
            Layer.IsLocked = (LockedFlag <> 0)

            LT.UpgradeOpen()
            Dim LayerID As ObjectId = LT.Add(Layer)
            TrAct.AddNewlyCreatedDBObject(Layer, True)
            Return LayerID
        End Function

#End Region

#Region "Block references"

        ''' <summary>
        ''' The full name of the file BlName.dwg in the first of Folders that has it (with
        ''' SubFolders also below them); "" when none has it.
        ''' </summary>
        Public Function BlockNameToFullName(ByVal TrAct As Transaction, ByVal Doc As Document, ByVal BlName As String, ByVal Folders() As String, ByVal SubFolders As Boolean) As String
            Dim Scope As SearchOption = If(SubFolders, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)
            For Each Folder As String In Folders
                If Folder IsNot Nothing AndAlso Directory.Exists(Folder) Then
                    ' File names compare without case, as on the host's file system.
                    For Each Found As String In Directory.GetFiles(Folder, "*", Scope)
                        If String.Equals(Path.GetFileName(Found), BlName & ".dwg", StringComparison.OrdinalIgnoreCase) Then Return Found
                    Next
                End If
            Next
            Return ""
        End Function

        ''' <summary>
        ''' Inserts the block of the file FullFileName into Space: the definition (named like the
        ''' file) is loaded from the file when Space's drawing lacks it; the reference gets
        ''' position, layer, scale and rotation, and with AddAttRefs the attribute references of the
        ''' definition's attribute definitions. Returns the reference's id, ObjectId.Null (with a
        ''' message of type MsgType) on failure.
        ''' </summary>
        Public Function BlockRefInsert(ByVal TrAct As Transaction, ByVal Space As BlockTableRecord, ByVal FullFileName As String, _
                                       ByVal InsPoint As Point3d, ByVal LayerID As ObjectId, ByVal Scale As Scale3d, ByVal Rotation As Double, _
                                       ByVal AddAttRefs As Boolean, _
                                       Optional ByVal MsgType As TORTERIOMessaging.MsgTypes = TORTERIOMessaging.MsgTypes.Err) As ObjectId
            Return InsertBlock(TrAct, Space.Database, Space, FullFileName, InsPoint, LayerID, Scale, Rotation, AddAttRefs, MsgType)
        End Function

        ''' <summary>As above, into Space of the drawing of Doc.</summary>
        Public Function BlockRefInsert(ByVal TrAct As Transaction, ByVal Doc As Document, ByVal Space As BlockTableRecord, ByVal FullFileName As String, _
                                       ByVal InsPoint As Point3d, ByVal LayerID As ObjectId, ByVal Scale As Scale3d, ByVal Rotation As Double, _
                                       ByVal AddAttRefs As Boolean, _
                                       Optional ByVal MsgType As TORTERIOMessaging.MsgTypes = TORTERIOMessaging.MsgTypes.Err) As ObjectId
            Return InsertBlock(TrAct, Doc.Database, Space, FullFileName, InsPoint, LayerID, Scale, Rotation, AddAttRefs, MsgType)
        End Function

        Private Function InsertBlock(ByVal TrAct As Transaction, ByVal Db As Database, ByVal Space As BlockTableRecord, ByVal FullFileName As String, _
                                     ByVal InsPoint As Point3d, ByVal LayerID As ObjectId, ByVal Scale As Scale3d, ByVal Rotation As Double, _
                                     ByVal AddAttRefs As Boolean, ByVal MsgType As TORTERIOMessaging.MsgTypes) As ObjectId
            Try
                Dim BlName As String = Path.GetFileNameWithoutExtension(FullFileName)
                Dim BT As BlockTable = DirectCast(TrAct.GetObject(Db.BlockTableId, OpenMode.ForRead), BlockTable)
                Dim DefID As ObjectId
                If BT.Has(BlName) Then
                    DefID = BT(BlName)
                Else
                    Using FileDb As New Database(False, True)
                        FileDb.ReadDwgFile(FullFileName, FileShare.Read, True, "")
                        DefID = Db.Insert(BlName, FileDb, True)
                    End Using
                End If

                Dim BlRef As New BlockReference(InsPoint, DefID)
                BlRef.ScaleFactors = Scale
                BlRef.Rotation = Rotation
                BlRef.LayerId = LayerID
                If Not Space.IsWriteEnabled Then Space.UpgradeOpen()
                Dim BlRefID As ObjectId = Space.AppendEntity(BlRef)
                TrAct.AddNewlyCreatedDBObject(BlRef, True)

                If AddAttRefs Then
                    Dim BlDef As BlockTableRecord = DirectCast(TrAct.GetObject(DefID, OpenMode.ForRead), BlockTableRecord)
                    For Each EntID As ObjectId In BlDef
                        If EntID.ObjectClass.DxfName = "ATTDEF" Then
                            Dim AttDef As AttributeDefinition = DirectCast(TrAct.GetObject(EntID, OpenMode.ForRead), AttributeDefinition)
                            If Not AttDef.Constant Then
                                Dim AttRef As New AttributeReference
                                AttRef.SetAttributeFromBlock(AttDef, BlRef.BlockTransform)
                                AttRef.TextString = AttDef.TextString
                                BlRef.AttributeCollection.AppendAttribute(AttRef)
                                TrAct.AddNewlyCreatedDBObject(AttRef, True)
                            End If
                        End If
                    Next
                End If
                Return BlRefID
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Block '" & FullFileName & "' konnte nicht eingefügt werden", _
                                             "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert", ex, MsgType)
                Return ObjectId.Null
            End Try
        End Function

        ''' <summary>Gives BlRef (open for write) the scale factors Scale; its attributes follow.</summary>
        Public Sub BlockRefScaleCOM(ByVal BlRef As BlockReference, ByVal Scale As Scale3d)
            Dim Before As Matrix3d = BlRef.BlockTransform
            BlRef.ScaleFactors = Scale
            MoveAttRefs(Nothing, BlRef, BlRef.BlockTransform * Before.Inverse())
        End Sub

        ''' <summary>Gives BlRef (open for write) the rotation RotRad (radians); its attributes follow.</summary>
        Public Sub BlockRefRotation(ByVal TrAct As Transaction, ByVal BlRef As BlockReference, ByVal RotRad As Double)
            Dim Before As Matrix3d = BlRef.BlockTransform
            BlRef.Rotation = RotRad
            MoveAttRefs(TrAct, BlRef, BlRef.BlockTransform * Before.Inverse())
        End Sub

        ' Applies Change to the attribute references of BlRef (opened in TrAct, or in the top
        ' transaction when TrAct is Nothing).
        Private Sub MoveAttRefs(ByVal TrAct As Transaction, ByVal BlRef As BlockReference, ByVal Change As Matrix3d)
            For Each AttID As ObjectId In BlRef.AttributeCollection
                Dim Att As Entity
                If TrAct Is Nothing Then
                    Att = DirectCast(AttID.GetObject(OpenMode.ForWrite), Entity)
                Else
                    Att = DirectCast(TrAct.GetObject(AttID, OpenMode.ForWrite), Entity)
                End If
                Att.TransformBy(Change)
            Next
        End Sub

#End Region

#Region "Attributes"

        ''' <summary>The attribute reference with tag Tag (any case) of the block reference BlRefID; Nothing when absent.</summary>
        Public Function BlockRefGetAttRef(ByVal TrAct As Transaction, ByVal BlRefID As ObjectId, ByVal Tag As String, ByVal Mode As OpenMode) As AttributeReference
            Dim BlRef As BlockReference = DirectCast(TrAct.GetObject(BlRefID, OpenMode.ForRead), BlockReference)
            Return BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, Tag, Mode)
        End Function

        ''' <summary>The attribute reference with tag Tag (any case) in AttColl; Nothing when absent.</summary>
        Public Function BlockRefGetAttRef(ByVal TrAct As Transaction, ByVal AttColl As AttributeCollection, ByVal Tag As String, ByVal Mode As OpenMode) As AttributeReference
            Return FindAttRef(TrAct, AttColl, Tag, False, Mode)
        End Function

        ''' <summary>The first attribute reference of BlRefID whose tag matches the pattern TagLike (Like, any case); Nothing when absent.</summary>
        Public Function BlockRefGetAttRefLike(ByVal TrAct As Transaction, ByVal BlRefID As ObjectId, ByVal TagLike As String, ByVal Mode As OpenMode) As AttributeReference
            Dim BlRef As BlockReference = DirectCast(TrAct.GetObject(BlRefID, OpenMode.ForRead), BlockReference)
            Return BlockRefGetAttRefLike(TrAct, BlRef.AttributeCollection, TagLike, Mode)
        End Function

        ''' <summary>The first attribute reference in AttColl whose tag matches the pattern TagLike (Like, any case); Nothing when absent.</summary>
        Public Function BlockRefGetAttRefLike(ByVal TrAct As Transaction, ByVal AttColl As AttributeCollection, ByVal TagLike As String, ByVal Mode As OpenMode) As AttributeReference
            Return FindAttRef(TrAct, AttColl, TagLike, True, Mode)
        End Function

        ''' <summary>The text of the attribute Tag in AttColl; Nothing when absent.</summary>
        Public Function BlockRefGetAttValue(ByVal TrAct As Transaction, ByVal AttColl As AttributeCollection, ByVal Tag As String) As String
            Dim AttRef As AttributeReference = FindAttRef(TrAct, AttColl, Tag, False, OpenMode.ForRead)
            If AttRef Is Nothing Then Return Nothing
            Return AttRef.TextString
        End Function

        ''' <summary>
        ''' Sets the text of the attribute Tag in AttColl (Tag a Like pattern with TagLike; every
        ''' matching attribute with AllMatches, else the first). False when none matched.
        ''' </summary>
        Public Function BlockRefSetAttValue(ByVal TrAct As Transaction, ByVal AttColl As AttributeCollection, ByVal Tag As String, ByVal Value As String, _
                                            ByVal TagLike As Boolean, ByVal AllMatches As Boolean) As Boolean
            Dim Done As Boolean = False
            For Each AttID As ObjectId In AttColl
                If AttID.IsValid AndAlso Not AttID.IsErased Then
                    Dim AttRef As AttributeReference = DirectCast(TrAct.GetObject(AttID, OpenMode.ForRead), AttributeReference)
                    If TagMatches(AttRef.Tag, Tag, TagLike) Then
                        AttRef.UpgradeOpen()
                        AttRef.TextString = Value
                        Done = True
                        If Not AllMatches Then Exit For
                    End If
                End If
            Next
            Return Done
        End Function

        Private Function FindAttRef(ByVal TrAct As Transaction, ByVal AttColl As AttributeCollection, ByVal Tag As String, ByVal TagLike As Boolean, ByVal Mode As OpenMode) As AttributeReference
            For Each AttID As ObjectId In AttColl
                If AttID.IsValid AndAlso Not AttID.IsErased Then
                    Dim AttRef As AttributeReference = DirectCast(TrAct.GetObject(AttID, OpenMode.ForRead), AttributeReference)
                    If TagMatches(AttRef.Tag, Tag, TagLike) Then
                        If Mode = OpenMode.ForRead Then Return AttRef
                        Return DirectCast(TrAct.GetObject(AttID, Mode), AttributeReference)
                    End If
                End If
            Next
            Return Nothing
        End Function

        Private Function TagMatches(ByVal AttTag As String, ByVal Tag As String, ByVal TagLike As Boolean) As Boolean
            If TagLike Then Return AttTag.ToUpper Like Tag.ToUpper
            Return AttTag.ToUpper = Tag.ToUpper
        End Function

        ''' <summary>
        ''' The placing point of the text (or attribute) TextID: its position for left-aligned text,
        ''' else its alignment point. False when TextID is no text.
        ''' </summary>
        Public Function getTextPositionPoint(ByVal TrAct As Transaction, ByVal TextID As ObjectId, ByRef PosPoint As Point3d) As Boolean
            Dim Txt As DBText = TryCast(TrAct.GetObject(TextID, OpenMode.ForRead), DBText)
            If Txt Is Nothing Then Return False
            PosPoint = If(Txt.IsDefaultAlignment, Txt.Position, Txt.AlignmentPoint)
            Return True
        End Function

        ''' <summary>Moves the text (or attribute, open for write) so that its placing point is PosPoint.</summary>
        Public Sub setPositionPoint(ByVal Txt As DBText, ByVal PosPoint As Point3d)
            If Txt.IsDefaultAlignment Then
                Txt.Position = PosPoint
            Else
                Txt.AlignmentPoint = PosPoint
                Txt.AdjustAlignment(Txt.Database)
            End If
        End Sub

#End Region

#Region "Geometry"

        ''' <summary>
        ''' The extents of BlRef: with WithoutAttRefs only its block geometry, else also its visible
        ''' attributes (with text); with Flat the Z values are 0. False on failure.
        ''' </summary>
        Public Function getBlockRefExtents(ByVal TrAct As Transaction, ByVal BlRef As BlockReference, ByVal WithoutAttRefs As Boolean, _
                                           ByRef ExtMin As Point3d, ByRef ExtMax As Point3d, ByVal Flat As Boolean) As Boolean
            If Not getBlockRefExtentsWithoutAttReferences(BlRef, ExtMin, ExtMax) Then Return False
            Dim Ext As New Extents3d(ExtMin, ExtMax)
            If Not WithoutAttRefs Then
                For Each AttID As ObjectId In BlRef.AttributeCollection
                    If AttID.IsValid AndAlso Not AttID.IsErased Then
                        Dim AttRef As AttributeReference = DirectCast(TrAct.GetObject(AttID, OpenMode.ForRead), AttributeReference)
                        If Not AttRef.Invisible AndAlso AttRef.TextString.Length > 0 Then Ext.AddExtents(AttRef.GeometricExtents)
                    End If
                Next
            End If
            ExtMin = Ext.MinPoint
            ExtMax = Ext.MaxPoint
            If Flat Then
                ExtMin = New Point3d(ExtMin.X, ExtMin.Y, 0)
                ExtMax = New Point3d(ExtMax.X, ExtMax.Y, 0)
            End If
            Return True
        End Function

        ''' <summary>
        ''' The extents of BlRef's block geometry alone (a reference of the same definition and
        ''' transform but without attribute references). False on failure.
        ''' </summary>
        Public Function getBlockRefExtentsWithoutAttReferences(ByVal BlRef As BlockReference, ByRef ExtMin As Point3d, ByRef ExtMax As Point3d) As Boolean
            Try
                Using Bare As New BlockReference(Point3d.Origin, BlRef.BlockTableRecord)
                    Bare.BlockTransform = BlRef.BlockTransform
                    Dim Ext As Extents3d = Bare.GeometricExtents
                    ExtMin = Ext.MinPoint
                    ExtMax = Ext.MaxPoint
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>The difference Angle1 - Angle2 in radians, brought into -π..π.</summary>
        Public Function getAngleDiff(ByVal Angle1 As Double, ByVal Angle2 As Double) As Double
            Dim Diff As Double = (Angle1 - Angle2) Mod (2 * Math.PI)
            If Diff > Math.PI Then Diff -= 2 * Math.PI
            If Diff < -Math.PI Then Diff += 2 * Math.PI
            Return Diff
        End Function

#End Region

#Region "Selection and prompts"

        ''' <summary>
        ''' Block references whose block name is one of the comma-separated BlockNames (wildcards
        ''' allowed) on layers matching LayerNames: all of the drawing with SelectAll, else picked by
        ''' the user with the prompt PromptStr. With SetImplied the result becomes the implied
        ''' selection. Nothing when nothing was found or the selection was cancelled.
        ''' </summary>
        Public Function getSelectionSet_ByBlockNames(ByVal Ed As Editor, ByVal BlockNames As String, ByVal LayerNames As String, _
                                                     ByVal SelectAll As Boolean, ByVal SetImplied As Boolean, ByVal PromptStr As String) As SelectionSet
            Dim Names As New List(Of String)
            For Each Name As String In BlockNames.Split(","c)
                If Name.Trim.Length > 0 Then Names.Add(Name.Trim)
            Next
            If Names.Count = 0 Then Return Nothing
            If LayerNames Is Nothing OrElse LayerNames.Trim.Length = 0 Then LayerNames = "*"

            Dim Filter As New List(Of TypedValue)
            Filter.Add(New TypedValue(CInt(DxfCode.Start), "INSERT"))
            Filter.Add(New TypedValue(CInt(DxfCode.LayerName), LayerNames))
            Filter.Add(New TypedValue(CInt(DxfCode.Operator), "<or"))
            For Each Name As String In Names
                Filter.Add(New TypedValue(CInt(DxfCode.BlockName), Name))
            Next
            Filter.Add(New TypedValue(CInt(DxfCode.Operator), "or>"))
            Return RunSelection(Ed, Filter, SelectAll, SetImplied, PromptStr)
        End Function

        ''' <summary>
        ''' Objects carrying XData of the application AppName: picked by the user (UserSelect, with
        ''' the prompt PromptStr) or else all of the drawing. With SetImplied the result becomes the
        ''' implied selection. Nothing when nothing was found or the selection was cancelled.
        ''' </summary>
        Public Function getSelectionSet_ByEEDAppName(ByVal Ed As Editor, ByVal AppName As String, ByVal UserSelect As Boolean, _
                                                     ByVal PromptStr As String, ByVal SetImplied As Boolean) As SelectionSet
            Dim Filter As New List(Of TypedValue)
            Filter.Add(New TypedValue(CInt(DxfCode.ExtendedDataRegAppName), AppName))
            Return RunSelection(Ed, Filter, Not UserSelect, SetImplied, PromptStr)
        End Function

        Private Function RunSelection(ByVal Ed As Editor, ByVal Filter As List(Of TypedValue), ByVal SelectAll As Boolean, _
                                      ByVal SetImplied As Boolean, ByVal PromptStr As String) As SelectionSet
            Dim SelFilter As New SelectionFilter(Filter.ToArray)
            Dim Res As PromptSelectionResult
            If SelectAll Then
                Res = Ed.SelectAll(SelFilter)
            Else
                AcSetFocus()
                Dim Opts As New PromptSelectionOptions
                If PromptStr IsNot Nothing AndAlso PromptStr.Length > 0 Then Opts.MessageForAdding = PromptStr
                Res = Ed.GetSelection(Opts, SelFilter)
            End If
            If Res.Status <> PromptStatus.OK Then Return Nothing
            If SetImplied Then Ed.SetImpliedSelection(Res.Value.GetObjectIds)
            Return Res.Value
        End Function

        ''' <summary>
        ''' Lets the user pick a window: a first point (Prompt1) and the opposite corner (Prompt2),
        ''' which go into Points. False when cancelled.
        ''' </summary>
        Public Function getWindow(ByVal Ed As Editor, ByVal Prompt1 As String, ByVal Prompt2 As String, ByRef Points As Point3dCollection) As Boolean
            AcSetFocus()
            Dim Res1 As PromptPointResult = Ed.GetPoint(New PromptPointOptions(Prompt1))
            If Res1.Status <> PromptStatus.OK Then Return False
            Dim Res2 As PromptPointResult = Ed.GetCorner(New PromptCornerOptions(Prompt2, Res1.Value))
            If Res2.Status <> PromptStatus.OK Then Return False
            Points.Clear()
            Points.Add(Res1.Value)
            Points.Add(Res2.Value)
            Return True
        End Function

#End Region

    End Module

End Namespace
