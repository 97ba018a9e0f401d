Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports ISH.ISH2DEngine
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.ISHAcadConn
Imports ISH.ISHGeometrics
Imports Markup.Core

''' <summary>UC_RedliningTree, driven through its buttons, tree and menus as a user does.</summary>
Public Class RedliningTreeTests
    ''' <summary>
    ''' Builds a point with only X and Y set, which keeps the long object initialisers in the
    ''' fixtures below readable.
    ''' </summary>
    Private Shared Function Pt(x As Double, y As Double) As ISHPoint
        Return New ISHPoint With {.X = x, .Y = y}
    End Function

    ''' <summary>
    ''' Five markups in the order the tree shows them. The closed, filled polyline gives both a
    ''' polyline and a hatch when drawn. The icon with block NONE names a block that no drawing here
    ''' defines, and DrawFolder expects only one BlockReference from the two icons.
    ''' </summary>
    Private Shared Function Markups() As List(Of ISHGBase)
        Return New List(Of ISHGBase) From {
            New ISHGPolyLine With {.Points = New List(Of ISHPoint) From {Pt(0, 0), Pt(3, 0), Pt(3, 4)}, .Closed = True, .Filled = True},
            New ISHGCircle With {.X = 10, .Y = 20, .Radius = 1},
            New ISHGText With {.X = 5, .Y = 5, .Text = "Hallo", .CadHeight = 2.5, .Scaled = True},
            New ISHGIcon With {.BlockName = "VALVE", .X = 30, .Y = 30},
            New ISHGIcon With {.BlockName = "NONE", .X = 40, .Y = 40}}
    End Function

    ''' <summary>Block 1A0 to (110,50) turned by 90°, its attribute NR to V-2, circle 1B0 deleted.</summary>
    Private Shared Function Changes() As List(Of MarkupChange)
        ' The first change moves the insert and turns it. The second sets the NR attribute of that
        ' insert, naming its block by AcadBlockHandle. The third deletes the circle. The handles
        ' are the ones the harness plan drawing defines.
        Return New List(Of MarkupChange) From {
            New MarkupChange With {.GraphObject = New ISHGGroupInstance With {.AcadHandle = "1A0"}, .OldPosition = Pt(100, 50), .NewPosition = Pt(110, 50), .NewRotation = 90},
            New MarkupChange With {.GraphObject = New ISHGAttribute With {.AcadHandle = "1A1", .AcadBlockHandle = "1A0"}, .PropertyName = "NR", .NewValue = "V-2"},
            New MarkupChange With {.GraphObject = New ISHGCircle With {.AcadHandle = "1B0"}, .IsDeleted = True}}
    End Function

    ''' <summary>A PUMP of the template drawing (in us_TemplateFolder) at (200,100) on layer EQUIP, its ID P-1.</summary>
    Private Shared Function NewItems() As List(Of MarkupNewItem)
        ' The ID value is carried on the attached graph node's field collection. After execution
        ' the test reads it back from the inserted PUMP's attribute as P-1.
        Dim fields As New ISHGraphNode
        fields.ThemeFieldValColl("ID") = "P-1"
        Return New List(Of MarkupNewItem) From {New MarkupNewItem With {
            .SourceDWG = "template.dwg", .Definition = New MarkupItemDefinition With {.Extents = {Pt(-3, -3), Pt(3, 3)}},
            .GraphObject = New ISHGGroupInstance With {.BlockName = "PUMP", .AcadLayer = "EQUIP", .X = 200, .Y = 100, .AttachedObjects = fields,
                .Attributes = New List(Of ISHGAttribute) From {New ISHGAttribute With {.AcadTag = "ID", .Y = -6, .TextHeight = 2}}}}}
    End Function

    ''' <summary>Header 0 with folders 0 markups, 1 changes, 2 new items.</summary>
    Private Shared Function Setup(h As Harness) As Guid
        ' The three layers are added in this order before Init. Tests index the folders as 0
        ' markups, 1 changes and 2 new items. Init must come after the inserts, because it loads
        ' the tree from whatever rows exist at that moment.
        Dim uid As Guid = h.AddHeader("Plan A")
        h.AddLayer(uid, "Markierungen", Markups())
        h.AddLayer(uid, "Änderungen", Changes())
        h.AddLayer(uid, "Neu", NewItems())
        Assert.True(h.Init())
        Return uid
    End Function

    ''' <summary>
    ''' Reads the STATE column of the header row with that UID. If no such header exists, Rows(0)
    ''' throws, so tests call it only for headers they created.
    ''' </summary>
    Private Shared Function State(h As Harness, uid As Guid) As String
        Return DBLayer.SelectHeader(h.Data, uid).Rows(0)("STATE").ToString()
    End Function

    ''' <summary>
    ''' Returns Nothing when the drawing has no layer of that name. The erase and other-drawing
    ''' tests rely on this through Assert.Null.
    ''' </summary>
    Private Shared Function Layer(ta As Transaction, name As String) As LayerTableRecord
        Return ISHAcTools.getLayerDef(ta, Harness.Doc.Database, name, OpenMode.ForRead)
    End Function

    <Fact>
    Public Sub Init_OpensTheDatabaseAndBuildsTheTree()
        Using h As New Harness
            Setup(h)
            ' Expected child counts: 5 markups, 3 changes and 1 new item, one per serialised list
            ' entry.
            Dim header As TreeNode = h.Tree.Nodes(0)
            Assert.Equal("Plan A (OPEN)", header.Text)
            Assert.Equal({5, 3, 1}, header.Nodes.Cast(Of TreeNode).Select(Function(n) n.Nodes.Count))
            Assert.IsType(Of MarkupElementChangeNode)(header.Nodes(1).Nodes(0))
            Assert.IsType(Of MarkupElementNewItemNode)(header.Nodes(2).Nodes(0))
        End Using
    End Sub

    <Fact>
    Public Sub Init_RefusesMdbAndStringsWithoutSemicolon_AndThenReloadsNothing()
        Using h As New Harness
            h.AddHeader("Plan A")
            ' An MDB connection string is rejected, and so is one whose provider prefix lacks the
            ' semicolon separator.
            Assert.False(h.Control.Init("MDB;Data Source=" & h.Folder & "/markup.mdb"))
            Assert.False(h.Control.Init("Data Source=" & h.DbFile))
            ' After both refusals ReloadRedlining still returns True but loads no nodes, even
            ' though a header row exists.
            Assert.True(h.Control.ReloadRedlining())
            Assert.Equal(0, h.Tree.Nodes.Count)
        End Using
    End Sub

    <Fact>
    Public Sub Reload_ShowsRowsAddedSince()
        Using h As New Harness
            Assert.True(h.Init())
            ' The header and layer are inserted after Init. The node only appears once cmdReload
            ' re-reads the database.
            h.AddLayer(h.AddHeader("Plan B"), "Markierungen", Markups())
            h.Click("cmdReload")
            Assert.Equal("Plan B (OPEN)", h.Tree.Nodes(0).Text)
            Assert.Equal(5, h.Tree.Nodes(0).Nodes(0).Nodes.Count)
        End Using
    End Sub

    <Fact>
    Public Sub MarkAsSolved_SetsHeaderStateReview()
        Using h As New Harness
            Dim uid As Guid = Setup(h)
            ' Path 0 is the header node, so the menu acts on the whole markup and only changes its
            ' STATE.
            h.Menu("Markup als erledigt markieren", 0)
            Assert.Equal("REVIEW", State(h, uid))
        End Using
    End Sub

    <Fact>
    Public Sub Upload_StoresTheDocumentAndClosesHeaderAndLayers_ButNotWithoutHID()
        Using h As New Harness
            Dim uid As Guid = Setup(h)
            Const item As String = "als erledigt markieren und in Cloud bereitstellen"
            ' First run: both boxes get OK, so no HID is picked. The second box (seen(1)) reports
            ' the missing HID, and the state stays OPEN.
            Dim seen = Harness.Answering(Sub() h.Menu(item, 0), Harness.Press(DialogResult.OK), Harness.Press(DialogResult.OK))
            Assert.Contains("Es wurde keine HID ausgewählt!", seen(1))
            Assert.Equal("OPEN", State(h, uid))

            seen = Harness.Answering(Sub() h.Menu(item, 0),
                                     Sub(f)
                                         ' Second run: the HID combo is filled before pressing OK.
                                         ' The stored document is then found under the H1 folder
                                         ' of the cloud.
                                         f.Controls.Find("cboHID", True)(0).Text = "H1"
                                         Harness.Press(DialogResult.OK)(f)
                                     End Sub, Harness.Press(DialogResult.OK))
            Assert.Contains("erfolgreich", seen(1))
            Dim doc As String = Path.Combine(h.CloudFolder, "H1", "4224", "14", "1")
            Assert.True(File.Exists(Path.Combine(doc, "Markup abgeschlossen")))
            ' The .reference file ties the cloud document back to the header by its UID.
            Assert.Equal(uid.ToString(), File.ReadAllText(Path.Combine(doc, ".reference")))
            Assert.Equal("CLOSED", State(h, uid))
            ' Closing applies to every layer row of the header as well as the header itself, and
            ' the tree text is refreshed to show CLOSED.
            Assert.All(DBLayer.SelectLayers(h.Data, uid).Rows.Cast(Of DataRow), Sub(r) Assert.Equal("CLOSED", r("STATE")))
            Assert.Equal("Plan A (CLOSED)", h.Tree.Nodes(0).Text)
        End Using
    End Sub

    <Fact>
    Public Sub DrawFolder_DrawsEveryMarkupOnTheLockedMarkupLayer()
        Using h As New Harness
            Setup(h)
            ' Path 0,0 is the markups folder. Its menu draws all five children on the
            ' RKVViewMarkup_ layer.
            h.Menu("Alle Markierungen anzeigen", 0, 0)
            Harness.Read(Function(ta)
                             Dim drawn = Harness.OnLayer(ta, "RKVViewMarkup_")
                             ' Five entities from five markups: the filled polyline adds a Hatch,
                             ' and the icon for block NONE adds nothing.
                             Assert.Equal({"Polyline", "Hatch", "Circle", "DBText", "BlockReference"}, drawn.Select(Function(o) o.GetType().Name))
                             Assert.Equal(3, CType(drawn(0), Polyline).NumberOfVertices)
                             Assert.Equal("SOLID", CType(drawn(1), Hatch).PatternName)
                             Assert.Equal(20, CType(drawn(2), Circle).Center.Y)
                             Assert.Equal("Hallo", CType(drawn(3), DBText).TextString)
                             Dim lay = Layer(ta, "RKVViewMarkup_")
                             ' The markup layer is created non-plotting, locked and with
                             ' transparency alpha 40, so it stays out of prints and cannot be
                             ' edited by hand.
                             Assert.False(lay.IsPlottable)
                             Assert.Equal(40, lay.Transparency.Alpha)
                             Assert.True(lay.IsLocked)
                             Return 0
                         End Function)
        End Using
    End Sub

    <Fact>
    Public Sub DrawElement_DrawsThatMarkupAlone()
        Using h As New Harness
            Setup(h)
            ' Path 0,0,1 is the circle markup only, so exactly one entity lands on the markup
            ' layer.
            h.Menu("Markierung zeichnen", 0, 0, 1)
            Dim circle As Circle = CType(Harness.Read(Function(ta) Harness.OnLayer(ta, "RKVViewMarkup_").Single()), Circle)
            Assert.Equal({10.0, 20.0, 1.0}, {circle.Center.X, circle.Center.Y, circle.Radius})
        End Using
    End Sub

    <Fact>
    Public Sub Zoom_ComputesTheWindowOnTheModelLayout()
        Using h As New Harness
            Setup(h)
            ' With a minimum zoom size of 10, the unit circle at (10,20) gets a 10 by 10 window.
            ' That is (10-5, 20-5) to (10+5, 20+5), which is (5,15) to (15,25).
            h.SetSetting("us_MinZoomSize", 10.0)
            h.Menu("Zoom auf Markierung", 0, 0, 1)
            Assert.Equal({5.0, 15.0, 0.0}, Harness.Zoom().ZoomMin)
            Assert.Equal({15.0, 25.0, 0.0}, Harness.Zoom().ZoomMax)
            ' Zooming also switches the document to the Model layout.
            Assert.Equal("Model", AcadVersionSpecific.getAcadDocCOM(Harness.Doc, True).ActiveLayout.Name)
            ' Node 0,0,2 is the text at (5,5). Its window starts at (-7.5,-7.5), wider than the
            ' minimum size.
            h.Menu("Zoom auf Markierung", 0, 0, 2)
            Assert.Equal({-7.5, -7.5, 0.0}, Harness.Zoom().ZoomMin)
            ' Node 0,1,0 is the block move from (100,50) to (110,50). Its window starts at
            ' (80,25).
            h.Menu("Zoom auf Element durchführen", 0, 1, 0)
            Assert.Equal({80.0, 25.0, 0.0}, Harness.Zoom().ZoomMin)
            h.Menu("Zoom auf Element durchführen", 0, 2, 0)
            ' Node 0,2,0 is the new PUMP at (200,100). √72 is the diagonal of its definition
            ' extents, from (-3,-3) to (3,3), and the window starts 2.5 diagonals left of the
            ' insertion X.
            Assert.Equal(200 - Math.Sqrt(72) * 2.5, Harness.Zoom().ZoomMin(0), 6)
        End Using
    End Sub

    <Fact>
    Public Sub AutomaticZoom_ZoomsOnSelectingAChangeOnlyWhenChecked()
        Using h As New Harness
            Setup(h)
            Dim check = CType(h.Control.Controls("chk_ZoomOnSelect"), CheckBox)
            ' ZoomMin is cleared first, so a Null afterwards proves that no zoom ran.
            Harness.Zoom().ZoomMin = Nothing
            ' Selecting the delete change while the checkbox is off must leave the zoom untouched.
            h.Select(0, 1, 2)
            Assert.Null(Harness.Zoom().ZoomMin)
            check.Checked = True
            Try
                h.Select(0, 1, 0)
                Assert.Equal({80.0, 25.0, 0.0}, Harness.Zoom().ZoomMin)
            Finally
                ' Unchecked again in Finally, so the setting the checkbox is bound to is left off
                ' even when the assert fails.
                check.Checked = False
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ShowChange_DrawsArrowArcAndValueOnTheChangeLayer_LeavingTheEntity()
        Using h As New Harness
            Setup(h)
            ' Shows the move (turn) change and the attribute change. Drawn on the change layer: an
            ' arrow polyline from 100 to 110, an arc polyline for the 90° turn, and the new value
            ' as text.
            h.Menu("Änderung anzeigen", 0, 1, 0)
            h.Menu("Änderung anzeigen", 0, 1, 1)
            Harness.Read(Function(ta)
                             Dim drawn = Harness.OnLayer(ta, "RKVViewMarkup__CHANGE")
                             Dim arrow = CType(drawn(0), Polyline), arc = CType(drawn(1), Polyline)
                             Assert.Equal({100.0, 110.0}, {arrow.GetPoint2dAt(0).X, arrow.GetPoint2dAt(2).X})
                             Assert.Equal(100, arc.GetPoint2dAt(2).X, 9)
                             Assert.Equal(50 + 10 / 3, arc.GetPoint2dAt(2).Y, 9)
                             Assert.Equal("V-2", CType(drawn(2), DBText).TextString)
                             ' Showing only draws. The block stays at X 100 with rotation 0, and
                             ' the attribute still reads V-1.
                             Dim block = CType(Harness.ByHandle(ta, &H1A0), BlockReference)
                             Assert.Equal({100.0, 0.0}, {block.Position.X, block.Rotation})
                             Assert.Equal("V-1", CType(Harness.ByHandle(ta, &H1A1), AttributeReference).TextString)
                             Assert.True(Layer(ta, "RKVViewMarkup__CHANGE").IsLocked)
                             Return 0
                         End Function)
        End Using
    End Sub

    <Fact>
    Public Sub ExecuteChange_MovesTurnsSetsDeletesAndInsertsNewItems()
        Using h As New Harness
            Setup(h)
            ' Executes all three changes, then the new item.
            For i As Integer = 0 To 2
                h.Menu("Änderung durchführen", 0, 1, i)
            Next
            h.Menu("Änderung durchführen", 0, 2, 0)
            Harness.Read(Function(ta)
                             Dim block = CType(Harness.ByHandle(ta, &H1A0), BlockReference)
                             ' Position is absolute, and 90° is stored as π/2 radians.
                             Assert.Equal({110.0, 50.0, Math.PI / 2}, {block.Position.X, block.Position.Y, block.Rotation})
                             Dim att = CType(Harness.ByHandle(ta, &H1A1), AttributeReference)
                             ' The attribute sits at offset (2,0) from the block at (100,50).
                             ' Turned by 90° that offset becomes (0,2). Added to the new position
                             ' (110,50), this gives (110,52).
                             Assert.Equal(110, att.Position.X, 9)
                             Assert.Equal(52, att.Position.Y, 9)
                             Assert.Equal("V-2", att.TextString)
                             ' The deleted circle's handle no longer resolves to an object, so
                             ' GetObject throws.
                             Assert.ThrowsAny(Of Exception)(Function() Harness.ByHandle(ta, &H1B0))

                             Dim equip = Layer(ta, "EQUIP")
                             ' The EQUIP layer is copied from the template with color 5,
                             ' lineweight 35 and plot off.
                             Assert.Equal({5, 35}, {CInt(equip.Color.ColorIndex), CInt(equip.LineWeight)})
                             Assert.False(equip.IsPlottable)
                             Dim added = Harness.OnLayer(ta, "EQUIP")
                             Dim pump = CType(added(0), BlockReference), circle = CType(added(1), Circle)
                             ' Insertion at (200,100). The ID attribute lands at Y 100-6 = 94 with
                             ' height 2, taking its value P-1 from the attached fields.
                             Assert.Equal({"PUMP", "200", "100"}, {pump.Name, pump.Position.X.ToString(), pump.Position.Y.ToString()})
                             Dim id = CType(ISHAcTools.BlockRefGetAttRef(ta, pump.AttributeCollection, "ID", OpenMode.ForRead), AttributeReference)
                             Assert.Equal({"P-1", "200", "94", "2"}, {id.TextString, id.Position.X.ToString(), id.Position.Y.ToString(), id.Height.ToString()})
                             ' The second entity on EQUIP is a circle whose radius equals the √72
                             ' extents diagonal.
                             Assert.Equal(Math.Sqrt(72), circle.Radius, 9)
                             Return 0
                         End Function)
        End Using
    End Sub

    <Fact>
    Public Sub FolderChanges_ShowAndExecuteEveryChild()
        Using h As New Harness
            Setup(h)
            ' Folder-level menus act on every child: show both folders, then execute the changes
            ' folder.
            h.Menu("Änderungen anzeigen", 0, 1)
            h.Menu("Änderungen anzeigen", 0, 2)
            h.Menu("Änderungen durchführen", 0, 1)
            Harness.Read(Function(ta)
                             ' Expected entities in drawing order: two polylines and a text from
                             ' the changes folder, then a block reference and a circle from the
                             ' new-item folder.
                             Assert.Equal({"Polyline", "Polyline", "DBText", "BlockReference", "Circle"},
                                          Harness.OnLayer(ta, "RKVViewMarkup__CHANGE").Select(Function(o) o.GetType().Name))
                             Assert.Equal(110, CType(Harness.ByHandle(ta, &H1A0), BlockReference).Position.X)
                             Assert.Equal("V-2", CType(Harness.ByHandle(ta, &H1A1), AttributeReference).TextString)
                             Assert.ThrowsAny(Of Exception)(Function() Harness.ByHandle(ta, &H1B0))
                             Return 0
                         End Function)
        End Using
    End Sub

    <Fact>
    Public Sub EraseButton_RemovesMarkupEntitiesAndLayers_KeepingTheRest()
        Using h As New Harness
            Setup(h)
            h.Menu("Alle Markierungen anzeigen", 0, 0)
            h.Menu("Änderungen anzeigen", 0, 1)
            ' Entities are drawn on both markup layers before the erase, so the test checks both
            ' the entities and the layers themselves.
            h.Click("CMD_Erase_Markups")
            Harness.Read(Function(ta)
                             Assert.Empty(Harness.OnLayer(ta, "RKVViewMarkup_*"))
                             Assert.Null(Layer(ta, "RKVViewMarkup_"))
                             Assert.Null(Layer(ta, "RKVViewMarkup__CHANGE"))
                             ' The two plan entities on PIPES (insert 1A0 and circle 1B0) must
                             ' survive the erase.
                             Assert.Equal(2, Harness.OnLayer(ta, "PIPES").Count)
                             Return 0
                         End Function)
        End Using
    End Sub

    <Fact>
    Public Sub CloudButton_ImportsAnExport_AndStopsAtAnExistingHeader()
        Using h As New Harness
            Dim uid As Guid = Setup(h)
            Dim export As New DataSet("Export")
            ' The export copies header and layers under new UIDs. Layer rows are relinked by
            ' HEADER_UID, so the import does not collide with Plan A.
            Dim newUid As String = Guid.NewGuid().ToString()
            Dim header = DBLayer.SelectHeader(h.Data, uid)
            Dim layers = DBLayer.SelectLayers(h.Data, uid)
            header.Rows(0)("UID") = newUid
            header.Rows(0)("DESCRIPTION") = "Import"
            For Each row As DataRow In layers.Rows
                row("UID") = Guid.NewGuid().ToString()
                row("HEADER_UID") = newUid
            Next
            header.TableName = "T_MARKUP_HEADER"
            layers.TableName = "T_MARKUP_LAYER"
            export.Tables.AddRange({header, layers})
            ' The export is written with its schema into a document folder under H1 in the cloud,
            ' where the document picker lists it.
            Directory.CreateDirectory(Path.Combine(h.CloudFolder, "H1", "4224", "13", "1"))
            export.WriteXml(Path.Combine(h.CloudFolder, "H1", "4224", "13", "1", "export.xml"), XmlWriteMode.WriteSchema)
            Dim pick As Action(Of Form) = Sub(f)
                                              CType(f.Controls.Find("lstDocuments", True)(0), ListBox).SelectedIndex = 0
                                              Harness.Press(DialogResult.OK)(f)
                                          End Sub

            ' Exactly one box opens, the picker. The imported header is then listed before Plan A
            ' with its three folders.
            Assert.Single(Harness.Answering(Sub() h.Click("cmdSchoCloudDocs"), pick))
            Assert.Equal({"Import (OPEN)", "Plan A (OPEN)"}, h.Tree.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
            Assert.Equal(3, h.Tree.Nodes(0).Nodes.Count)

            ' Importing the same export again opens a second box (seen(1)) saying the markup
            ' already exists.
            Dim seen = Harness.Answering(Sub() h.Click("cmdSchoCloudDocs"), pick)
            Assert.Contains("Das Markup existiert bereits!", seen(1))
        End Using
    End Sub
    ' Rules and error paths.

    <Fact>
    Public Sub AddHeaders_StopsAtTheFirstExistingUid()
        Using h As New Harness
            Dim existing As Guid = Setup(h)
            ' Clone copies only the columns of T_MARKUP_HEADER, so the three rows added below
            ' follow its layout.
            Dim rows As DataTable = DBLayer.SelectHeader(h.Data, existing).Clone()
            Dim first As Guid = Guid.NewGuid(), last As Guid = Guid.NewGuid()
            For Each uid In {first, existing, last}
                rows.Rows.Add(uid.ToString(), "Import", "u", "l", 0, "OPEN")
            Next
            ' The rows are processed in order. The first is inserted, the existing UID makes
            ' AddHeaders return False, and the third is never inserted.
            Assert.False(h.Control.AddHeaders(rows))
            Assert.Equal(1, DBLayer.SelectHeader(h.Data, first).Rows.Count)
            Assert.Equal(0, DBLayer.SelectHeader(h.Data, last).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub RepeatedExecution_BlockMoveStaysAtItsTarget_AttributeMoveRepeats()
        Using h As New Harness
            ' One block move and one attribute move, each executed twice below.
            h.AddLayer(h.AddHeader("Plan A"), "Änderungen", New List(Of MarkupChange) From {
                New MarkupChange With {.GraphObject = New ISHGGroupInstance With {.AcadHandle = "1A0"}, .OldPosition = Pt(100, 50), .NewPosition = Pt(115, 55)},
                New MarkupChange With {.GraphObject = New ISHGAttribute With {.AcadHandle = "1A1"}, .OldPosition = Pt(2, 0), .NewPosition = Pt(6, 0)}})
            Assert.True(h.Init())
            ' Each index is used twice, so the test checks what a repeated execution does.
            For Each i In {0, 0, 1, 1}
                h.Menu("Änderung durchführen", 0, 0, i)
            Next
            Harness.Read(Function(ta)
                             Dim block = CType(Harness.ByHandle(ta, &H1A0), BlockReference)
                             ' The block move targets an absolute position, so running it twice
                             ' leaves the block at (115,55).
                             Assert.Equal({115.0, 55.0}, {block.Position.X, block.Position.Y})
                             ' The block move takes the attribute from 102 to 117. The attribute
                             ' move adds 6-2 = 4 per run, so two runs end at 117+8.
                             Assert.Equal(117 + 8, CType(Harness.ByHandle(ta, &H1A1), AttributeReference).Position.X, 9)
                             Return 0
                         End Function)
        End Using
    End Sub

    <Fact>
    Public Sub MissingHandle_IsReportedThroughTheMessageLog_AndChangesNothing()
        Using h As New Harness
            ' Handle FFF matches no object in the plan drawing.
            h.AddLayer(h.AddHeader("Plan A"), "Änderungen", New List(Of MarkupChange) From {
                New MarkupChange With {.GraphObject = New ISHGGroupInstance With {.AcadHandle = "FFF"}, .OldPosition = Pt(100, 50), .NewPosition = Pt(115, 55), .NewRotation = 90}})
            Assert.True(h.Init())
            ' The only box opened is the error report.
            Dim seen = Harness.Answering(Sub() h.Menu("Änderung durchführen", 0, 0, 0))
            Assert.Contains("Fehler beim Ausführen von Änderungen", Assert.Single(seen))
            Assert.Equal(100, Harness.Read(Function(ta) CType(Harness.ByHandle(ta, &H1A0), BlockReference).Position.X))
            ' Only the two original plan entities exist, so nothing was drawn or inserted.
            Assert.Equal(2, Harness.Read(Function(ta) Harness.OnLayer(ta, "*").Count))
        End Using
    End Sub

    <Fact>
    Public Sub CloudUnreachable_UploadAndImportSaySo_AndChangeNothing()
        Using h As New Harness
            Dim uid As Guid = Setup(h)
            ' Removing the cloud folder makes both the upload and the import fail.
            Directory.Delete(h.CloudFolder)
            ' Each action opens exactly one box, with its own error text.
            Assert.Contains("keine Verbindung", Assert.Single(Harness.Answering(Sub() h.Menu("als erledigt markieren und in Cloud bereitstellen", 0))))
            Assert.Contains("Fehler beim Importieren", Assert.Single(Harness.Answering(Sub() h.Click("cmdSchoCloudDocs"))))
            Assert.Equal("OPEN", State(h, uid))
            ' The failed import adds no header, and the failed upload leaves the state OPEN.
            Assert.Equal(1, h.Tree.Nodes.Count)
        End Using
    End Sub

    <Fact>
    Public Sub MarkupOfAnotherDrawing_MissingAnsweredNoDrawsNothing_ExistingAnsweredYesIsOpened()
        Using h As New Harness
            Dim other As String = Path.Combine(h.Folder, "other.dwg")
            ' other.dwg exists but is empty, while fehlt.dwg is never created.
            File.WriteAllText(other, "<drawing/>")
            Dim uid As Guid = h.AddHeader("Plan A")
            h.AddLayer(uid, "Fehlt", Markups(), Path.Combine(h.Folder, "fehlt.dwg"))
            h.AddLayer(uid, "Andere", Markups(), other)
            Assert.True(h.Init())
            ' The folder for the missing drawing asks once. Answering No draws nothing, not even
            ' the markup layer.
            Dim seen = Harness.Answering(Sub() h.Menu("Alle Markierungen anzeigen", 0, 0), Harness.Press(DialogResult.No))
            Assert.Contains("Zeichnung nicht gefunden", Assert.Single(seen))
            Assert.Null(Harness.Read(Function(ta) Layer(ta, "RKVViewMarkup_")))

            ' Node 0,1,1 is the circle in the folder of other.dwg. Answering Yes opens that
            ' drawing, makes it active, and draws the circle alone there.
            seen = Harness.Answering(Sub() h.Menu("Markierung zeichnen", 0, 1, 1), Harness.Press(DialogResult.Yes))
            Assert.Contains("Zeichnung öffnen?", Assert.Single(seen))
            Assert.Equal(other, Harness.Doc.Name)
            Assert.IsType(Of Circle)(Harness.Read(Function(ta) Harness.OnLayer(ta, "RKVViewMarkup_").Single()))
        End Using
    End Sub
End Class
