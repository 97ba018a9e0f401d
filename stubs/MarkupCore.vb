' Markup.Core replacement: a small working stand-in for the markup tree, its nodes and the data
' layer on T_MARKUP_HEADER and T_MARKUP_LAYER. A layer's DATA is the XmlSerializer form of a list
' of graph objects, of MarkupChange or of MarkupNewItem (README).
Imports System.Xml.Serialization
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.ISHGeometrics
Imports ISH.XMLStructure
Imports Mono.Data.Sqlite
Imports Secure.Interface

Namespace Markup.Core
    Public Class DBLayer
        Private Shared Function Command(ds As ISHSqlServerDS, sql As String, values As Object()) As SqliteCommand
            Dim cmd As New SqliteCommand(sql, ds.Connection)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(TypeOf values(i) Is Guid, values(i).ToString(), values(i)))
            Next
            Return cmd
        End Function

        Private Shared Function Query(ds As ISHSqlServerDS, sql As String, ParamArray values As Object()) As DataTable
            Dim table As New DataTable
            Using cmd = Command(ds, sql, values), reader = cmd.ExecuteReader()
                table.Load(reader)
            End Using
            Return table
        End Function

        Private Shared Sub Execute(ds As ISHSqlServerDS, sql As String, ParamArray values As Object())
            Using cmd = Command(ds, sql, values)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Public Shared Function SelectHeader(ds As ISHSqlServerDS, uid As Guid) As DataTable
            Return Query(ds, "SELECT * FROM T_MARKUP_HEADER WHERE UID = @p0", uid)
        End Function

        Public Shared Function SelectHeaders(ds As ISHSqlServerDS) As DataTable
            Return Query(ds, "SELECT * FROM T_MARKUP_HEADER ORDER BY DESCRIPTION")
        End Function

        Public Shared Function SelectLayers(ds As ISHSqlServerDS, headerUid As Guid) As DataTable
            Return Query(ds, "SELECT * FROM T_MARKUP_LAYER WHERE HEADER_UID = @p0 ORDER BY SORT_NUMBER", headerUid)
        End Function

        Public Shared Sub InsertHeader(ds As ISHSqlServerDS, uid As Guid, description As String, userName As String, logonName As String, chuid As Integer, state As String, transaction As IDbTransaction)
            Execute(ds, "INSERT INTO T_MARKUP_HEADER (UID, DESCRIPTION, USERNAME, LOGONNAME, CHUID, STATE) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                    uid, description, userName, logonName, chuid, state)
        End Sub

        ''' <summary>Inserts the layer, or updates it where its UID exists.</summary>
        Public Shared Sub InsertUpdateLayer(ds As ISHSqlServerDS, uid As Guid, headerUid As Guid, dwgName As String, dwfName As String, layerName As String, data As Byte(),
                                            state As String, chuid As Short, isChange As Boolean, isCopy As Boolean, isNew As Boolean, comment As String, sortNumber As Integer)
            Execute(ds, "INSERT OR REPLACE INTO T_MARKUP_LAYER (UID, HEADER_UID, DWG_NAME, DWF_NAME, LAYER_NAME, DATA, STATE, CHUID, IS_CHANGE, IS_COPY, IS_NEW, COMMENT, SORT_NUMBER) " &
                    "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12)",
                    uid, headerUid, dwgName, dwfName, layerName, data, state, chuid, isChange, isCopy, isNew, comment, sortNumber)
        End Sub

        Public Shared Sub UpdateHeaderState(ds As ISHSqlServerDS, uid As Guid, state As String, chuid As Integer)
            Execute(ds, "UPDATE T_MARKUP_HEADER SET STATE = @p1, CHUID = @p2 WHERE UID = @p0", uid, state, chuid)
        End Sub

        Public Shared Sub UpdateLayerStateByHeaderUid(ds As ISHSqlServerDS, headerUid As Guid, state As String, chuid As Integer)
            Execute(ds, "UPDATE T_MARKUP_LAYER SET STATE = @p1, CHUID = @p2 WHERE HEADER_UID = @p0", headerUid, state, chuid)
        End Sub
    End Class

    ''' <summary>A change that a markup asks for; positions of attributes are offsets from their block.</summary>
    Public Class MarkupChange
        Public Property GraphObject As ISHGBase
        Public Property PropertyName As String
        Public Property NewValue As String
        Public Property OldPosition As ISHPoint
        Public Property NewPosition As ISHPoint
        Public Property OldRotation As Double
        Public Property NewRotation As Double
        Public Property IsDeleted As Boolean
    End Class

    ''' <summary>A block to insert from the drawing SourceDWG.</summary>
    Public Class MarkupNewItem
        Public Property GraphObject As ISHGBase
        Public Property SourceDWG As String
        Public Property Definition As New MarkupItemDefinition
    End Class

    Public Class MarkupItemDefinition
        ''' <summary>The lower left and upper right corners of the block.</summary>
        Public Property Extents As ISHPoint()
    End Class

    Public MustInherit Class MarkupBaseNode
        Inherits TreeNode
        Protected Sub New(nodeText As String, menu As ContextMenuStrip)
            MyBase.New(nodeText)
            ContextMenuStrip = menu
        End Sub
    End Class

    Public Class MarkupHeaderNode
        Inherits MarkupBaseNode
        Public ReadOnly Property Uid As Guid
        Public ReadOnly Property Description As String
        Public Sub New(headerUid As Guid, headerDescription As String, state As String, menu As ContextMenuStrip)
            MyBase.New(headerDescription & " (" & state & ")", menu)
            Uid = headerUid
            Description = headerDescription
        End Sub
    End Class

    ''' <summary>One layer row of a header: markups, changes or new items.</summary>
    Public Class MarkupFolderNode
        Inherits MarkupBaseNode
        Public Sub New(layerName As String, menu As ContextMenuStrip)
            MyBase.New(layerName, menu)
        End Sub
    End Class

    Public Class MarkupElementNode
        Inherits MarkupBaseNode
        Public ReadOnly Property Base As ISHGBase
        Public ReadOnly Property DWGName As String
        Public Sub New(graphObject As ISHGBase, dwg As String, menu As ContextMenuStrip)
            MyBase.New(graphObject.GetType().Name, menu)
            Base = graphObject
            DWGName = dwg
        End Sub
    End Class

    Public Class MarkupElementChangeNode
        Inherits MarkupBaseNode
        Public ReadOnly Property ChangedData As MarkupChange
        Public ReadOnly Property DWGName As String
        Public Sub New(change As MarkupChange, dwg As String, menu As ContextMenuStrip)
            MyBase.New(change.GraphObject.GetType().Name & " " & change.GraphObject.AcadHandle & " " & change.PropertyName, menu)
            ChangedData = change
            DWGName = dwg
        End Sub
    End Class

    Public Class MarkupElementNewItemNode
        Inherits MarkupBaseNode
        Public ReadOnly Property ChangedData As MarkupNewItem
        Public ReadOnly Property DWGName As String
        Public Sub New(item As MarkupNewItem, dwg As String, menu As ContextMenuStrip)
            MyBase.New(item.GraphObject.BlockName, menu)
            ChangedData = item
            DWGName = dwg
        End Sub
    End Class

    ''' <summary>The markups of the database as a tree; a right-click selects a node and shows the menu of its type.</summary>
    Public Class ucMarkupTree
        Inherits UserControl
        Private WithEvents tree As New TreeView With {.Dock = DockStyle.Fill, .HideSelection = False}

        Public Property HeaderNodeContextMenu As ContextMenuStrip
        Public Property FolderNodeContextMenu As ContextMenuStrip
        Public Property FolderChangeNodeContextMenu As ContextMenuStrip
        Public Property FolderNewItemContextMenu As ContextMenuStrip
        Public Property ElementNodeContextMenu As ContextMenuStrip
        Public Property ElementChangeNodeContextMenu As ContextMenuStrip
        Public Property ElementNewItemNodeContextMenu As ContextMenuStrip
        Public Property LayerNodeContextMenu As ContextMenuStrip
        Public Property ShowCloudSyncButton As Boolean
        Public Event SelectionChanged As EventHandler

        Public Sub New()
            Controls.Add(tree)
        End Sub

        Public ReadOnly Property SelectedTreeNode As MarkupBaseNode
            Get
                Return TryCast(tree.SelectedNode, MarkupBaseNode)
            End Get
        End Property

        ''' <summary>Every header with its layers by SORT_NUMBER; the policy and the two values are not modeled.</summary>
        Public Sub BuildTree(ds As ISHSqlServerDS, policy As SecurityPolicy, level As Integer, readOnlyTree As Boolean)
            tree.BeginUpdate()
            tree.Nodes.Clear()
            For Each header As DataRow In DBLayer.SelectHeaders(ds).Rows
                Dim hn As New MarkupHeaderNode(New Guid(header("UID").ToString()), header("DESCRIPTION").ToString(), header("STATE").ToString(), HeaderNodeContextMenu)
                For Each layer As DataRow In DBLayer.SelectLayers(ds, hn.Uid).Rows
                    hn.Nodes.Add(FolderNode(layer))
                Next
                tree.Nodes.Add(hn)
            Next
            tree.EndUpdate()
        End Sub

        Private Function FolderNode(layer As DataRow) As MarkupFolderNode
            Dim dwg As String = layer("DWG_NAME").ToString()
            Dim data = TryCast(layer("DATA"), Byte())
            Dim folder As MarkupFolderNode
            If CBool(layer("IS_NEW")) Then
                folder = New MarkupFolderNode(layer("LAYER_NAME").ToString(), FolderNewItemContextMenu)
                For Each item In Read(Of List(Of MarkupNewItem))(data)
                    folder.Nodes.Add(New MarkupElementNewItemNode(item, dwg, ElementNewItemNodeContextMenu))
                Next
            ElseIf CBool(layer("IS_CHANGE")) Then
                folder = New MarkupFolderNode(layer("LAYER_NAME").ToString(), FolderChangeNodeContextMenu)
                For Each change In Read(Of List(Of MarkupChange))(data)
                    folder.Nodes.Add(New MarkupElementChangeNode(change, dwg, ElementChangeNodeContextMenu))
                Next
            Else
                folder = New MarkupFolderNode(layer("LAYER_NAME").ToString(), FolderNodeContextMenu)
                For Each obj In Read(Of List(Of ISHGBase))(data)
                    folder.Nodes.Add(New MarkupElementNode(obj, dwg, ElementNodeContextMenu))
                Next
            End If
            Return folder
        End Function

        Private Shared Function Read(Of T As New)(data As Byte()) As T
            If data Is Nothing Then Return New T
            Return CType(New XmlSerializer(GetType(T)).Deserialize(New IO.MemoryStream(data)), T)
        End Function

        Private Sub tree_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles tree.NodeMouseClick
            If e.Button = MouseButtons.Right Then tree.SelectedNode = e.Node
        End Sub

        Private Sub tree_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles tree.AfterSelect
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace
