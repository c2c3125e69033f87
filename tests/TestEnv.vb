Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices

''' <summary>
''' Runs the stand-in host in this process with the plug-in, on copies of the test drawings, and
''' reads the tables of the MariaDB stand-in (started by the README's test command).
''' </summary>
Friend Module TestEnv
    Public Const ConnStr As String = "Server=127.0.0.1;Port=3310;Database=VERKEHRZK;User ID=%USER%;Password=%PWD%"
    Public Const Oracle As String = "Oracle (dotNET Client)"
    Public Const OracleSpatial As String = "Oracle (dotNET Client) + SpatialExport"
    Public ReadOnly DataDir As String = Path.Combine(Path.GetDirectoryName(GetType(TestEnv).Assembly.Location), "data")
    Public ReadOnly WorkDir As String = Path.Combine(Path.GetTempPath(), "hmapverk-tests-" & Process.GetCurrentProcess.Id)

    ''' <summary>
    ''' Resets the settings the jobs read and empties both tables.
    ''' </summary>
    Public Sub Reset()
        Directory.CreateDirectory(Path.Combine(WorkDir, "markings"))
        If Doc() Is Nothing Then Run(Nothing)
        Using New FormDriver
            VerkehrConfig.DirectoryUserVZ = Path.Combine(DataDir, "symbols")
            VerkehrConfig.DirectoryUserBM = Path.Combine(WorkDir, "markings")
            VerkehrConfig.ScaleVZ = 1
            VerkehrConfig.QueryFromDB_convertToGrey = False
            VerkehrConfig.SaveToDB_onlyColor = True
            VerkehrConfig.DeleteFromDB_byEndDate = True
        End Using
        Exec("DELETE FROM T_VERKEHRSYMB")
        Exec("DELETE FROM DARSTELLUNG")
    End Sub

    ''' <summary>
    ''' Answers the login dialog once (or Tries times) with the stand-in's user.
    ''' </summary>
    Public Function LoginDriver(Optional AccessType As String = Oracle, Optional Pwd As String = "hmapverk") As FormDriver
        Dim Driver As New FormDriver
        Driver.Answer("F_VerkDbLogin", FormDriver.Login(AccessType, ConnStr, "hmapverk", Pwd))
        Return Driver
    End Function

    ''' <summary>
    ''' Runs the host on a copy of a test drawing (Nothing: a new one) with the given command
    ''' lines, and returns what it printed.
    ''' </summary>
    Public Function Run(ByVal Drawing As String, ParamArray Lines() As String) As String
        Dim DwgPath As String = Nothing
        If Drawing IsNot Nothing Then
            DwgPath = Path.Combine(WorkDir, Drawing)
            File.Copy(Path.Combine(DataDir, "drawings", Drawing), DwgPath, True)
        End If
        Dim Output As New StringWriter
        AcadStandIn.Host.Run(GetType(HMapVerkDB2Start).Assembly.Location, DwgPath, New StringReader(String.Join(vbLf, Lines) & vbLf), Output)
        Return Output.ToString
    End Function

    ''' <summary>
    ''' Logs in and saves every object of the mast drawing (the view, its group, a grouped colour sign
    ''' and a loose grey sign under mast V00001).
    ''' </summary>
    Public Function SaveMast(Optional AccessType As String = Oracle) As String
        Using Driver = LoginDriver(AccessType)
            Return Run("mast.dwg", "HMAPVERKLOGIN", "HMAPVERKSAVETODB", "ALL")
        End Using
    End Function

    Public Function Doc() As Document
        Return Application.DocumentManager.MdiActiveDocument
    End Function

    ''' <summary>
    ''' The block references in model space of the current drawing: name and attributes by tag.
    ''' </summary>
    Public Function BlockRefs() As List(Of KeyValuePair(Of String, Dictionary(Of String, AttributeReference)))
        Dim Result As New List(Of KeyValuePair(Of String, Dictionary(Of String, AttributeReference)))
        Using TrAct As Transaction = Doc.Database.TransactionManager.StartTransaction
            Dim Bt As BlockTable = DirectCast(TrAct.GetObject(Doc.Database.BlockTableId, OpenMode.ForRead), BlockTable)
            For Each Id As ObjectId In DirectCast(TrAct.GetObject(Bt(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
                Dim BlRef = TryCast(TrAct.GetObject(Id, OpenMode.ForRead), BlockReference)
                If BlRef Is Nothing Then Continue For
                Dim Atts As New Dictionary(Of String, AttributeReference)
                For Each AttId As ObjectId In BlRef.AttributeCollection
                    Dim Att = DirectCast(TrAct.GetObject(AttId, OpenMode.ForRead), AttributeReference)
                    Atts(Att.Tag.ToUpper) = Att
                Next
                Result.Add(New KeyValuePair(Of String, Dictionary(Of String, AttributeReference))(BlRef.Name, Atts))
            Next
        End Using
        Return Result
    End Function

    Private Function Connect() As MySqlConnector.MySqlConnection
        Dim Conn As New MySqlConnector.MySqlConnection(ConnStr.Replace("%USER%", "hmapverk").Replace("%PWD%", "hmapverk"))
        Conn.Open()
        Return Conn
    End Function

    Public Sub Exec(ByVal Sql As String)
        Using Conn = Connect(), Cmd = Conn.CreateCommand
            Cmd.CommandText = Sql
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The first column of a query's rows, as texts joined by "|".
    ''' </summary>
    Public Function Column(ByVal Sql As String) As String
        Dim Result As New List(Of String)
        Using Conn = Connect(), Cmd = Conn.CreateCommand
            Cmd.CommandText = Sql
            Using Reader = Cmd.ExecuteReader
                While Reader.Read
                    Result.Add(If(Reader.IsDBNull(0), "NULL", Convert.ToString(Reader.GetValue(0), Globalization.CultureInfo.InvariantCulture)))
                End While
            End Using
        End Using
        Return String.Join("|", Result)
    End Function
End Module
