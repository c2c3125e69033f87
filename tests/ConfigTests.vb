''' <summary>
''' J15 settings through the configuration command, with their checks, and J16 reading the symbol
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
    Public Sub MissingSymbolFolderIsReportedAndNotRead()
        Reset()
        Dim Out As String
        Using Driver As New FormDriver
            Out = Run(Nothing, "HMAPVERKCONFIG", "DirectoryUserVZ", Path.Combine(WorkDir, "missing"))
            Assert.Equal({"angegebenes Verzeichnis existiert nicht"}, Driver.Messages)
        End Using
        Assert.Contains("Symbolverzeichnis konnte nicht gelesen werden", Out)
    End Sub

    <Fact>
    Public Sub InitReadsTheSymbolFolderWithSubfolders()
        Reset()
        Run(Nothing)
        Assert.True(VerkehrObjFunctions.isVerkehrBlock("vt_vz_mast_sw"))
        Assert.True(VerkehrObjFunctions.isVerkehrBlock("VT_VZ_VERWEISLINIE"))
        Assert.False(VerkehrObjFunctions.isVerkehrBlock("VT_VZ_1"))
    End Sub
End Class
