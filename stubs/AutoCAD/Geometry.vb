' Stand-in for AutoCAD's Autodesk.AutoCAD.Geometry (points, vectors, matrices, extents) - not the real library.
Imports System.Globalization

Namespace Autodesk.AutoCAD.Geometry

    Public Structure Point3d
        Private ReadOnly px, py, pz As Double
        Public Sub New(x As Double, y As Double, z As Double)
            px = x : py = y : pz = z
        End Sub
        Public ReadOnly Property X As Double
            Get
                Return px
            End Get
        End Property
        Public ReadOnly Property Y As Double
            Get
                Return py
            End Get
        End Property
        Public ReadOnly Property Z As Double
            Get
                Return pz
            End Get
        End Property
        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(0, 0, 0)
            End Get
        End Property
        Public Function DistanceTo(p As Point3d) As Double
            Return Math.Sqrt((p.X - px) ^ 2 + (p.Y - py) ^ 2 + (p.Z - pz) ^ 2)
        End Function
        Public Function ToArray() As Double()
            Return New Double() {px, py, pz}
        End Function
        Public Function GetAsVector() As Vector3d
            Return New Vector3d(px, py, pz)
        End Function
        Public Function IsEqualTo(p As Point3d) As Boolean
            Return DistanceTo(p) < 0.0000000001
        End Function
        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a.IsEqualTo(b)
        End Operator
        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a.IsEqualTo(b)
        End Operator
        Public Overrides Function ToString() As String
            Return "(" & Num(px) & "," & Num(py) & "," & Num(pz) & ")"
        End Function
        Friend Shared Function Num(d As Double) As String
            Return d.ToString("R", CultureInfo.InvariantCulture)
        End Function
    End Structure

    Public Structure Point2d
        Private ReadOnly px, py As Double
        Public Sub New(x As Double, y As Double)
            px = x : py = y
        End Sub
        Public ReadOnly Property X As Double
            Get
                Return px
            End Get
        End Property
        Public ReadOnly Property Y As Double
            Get
                Return py
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return "(" & Point3d.Num(px) & "," & Point3d.Num(py) & ")"
        End Function
    End Structure

    Public Structure Vector3d
        Private ReadOnly px, py, pz As Double
        Public Sub New(x As Double, y As Double, z As Double)
            px = x : py = y : pz = z
        End Sub
        Public ReadOnly Property X As Double
            Get
                Return px
            End Get
        End Property
        Public ReadOnly Property Y As Double
            Get
                Return py
            End Get
        End Property
        Public ReadOnly Property Z As Double
            Get
                Return pz
            End Get
        End Property
        Public Shared ReadOnly Property XAxis As Vector3d
            Get
                Return New Vector3d(1, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property YAxis As Vector3d
            Get
                Return New Vector3d(0, 1, 0)
            End Get
        End Property
        Public Shared ReadOnly Property ZAxis As Vector3d
            Get
                Return New Vector3d(0, 0, 1)
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(px * px + py * py + pz * pz)
            End Get
        End Property
        Public Function GetNormal() As Vector3d
            Dim l As Double = Length
            If l = 0 Then Return Me
            Return New Vector3d(px / l, py / l, pz / l)
        End Function
        Public Function CrossProduct(v As Vector3d) As Vector3d
            Return New Vector3d(py * v.Z - pz * v.Y, pz * v.X - px * v.Z, px * v.Y - py * v.X)
        End Function
        Public Function Negate() As Vector3d
            Return New Vector3d(-px, -py, -pz)
        End Function
        Public Overrides Function ToString() As String
            Return "(" & Point3d.Num(px) & "," & Point3d.Num(py) & "," & Point3d.Num(pz) & ")"
        End Function
    End Structure

    Public Structure Scale3d
        Private ReadOnly px, py, pz As Double
        Public Sub New(factor As Double)
            px = factor : py = factor : pz = factor
        End Sub
        Public Sub New(x As Double, y As Double, z As Double)
            px = x : py = y : pz = z
        End Sub
        Public ReadOnly Property X As Double
            Get
                Return px
            End Get
        End Property
        Public ReadOnly Property Y As Double
            Get
                Return py
            End Get
        End Property
        Public ReadOnly Property Z As Double
            Get
                Return pz
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return "(" & Point3d.Num(px) & "," & Point3d.Num(py) & "," & Point3d.Num(pz) & ")"
        End Function
    End Structure

    ''' <summary>4x4 transformation matrix (row major, points are columns).</summary>
    Public Structure Matrix3d
        Private m As Double(,)

        Public Sub New(data As Double())
            m = New Double(3, 3) {}
            For i As Integer = 0 To 15
                m(i \ 4, i Mod 4) = data(i)
            Next
        End Sub
        Private ReadOnly Property A As Double(,)
            Get
                If m Is Nothing Then m = New Double(,) {{1, 0, 0, 0}, {0, 1, 0, 0}, {0, 0, 1, 0}, {0, 0, 0, 1}}
                Return m
            End Get
        End Property
        Public Shared ReadOnly Property Identity As Matrix3d
            Get
                Return New Matrix3d(New Double() {1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1})
            End Get
        End Property
        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Return New Matrix3d(New Double() {1, 0, 0, v.X, 0, 1, 0, v.Y, 0, 0, 1, v.Z, 0, 0, 0, 1})
        End Function
        ''' <summary>
        ''' This scales each axis about the origin and is visible only inside this assembly.
        ''' AutoCAD's public Matrix3d.Scaling takes a single factor and a center point.
        ''' </summary>
        Friend Shared Function Scaling(s As Scale3d) As Matrix3d
            Return New Matrix3d(New Double() {s.X, 0, 0, 0, 0, s.Y, 0, 0, 0, 0, s.Z, 0, 0, 0, 0, 1})
        End Function
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            Dim u As Vector3d = axis.GetNormal
            Dim c As Double = Math.Cos(angle), s As Double = Math.Sin(angle), t As Double = 1 - c
            Dim r As New Matrix3d(New Double() {
                t * u.X * u.X + c, t * u.X * u.Y - s * u.Z, t * u.X * u.Z + s * u.Y, 0,
                t * u.X * u.Y + s * u.Z, t * u.Y * u.Y + c, t * u.Y * u.Z - s * u.X, 0,
                t * u.X * u.Z - s * u.Y, t * u.Y * u.Z + s * u.X, t * u.Z * u.Z + c, 0,
                0, 0, 0, 1})
            Return Displacement(center.GetAsVector) * r * Displacement(center.GetAsVector.Negate)
        End Function
        Public Shared Operator *(a As Matrix3d, b As Matrix3d) As Matrix3d
            Dim r(15) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    Dim sum As Double = 0
                    For k As Integer = 0 To 3
                        sum += a.A(i, k) * b.A(k, j)
                    Next
                    r(i * 4 + j) = sum
                Next
            Next
            Return New Matrix3d(r)
        End Operator
        Public Function Inverse() As Matrix3d
            ' Gauss-Jordan on the 4x4 matrix.
            Dim w(3, 7) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    w(i, j) = A(i, j)
                Next
                w(i, 4 + i) = 1
            Next
            For c As Integer = 0 To 3
                Dim p As Integer = c
                For r As Integer = c + 1 To 3
                    If Math.Abs(w(r, c)) > Math.Abs(w(p, c)) Then p = r
                Next
                If Math.Abs(w(p, c)) < 1.0E-300 Then Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidInput, "singular matrix")
                For j As Integer = 0 To 7
                    Dim t As Double = w(c, j) : w(c, j) = w(p, j) : w(p, j) = t
                Next
                Dim d As Double = w(c, c)
                For j As Integer = 0 To 7
                    w(c, j) /= d
                Next
                For r As Integer = 0 To 3
                    If r <> c Then
                        Dim f As Double = w(r, c)
                        For j As Integer = 0 To 7
                            w(r, j) -= f * w(c, j)
                        Next
                    End If
                Next
            Next
            Dim res(15) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    res(i * 4 + j) = w(i, 4 + j)
                Next
            Next
            Return New Matrix3d(res)
        End Function
        Public Function ToArray() As Double()
            Dim r(15) As Double
            For i As Integer = 0 To 15
                r(i) = A(i \ 4, i Mod 4)
            Next
            Return r
        End Function
        ''' <summary>
        ''' Apply and ApplyVector are internal helpers with no public counterpart in this stub. Code
        ''' written for AutoCAD transforms with Point3d.TransformBy and Vector3d.TransformBy
        ''' instead.
        ''' </summary>
        Friend Function Apply(p As Point3d) As Point3d
            Return New Point3d(A(0, 0) * p.X + A(0, 1) * p.Y + A(0, 2) * p.Z + A(0, 3),
                               A(1, 0) * p.X + A(1, 1) * p.Y + A(1, 2) * p.Z + A(1, 3),
                               A(2, 0) * p.X + A(2, 1) * p.Y + A(2, 2) * p.Z + A(2, 3))
        End Function
        Friend Function ApplyVector(v As Vector3d) As Vector3d
            Return New Vector3d(A(0, 0) * v.X + A(0, 1) * v.Y + A(0, 2) * v.Z,
                                A(1, 0) * v.X + A(1, 1) * v.Y + A(1, 2) * v.Z,
                                A(2, 0) * v.X + A(2, 1) * v.Y + A(2, 2) * v.Z)
        End Function
        Public Overrides Function ToString() As String
            Return "(" & String.Join(",", ToArray.Select(Function(d) Point3d.Num(d))) & ")"
        End Function
    End Structure

    Public Structure Extents3d
        Private pMin, pMax As Point3d
        Public Sub New(minPoint As Point3d, maxPoint As Point3d)
            pMin = minPoint : pMax = maxPoint
        End Sub
        Public ReadOnly Property MinPoint As Point3d
            Get
                Return pMin
            End Get
        End Property
        Public ReadOnly Property MaxPoint As Point3d
            Get
                Return pMax
            End Get
        End Property
        Public Sub AddPoint(point As Point3d)
            Dim e As Extents3d = Including(point)
            pMin = e.pMin : pMax = e.pMax
        End Sub
        Public Sub AddExtents(src As Extents3d)
            AddPoint(src.MinPoint) : AddPoint(src.MaxPoint)
        End Sub
        Friend Function Including(p As Point3d) As Extents3d
            Return New Extents3d(New Point3d(Math.Min(pMin.X, p.X), Math.Min(pMin.Y, p.Y), Math.Min(pMin.Z, p.Z)),
                                 New Point3d(Math.Max(pMax.X, p.X), Math.Max(pMax.Y, p.Y), Math.Max(pMax.Z, p.Z)))
        End Function
        Public Overrides Function ToString() As String
            Return "(" & pMin.ToString & "," & pMax.ToString & ")"
        End Function
    End Structure

    Public Class Point3dCollection
        Implements IEnumerable
        Private ReadOnly items As New List(Of Point3d)
        Public Sub New()
        End Sub
        Public Function Add(p As Point3d) As Integer
            items.Add(p) : Return items.Count - 1
        End Function
        Default Public Property Item(index As Integer) As Point3d
            Get
                Return items(index)
            End Get
            Set(value As Point3d)
                items(index) = value
            End Set
        End Property
        Public Sub Clear()
            items.Clear()
        End Sub
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator
        End Function
    End Class

End Namespace
