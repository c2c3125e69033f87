' Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput (the command line editor, prompts, selection) - not the real library.
' Prompts print their message and take the next input line of the stand-in's command line (see AcadStandIn.Host):
' a point as x,y or x,y,z; a selection as ALL (every object that passes the filter) or handles (hex, separated by
' blanks or commas); an entity as a handle; a string as the line. An empty line (or the end of input) cancels.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports AcadStandIn

Namespace Autodesk.AutoCAD.EditorInput

    Public Enum PromptStatus
        None = 5000
        Modeless = 5027
        Other = -5003
        OK = 5100
        Keyword = -5005
        Cancel = -5002
        [Error] = -5001
    End Enum

    Public Class PromptResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property StringResult As String
        Friend Sub New(status As PromptStatus, s As String)
            Me.Status = status : StringResult = s
        End Sub
    End Class

    Public Class PromptPointResult
        Inherits PromptResult
        Public ReadOnly Property Value As Point3d
        Friend Sub New(status As PromptStatus, p As Point3d)
            MyBase.New(status, Nothing)
            Value = p
        End Sub
    End Class

    Public Class PromptEntityResult
        Inherits PromptResult
        Public ReadOnly Property ObjectId As ObjectId
        Public ReadOnly Property PickedPoint As Point3d
        Friend Sub New(status As PromptStatus, id As ObjectId, p As Point3d)
            MyBase.New(status, Nothing)
            ObjectId = id : PickedPoint = p
        End Sub
    End Class

    Public Class PromptSelectionResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet
        Friend Sub New(status As PromptStatus, value As SelectionSet)
            Me.Status = status : Me.Value = value
        End Sub
    End Class

    Public MustInherit Class PromptOptions
        Public Property Message As String
        Protected Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class PromptPointOptions
        Inherits PromptOptions
        Public Property UseBasePoint As Boolean
        Public Property BasePoint As Point3d
        Public Property AllowNone As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptCornerOptions
        Inherits PromptPointOptions
        Public Sub New(message As String, basePoint As Point3d)
            MyBase.New(message)
            Me.BasePoint = basePoint : UseBasePoint = True
        End Sub
    End Class

    Public Class PromptStringOptions
        Inherits PromptOptions
        Public Property DefaultValue As String
        Public Property UseDefaultValue As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptEntityOptions
        Inherits PromptOptions
        Public Property AllowNone As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptSelectionOptions
        Public Property MessageForAdding As String
    End Class

    Public Class SelectedObject
        Public ReadOnly Property ObjectId As ObjectId
        Friend Sub New(id As ObjectId)
            ObjectId = id
        End Sub
    End Class

    Public Class SelectionSet
        Implements IEnumerable
        Private ReadOnly ids As List(Of ObjectId)
        Friend Sub New(ids As IEnumerable(Of ObjectId))
            Me.ids = ids.ToList
        End Sub
        Public Function GetObjectIds() As ObjectId()
            Return ids.ToArray
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return ids.Select(Function(i) New SelectedObject(i)).ToList.GetEnumerator
        End Function
    End Class

    ''' <summary>
    ''' Selection filter over DXF codes: -4 "&lt;and" "and&gt;" "&lt;or" "or&gt;" "&lt;not" "not&gt;" "&lt;xor" "xor&gt;",
    ''' 0 type, 2 block name, 5 handle, 6 linetype, 8 layer, 62 colour number, 410 layout, 1001 XData application;
    ''' names are matched like AutoCAD's wcmatch (wildcards * ? # @ . ~ [..] `, comma separated alternatives).
    ''' </summary>
    Public Class SelectionFilter
        Private ReadOnly values As TypedValue()
        Public Sub New(value As TypedValue())
            values = value
        End Sub

        Friend Function Matches(ent As Entity) As Boolean
            Dim i As Integer = 0
            Return Eval("and", ent, i, Nothing)
        End Function
        ' evaluates the items from i up to the closing operator, combined by op
        Private Function Eval(op As String, ent As Entity, ByRef i As Integer, closing As String) As Boolean
            Dim results As New List(Of Boolean)
            While i < values.Length
                Dim tv As TypedValue = values(i)
                If tv.TypeCode = DxfCode.Operator Then
                    Dim s As String = CStr(tv.Value).Trim.ToLowerInvariant
                    i += 1
                    If s.StartsWith("<") Then
                        Dim inner As String = s.Substring(1)
                        results.Add(Eval(inner, ent, i, inner & ">"))
                        Continue While
                    ElseIf s = closing Then
                        Return Combine(op, results)
                    Else
                        Throw New NotSupportedException("selection filter operator '" & s & "'")
                    End If
                End If
                results.Add(Condition(tv, ent))
                i += 1
            End While
            If closing IsNot Nothing Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "selection filter misses '" & closing & "'")
            Return Combine(op, results)
        End Function
        Private Shared Function Combine(op As String, r As List(Of Boolean)) As Boolean
            Select Case op
                Case "and" : Return r.All(Function(b) b)
                Case "or" : Return r.Any(Function(b) b)
                Case "not" : Return Not r.All(Function(b) b)
                Case "xor" : Return r.Where(Function(b) b).Count = 1
                Case Else : Throw New NotSupportedException("selection filter operator '<" & op & "'")
            End Select
        End Function
        Private Shared Function Condition(tv As TypedValue, ent As Entity) As Boolean
            Dim v As String = Convert.ToString(tv.Value, CultureInfo.InvariantCulture)
            Select Case CInt(tv.TypeCode)
                Case DxfCode.Start : Return WcMatch(ent.GetRXClass.DxfName, v)
                Case DxfCode.BlockName : Return TypeOf ent Is BlockReference AndAlso WcMatch(CType(ent, BlockReference).Name, v)
                Case DxfCode.Handle : Return String.Equals(ent.Handle.ToString, v, StringComparison.OrdinalIgnoreCase)
                Case DxfCode.LinetypeName : Return WcMatch(ent.Linetype, v)
                Case DxfCode.LayerName : Return WcMatch(ent.Layer, v)
                Case DxfCode.Color : Return ent.ColorIndex = CInt(tv.Value)
                Case DxfCode.LayoutName
                    Dim owner As BlockTableRecord = TryCast(ent.OwnerId.E?.Obj, BlockTableRecord)
                    If owner Is Nothing OrElse Not owner.IsLayout Then Return False
                    ' Here the layout name is only "Model" for model space or "Layout1" for any
                    ' other layout block, unlike AutoCAD, which tests the layout's actual name, so
                    ' a filter naming another paper space layout never matches.
                    Return WcMatch(If(owner.Name.Equals(BlockTableRecord.ModelSpace, StringComparison.OrdinalIgnoreCase), "Model", "Layout1"), v)
                Case DxfCode.ExtendedDataRegAppName
                    Return DBObject.SplitXData(ent.pXData).Any(Function(g) WcMatch(CStr(g(0).Value), v))
                Case Else
                    ' Any DXF code not listed above throws NotSupportedException in this stub,
                    ' unlike AutoCAD, which also accepts other group codes in a selection filter.
                    Throw New NotSupportedException("selection filter DXF code " & tv.TypeCode)
            End Select
        End Function

        ''' <summary>AutoCAD's wildcard match, case-insensitive.</summary>
        Friend Shared Function WcMatch(s As String, pattern As String) As Boolean
            For Each alt As String In SplitAlternatives(pattern)
                Dim neg As Boolean = alt.StartsWith("~")
                Dim re As String = "^" & ToRegex(If(neg, alt.Substring(1), alt)) & "$"
                If Regex.IsMatch(If(s, ""), re, RegexOptions.IgnoreCase Or RegexOptions.Singleline) <> neg Then Return True
            Next
            Return False
        End Function
        Private Shared Function SplitAlternatives(p As String) As List(Of String)
            Dim res As New List(Of String)
            Dim cur As New System.Text.StringBuilder
            Dim i As Integer = 0
            While i < p.Length
                If p(i) = "`"c AndAlso i + 1 < p.Length Then
                    cur.Append(p(i)).Append(p(i + 1)) : i += 2 : Continue While
                End If
                If p(i) = ","c Then
                    res.Add(cur.ToString) : cur.Clear()
                Else
                    cur.Append(p(i))
                End If
                i += 1
            End While
            res.Add(cur.ToString)
            Return res
        End Function
        Private Shared Function ToRegex(p As String) As String
            Dim sb As New System.Text.StringBuilder
            Dim i As Integer = 0
            While i < p.Length
                Dim c As Char = p(i)
                Select Case c
                    Case "`"c
                        If i + 1 < p.Length Then i += 1 : sb.Append(Regex.Escape(p(i).ToString))
                    Case "*"c : sb.Append(".*")
                    Case "?"c : sb.Append(".")
                    Case "#"c : sb.Append("[0-9]")
                    Case "@"c : sb.Append("[A-Za-z]")
                    Case "."c : sb.Append("[^A-Za-z0-9]")
                    Case "["c
                        Dim j As Integer = p.IndexOf("]"c, i + 1)
                        If j < 0 Then
                            sb.Append("\[")
                        Else
                            Dim body As String = p.Substring(i + 1, j - i - 1)
                            If body.StartsWith("~") Then body = "^" & body.Substring(1)
                            sb.Append("[" & body.Replace("\", "\\") & "]")
                            i = j
                        End If
                    Case Else : sb.Append(Regex.Escape(c.ToString))
                End Select
                i += 1
            End While
            Return sb.ToString
        End Function
    End Class

    Public Class Editor
        Private ReadOnly kDoc As ApplicationServices.Document
        Private pImplied As New List(Of ObjectId)

        Friend Sub New(doc As ApplicationServices.Document)
            kDoc = doc
        End Sub
        Public ReadOnly Property Document As ApplicationServices.Document
            Get
                Return kDoc
            End Get
        End Property

        Public Event EnteringQuiescentState As EventHandler
        Friend Sub RaiseEnteringQuiescentState()
            RaiseEvent EnteringQuiescentState(Me, EventArgs.Empty)
        End Sub

        Public Sub WriteMessage(message As String, ParamArray parameter As Object())
            CommandLine.Write(If(parameter IsNot Nothing AndAlso parameter.Length > 0, String.Format(message, parameter), message))
        End Sub
        ''' <summary>
        ''' Empty in this stub, unlike AutoCAD, where UpdateScreen refreshes the drawing display.
        ''' </summary>
        Public Sub UpdateScreen()
        End Sub
        ''' <summary>
        ''' Empty in this stub, unlike AutoCAD, where Regen regenerates the drawing's graphics.
        ''' </summary>
        Public Sub Regen()
        End Sub
        ''' <summary>
        ''' Empty in this stub, unlike AutoCAD, where PostCommandPrompt shows the command prompt
        ''' again.
        ''' </summary>
        Public Sub PostCommandPrompt()
        End Sub

        ' ---- points ----
        Public Function GetPoint(options As PromptPointOptions) As PromptPointResult
            While True
                Dim line As String = CommandLine.Prompt(options.Message)
                If line Is Nothing OrElse line.Trim.Length = 0 Then
                    Return New PromptPointResult(If(line IsNot Nothing AndAlso options.AllowNone, PromptStatus.None, PromptStatus.Cancel), Point3d.Origin)
                End If
                Dim p As Point3d
                If TryParsePoint(line, p) Then Return New PromptPointResult(PromptStatus.OK, p)
                CommandLine.Write(vbLf & "Point or option keyword required.")
            End While
            Return Nothing
        End Function
        ''' <summary>
        ''' This stub forwards to GetPoint and does not draw the rubber-band rectangle from
        ''' BasePoint that AutoCAD shows while picking a corner.
        ''' </summary>
        Public Function GetCorner(options As PromptCornerOptions) As PromptPointResult
            Return GetPoint(options)
        End Function
        Friend Shared Function TryParsePoint(s As String, ByRef p As Point3d) As Boolean
            Dim parts As String() = s.Trim.Split(","c)
            If parts.Length < 2 OrElse parts.Length > 3 Then Return False
            Dim v(2) As Double
            For k As Integer = 0 To parts.Length - 1
                If Not Double.TryParse(parts(k).Trim, NumberStyles.Float, CultureInfo.InvariantCulture, v(k)) Then Return False
            Next
            p = New Point3d(v(0), v(1), v(2))
            Return True
        End Function

        ' ---- strings ----
        Public Function GetString(message As String) As PromptResult
            Return GetString(New PromptStringOptions(message))
        End Function
        Public Function GetString(options As PromptStringOptions) As PromptResult
            Dim line As String = CommandLine.Prompt(options.Message)
            If line Is Nothing OrElse line.Length = 0 Then
                If line IsNot Nothing AndAlso options.UseDefaultValue Then Return New PromptResult(PromptStatus.OK, options.DefaultValue)
                ' An empty line without a default gives Cancel in this stub, unlike AutoCAD, where
                ' Enter at a string prompt returns OK with an empty StringResult.
                Return New PromptResult(PromptStatus.Cancel, "")
            End If
            Return New PromptResult(PromptStatus.OK, line)
        End Function

        ' ---- entities ----
        Public Function GetEntity(message As String) As PromptEntityResult
            Return GetEntity(New PromptEntityOptions(message))
        End Function
        Public Function GetEntity(options As PromptEntityOptions) As PromptEntityResult
            While True
                Dim line As String = CommandLine.Prompt(options.Message)
                If line Is Nothing OrElse line.Trim.Length = 0 Then
                    Return New PromptEntityResult(If(line IsNot Nothing AndAlso options.AllowNone, PromptStatus.None, PromptStatus.Cancel), ObjectId.Null, Point3d.Origin)
                End If
                Dim ids As List(Of ObjectId) = ByHandles(line, Nothing)
                If ids.Count = 1 Then
                    ' PickedPoint is taken from the minimum corner of the entity's extents, or the
                    ' origin when it has none, unlike AutoCAD, where it is the point the user
                    ' actually picked.
                    Dim ext As Extents3d? = CType(ids(0).E.Obj, Entity).ExtentsOrNothing(Matrix3d.Identity)
                    Return New PromptEntityResult(PromptStatus.OK, ids(0), If(ext.HasValue, ext.Value.MinPoint, Point3d.Origin))
                End If
                CommandLine.Write(vbLf & "Nothing selected.")
            End While
            Return Nothing
        End Function

        ' ---- selection ----
        Private Function Candidates(filter As SelectionFilter) As IEnumerable(Of ObjectId)
            Dim db As Database = kDoc.Database
            Dim res As New List(Of ObjectId)
            For Each space As String In {BlockTableRecord.ModelSpace, BlockTableRecord.PaperSpace}
                For Each id As ObjectId In CType(db.Table(Of BlockTable)(db.BlockTableId)(space).E.Obj, BlockTableRecord)
                    If filter Is Nothing OrElse filter.Matches(CType(id.E.Obj, Entity)) Then res.Add(id)
                Next
            Next
            Return res
        End Function
        Private Function ByHandles(line As String, filter As SelectionFilter) As List(Of ObjectId)
            Dim wanted As New List(Of Long)
            For Each tok As String In line.Split(New Char() {" "c, ","c, ";"c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
                Dim h As Long
                If Long.TryParse(tok, NumberStyles.HexNumber, CultureInfo.InvariantCulture, h) Then wanted.Add(h)
            Next
            Return Candidates(filter).Where(Function(id) wanted.Contains(id.Handle.Value)).ToList
        End Function
        Private Shared Function Result(ids As IEnumerable(Of ObjectId)) As PromptSelectionResult
            Dim l As List(Of ObjectId) = ids.ToList
            If l.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(l))
        End Function

        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Return Result(Candidates(filter))
        End Function
        Public Function GetSelection() As PromptSelectionResult
            Return GetSelection(New PromptSelectionOptions, Nothing)
        End Function
        ''' <summary>In a command with CommandFlags.UsePickSet, a pickfirst selection is taken (filtered) without asking.</summary>
        Public Function GetSelection(options As PromptSelectionOptions, filter As SelectionFilter) As PromptSelectionResult
            If pImplied.Count > 0 AndAlso (CommandLine.CurrentFlags And CommandFlags.UsePickSet) <> 0 Then
                Dim picked As List(Of ObjectId) = Candidates(filter).Where(Function(id) pImplied.Contains(id)).ToList
                pImplied.Clear()
                If picked.Count > 0 Then Return Result(picked)
            End If
            Dim line As String = CommandLine.Prompt(If(String.IsNullOrEmpty(options.MessageForAdding), vbLf & "Select objects: ", options.MessageForAdding))
            If line Is Nothing OrElse line.Trim.Length = 0 Then Return New PromptSelectionResult(PromptStatus.Cancel, Nothing)
            Dim ids As List(Of ObjectId) = If(line.Trim.Equals("ALL", StringComparison.OrdinalIgnoreCase), Candidates(filter).ToList, ByHandles(line, filter))
            CommandLine.Write(vbLf & ids.Count & " found")
            Return Result(ids)
        End Function
        Public Function SelectImplied() As PromptSelectionResult
            Return Result(pImplied.Where(Function(id) id.IsValid AndAlso Not id.IsErased))
        End Function
        Public Sub SetImpliedSelection(selectedObjects As ObjectId())
            pImplied = If(selectedObjects, New ObjectId() {}).ToList
        End Sub
        Public Sub SetImpliedSelection(selectionSet As SelectionSet)
            pImplied = If(selectionSet Is Nothing, New List(Of ObjectId), selectionSet.GetObjectIds.ToList)
        End Sub
    End Class
End Namespace
