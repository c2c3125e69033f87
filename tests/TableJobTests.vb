''' <summary>
''' Remove all road markings, and remove display rows without an open symbol row.
''' </summary>
<Collection("host")>
Public Class TableJobTests
    <Fact>
    Public Sub CleanBMRemovesOnlyRoadMarkings()
        Reset()
        ' Both tables get the B-prefixed row and the V-prefixed row. Only the B row may be
        ' removed.
        Exec("INSERT INTO T_VERKEHRSYMB (VS_ID) VALUES ('B0000001'), ('V00001')")
        Exec("INSERT INTO DARSTELLUNG (INTID) VALUES ('B0000001'), ('V00001')")
        Using Driver = LoginDriver()
            Run(Nothing, "HMAPVERKLOGIN", "HMAPVERKCLEANBM")
        End Using
        Assert.Equal("V00001", Column("SELECT VS_ID FROM T_VERKEHRSYMB"))
        Assert.Equal("V00001", Column("SELECT INTID FROM DARSTELLUNG"))
    End Sub

    <Fact>
    Public Sub SyncRemovesDisplayRowsWithoutOpenSymbolRow()
        Reset()
        ' V00001 has no end date, V00002 has one, and V00003 has no symbol row. Only V00001 counts
        ' as open, so only its display row may remain.
        Exec("INSERT INTO T_VERKEHRSYMB (VS_ID, VS_ValidDateEnd) VALUES ('V00001', NULL), ('V00002', '20200101000000')")
        Exec("INSERT INTO DARSTELLUNG (INTID) VALUES ('V00001'), ('V00002'), ('V00003')")
        Using Driver = LoginDriver()
            Run(Nothing, "HMAPVERKLOGIN", "HMAPVERKSYNCDISPLAY")
        End Using
        Assert.Equal("V00001", Column("SELECT INTID FROM DARSTELLUNG"))
    End Sub
End Class
