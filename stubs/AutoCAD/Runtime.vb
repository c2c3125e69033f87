' Stand-in for AutoCAD's Autodesk.AutoCAD.Runtime (command attributes, extension applications, errors) - not the real library.

Namespace Autodesk.AutoCAD.Runtime

    <Flags>
    Public Enum CommandFlags
        Modal = 0
        Transparent = 1
        UsePickSet = 2
        Redraw = 4
        NoMultiple = 16
        Session = &H200000
    End Enum

    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String
        ''' <summary>
        ''' No constructor in this stub sets Flags, so it is always Modal (0); AutoCAD's attribute
        ''' also has constructors that take command flags.
        ''' </summary>
        Public ReadOnly Property Flags As CommandFlags
        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Assembly, AllowMultiple:=True)>
    Public Class CommandClassAttribute
        Inherits Attribute
        Public ReadOnly Property Type As Type
        Public Sub New(type As Type)
            Me.Type = type
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Assembly)>
    Public Class ExtensionApplicationAttribute
        Inherits Attribute
        Public ReadOnly Property Type As Type
        Public Sub New(type As Type)
            Me.Type = type
        End Sub
    End Class

    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    ''' <summary>
    ''' Only twelve statuses exist in this stub; AutoCAD's ErrorStatus has hundreds more.
    ''' </summary>
    Public Enum ErrorStatus
        OK = 0
        InvalidInput = 3
        KeyNotFound = 52
        DuplicateRecordName = 81
        NullObjectId = 5
        WasErased = 84
        NotOpenForWrite = 71
        InvalidExtents = 106
        FileNotFound = 130
        NoDatabase = 98
        RegisteredApplicationIdNotFound = 228
        NotApplicable = 17
    End Enum

    ''' <summary>AutoCAD's exception: Message is the error status name as AutoCAD prints it (e.g. "eKeyNotFound").</summary>
    Public Class Exception
        Inherits System.Exception
        Public ReadOnly Property ErrorStatus As ErrorStatus
        Public Sub New(status As ErrorStatus)
            MyBase.New(StatusText(status))
            ErrorStatus = status
        End Sub
        Public Sub New(status As ErrorStatus, message As String)
            MyBase.New(StatusText(status) & If(String.IsNullOrEmpty(message), "", " (" & message & ")"))
            ErrorStatus = status
        End Sub
        Private Shared Function StatusText(s As ErrorStatus) As String
            If s = ErrorStatus.RegisteredApplicationIdNotFound Then Return "eRegAppIdNotFound"
            Return "e" & s.ToString
        End Function
    End Class

    ''' <summary>Runtime class of a database object: AutoCAD class name and DXF name.</summary>
    Public Class RXClass
        Public ReadOnly Property Name As String
        Public ReadOnly Property DxfName As String
        Friend Sub New(name As String, dxfName As String)
            Me.Name = name : Me.DxfName = dxfName
        End Sub
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class
End Namespace
