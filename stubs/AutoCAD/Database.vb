' Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Database (an in-memory drawing) - not the real library.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>
    ''' Only part of AutoCAD's UnitsValue, which also has Miles (3), Yards and other units; the
    ''' members shown keep AutoCAD's numbers.
    ''' </summary>
    Public Enum UnitsValue
        Undefined = 0
        Inches = 1
        Feet = 2
        Millimeters = 4
        Centimeters = 5
        Meters = 6
        Kilometers = 7
    End Enum

    Public Enum DwgVersion
        Current = 29
        AC1015 = 23
        AC1018 = 25
        AC1021 = 27
        AC1024 = 29
        AC1027 = 31
        AC1032 = 33
        Newest = 33
    End Enum

    Public Class Database
        Implements IDisposable
        Friend ReadOnly Objects As New Dictionary(Of Long, IdEntry)
        Friend NextHandle As Long = 1
        Private ReadOnly pTM As TransactionManager
        Friend pBlockTable, pLayerTable, pLinetypeTable, pTextStyleTable, pRegAppTable, pNod As ObjectId
        Private pClayer, pTextstyle As ObjectId
        Private pInsunits As UnitsValue = UnitsValue.Undefined
        Private pInsbase As Point3d
        Private pExtmin As New Point3d(1.0E+20, 1.0E+20, 1.0E+20)
        Private pExtmax As New Point3d(-1.0E+20, -1.0E+20, -1.0E+20)
        Private pFilename As String = ""

        ''' <summary>buildDefaultDrawing: the tables, layer 0, model space etc.; as in a new drawing, model space has no
        ''' ACAD_SORTENTS table until DrawOrderTableId makes it.</summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            ' noDocument is not used here; AutoCAD uses it to keep a new database from being tied
            ' to the active document.
            pTM = New TransactionManager(Me)
            If buildDefaultDrawing Then BuildDefaults()
        End Sub

        Friend Sub BuildDefaults()
            pBlockTable = AddObject(New BlockTable, ObjectId.Null)
            pLayerTable = AddObject(New LayerTable, ObjectId.Null)
            pLinetypeTable = AddObject(New LinetypeTable, ObjectId.Null)
            pTextStyleTable = AddObject(New TextStyleTable, ObjectId.Null)
            pRegAppTable = AddObject(New RegAppTable, ObjectId.Null)
            pNod = AddObject(New DBDictionary, ObjectId.Null)
            For Each n As String In {"ByBlock", "ByLayer", "Continuous"}
                Table(Of LinetypeTable)(pLinetypeTable).Add(New LinetypeTableRecord With {.Name = n})
            Next
            pClayer = Table(Of LayerTable)(pLayerTable).Add(New LayerTableRecord With {.Name = "0"})
            pTextstyle = Table(Of TextStyleTable)(pTextStyleTable).Add(New TextStyleTableRecord With {.Name = "Standard"})
            Table(Of RegAppTable)(pRegAppTable).Add(New RegAppTableRecord With {.Name = "ACAD"})
            Dim bt As BlockTable = Table(Of BlockTable)(pBlockTable)
            Dim ms As New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace}
            bt.Add(ms)
            bt.Add(New BlockTableRecord With {.Name = BlockTableRecord.PaperSpace})
            If NextHandle < &H20 Then NextHandle = &H20
        End Sub

        Friend Function Table(Of T As DBObject)(id As ObjectId) As T
            Return CType(id.E.Obj, T)
        End Function

        ''' <summary>Makes obj resident with a new (or the given) handle, owned by owner.</summary>
        Friend Function AddObject(obj As DBObject, owner As ObjectId, Optional handle As Long = 0) As ObjectId
            If obj.kEntry IsNot Nothing Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "object is already in a database")
            If handle = 0 Then
                handle = NextHandle
            ElseIf Objects.ContainsKey(handle) Then
                Throw New Runtime.Exception(ErrorStatus.InvalidInput, "handle " & handle.ToString("X") & " is already used")
            End If
            If handle >= NextHandle Then NextHandle = handle + 1
            Dim e As New IdEntry(Me, handle, obj)
            Objects(handle) = e
            obj.kEntry = e
            obj.kDb = Nothing
            obj.pOwner = owner
            pTM.RecordCreation(obj)
            Return New ObjectId(e)
        End Function

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return pTM
            End Get
        End Property
        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return pBlockTable
            End Get
        End Property
        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return pLayerTable
            End Get
        End Property
        Public ReadOnly Property LinetypeTableId As ObjectId
            Get
                Return pLinetypeTable
            End Get
        End Property
        Public ReadOnly Property TextStyleTableId As ObjectId
            Get
                Return pTextStyleTable
            End Get
        End Property
        Public ReadOnly Property RegAppTableId As ObjectId
            Get
                Return pRegAppTable
            End Get
        End Property
        Public ReadOnly Property CurrentSpaceId As ObjectId
            Get
                ' Always model space in this stub; in AutoCAD it is the paper space block when a
                ' layout is active.
                Return Table(Of BlockTable)(pBlockTable)(BlockTableRecord.ModelSpace)
            End Get
        End Property
        Friend ReadOnly Property ModelSpace As BlockTableRecord
            Get
                Return CType(CurrentSpaceId.E.Obj, BlockTableRecord)
            End Get
        End Property
        Public Property Clayer As ObjectId
            Get
                Return pClayer
            End Get
            Set(value As ObjectId)
                If Not TypeOf value.E?.Obj Is LayerTableRecord Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "not a layer")
                pClayer = value
            End Set
        End Property
        Public Property Textstyle As ObjectId
            Get
                Return pTextstyle
            End Get
            Set(value As ObjectId)
                pTextstyle = value
            End Set
        End Property
        Public Property Insunits As UnitsValue
            Get
                Return pInsunits
            End Get
            Set(value As UnitsValue)
                pInsunits = value
            End Set
        End Property
        Public Property Insbase As Point3d
            Get
                Return pInsbase
            End Get
            Set(value As Point3d)
                pInsbase = value
            End Set
        End Property
        Public ReadOnly Property Extmin As Point3d
            Get
                Return pExtmin
            End Get
        End Property
        Public ReadOnly Property Extmax As Point3d
            Get
                Return pExtmax
            End Get
        End Property
        ''' <summary>Recomputes Extmin/Extmax from the model space entities.</summary>
        Public Sub UpdateExt(bestFit As Boolean)
            ' bestFit is ignored; the box always comes from model space entities only, and an
            ' empty model space gets back the inverted 1e20 box that AutoCAD also uses for a
            ' drawing with no extents.
            Dim ext As Extents3d? = Nothing
            For Each id As ObjectId In ModelSpace
                Dim e As Extents3d? = CType(id.E.Obj, Entity).ExtentsOrNothing(Matrix3d.Identity)
                If e.HasValue Then ext = If(ext.HasValue, ext.Value.Including(e.Value.MinPoint).Including(e.Value.MaxPoint), e)
            Next
            If ext.HasValue Then
                pExtmin = ext.Value.MinPoint : pExtmax = ext.Value.MaxPoint
            Else
                pExtmin = New Point3d(1.0E+20, 1.0E+20, 1.0E+20) : pExtmax = New Point3d(-1.0E+20, -1.0E+20, -1.0E+20)
            End If
        End Sub
        Public ReadOnly Property Filename As String
            Get
                Return pFilename
            End Get
        End Property

        Friend Function RegAppExists(name As String) As Boolean
            Return Table(Of RegAppTable)(pRegAppTable).Has(name)
        End Function

        ' ---- files ----
        Public Sub ReadDwgFile(fileName As String, shareMode As System.IO.FileShare, allowCPConversion As Boolean, password As String)
            If Not System.IO.File.Exists(fileName) Then Throw New Runtime.Exception(ErrorStatus.FileNotFound, fileName)
            ' shareMode, allowCPConversion and password are ignored, and the file is read in this
            ' stub's text format rather than as a DWG, unlike in AutoCAD.
            If pBlockTable.IsNull Then BuildDefaults()
            DwgTextFile.Read(Me, fileName)
            pFilename = System.IO.Path.GetFullPath(fileName)
        End Sub
        ''' <summary>
        ''' Empty here; in AutoCAD it reads the rest of the drawing into memory and, when closeFile
        ''' is true, releases the file.
        ''' </summary>
        Public Sub CloseInput(closeFile As Boolean)
        End Sub
        Public Sub SaveAs(fileName As String, version As DwgVersion)
            UpdateExt(True)
            ' version is ignored: the file is always written in this stub's text format, while
            ' AutoCAD writes a DWG of the chosen release.
            DwgTextFile.Write(Me, fileName)
            pFilename = System.IO.Path.GetFullPath(fileName)
        End Sub

        ' ---- copying between drawings ----
        ''' <summary>
        ''' Copies model space of dataBase into a block definition named blockName (redefining one of that name),
        ''' with the source's Insbase as base point; layers, linetypes, text styles and registered applications
        ''' missing here are copied too.
        ''' </summary>
        Public Function Insert(blockName As String, dataBase As Database, preserveSourceDatabase As Boolean) As ObjectId
            ' preserveSourceDatabase is not used and the source drawing is never changed here;
            ' AutoCAD may take objects out of the source when it is false.
            Dim map As New IdMapping
            CopySymbolRecords(dataBase, Me)
            Dim bt As BlockTable = Table(Of BlockTable)(pBlockTable)
            Dim btr As BlockTableRecord
            If bt.Has(blockName) Then
                btr = CType(bt(blockName).E.Obj, BlockTableRecord)
                For Each id As ObjectId In btr
                    id.E.Obj.Erase()
                Next
                btr.Origin = dataBase.Insbase
            Else
                btr = New BlockTableRecord With {.Name = blockName, .Origin = dataBase.Insbase}
                bt.Add(btr)
            End If
            For Each id As ObjectId In dataBase.ModelSpace
                CloneEntity(CType(id.E.Obj, Entity), btr, map)
            Next
            Return btr.ObjectId
        End Function

        ''' <summary>Copies the entities into the block table record ownerId (of any drawing), filling idMap.</summary>
        Public Sub WblockCloneObjects(identifiers As ObjectIdCollection, id As ObjectId, mapping As IdMapping, cloning As DuplicateRecordCloning, deferTranslation As Boolean)
            ' cloning and deferTranslation are ignored, and each source must be an entity;
            ' AutoCAD's version also copies non-entity objects and settles duplicate symbol
            ' records by the cloning mode.
            Dim owner As BlockTableRecord = CType(id.E.Obj, BlockTableRecord)
            For Each src As ObjectId In identifiers
                If src.IsErased Then Continue For
                CloneEntity(CType(src.E.Obj, Entity), owner, mapping)
            Next
        End Sub

        Friend Shared Function CloneEntity(src As Entity, owner As BlockTableRecord, map As IdMapping) As ObjectId
            Dim dest As Database = owner.Database
            Dim c As Entity = CType(src.Clone(), Entity)
            c.kDb = dest
            EnsureRecords(src, dest)
            Dim br As BlockReference = TryCast(c, BlockReference)
            If br IsNot Nothing Then
                br.pBlock = EnsureBlock(CType(src, BlockReference).pBlock, dest, map)
                br.pAttribs = New List(Of ObjectId)
            End If
            Dim newId As ObjectId = owner.AppendEntity(c)
            map.Add(New IdPair(src.ObjectId, newId, True, True, True))
            If br IsNot Nothing Then
                For Each aid As ObjectId In CType(src, BlockReference).pAttribs
                    If aid.IsErased Then Continue For
                    Dim a As AttributeReference = CType(aid.E.Obj.Clone(), AttributeReference)
                    EnsureRecords(CType(aid.E.Obj, Entity), dest)
                    Dim na As ObjectId = br.AttributeCollection.AppendAttribute(a)
                    map.Add(New IdPair(aid, na, True, False, True))
                Next
            End If
            Return newId
        End Function

        Private Shared Function EnsureBlock(srcId As ObjectId, dest As Database, map As IdMapping) As ObjectId
            If srcId.Database Is dest Then Return srcId
            Dim src As BlockTableRecord = CType(srcId.E.Obj, BlockTableRecord)
            Dim bt As BlockTable = dest.Table(Of BlockTable)(dest.pBlockTable)
            If bt.Has(src.Name) Then Return bt(src.Name)
            Dim btr As New BlockTableRecord With {.Name = src.Name, .Origin = src.Origin}
            Dim newId As ObjectId = bt.Add(btr)
            map.Add(New IdPair(srcId, newId, True, False, True))
            For Each id As ObjectId In src
                CloneEntity(CType(id.E.Obj, Entity), btr, map)
            Next
            Return newId
        End Function

        Private Shared Sub EnsureRecords(src As Entity, dest As Database)
            Dim sdb As Database = src.Database
            If sdb Is Nothing OrElse sdb Is dest Then Return
            CopyRecord(Of LayerTable)(sdb.pLayerTable, dest.pLayerTable, src.pLayer)
            CopyRecord(Of LinetypeTable)(sdb.pLinetypeTable, dest.pLinetypeTable, src.pLinetype)
            Dim t As DBText = TryCast(src, DBText)
            If t IsNot Nothing Then CopyRecord(Of TextStyleTable)(sdb.pTextStyleTable, dest.pTextStyleTable, t.pStyle)
            For Each g As List(Of TypedValue) In DBObject.SplitXData(src.pXData)
                CopyRecord(Of RegAppTable)(sdb.pRegAppTable, dest.pRegAppTable, CStr(g(0).Value))
            Next
        End Sub
        Private Shared Sub CopyRecord(Of T As SymbolTable)(srcTable As ObjectId, destTable As ObjectId, name As String)
            Dim d As T = CType(destTable.E.Obj, T)
            If String.IsNullOrEmpty(name) OrElse d.Has(name) Then Return
            Dim s As T = CType(srcTable.E.Obj, T)
            If Not s.Has(name) Then Return
            d.Add(CType(s(name).E.Obj.Clone(), SymbolTableRecord))
        End Sub
        Friend Shared Sub CopySymbolRecords(src As Database, dest As Database)
            For Each pair As ObjectId() In {New ObjectId() {src.pLinetypeTable, dest.pLinetypeTable}, New ObjectId() {src.pLayerTable, dest.pLayerTable},
                                            New ObjectId() {src.pTextStyleTable, dest.pTextStyleTable}, New ObjectId() {src.pRegAppTable, dest.pRegAppTable}}
                Dim s As SymbolTable = CType(pair(0).E.Obj, SymbolTable)
                Dim d As SymbolTable = CType(pair(1).E.Obj, SymbolTable)
                For Each id As ObjectId In s
                    Dim r As SymbolTableRecord = CType(id.E.Obj, SymbolTableRecord)
                    If Not d.Has(r.Name) Then d.Add(CType(r.Clone(), SymbolTableRecord))
                Next
            Next
        End Sub

        ''' <summary>
        ''' Empty here; AutoCAD's Dispose frees the database's native objects, so a disposed
        ''' database must not be used again.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
