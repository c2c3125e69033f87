''' <summary>
''' Log in (dialog checks, up to four tries) and log out, through the start's commands.
''' </summary>
<Collection("host")>
Public Class LoginTests
    <Fact>
    Public Sub LoginOpensTheConnectionAndLogoutClosesIt()
        Reset()
        ' The empty answer to the object prompt cancels the save, so the message about no objects
        ' chosen shows that the login left a connection open.
        Using Driver = LoginDriver()
            ' Connected, saving asks for objects; the empty answer cancels.
            Assert.Contains("Keine Verkehrszeichen/Bodenmarkierungen gewählt", Run(Nothing, "HMAPVERKLOGIN", "HMAPVERKSAVETODB", ""))
        End Using
        ' A new driver queues a new login step because the first one was used up. After logout,
        ' the save must report that no database is connected.
        Using Driver = LoginDriver()
            Assert.Contains("Datenbank nicht verbunden", Run(Nothing, "HMAPVERKLOGIN", "HMAPVERKLOGOUT", "HMAPVERKSAVETODB"))
        End Using
    End Sub

    <Fact>
    Public Sub PasswordIsNotStoredAndCancelUndoesEdits()
        Reset()
        Using Driver = LoginDriver()
            ' This first session stores ConnStr as the connection string. The cancelled dialog
            ' below must leave it in place.
            Run(Nothing, "HMAPVERKLOGIN", "HMAPVERKLOGOUT")
        End Using
        Using Driver As New FormDriver
            ' The edit only reaches the text box. Cancel has to discard it, so the stored string
            ' must still equal ConnStr.
            Driver.Answer("F_VerkDbLogin", Sub(f)
                                               FormDriver.Ctl(Of TextBox)(f, "TXT_DBConnection").Text = "edited"
                                               FormDriver.Click(f, "CMD_Cancel")
                                           End Sub)
            Run(Nothing, "HMAPVERKLOGIN")
        End Using
        Assert.Equal(ConnStr, VerkehrConfig.DBConn_ConnectionString)
        ' All user.config files under XDG_DATA_HOME are read as one text. The connection string
        ' must be saved there, but no password setting may be.
        Dim Saved As String = String.Concat(Directory.GetFiles(Environment.GetEnvironmentVariable("XDG_DATA_HOME"), "user.config", SearchOption.AllDirectories).Select(Function(f) File.ReadAllText(f)))
        Assert.Contains(ConnStr, Saved)
        Assert.DoesNotContain("DBConn_UserPWD", Saved)
    End Sub

    <Fact>
    Public Sub EmptyUserNameEndsTheLoginAtOnce()
        Reset()
        Using Driver As New FormDriver
            ' Two steps are queued but only one should be used. A leftover step (Pending = 1)
            ' shows the dialog did not open again after the empty user name.
            Driver.Answer("F_VerkDbLogin", FormDriver.Login(Oracle, ConnStr, "", "hmapverk"), FormDriver.Login(Oracle, ConnStr, "", "hmapverk"))
            Run(Nothing, "HMAPVERKLOGIN")
            ' Single fails unless exactly one message box was recorded.
            Assert.StartsWith("Kein Username angegeben", Driver.Messages.Single)
            Assert.Equal(1, Driver.Pending("F_VerkDbLogin"))
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordIsTriedFourTimes()
        Reset()
        Using Driver As New FormDriver
            For i As Integer = 1 To 5
                ' Five wrong-password steps are queued. Four error boxes and one unused step show
                ' that the dialog opens four times and then gives up.
                Driver.Answer("F_VerkDbLogin", FormDriver.Login(Oracle, ConnStr, "hmapverk", "wrong"))
            Next
            Run(Nothing, "HMAPVERKLOGIN")
            Assert.Equal(4, Driver.Messages.Where(Function(m) m = "Login zu VerkehrDB fehlerhaft, Abbruch").Count)
            Assert.Equal(1, Driver.Pending("F_VerkDbLogin"))
        End Using
        Assert.False(DBConn.LoginActive)
    End Sub
End Class
