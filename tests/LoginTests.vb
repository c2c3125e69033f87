''' <summary>
''' J1 log in (dialog checks, up to four tries) and J2 log out, through the start's commands.
''' </summary>
<Collection("host")>
Public Class LoginTests
    <Fact>
    Public Sub LoginOpensTheConnectionAndLogoutClosesIt()
        Reset()
        Using Driver = LoginDriver()
            ' Connected, saving asks for objects; the empty answer cancels.
            Assert.Contains("Keine Verkehrszeichen/Bodenmarkierungen gewählt", Run(Nothing, "HMAPVERKLOGIN", "HMAPVERKSAVETODB", ""))
        End Using
        Using Driver = LoginDriver()
            Assert.Contains("Datenbank nicht verbunden", Run(Nothing, "HMAPVERKLOGIN", "HMAPVERKLOGOUT", "HMAPVERKSAVETODB"))
        End Using
    End Sub

    <Fact>
    Public Sub EmptyUserNameEndsTheLoginAtOnce()
        Reset()
        Using Driver As New FormDriver
            Driver.Answer("F_VerkDbLogin", FormDriver.Login(Oracle, ConnStr, "", "hmapverk"), FormDriver.Login(Oracle, ConnStr, "", "hmapverk"))
            Run(Nothing, "HMAPVERKLOGIN")
            Assert.StartsWith("Kein Username angegeben", Driver.Messages.Single)
            Assert.Equal(1, Driver.Pending("F_VerkDbLogin"))
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordIsTriedFourTimes()
        Reset()
        Using Driver As New FormDriver
            For i As Integer = 1 To 5
                Driver.Answer("F_VerkDbLogin", FormDriver.Login(Oracle, ConnStr, "hmapverk", "wrong"))
            Next
            Run(Nothing, "HMAPVERKLOGIN")
            Assert.Equal(4, Driver.Messages.Where(Function(m) m = "Login zu VerkehrDB fehlerhaft, Abbruch").Count)
            Assert.Equal(1, Driver.Pending("F_VerkDbLogin"))
        End Using
        Assert.False(DBConn.LoginActive)
    End Sub
End Class
