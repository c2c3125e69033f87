<Collection("host")>
Public Class SaveTests
    <Fact>
    Public Sub SaveGivesNewIDsThroughTheHierarchy()
        Reset()
        Dim Out As String
        Using Driver = LoginDriver()
            Out = Run("mast.dwg", "HMAPVERKLOGIN", "HMAPVERKSAVETODB", "ALL")
            Out &= "CS=" & VerkehrConfig.DBConn_ConnectionString & " U=" & VerkehrConfig.DBConn_UserName & " LA=" & DBConn.LoginActive & " MSGS:" & String.Join("//", Driver.Messages) & " pending " & Driver.Pending("F_VerkDbLogin")
        End Using
        File.WriteAllText("/tmp/out.txt", Out)
        Assert.Equal("x", Out)
    End Sub
End Class
