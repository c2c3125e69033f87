' Replacement for the maker's AutoCAD helper library (TORTERIO.TORTERIOAcadConn, module TORTERIOAcConn), written from its callers.
' Access to the current document and its command line.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput

Namespace TORTERIO.TORTERIOAcadConn

    Public Module TORTERIOAcConn

        ''' <summary>The current (active) document, Nothing when there is none.</summary>
        Public Function AcadDocument_Current() As Document
            Return Application.DocumentManager.MdiActiveDocument
        End Function

        ''' <summary>The editor (command line) of the current document.</summary>
        Public Function AcadDocEditor_Current() As Editor
            Return AcadDocument_Current().Editor
        End Function

        ''' <summary>
        ''' Writes Msg: on the command line (ToCommandLine), in an alert box (AsAlert), and then
        ''' shows the command prompt again (PostPrompt).
        ''' </summary>
        Public Sub AcSendMessage(ByVal Msg As String, ByVal ToCommandLine As Boolean, ByVal AsAlert As Boolean, Optional ByVal PostPrompt As Boolean = False)
            If ToCommandLine Then AcadDocEditor_Current().WriteMessage(Msg)
            If AsAlert Then Application.ShowAlertDialog(Msg)
            If PostPrompt Then AcSendCommandPrompt()
        End Sub

        ''' <summary>Hands a command string (with its closing newline) to the current document to run.</summary>
        Public Sub AcSendCommand(ByVal Command As String)
            AcadDocument_Current().SendStringToExecute(Command, True, False, False)
        End Sub

        ''' <summary>Shows the command prompt of the current document again.</summary>
        Public Sub AcSendCommandPrompt()
            AcadDocEditor_Current().PostCommandPrompt()
        End Sub

        ''' <summary>Gives the focus to the host's main window (before the user picks in the drawing).</summary>
        Public Sub AcSetFocus()
            Application.MainWindow.Focus()
        End Sub

    End Module

End Namespace
