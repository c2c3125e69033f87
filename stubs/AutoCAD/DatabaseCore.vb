' Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices core (ids, handles, objects, transactions, XData) - not the real library.
' The drawing lives in memory. Each object exists once; a transaction remembers the state of every object
' before its first change (and the objects it created), so Abort/Dispose without Commit rolls them back and a
' committed nested transaction hands its records to the outer one.
Imports System.Reflection
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
        ForNotify = 2
    End Enum

    Public Enum DxfCode
        Invalid = -9999
        [Operator] = -4
        Start = 0
        Text = 1
        BlockName = 2
        Handle = 5
        LinetypeName = 6
        LayerName = 8
        Color = 62
        LayoutName = 410
        ExtendedDataAsciiString = 1000
        ExtendedDataRegAppName = 1001
        ExtendedDataControlString = 1002
        ExtendedDataLayerName = 1003
        ExtendedDataHandle = 1005
        ExtendedDataXCoordinate = 1010
        ExtendedDataReal = 1040
        ExtendedDataInteger16 = 1070
        ExtendedDataInteger32 = 1071
    End Enum

    Public Structure Handle
        Private ReadOnly pValue As Long
        Public Sub New(value As Long)
            pValue = value
        End Sub
        Public ReadOnly Property Value As Long
            Get
                Return pValue
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return pValue.ToString("X")
        End Function
    End Structure

    ''' <summary>One per database object; ObjectIds point to it.</summary>
    Friend Class IdEntry
        Private Shared pSerial As Long = 8796093022208
        Public ReadOnly Db As Database
        Public ReadOnly HandleValue As Long
        Public ReadOnly Serial As Long
        Public Obj As DBObject
        Public Removed As Boolean   ' creation rolled back
        Public Sub New(db As Database, handleValue As Long, obj As DBObject)
            Me.Db = db : Me.HandleValue = handleValue : Me.Obj = obj
            pSerial += 16 : Serial = pSerial
        End Sub
    End Class

    Public Structure ObjectId
        Friend ReadOnly E As IdEntry
        Friend Sub New(e As IdEntry)
            Me.E = e
        End Sub
        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId
            End Get
        End Property
        Public ReadOnly Property IsNull As Boolean
            Get
                Return E Is Nothing
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return E IsNot Nothing AndAlso Not E.Removed
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return E IsNot Nothing AndAlso (E.Removed OrElse E.Obj.IsErased)
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                Return If(E Is Nothing, Nothing, E.Db)
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(If(E Is Nothing, 0, E.HandleValue))
            End Get
        End Property
        Public ReadOnly Property ObjectClass As RXClass
            Get
                If E Is Nothing Then Return Nothing
                Return E.Obj.GetRXClass
            End Get
        End Property
        ''' <summary>Opens the object in the top transaction of its database.</summary>
        Public Function GetObject(mode As OpenMode) As DBObject
            If E Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NullObjectId)
            Dim tr As Transaction = E.Db.TransactionManager.TopTransaction
            If tr Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NotApplicable, "no transaction")
            Return tr.GetObject(Me, mode)
        End Function
        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is ObjectId AndAlso CType(obj, ObjectId).E Is E
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return If(E Is Nothing, 0, E.Serial.GetHashCode)
        End Function
        Public Overrides Function ToString() As String
            Return "(" & If(E Is Nothing, 0, E.Serial).ToString & ")"
        End Function
    End Structure

    Public Class ObjectIdCollection
        Implements IEnumerable, IDisposable
        Private ReadOnly items As New List(Of ObjectId)
        Public Sub New()
        End Sub
        Public Sub New(ids As ObjectId())
            If ids IsNot Nothing Then items.AddRange(ids)
        End Sub
        Public Function Add(id As ObjectId) As Integer
            items.Add(id) : Return items.Count - 1
        End Function
        Public Function Contains(id As ObjectId) As Boolean
            Return items.Contains(id)
        End Function
        Public Function IndexOf(id As ObjectId) As Integer
            Return items.IndexOf(id)
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property
        Public Sub CopyTo(array As ObjectId(), index As Integer)
            items.CopyTo(array, index)
        End Sub
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator
        End Function
        ''' <summary>
        ''' Dispose does nothing in this stub, while AutoCAD's ObjectIdCollection releases its
        ''' native array with it; here the list stays usable after disposal.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DBObjectCollection
        Implements IEnumerable, IDisposable
        Private ReadOnly items As New List(Of DBObject)
        Public Function Add(value As DBObject) As Integer
            items.Add(value) : Return items.Count - 1
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Structure TypedValue
        Private ReadOnly pCode As Short
        Private ReadOnly pValue As Object
        Public Sub New(typeCode As Integer, value As Object)
            pCode = CShort(typeCode) : pValue = value
        End Sub
        Public ReadOnly Property TypeCode As Short
            Get
                Return pCode
            End Get
        End Property
        Public ReadOnly Property Value As Object
            Get
                Return pValue
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return "(" & pCode & "," & If(pValue Is Nothing, "", pValue.ToString) & ")"
        End Function
    End Structure

    Public Class ResultBuffer
        Implements IEnumerable, IDisposable
        Private ReadOnly items As New List(Of TypedValue)
        Public Sub New()
        End Sub
        Public Sub New(ParamArray values As TypedValue())
            items.AddRange(values)
        End Sub
        Public Sub Add(value As TypedValue)
            items.Add(value)
        End Sub
        Public Function AsArray() As TypedValue()
            Return items.ToArray
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator
        End Function
        ''' <summary>
        ''' Dispose does nothing in this stub, while AutoCAD's ResultBuffer frees its native buffer;
        ''' here the values stay readable after disposal.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' Base of every database object. Fields whose names start with "k" are identity/bookkeeping and are
    ''' not part of the state a transaction restores; every other field is.
    ''' </summary>
    Public MustInherit Class DBObject
        Implements IDisposable
        Friend kEntry As IdEntry
        Friend kDb As Database           ' database of a non-resident object (SetDatabaseDefaults)
        Friend kWriteOpen As Boolean
        Friend pOwner As ObjectId
        Friend pErased As Boolean
        Friend pXData As New List(Of TypedValue)
        Friend pExtDict As ObjectId

        Friend MustOverride Function GetRXClass() As RXClass

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId(kEntry)
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return ObjectId.Handle
            End Get
        End Property
        Public ReadOnly Property OwnerId As ObjectId
            Get
                Return pOwner
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                Return If(kEntry IsNot Nothing, kEntry.Db, kDb)
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return pErased OrElse (kEntry IsNot Nothing AndAlso kEntry.Removed)
            End Get
        End Property
        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                If kEntry Is Nothing OrElse kWriteOpen Then Return True
                Return kEntry.Db.TransactionManager.CreatedInOpenTransaction(Me)
            End Get
        End Property
        Public Sub UpgradeOpen()
            kWriteOpen = True
        End Sub

        ''' <summary>Records the state before the first change in the open transaction (if any).</summary>
        Friend Sub Touch()
            If kEntry IsNot Nothing Then kEntry.Db.TransactionManager.RecordChange(Me)
        End Sub

        Public Overridable Sub [Erase]()
            Me.Erase(True)
        End Sub
        Public Overridable Sub [Erase](erasing As Boolean)
            If kEntry Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NoDatabase)
            Touch()
            pErased = erasing
        End Sub

        Public ReadOnly Property ExtensionDictionary As ObjectId
            Get
                Return pExtDict
            End Get
        End Property
        Public Sub CreateExtensionDictionary()
            If pExtDict.IsValid Then Return
            If kEntry Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NoDatabase)
            Touch()
            Dim d As New DBDictionary
            pExtDict = kEntry.Db.AddObject(d, ObjectId)
        End Sub

        ''' <summary>All XData, application by application; Nothing when there is none.</summary>
        Public Property XData As ResultBuffer
            Get
                If pXData.Count = 0 Then Return Nothing
                Return New ResultBuffer(pXData.ToArray)
            End Get
            Set(value As ResultBuffer)
                If value Is Nothing Then Return
                Dim groups As List(Of List(Of TypedValue)) = SplitXData(value.AsArray.ToList)
                Dim db As Database = Me.Database
                For Each g As List(Of TypedValue) In groups
                    If db IsNot Nothing AndAlso Not db.RegAppExists(CStr(g(0).Value)) Then
                        Throw New Runtime.Exception(ErrorStatus.RegisteredApplicationIdNotFound, CStr(g(0).Value))
                    End If
                Next
                Touch()
                Dim current As List(Of List(Of TypedValue)) = SplitXData(pXData)
                For Each g As List(Of TypedValue) In groups
                    Dim app As String = CStr(g(0).Value)
                    Dim idx As Integer = current.FindIndex(Function(c) String.Equals(CStr(c(0).Value), app, StringComparison.OrdinalIgnoreCase))
                    If g.Count = 1 Then
                        If idx >= 0 Then current.RemoveAt(idx)
                    ElseIf idx >= 0 Then
                        current(idx) = g
                    Else
                        current.Add(g)
                    End If
                Next
                pXData = current.SelectMany(Function(c) c).ToList
            End Set
        End Property
        Public Function GetXDataForApplication(applicationName As String) As ResultBuffer
            For Each g As List(Of TypedValue) In SplitXData(pXData)
                If String.Equals(CStr(g(0).Value), applicationName, StringComparison.OrdinalIgnoreCase) Then Return New ResultBuffer(g.ToArray)
            Next
            Return Nothing
        End Function
        Friend Shared Function SplitXData(values As List(Of TypedValue)) As List(Of List(Of TypedValue))
            Dim res As New List(Of List(Of TypedValue))
            For Each tv As TypedValue In values
                If tv.TypeCode = DxfCode.ExtendedDataRegAppName Then
                    res.Add(New List(Of TypedValue) From {tv})
                ElseIf res.Count = 0 Then
                    Throw New Runtime.Exception(ErrorStatus.InvalidInput, "XData must start with an application name (1001)")
                Else
                    res(res.Count - 1).Add(tv)
                End If
            Next
            Return res
        End Function

        ''' <summary>A copy that belongs to no database.</summary>
        Public Overridable Function Clone() As Object
            Dim c As DBObject = CopyState()
            c.kEntry = Nothing : c.kDb = Database : c.kWriteOpen = False
            c.pOwner = ObjectId.Null : c.pExtDict = ObjectId.Null
            Return c
        End Function

        ''' <summary>Shallow copy with its own copies of the list fields.</summary>
        Friend Function CopyState() As DBObject
            Dim c As DBObject = CType(MemberwiseClone(), DBObject)
            For Each f As FieldInfo In StateFields(Me.GetType)
                Dim v As Object = f.GetValue(c)
                If v IsNot Nothing AndAlso v.GetType.IsGenericType AndAlso v.GetType.GetGenericTypeDefinition Is GetType(List(Of )) Then
                    f.SetValue(c, Activator.CreateInstance(v.GetType, v))
                End If
            Next
            Return c
        End Function
        Friend Sub RestoreState(snapshot As DBObject)
            For Each f As FieldInfo In StateFields(Me.GetType)
                f.SetValue(Me, f.GetValue(snapshot))
            Next
        End Sub
        Private Shared ReadOnly fieldCache As New Dictionary(Of Type, List(Of FieldInfo))
        Private Shared Function StateFields(t As Type) As List(Of FieldInfo)
            Dim res As List(Of FieldInfo) = Nothing
            If fieldCache.TryGetValue(t, res) Then Return res
            res = New List(Of FieldInfo)
            Dim cur As Type = t
            While cur IsNot Nothing AndAlso cur IsNot GetType(Object)
                For Each f As FieldInfo In cur.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                    If Not f.Name.StartsWith("k") Then res.Add(f)
                Next
                cur = cur.BaseType
            End While
            fieldCache(t) = res
            Return res
        End Function

        ''' <summary>
        ''' Dispose does nothing in this stub. In AutoCAD, disposing an object that is not in a
        ''' database deletes its native object, and disposing one opened outside a transaction
        ''' closes it.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class TransactionManager
        Friend ReadOnly kDb As Database
        Friend ReadOnly Stack As New List(Of Transaction)
        Friend Sub New(db As Database)
            kDb = db
        End Sub
        Public Function StartTransaction() As Transaction
            Dim t As New Transaction(Me)
            Stack.Add(t)
            Return t
        End Function
        Public ReadOnly Property TopTransaction As Transaction
            Get
                Return If(Stack.Count = 0, Nothing, Stack(Stack.Count - 1))
            End Get
        End Property
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            Dim t As Transaction = TopTransaction
            If t Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NotApplicable, "no transaction")
            t.AddNewlyCreatedDBObject(obj, add)
        End Sub

        Friend Sub RecordChange(o As DBObject)
            Dim t As Transaction = TopTransaction
            If t Is Nothing Then Return
            If t.Created.Contains(o) OrElse t.Snapshots.ContainsKey(o) Then Return
            t.Snapshots(o) = o.CopyState
        End Sub
        Friend Sub RecordCreation(o As DBObject)
            Dim t As Transaction = TopTransaction
            If t IsNot Nothing Then t.Created.Add(o)
        End Sub
        Friend Function CreatedInOpenTransaction(o As DBObject) As Boolean
            Return Stack.Any(Function(t) t.Created.Contains(o))
        End Function

        Friend Sub Finish(t As Transaction, commit As Boolean)
            Dim idx As Integer = Stack.IndexOf(t)
            If idx < 0 Then Return
            ' transactions started inside t and still open are aborted first
            While Stack.Count - 1 > idx
                Finish(Stack(Stack.Count - 1), False)
            End While
            Stack.RemoveAt(idx)
            Dim outer As Transaction = TopTransaction
            If commit Then
                If outer IsNot Nothing Then
                    For Each kv As KeyValuePair(Of DBObject, DBObject) In t.Snapshots
                        If Not outer.Created.Contains(kv.Key) AndAlso Not outer.Snapshots.ContainsKey(kv.Key) Then outer.Snapshots(kv.Key) = kv.Value
                    Next
                    For Each o As DBObject In t.Created
                        outer.Created.Add(o)
                    Next
                End If
            Else
                For Each kv As KeyValuePair(Of DBObject, DBObject) In t.Snapshots
                    kv.Key.RestoreState(kv.Value)
                Next
                For Each o As DBObject In t.Created
                    If o.kEntry IsNot Nothing Then
                        o.kEntry.Removed = True
                        kDb.Objects.Remove(o.kEntry.HandleValue)
                    End If
                Next
            End If
            If outer Is Nothing Then
                For Each o As DBObject In t.Opened
                    o.kWriteOpen = False
                Next
            Else
                outer.Opened.AddRange(t.Opened)
            End If
        End Sub
    End Class

    Public Class Transaction
        Implements IDisposable
        Private ReadOnly kManager As TransactionManager
        Friend ReadOnly Snapshots As New Dictionary(Of DBObject, DBObject)
        Friend ReadOnly Created As New HashSet(Of DBObject)
        Friend ReadOnly Opened As New List(Of DBObject)
        Private kDone As Boolean

        Friend Sub New(m As TransactionManager)
            kManager = m
        End Sub
        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return kManager
            End Get
        End Property
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return GetObject(id, mode, False, False)
        End Function
        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
            Return GetObject(id, mode, openErased, False)
        End Function
        ''' <summary>
        ''' forceOpenOnLockedLayer is ignored and no layer is checked, so opening ForWrite never
        ''' fails on a locked layer here. AutoCAD throws eOnLockedLayer for an entity on a locked
        ''' layer unless that argument is True.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean, forceOpenOnLockedLayer As Boolean) As DBObject
            If id.IsNull Then Throw New Runtime.Exception(ErrorStatus.NullObjectId)
            If id.E.Removed Then Throw New Runtime.Exception(ErrorStatus.WasErased)
            If id.E.Db IsNot kManager.kDb Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "object of another database")
            Dim o As DBObject = id.E.Obj
            If o.IsErased AndAlso Not openErased Then Throw New Runtime.Exception(ErrorStatus.WasErased)
            If mode = OpenMode.ForWrite AndAlso Not o.kWriteOpen Then
                o.kWriteOpen = True
                Opened.Add(o)
            End If
            Return o
        End Function
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If obj.kEntry Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NoDatabase, "object is not in a database")
            If add Then
                If Not kManager.CreatedInOpenTransaction(obj) Then Created.Add(obj)
            Else
                Created.Remove(obj)
            End If
        End Sub
        Public Sub Commit()
            If kDone Then Return
            kDone = True
            kManager.Finish(Me, True)
        End Sub
        Public Sub Abort()
            If kDone Then Return
            kDone = True
            kManager.Finish(Me, False)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Abort()
        End Sub
    End Class

    Public Class IdPair
        Public ReadOnly Property Key As ObjectId
        Public ReadOnly Property Value As ObjectId
        Public ReadOnly Property IsCloned As Boolean
        Public ReadOnly Property IsPrimary As Boolean
        Public ReadOnly Property IsOwnerXlated As Boolean
        Public Sub New(key As ObjectId, value As ObjectId, isCloned As Boolean, isPrimary As Boolean, isOwnerXlated As Boolean)
            Me.Key = key : Me.Value = value : Me.IsCloned = isCloned : Me.IsPrimary = isPrimary : Me.IsOwnerXlated = isOwnerXlated
        End Sub
    End Class

    Public Class IdMapping
        Implements IEnumerable, IDisposable
        Private ReadOnly map As New Dictionary(Of ObjectId, IdPair)
        Public Sub Add(pair As IdPair)
            map(pair.Key) = pair
        End Sub
        Default Public ReadOnly Property Item(key As ObjectId) As IdPair
            Get
                Dim p As IdPair = Nothing
                If Not map.TryGetValue(key, p) Then Throw New Runtime.Exception(ErrorStatus.KeyNotFound)
                Return p
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return map.Values.GetEnumerator
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Enum DuplicateRecordCloning
        NotApplicable = 0
        Ignore = 1
        Replace = 2
    End Enum

    Public NotInheritable Class HostApplicationServices
        Private Shared pWorking As Database
        ''' <summary>The database new objects take their defaults from: the active document's, or the one set here.</summary>
        Public Shared Property WorkingDatabase As Database
            Get
                If pWorking IsNot Nothing Then Return pWorking
                Dim d As ApplicationServices.Document = ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
                Return If(d Is Nothing, Nothing, d.Database)
            End Get
            Set(value As Database)
                pWorking = value
            End Set
        End Property
    End Class
End Namespace
