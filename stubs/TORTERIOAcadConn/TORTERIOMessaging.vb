' Replacement for the maker's messaging library (TORTERIO.TORTERIOTools.TORTERIOMessaging), written from its callers.
' A message, its source and the exception's text are written to the command line of the current
' document (to the console when there is no document).
Imports Autodesk.AutoCAD.ApplicationServices
Imports System.Runtime.CompilerServices

Namespace TORTERIO.TORTERIOTools

    Public Module TORTERIOMessaging

        ''' <summary>Kind of a message; it decides the label in front of the text.</summary>
        Public Enum MsgTypes
            All
            W
            Err
            Fehler
        End Enum

        ''' <summary>
        ''' Reports Msg from Source, with the exception's text when there is one. AsAlert also shows
        ''' the text in an alert box; Extra, when given, is appended as a further line.
        ''' </summary>
        Public Sub MessageAdd(ByVal Msg As String, ByVal Source As String, _
                              Optional ByVal ex As Exception = Nothing, _
                              Optional ByVal MsgType As MsgTypes = MsgTypes.Err, _
                              Optional ByVal AsAlert As Boolean = False, _
                              Optional ByVal Extra As Object = Nothing)
            Dim Text As String = Label(MsgType) & Msg
            If Source IsNot Nothing AndAlso Source.Length > 0 Then Text &= " [" & Source & "]"
            If ex IsNot Nothing Then Text &= vbLf & "  " & ex.GetType.Name & ": " & ex.Message
            If Extra IsNot Nothing Then Text &= vbLf & "  " & Extra.ToString

            Dim Doc As Document = Application.DocumentManager.MdiActiveDocument
            If Doc IsNot Nothing Then
                Doc.Editor.WriteMessage(vbLf & Text & vbLf)
            Else
                Console.Out.WriteLine(Text)
            End If
            If AsAlert Then Application.ShowAlertDialog(Text)
        End Sub

        ''' <summary>
        ''' Like MessageAdd, with the calling method (Namespace.Class.Method) as the source.
        ''' </summary>
        <MethodImpl(MethodImplOptions.NoInlining)>
        Public Sub MessageAdd2(ByVal Msg As String, ByVal ex As Exception, _
                               Optional ByVal MsgType As MsgTypes = MsgTypes.Err)
            Dim Caller As Reflection.MethodBase = New Diagnostics.StackFrame(1).GetMethod()
            Dim Source As String = ""
            If Caller IsNot Nothing Then Source = Caller.DeclaringType.FullName & "." & Caller.Name
            MessageAdd(Msg, Source, ex, MsgType)
        End Sub

        Private Function Label(ByVal MsgType As MsgTypes) As String
            Select Case MsgType
                Case MsgTypes.W
                    Return "Warnung: "
                Case MsgTypes.Err, MsgTypes.Fehler
                    Return "Fehler: "
                Case Else
                    Return ""
            End Select
        End Function

    End Module

End Namespace
