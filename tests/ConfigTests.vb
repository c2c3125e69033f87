''' <summary>
''' Settings through the configuration command, with their checks, and reading the symbol
''' library.
''' </summary>
<Collection("host")>
Public Class ConfigTests
    <Fact>
    Public Sub ScaleMustBeAboveZero()
        Reset()
        Using Driver As New FormDriver
            Assert.Contains("ScaleVZ = 2.5", Run(Nothing, "HMAPVERKCONFIG", "ScaleVZ", "2.5"))
            Assert.Contains("ScaleVZ = 2.5", Run(Nothing, "HMAPVERKCONFIG", "scalevz", "0"))
            Assert.Equal({"der angegebene Wert muß > 0.0 sein"}, Driver.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub MissingSymbolFolderIsReportedAndNotStored()
        Reset()
        Dim Out As String
        Using Driver As New FormDriver
            Out = Run(Nothing, "HMAPVERKCONFIG", "DirectoryUserVZ", Path.Combine(WorkDir, "missing"))
            Assert.Equal({"angegebenes Verzeichnis existiert nicht"}, Driver.Messages)
        End Using
        ' The previous folder stays, so that no later save of another setting can store the
        ' missing one.
        Assert.Contains("DirectoryUserVZ = " & Path.Combine(DataDir, "symbols"), Out)
        Assert.DoesNotContain("Symbolverzeichnis konnte nicht gelesen werden", Out)
    End Sub

    <Fact>
    Public Sub InitReadsTheSymbolFolderWithSubfolders()
        Reset()
        Run(Nothing)
        Assert.True(VerkehrObjFunctions.isVerkehrBlock("vt_vz_mast_sw"))
        ' Found although its file name ends in ".dwg", not ".DWG".
        Assert.True(VerkehrObjFunctions.isVerkehrBlock("VT_VZ_VERWEISLINIE"))
        Assert.False(VerkehrObjFunctions.isVerkehrBlock("VT_VZ_1"))
    End Sub

    <Fact>
    Public Sub SettingsLeftAtTheirDefaultSurviveARestart()
        ' Two starts of the host program with one settings folder; only the first sets anything,
        ' the layer filters stay at their defaults.
        Dim Settings As String = Path.Combine(WorkDir, "restart-settings")
        Dim RepoDir As String = Path.GetFullPath(Path.Combine(DataDir, "..", "..", "..", ".."))
        For Each Lines As String In {"HMAPVERKCONFIG" & vbLf & "DirectoryUserVZ" & vbLf & Path.Combine(DataDir, "symbols") & vbLf, ""}
            Dim Info As New ProcessStartInfo("mono", """" & Path.Combine(RepoDir, "stubs", "AcadHost", "bin", "Debug", "AcadHost.exe") & """ """ &
                GetType(HMapVerkDB2Start).Assembly.Location & """ """ & Path.Combine(DataDir, "drawings", "mast.dwg") & """") With {
                .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
            Info.EnvironmentVariables("XDG_DATA_HOME") = Settings
            Using Host As Process = Process.Start(Info)
                Host.StandardInput.Write(Lines & "HMAPVERKLAYERCHECK" & vbLf & "ALL" & vbLf & "QUIT" & vbLf)
                Host.StandardInput.Close()
                Assert.Contains("Fehlerhafte Layer: (Mast/Betr/Vz): 0/0/0", Host.StandardOutput.ReadToEnd)
                Host.WaitForExit()
            End Using
        Next
    End Sub
End Class
