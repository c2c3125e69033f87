''' <summary>
''' The query dialog: free SQL into the grid, draw the chosen rows, zoom to them, regenerate
''' their spatial rows.
''' </summary>
<Collection("host")>
Public Class QueryDialogTests
    Private Const MastSql As String = "SELECT * FROM VERKEHRZK.T_VERKEHRSYMB WHERE LENGTH(VS_ID) = 6"

    ''' <summary>
    ''' Saves the mast drawing, then opens the query dialog on a new drawing, logs in, runs the
    ''' SQL, selects all rows by their headers and takes the given steps before closing the dialog.
    ''' </summary>
    Private Function RunDialog(ByVal Driver As FormDriver, ByVal Sql As String, ParamArray Steps() As Action(Of Form)) As String
        Reset()
        SaveMast()
        Driver.Answer("F_VerkDbLogin", FormDriver.Login(Oracle, ConnStr, "hmapverk", "hmapverk"))
        Driver.Answer("F_VerkDbQuery", Sub(f) FormDriver.Click(f, "CMD_Login"),
                      Sub(f)
                          FormDriver.Ctl(Of TextBox)(f, "TXT_SqlStr").Text = Sql
                          FormDriver.Click(f, "CMD_SqlStrRun")
                      End Sub,
                      Sub(f)
                          ' As a user clicks the row headers.
                          For Each Row As DataGridViewRow In FormDriver.Ctl(Of DataGridView)(f, "DGV_DbQueryResult").Rows
                              Row.Selected = True
                          Next
                      End Sub)
        Driver.Answer("F_VerkDbQuery", Steps)
        Driver.Answer("F_VerkDbQuery", Sub(f) f.Close())
        Return Run("empty.dwg", "HMAPVERKDBQUERY")
    End Function

    <Fact>
    Public Sub SqlFillsTheGridOrSaysNoData()
        Dim Rows As Integer = -1
        Using Driver As New FormDriver
            RunDialog(Driver, MastSql,
                      Sub(f) Rows = DirectCast(FormDriver.Ctl(Of DataGridView)(f, "DGV_DbQueryResult").DataSource, DataTable).Rows.Count,
                      Sub(f)
                          FormDriver.Ctl(Of TextBox)(f, "TXT_SqlStr").Text = "SELECT * FROM VERKEHRZK.T_VERKEHRSYMB WHERE VS_ID = 'V99999'"
                          FormDriver.Click(f, "CMD_SqlStrRun")
                      End Sub)
            Assert.Equal({"No Data returned."}, Driver.Messages)
        End Using
        Assert.Equal(1, Rows)
    End Sub

    <Fact>
    Public Sub ChosenRowsAreDrawnInColourThenGrey()
        Dim Colour As String = "", Grey As String = ""
        Using Driver As New FormDriver
            RunDialog(Driver, MastSql,
                      Sub(f) FormDriver.Click(f, "CMD_toDWG_color"),
                      Sub(f) Colour = String.Join(",", BlockRefs.Select(Function(b) b.Key).OrderBy(Function(n) n)),
                      Sub(f) FormDriver.Click(f, "CMD_toDWG_grey"),
                      Sub(f) Grey = String.Join(",", BlockRefs.Select(Function(b) b.Key).OrderBy(Function(n) n)))
            Assert.Empty(Driver.Messages)
        End Using
        Assert.Equal("VT_VZ_101,VT_VZ_101_SW,VT_VZ_MAST,VT_VZ_MASTSICHT,VT_VZ00_GROUP", Colour)
        ' The existing IDs are erased first, so the grey run replaces the colour one.
        Assert.Equal("VT_VZ_101_SW,VT_VZ_101_SW,VT_VZ_MAST_SW,VT_VZ_MASTSICHT_SW,VT_VZ00_GROUP_SW", Grey)
    End Sub

    <Fact>
    Public Sub ZoomGoesToTheRowsExtents()
        Using Driver As New FormDriver
            RunDialog(Driver, MastSql, Sub(f) FormDriver.Click(f, "CMD_ZoomTo"))
        End Using
        Assert.Equal({99.5, 99.5, 0.0}, AcadStandIn.AcadApplicationStandIn.LastZoomLowerLeft)
        Assert.Equal({100.5, 100.5, 0.0}, AcadStandIn.AcadApplicationStandIn.LastZoomUpperRight)
    End Sub

    <Fact>
    Public Sub RegenWritesSpatialRowsWithTheComment()
        Using Driver As New FormDriver
            RunDialog(Driver, MastSql, Sub(f)
                                           FormDriver.Ctl(Of TextBox)(f, "TXT_CommentChar").Text = "B"
                                           FormDriver.Click(f, "CMD_regenSpatialDB")
                                       End Sub)
        End Using
        Assert.Equal("V00001:B|V00001-001:B|V00001-001-000-001:B|V00001-001-001:B|V00001-001-001-001:B",
                     Column("SELECT CONCAT(INTID, ':', KOMMENTAR) FROM DARSTELLUNG ORDER BY INTID"))
        ' The rows' objects are removed from the drawing again.
        Assert.Empty(BlockRefs)
    End Sub
End Class
