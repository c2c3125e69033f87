' Stand-in for AutoCAD's program itself: the command line that loads a plug-in and runs its commands - not AutoCAD.
'
' Host.Run(plugin, drawing, input, output):
'   - opens the drawing (stand-in text format) or, without one, a new drawing as the active document (in-process,
'     with no drawing named and a document already active, that document is used);
'   - loads the plug-in assembly, creates and initializes its IExtensionApplication classes;
'   - reads command lines from input: the plug-in's <CommandMethod> commands (a leading _ . or - is ignored), and
'     the built-ins REGEN, SAVEAS <file>, SELECT (the chosen objects become the pickfirst selection) and QUIT
'     (or the end of input). Text after a command name on its line is the answer to the command's first prompt.
'     Prompts take the following lines (see EditorInput.vb). Strings sent with SendStringToExecute are run when
'     the command ends; then the editor raises EnteringQuiescentState;
'   - at the end calls Terminate of the extension applications. The document stays the active one.
Imports System.IO
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime

Namespace AcadStandIn

    ''' <summary>The command line's input and output, shared by the editor's prompts and messages.</summary>
    Friend NotInheritable Class CommandLine
        Friend Shared Input As TextReader
        Friend Shared Output As TextWriter = Console.Out
        Friend Shared ReadOnly Pending As New List(Of String)
        Friend Shared ReadOnly AfterCommand As New List(Of String)
        Friend Shared CurrentFlags As CommandFlags

        Friend Shared Function ReadLine() As String
            If Pending.Count > 0 Then
                Dim s As String = Pending(0)
                Pending.RemoveAt(0)
                Return s
            End If
            If Input Is Nothing Then Return Nothing
            Return Input.ReadLine()
        End Function
        ''' <summary>Prints the message, takes the next line and echoes it.</summary>
        Friend Shared Function Prompt(message As String) As String
            Write(If(message, ""))
            Dim line As String = ReadLine()
            Output.WriteLine(If(line, ""))
            Output.Flush()
            Return line
        End Function
        Friend Shared Sub Write(text As String)
            Output.Write(If(text, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, Output.NewLine))
            Output.Flush()
        End Sub
        Friend Shared Sub QueueAfterCommand(text As String)
            For Each l As String In text.Replace(ChrW(27), "").Replace("^C", "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(vbLf(0))
                If l.Trim.Length > 0 Then AfterCommand.Add(l.Trim)
            Next
        End Sub
    End Class

    ''' <summary>What Application.AcadApplication returns: only the view window (ZoomWindow) is kept.</summary>
    Public Class AcadApplicationStandIn
        Friend Shared ReadOnly Instance As New AcadApplicationStandIn
        ''' <summary>Corners of the last ZoomWindow (Nothing before the first).</summary>
        Public Shared ReadOnly Property LastZoomLowerLeft As Double()
        Public Shared ReadOnly Property LastZoomUpperRight As Double()
        Public Sub ZoomWindow(LowerLeft As Object, UpperRight As Object)
            _LastZoomLowerLeft = CType(LowerLeft, Double())
            _LastZoomUpperRight = CType(UpperRight, Double())
            CommandLine.Write(vbLf & "Zoom window: " & Coords(_LastZoomLowerLeft) & " - " & Coords(_LastZoomUpperRight) & vbLf)
        End Sub
        Private Shared Function Coords(a As Double()) As String
            Return "(" & String.Join(",", a.Select(Function(d) d.ToString("R", Globalization.CultureInfo.InvariantCulture))) & ")"
        End Function
    End Class

    Public NotInheritable Class Host
        Private Class CommandEntry
            Public Method As MethodInfo
            Public Flags As CommandFlags
        End Class

        Public Shared Function Run(pluginPath As String, drawingPath As String, input As TextReader, output As TextWriter) As Integer
            CommandLine.Input = input
            CommandLine.Output = output
            CommandLine.Pending.Clear()
            CommandLine.AfterCommand.Clear()
            Dim docs As DocumentCollection = Core.Application.DocumentManager
            Dim doc As Document
            Try
                If Not String.IsNullOrEmpty(drawingPath) Then
                    doc = docs.Open(drawingPath)
                ElseIf docs.MdiActiveDocument IsNot Nothing Then
                    doc = docs.MdiActiveDocument
                Else
                    doc = docs.Add("")
                End If
            Catch ex As System.Exception
                output.WriteLine("Cannot open drawing '" & drawingPath & "': " & ex.Message)
                Return 1
            End Try

            Dim asm As Assembly
            Try
                asm = Assembly.LoadFrom(pluginPath)
            Catch ex As System.Exception
                output.WriteLine("Cannot load plug-in '" & pluginPath & "': " & ex.Message)
                Return 1
            End Try
            Dim types As Type()
            Try
                types = asm.GetTypes
            Catch ex As ReflectionTypeLoadException
                types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray
            End Try
            ' Mono's settings provider saves a setting still at its default as an empty value; every
            ' setting of the plug-in is assigned its own value once so that a Save writes the real values.
            For Each t As Type In types.Where(Function(x) GetType(System.Configuration.ApplicationSettingsBase).IsAssignableFrom(x) AndAlso Not x.IsAbstract)
                Dim settingsProp As PropertyInfo = t.GetProperty("Default", BindingFlags.Public Or BindingFlags.Static)
                If settingsProp Is Nothing Then Continue For
                Dim settings As System.Configuration.ApplicationSettingsBase = CType(settingsProp.GetValue(Nothing), System.Configuration.ApplicationSettingsBase)
                For Each p As System.Configuration.SettingsProperty In settings.Properties
                    settings(p.Name) = settings(p.Name)
                Next
            Next
            Dim apps As New List(Of IExtensionApplication)
            Dim appAttr As ExtensionApplicationAttribute = asm.GetCustomAttributes(GetType(ExtensionApplicationAttribute), False).Cast(Of ExtensionApplicationAttribute).FirstOrDefault
            For Each t As Type In If(appAttr Is Nothing, types, {appAttr.Type})
                If GetType(IExtensionApplication).IsAssignableFrom(t) AndAlso Not t.IsAbstract AndAlso Not t.IsInterface Then
                    Dim app As IExtensionApplication = CType(Activator.CreateInstance(t), IExtensionApplication)
                    Try
                        app.Initialize()
                    Catch ex As System.Exception
                        CommandLine.Write(vbLf & "Initialize of " & t.FullName & " failed: " & ex.ToString & vbLf)
                    End Try
                    apps.Add(app)
                End If
            Next
            Dim commands As New Dictionary(Of String, CommandEntry)(StringComparer.OrdinalIgnoreCase)
            Dim classAttrs As Type() = asm.GetCustomAttributes(GetType(CommandClassAttribute), False).Cast(Of CommandClassAttribute).Select(Function(a) a.Type).ToArray
            For Each t As Type In If(classAttrs.Length > 0, classAttrs, types)
                For Each m As MethodInfo In t.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
                    For Each a As CommandMethodAttribute In m.GetCustomAttributes(GetType(CommandMethodAttribute), False)
                        commands(a.GlobalName) = New CommandEntry With {.Method = m, .Flags = a.Flags}
                    Next
                Next
            Next

            Dim instances As New Dictionary(Of Type, Object)
            While True
                CommandLine.Write(vbLf & "Command: ")
                Dim line As String = CommandLine.ReadLine()
                If line Is Nothing Then
                    output.WriteLine()
                    Exit While
                End If
                output.WriteLine(line)
                line = line.Trim
                If line.Length = 0 Then Continue While
                Dim cut As Integer = line.IndexOfAny(New Char() {" "c, vbTab(0)})
                Dim name As String = If(cut < 0, line, line.Substring(0, cut)).TrimStart("_"c, "."c, "-"c).ToUpperInvariant
                If cut >= 0 AndAlso line.Substring(cut).Trim.Length > 0 Then CommandLine.Pending.Insert(0, line.Substring(cut).Trim)
                If name = "QUIT" OrElse name = "EXIT" Then Exit While
                Try
                    Select Case name
                        Case "REGEN"
                            doc.Editor.Regen()
                            CommandLine.Write("Regenerating model.")
                        Case "SAVEAS"
                            Dim file As String = CommandLine.Prompt("File name: ")
                            If Not String.IsNullOrEmpty(file) Then
                                doc.Database.SaveAs(file, DwgVersion.Current)
                                doc.Name = Path.GetFileName(file)
                            End If
                        Case "SELECT"
                            CommandLine.CurrentFlags = CommandFlags.Modal
                            Dim r As PromptSelectionResult = doc.Editor.GetSelection()
                            If r.Status = PromptStatus.OK Then doc.Editor.SetImpliedSelection(r.Value)
                        Case Else
                            Dim c As CommandEntry = Nothing
                            If Not commands.TryGetValue(name, c) Then
                                CommandLine.Write("Unknown command """ & name & """.")
                            Else
                                Dim target As Object = Nothing
                                If Not c.Method.IsStatic AndAlso Not instances.TryGetValue(c.Method.DeclaringType, target) Then
                                    target = Activator.CreateInstance(c.Method.DeclaringType, True)
                                    instances(c.Method.DeclaringType) = target
                                End If
                                CommandLine.CurrentFlags = c.Flags
                                Try
                                    c.Method.Invoke(target, Nothing)
                                Catch ex As TargetInvocationException
                                    Throw ex.InnerException
                                Finally
                                    CommandLine.CurrentFlags = CommandFlags.Modal
                                End Try
                            End If
                    End Select
                Catch ex As System.Exception
                    CommandLine.Write(vbLf & "Unhandled exception in command " & name & ": " & ex.ToString & vbLf)
                End Try
                CommandLine.Pending.InsertRange(0, CommandLine.AfterCommand)
                CommandLine.AfterCommand.Clear()
                doc.Editor.RaiseEnteringQuiescentState()
            End While

            For Each app As IExtensionApplication In apps
                Try
                    app.Terminate()
                Catch ex As System.Exception
                    CommandLine.Write(vbLf & "Terminate of " & app.GetType.FullName & " failed: " & ex.ToString & vbLf)
                End Try
            Next
            output.WriteLine()
            output.Flush()
            Return 0
        End Function
    End Class
End Namespace
