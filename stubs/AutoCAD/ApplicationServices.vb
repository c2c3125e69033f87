' Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices (application, documents) - not the real library.
Imports Autodesk.AutoCAD.DatabaseServices
Imports AcadStandIn

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Class DocumentLock
        Implements IDisposable
        Private ReadOnly kDoc As Document
        Private kDone As Boolean
        Friend Sub New(doc As Document)
            ' Locking only raises LockCount in this stub; AutoCAD really locks the document, and
            ' code outside the command context must do that before changing the drawing.
            kDoc = doc : doc.LockCount += 1
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            If kDone Then Return
            kDone = True : kDoc.LockCount -= 1
        End Sub
    End Class

    Public Class Document
        Private ReadOnly pDb As Database
        Private ReadOnly pEditor As EditorInput.Editor
        Private pName As String
        Friend LockCount As Integer
        Friend Sub New(db As Database, name As String)
            pDb = db : pName = name
            pEditor = New EditorInput.Editor(Me)
        End Sub
        Public ReadOnly Property Database As Database
            Get
                Return pDb
            End Get
        End Property
        Public ReadOnly Property Editor As EditorInput.Editor
            Get
                Return pEditor
            End Get
        End Property
        Public ReadOnly Property TransactionManager As DatabaseServices.TransactionManager
            Get
                Return pDb.TransactionManager
            End Get
        End Property
        Public Property Name As String
            Get
                Return pName
            End Get
            Friend Set(value As String)
                pName = value
            End Set
        End Property
        Public Function LockDocument() As DocumentLock
            Return New DocumentLock(Me)
        End Function
        ''' <summary>Queues the text as command line input, taken when the running command has ended.</summary>
        Public Sub SendStringToExecute(command As String, activate As Boolean, wrapUpInactiveDoc As Boolean, echoCommand As Boolean)
            ' The activate, wrapUpInactiveDoc and echoCommand arguments are ignored here; in
            ' AutoCAD they pick the target document and whether the text is echoed.
            CommandLine.QueueAfterCommand(command)
        End Sub
    End Class

    Public Class DocumentCollection
        Implements IEnumerable
        Private ReadOnly docs As New List(Of Document)
        Private pActive As Document
        Private pCount As Integer
        Public Property MdiActiveDocument As Document
            Get
                Return pActive
            End Get
            Set(value As Document)
                pActive = value
            End Set
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return docs.GetEnumerator
        End Function
        ''' <summary>Opens a drawing file (the stand-in's text format) and makes it the active document.</summary>
        Public Function Open(fileName As String) As Document
            Return Open(fileName, False)
        End Function
        Public Function Open(fileName As String, forReadOnly As Boolean) As Document
            ' forReadOnly is ignored, so an opened drawing is always writable here, unlike in
            ' AutoCAD.
            Dim db As New Database(False, False)
            db.ReadDwgFile(fileName, System.IO.FileShare.Read, True, "")
            Return Activate(New Document(db, System.IO.Path.GetFileName(fileName)))
        End Function
        ''' <summary>A new drawing (the template name is not used) as the active document.</summary>
        Public Function Add(templateFileName As String) As Document
            pCount += 1
            Return Activate(New Document(New Database(True, False), "Drawing" & pCount & ".dwg"))
        End Function
        Private Function Activate(d As Document) As Document
            docs.Add(d)
            pActive = d
            Return d
        End Function
    End Class

    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return Core.Application.DocumentManager
            End Get
        End Property
        ''' <summary>The application's COM-like object; its class declares ZoomWindow.</summary>
        Public Shared ReadOnly Property AcadApplication As Object
            Get
                Return AcadApplicationStandIn.Instance
            End Get
        End Property
        ''' <summary>AutoCAD shows an alert box; the stand-in prints the message on its command line.</summary>
        Public Shared Sub ShowAlertDialog(message As String)
            CommandLine.Write(vbLf & "** " & message & " **" & vbLf)
        End Sub
        Public Shared ReadOnly Property MainWindow As Windows.Window
            Get
                Return Windows.Window.Main
            End Get
        End Property
        Public Shared Function ShowModalDialog(formToShow As System.Windows.Forms.Form) As System.Windows.Forms.DialogResult
            ' The dialog gets no owner window in this stub; AutoCAD shows it parented to its main
            ' window.
            Return formToShow.ShowDialog()
        End Function
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Windows
    ''' <summary>The application window (nothing is shown).</summary>
    Public Class Window
        Friend Shared ReadOnly Main As New Window
        ''' <summary>
        ''' Empty here; in AutoCAD it moves the keyboard focus to the main window.
        ''' </summary>
        Public Sub Focus()
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core
    Public NotInheritable Class Application
        Private Shared ReadOnly pDocs As New DocumentCollection
        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return pDocs
            End Get
        End Property
    End Class
End Namespace
