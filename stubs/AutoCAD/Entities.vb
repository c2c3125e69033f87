' Stand-in for AutoCAD's entities (lines, polylines, circles, texts, attributes, block references) - not the real library.
' Text extents: each character is taken as Height x WidthFactor wide.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Colors

Namespace Autodesk.AutoCAD.DatabaseServices

    Public MustInherit Class Entity
        Inherits DBObject
        Friend pLayer As String = ""
        Friend pLinetype As String = "ByLayer"
        Friend pColor As Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)

        Private Function Db() As Database
            Return If(Database, HostApplicationServices.WorkingDatabase)
        End Function
        Public Sub SetDatabaseDefaults()
            SetDatabaseDefaults(HostApplicationServices.WorkingDatabase)
        End Sub
        ''' <summary>
        ''' The layer comes from the current layer, but linetype and color are always reset to
        ''' ByLayer here. AutoCAD instead takes them from the database's current settings (CELTYPE
        ''' and CECOLOR), together with lineweight, linetype scale and plot style, which this stub
        ''' does not keep.
        ''' </summary>
        Public Sub SetDatabaseDefaults(db As Database)
            Touch()
            If kEntry Is Nothing Then kDb = db
            pLayer = CType(db.Clayer.E.Obj, LayerTableRecord).Name
            pLinetype = "ByLayer"
            pColor = Color.FromColorIndex(ColorMethod.ByLayer, 256)
            Dim t As DBText = TryCast(Me, DBText)
            If t IsNot Nothing Then t.pStyle = CType(db.Textstyle.E.Obj, TextStyleTableRecord).Name
        End Sub

        Public Property Layer As String
            Get
                Return pLayer
            End Get
            Set(value As String)
                Dim d As Database = Db()
                If d IsNot Nothing AndAlso Not d.Table(Of LayerTable)(d.LayerTableId).Has(value) Then Throw New Runtime.Exception(ErrorStatus.KeyNotFound, "layer " & value)
                Touch()
                pLayer = If(d Is Nothing, value, CType(d.Table(Of LayerTable)(d.LayerTableId)(value).E.Obj, LayerTableRecord).Name)
            End Set
        End Property
        Public Property LayerId As ObjectId
            Get
                Dim d As Database = Db()
                If d Is Nothing OrElse Not d.Table(Of LayerTable)(d.LayerTableId).Has(pLayer) Then Return ObjectId.Null
                Return d.Table(Of LayerTable)(d.LayerTableId)(pLayer)
            End Get
            Set(value As ObjectId)
                Dim r As LayerTableRecord = TryCast(value.E?.Obj, LayerTableRecord)
                If r Is Nothing Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "not a layer")
                Touch()
                pLayer = r.Name
            End Set
        End Property
        Public Property Linetype As String
            Get
                Return pLinetype
            End Get
            Set(value As String)
                Touch() : pLinetype = value
            End Set
        End Property
        Public Property ColorIndex As Integer
            Get
                Return pColor.ColorIndex
            End Get
            Set(value As Integer)
                Touch() : pColor = Color.FromColorIndex(ColorMethod.ByAci, CShort(value))
            End Set
        End Property

        ''' <summary>Extents in world coordinates; throws eInvalidExtents for an entity without geometry.</summary>
        Public ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim e As Extents3d? = ExtentsOrNothing(Matrix3d.Identity)
                If Not e.HasValue Then Throw New Runtime.Exception(ErrorStatus.InvalidExtents)
                Return e.Value
            End Get
        End Property
        ''' <summary>Extents of the entity after transforming it by m (Nothing if it has no geometry).</summary>
        Friend Overridable Function ExtentsOrNothing(m As Matrix3d) As Extents3d?
            Return BoxOf(ExtentPoints().Select(Function(p) m.Apply(p)))
        End Function
        Friend Overridable Function ExtentPoints() As IEnumerable(Of Point3d)
            Return New Point3d() {}
        End Function
        Friend Shared Function BoxOf(points As IEnumerable(Of Point3d)) As Extents3d?
            Dim res As Extents3d? = Nothing
            For Each p As Point3d In points
                res = If(res.HasValue, res.Value.Including(p), New Extents3d(p, p))
            Next
            Return res
        End Function

        Public MustOverride Sub TransformBy(transform As Matrix3d)
    End Class

    Public MustInherit Class Curve
        Inherits Entity
        Public MustOverride ReadOnly Property StartPoint As Point3d
    End Class

    Public Class Line
        Inherits Curve
        Friend pStart, pEnd As Point3d
        Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
            pStart = pointer1 : pEnd = pointer2
        End Sub
        Friend Overrides Function GetRXClass() As RXClass
            Return New RXClass("AcDbLine", "LINE")
        End Function
        Public Overrides ReadOnly Property StartPoint As Point3d
            Get
                Return pStart
            End Get
        End Property
        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            Return {pStart, pEnd}
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Touch() : pStart = transform.Apply(pStart) : pEnd = transform.Apply(pEnd)
        End Sub
    End Class

    ''' <summary>Lightweight polyline with straight segments (bulges are not kept).</summary>
    Public Class Polyline
        Inherits Curve
        Friend pVertices As New List(Of Point2d)
        Friend pClosed As Boolean
        Friend pElevation As Double
        Friend Overrides Function GetRXClass() As RXClass
            Return New RXClass("AcDbPolyline", "LWPOLYLINE")
        End Function
        Public Function GetPoint3dAt(index As Integer) As Point3d
            Return New Point3d(pVertices(index).X, pVertices(index).Y, pElevation)
        End Function
        Public Overrides ReadOnly Property StartPoint As Point3d
            Get
                Return GetPoint3dAt(0)
            End Get
        End Property
        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            Return Enumerable.Range(0, pVertices.Count).Select(Function(i) GetPoint3dAt(i)).ToList
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Touch()
            pVertices = pVertices.Select(Function(v)
                                             Dim p As Point3d = transform.Apply(New Point3d(v.X, v.Y, pElevation))
                                             Return New Point2d(p.X, p.Y)
                                         End Function).ToList
            pElevation = transform.Apply(New Point3d(0, 0, pElevation)).Z
        End Sub
    End Class

    Public Class Circle
        Inherits Curve
        Friend pCenter As Point3d
        Friend pRadius As Double
        ''' <summary>
        ''' The normal argument is ignored and no normal is stored, so every circle lies parallel to
        ''' the XY plane. AutoCAD keeps the given normal.
        ''' </summary>
        Public Sub New(center As Point3d, normal As Vector3d, radius As Double)
            pCenter = center : pRadius = radius
        End Sub
        Friend Overrides Function GetRXClass() As RXClass
            Return New RXClass("AcDbCircle", "CIRCLE")
        End Function
        Public Overrides ReadOnly Property StartPoint As Point3d
            Get
                Return New Point3d(pCenter.X + pRadius, pCenter.Y, pCenter.Z)
            End Get
        End Property
        Friend Overrides Function ExtentsOrNothing(m As Matrix3d) As Extents3d?
            ' image of the circle under m is an ellipse c + r(cos t a + sin t b)
            Dim c As Point3d = m.Apply(pCenter)
            Dim a As Vector3d = m.ApplyVector(Vector3d.XAxis), b As Vector3d = m.ApplyVector(Vector3d.YAxis)
            Dim dx As Double = pRadius * Math.Sqrt(a.X ^ 2 + b.X ^ 2), dy As Double = pRadius * Math.Sqrt(a.Y ^ 2 + b.Y ^ 2), dz As Double = pRadius * Math.Sqrt(a.Z ^ 2 + b.Z ^ 2)
            Return New Extents3d(New Point3d(c.X - dx, c.Y - dy, c.Z - dz), New Point3d(c.X + dx, c.Y + dy, c.Z + dz))
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Touch()
            ' The radius is scaled by the image of the X axis alone, so a non-uniform scaling
            ' still succeeds here. AutoCAD throws eCannotScaleNonUniformly for a circle.
            pRadius *= transform.ApplyVector(Vector3d.XAxis).Length
            pCenter = transform.Apply(pCenter)
        End Sub
    End Class

    Public Enum TextHorizontalMode
        TextLeft = 0
        TextCenter = 1
        TextRight = 2
        TextAlign = 3
        TextMid = 4
        TextFit = 5
    End Enum

    Public Enum TextVerticalMode
        TextBase = 0
        TextBottom = 1
        TextVerticalMid = 2
        TextTop = 3
    End Enum

    Public Class DBText
        Inherits Entity
        Friend pText As String = ""
        Friend pPosition, pAlignment As Point3d
        Friend pHeight As Double = 2.5
        Friend pWidthFactor As Double = 1
        Friend pRotation As Double
        Friend pHMode As TextHorizontalMode = TextHorizontalMode.TextLeft
        Friend pVMode As TextVerticalMode = TextVerticalMode.TextBase
        Friend pStyle As String = "Standard"
        Friend Overrides Function GetRXClass() As RXClass
            Return New RXClass("AcDbText", "TEXT")
        End Function
        Public Property TextString As String
            Get
                Return pText
            End Get
            Set(value As String)
                Touch() : pText = If(value, "")
            End Set
        End Property
        Public Property Position As Point3d
            Get
                Return pPosition
            End Get
            Set(value As Point3d)
                Touch() : pPosition = value
            End Set
        End Property
        Public Property AlignmentPoint As Point3d
            Get
                Return pAlignment
            End Get
            Set(value As Point3d)
                Touch() : pAlignment = value
            End Set
        End Property
        Public Property Height As Double
            Get
                Return pHeight
            End Get
            Set(value As Double)
                Touch() : pHeight = value
            End Set
        End Property
        Public Property WidthFactor As Double
            Get
                Return pWidthFactor
            End Get
            Set(value As Double)
                Touch() : pWidthFactor = value
            End Set
        End Property
        Public ReadOnly Property IsDefaultAlignment As Boolean
            Get
                Return pHMode = TextHorizontalMode.TextLeft AndAlso pVMode = TextVerticalMode.TextBase
            End Get
        End Property
        Friend ReadOnly Property TextWidth As Double
            Get
                Return pText.Length * pHeight * pWidthFactor
            End Get
        End Property
        ''' <summary>For texts not aligned left/baseline: places Position relative to AlignmentPoint.</summary>
        Public Sub AdjustAlignment(alignmentDb As Database)
            ' The database argument is ignored, and offsets use the fixed per-character width
            ' rather than font metrics. TextAlign and TextFit leave Position on AlignmentPoint,
            ' and TextBottom acts as the baseline. AutoCAD instead spans the text from Position to
            ' AlignmentPoint for Align and Fit, and places TextBottom below the baseline.
            If IsDefaultAlignment Then Return
            Dim dx As Double = 0, dy As Double = 0
            Select Case pHMode
                Case TextHorizontalMode.TextCenter, TextHorizontalMode.TextMid : dx = -TextWidth / 2
                Case TextHorizontalMode.TextRight : dx = -TextWidth
            End Select
            If pHMode = TextHorizontalMode.TextMid Then dy = -pHeight / 2
            Select Case pVMode
                Case TextVerticalMode.TextVerticalMid : dy = -pHeight / 2
                Case TextVerticalMode.TextTop : dy = -pHeight
            End Select
            Touch()
            pPosition = New Point3d(pAlignment.X + dx * Math.Cos(pRotation) - dy * Math.Sin(pRotation),
                                    pAlignment.Y + dx * Math.Sin(pRotation) + dy * Math.Cos(pRotation), pAlignment.Z)
        End Sub
        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            If pText.Length = 0 Then Return New Point3d() {}
            Dim w As Double = TextWidth, c As Double = Math.Cos(pRotation), s As Double = Math.Sin(pRotation)
            Return {New Point3d(0, 0, 0), New Point3d(w, 0, 0), New Point3d(w, pHeight, 0), New Point3d(0, pHeight, 0)}.
                Select(Function(p) New Point3d(pPosition.X + p.X * c - p.Y * s, pPosition.Y + p.X * s + p.Y * c, pPosition.Z)).ToList
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Touch()
            Dim xv As Vector3d = transform.ApplyVector(New Vector3d(Math.Cos(pRotation), Math.Sin(pRotation), 0))
            Dim yv As Vector3d = transform.ApplyVector(New Vector3d(-Math.Sin(pRotation), Math.Cos(pRotation), 0))
            pPosition = transform.Apply(pPosition)
            pAlignment = transform.Apply(pAlignment)
            If yv.Length > 0 Then
                pWidthFactor *= xv.Length / yv.Length
                pHeight *= yv.Length
            End If
            pRotation = Math.Atan2(xv.Y, xv.X)
        End Sub
    End Class

    Public Class AttributeDefinition
        Inherits DBText
        Friend pTag As String = ""
        Friend pPrompt As String = ""
        Friend pInvisible, pConstant, pPreset, pVerifiable, pLockPosition As Boolean
        Public Sub New()
        End Sub
        Public Sub New(position As Point3d, text As String, tag As String, prompt As String, style As ObjectId)
            pPosition = position : pText = If(text, "") : pTag = tag : pPrompt = If(prompt, "")
            If style.IsValid Then pStyle = CType(style.E.Obj, TextStyleTableRecord).Name
        End Sub
        Friend Overrides Function GetRXClass() As RXClass
            Return New RXClass("AcDbAttributeDefinition", "ATTDEF")
        End Function
        Public Property Tag As String
            Get
                Return pTag
            End Get
            Set(value As String)
                Touch() : pTag = value
            End Set
        End Property
        Public Property Invisible As Boolean
            Get
                Return pInvisible
            End Get
            Set(value As Boolean)
                Touch() : pInvisible = value
            End Set
        End Property
        Public Property Constant As Boolean
            Get
                Return pConstant
            End Get
            Set(value As Boolean)
                Touch() : pConstant = value
            End Set
        End Property
    End Class

    Public Class AttributeReference
        Inherits DBText
        Friend pTag As String = ""
        Friend pInvisible, pConstant, pLockPosition As Boolean
        Friend Overrides Function GetRXClass() As RXClass
            Return New RXClass("AcDbAttribute", "ATTRIB")
        End Function
        Public Property Tag As String
            Get
                Return pTag
            End Get
            Set(value As String)
                Touch() : pTag = value
            End Set
        End Property
        Public Property Invisible As Boolean
            Get
                Return pInvisible
            End Get
            Set(value As Boolean)
                Touch() : pInvisible = value
            End Set
        End Property
        ''' <summary>Takes tag, text, modes and text properties of the definition, placed by the block transform.</summary>
        Public Sub SetAttributeFromBlock(attributeDefinition As AttributeDefinition, blockTransform As Matrix3d)
            Touch()
            Dim d As AttributeDefinition = attributeDefinition
            pTag = d.pTag : pText = d.pText : pInvisible = d.pInvisible : pConstant = d.pConstant : pLockPosition = d.pLockPosition
            pPosition = d.pPosition : pAlignment = d.pAlignment : pHeight = d.pHeight : pWidthFactor = d.pWidthFactor
            pRotation = d.pRotation : pHMode = d.pHMode : pVMode = d.pVMode : pStyle = d.pStyle
            pLayer = d.pLayer : pColor = d.pColor : pLinetype = d.pLinetype
            TransformBy(blockTransform)
        End Sub
        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            If pInvisible Then Return New Point3d() {}
            Return MyBase.ExtentPoints()
        End Function
    End Class

    Public Class AttributeCollection
        Implements IEnumerable
        Private ReadOnly kOwner As BlockReference
        Friend Sub New(owner As BlockReference)
            kOwner = owner
        End Sub
        ''' <summary>Makes the attribute resident, owned by the block reference (which must be in a database).</summary>
        Public Function AppendAttribute(attributeToAppend As AttributeReference) As ObjectId
            If kOwner.kEntry Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NoDatabase, "block reference is not in a database")
            Dim db As Database = kOwner.kEntry.Db
            If String.IsNullOrEmpty(attributeToAppend.pLayer) Then attributeToAppend.pLayer = kOwner.pLayer
            kOwner.Touch()
            Dim id As ObjectId = db.AddObject(attributeToAppend, kOwner.ObjectId)
            kOwner.pAttribs.Add(id)
            Return id
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return Ids.Count
            End Get
        End Property
        Private Function Ids() As List(Of ObjectId)
            Return kOwner.pAttribs.Where(Function(i) i.IsValid).ToList
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Ids.GetEnumerator
        End Function
    End Class

    ''' <summary>
    ''' Block reference: the block's entities (attribute definitions excepted) placed by Position, Rotation
    ''' (about Z) and ScaleFactors, the block's base point (Origin) going to Position. Its extents are those of
    ''' the placed entities plus its visible, non-empty attributes.
    ''' </summary>
    Public Class BlockReference
        Inherits Entity
        Friend pBlock As ObjectId
        Friend pPosition As Point3d
        Friend pRotation As Double
        Friend pScale As New Scale3d(1, 1, 1)
        Friend pAttribs As New List(Of ObjectId)
        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            pPosition = position : pBlock = blockTableRecord
        End Sub
        Friend Overrides Function GetRXClass() As RXClass
            Return New RXClass("AcDbBlockReference", "INSERT")
        End Function
        Public Property BlockTableRecord As ObjectId
            Get
                Return pBlock
            End Get
            Set(value As ObjectId)
                Touch() : pBlock = value
            End Set
        End Property
        Public ReadOnly Property DynamicBlockTableRecord As ObjectId
            Get
                ' This only repeats BlockTableRecord. In AutoCAD, an anonymous dynamic block
                ' reference returns its dynamic definition here.
                Return pBlock
            End Get
        End Property
        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                ' This is always False, so no reference is treated as dynamic. In AutoCAD, a
                ' reference to a dynamic block reports True.
                Return False
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return Definition.Name
            End Get
        End Property
        Private ReadOnly Property Definition As BlockTableRecord
            Get
                If Not pBlock.IsValid Then Throw New Runtime.Exception(ErrorStatus.NullObjectId, "block reference without block")
                Return CType(pBlock.E.Obj, BlockTableRecord)
            End Get
        End Property
        Public Property Position As Point3d
            Get
                Return pPosition
            End Get
            Set(value As Point3d)
                Touch() : pPosition = value
            End Set
        End Property
        Public Property Rotation As Double
            Get
                Return pRotation
            End Get
            Set(value As Double)
                Touch() : pRotation = value
            End Set
        End Property
        Public Property ScaleFactors As Scale3d
            Get
                Return pScale
            End Get
            Set(value As Scale3d)
                Touch() : pScale = value
            End Set
        End Property
        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Me)
            End Get
        End Property
        ''' <summary>Block coordinates to world: move Origin to 0, scale, rotate about Z, move to Position.</summary>
        Public Property BlockTransform As Matrix3d
            Get
                Return Matrix3d.Displacement(pPosition.GetAsVector) * Matrix3d.Rotation(pRotation, Vector3d.ZAxis, Point3d.Origin) *
                       Matrix3d.Scaling(pScale) * Matrix3d.Displacement(Definition.Origin.GetAsVector.Negate)
            End Get
            Set(value As Matrix3d)
                ' Only the rotation about Z and the lengths of the mapped axes are read, with a
                ' mirror carried in the Y scale. A matrix that tilts the block out of the XY plane
                ' therefore loses that tilt, whereas AutoCAD also sets the reference's Normal from
                ' it.
                Dim cx As Vector3d = value.ApplyVector(Vector3d.XAxis), cy As Vector3d = value.ApplyVector(Vector3d.YAxis), cz As Vector3d = value.ApplyVector(Vector3d.ZAxis)
                Dim sy As Double = If(cx.CrossProduct(cy).Z < 0, -cy.Length, cy.Length)
                Touch()
                pRotation = Math.Atan2(cx.Y, cx.X)
                pScale = New Scale3d(cx.Length, sy, cz.Length)
                pPosition = value.Apply(Definition.Origin)
            End Set
        End Property
        Friend Overrides Function ExtentsOrNothing(m As Matrix3d) As Extents3d?
            Dim res As Extents3d? = Nothing
            Dim t As Matrix3d = m * BlockTransform
            For Each id As ObjectId In Definition
                Dim ent As Entity = CType(id.E.Obj, Entity)
                If TypeOf ent Is AttributeDefinition Then Continue For
                res = Union(res, ent.ExtentsOrNothing(t))
            Next
            For Each id As ObjectId In pAttribs
                If id.IsErased Then Continue For
                res = Union(res, CType(id.E.Obj, Entity).ExtentsOrNothing(m))
            Next
            Return res
        End Function
        Private Shared Function Union(a As Extents3d?, b As Extents3d?) As Extents3d?
            If Not a.HasValue Then Return b
            If Not b.HasValue Then Return a
            Return a.Value.Including(b.Value.MinPoint).Including(b.Value.MaxPoint)
        End Function
        ''' <summary>Transforms the reference and its attributes.</summary>
        Public Overrides Sub TransformBy(transform As Matrix3d)
            BlockTransform = transform * BlockTransform
            For Each id As ObjectId In pAttribs
                If Not id.IsErased Then CType(id.E.Obj, Entity).TransformBy(transform)
            Next
        End Sub
        ''' <summary>Erasing the reference erases its attributes too.</summary>
        Public Overrides Sub [Erase](erasing As Boolean)
            MyBase.Erase(erasing)
            For Each id As ObjectId In pAttribs
                If id.IsValid Then id.E.Obj.Erase(erasing)
            Next
        End Sub
    End Class
End Namespace
