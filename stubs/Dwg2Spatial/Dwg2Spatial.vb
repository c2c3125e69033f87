' Replaces the maker's spatial-export library TORTERIO.TORTERIO_Dwg2Spatial, written from its
' callers in src/DBConn.vb: the display geometry of drawing objects goes to VERKEHRZK.DARSTELLUNG
' (INTID, KOMMENTAR, ELAKID, GEOMETRIE), one row an element, through MySqlConnector against the
' server stand-in. The geometry is the object's extents as a WKT polygon.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace TORTERIO.TORTERIO_Dwg2Spatial

    ''' <summary>
    ''' One element to export: the object's ID, its drawing object, whether its rows are only
    ''' removed, and further values by column name (ELAKID).
    ''' </summary>
    Public Class TORTERIODarstElement
        Public ReadOnly ID As String
        Public ReadOnly ObjID As ObjectId
        Public ReadOnly isDelete As Boolean
        Public ReadOnly Values As Specialized.NameValueCollection

        Public Sub New(ByVal ID As String, ByVal ObjID As ObjectId, ByVal isDelete As Boolean, ByVal Values As Specialized.NameValueCollection)
            Me.ID = ID
            Me.ObjID = ObjID
            Me.isDelete = isDelete
            Me.Values = Values
        End Sub
    End Class

    Public Class cMain

        ''' <summary>
        ''' Opens the spatial server with the given (already expanded) connection string.
        ''' </summary>
        Public Shared Function testConndata(ByVal ConnStr As String, ByVal User As String, ByVal Pwd As String) As Boolean
            Using Conn = openConn(ConnStr, User, Pwd)
                Return Conn.State = ConnectionState.Open
            End Using
        End Function

        Public Shared Sub SaveElements2DB(ByVal Elements As List(Of TORTERIODarstElement), ByVal ConnStr As String, ByVal User As String, ByVal Pwd As String, ByVal deleteExisting As Boolean)
            SaveElements2DB(Elements, ConnStr, User, Pwd, deleteExisting, "")
        End Sub

        ''' <summary>
        ''' With deleteExisting, the old rows of every ID go first; a delete element only removes
        ''' them, every other element then writes one row with its comment.
        ''' </summary>
        Public Shared Sub SaveElements2DB(ByVal Elements As List(Of TORTERIODarstElement), ByVal ConnStr As String, ByVal User As String, ByVal Pwd As String, ByVal deleteExisting As Boolean, ByVal CommentStr As String)
            Using Conn = openConn(ConnStr, User, Pwd)
                For Each DelID As String In Elements.Where(Function(e) deleteExisting OrElse e.isDelete).Select(Function(e) e.ID).Distinct
                    Using Cmd = Conn.CreateCommand
                        Cmd.CommandText = "DELETE FROM VERKEHRZK.DARSTELLUNG WHERE INTID = @id"
                        Cmd.Parameters.AddWithValue("@id", DelID)
                        Cmd.ExecuteNonQuery()
                    End Using
                Next
                For Each Ele In Elements.Where(Function(e) Not e.isDelete)
                    Using Cmd = Conn.CreateCommand
                        Cmd.CommandText = "INSERT INTO VERKEHRZK.DARSTELLUNG (INTID, KOMMENTAR, ELAKID, GEOMETRIE) VALUES (@id, @kommentar, @elakid, @geom)"
                        Cmd.Parameters.AddWithValue("@id", Ele.ID)
                        Cmd.Parameters.AddWithValue("@kommentar", CommentStr)
                        Cmd.Parameters.AddWithValue("@elakid", If(Ele.Values Is Nothing, "", Ele.Values("ELAKID")))
                        Cmd.Parameters.AddWithValue("@geom", getGeometryWKT(Ele.ObjID))
                        Cmd.ExecuteNonQuery()
                    End Using
                Next
            End Using
        End Sub

        Private Shared Function openConn(ByVal ConnStr As String, ByVal User As String, ByVal Pwd As String) As MySqlConnector.MySqlConnection
            Dim csb As New Common.DbConnectionStringBuilder()
            csb.ConnectionString = ConnStr.Replace("%USER%", User).Replace("%PWD%", Pwd)
            ' unicode=true is a key of Oracle's client only.
            csb.Remove("unicode")
            Dim Conn As New MySqlConnector.MySqlConnection(csb.ConnectionString)
            Conn.Open()
            Return Conn
        End Function

        Private Shared Function getGeometryWKT(ByVal ObjID As ObjectId) As String
            Using TrAct As Transaction = ObjID.Database.TransactionManager.StartTransaction
                Dim Ext As Extents3d = DirectCast(TrAct.GetObject(ObjID, OpenMode.ForRead), Entity).GeometricExtents
                Dim Inv = Globalization.CultureInfo.InvariantCulture
                Dim x1 = Ext.MinPoint.X.ToString(Inv), y1 = Ext.MinPoint.Y.ToString(Inv)
                Dim x2 = Ext.MaxPoint.X.ToString(Inv), y2 = Ext.MaxPoint.Y.ToString(Inv)
                Return "POLYGON((" & x1 & " " & y1 & ", " & x2 & " " & y1 & ", " & x2 & " " & y2 & ", " & x1 & " " & y2 & ", " & x1 & " " & y1 & "))"
            End Using
        End Function
    End Class
End Namespace
