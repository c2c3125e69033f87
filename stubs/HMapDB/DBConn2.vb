' Replaces the maker's TORTERIO.HMap.HMapDB.DBConn2 (library HMapDB): the members that
' src/DBConn.vb calls. One connection per access type, held Shared: 1 = Oracle, handed on to
' MySqlConnector (the MariaDB stand-in), 2 = OLE DB, 3 = MS-SQL.
Imports System.Data.Common

Namespace TORTERIO.HMap.HMapDB
    Public Class DBConn2
        ' The connections of the current login; Nothing when there is none.
        Public Shared DBConnOraOBJ As DbConnection = Nothing
        Public Shared DbConnOleOBJ As OleDb.OleDbConnection = Nothing
        Public Shared DBConnMsSqlOBJ As SqlClient.SqlConnection = Nothing
        ' The connection strings as configured, with the %USER% and %PWD% placeholders.
        Public Shared DbConnOraStr As String = ""
        Public Shared DBConnOleStr As String = ""
        Public Shared DBConnMsSqlStr As String = ""

        ' Opens a new connection with the expanded string; keeps it and the configured string
        ' when it opened and returns Nothing, else returns the exception.
        Public Shared Function testConnORA(ByVal ConnStr As String, ByVal FullConnStr As String) As Exception
            Return testConn(1, ConnStr, FullConnStr)
        End Function

        Public Shared Function testConnOLE(ByVal ConnStr As String, ByVal FullConnStr As String) As Exception
            Return testConn(2, ConnStr, FullConnStr)
        End Function

        Public Shared Function testConnMSSQL(ByVal ConnStr As String, ByVal FullConnStr As String) As Exception
            Return testConn(3, ConnStr, FullConnStr)
        End Function

        Private Shared Function testConn(ByVal DbConnType As Integer, ByVal ConnStr As String, ByVal FullConnStr As String) As Exception
            closeConn(DbConnType, True)
            Dim Conn As DbConnection = Nothing
            Try
                Select Case DbConnType
                    Case 1
                        ' unicode=true is a key of Oracle's client only; MySqlConnector rejects it.
                        Dim csb As New DbConnectionStringBuilder()
                        csb.ConnectionString = FullConnStr
                        csb.Remove("unicode")
                        Conn = New MySqlConnector.MySqlConnection(csb.ConnectionString)
                    Case 2
                        ' Mono's OleDbConnection throws from its constructor and again from its
                        ' finalizer, which ends the process; so it is not made there.
                        If Type.GetType("Mono.Runtime") IsNot Nothing Then Return New PlatformNotSupportedException("OleDb is not implemented (Mono).")
                        Conn = New OleDb.OleDbConnection(FullConnStr)
                    Case Else
                        Conn = New SqlClient.SqlConnection(FullConnStr)
                End Select
                Conn.Open()
            Catch ex As Exception
                If Conn IsNot Nothing Then Conn.Dispose()
                Return ex
            End Try
            setConn(DbConnType, Conn, ConnStr)
            Return Nothing
        End Function

        ' Opens the kept connection of the type again if it is closed; False when there is none
        ' or it does not open.
        Public Shared Function openDbConn(ByVal DbConnType As Integer) As Boolean
            Try
                Return getOpenConn(DbConnType) IsNot Nothing
            Catch ex As Exception
                Return False
            End Try
        End Function

        ' Closes the connections. They are kept for reopening while a login is active, unless
        ' doDispose; otherwise they are disposed and forgotten.
        Public Shared Sub closeDbConn(ByVal doDispose As Boolean, ByVal loginActive As Boolean)
            For DbConnType As Integer = 1 To 3
                closeConn(DbConnType, doDispose OrElse Not loginActive)
            Next
        End Sub

        Public Shared Function executeCommand(ByVal DbConnType As Integer, ByVal SqlStr As String, ByVal closeConnAfter As Boolean) As Boolean
            Dim Conn As DbConnection = getOpenConn(DbConnType)
            Using Cmd As DbCommand = Conn.CreateCommand()
                Cmd.CommandText = SqlStr
                Cmd.ExecuteNonQuery()
            End Using
            If closeConnAfter Then Conn.Close()
            Return True
        End Function

        Public Shared Function getDataFromDB(ByVal DbConnType As Integer, ByVal SqlStr As String) As DataTable
            Dim Conn As DbConnection = getOpenConn(DbConnType)
            Dim Table As New DataTable()
            Using Cmd As DbCommand = Conn.CreateCommand()
                Cmd.CommandText = SqlStr
                Dim Adapter As DbDataAdapter
                Select Case DbConnType
                    Case 1
                        Adapter = New MySqlConnector.MySqlDataAdapter(DirectCast(Cmd, MySqlConnector.MySqlCommand))
                    Case 2
                        Adapter = New OleDb.OleDbDataAdapter(DirectCast(Cmd, OleDb.OleDbCommand))
                    Case Else
                        Adapter = New SqlClient.SqlDataAdapter(DirectCast(Cmd, SqlClient.SqlCommand))
                End Select
                Using Adapter
                    Adapter.Fill(Table)
                End Using
            End Using
            Return Table
        End Function

        ' The caller reads and closes the reader.
        Public Shared Function getDataReaderFromDB(ByVal DbConnType As Integer, ByVal SqlStr As String) As DbDataReader
            Dim Cmd As DbCommand = getOpenConn(DbConnType).CreateCommand()
            Cmd.CommandText = SqlStr
            Return Cmd.ExecuteReader()
        End Function

        ' The kept connection of the type, Nothing when there is none.
        Private Shared Function getConn(ByVal DbConnType As Integer) As DbConnection
            Select Case DbConnType
                Case 1
                    Return DBConnOraOBJ
                Case 2
                    Return DbConnOleOBJ
                Case Else
                    Return DBConnMsSqlOBJ
            End Select
        End Function

        ' The kept connection of the type, opened if closed; throws when there is none.
        Private Shared Function getOpenConn(ByVal DbConnType As Integer) As DbConnection
            Dim Conn As DbConnection = getConn(DbConnType)
            If Conn Is Nothing Then Throw New InvalidOperationException("Keine Verbindung zur Datenbank, bitte vorher einloggen")
            If Conn.State <> ConnectionState.Open Then Conn.Open()
            Return Conn
        End Function

        Private Shared Sub closeConn(ByVal DbConnType As Integer, ByVal doDispose As Boolean)
            Dim Conn As DbConnection = getConn(DbConnType)
            If Conn Is Nothing Then Exit Sub
            Conn.Close()
            If doDispose Then
                Conn.Dispose()
                setConn(DbConnType, Nothing, "")
            End If
        End Sub

        ' Keeps the connection of the type and its configured string.
        Private Shared Sub setConn(ByVal DbConnType As Integer, ByVal Conn As DbConnection, ByVal ConnStr As String)
            Select Case DbConnType
                Case 1
                    DBConnOraOBJ = Conn
                    DbConnOraStr = ConnStr
                Case 2
                    DbConnOleOBJ = DirectCast(Conn, OleDb.OleDbConnection)
                    DBConnOleStr = ConnStr
                Case Else
                    DBConnMsSqlOBJ = DirectCast(Conn, SqlClient.SqlConnection)
                    DBConnMsSqlStr = ConnStr
            End Select
        End Sub
    End Class
End Namespace
