' Holds a tree of redlining (markup) records loaded from a SQL Server data source, and turns
' choices made in that tree into work in the active AutoCAD drawing. Init opens the data source,
' and ReloadRedlining rebuilds the context menus and the tree. Each menu handler reads
' uc_Markup.SelectedTreeNode at click time; the drawing handlers resolve the node's drawing
' through GetDrawing and then do their work inside one transaction and one document lock. Markup
' geometry goes to the layer named by MarkupPraefix, and change previews go to that prefix plus
' "_CHANGE", while ExecuteChange edits the real entities it finds by their hex handles. The
' drawing handlers unlock the markup layers before their edits and lock them again afterwards, and
' most of them collect errors in ISHMessaging and show them once at the end. Headers and layers
' can also be imported from cloud documents, or closed by uploading them.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Markup.Core
Imports Autodesk.AutoCAD.EditorInput
Imports ISH.XMLStructure
Imports Autodesk.AutoCAD.DatabaseServices
Imports ISH.ISHGeometrics
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.ISHTools
Imports ISH.WinForms
Imports MahApps.Metro.Controls
Imports System.Windows
Imports ISH.ISH2DEngine
Imports ISH.ISHAcadConn
Imports Colors = Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry
Imports System.Windows.Controls

Public Class UC_RedliningTree
    ''' <summary>
    ''' Shared by all instances. unlockMarkupLayer, lockMarkupLayer and DeleteOldMarkups treat every
    ''' layer whose name starts with this prefix as a markup layer. The change layer's name is this
    ''' prefix followed by "_CHANGE", which gives a double underscore.
    ''' </summary>
    Public Shared MarkupPraefix As String = "RKVViewMarkup_"
    ''' <summary>
    ''' Keeps the whole string given to Init; ds receives only the part after the first semicolon.
    ''' </summary>
    Private Connstr As String
    ''' <summary>
    ''' Data source opened by Init and shared by the tree build and by every DBLayer call in this
    ''' control; it stays Nothing when Init rejects the string.
    ''' </summary>
    Dim ds As ISHSqlServerDS
    ''' <summary>
    ''' Security policy passed to uc_Markup.BuildTree on every reload.
    ''' </summary>
    Dim secPol As New Secure.Interface.SecurityPolicy(-1, "Redlining", True, True, 0, "X", Nothing)
    ''' <summary>
    ''' The context menus are rebuilt on each ReloadRedlining and handed to uc_Markup, which has one
    ''' menu slot per node kind. Their handlers find their target through
    ''' uc_Markup.SelectedTreeNode, not through the sender.
    ''' </summary>
    Dim mnuMarkupElement As ContextMenuStrip
    Dim mnuLayer As ContextMenuStrip
    Dim mnuElementChangeNode As ContextMenuStrip
    Dim mnuElementNewNode As ContextMenuStrip
    Dim mnuFolderChangeNode As ContextMenuStrip
    Dim mnuHeaderNode As ContextMenuStrip
    Dim mnuMarkupFolderNode As ContextMenuStrip
    Dim mnuFolderNewNode As ContextMenuStrip
    ''' <summary>
    ''' Set only by Init once the connection has opened; ReloadRedlining builds nothing while it is
    ''' False.
    ''' </summary>
    Dim initialized As Boolean = False

    ''' <summary>
    ''' Accepts only a connection string that contains a semicolon and no ".mdb"; everything after
    ''' the first semicolon goes to the SQL Server data source. Example: "A;Server=s;Database=d"
    ''' gives ds.ConnStr "Server=s;Database=d". Returns the result of the first ReloadRedlining. It
    ''' returns False for a rejected string or for any exception, and an exception is also shown in
    ''' a message box.
    ''' </summary>
    Public Function Init(tconnstr As String) As Boolean
        Try
            Connstr = tconnstr
            If tconnstr.Contains(".mdb") = False AndAlso tconnstr.Contains(";") = True Then
                ' The property service is pointed at the application base directory and the
                ' configuration file before the data source is created.
                ISH.PropertyService.InitializeService(System.AppDomain.CurrentDomain.BaseDirectory,
                                                          System.AppDomain.CurrentDomain.BaseDirectory,
                                                          "rkvview_config.xml")

                ds = New ISHSqlServerDS
                ds.Name = "Redlining"

                ds.ConnStr = tconnstr.Substring(tconnstr.IndexOf(";") + 1)
                ds.OpenConnection()
                ' Must be set before ReloadRedlining runs, because that method checks it.
                initialized = True

                If ReloadRedlining() Then
                    Return True
                Else
                    Return False
                End If
            Else
                initialized = False
                Return False
            End If
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Rebuilds every context menu and the whole tree from ds. When Init has not succeeded, nothing
    ''' is built and the result is still True. Only an exception gives False, and in that case the
    ''' control is also hidden.
    ''' </summary>
    Public Function ReloadRedlining() As Boolean
        Try
            If initialized Then

                ' New menu objects are created on each call, so a reload replaces the previous
                ' menus instead of adding duplicate items to them.
                mnuHeaderNode = New ContextMenuStrip
                mnuHeaderNode.Items.Add("Markup als erledigt markieren", Nothing, AddressOf MarkElAsSolved)
                mnuHeaderNode.Items.Add("als erledigt markieren und in Cloud bereitstellen", Nothing, AddressOf UploadToCloud)

                mnuLayer = New ContextMenuStrip

                mnuMarkupFolderNode = New ContextMenuStrip
                mnuMarkupFolderNode.Items.Add("Alle Markierungen anzeigen", Nothing, AddressOf DrawMarkupFolder)

                mnuMarkupElement = New ContextMenuStrip
                mnuMarkupElement.Items.Add("Zoom auf Markierung", Nothing, AddressOf Zoom2Element)
                mnuMarkupElement.Items.Add("Markierung zeichnen", Nothing, AddressOf DrawMarkupElement)

                mnuFolderChangeNode = New ContextMenuStrip
                mnuFolderChangeNode.Items.Add("Änderungen anzeigen", Nothing, AddressOf FolderChanged_Mark)
                mnuFolderChangeNode.Items.Add("Änderungen durchführen", Nothing, AddressOf FolderChanged_Execute)

                ' Change nodes and new-item nodes share the same handlers, and those handlers
                ' dispatch on the node's runtime type.
                mnuElementChangeNode = New ContextMenuStrip
                mnuElementChangeNode.Items.Add("Änderung anzeigen", Nothing, AddressOf ElementChanged_Mark)
                mnuElementChangeNode.Items.Add("Änderung durchführen", Nothing, AddressOf ElementChanged_Execute)
                mnuElementChangeNode.Items.Add("Zoom auf Element durchführen", Nothing, AddressOf Zoom2Element)

                mnuElementNewNode = New ContextMenuStrip
                mnuElementNewNode.Items.Add("Änderung anzeigen", Nothing, AddressOf ElementChanged_Mark)
                mnuElementNewNode.Items.Add("Änderung durchführen", Nothing, AddressOf ElementChanged_Execute)
                mnuElementNewNode.Items.Add("Zoom auf Element durchführen", Nothing, AddressOf Zoom2Element)

                mnuFolderNewNode = New ContextMenuStrip
                mnuFolderNewNode.Items.Add("Änderungen anzeigen", Nothing, AddressOf FolderChanged_Mark)
                mnuFolderNewNode.Items.Add("Änderungen durchführen", Nothing, AddressOf FolderChanged_Execute)

                uc_Markup.HeaderNodeContextMenu = mnuHeaderNode

                uc_Markup.FolderNodeContextMenu = mnuMarkupFolderNode

                uc_Markup.ElementNodeContextMenu = mnuMarkupElement

                uc_Markup.FolderChangeNodeContextMenu = mnuFolderChangeNode

                uc_Markup.ElementChangeNodeContextMenu = mnuElementChangeNode

                uc_Markup.ElementNewItemNodeContextMenu = mnuElementNewNode

                uc_Markup.FolderNewItemContextMenu = mnuFolderNewNode

                uc_Markup.BuildTree(ds, secPol, 0, False)

            End If

            Return True
        Catch ex As Exception
            ' Hides the whole control when the menus or the tree cannot be rebuilt.
            Visible = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the tree and menus from the database; nothing in the drawing changes.
    ''' </summary>
    Private Sub cmdReload_Click(sender As Object, e As EventArgs) Handles cmdReload.Click
        ReloadRedlining()
    End Sub
    ''' <summary>
    ''' Runs from the header menu, so the selected node is read as a MarkupHeaderNode; it sets that
    ''' header's state to "REVIEW" through DBLayer.
    ''' </summary>
    Private Sub MarkElAsSolved(sender As Object, e As Object)

        Dim na As MarkupHeaderNode = uc_Markup.SelectedTreeNode
        DBLayer.UpdateHeaderState(ds, na.Uid, "REVIEW", 0)
    End Sub
    ''' <summary>
    ''' Hands the selected header's Uid and description to CloudUpload with a fixed upload name; the
    ''' header is marked closed only if the upload succeeds.
    ''' </summary>
    Private Sub UploadToCloud(sender As Object, e As Object)

        Dim na As MarkupHeaderNode = uc_Markup.SelectedTreeNode
        CloudUpload(na.Uid, "Markup abgeschlossen", na.Description)
    End Sub
    ''' <summary>
    ''' Zooms the active drawing to the selected element, change or new-item node. Each node kind
    ''' yields a centre point cen and a zoomsize, which is the side length of a square window; the
    ''' window is then cen ± zoomsize / 2. Errors are collected in ISHMessaging and shown once in
    ''' the Finally block.
    ''' </summary>
    Private Sub Zoom2Element(sender As Object, e As Object)
        ' Messages up to this ID belong to earlier actions; the Finally block shows only messages
        ' added after it.
        Dim lastID As Long = ISHMessaging.MessagesLastID(ISHMessaging.MsgTypes.All)
        Try
            ' Three-element coordinate arrays, as the COM ZoomWindow call takes them; Z stays 0.
            Dim PtMin() As Double = New Double(2) {}
            Dim PtMax() As Double = New Double(2) {}


            Dim cen As Point3d = New Point3d()
            Dim zoomsize As Double
            Dim bDrawingOK As Boolean
            Dim sDwgName As String = ""
            ' The drawing name is read by the node's exact runtime type name. Any other node type
            ' leaves it empty, which makes GetDrawing ask whether to use the current drawing.
            Select Case uc_Markup.SelectedTreeNode.GetType.Name
                Case GetType(MarkupElementNode).Name
                    sDwgName = CType(uc_Markup.SelectedTreeNode, MarkupElementNode).DWGName
                Case GetType(MarkupElementChangeNode).Name
                    sDwgName = CType(uc_Markup.SelectedTreeNode, MarkupElementChangeNode).DWGName
                Case GetType(MarkupElementNewItemNode).Name
                    sDwgName = CType(uc_Markup.SelectedTreeNode, MarkupElementNewItemNode).DWGName
            End Select
            ' Nothing is zoomed when the user declines to use or open a drawing.
            bDrawingOK = GetDrawing(sDwgName)
            If bDrawingOK Then
                Dim transact As Transaction = Nothing
                Dim Doc As Document = Nothing
                Dim DocLock As DocumentLock = Nothing
                If TypeOf uc_Markup.SelectedTreeNode Is MarkupElementNode Then
                    Dim mele As ISHGBase = CType(uc_Markup.SelectedTreeNode, MarkupElementNode).Base
                    ' Text zooms to ten times its CAD height, with no minimum; for example, height
                    ' 2.5 gives a 25-unit window.
                    If TypeOf mele Is ISHGText Then
                        Dim ms As ISHGText = CType(mele, ISHGText)
                        cen = New Point3d(ms.X, ms.Y, ms.Z)
                        zoomsize = ms.CadHeight * 10

                    ElseIf TypeOf mele Is ISHGPolyLine Then
                        Dim ms As ISHGPolyLine = CType(mele, ISHGPolyLine)
                        ' The centre is the midpoint of the two extent corners, and the window is
                        ' five times their diagonal, raised to at least the user setting
                        ' us_MinZoomSize. Example: extents (0,0) and (30,40) give centre (15,20),
                        ' diagonal 50 and zoomsize 250, so the window runs from (-110,-105) to
                        ' (140,145).
                        cen = New Point3d((ms.Extends()(0).X + ms.Extends()(1).X) / 2,
                                            (ms.Extends()(0).Y + ms.Extends()(1).Y) / 2,
                                            0)
                        zoomsize = mMath.GetDist2d(ms.Extends(0), ms.Extends(1)) * 5

                        If zoomsize < My.Settings.us_MinZoomSize Then
                            zoomsize = My.Settings.us_MinZoomSize
                        End If

                    ElseIf TypeOf mele Is ISHGCircle Then
                        Dim ms As ISHGCircle = CType(mele, ISHGCircle)
                        cen = New Point3d(ms.X, ms.Y, 0)
                        ' Example: radius 10 gives zoomsize 40, a window from X-20 to X+20, unless
                        ' us_MinZoomSize is larger.
                        zoomsize = ms.Radius * 4
                        If zoomsize < My.Settings.us_MinZoomSize Then
                            zoomsize = My.Settings.us_MinZoomSize
                        End If
                    End If

                ElseIf TypeOf uc_Markup.SelectedTreeNode Is MarkupElementChangeNode Then
                    Dim mele As MarkupElementChangeNode = CType(uc_Markup.SelectedTreeNode, MarkupElementChangeNode)
                    ' A non-empty PropertyName marks an attribute value change; its window is
                    ' taken from the live entity's extents in the active drawing.
                    If mele.ChangedData.PropertyName <> String.Empty Then
                        transact = Nothing
                        Doc = Nothing
                        DocLock = Nothing
                        Dim sucess As Boolean = False
                        Dim bid As ObjectId
                        Try
                            ' This transaction is only read from and is disposed without Commit.
                            Doc = Core.Application.DocumentManager.MdiActiveDocument
                            Dim Database As Database = Doc.Database
                            transact = Database.TransactionManager.StartTransaction
                            DocLock = Doc.LockDocument
                            Try
                                ' GetObjectId throws for a handle that is not in the active
                                ' drawing. The flag then skips selection and extents, and the
                                ' zoom is reported as failed below.
                                bid = Doc.Database.GetObjectId(False, New Handle(CLng("&h" & mele.ChangedData.GraphObject.AcadHandle)), 0)
                                sucess = True
                            Catch ex As Exception
                                sucess = False
                            End Try


                            If sucess Then
                                Try
                                    ' Pre-selects the entity in the editor; a failure here is
                                    ' ignored and the zoom still goes ahead.
                                    Doc.Editor.SetImpliedSelection(New ObjectId() {bid})

                                Catch ex2 As Exception

                                End Try
                                Dim ent As Entity = transact.GetObject(bid, OpenMode.ForRead)
                                ' Blocks get four times their extents diagonal and other entities
                                ' twice it; both centre on the midpoint of the extents. Example: a
                                ' block with extents (0,0) to (6,8) has diagonal 10, so zoomsize
                                ' 40 around (3,4).
                                If TypeOf ent Is BlockReference Then
                                    Dim br As BlockReference = ent
                                    If Not br Is Nothing Then
                                        If TypeOf br Is BlockReference Then
                                            Dim min = br.GeometricExtents.MinPoint
                                            Dim max = br.GeometricExtents.MaxPoint

                                            zoomsize = mMath.GetDist2d(min, max) * 4
                                            cen = New Point3d((min.X + max.X) / 2, (min.Y + max.Y) / 2, 0)
                                        End If
                                    End If
                                Else


                                    Dim min = ent.GeometricExtents.MinPoint
                                    Dim max = ent.GeometricExtents.MaxPoint
                                    zoomsize = mMath.GetDist2d(min, max) * 2
                                    cen = New Point3d((min.X + max.X) / 2, (min.Y + max.Y) / 2, 0)

                                End If

                            End If

                            transact.Dispose()
                            DocLock.Dispose()
                        Catch ex As Exception
                            If Not transact Is Nothing Then transact.Dispose()
                            If Not DocLock Is Nothing Then DocLock.Dispose()
                        End Try
                        ' A missing handle is reported by the outer Catch, and no window is zoomed to.
                        If Not sucess Then Throw New Exception("Element zu Handle '&H" & mele.ChangedData.GraphObject.AcadHandle & "' konnte nicht gefunden werden.")
                    Else
                        ' For an attribute move or rotation, the attribute's handle is resolved
                        ' and its owning block supplies the reference point.
                        If TypeOf mele.ChangedData.GraphObject Is ISHGAttribute Then
                            Try
                                Doc = Core.Application.DocumentManager.MdiActiveDocument
                                Dim Database As Database = Doc.Database
                                transact = Database.TransactionManager.StartTransaction
                                DocLock = Doc.LockDocument
                                Dim atref As AttributeReference = transact.GetObject(Doc.Database.GetObjectId(False, New Handle(CLng("&h" & mele.ChangedData.GraphObject.AcadHandle)), 0), OpenMode.ForWrite)
                                Dim br As BlockReference = transact.GetObject(atref.OwnerId, OpenMode.ForRead)
                                If Not br Is Nothing Then
                                    If TypeOf br Is BlockReference Then
                                        ' For a pure move, OldPosition and NewPosition are offsets
                                        ' from the block's insertion point. The centre is
                                        ' therefore the block position plus their average, and the
                                        ' window is twice their distance. Example: block at
                                        ' (100,50), old (2,0) and new (6,3) give distance 5,
                                        ' zoomsize 10 and centre (104,51.5).
                                        If mele.ChangedData.NewRotation = mele.ChangedData.OldRotation Then
                                            Dim min = br.GeometricExtents.MinPoint
                                            Dim max = br.GeometricExtents.MaxPoint
                                            zoomsize = mMath.GetDist2d(mele.ChangedData.OldPosition, mele.ChangedData.NewPosition) * 2

                                            Dim myX = (br.Position.X + mele.ChangedData.OldPosition.X + (br.Position.X + mele.ChangedData.NewPosition.X)) / 2
                                            Dim myY = (br.Position.Y + mele.ChangedData.OldPosition.Y + (br.Position.Y + mele.ChangedData.NewPosition.Y)) / 2
                                            cen = New Point3d(myX, myY, 0)

                                        Else
                                            ' When the rotation changed, the window centres on the
                                            ' block's insertion point and spans five times the
                                            ' block's extents diagonal.
                                            Dim min = br.GeometricExtents.MinPoint
                                            Dim max = br.GeometricExtents.MaxPoint
                                            Dim myXzoom = br.Position.X
                                            Dim myYzoom = br.Position.Y
                                            cen = New Point3d(myXzoom, myYzoom, 0)
                                            zoomsize = mMath.GetDist2d(min, max) * 5

                                        End If
                                    End If
                                End If

                            Catch ex As Exception
                                ' The outer Catch reports it, and no window is zoomed to.
                                Throw
                            Finally
                                If Not transact Is Nothing Then transact.Dispose()
                                If Not DocLock Is Nothing Then DocLock.Dispose()
                            End Try
                        Else
                            ' Other moved objects use absolute positions. The window centres
                            ' between the old and new points and spans five times their distance,
                            ' with 10 used when both points coincide.
                            If Not mele.ChangedData.OldPosition Is Nothing Then
                                Dim p1 As Point2d = mMath.ISHPnt2P2D(mele.ChangedData.OldPosition)
                                Dim p2 As Point2d = mMath.ISHPnt2P2D(mele.ChangedData.NewPosition)
                                zoomsize = mMath.GetDist2d(p2, p1) * 5
                                If zoomsize = 0 Then zoomsize = 10
                                cen = New Point3d((p1.X + p2.X) / 2, (p1.Y + p2.Y) / 2, 0)
                            Else
                                ' Without an old position, the window is a fixed 5 units around
                                ' the object's own X and Y.
                                Dim ptmp As Point2d = New Point2d(mele.ChangedData.GraphObject.X, mele.ChangedData.GraphObject.Y)
                                zoomsize = 5
                                If zoomsize = 0 Then zoomsize = 10
                                cen = New Point3d(ptmp.X, ptmp.Y, 0)

                            End If
                        End If
                    End If
                ElseIf TypeOf uc_Markup.SelectedTreeNode Is MarkupElementNewItemNode Then
                    Dim mele As MarkupElementNewItemNode = CType(uc_Markup.SelectedTreeNode, MarkupElementNewItemNode)
                    Dim newitem As MarkupNewItem = mele.ChangedData
                    ' New items zoom to five times the diagonal of their definition's extents,
                    ' centred on the object's insertion X and Y.
                    zoomsize = mMath.GetDist2d(newitem.Definition.Extents(0), newitem.Definition.Extents(1)) * 5
                    cen = New Point3d(newitem.GraphObject.X, newitem.GraphObject.Y, 0)
                End If


                ' The window is given in model space coordinates, so the Model layout is made
                ' current through COM before zooming.
                Dim curdoc As Autodesk.AutoCAD.Interop.AcadDocument = AcadVersionSpecific.getAcadDocCOM(Core.Application.DocumentManager.MdiActiveDocument, True)

                If Not curdoc.ActiveLayout.Name = "Model" Then
                    curdoc.ActiveLayout = curdoc.Layouts.Item("Model")
                End If

                PtMin(0) = cen.X - zoomsize / 2
                PtMin(1) = cen.Y - zoomsize / 2

                PtMax(0) = cen.X + zoomsize / 2
                PtMax(1) = cen.Y + zoomsize / 2

                Dim acadApp As Autodesk.AutoCAD.Interop.AcadApplication = CType(Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication, Autodesk.AutoCAD.Interop.AcadApplication)
                acadApp.ZoomWindow(PtMin, PtMax)

            End If
        Catch ex As Exception
            ISHMessaging.MessageAdd("Fehler beim Zoomen auf Objekt", "Zoom2Element", ex, ISHMessaging.MsgTypes.All, False, Nothing)
        Finally
            If ISHMessaging.MessagesErrOccured(lastID) Then ISHMessaging.MessagesShow(lastID, ISHMessaging.MsgTypes.All, Nothing, False, False, False)
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether the caller may go on working in the active drawing, first making it the
    ''' drawing named by dwgname if the user agrees. An empty name, or a path that does not exist,
    ''' asks whether to use the current drawing instead. An existing file other than the active
    ''' document (compared case-insensitively) asks whether to open it, and opening makes it active.
    ''' A matching name returns True without a prompt, and an exception leaves the False set at the
    ''' start.
    ''' </summary>
    Private Function GetDrawing(ByVal dwgname As String) As Boolean
        Try
            GetDrawing = False
            If dwgname = String.Empty Then
                If MsgBox("Zu diesem Markup ist keine Zeichnung definiert." & vbNewLine &
                       "Möchten Sie es in der aktuellen Zeichnung anzeigen?", MsgBoxStyle.YesNo, "Keine Zeichnung definiert") <> MsgBoxResult.Yes Then
                    Return False
                Else
                    Return True
                End If
            ElseIf dwgname <> String.Empty AndAlso Not System.IO.File.Exists(dwgname) Then
                If MsgBox("Die Zeichnung zu diesem Markup kann nicht gefunden werden." & vbNewLine &
                       "Möchten Sie es in der aktuellen Zeichnung anzeigen?" & vbNewLine & vbNewLine & dwgname, MsgBoxStyle.YesNo, "Zeichnung nicht gefunden") <> MsgBoxResult.Yes Then
                    Return False
                Else
                    Return True
                End If
            ElseIf dwgname <> String.Empty AndAlso System.IO.File.Exists(dwgname) AndAlso dwgname.ToLower <> Core.Application.DocumentManager.MdiActiveDocument.Name.ToLower Then
                If MsgBox("Dieses Markup verweist auf eine andere Zeichnung." & vbNewLine & dwgname & vbNewLine & "Möchten Sie diese öffnen?", MsgBoxStyle.YesNo, "Zeichnung öffnen?") <> MsgBoxResult.Yes Then

                    Return False
                Else
                    ' Opens the file through ISHAcConn's document collection and makes it the
                    ' active MDI document, so the callers' later reads of MdiActiveDocument get
                    ' this drawing.
                    Dim d = AcadVersionSpecific.openAcadDocument(ISHAcConn.AcadDocCOLL, dwgname, False)
                    Core.Application.DocumentManager.MdiActiveDocument = d

                    Return True
                End If
            ElseIf Core.Application.DocumentManager.MdiActiveDocument.Name.ToLower = dwgname.ToLower Then
                Return True
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Draws every markup element of the selected folder into the active drawing. The drawing name
    ''' comes from the first child only; an empty folder, or a first child of another type, leaves
    ''' the name empty. Every error ends the action without a message.
    ''' </summary>
    Private Sub DrawMarkupFolder(sender As Object, e As Object)
        Try
            Dim tFolder As MarkupFolderNode = uc_Markup.SelectedTreeNode
            Dim bDrawingOK As Boolean = True
            Dim sDwgName As String = ""
            Try
                sDwgName = CType(tFolder.Nodes(0), MarkupElementNode).DWGName
            Catch ex As Exception

            End Try
            bDrawingOK = GetDrawing(sDwgName)
            If bDrawingOK = True Then
                DrawLayer(tFolder)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Draws one markup element after the same drawing check; errors are swallowed without a
    ''' message.
    ''' </summary>
    Private Sub DrawMarkupElement(sender As Object, e As Object)
        Try
            Dim tele As MarkupElementNode = uc_Markup.SelectedTreeNode
            Dim bDrawingOK As Boolean = True
            Dim sDwgName As String = ""
            Try

                sDwgName = tele.DWGName
            Catch ex As Exception

            End Try
            bDrawingOK = GetDrawing(sDwgName)
            If bDrawingOK = True Then
                DrawMarkup(tele)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Previews the selected change or new-item node on the change layer without touching the
    ''' original entities. The transaction is always opened, the markup layers are unlocked and
    ''' locked again, and the work is committed, even when GetDrawing returns False; in that case
    ''' nothing is drawn. On an exception the transaction is disposed without Commit, which discards
    ''' everything drawn in it.
    ''' </summary>
    Private Sub ElementChanged_Mark(sender As Object, e As Object)
        Dim transact As Transaction = Nothing
        Dim Doc As Document
        Dim DocLock As DocumentLock = Nothing
        Dim lastID As Long = ISHMessaging.MessagesLastID(ISHMessaging.MsgTypes.All)
        Try
            Dim tnode As MarkupBaseNode = uc_Markup.SelectedTreeNode
            Dim bDrawingOK As Boolean = False
            Dim sDwgName As String = ""
            Try
                Select Case uc_Markup.SelectedTreeNode.GetType.Name
                    Case GetType(MarkupElementNode).Name
                        sDwgName = CType(uc_Markup.SelectedTreeNode, MarkupElementNode).DWGName
                    Case GetType(MarkupElementChangeNode).Name
                        sDwgName = CType(uc_Markup.SelectedTreeNode, MarkupElementChangeNode).DWGName
                    Case GetType(MarkupElementNewItemNode).Name
                        sDwgName = CType(uc_Markup.SelectedTreeNode, MarkupElementNewItemNode).DWGName
                End Select
            Catch ex As Exception

            End Try
            bDrawingOK = GetDrawing(sDwgName)

            Doc = Core.Application.DocumentManager.MdiActiveDocument
            Dim Database As Database = Doc.Database
            transact = Database.TransactionManager.StartTransaction
            DocLock = Doc.LockDocument
            ' The markup layers are opened up for this transaction and locked again before Commit,
            ' so they are left locked between actions.
            unlockMarkupLayer(Doc, transact)
            If bDrawingOK Then DrawChange(Doc, transact, tnode)
            lockMarkupLayer(Doc, transact)
            transact.Commit()
            transact.Dispose()
            DocLock.Dispose()
        Catch ex As Exception
            ISHMessaging.MessageAdd("Fehler beim Darstellen von Änderungen", "ElementChanged_Mark", ex, ISHMessaging.MsgTypes.All, False, Nothing)
            If Not transact Is Nothing Then transact.Dispose()
            If Not DocLock Is Nothing Then DocLock.Dispose()
            transact = Nothing
        Finally
            If ISHMessaging.MessagesErrOccured(lastID) Then ISHMessaging.MessagesShow(lastID, ISHMessaging.MsgTypes.All, Nothing, False, False, False)
        End Try
    End Sub
    ''' <summary>
    ''' Applies the selected node's change to the real drawing entities through ExecuteChange, in
    ''' one transaction. ExecuteChange logs its own errors and does not rethrow, so whatever it
    ''' changed before failing is still committed here.
    ''' </summary>
    Private Sub ElementChanged_Execute(sender As Object, e As Object)
        Dim transact As Transaction = Nothing
        Dim Doc As Document
        Dim DocLock As DocumentLock = Nothing
        Dim lastID As Long = ISHMessaging.MessagesLastID(ISHMessaging.MsgTypes.All)
        Try
            Dim tnode As MarkupBaseNode = uc_Markup.SelectedTreeNode
            Dim bDrawingOK As Boolean = True
            Dim sDwgName As String = ""
            Try
                Select Case uc_Markup.SelectedTreeNode.GetType.Name
                    Case GetType(MarkupElementNode).Name
                        sDwgName = CType(uc_Markup.SelectedTreeNode, MarkupElementNode).DWGName
                    Case GetType(MarkupElementChangeNode).Name
                        sDwgName = CType(uc_Markup.SelectedTreeNode, MarkupElementChangeNode).DWGName
                    Case GetType(MarkupElementNewItemNode).Name
                        sDwgName = CType(uc_Markup.SelectedTreeNode, MarkupElementNewItemNode).DWGName
                End Select
            Catch ex As Exception

            End Try
            bDrawingOK = GetDrawing(sDwgName)


            Doc = Core.Application.DocumentManager.MdiActiveDocument
            Dim Database As Database = Doc.Database
            transact = Database.TransactionManager.StartTransaction
            DocLock = Doc.LockDocument
            unlockMarkupLayer(Doc, transact)
            If bDrawingOK Then ExecuteChange(Doc, transact, tnode)
            lockMarkupLayer(Doc, transact)
            transact.Commit()
            transact.Dispose()
            DocLock.Dispose()


        Catch ex As Exception
            ISHMessaging.MessageAdd("Es ist ein Fehler beim ausführen der Änderungen aufgetreten", "ElementChanged_Execute", ex, ISHMessaging.MsgTypes.All, False, Nothing)
            If Not transact Is Nothing Then transact.Dispose()
            If Not DocLock Is Nothing Then DocLock.Dispose()
            transact = Nothing
        Finally
            If ISHMessaging.MessagesErrOccured(lastID) Then ISHMessaging.MessagesShow(lastID, ISHMessaging.MsgTypes.All, Nothing, False, False, False)
        End Try
    End Sub
    ''' <summary>
    ''' Follows the same sequence as ElementChanged_Mark, but the selected node is assigned to a
    ''' MarkupElementNewItemNode variable. That assignment fails for any other node type, and the
    ''' failure is reported through the Catch.
    ''' </summary>
    Private Sub ElementNew_Mark(sender As Object, e As Object)
        Dim transact As Transaction = Nothing
        Dim Doc As Document
        Dim DocLock As DocumentLock = Nothing
        Dim lastID As Long = ISHMessaging.MessagesLastID(ISHMessaging.MsgTypes.All)
        Try
            Dim tele As MarkupElementNewItemNode = uc_Markup.SelectedTreeNode
            Dim bDrawingOK As Boolean = False
            Dim sDwgName As String = ""
            Try

                sDwgName = tele.DWGName
            Catch ex As Exception

            End Try
            bDrawingOK = GetDrawing(sDwgName)
            Doc = Core.Application.DocumentManager.MdiActiveDocument
            Dim Database As Database = Doc.Database
            transact = Database.TransactionManager.StartTransaction
            DocLock = Doc.LockDocument
            unlockMarkupLayer(Doc, transact)
            If bDrawingOK Then DrawChange(Doc, transact, tele)
            lockMarkupLayer(Doc, transact)
            transact.Commit()
            transact.Dispose()
            DocLock.Dispose()
        Catch ex As Exception
            ISHMessaging.MessageAdd("Fehler beim Darstellen von Änderungen", "ElementChanged_Mark", ex, ISHMessaging.MsgTypes.All, False, Nothing)
            If Not transact Is Nothing Then transact.Dispose()
            If Not DocLock Is Nothing Then DocLock.Dispose()
            transact = Nothing
        Finally
            If ISHMessaging.MessagesErrOccured(lastID) Then ISHMessaging.MessagesShow(lastID, ISHMessaging.MsgTypes.All, Nothing, False, False, False)
        End Try
    End Sub
    ''' <summary>
    ''' Counterpart of ElementChanged_Execute that assigns the selected node to a
    ''' MarkupElementChangeNode variable. Any other node type raises an exception, which is logged,
    ''' and the transaction is discarded.
    ''' </summary>
    Private Sub ElementNew_Execute(sender As Object, e As Object)
        Dim transact As Transaction = Nothing
        Dim Doc As Document
        Dim DocLock As DocumentLock = Nothing
        Dim lastID As Long = ISHMessaging.MessagesLastID(ISHMessaging.MsgTypes.All)
        Try
            Dim tele As MarkupElementChangeNode = uc_Markup.SelectedTreeNode
            Dim bDrawingOK As Boolean = True
            Dim sDwgName As String = ""
            Try

                sDwgName = tele.DWGName
            Catch ex As Exception

            End Try
            bDrawingOK = GetDrawing(sDwgName)


            Doc = Core.Application.DocumentManager.MdiActiveDocument
            Dim Database As Database = Doc.Database
            transact = Database.TransactionManager.StartTransaction
            DocLock = Doc.LockDocument
            unlockMarkupLayer(Doc, transact)
            If bDrawingOK Then ExecuteChange(Doc, transact, tele)
            lockMarkupLayer(Doc, transact)
            transact.Commit()
            transact.Dispose()
            DocLock.Dispose()


        Catch ex As Exception
            ISHMessaging.MessageAdd("Es ist ein Fehler beim ausführen der Änderungen aufgetreten", "ElementChanged_Execute", ex, ISHMessaging.MsgTypes.All, False, Nothing)
            If Not transact Is Nothing Then transact.Dispose()
            If Not DocLock Is Nothing Then DocLock.Dispose()
            transact = Nothing
        Finally
            If ISHMessaging.MessagesErrOccured(lastID) Then ISHMessaging.MessagesShow(lastID, ISHMessaging.MsgTypes.All, Nothing, False, False, False)
        End Try
    End Sub

    ''' <summary>
    ''' Previews every child of the selected change folder in one transaction. The drawing is taken
    ''' from the first child, read as a change node if it is one and otherwise as a new-item node.
    ''' Each child then goes to DrawChange, which logs its own failures, so one bad child does not
    ''' stop the others.
    ''' </summary>
    Private Sub FolderChanged_Mark(sender As Object, e As Object)
        Dim transact As Transaction = Nothing
        Dim Doc As Document
        Dim DocLock As DocumentLock = Nothing
        Dim lastID As Long = ISHMessaging.MessagesLastID(ISHMessaging.MsgTypes.All)
        Try
            Dim tfolder As MarkupFolderNode = uc_Markup.SelectedTreeNode

            Dim bDrawingOK As Boolean = True
            Dim sDwgName As String = ""
            Try
                If TypeOf tfolder.Nodes(0) Is MarkupElementChangeNode Then
                    sDwgName = CType(tfolder.Nodes(0), MarkupElementChangeNode).DWGName
                Else
                    sDwgName = CType(tfolder.Nodes(0), MarkupElementNewItemNode).DWGName
                End If
            Catch ex As Exception

            End Try
            bDrawingOK = GetDrawing(sDwgName)
            Doc = Core.Application.DocumentManager.MdiActiveDocument
            Dim Database As Database = Doc.Database
            transact = Database.TransactionManager.StartTransaction
            DocLock = Doc.LockDocument
            unlockMarkupLayer(Doc, transact)

            If bDrawingOK Then
                For Each tnode As MarkupBaseNode In tfolder.Nodes
                    DrawChange(Doc, transact, tnode)
                Next
            End If
            lockMarkupLayer(Doc, transact)
            transact.Commit()
            transact.Dispose()
            DocLock.Dispose()
        Catch ex As Exception
            ISHMessaging.MessageAdd("Fehler beim Darstellen von Änderungen", "ElementChanged_Mark", ex, ISHMessaging.MsgTypes.All, False, Nothing)
            If Not transact Is Nothing Then transact.Dispose()
            If Not DocLock Is Nothing Then DocLock.Dispose()
            transact = Nothing
        Finally
            If ISHMessaging.MessagesErrOccured(lastID) Then ISHMessaging.MessagesShow(lastID, ISHMessaging.MsgTypes.All, Nothing, False, False, False)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the changes of every child of the selected folder in one transaction with one
    ''' commit. The first child's runtime type name selects how the drawing name is read.
    ''' </summary>
    Private Sub FolderChanged_Execute(sender As Object, e As Object)
        Dim transact As Transaction = Nothing
        Dim Doc As Document
        Dim DocLock As DocumentLock = Nothing
        Dim lastID As Long = ISHMessaging.MessagesLastID(ISHMessaging.MsgTypes.All)
        Try
            Dim tfolder As MarkupFolderNode = uc_Markup.SelectedTreeNode
            Dim bDrawingOK As Boolean = True
            Dim sDwgName As String = ""
            Try
                Select Case tfolder.Nodes(0).GetType.Name
                    Case GetType(MarkupElementNode).Name
                        sDwgName = CType(tfolder.Nodes(0), MarkupElementNode).DWGName
                    Case GetType(MarkupElementChangeNode).Name
                        sDwgName = CType(tfolder.Nodes(0), MarkupElementChangeNode).DWGName
                    Case GetType(MarkupElementNewItemNode).Name
                        sDwgName = CType(tfolder.Nodes(0), MarkupElementNewItemNode).DWGName
                End Select
            Catch ex As Exception

            End Try
            bDrawingOK = GetDrawing(sDwgName)
            Doc = Core.Application.DocumentManager.MdiActiveDocument
            Dim Database As Database = Doc.Database
            transact = Database.TransactionManager.StartTransaction
            DocLock = Doc.LockDocument
            unlockMarkupLayer(Doc, transact)

            If bDrawingOK Then
                ' Children are applied in tree order. ExecuteChange swallows its own errors, so a
                ' failed child is skipped and the rest are still committed.
                For Each tnode As MarkupBaseNode In tfolder.Nodes
                    ExecuteChange(Doc, transact, tnode)
                Next
            End If
            lockMarkupLayer(Doc, transact)
            transact.Commit()
            transact.Dispose()
            DocLock.Dispose()
        Catch ex As Exception
            ISHMessaging.MessageAdd("Fehler beim Darstellen von Änderungen", "ElementChanged_Mark", ex, ISHMessaging.MsgTypes.All, False, Nothing)
            If Not transact Is Nothing Then transact.Dispose()
            If Not DocLock Is Nothing Then DocLock.Dispose()
            transact = Nothing
        Finally
            If ISHMessaging.MessagesErrOccured(lastID) Then ISHMessaging.MessagesShow(lastID, ISHMessaging.MsgTypes.All, Nothing, False, False, False)
        End Try
    End Sub
    ''' <summary>
    ''' Performs a node's change on the live entities, all within the caller's transaction ta, which
    ''' the caller commits. Entities are found by parsing the stored hex handle; for example, "1A3"
    ''' becomes 419. A change node may carry a move or a delete, then a rotation, then an attribute
    ''' value change, applied in that order. A new-item node inserts a block instead. Any exception
    ''' is logged and swallowed, and earlier edits stay in the transaction.
    ''' </summary>
    Private Sub ExecuteChange(ByVal doc As Document, ByVal ta As Transaction, ByVal tnode As MarkupBaseNode)

        Try
            Dim db As Database = doc.Database
            Dim modelspace As BlockTableRecord = ISHAcTools.getModelSpace(ta, db, OpenMode.ForWrite)

            If TypeOf tnode Is MarkupElementChangeNode Then
                Dim mdn As MarkupElementChangeNode = tnode
                If Not mdn.ChangedData.NewPosition Is Nothing Then
                    'Verschiebung
                    If TypeOf mdn.ChangedData.GraphObject Is ISHGGroupInstance OrElse TypeOf mdn.ChangedData.GraphObject Is ISHGIcon Then 'Block
                        ' Blocks and icons are moved so that their insertion point lands exactly
                        ' on NewPosition: the displacement is NewPosition minus the current
                        ' position. Example: a block at (10,10) with NewPosition (15,12) moves by
                        ' (5,2).
                        Dim ent As Entity = ta.GetObject(doc.Database.GetObjectId(False, New Handle(CLng("&h" & mdn.ChangedData.GraphObject.AcadHandle)), 0), OpenMode.ForWrite)
                        Dim br As BlockReference = ent
                        Dim newP2d As Point2d = mMath.ISHPnt2P2D(mdn.ChangedData.NewPosition)
                        If Not br Is Nothing Then
                            If TypeOf br Is BlockReference Then
                                Dim v As Vector3d = New Vector3d(newP2d.X - br.Position.X, newP2d.Y - br.Position.Y, 0)
                                Dim mt As New Matrix3d
                                mt = Matrix3d.Displacement(v)
                                br.TransformBy(mt)
                            End If
                        End If
                    ElseIf TypeOf mdn.ChangedData.GraphObject Is ISHGAttribute Then  'Attribut
                        Dim atref As AttributeReference = ta.GetObject(doc.Database.GetObjectId(False, New Handle(CLng("&h" & mdn.ChangedData.GraphObject.AcadHandle)), 0), OpenMode.ForWrite)
                        Dim br As BlockReference = ta.GetObject(atref.OwnerId, OpenMode.ForRead)
                        If Not br Is Nothing Then
                            If TypeOf br Is BlockReference Then
                                ' Attributes move by NewPosition minus OldPosition, so here only
                                ' the difference of the stored positions matters. Example: old
                                ' (2,0) and new (6,3) move the attribute by (4,3).
                                Dim v As Vector3d = New Vector3d(mdn.ChangedData.NewPosition.X - mdn.ChangedData.OldPosition.X, mdn.ChangedData.NewPosition.Y - mdn.ChangedData.OldPosition.Y, 0)
                                With mdn.ChangedData
                                    ' The Debug.Print lines only write block-relative positions to
                                    ' the debug output and change nothing.
                                    Debug.Print("X: " & br.Position.X + .OldPosition.X)
                                    Debug.Print("Y: " & br.Position.Y + .OldPosition.Y)

                                    Debug.Print("OldX: " & br.Position.X + .OldPosition.X)
                                    Debug.Print("OldY: " & br.Position.Y + .OldPosition.Y)

                                    Debug.Print("NewX: " & br.Position.X + .NewPosition.X)
                                    Debug.Print("NewY: " & br.Position.Y + .NewPosition.Y)
                                End With
                                Dim mt As Matrix3d = Matrix3d.Displacement(v)


                                atref.TransformBy(mt)
                            End If
                        End If
                        Debug.Print("")
                    End If
                ElseIf mdn.ChangedData.IsDeleted Then

                    Dim ent As Entity = ta.GetObject(doc.Database.GetObjectId(False, New Handle(CLng("&h" & mdn.ChangedData.GraphObject.AcadHandle)), 0), OpenMode.ForWrite)
                    ent.Erase()
                End If
                'Rotation
                If mdn.ChangedData.NewRotation <> mdn.ChangedData.OldRotation Then
                    ' A group instance turns about its insertion point, so the block keeps its
                    ' position.
                    If TypeOf mdn.ChangedData.GraphObject Is ISHGGroupInstance Then
                        Dim ent As Entity = ta.GetObject(doc.Database.GetObjectId(False, New Handle(CLng("&h" & mdn.ChangedData.GraphObject.AcadHandle)), 0), OpenMode.ForWrite)
                        Dim br As BlockReference = ent
                        If Not br Is Nothing Then
                            If TypeOf br Is BlockReference Then
                                Dim mt As New Matrix3d
                                mt = Matrix3d.Rotation((mdn.ChangedData.NewRotation - mdn.ChangedData.OldRotation) / 180 * Math.PI, New Vector3d(0, 0, 1), br.Position)
                                br.TransformBy(mt)
                            End If
                        End If
                    ElseIf TypeOf mdn.ChangedData.GraphObject Is ISHGAttribute Then
                        Dim atref As AttributeReference = ta.GetObject(doc.Database.GetObjectId(False, New Handle(CLng("&h" & mdn.ChangedData.GraphObject.AcadHandle)), 0), OpenMode.ForWrite)
                        Dim br As BlockReference = ta.GetObject(atref.OwnerId, OpenMode.ForRead)
                        If Not br Is Nothing Then
                            If TypeOf br Is BlockReference Then
                                Dim mt As New Matrix3d
                                ' An attribute turns about its own position, not about the block's
                                ' insertion point.
                                mt = Matrix3d.Rotation((mdn.ChangedData.NewRotation - mdn.ChangedData.OldRotation) / 180 * Math.PI, New Vector3d(0, 0, 1), atref.Position)
                                atref.TransformBy(mt)
                            End If
                        End If
                    End If
                End If
                'Aenderung Attribut
                If Not (mdn.ChangedData.PropertyName = String.Empty) Then
                    Dim ent As Entity

                    ' For group instances, or when AcadBlockHandle is Nothing, the object's own
                    ' handle names the block to open; otherwise the stored AcadBlockHandle is
                    ' used.
                    If TypeOf mdn.ChangedData.GraphObject Is ISHGGroupInstance OrElse mdn.ChangedData.GraphObject.AcadBlockHandle Is Nothing Then
                        ent = ta.GetObject(doc.Database.GetObjectId(False, New Handle(CLng("&h" & mdn.ChangedData.GraphObject.AcadHandle)), 0), OpenMode.ForWrite)
                    Else
                        ent = ta.GetObject(doc.Database.GetObjectId(False, New Handle(CLng("&h" & mdn.ChangedData.GraphObject.AcadBlockHandle)), 0), OpenMode.ForWrite)
                    End If

                    Dim br As BlockReference = ent
                    If Not br Is Nothing Then
                        If TypeOf br Is BlockReference Then
                            Dim bcoll As AttributeCollection = br.AttributeCollection
                            ' The attribute is looked up by the tag equal to PropertyName; a
                            ' missing tag is logged, not raised.
                            Dim atref As AttributeReference = ISHAcTools.BlockRefGetAttRef(ta, bcoll, mdn.ChangedData.PropertyName, OpenMode.ForWrite)
                            If Not atref Is Nothing Then
                                If Not mdn.ChangedData.NewValue Is Nothing Then
                                    ' For an attribute with non-default alignment, changing the
                                    ' text and calling AdjustAlignment can move Position. The
                                    ' displacement then moves it back, so the text keeps its old
                                    ' Position. Example: Position (5,5) before and (4.2,5) after
                                    ' AdjustAlignment gives a move of (0.8,0).
                                    If Not atref.IsDefaultAlignment Then
                                        Dim dbtref As DBText = atref
                                        Dim oldP3d As Point3d = dbtref.Position
                                        dbtref.TextString = mdn.ChangedData.NewValue.ToString
                                        dbtref.AdjustAlignment(doc.Database)
                                        Dim mt As Matrix3d = Matrix3d.Displacement(New Vector3d(oldP3d.X - dbtref.Position.X, oldP3d.Y - dbtref.Position.Y, 0))
                                        atref.TransformBy(mt)
                                    Else
                                        atref.TextString = mdn.ChangedData.NewValue.ToString
                                    End If
                                Else
                                    ' A Nothing NewValue clears the attribute text.
                                    atref.TextString = ""
                                End If
                            Else
                                ISHMessaging.MessageAdd("Altes Attribut(" & mdn.ChangedData.PropertyName & ") ist bei Block mit Handle '&H" & mdn.ChangedData.GraphObject.AcadHandle & "' nicht vorhanden.", "Drawchange", Nothing, ISHMessaging.MsgTypes.All, False, Nothing)
                            End If
                        End If
                    Else
                        ISHMessaging.MessageAdd("Alter Block zu Handle '&H" & mdn.ChangedData.GraphObject.AcadHandle & "' konnte nicht gefunden werden.", "Drawchange", Nothing, ISHMessaging.MsgTypes.All, False, Nothing)
                    End If
                End If
            ElseIf TypeOf tnode Is MarkupElementNewItemNode Then
                ' A new item is inserted as a block whose definition is read from SourceDWG inside
                ' the folder given by the user setting us_TemplateFolder.
                Dim mdn As MarkupElementNewItemNode = tnode
                Dim newitem As MarkupNewItem = mdn.ChangedData
                Dim blkname As String = newitem.GraphObject.BlockName
                Dim blkdwg As String = System.IO.Path.Combine(My.Settings.us_TemplateFolder, newitem.SourceDWG)
                Dim layid As ObjectId
                ' If the target layer is missing, it is created and given the line weight, colour
                ' and plot flag of the same-named layer in the template drawing. When the template
                ' lacks that layer or cannot be read, the error is swallowed and layid stays
                ' ObjectId.Null.
                Dim layer As LayerTableRecord = ISHAcTools.getLayerDef(ta, doc.Database, newitem.GraphObject.AcadLayer, OpenMode.ForRead)
                If layer Is Nothing Then
                    ' A side database with no default objects, used only to read the template's
                    ' layer table; it is disposed in Finally.
                    Dim templatedb As New Database(False, True)
                    Dim tat As Transaction = Nothing
                    Try
                        templatedb.ReadDwgFile(blkdwg, IO.FileShare.None, True, "")
                        tat = templatedb.TransactionManager.StartTransaction
                        Dim layt As LayerTable = tat.GetObject(templatedb.LayerTableId, OpenMode.ForRead)
                        If layt.Has(newitem.GraphObject.AcadLayer) Then
                            Dim lyr As LayerTableRecord = tat.GetObject(layt.Item(newitem.GraphObject.AcadLayer), OpenMode.ForRead)
                            Dim lto As LayerTableRecord = ta.GetObject(ISHAcTools.createLayer(ta, doc.Database, newitem.GraphObject.AcadLayer, 7, -1, 0, "", True, True, 0), OpenMode.ForWrite)
                            layid = lto.ObjectId
                            lto.LineWeight = lyr.LineWeight
                            lto.Color = lyr.Color
                            lto.IsPlottable = lyr.IsPlottable
                        End If
                        tat.Dispose()
                        ' CloseInput(True) reads the whole file in and releases it before the
                        ' database is disposed.
                        templatedb.CloseInput(True)
                    Catch ex As Exception

                    Finally
                        If Not tat Is Nothing Then tat.Dispose()
                        templatedb.Dispose()
                    End Try
                Else
                    layid = layer.Id
                End If
                ' The scale is taken from the group instance with Z fixed at 1, and the rotation
                ' is converted from degrees to radians. A graph object of another type fails the
                ' cast and ends the method through the Catch.
                Dim blkScale As New Scale3d(CType(newitem.GraphObject, ISHGGroupInstance).ScaleX, CType(newitem.GraphObject, ISHGGroupInstance).ScaleY, 1)
                Dim myBlkID As ObjectId = ISHAcTools.BlockRefInsert(ta, modelspace, blkname, blkdwg, New Point3d(newitem.GraphObject.X, newitem.GraphObject.Y, 0), layid, blkScale, CType(newitem.GraphObject, ISHGGroupInstance).Rotation / 180 * Math.PI, True, ISHMessaging.MsgTypes.All)
                Dim myBlk As BlockReference = ta.GetObject(myBlkID, OpenMode.ForWrite)

                ' Each attribute of the new block is found by tag. It takes the width factor,
                ' height and rotation of the source attribute and is moved to the block position
                ' plus the attribute's X and Y. Example: a block at (100,50) and an attribute
                ' offset of (2,-1) place the attribute at (102,49).
                For Each att As ISHGAttribute In CType(newitem.GraphObject, ISHGGroupInstance).Attributes
                    Dim bcoll As AttributeCollection = myBlk.AttributeCollection
                    Dim atref As AttributeReference = ISHAcTools.BlockRefGetAttRef(ta, bcoll, att.AcadTag.ToString, OpenMode.ForWrite)
                    If Not atref Is Nothing Then
                        atref.WidthFactor = att.WidthFactor
                        atref.Height = att.TextHeight
                        atref.Rotation = att.Rotation / 180 * Math.PI
                        Dim v As Vector3d = New Vector3d(myBlk.Position.X + att.X - atref.Position.X, myBlk.Position.Y + att.Y - atref.Position.Y, 0)
                        Dim mt As New Matrix3d
                        mt = Matrix3d.Displacement(v)
                        atref.TransformBy(mt)
                    End If
                Next

                ' A circle marks the new block. Its radius equals the block's extents diagonal, so
                ' a block with extents (0,0) to (3,4) gets radius 5. The circle goes on the same
                ' layer as the block.
                Dim dbcenter As New Circle

                dbcenter.Center = myBlk.Position
                dbcenter.Normal = New Vector3d(0, 0, 1)
                dbcenter.Radius = mMath.GetDist2d(myBlk.GeometricExtents.MinPoint, myBlk.GeometricExtents.MaxPoint)
                dbcenter.LayerId = layid
                modelspace.AppendEntity(dbcenter)
                ta.AddNewlyCreatedDBObject(dbcenter, True)
                ' AttachedObjects is cast to ISHGraphNode, and each key of its theme field values
                ' is written to the block attribute of that name.
                Dim graphNode As ISHGraphNode = CType(newitem.GraphObject.AttachedObjects, ISHGraphNode)
                For Each key As String In graphNode.ThemeFieldValColl.Keys
                    Dim bcoll As AttributeCollection = myBlk.AttributeCollection
                    ISHAcTools.BlockRefSetAttValue(ta, bcoll, key, graphNode.ThemeFieldValColl.Item(key), False, False)

                Next

            End If

        Catch ex As Exception
            ISHMessaging.MessageAdd("Fehler beim Ausführen von Änderungen", "DrawChange", ex, ISHMessaging.MsgTypes.All, False, Nothing)
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Draws previews of a node's change on the markup change layer in model space, leaving the
    ''' original entities as they are. A move becomes a tapered arrow from the old to the new
    ''' position, and a rotation becomes a curved arrow. An attribute value change becomes a text at
    ''' the attribute's place, and a new item becomes an inserted block with a marking circle. All
    ''' entities are added to the caller's transaction. Errors are logged and swallowed, so a caller
    ''' looping over nodes goes on to the next one.
    ''' </summary>
    Private Sub DrawChange(ByVal doc As Document, ByVal ta As Transaction, ByVal tDrawNode As MarkupBaseNode)

        Dim lastID As Long = ISHMessaging.MessagesLastID(ISHMessaging.MsgTypes.All)
        Try

            ' The change layer is named MarkupPraefix plus "_CHANGE", so the lock, unlock and
            ' delete routines that match the prefix also cover it.
            Dim myLayer As ObjectId = ISHAcTools.createLayer(ta, doc.Database, MarkupPraefix & "_CHANGE", 1, -1, 0, "", False, True, 50)

            Dim blk As BlockTableRecord = ISHAcTools.getModelSpace(ta, doc.Database, OpenMode.ForWrite)
            If TypeOf tDrawNode Is MarkupElementChangeNode Then
                If Not CType(tDrawNode, MarkupElementChangeNode).ChangedData.NewPosition Is Nothing Then
                    'hier soll die Richtungspfeile gezeichnet werden.
                    If TypeOf CType(tDrawNode, MarkupElementChangeNode).ChangedData.GraphObject Is ISHGGroupInstance OrElse TypeOf CType(tDrawNode, MarkupElementChangeNode).ChangedData.GraphObject Is ISHGIcon Then
                        Dim p1 As Point2d = mMath.ISHPnt2P2D(CType(tDrawNode, MarkupElementChangeNode).ChangedData.OldPosition)
                        Dim p2 As Point2d = mMath.ISHPnt2P2D(CType(tDrawNode, MarkupElementChangeNode).ChangedData.NewPosition)
                        ' The arrow has three vertices, with p3 three quarters of the way from p1
                        ' to p2. The first segment is a shaft of constant width w, and the second
                        ' tapers from 3w to 0 to form the head. Example: p1 (0,0) and p2 (40,0)
                        ' give w 4 and p3 (30,0): a 4-wide shaft to x=30, then a 12-wide head
                        ' ending at (40,0).
                        Dim p3 As New Point2d(p1.X + ((p2.X - p1.X) * 0.75), p1.Y + ((p2.Y - p1.Y) * 0.75))
                        Dim dist As Double = mMath.GetDist2d(p1, p2)
                        ' When p1 equals p2, the distance and the width are both 0, and the arrow
                        ' has no length.
                        Dim w As Double = dist / 10
                        Dim hpl1 As New Polyline
                        hpl1.AddVertexAt(0, p1, 0, w, w)
                        hpl1.AddVertexAt(1, p3, 0, 3 * w, 0)
                        hpl1.AddVertexAt(2, p2, 0, 0, 0)
                        hpl1.LayerId = myLayer
                        blk.AppendEntity(hpl1)
                        ta.AddNewlyCreatedDBObject(hpl1, True)
                    ElseIf TypeOf CType(tDrawNode, MarkupElementChangeNode).ChangedData.GraphObject Is ISHGAttribute Then
                        ' For attributes, OldPosition and NewPosition are offsets from the owning
                        ' block's insertion point, so both are shifted by the block position
                        ' before the arrow is drawn as above.
                        Dim myHandle As New Handle(CLng("&h" & CType(tDrawNode, MarkupElementChangeNode).ChangedData.GraphObject.AcadHandle))
                        Dim myId As ObjectId = doc.Database.GetObjectId(False, myHandle, 0)
                        Dim myAttRef As AttributeReference = ta.GetObject(myId, OpenMode.ForRead)
                        Dim myBlk As BlockReference = ta.GetObject(myAttRef.OwnerId, OpenMode.ForRead)

                        Dim offset As New Point2d(myBlk.Position.X, myBlk.Position.Y)

                        Dim p1 As Point2d = mMath.ISHPnt2P2D(CType(tDrawNode, MarkupElementChangeNode).ChangedData.OldPosition)
                        p1 = New Point2d(p1.X + offset.X, p1.Y + offset.Y)
                        Dim p2 As Point2d = mMath.ISHPnt2P2D(CType(tDrawNode, MarkupElementChangeNode).ChangedData.NewPosition)
                        p2 = New Point2d(p2.X + offset.X, p2.Y + offset.Y)

                        Dim p3 As New Point2d(p1.X + ((p2.X - p1.X) * 0.75), p1.Y + ((p2.Y - p1.Y) * 0.75))
                        Dim dist As Double = mMath.GetDist2d(p1, p2)
                        Dim w As Double = dist / 10
                        Dim hpl1 As New Polyline
                        hpl1.AddVertexAt(0, p1, 0, w, w)
                        hpl1.AddVertexAt(1, p3, 0, 3 * w, 0)
                        hpl1.AddVertexAt(2, p2, 0, 0, 0)
                        hpl1.LayerId = myLayer
                        blk.AppendEntity(hpl1)
                        ta.AddNewlyCreatedDBObject(hpl1, True)
                    End If
                End If
                'Rotation
                If Not CType(tDrawNode, MarkupElementChangeNode).ChangedData.NewRotation = CType(tDrawNode, MarkupElementChangeNode).ChangedData.OldRotation Then


                    ' A rotation is drawn as a curved arrow about the insertion point, sweeping
                    ' from OldRotation to NewRotation with the head on the last quarter.
                    If TypeOf CType(tDrawNode, MarkupElementChangeNode).ChangedData.GraphObject Is ISHGGroupInstance Then
                        Dim ent As Entity = ta.GetObject(doc.Database.GetObjectId(False, New Handle(CLng("&h" & CType(tDrawNode, MarkupElementChangeNode).ChangedData.GraphObject.AcadHandle)), 0), OpenMode.ForWrite)

                        Dim br As BlockReference = ent
                        ' If the extents cannot be computed, the diagonal falls back to 5, which
                        ' gives an arc radius of about 1.67 and a shaft width of about 0.17.
                        Dim bwidth = 5.0#

                        Try
                            Dim min = br.GeometricExtents.MinPoint
                            Dim max = br.GeometricExtents.MaxPoint
                            bwidth = mMath.GetDist2d(min, max)

                        Catch ex As Exception

                        End Try

                        Dim _height As Double = bwidth / 30

                        Dim _oldmt As Matrix3d = Matrix3d.Rotation(CType(tDrawNode, MarkupElementChangeNode).ChangedData.OldRotation / 180 * Math.PI, New Vector3d(0, 0, 1), br.Position)
                        Dim _newmt As Matrix3d = Matrix3d.Rotation(CType(tDrawNode, MarkupElementChangeNode).ChangedData.NewRotation / 180 * Math.PI, New Vector3d(0, 0, 1), br.Position)
                        ' mrotnew lies three quarters of the way from OldRotation to NewRotation,
                        ' so mrotRad1 covers the first 75 % of the turn and mrotRad2 the last 25
                        ' %. Example: old 0 and new 80 give mrotnew 60, with mrotRad1 equal to 60°
                        ' and mrotRad2 equal to 20°, both in radians.
                        Dim mrot As Double = CType(tDrawNode, MarkupElementChangeNode).ChangedData.NewRotation - CType(tDrawNode, MarkupElementChangeNode).ChangedData.OldRotation
                        Dim mrotnew As Double = CType(tDrawNode, MarkupElementChangeNode).ChangedData.OldRotation + ((CType(tDrawNode, MarkupElementChangeNode).ChangedData.NewRotation - CType(tDrawNode, MarkupElementChangeNode).ChangedData.OldRotation) * 0.75)
                        Dim mrotdelta As Double = mrotnew - CType(tDrawNode, MarkupElementChangeNode).ChangedData.OldRotation
                        Dim _midmt As Matrix3d = Matrix3d.Rotation(mrotnew / 180 * Math.PI, New Vector3d(0, 0, 1), br.Position)
                        Dim mrotRad1 As Double = mrotdelta / 180 * Math.PI
                        Dim mrotRad2 As Double = (mrot - mrotdelta) / 180 * Math.PI


                        ' The arc lies at a distance of one third of the extents' diagonal from
                        ' the insertion point. _point0 lies along +X; _point1, _point2 and _point3
                        ' are that point rotated about the insertion point by OldRotation, mrotnew
                        ' and NewRotation. Example: a diagonal of 30 gives radius 10 and a shaft
                        ' width of 1.
                        Dim _point0 As New Point3d(br.Position.X + bwidth / 3, br.Position.Y, 0)
                        Dim _point1 As Point3d = _point0.TransformBy(_oldmt)
                        Dim _point2 As Point3d = _point0.TransformBy(_midmt)
                        Dim _point3 As Point3d = _point0.TransformBy(_newmt)
                        Dim _poly As New Polyline


                        ' A polyline bulge is the tangent of a quarter of the included angle, so
                        ' each segment is an arc sweeping exactly its share of the turn; 60° gives
                        ' tan(15°) ≈ 0.268 and 20° gives tan(5°) ≈ 0.087. A positive value bends
                        ' counterclockwise, matching a positive rotation about +Z.
                        Dim _bulge1 As Double = Math.Tan(mrotRad1 / 4)
                        Dim _bulge2 As Double = Math.Tan(mrotRad2 / 4)
                        ' As with the move arrow, the first arc has a constant width, and the
                        ' second tapers from three times that width to 0 to form the head.
                        _poly.AddVertexAt(0, New Point2d(_point1.X, _point1.Y), _bulge1, _height, _height)
                        _poly.AddVertexAt(1, New Point2d(_point2.X, _point2.Y), _bulge2, 3 * _height, 0)
                        _poly.AddVertexAt(2, New Point2d(_point3.X, _point3.Y), 0, 0, 0)
                        _poly.LayerId = myLayer
                        blk.AppendEntity(_poly)
                        ta.AddNewlyCreatedDBObject(_poly, True)

                    ElseIf TypeOf CType(tDrawNode, MarkupElementChangeNode).ChangedData.GraphObject Is ISHGAttribute Then

                        Dim myHandle As New Handle(CLng("&h" & CType(tDrawNode, MarkupElementChangeNode).ChangedData.GraphObject.AcadHandle))
                        Dim myId As ObjectId = doc.Database.GetObjectId(False, myHandle, 0)
                        Dim myAttRef As AttributeReference = ta.GetObject(myId, OpenMode.ForRead)
                        Dim myBlk As BlockReference = ta.GetObject(myAttRef.OwnerId, OpenMode.ForRead)

                        ' Uses the same fallback of 5 and the same arc geometry as for blocks, but
                        ' the size comes from the owning block's extents.
                        Dim bwidth = 5.0#

                        Try
                            Dim min = myBlk.GeometricExtents.MinPoint
                            Dim max = myBlk.GeometricExtents.MaxPoint
                            bwidth = mMath.GetDist2d(min, max)

                        Catch ex As Exception

                        End Try

                        Dim _height As Double = bwidth / 30

                        Dim _oldmt As Matrix3d = Matrix3d.Rotation(CType(tDrawNode, MarkupElementChangeNode).ChangedData.OldRotation / 180 * Math.PI, New Vector3d(0, 0, 1), myBlk.Position)
                        Dim _newmt As Matrix3d = Matrix3d.Rotation(CType(tDrawNode, MarkupElementChangeNode).ChangedData.NewRotation / 180 * Math.PI, New Vector3d(0, 0, 1), myBlk.Position)
                        Dim mrot As Double = CType(tDrawNode, MarkupElementChangeNode).ChangedData.NewRotation - CType(tDrawNode, MarkupElementChangeNode).ChangedData.OldRotation
                        Dim mrotnew As Double = CType(tDrawNode, MarkupElementChangeNode).ChangedData.OldRotation + ((CType(tDrawNode, MarkupElementChangeNode).ChangedData.NewRotation - CType(tDrawNode, MarkupElementChangeNode).ChangedData.OldRotation) * 0.75)
                        Dim mrotdelta As Double = mrotnew - CType(tDrawNode, MarkupElementChangeNode).ChangedData.OldRotation
                        Dim _midmt As Matrix3d = Matrix3d.Rotation(mrotnew / 180 * Math.PI, New Vector3d(0, 0, 1), myBlk.Position)
                        Dim mrotRad1 As Double = mrotdelta / 180 * Math.PI
                        Dim mrotRad2 As Double = (mrot - mrotdelta) / 180 * Math.PI


                        ' For attributes, the arc's first point lies beside the attribute's
                        ' position, and all three turn about the owning block's insertion point.
                        Dim _point0 As New Point3d(myAttRef.Position.X + bwidth / 3, myAttRef.Position.Y, 0)
                        Dim _point1 As Point3d = _point0.TransformBy(_oldmt)
                        Dim _point2 As Point3d = _point0.TransformBy(_midmt)
                        Dim _point3 As Point3d = _point0.TransformBy(_newmt)
                        Dim _poly As New Polyline


                        Dim _bulge1 As Double = Math.Tan(mrotRad1 / 4)
                        Dim _bulge2 As Double = Math.Tan(mrotRad2 / 4)
                        _poly.AddVertexAt(0, New Point2d(_point1.X, _point1.Y), _bulge1, _height, _height)
                        _poly.AddVertexAt(1, New Point2d(_point2.X, _point2.Y), _bulge2, 3 * _height, 0)
                        _poly.AddVertexAt(2, New Point2d(_point3.X, _point3.Y), 0, 0, 0)
                        _poly.LayerId = myLayer
                        blk.AppendEntity(_poly)
                        ta.AddNewlyCreatedDBObject(_poly, True)
                    End If
                End If
                ' An attribute value change is previewed as a new DBText carrying NewValue, with
                ' the attribute's style, height, rotation and position, so old and new text appear
                ' in the same place. A Nothing NewValue draws nothing.
                If Not (CType(tDrawNode, MarkupElementChangeNode).ChangedData.PropertyName = String.Empty) Then
                    Dim atext As MarkupElementChangeNode = tDrawNode
                    If Not atext.ChangedData.NewValue Is Nothing Then
                        Dim bokay As Boolean = False
                        Dim oid As ObjectId
                        Try
                            ' The object's own AcadHandle is used for group instances and when
                            ' AcadBlockHandle is empty or Nothing, since VB string equality treats
                            ' Nothing as empty. Otherwise AcadBlockHandle names the block.
                            If TypeOf atext.ChangedData.GraphObject Is ISHGGroupInstance OrElse atext.ChangedData.GraphObject.AcadBlockHandle = String.Empty Then
                                oid = doc.Database.GetObjectId(False, New Handle(CLng("&h" & atext.ChangedData.GraphObject.AcadHandle)), 0)
                            Else
                                oid = doc.Database.GetObjectId(False, New Handle(CLng("&h" & atext.ChangedData.GraphObject.AcadBlockHandle)), 0)
                            End If
                            bokay = True
                            If atext.ChangedData.NewValue Is Nothing Then bokay = False
                        Catch ex As Exception
                            bokay = False
                        End Try
                        ' A handle that cannot be resolved is logged as a missing block instead of
                        ' raising.
                        If bokay Then
                            Dim br As Entity = ta.GetObject(oid, OpenMode.ForRead)
                            Dim blkref As BlockReference = br
                            If Not blkref Is Nothing AndAlso TypeOf blkref Is BlockReference Then
                                Dim atref As AttributeReference = ISHAcTools.BlockRefGetAttRef(ta, blkref.AttributeCollection, atext.ChangedData.PropertyName, OpenMode.ForRead)
                                If Not atref Is Nothing Then
                                    Dim atdbtext As DBText = New DBText
                                    atdbtext.TextStyleId = atref.TextStyleId
                                    atdbtext.TextString = atext.ChangedData.NewValue.ToString()
                                    atdbtext.LayerId = myLayer
                                    atdbtext.Height = atref.Height
                                    atdbtext.Rotation = atref.Rotation
                                    atdbtext.Position = atref.Position
                                    blk.AppendEntity(atdbtext)
                                    ta.AddNewlyCreatedDBObject(atdbtext, True)
                                Else
                                    ISHMessaging.MessageAdd("Altes Attribut(" & atext.ChangedData.PropertyName & ") ist bei Block mit Handle '&H" & atext.ChangedData.GraphObject.AcadHandle & "' nicht vorhanden.", "Drawchange", Nothing, ISHMessaging.MsgTypes.All, False, Nothing)
                                End If

                            Else
                                ISHMessaging.MessageAdd("Alter Block zu Handle '&H" & atext.ChangedData.GraphObject.AcadHandle & "' konnte nicht gefunden werden.", "Drawchange", Nothing, ISHMessaging.MsgTypes.All, False, Nothing)
                            End If
                        Else
                            ISHMessaging.MessageAdd("Alter Block zu Handle '&H" & atext.ChangedData.GraphObject.AcadHandle & "' konnte nicht gefunden werden.", "Drawchange", Nothing, ISHMessaging.MsgTypes.All, False, Nothing)
                        End If
                    End If

                End If
            ElseIf TypeOf tDrawNode Is MarkupElementNewItemNode Then
                ' A new item is previewed by inserting its block from the template drawing,
                ' marking it with a circle whose radius is the block's extents diagonal, and
                ' filling its attributes with the theme field values.
                Dim mdn As MarkupElementNewItemNode = tDrawNode
                Dim newitem As MarkupNewItem = mdn.ChangedData
                Dim blkname As String = newitem.GraphObject.BlockName
                Dim dwg As String = System.IO.Path.Combine(My.Settings.us_TemplateFolder, newitem.SourceDWG)
                Dim blkScale As New Scale3d(CType(newitem.GraphObject, ISHGGroupInstance).ScaleX, CType(newitem.GraphObject, ISHGGroupInstance).ScaleY, 1)
                ' Unlike ExecuteChange, this puts the block on the change layer, so it is locked
                ' and unlocked with the other markup layers.
                Dim mublk As ObjectId = ISHAcTools.BlockRefInsert(ta, blk, blkname, dwg, New Point3d(newitem.GraphObject.X, newitem.GraphObject.Y, 0), myLayer, blkScale, CType(newitem.GraphObject, ISHGGroupInstance).Rotation / 180 * Math.PI, True, ISHMessaging.MsgTypes.All)
                Dim myBlk As BlockReference = ta.GetObject(mublk, OpenMode.ForWrite)

                'Kreis an die Stelle des TB
                Dim dbcenter As New Circle

                dbcenter.Center = myBlk.Position
                dbcenter.Normal = New Vector3d(0, 0, 1)
                dbcenter.Radius = mMath.GetDist2d(myBlk.GeometricExtents.MinPoint, myBlk.GeometricExtents.MaxPoint)
                dbcenter.LayerId = myLayer
                blk.AppendEntity(dbcenter)
                ta.AddNewlyCreatedDBObject(dbcenter, True)

                Dim graphNode As ISHGraphNode = CType(newitem.GraphObject.AttachedObjects, ISHGraphNode)
                For Each key As String In graphNode.ThemeFieldValColl.Keys
                    Dim bcoll As AttributeCollection = myBlk.AttributeCollection
                    ISHAcTools.BlockRefSetAttValue(ta, bcoll, key, graphNode.ThemeFieldValColl.Item(key), False, False)

                Next
            End If

        Catch ex As Exception
            ISHMessaging.MessageAdd("Fehler beim Darstellen von Änderungen", "DrawChange", ex, ISHMessaging.MsgTypes.All, False, Nothing)
        Finally

        End Try

    End Sub


    ''' <summary>
    ''' Draws all markup elements of a folder onto the layer named by MarkupPraefix, in one
    ''' transaction. On every call the layer is made non-plottable and given a Transparency built
    ''' from 40. Each child is cast to MarkupElementNode; a child of another type throws, and the
    ''' Catch then disposes the transaction without Commit, so nothing from the folder is kept.
    ''' </summary>
    Private Sub DrawLayer(ByVal tMarkupFolder As MarkupFolderNode)
        Dim transact As Transaction = Nothing
        Dim Doc As Document
        Dim DocLock As DocumentLock = Nothing
        Try
            Doc = Core.Application.DocumentManager.MdiActiveDocument
            Dim Database As Database = Doc.Database
            transact = Database.TransactionManager.StartTransaction
            DocLock = Doc.LockDocument
            unlockMarkupLayer(Doc, transact)

            Dim myLayer As ObjectId = ISHAcTools.createLayer(transact, Database, MarkupPraefix, 1, -1, 0, "", True, True, 0)
            Dim layerDef As LayerTableRecord = transact.GetObject(myLayer, OpenMode.ForWrite)
            layerDef.IsPlottable = False
            Dim trans As New Colors.Transparency(40)
            layerDef.Transparency = trans

            For IShape As Integer = 0 To tMarkupFolder.Nodes.Count - 1
                Dim ISHObjekt As ISHGBase = CType(tMarkupFolder.Nodes(IShape), MarkupElementNode).Base
                DrawGrNode(ISHObjekt, Doc, transact, myLayer)
            Next

            lockMarkupLayer(Doc, transact)
            transact.Commit()
            transact.Dispose()
            DocLock.Dispose()

        Catch ex As Exception
            ISHMessaging.MessageAdd("Fehler beim Zeichnen des Markuplayers.", "DrawLayer", ex, ISHMessaging.MsgTypes.All, False, Nothing)
            If Not transact Is Nothing Then transact.Dispose()
            If Not DocLock Is Nothing Then DocLock.Dispose()
            transact = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Draws a single markup element onto the same layer, with the same layer settings as
    ''' DrawLayer, in its own transaction.
    ''' </summary>
    Private Sub DrawMarkup(ByVal tMarkup As MarkupElementNode)
        Dim transact As Transaction = Nothing
        Dim Doc As Document
        Dim DocLock As DocumentLock = Nothing
        Try
            Doc = Core.Application.DocumentManager.MdiActiveDocument
            Dim Database As Database = Doc.Database
            transact = Database.TransactionManager.StartTransaction
            DocLock = Doc.LockDocument
            unlockMarkupLayer(Doc, transact)

            Dim myLayer As ObjectId = ISHAcTools.createLayer(transact, Database, MarkupPraefix, 1, -1, 0, "", True, True, 0)
            Dim layerDef As LayerTableRecord = transact.GetObject(myLayer, OpenMode.ForWrite)
            layerDef.IsPlottable = False
            Dim trans As New Colors.Transparency(40)
            layerDef.Transparency = trans
            Dim ISHObjekt As ISHGBase = tMarkup.Base
            DrawGrNode(ISHObjekt, Doc, transact, myLayer)

            lockMarkupLayer(Doc, transact)
            transact.Commit()
            transact.Dispose()
            DocLock.Dispose()

        Catch ex As Exception
            ISHMessaging.MessageAdd("Fehler beim Zeichnen des Markuplayers.", "DrawLayer", ex, ISHMessaging.MsgTypes.All, False, Nothing)
            If Not transact Is Nothing Then transact.Dispose()
            If Not DocLock Is Nothing Then DocLock.Dispose()
            transact = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Turns one markup graph object into model space entities on layer tLayID within ta: polylines
    ''' and circles, each with an optional solid hatch, single-line text, and icon blocks. Object
    ''' types not listed draw nothing. Any error is swallowed, so the caller's transaction goes on.
    ''' </summary>
    Public Sub DrawGrNode(ByVal grnode As ISHGBase, ByVal doc As Document, ByVal ta As Transaction, ByVal tLayID As ObjectId)
        Try

            Dim blk As BlockTableRecord = ISHAcTools.getModelSpace(ta, doc.Database, OpenMode.ForWrite)
            If TypeOf grnode Is ISHGPolyLine Then
                Dim ms As ISHGPolyLine = CType(grnode, ISHGPolyLine)
                'PL anlegen
                Dim mpl As New Polyline
                For Each pkt As ISHPoint In ms.Points
                    ' Each point is inserted at index 0, so the polyline's vertices run in the
                    ' reverse order of ms.Points; the drawn shape is the same. Bulges and widths
                    ' are 0, which gives straight, thin segments.
                    mpl.AddVertexAt(0, New Point2d(pkt.X, pkt.Y), 0, 0, 0)
                Next
                mpl.LayerId = tLayID
                mpl.Closed = ms.Closed
                ' The polyline is appended to model space and to the transaction before the hatch
                ' is built. The hatch loop refers to it by ObjectId, and that ID exists only once
                ' the polyline is in the database.
                blk.AppendEntity(mpl)
                ta.AddNewlyCreatedDBObject(mpl, True)
                If ms.Filled Then
                    Dim mhatch As New Hatch
                    mhatch.LayerId = tLayID
                    Dim ObjIDS As New ObjectIdCollection
                    ObjIDS.Add(mpl.ObjectId)
                    ' A default loop built from the boundary entity, filled with the predefined
                    ' SOLID pattern.
                    mhatch.AppendLoop(HatchLoopTypes.Default, ObjIDS)
                    mhatch.HatchStyle = HatchStyle.Normal
                    mhatch.SetHatchPattern(HatchPatternType.PreDefined, "SOLID")
                    blk.AppendEntity(mhatch)
                    ta.AddNewlyCreatedDBObject(mhatch, True)
                End If

            ElseIf TypeOf grnode Is ISHGCircle Then
                Dim ms As ISHGCircle = CType(grnode, ISHGCircle)
                Dim mcircle As New Circle(New Point3d(ms.X, ms.Y, 0), New Vector3d(0, 0, 1), ms.Radius)
                mcircle.LayerId = tLayID
                blk.AppendEntity(mcircle)
                ta.AddNewlyCreatedDBObject(mcircle, True)
                If ms.Filled Then
                    Dim mhatch As New Hatch
                    mhatch.LayerId = tLayID
                    Dim ObjIDS As New ObjectIdCollection
                    ObjIDS.Add(mcircle.ObjectId)
                    mhatch.AppendLoop(HatchLoopTypes.Default, ObjIDS)
                    mhatch.HatchStyle = HatchStyle.Normal
                    mhatch.SetHatchPattern(HatchPatternType.PreDefined, "SOLID")
                    blk.AppendEntity(mhatch)
                    ta.AddNewlyCreatedDBObject(mhatch, True)
                End If
            ElseIf TypeOf grnode Is ISHGText Then
                Dim ms As ISHGText = CType(grnode, ISHGText)
                Dim mdbtext As New DBText
                mdbtext.TextString = ms.Text
                mdbtext.LayerId = tLayID
                mdbtext.Position = New Point3d(ms.X, ms.Y, 0)
                mdbtext.Rotation = ms.Rotation / 180 * Math.PI
                ' With a top-left justification, AutoCAD places the text at AlignmentPoint, so it
                ' is set to the same point as Position.
                mdbtext.VerticalMode = TextVerticalMode.TextTop
                mdbtext.HorizontalMode = TextHorizontalMode.TextLeft
                mdbtext.AlignmentPoint = New Point3d(ms.X, ms.Y, 0)

                ' Scaled text keeps its CAD height in drawing units.
                If ms.Scaled Then
                    mdbtext.Height = ms.CadHeight
                Else
                    'Unskaliert, also Immer mit der Schriftgröße 2mm
                    mdbtext.Height = 0.1
                End If
                blk.AppendEntity(mdbtext)
                ta.AddNewlyCreatedDBObject(mdbtext, True)
            ElseIf TypeOf grnode Is ISHGIcon Then
                Dim ms As ISHGIcon = CType(grnode, ISHGIcon)
                ' Icons are inserted only when their block is already defined in the document;
                ' otherwise nothing is drawn for them. The scale is uniform on all three axes, and
                ' the rotation is converted to radians.
                If ISHAcTools.BlockExistsInDocument(ta, doc, grnode.BlockName) Then
                    Dim blkRec As BlockTableRecord = Nothing
                    Dim blkid As ObjectId = ISHAcTools.BlockRefInsert(ta, doc, blkRec, grnode.BlockName, New Point3d(ms.X, ms.Y, ms.Z), tLayID, New Scale3d(ms.Scale, ms.Scale, ms.Scale), ms.Rotation / 180 * Math.PI, True, ISHMessaging.MsgTypes.All)
                End If

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Unlocks every layer whose name matches MarkupPraefix followed by anything under VB Like
    ''' rules, so both the markup layer and the change layer are covered. Every layer is opened for
    ''' write in ta, and the change takes effect only when the caller commits. Errors are logged,
    ''' not raised.
    ''' </summary>
    Public Shared Sub unlockMarkupLayer(ByVal doc As Document, ByVal ta As Transaction)
        Try
            Dim layerTab As LayerTable = ta.GetObject(doc.Database.LayerTableId, OpenMode.ForWrite)
            For Each layerId As ObjectId In layerTab
                Dim layerTableRec As LayerTableRecord = ta.GetObject(layerId, OpenMode.ForWrite)
                If layerTableRec.Name Like MarkupPraefix & "*" Then
                    layerTableRec.IsLocked = False
                End If
            Next
        Catch ex As Exception
            ISHMessaging.MessageAdd("Fehler beim Entsperren der MArkuplayer", "unlockMarkupLayer", ex, ISHMessaging.MsgTypes.All, False, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Mirror of unlockMarkupLayer: locks every layer that matches the prefix. Callers run it just
    ''' before they commit, so the markup layers stay locked between actions.
    ''' </summary>
    Public Shared Sub lockMarkupLayer(ByVal doc As Document, ByVal ta As Transaction)
        Try
            Dim layerTab As LayerTable = ta.GetObject(doc.Database.LayerTableId, OpenMode.ForWrite)
            For Each layerId As ObjectId In layerTab
                Dim layerTableRec As LayerTableRecord = ta.GetObject(layerId, OpenMode.ForWrite)
                If layerTableRec.Name Like MarkupPraefix & "*" Then
                    layerTableRec.IsLocked = True
                End If
            Next
        Catch ex As Exception
            ISHMessaging.MessageAdd("Fehler beim Sperren der MArkuplayer", "lockMarkupLayer", ex, ISHMessaging.MsgTypes.All, False, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Removes all markup from the drawing in one transaction: first the objects that
    ''' ISHAcTools.getSelectionSet returns for the prefix pattern, then every layer whose name
    ''' matches the prefix. The layers are unlocked first so that their objects can be opened for
    ''' write. On any error the transaction is disposed without Commit, so nothing is removed.
    ''' </summary>
    Public Shared Sub DeleteOldMarkups(ByVal doc As Document)
        Dim tas As Transaction = Nothing
        Dim DocLock As DocumentLock = Nothing
        Try
            tas = doc.Database.TransactionManager.StartTransaction
            DocLock = doc.LockDocument
            unlockMarkupLayer(doc, tas)
            Dim sset As SelectionSet = ISHAcTools.getSelectionSet(doc.Editor, MarkupPraefix & "*", False, False, "")
            If Not sset Is Nothing AndAlso sset.Count > 0 Then
                Dim dbcoll As DBObjectCollection = ISHAcTools.SelectionSet_to_DBObjectCollection(sset, tas, OpenMode.ForWrite)
                For Each dbobj As DBObject In dbcoll
                    dbobj.Erase()
                Next
            End If
            Dim lay_tab As LayerTable = tas.GetObject(doc.Database.LayerTableId, OpenMode.ForWrite)
            For Each layerId As ObjectId In lay_tab
                Dim layerTableRec As LayerTableRecord = tas.GetObject(layerId, OpenMode.ForWrite)      ' --- open LayerTableRecord for write
                If layerTableRec.Name Like MarkupPraefix & "*" Then
                    layerTableRec.Erase()                   ' --- erase all layers with names beginning with MarkupPraefix
                End If
            Next
            tas.Commit()
            tas.Dispose()
            DocLock.Dispose()                                       ' --- unlock the document
        Catch ex As Exception
            ISHMessaging.MessageAdd("Fehler beim Löschen Alter MArkUps", "DeleteOldMarkups", ex, ISHMessaging.MsgTypes.All, False, Nothing)
            If Not tas Is Nothing Then tas.Dispose()
            If Not DocLock Is Nothing Then DocLock.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Clears markup from the currently active drawing only.
    ''' </summary>
    Private Sub CMD_Erase_Markups_Click(sender As Object, e As EventArgs) Handles CMD_Erase_Markups.Click
        DeleteOldMarkups(Core.Application.DocumentManager.MdiActiveDocument)

    End Sub

    Private Sub UC_RedliningTree_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed

    End Sub
    Public Sub New()
        InitializeComponent()
        Dim newbutton As New MahApps.Metro.Controls.DropDownButton

    End Sub

    ''' <summary>
    ''' With zoom-on-select checked, selecting a change or new-item node zooms to it at once; markup
    ''' element nodes are zoomed only through their menu.
    ''' </summary>
    Private Sub uc_Markup_SelectionChanged(sender As Object, e As EventArgs) Handles uc_Markup.SelectionChanged
        If chk_ZoomOnSelect.Checked Then
            If TypeOf uc_Markup.SelectedTreeNode Is MarkupElementChangeNode OrElse
                TypeOf uc_Markup.SelectedTreeNode Is MarkupElementNewItemNode Then
                Zoom2Element(sender, e)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Imports header rows into ds. Each row's UID is looked up first, and the first UID already
    ''' present stops the import with False; headers from earlier rows stay inserted. Nothing or an
    ''' empty table gives True. Each row must carry UID, DESCRIPTION, USERNAME, LOGONNAME, CHUID and
    ''' STATE, and conversion errors propagate to the caller.
    ''' </summary>
    Public Function AddHeaders(data As DataTable) As Boolean
        If Not data Is Nothing Then
            If data.Rows.Count > 0 Then
                For Each dr As DataRow In data.Rows
                    ' The UID text is parsed as a Guid; a malformed value throws to the caller.
                    Dim result As DataTable = DBLayer.SelectHeader(ds, New Guid(dr("UID").ToString))
                    If Not result Is Nothing AndAlso result.Rows.Count > 0 Then
                        'Wenn Datensatz bereits existiert, dann abbrechen
                        Return False
                    Else
                        DBLayer.InsertHeader(ds, New Guid(dr("UID").ToString), dr("DESCRIPTION").ToString, dr("USERNAME").ToString, dr("LOGONNAME").ToString, CInt(dr("CHUID")), dr("STATE").ToString, Nothing)
                    End If
                Next
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Inserts or updates each layer row through DBLayer.InsertUpdateLayer, so an existing layer
    ''' does not stop the import, and the result is always True. DATA must hold a byte array, and
    ''' the flag and number columns must convert, or the exception reaches the caller.
    ''' </summary>
    Public Function AddLayers(data As DataTable) As Boolean
        If Not data Is Nothing Then
            If data.Rows.Count > 0 Then
                For Each dr As DataRow In data.Rows
                    DBLayer.InsertUpdateLayer(ds, New Guid(dr("UID").ToString), New Guid(dr("HEADER_UID").ToString), dr("DWG_NAME").ToString, dr("DWF_NAME").ToString, dr("LAYER_NAME").ToString, CType(dr("DATA"), Byte()), dr("STATE").ToString, CShort(dr("CHUID")),
                                              CBool(dr("IS_CHANGE")), CBool(dr("IS_COPY")), CBool(dr("IS_NEW")), dr("COMMENT").ToString, CInt(dr("SORT_NUMBER")))
                Next
            End If
        End If
        Return True
    End Function

    Private Sub cmdSchoCloudDocs_Click(sender As Object, e As EventArgs) Handles cmdSchoCloudDocs.Click
        CloudDownload()
    End Sub

    ''' <summary>
    ''' Lets the user pick a cloud document, reads its data as an XML DataSet and imports the header
    ''' and layer tables it contains. Tables are handled in the DataSet's order, and the loop stops
    ''' after the first False result, so a duplicate header also skips the tables after it. The tree
    ''' is reloaded afterwards in either case. A message from the dialog is raised and shown through
    ''' the Catch.
    ''' </summary>
    Private Sub CloudDownload()
        Try
            If Not CloudServices.CloudServices.CurrentUser Is Nothing Then
                Dim cs As CloudServices.CloudServices = New CloudServices.CloudServices(CloudServices.CloudServices.CurrentUser.URL)
                Dim message As String = Nothing
                Dim doc As ISH.BLL.Documents.Document = CloudServices.Dialogs.GetDocumentDialog_SelectHID(cs, CloudServices.CloudServices.CurrentUser.UserName, CloudServices.CloudServices.CurrentUser.Password, 4224, 13, message, Nothing)


                If message Is Nothing AndAlso Not doc Is Nothing Then
                    Dim stream As New System.IO.MemoryStream(doc.Data)
                    Dim dSet As New DataSet()

                    dSet.ReadXml(stream)

                    Dim result As Boolean = True
                    For Each dtable As DataTable In dSet.Tables
                        If Not result Then
                            Exit For
                        End If
                        If Not dtable Is Nothing Then
                            Select Case dtable.TableName.ToLower
                                ' Table names are compared in lower case, so their casing in the
                                ' XML does not matter.
                                Case "T_MARKUP_HEADER".ToLower
                                    result = AddHeaders(dtable)
                                Case "T_MARKUP_LAYER".ToLower
                                    result = AddLayers(dtable)
                            End Select
                        End If
                    Next

                    If Not result Then
                        MsgBox("Das Markup existiert bereits!",
                          MsgBoxStyle.Information + MsgBoxStyle.OkOnly, Nothing)

                    End If
                    ReloadRedlining()
                ElseIf Not message Is Nothing Then
                    Throw New Exception(message)
                End If
            Else
                MsgBox("Es konnte keine Verbindung zu den CloudServices hergestellt werden, überprüfen Sie Ihre Einstellungen!",
                       MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Nothing)
            End If
        Catch ex As Exception
            MsgBox("Es ist ein Fehler beim Importieren aufgetreten." & vbNewLine & ex.ToString,
                   MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Lets the user choose where to save the upload. The upload runs only if the dialog returns
    ''' the continue flag as the string "True" together with a HID, and it is sent under the
    ''' header's ID. Any result other than -1 marks the header and all its layers CLOSED and reloads
    ''' the tree, while -1 reports a failed export. A Nothing result from the dialog is reported as
    ''' a connection problem.
    ''' </summary>
    Private Sub CloudUpload(headerId As Guid, uploadName As String, description As String)
        Try
            If Not CloudServices.CloudServices.CurrentUser Is Nothing Then
                Dim cs As CloudServices.CloudServices = New CloudServices.CloudServices(CloudServices.CloudServices.CurrentUser.URL)
                Dim cloudInfo As String() = CloudServices.Dialogs.GetSaveDialog(cs, CloudServices.CloudServices.CurrentUser.UserName, CloudServices.CloudServices.CurrentUser.Password, Nothing, uploadName, description, "Bereitstellen")

                If cloudInfo Is Nothing Then
                    MsgBox("Es konnte keine Verbindung zu den CloudServices hergestellt werden, überprüfen Sie Ihre Einstellungen!",
                       MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Nothing)
                Else
                    ' The dialog returns four strings in a fixed order: file name, metadata, HID
                    ' and the continue flag.
                    Dim filename As String = cloudInfo(0)
                    Dim metadata As String = cloudInfo(1)
                    Dim hid As String = cloudInfo(2)
                    Dim cont As String = cloudInfo(3)

                    If cont = "True" Then
                        If hid Is Nothing OrElse String.IsNullOrWhiteSpace(hid) = True Then
                            MsgBox("Es wurde keine HID ausgewählt!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Nothing)
                        Else
                            Dim byteData As Byte() = Nothing

                            Dim loginMessage As String = ""
                            ' Logs in with the current user's credentials right before the upload.
                            cs.Login(CloudServices.CloudServices.CurrentUser.UserName, CloudServices.CloudServices.CurrentUser.Password, loginMessage)
                            byteData = New List(Of Byte)().ToArray()

                            ' The header's Guid is sent in its string form with the upload.
                            Dim dr As Integer = cs.UploadFile(byteData, hid, filename, metadata, 4224, 14, headerId.ToString(), False, "")

                            If dr <> -1 Then
                                DBLayer.UpdateHeaderState(ds, headerId, "CLOSED", 0)
                                DBLayer.UpdateLayerStateByHeaderUid(ds, headerId, "CLOSED", 0)
                                MsgBox("Die Daten wurden erfolgreich exportiert.", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, Nothing)
                                ReloadRedlining()
                            Else

                                MsgBox("Der Export ist fehlgeschlagen!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Nothing)
                            End If
                        End If

                    End If
                End If
            Else
                MsgBox("Es konnte keine Verbindung zu den CloudServices hergestellt werden, überprüfen Sie Ihre Einstellungen!",
                       MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Nothing)
            End If

        Catch ex As Exception
            MsgBox("Es ist ein Fehler beim Exportieren aufgetreten." & vbNewLine & ex.ToString,
                   MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Nothing)
        End Try
    End Sub


End Class
