' Stand-in for AutoCAD's symbol tables, block table records, dictionaries and the draw-order table - not the real library.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum LineWeight
        ByLineWeightDefault = -3
        ByBlock = -2
        ByLayer = -1
        LineWeight000 = 0
        LineWeight005 = 5
        LineWeight009 = 9
        LineWeight013 = 13
        LineWeight015 = 15
        LineWeight018 = 18
        LineWeight020 = 20
        LineWeight025 = 25
        LineWeight030 = 30
        LineWeight035 = 35
        LineWeight040 = 40
        LineWeight050 = 50
        LineWeight053 = 53
        LineWeight060 = 60
        LineWeight070 = 70
        LineWeight080 = 80
        LineWeight090 = 90
        LineWeight100 = 100
        LineWeight106 = 106
        LineWeight120 = 120
        LineWeight140 = 140
        LineWeight158 = 158
        LineWeight200 = 200
        LineWeight211 = 211
    End Enum

    Public NotInheritable Class SymbolUtilityServices
        Public Shared Function GetBlockModelSpaceId(db As Database) As ObjectId
            ' This stub gives the current space, which is a paper space record while a layout is
            ' current; AutoCAD's method always gives the model space record.
            Return db.CurrentSpaceId
        End Function
    End Class

    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable
        Friend pRecords As New List(Of ObjectId)

        Private Function Find(name As String) As ObjectId
            For Each id As ObjectId In pRecords
                If id.IsValid AndAlso Not id.IsErased AndAlso String.Equals(CType(id.E.Obj, SymbolTableRecord).Name, name, StringComparison.OrdinalIgnoreCase) Then Return id
            Next
            Return ObjectId.Null
        End Function
        Default Public ReadOnly Property Item(key As String) As ObjectId
            Get
                Dim id As ObjectId = Find(key)
                If id.IsNull Then Throw New Runtime.Exception(ErrorStatus.KeyNotFound, key)
                Return id
            End Get
        End Property
        Public Function Has(key As String) As Boolean
            Return Not Find(key).IsNull
        End Function
        Public Function Add(value As SymbolTableRecord) As ObjectId
            If kEntry Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NoDatabase)
            If String.IsNullOrEmpty(value.Name) Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "record without name")
            If Has(value.Name) Then Throw New Runtime.Exception(ErrorStatus.DuplicateRecordName, value.Name)
            Touch()
            Dim id As ObjectId = kEntry.Db.AddObject(value, ObjectId)
            pRecords.Add(id)
            Return id
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pRecords.Where(Function(id) id.IsValid AndAlso Not id.IsErased).ToList.GetEnumerator
        End Function
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Friend pName As String = ""
        Public Property Name As String
            Get
                Return pName
            End Get
            Set(value As String)
                Touch()
                pName = value
            End Set
        End Property
    End Class

    Public NotInheritable Class BlockTable
        Inherits SymbolTable
        Friend Overrides Function GetRXClass() As RXClass
            Return New RXClass("AcDbBlockTable", "BLOCK_TABLE")
        End Function
    End Class

    Public NotInheritable Class LayerTable
        Inherits SymbolTable
        Friend Overrides Function GetRXClass() As RXClass
            Return New RXClass("AcDbLayerTable", "LAYER_TABLE")
        End Function
    End Class

    Public NotInheritable Class LinetypeTable
        Inherits SymbolTable
        Friend Overrides Function GetRXClass() As RXClass
            Return New RXClass("AcDbLinetypeTable", "LTYPE_TABLE")
        End Function
    End Class

    Public NotInheritable Class TextStyleTable
        Inherits SymbolTable
        Friend Overrides Function GetRXClass() As RXClass
            Return New RXClass("AcDbTextStyleTable", "STYLE_TABLE")
        End Function
    End Class

    Public NotInheritable Class RegAppTable
        Inherits SymbolTable
        Friend Overrides Function GetRXClass() As RXClass
            Return New RXClass("AcDbRegAppTable", "APPID_TABLE")
        End Function
    End Class

    Public NotInheritable Class LinetypeTableRecord
        Inherits SymbolTableRecord
        Friend Overrides Function GetRXClass() As RXClass
            Return New RXClass("AcDbLinetypeTableRecord", "LTYPE")
        End Function
    End Class

    Public NotInheritable Class TextStyleTableRecord
        Inherits SymbolTableRecord
        Friend Overrides Function GetRXClass() As RXClass
            Return New RXClass("AcDbTextStyleTableRecord", "STYLE")
        End Function
    End Class

    Public NotInheritable Class RegAppTableRecord
        Inherits SymbolTableRecord
        Friend Overrides Function GetRXClass() As RXClass
            Return New RXClass("AcDbRegAppTableRecord", "APPID")
        End Function
    End Class

    Public NotInheritable Class LayerTableRecord
        Inherits SymbolTableRecord
        Friend pColor As Colors.Color = Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, 7)
        Friend pLinetype As String = "Continuous"
        Friend pOff, pFrozen, pLocked As Boolean
        Friend pPlottable As Boolean = True
        Friend pLineWeight As LineWeight = LineWeight.ByLineWeightDefault
        Friend pTransparency As New Colors.Transparency(255)
        Friend Overrides Function GetRXClass() As RXClass
            Return New RXClass("AcDbLayerTableRecord", "LAYER")
        End Function
        Public Property LineWeight As LineWeight
            Get
                Return pLineWeight
            End Get
            Set(value As LineWeight)
                Touch() : pLineWeight = value
            End Set
        End Property
        Public Property Transparency As Colors.Transparency
            Get
                Return pTransparency
            End Get
            Set(value As Colors.Transparency)
                Touch() : pTransparency = value
            End Set
        End Property
        Public Property Color As Colors.Color
            Get
                Return pColor
            End Get
            Set(value As Colors.Color)
                Touch() : pColor = value
            End Set
        End Property
        Public Property LinetypeObjectId As ObjectId
            Get
                Dim db As Database = Database
                If db Is Nothing Then Return ObjectId.Null
                Dim t As LinetypeTable = db.Table(Of LinetypeTable)(db.LinetypeTableId)
                Return If(t.Has(pLinetype), t(pLinetype), ObjectId.Null)
            End Get
            Set(value As ObjectId)
                Touch() : pLinetype = CType(value.E.Obj, LinetypeTableRecord).Name
            End Set
        End Property
        Public Property IsOff As Boolean
            Get
                Return pOff
            End Get
            Set(value As Boolean)
                Touch() : pOff = value
            End Set
        End Property
        Public Property IsLocked As Boolean
            Get
                Return pLocked
            End Get
            Set(value As Boolean)
                Touch() : pLocked = value
            End Set
        End Property
        Public Property IsPlottable As Boolean
            Get
                Return pPlottable
            End Get
            Set(value As Boolean)
                Touch() : pPlottable = value
            End Set
        End Property
    End Class

    ''' <summary>A block definition, or model/paper space. Enumerating it gives the ids of its (not erased) entities.</summary>
    Public NotInheritable Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable
        Public Const ModelSpace As String = "*Model_Space"
        Public Const PaperSpace As String = "*Paper_Space"
        Friend pEntities As New List(Of ObjectId)
        Friend pOrigin As Point3d
        Friend Overrides Function GetRXClass() As RXClass
            Return New RXClass("AcDbBlockTableRecord", "BLOCK_RECORD")
        End Function
        Public Property Origin As Point3d
            Get
                Return pOrigin
            End Get
            Set(value As Point3d)
                Touch() : pOrigin = value
            End Set
        End Property
        Public ReadOnly Property IsLayout As Boolean
            Get
                Return pName.StartsWith(ModelSpace, StringComparison.OrdinalIgnoreCase) OrElse pName.StartsWith(PaperSpace, StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
        Public ReadOnly Property IsAnonymous As Boolean
            Get
                Return pName.StartsWith("*") AndAlso Not IsLayout
            End Get
        End Property
        ''' <summary>
        ''' This property, IsDynamicBlock and IsAProxy are always False in this stub; in AutoCAD
        ''' they report whether the record is an external reference, a dynamic block or a proxy.
        ''' </summary>
        Public ReadOnly Property IsFromExternalReference As Boolean
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property IsAProxy As Boolean
            Get
                Return False
            End Get
        End Property
        Public Function AppendEntity(entity As Entity) As ObjectId
            If kEntry Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NoDatabase)
            Dim db As Database = kEntry.Db
            If String.IsNullOrEmpty(entity.pLayer) Then entity.pLayer = CType(db.Clayer.E.Obj, LayerTableRecord).Name
            Touch()
            Dim id As ObjectId = db.AddObject(entity, ObjectId)
            pEntities.Add(id)
            Return id
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pEntities.Where(Function(id) id.IsValid AndAlso Not id.IsErased).ToList.GetEnumerator
        End Function
        ''' <summary>The ACAD_SORTENTS table in this record's extension dictionary (made when missing).</summary>
        Public ReadOnly Property DrawOrderTableId As ObjectId
            Get
                If Not pExtDict.IsValid Then CreateExtensionDictionary()
                Dim d As DBDictionary = CType(pExtDict.E.Obj, DBDictionary)
                If Not d.Contains("ACAD_SORTENTS") Then d.SetAt("ACAD_SORTENTS", New DrawOrderTable With {.pBlock = ObjectId})
                Return d.GetAt("ACAD_SORTENTS")
            End Get
        End Property
    End Class

    Public Structure DBDictionaryEntry
        Public ReadOnly Property Key As String
        Public ReadOnly Property Value As ObjectId
        Public Sub New(key As String, value As ObjectId)
            Me.Key = key : Me.Value = value
        End Sub
    End Structure

    Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable
        Friend pEntries As New List(Of DBDictionaryEntry)
        Friend Overrides Function GetRXClass() As RXClass
            Return New RXClass("AcDbDictionary", "DICTIONARY")
        End Function
        Private Function IndexOf(key As String) As Integer
            Return pEntries.FindIndex(Function(e) String.Equals(e.Key, key, StringComparison.OrdinalIgnoreCase) AndAlso Not e.Value.IsErased)
        End Function
        Public Function Contains(key As String) As Boolean
            Return IndexOf(key) >= 0
        End Function
        Public Function GetAt(key As String) As ObjectId
            Dim i As Integer = IndexOf(key)
            If i < 0 Then Throw New Runtime.Exception(ErrorStatus.KeyNotFound, key)
            Return pEntries(i).Value
        End Function
        Public Function SetAt(searchKey As String, newValue As DBObject) As ObjectId
            If kEntry Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NoDatabase)
            Touch()
            Dim id As ObjectId = If(newValue.kEntry Is Nothing, kEntry.Db.AddObject(newValue, ObjectId), newValue.ObjectId)
            Dim i As Integer = IndexOf(searchKey)
            If i >= 0 Then pEntries(i) = New DBDictionaryEntry(searchKey, id) Else pEntries.Add(New DBDictionaryEntry(searchKey, id))
            Return id
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pEntries.Where(Function(e) Not e.Value.IsErased).ToList.GetEnumerator
        End Function
    End Class

    ''' <summary>Draw order of the entities of one block table record: first drawn first, last drawn on top.</summary>
    Public Class DrawOrderTable
        Inherits DBObject
        Friend pBlock As ObjectId
        Friend pOrder As New List(Of ObjectId)
        Friend Overrides Function GetRXClass() As RXClass
            Return New RXClass("AcDbSortentsTable", "SORTENTSTABLE")
        End Function
        ''' <summary>Entities named in the table in its order, then the others in creation order (new ones on top).</summary>
        Public Function GetFullDrawOrder(honorSortentsMask As Byte) As ObjectIdCollection
            Dim btr As BlockTableRecord = CType(pBlock.E.Obj, BlockTableRecord)
            Dim live As New List(Of ObjectId)
            For Each id As ObjectId In btr
                live.Add(id)
            Next
            Dim res As New List(Of ObjectId)(pOrder.Where(Function(id) live.Contains(id)))
            res.AddRange(live.Where(Function(id) Not res.Contains(id)))
            Return New ObjectIdCollection(res.ToArray)
        End Function
        Private Sub Reorder(ids As ObjectIdCollection, toTop As Boolean)
            Dim full As New List(Of ObjectId)
            For Each id As ObjectId In GetFullDrawOrder(0)
                full.Add(id)
            Next
            Dim moving As New List(Of ObjectId)
            For Each id As ObjectId In full
                If ids.Contains(id) Then moving.Add(id)
            Next
            ' moved ids keep the order they have in ids
            moving = moving.OrderBy(Function(id) ids.IndexOf(id)).ToList
            full.RemoveAll(Function(id) moving.Contains(id))
            If toTop Then full.AddRange(moving) Else full.InsertRange(0, moving)
            Touch()
            pOrder = full
        End Sub
        Public Sub MoveToTop(entityIds As ObjectIdCollection)
            Reorder(entityIds, True)
        End Sub
        Public Sub MoveToBottom(entityIds As ObjectIdCollection)
            Reorder(entityIds, False)
        End Sub
    End Class
End Namespace
