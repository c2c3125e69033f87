Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>
''' The jobs on the drawing: query by window, save, delete, layer check, road marking to block,
''' spatial export when the connection closes.
''' </summary>
<Collection("host")>
Public Class DrawingJobTests

    ''' <summary>
    ''' Changes the block references of the given name in the current drawing: a new layer, or
    ''' erased when Layer is Nothing.
    ''' </summary>
    Private Sub Edit(ByVal BlockName As String, ByVal Layer As String)
        ' All model-space entities are read in one transaction, and the erasures and layer changes
        ' made here take effect only through the commit at the end of it.
        Using TrAct As Transaction = Doc.Database.TransactionManager.StartTransaction
            Dim Bt As BlockTable = DirectCast(TrAct.GetObject(Doc.Database.BlockTableId, OpenMode.ForRead), BlockTable)
            For Each Id As ObjectId In DirectCast(TrAct.GetObject(Bt(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
                ' Each entity is opened for write before its type is known, so lines, texts and
                ' other non-block entities come back as Nothing from TryCast and are skipped on
                ' the next line.
                Dim BlRef = TryCast(TrAct.GetObject(Id, OpenMode.ForWrite), BlockReference)
                ' Every reference with this name is changed, not only the first one found.
                If BlRef Is Nothing OrElse BlRef.Name <> BlockName Then Continue For
                If Layer Is Nothing Then BlRef.Erase() Else BlRef.Layer = Layer
            Next
            ' Without this commit the transaction is rolled back when it is disposed, and the
            ' drawing stays as it was.
            TrAct.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' The block names are sorted and joined with commas, so tests can compare the drawing's
    ''' contents as one string whatever its draw order. An empty drawing gives "", and a name used
    ''' twice appears twice.
    ''' </summary>
    Private Function Names() As String
        Return String.Join(",", BlockRefs.Select(Function(b) b.Key).OrderBy(Function(n) n))
    End Function

    <Fact>
    Public Sub SaveGivesNewIDsThroughTheHierarchy()
        Reset()
        Assert.Contains("Gespeichert (Mast/Betr/Vz/Bm): 1/1/1/0", SaveMast())
        ' Each entry is VS_ID:VS_ParentID. The root V00001 has an empty parent, and every child ID
        ' is its parent's ID with one more segment, e.g. V00001-001-001 under V00001-001.
        Assert.Equal("V00001:|V00001-001:V00001|V00001-001-000-001:V00001-001|V00001-001-001:V00001-001|V00001-001-001-001:V00001-001-001",
                     Column("SELECT CONCAT(VS_ID, ':', VS_ParentID) FROM T_VERKEHRSYMB ORDER BY VS_ID"))
        ' The IDs are written back into the drawing.
        Assert.Equal("V00001-001-001-001", BlockRefs.Single(Function(b) b.Key = "VT_VZ_101").Value("DB_ID").TextString)
    End Sub

    <Fact>
    Public Sub ResavingEndsTheOldVersionByDateOrDeletesIt()
        Reset()
        SaveMast()
        Using Driver = LoginDriver()
            Run(Nothing, "HMAPVERKLOGIN", "HMAPVERKSAVETODB", "ALL")
        End Using
        ' With the default setting, a second save ends the old version of the mast and of the
        ' sign, so each ID has one row carrying an end date.
        Assert.Equal("1|1", Column("SELECT COUNT(VS_ValidDateEnd) FROM T_VERKEHRSYMB WHERE VS_ID IN ('V00001', 'V00001-001-001-001') GROUP BY VS_ID"))
        Using New FormDriver
            ' The setting is changed while a FormDriver is active, as the configuration tests
            ' change settings.
            VerkehrConfig.DeleteFromDB_byEndDate = False
        End Using
        Using Driver = LoginDriver()
            Run(Nothing, "HMAPVERKLOGIN", "HMAPVERKSAVETODB", "ALL")
        End Using
        ' With deletion instead of end dates, the mast is left with one row and no end date
        ' ("1:0").
        Assert.Equal("1:0", Column("SELECT CONCAT(COUNT(*), CONCAT(':', COUNT(VS_ValidDateEnd))) FROM T_VERKEHRSYMB WHERE VS_ID = 'V00001'"))
    End Sub

    <Fact>
    Public Sub MastsWithOnlyGreySignsOrWrongLayersAreNotSaved()
        Reset()
        ' The drawing is loaded again before each part, so the second edit starts from the
        ' unchanged mast.
        Run("mast.dwg")
        Edit("VT_VZ_101", Nothing)
        ' Erasing the coloured sign and the group sign leaves the mast with only grey signs, so
        ' nothing is saved.
        Edit("VT_VZ00_GROUP", Nothing)
        Using Driver = LoginDriver()
            Assert.Contains("Gespeichert (Mast/Betr/Vz/Bm): 0/0/0/0", Run(Nothing, "HMAPVERKLOGIN", "HMAPVERKSAVETODB", "ALL"))
        End Using
        Run("mast.dwg")
        Edit("VT_VZ_101", "STRASSE")
        Using Driver = LoginDriver()
            Assert.Contains("entspricht nicht der Layerstruktur", Run(Nothing, "HMAPVERKLOGIN", "HMAPVERKSAVETODB", "ALL"))
        End Using
        ' Neither attempt above stored a row.
        Assert.Equal("", Column("SELECT VS_ID FROM T_VERKEHRSYMB"))
    End Sub

    <Fact>
    Public Sub WindowQueryDrawsTheMastWithItsParts()
        Reset()
        SaveMast()
        Using Driver = LoginDriver()
            ' The window 0,0 to 50,50 does not reach the saved mast, so nothing is drawn.
            Assert.Contains("Keine Befestigungen in diesem Bereich gefunden", Run("empty.dwg", "HMAPVERKLOGIN", "HMAPVERKGETFROMDB", "0,0", "50,50"))
            Assert.Equal("", Names)
        End Using
        Using Driver = LoginDriver()
            ' The corners come in reverse order (120,120 first), and the window still finds the
            ' mast at 100,100.
            Run("empty.dwg", "HMAPVERKLOGIN", "HMAPVERKGETFROMDB", "120,120", "90,90")
        End Using
        Assert.Equal("VT_VZ_101,VT_VZ_101_SW,VT_VZ_MAST,VT_VZ_MASTSICHT,VT_VZ00_GROUP", Names)
        ' The saved attribute height comes back, not the block's 2.5.
        Assert.Equal(5.0, BlockRefs.Single(Function(b) b.Key = "VT_VZ_101").Value("TEXT1").Height)
        ' The new drawing had no draw order table; the group sign goes to the bottom, the mast on top.
        Using TrAct As Transaction = Doc.Database.TransactionManager.StartTransaction
            Dim Bt As BlockTable = DirectCast(TrAct.GetObject(Doc.Database.BlockTableId, OpenMode.ForRead), BlockTable)
            Dim Ms As BlockTableRecord = DirectCast(TrAct.GetObject(Bt(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
            ' GetFullDrawOrder lists the entities from the first drawn to the last, so the first
            ' is at the bottom and the last on top.
            Dim Order = DirectCast(TrAct.GetObject(Ms.DrawOrderTableId, OpenMode.ForRead), DrawOrderTable).GetFullDrawOrder(0).Cast(Of ObjectId).
                Select(Function(Id) DirectCast(TrAct.GetObject(Id, OpenMode.ForRead), BlockReference).Name).ToList
            Assert.Equal("VT_VZ00_GROUP", Order.First)
            Assert.Equal("VT_VZ_MAST", Order.Last)
        End Using
    End Sub

    <Fact>
    Public Sub DeleteEndsTheRowsByDateOrRemovesThem()
        Reset()
        SaveMast()
        Using Driver = LoginDriver()
            Run(Nothing, "HMAPVERKLOGIN", "HMAPVERKDELETEFROMDB", "ALL")
        End Using
        Assert.Equal("", Names)
        ' With end dates, deletion keeps all five rows and gives each an end date ("5:5").
        Assert.Equal("5:5", Column("SELECT CONCAT(COUNT(*), CONCAT(':', COUNT(VS_ValidDateEnd))) FROM T_VERKEHRSYMB"))
        ' The reset empties the table again, so the second delete starts from a fresh save.
        Reset()
        SaveMast()
        Using Driver = LoginDriver()
            VerkehrConfig.DeleteFromDB_byEndDate = False
            Run(Nothing, "HMAPVERKLOGIN", "HMAPVERKDELETEFROMDB", "ALL")
        End Using
        Assert.Equal("", Column("SELECT VS_ID FROM T_VERKEHRSYMB"))
    End Sub

    <Fact>
    Public Sub LayerCheckCountsAndSelectsObjectsOnWrongLayers()
        Reset()
        Run("mast.dwg")
        Edit("VT_VZ_101", "STRASSE")
        Assert.Contains("Fehlerhafte Layer: (Mast/Betr/Vz): 0/0/1", Run(Nothing, "HMAPVERKLAYERCHECK", "ALL"))
        ' The layer check leaves the objects on wrong layers as the implied selection, which is
        ' read back here.
        Dim Selected = Doc.Editor.SelectImplied.Value.GetObjectIds
        Using TrAct As Transaction = Doc.Database.TransactionManager.StartTransaction
            Assert.Equal("VT_VZ_101", DirectCast(TrAct.GetObject(Selected.Single, OpenMode.ForRead), BlockReference).Name)
        End Using
    End Sub

    <Fact>
    Public Sub MarkingBecomesABlockFileIsSavedAndDrawnBack()
        Reset()
        Run("marking.dwg", "HMAPVERKBMTOBLOCK", "A1", "HMAPVERKBMTOBLOCK", "A3")
        ' Each marking gets the next file name, found without regard to case, with its own lines.
        Assert.Contains("points=200,200", File.ReadAllText(Path.Combine(WorkDir, "markings", "B0000001.dwg")))
        Assert.Contains("points=300,300", File.ReadAllText(Path.Combine(WorkDir, "markings", "B0000002.dwg")))
        ' Both parts of each marking are replaced by its block.
        Using TrAct As Transaction = Doc.Database.TransactionManager.StartTransaction
            Dim Bt As BlockTable = DirectCast(TrAct.GetObject(Doc.Database.BlockTableId, OpenMode.ForRead), BlockTable)
            ' After both conversions, model space holds only the two new block references.
            Assert.Equal(2, DirectCast(TrAct.GetObject(Bt(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord).Cast(Of ObjectId).Count)
        End Using
        Assert.Equal("B0000001,B0000002", Names)
        Using Driver = LoginDriver()
            Assert.Contains("Gespeichert (Mast/Betr/Vz/Bm): 0/0/0/2", Run(Nothing, "HMAPVERKLOGIN", "HMAPVERKSAVETODB", "ALL"))
        End Using
        Assert.Equal("B0000001:B0000001|B0000002:B0000002", Column("SELECT CONCAT(VS_ID, CONCAT(':', VS_SymbolName2D)) FROM T_VERKEHRSYMB ORDER BY VS_ID"))
        Using Driver = LoginDriver()
            ' This window holds the marking at 200,200 but not the one at 300,300, so only
            ' B0000001 comes back.
            Run("empty.dwg", "HMAPVERKLOGIN", "HMAPVERKGETFROMDB", "190,190", "220,220")
        End Using
        Assert.Equal("B0000001", Names)
    End Sub

    <Fact>
    Public Sub SpatialExportWritesDisplayRowsAndRestoresTheDrawing()
        Reset()
        SaveMast(OracleSpatial)
        ' V00001-001 is listed twice, so the view gets two display rows, while every other ID gets
        ' one.
        Assert.Equal("V00001|V00001-001|V00001-001|V00001-001-000-001|V00001-001-001|V00001-001-001-001",
                     Column("SELECT INTID FROM DARSTELLUNG ORDER BY INTID"))
        ' The view's reference line runs from the mast to the view.
        Assert.Contains("POLYGON((100 100, 103 100, 103 100, 100 100, 100 100))", Column("SELECT GEOMETRIE FROM DARSTELLUNG WHERE INTID = 'V00001-001'"))
        Assert.Equal("4711;12", Column("SELECT ELAKID FROM DARSTELLUNG WHERE INTID = 'V00001-001-001-001'"))
        ' The grey sign was shown in colour for the export only, and the line is gone again.
        Assert.Equal("VT_VZ_101,VT_VZ_101_SW,VT_VZ_MAST,VT_VZ_MASTSICHT,VT_VZ00_GROUP", Names)
    End Sub
End Class
