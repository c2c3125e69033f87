' Stand-in for AutoCAD's drawing files: the stand-in's own plain text format behind the ".dwg" name - not the real format.
'
' One record per line: a keyword, then key=value fields (value quoted "like this" when it holds blanks; "" is a
' quote inside quotes). Keywords and keys are case-insensitive; blank lines and lines starting with # are skipped.
' Numbers use "." as decimal mark; points are x,y or x,y,z; angles are radians.
'
'   STANDIN-DWG 1                                   first record, always
'   HEADER insunits=4 insbase=0,0,0 clayer=0        optional (Insunits number, Insbase, current layer)
'   LINETYPE name=DASHED
'   LAYER name=STREET color=10 linetype=Continuous off=0 frozen=0 locked=0 plot=1
'   TEXTSTYLE name=ISO
'   REGAPP name=HMAPVERKEHRLINIE$1                  (applications used in XDATA are registered anyway)
'   BLOCK name=VZ_205 base=0,0,0                    a block definition: the entity records up to END
'     ...entities...
'   END
'   ...entities outside BLOCK...END are in model space...
'   DRAWORDER handles=2A,2B,30                      model space draw order (first drawn first)
'
' Entity records, all with optional handle=<hex> layer=<name> color=bylayer|byblock|<ACI>|r,g,b linetype=<name>:
'   LINE start=0,0 end=10,0
'   PLINE points=0,0;10,0;10,5 closed=1 elevation=0
'   CIRCLE center=5,5 radius=2
'   TEXT text="abc" at=0,0 height=2.5 widthfactor=1 rotation=0 halign=left|center|right|aligned|middle|fit
'        valign=baseline|bottom|middle|top align=<alignment point> style=Standard
'   ATTDEF tag=DB_ID prompt="Id" text="---" invisible=1 constant=0 preset=0 verify=0 lockpos=0 + the TEXT keys
'   INSERT block=VZ_205 at=10,10 rotation=0 scale=1,1,1
'   ATTRIB tag=DB_ID text="V00001" invisible=0 + the TEXT keys: an attribute of the INSERT just before; keys left
'          out come from the block's ATTDEF with that tag, placed by the insert
'   XDATA app=NAME 1000="text" 1070=3 1040=2.5 1071=7 1010=1,2,0 1005=2A : XData of the entity (or ATTRIB) just
'          before; codes 1000-1009 strings, 1010-1013 points, 1040-1042 reals, 1070 short, 1071 integer
'
' A file inserted as a block becomes a block named after the file; its model space is the block's content and
' HEADER insbase its base point.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Friend Module DwgTextFile
        Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        Private Class Rec
            Public Keyword As String
            Public Fields As New List(Of KeyValuePair(Of String, String))
            Public LineNo As Integer
            Public Function F(key As String) As String
                For Each kv As KeyValuePair(Of String, String) In Fields
                    If String.Equals(kv.Key, key, StringComparison.OrdinalIgnoreCase) Then Return kv.Value
                Next
                Return Nothing
            End Function
        End Class

        ' ---------------- reading ----------------
        Public Sub Read(db As Database, path As String)
            Dim recs As New List(Of Rec)
            Dim n As Integer = 0
            For Each line As String In File.ReadAllLines(path, Encoding.UTF8)
                n += 1
                Dim t As String = line.Trim
                If t.Length = 0 OrElse t.StartsWith("#") Then Continue For
                recs.Add(Tokenize(t, n, path))
            Next
            If recs.Count = 0 OrElse Not recs(0).Keyword.Equals("STANDIN-DWG", StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidDataException(path & ": not a stand-in drawing (first record must be 'STANDIN-DWG 1')")
            End If
            ' explicit handles are reserved before anything gets a new handle
            For Each r As Rec In recs
                Dim h As String = r.F("handle")
                If h IsNot Nothing Then db.NextHandle = Math.Max(db.NextHandle, Long.Parse(h, NumberStyles.HexNumber) + 1)
            Next

            Dim owner As BlockTableRecord = db.ModelSpace
            Dim lastInsert As BlockReference = Nothing
            Dim lastEntity As Entity = Nothing
            For Each r As Rec In recs.Skip(1)
                Try
                    Select Case r.Keyword.ToUpperInvariant
                        Case "HEADER"
                            If r.F("insunits") IsNot Nothing Then db.Insunits = CType(Integer.Parse(r.F("insunits"), Inv), UnitsValue)
                            If r.F("insbase") IsNot Nothing Then db.Insbase = Pt(r.F("insbase"))
                        Case "LINETYPE"
                            Dim t As LinetypeTable = db.Table(Of LinetypeTable)(db.LinetypeTableId)
                            If Not t.Has(r.F("name")) Then t.Add(New LinetypeTableRecord With {.Name = r.F("name")})
                        Case "TEXTSTYLE"
                            Dim t As TextStyleTable = db.Table(Of TextStyleTable)(db.TextStyleTableId)
                            If Not t.Has(r.F("name")) Then t.Add(New TextStyleTableRecord With {.Name = r.F("name")})
                        Case "REGAPP"
                            EnsureRegApp(db, r.F("name"))
                        Case "LAYER"
                            Dim t As LayerTable = db.Table(Of LayerTable)(db.LayerTableId)
                            Dim l As LayerTableRecord
                            If t.Has(r.F("name")) Then
                                l = CType(t(r.F("name")).E.Obj, LayerTableRecord)
                            Else
                                l = New LayerTableRecord With {.Name = r.F("name")}
                                t.Add(l)
                            End If
                            If r.F("color") IsNot Nothing Then l.pColor = ParseColor(r.F("color"))
                            If r.F("linetype") IsNot Nothing Then l.pLinetype = r.F("linetype")
                            l.pOff = Flag(r, "off", False) : l.pFrozen = Flag(r, "frozen", False) : l.pLocked = Flag(r, "locked", False)
                            l.pPlottable = Flag(r, "plot", True)
                        Case "BLOCK"
                            Dim bt As BlockTable = db.Table(Of BlockTable)(db.BlockTableId)
                            Dim b As New BlockTableRecord With {.Name = r.F("name"), .Origin = If(r.F("base") Is Nothing, Point3d.Origin, Pt(r.F("base")))}
                            bt.Add(b)
                            owner = b
                        Case "END"
                            owner = db.ModelSpace
                        Case "DRAWORDER"
                            Dim dot As DrawOrderTable = CType(db.ModelSpace.DrawOrderTableId.E.Obj, DrawOrderTable)
                            dot.pOrder = r.F("handles").Split(","c).Select(Function(h) db.Objects(Long.Parse(h.Trim, NumberStyles.HexNumber))).Select(Function(e) New ObjectId(e)).ToList
                        Case "XDATA"
                            Dim values As New List(Of TypedValue) From {New TypedValue(DxfCode.ExtendedDataRegAppName, r.F("app"))}
                            EnsureRegApp(db, r.F("app"))
                            For Each kv As KeyValuePair(Of String, String) In r.Fields
                                If kv.Key.Equals("app", StringComparison.OrdinalIgnoreCase) Then Continue For
                                values.Add(New TypedValue(Integer.Parse(kv.Key, Inv), XValue(Integer.Parse(kv.Key, Inv), kv.Value)))
                            Next
                            lastEntity.XData = New ResultBuffer(values.ToArray)
                        Case "ATTRIB"
                            Dim a As New AttributeReference
                            Dim def As AttributeDefinition = Nothing
                            For Each id As ObjectId In CType(lastInsert.pBlock.E.Obj, BlockTableRecord)
                                Dim d As AttributeDefinition = TryCast(id.E.Obj, AttributeDefinition)
                                If d IsNot Nothing AndAlso String.Equals(d.pTag, r.F("tag"), StringComparison.OrdinalIgnoreCase) Then def = d : Exit For
                            Next
                            If def IsNot Nothing Then a.SetAttributeFromBlock(def, lastInsert.BlockTransform)
                            a.pLayer = If(r.F("layer"), lastInsert.pLayer)
                            SetText(a, r)
                            a.pTag = r.F("tag")
                            a.pInvisible = Flag(r, "invisible", a.pInvisible)
                            SetCommon(a, r)
                            Dim ah As String = r.F("handle")
                            lastInsert.pAttribs.Add(db.AddObject(a, lastInsert.ObjectId, If(ah Is Nothing, 0, Long.Parse(ah, NumberStyles.HexNumber))))
                            lastEntity = a
                        Case Else
                            Dim e As Entity = MakeEntity(db, r)
                            SetCommon(e, r)
                            Dim h As String = r.F("handle")
                            If String.IsNullOrEmpty(e.pLayer) Then e.pLayer = CType(db.Clayer.E.Obj, LayerTableRecord).Name
                            Dim id As ObjectId = db.AddObject(e, owner.ObjectId, If(h Is Nothing, 0, Long.Parse(h, NumberStyles.HexNumber)))
                            owner.pEntities.Add(id)
                            lastEntity = e
                            lastInsert = TryCast(e, BlockReference)
                    End Select
                Catch ex As InvalidDataException
                    Throw
                Catch ex As System.Exception
                    Throw New InvalidDataException(path & " line " & r.LineNo & ": " & ex.Message, ex)
                End Try
            Next
            For Each r As Rec In recs
                If r.Keyword.Equals("HEADER", StringComparison.OrdinalIgnoreCase) AndAlso r.F("clayer") IsNot Nothing Then
                    db.Clayer = db.Table(Of LayerTable)(db.LayerTableId)(r.F("clayer"))
                End If
            Next
        End Sub

        Private Sub EnsureRegApp(db As Database, name As String)
            Dim t As RegAppTable = db.Table(Of RegAppTable)(db.RegAppTableId)
            If Not t.Has(name) Then t.Add(New RegAppTableRecord With {.Name = name})
        End Sub

        Private Function MakeEntity(db As Database, r As Rec) As Entity
            Select Case r.Keyword.ToUpperInvariant
                Case "LINE"
                    Return New Line(Pt(r.F("start")), Pt(r.F("end")))
                Case "PLINE"
                    Dim p As New Polyline
                    For Each s As String In r.F("points").Split(";"c)
                        Dim q As Point3d = Pt(s)
                        p.pVertices.Add(New Point2d(q.X, q.Y))
                    Next
                    p.pClosed = Flag(r, "closed", False)
                    If r.F("elevation") IsNot Nothing Then p.pElevation = Num(r.F("elevation"))
                    Return p
                Case "CIRCLE"
                    Return New Circle(Pt(r.F("center")), Vector3d.ZAxis, Num(r.F("radius")))
                Case "TEXT"
                    Dim t As New DBText
                    SetText(t, r)
                    Return t
                Case "ATTDEF"
                    Dim a As New AttributeDefinition With {.pTag = r.F("tag"), .pPrompt = If(r.F("prompt"), "")}
                    SetText(a, r)
                    a.pInvisible = Flag(r, "invisible", False) : a.pConstant = Flag(r, "constant", False)
                    a.pPreset = Flag(r, "preset", False) : a.pVerifiable = Flag(r, "verify", False) : a.pLockPosition = Flag(r, "lockpos", False)
                    Return a
                Case "INSERT"
                    Dim bt As BlockTable = db.Table(Of BlockTable)(db.BlockTableId)
                    Dim b As New BlockReference(Pt(r.F("at")), bt(r.F("block")))
                    If r.F("rotation") IsNot Nothing Then b.pRotation = Num(r.F("rotation"))
                    If r.F("scale") IsNot Nothing Then
                        Dim s As String() = r.F("scale").Split(","c)
                        b.pScale = If(s.Length = 1, New Scale3d(Num(s(0))), New Scale3d(Num(s(0)), Num(s(1)), If(s.Length > 2, Num(s(2)), 1)))
                    End If
                    Return b
                Case Else
                    Throw New InvalidDataException("unknown record '" & r.Keyword & "'")
            End Select
        End Function

        Private Sub SetCommon(e As Entity, r As Rec)
            If r.F("layer") IsNot Nothing Then e.pLayer = r.F("layer")
            If r.F("color") IsNot Nothing Then e.pColor = ParseColor(r.F("color"))
            If r.F("linetype") IsNot Nothing Then e.pLinetype = r.F("linetype")
        End Sub

        Private Sub SetText(t As DBText, r As Rec)
            If r.F("text") IsNot Nothing Then t.pText = r.F("text")
            If r.F("at") IsNot Nothing Then t.pPosition = Pt(r.F("at"))
            If r.F("align") IsNot Nothing Then t.pAlignment = Pt(r.F("align"))
            If r.F("height") IsNot Nothing Then t.pHeight = Num(r.F("height"))
            If r.F("widthfactor") IsNot Nothing Then t.pWidthFactor = Num(r.F("widthfactor"))
            If r.F("rotation") IsNot Nothing Then t.pRotation = Num(r.F("rotation"))
            If r.F("style") IsNot Nothing Then t.pStyle = r.F("style")
            If r.F("halign") IsNot Nothing Then t.pHMode = CType(Array.IndexOf(HNames, r.F("halign").ToLowerInvariant), TextHorizontalMode)
            If r.F("valign") IsNot Nothing Then t.pVMode = CType(Array.IndexOf(VNames, r.F("valign").ToLowerInvariant), TextVerticalMode)
        End Sub
        Private ReadOnly HNames As String() = {"left", "center", "right", "aligned", "middle", "fit"}
        Private ReadOnly VNames As String() = {"baseline", "bottom", "middle", "top"}

        Private Function Flag(r As Rec, key As String, dflt As Boolean) As Boolean
            Dim v As String = r.F(key)
            If v Is Nothing Then Return dflt
            Return v = "1" OrElse v.Equals("true", StringComparison.OrdinalIgnoreCase) OrElse v.Equals("yes", StringComparison.OrdinalIgnoreCase)
        End Function
        Private Function Num(s As String) As Double
            Return Double.Parse(s.Trim, NumberStyles.Float, Inv)
        End Function
        Private Function Pt(s As String) As Point3d
            Dim p As String() = s.Split(","c)
            Return New Point3d(Num(p(0)), Num(p(1)), If(p.Length > 2, Num(p(2)), 0))
        End Function
        Private Function ParseColor(s As String) As Color
            Select Case s.ToLowerInvariant
                Case "bylayer" : Return Color.FromColorIndex(ColorMethod.ByLayer, 256)
                Case "byblock" : Return Color.FromColorIndex(ColorMethod.ByBlock, 0)
            End Select
            If s.Contains(",") Then
                Dim p As String() = s.Split(","c)
                Return Color.FromRgb(Byte.Parse(p(0), Inv), Byte.Parse(p(1), Inv), Byte.Parse(p(2), Inv))
            End If
            Return Color.FromColorIndex(ColorMethod.ByAci, Short.Parse(s, Inv))
        End Function
        Private Function XValue(code As Integer, s As String) As Object
            Select Case code
                Case 1010 To 1013 : Return Pt(s)
                Case 1040 To 1042 : Return Num(s)
                Case 1070 : Return Short.Parse(s, Inv)
                Case 1071 : Return Integer.Parse(s, Inv)
                Case Else : Return s
            End Select
        End Function

        Private Function Tokenize(line As String, n As Integer, path As String) As Rec
            Dim r As New Rec With {.LineNo = n}
            Dim i As Integer = 0
            Dim readWord = Function() As String
                               Dim sb As New StringBuilder
                               While i < line.Length AndAlso Not Char.IsWhiteSpace(line(i)) AndAlso line(i) <> "="c
                                   sb.Append(line(i)) : i += 1
                               End While
                               Return sb.ToString
                           End Function
            r.Keyword = readWord()
            While i < line.Length
                While i < line.Length AndAlso Char.IsWhiteSpace(line(i))
                    i += 1
                End While
                If i >= line.Length Then Exit While
                Dim key As String = readWord()
                If i >= line.Length OrElse line(i) <> "="c Then
                    ' a bare word (like the "1" of STANDIN-DWG 1)
                    r.Fields.Add(New KeyValuePair(Of String, String)(key, ""))
                    Continue While
                End If
                i += 1
                Dim sb As New StringBuilder
                If i < line.Length AndAlso line(i) = """"c Then
                    i += 1
                    While True
                        If i >= line.Length Then Throw New InvalidDataException(path & " line " & n & ": missing closing quote")
                        If line(i) = """"c Then
                            If i + 1 < line.Length AndAlso line(i + 1) = """"c Then
                                sb.Append(""""c) : i += 2 : Continue While
                            End If
                            i += 1 : Exit While
                        End If
                        sb.Append(line(i)) : i += 1
                    End While
                Else
                    While i < line.Length AndAlso Not Char.IsWhiteSpace(line(i))
                        sb.Append(line(i)) : i += 1
                    End While
                End If
                r.Fields.Add(New KeyValuePair(Of String, String)(key, sb.ToString))
            End While
            Return r
        End Function

        ' ---------------- writing ----------------
        Public Sub Write(db As Database, path As String)
            Dim w As New StringBuilder
            w.AppendLine("STANDIN-DWG 1")
            w.AppendLine("# drawing file of the AutoCAD stand-in (plain text, see stubs/AutoCAD/DwgTextFile.vb)")
            w.AppendLine("HEADER insunits=" & CInt(db.Insunits).ToString(Inv) & " insbase=" & P(db.Insbase) & " clayer=" & Q(CType(db.Clayer.E.Obj, LayerTableRecord).Name))
            For Each id As ObjectId In db.Table(Of LinetypeTable)(db.LinetypeTableId)
                Dim name As String = CType(id.E.Obj, SymbolTableRecord).Name
                If Not {"BYBLOCK", "BYLAYER", "CONTINUOUS"}.Contains(name.ToUpperInvariant) Then w.AppendLine("LINETYPE name=" & Q(name))
            Next
            For Each id As ObjectId In db.Table(Of LayerTable)(db.LayerTableId)
                Dim l As LayerTableRecord = CType(id.E.Obj, LayerTableRecord)
                w.AppendLine("LAYER name=" & Q(l.Name) & " color=" & C(l.pColor) & " linetype=" & Q(l.pLinetype) & " off=" & B(l.pOff) &
                             " frozen=" & B(l.pFrozen) & " locked=" & B(l.pLocked) & " plot=" & B(l.pPlottable))
            Next
            For Each id As ObjectId In db.Table(Of TextStyleTable)(db.TextStyleTableId)
                w.AppendLine("TEXTSTYLE name=" & Q(CType(id.E.Obj, SymbolTableRecord).Name))
            Next
            For Each id As ObjectId In db.Table(Of RegAppTable)(db.RegAppTableId)
                w.AppendLine("REGAPP name=" & Q(CType(id.E.Obj, SymbolTableRecord).Name))
            Next
            For Each id As ObjectId In db.Table(Of BlockTable)(db.BlockTableId)
                Dim b As BlockTableRecord = CType(id.E.Obj, BlockTableRecord)
                ' Layout blocks are skipped, and only model space is written below. Entities in
                ' paper space layouts are therefore not saved, whereas an AutoCAD drawing file
                ' keeps them.
                If b.IsLayout Then Continue For
                w.AppendLine("BLOCK name=" & Q(b.Name) & " base=" & P(b.Origin))
                For Each eid As ObjectId In b
                    WriteEntity(w, CType(eid.E.Obj, Entity), "  ")
                Next
                w.AppendLine("END")
            Next
            For Each eid As ObjectId In db.ModelSpace
                WriteEntity(w, CType(eid.E.Obj, Entity), "")
            Next
            Dim ms As BlockTableRecord = db.ModelSpace
            If ms.ExtensionDictionary.IsValid AndAlso CType(ms.ExtensionDictionary.E.Obj, DBDictionary).Contains("ACAD_SORTENTS") Then
                Dim order As ObjectIdCollection = CType(ms.DrawOrderTableId.E.Obj, DrawOrderTable).GetFullDrawOrder(0)
                If order.Count > 0 Then
                    w.AppendLine("DRAWORDER handles=" & String.Join(",", order.Cast(Of ObjectId).Select(Function(i) i.Handle.ToString)))
                End If
            End If
            File.WriteAllText(path, w.ToString, New UTF8Encoding(False))
        End Sub

        Private Sub WriteEntity(w As StringBuilder, e As Entity, indent As String)
            Dim s As String
            If TypeOf e Is Line Then
                Dim l As Line = CType(e, Line)
                s = "LINE start=" & P(l.pStart) & " end=" & P(l.pEnd)
            ElseIf TypeOf e Is Polyline Then
                Dim p As Polyline = CType(e, Polyline)
                ' Vertices are written as bare x,y pairs. Arc bulges and segment widths, which an
                ' AutoCAD lightweight polyline stores per vertex, have no place in this format.
                s = "PLINE points=" & String.Join(";", p.pVertices.Select(Function(v) N(v.X) & "," & N(v.Y))) & " closed=" & B(p.pClosed) & " elevation=" & N(p.pElevation)
            ElseIf TypeOf e Is Circle Then
                Dim c As Circle = CType(e, Circle)
                ' No normal is written, and MakeEntity always rebuilds a circle with the Z axis as
                ' its normal. A circle lying in another plane therefore comes back in the XY
                ' plane, whereas AutoCAD keeps each circle's normal.
                s = "CIRCLE center=" & P(c.pCenter) & " radius=" & N(c.pRadius)
            ElseIf TypeOf e Is AttributeDefinition Then
                Dim a As AttributeDefinition = CType(e, AttributeDefinition)
                s = "ATTDEF tag=" & Q(a.pTag) & " prompt=" & Q(a.pPrompt) & TextFields(a) & " invisible=" & B(a.pInvisible) & " constant=" & B(a.pConstant) &
                    " preset=" & B(a.pPreset) & " verify=" & B(a.pVerifiable) & " lockpos=" & B(a.pLockPosition)
            ElseIf TypeOf e Is AttributeReference Then
                Dim a As AttributeReference = CType(e, AttributeReference)
                s = "ATTRIB tag=" & Q(a.pTag) & TextFields(a) & " invisible=" & B(a.pInvisible)
            ElseIf TypeOf e Is DBText Then
                s = "TEXT" & TextFields(CType(e, DBText))
            ElseIf TypeOf e Is BlockReference Then
                Dim b As BlockReference = CType(e, BlockReference)
                s = "INSERT block=" & Q(b.Name) & " at=" & P(b.pPosition) & " rotation=" & N(b.pRotation) & " scale=" & N(b.pScale.X) & "," & N(b.pScale.Y) & "," & N(b.pScale.Z)
            Else
                ' Any entity type other than the seven above makes saving fail here, whereas
                ' AutoCAD saves every entity type.
                Throw New NotSupportedException("cannot write " & e.GetType.Name)
            End If
            w.AppendLine(indent & s & " handle=" & e.Handle.ToString & " layer=" & Q(e.pLayer) & " color=" & C(e.pColor) & " linetype=" & Q(e.pLinetype))
            For Each g As List(Of TypedValue) In DBObject.SplitXData(e.pXData)
                w.Append(indent & "XDATA app=" & Q(CStr(g(0).Value)))
                For Each tv As TypedValue In g.Skip(1)
                    Dim v As String
                    If TypeOf tv.Value Is Point3d Then
                        v = P(CType(tv.Value, Point3d))
                    ElseIf TypeOf tv.Value Is Double Then
                        v = N(CDbl(tv.Value))
                    Else
                        v = Q(Convert.ToString(tv.Value, Inv))
                    End If
                    w.Append(" " & tv.TypeCode & "=" & v)
                Next
                w.AppendLine()
            Next
            Dim br As BlockReference = TryCast(e, BlockReference)
            If br IsNot Nothing Then
                For Each aid As ObjectId In br.pAttribs
                    If Not aid.IsErased Then WriteEntity(w, CType(aid.E.Obj, Entity), indent & "  ")
                Next
            End If
        End Sub

        Private Function TextFields(t As DBText) As String
            Return " text=" & Q(t.pText) & " at=" & P(t.pPosition) & " align=" & P(t.pAlignment) & " height=" & N(t.pHeight) & " widthfactor=" & N(t.pWidthFactor) &
                   " rotation=" & N(t.pRotation) & " halign=" & HNames(t.pHMode) & " valign=" & VNames(t.pVMode) & " style=" & Q(t.pStyle)
        End Function
        Private Function N(d As Double) As String
            Return d.ToString("R", Inv)
        End Function
        Private Function P(pt As Point3d) As String
            Return N(pt.X) & "," & N(pt.Y) & "," & N(pt.Z)
        End Function
        Private Function B(v As Boolean) As String
            Return If(v, "1", "0")
        End Function
        Private Function C(col As Color) As String
            Select Case col.ColorMethod
                Case ColorMethod.ByLayer : Return "bylayer"
                Case ColorMethod.ByBlock : Return "byblock"
                Case ColorMethod.ByAci : Return col.ColorIndex.ToString(Inv)
                Case Else : Return col.Red & "," & col.Green & "," & col.Blue
            End Select
        End Function
        Private Function Q(s As String) As String
            If s Is Nothing Then s = ""
            If s.Length > 0 AndAlso Not s.Any(Function(ch) Char.IsWhiteSpace(ch) OrElse ch = """"c) AndAlso Not s.StartsWith("#") Then Return s
            Return """" & s.Replace("""", """""") & """"
        End Function
    End Module
End Namespace
