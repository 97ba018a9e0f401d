Imports System.IO
Imports System.Xml.Serialization
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports ISH.ISHAcadConn
Imports ISH.XMLStructure
Imports Markup.Core
Imports Mono.Data.Sqlite

''' <summary>
''' Joins UC_RedliningTree as the example program does: a SQLite database made from the shipped
''' schema, a drawing and a template drawing in the stand-in's form, a cloud folder, the control on a
''' shown form. Drives it as a user does and answers its modal boxes itself.
''' </summary>
Public Class Harness
    Implements IDisposable

    Public Const Plan As String =
        "<drawing layout='Layout1'><layer name='PIPES' color='3'/>
          <block name='VALVE'><polyline closed='true'><v x='-3' y='-4'/><v x='3' y='-4'/><v x='3' y='4'/><v x='-3' y='4'/></polyline>
            <attdef tag='NR' text='?' x='2' y='0'/></block>
          <insert handle='1A0' layer='PIPES' block='VALVE' x='100' y='50'><attrib handle='1A1' tag='NR' text='V-1' x='102' y='50'/></insert>
          <circle handle='1B0' layer='PIPES' x='10' y='10' r='2'/></drawing>"
    Public Const Template As String =
        "<drawing><layer name='EQUIP' color='5' lineweight='35' plot='false'/>
          <block name='PUMP'><circle x='0' y='0' r='3'/><attdef tag='ID' text='?' x='0' y='-5'/></block></drawing>"

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "rkv-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly DrawingFile As String = Path.Combine(Folder, "plan.dwg")
    Public ReadOnly TemplateFile As String = Path.Combine(Folder, "template.dwg")
    Public ReadOnly CloudFolder As String = Path.Combine(Folder, "cloud")
    Public ReadOnly DbFile As String = Path.Combine(Folder, "markup.db")
    Public ReadOnly Data As New ISHSqlServerDS
    Public ReadOnly Host As New Form
    Public ReadOnly Control As New UC_RedliningTree With {.Dock = DockStyle.Fill}
    Private layers As Integer

    Public Sub New()
        Directory.CreateDirectory(CloudFolder)
        File.WriteAllText(DrawingFile, Plan)
        File.WriteAllText(TemplateFile, Template)
        Using conn As New SqliteConnection("Data Source=" & DbFile), cmd As New SqliteCommand(File.ReadAllText(Path.Combine(Path.GetDirectoryName(New Uri(GetType(Harness).Assembly.CodeBase).LocalPath), "schema.sql")), conn)
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using
        Data.ConnStr = "Data Source=" & DbFile
        Data.OpenConnection()
        Core.Application.DocumentManager.MdiActiveDocument = Core.Application.DocumentManager.Open(DrawingFile, False)
        CloudServices.CloudServices.CurrentUser = New CloudServices.CloudUser With {.URL = CloudFolder, .UserName = "test"}
        Host.Controls.Add(Control)
        Host.Show()
        SetSetting("us_TemplateFolder", Folder)
    End Sub

    ''' <summary>Sets one of the control's settings, as its checkbox's binding reaches them.</summary>
    Public Sub SetSetting(name As String, value As Object)
        CType(Control.Controls("chk_ZoomOnSelect").DataBindings(0).DataSource, System.Configuration.ApplicationSettingsBase)(name) = value
    End Sub

    Public Function Init() As Boolean
        Return Control.Init("SQLSERVER;Data Source=" & DbFile)
    End Function

    Public Function AddHeader(description As String) As Guid
        Dim uid As Guid = Guid.NewGuid()
        DBLayer.InsertHeader(Data, uid, description, "user", "logon", 0, "OPEN", Nothing)
        Return uid
    End Function

    ''' <summary>A layer row whose DATA is the XML of the items: graph objects, MarkupChange or MarkupNewItem.</summary>
    Public Function AddLayer(Of T)(header As Guid, name As String, items As List(Of T), Optional dwg As String = Nothing) As Guid
        Dim uid As Guid = Guid.NewGuid()
        Dim xml As New MemoryStream
        Call New XmlSerializer(GetType(List(Of T))).Serialize(xml, items)
        DBLayer.InsertUpdateLayer(Data, uid, header, If(dwg, DrawingFile), "", name, xml.ToArray(), "OPEN", 0,
                                  GetType(T) Is GetType(MarkupChange), False, GetType(T) Is GetType(MarkupNewItem), "", layers)
        layers += 1
        Return uid
    End Function

    Public ReadOnly Property Tree As TreeView
        Get
            Return CType(Control.Controls("uc_Markup").Controls(0), TreeView)
        End Get
    End Property

    ''' <summary>Selects the node at the path of indexes, as a right-click does, and clicks its menu item.</summary>
    Public Sub Menu(item As String, ParamArray path As Integer())
        [Select](path)
        Tree.SelectedNode.ContextMenuStrip.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = item).PerformClick()
    End Sub

    Public Sub [Select](ParamArray path As Integer())
        Dim nodes As TreeNodeCollection = Tree.Nodes
        Dim node As TreeNode = Nothing
        For Each i In path
            node = nodes(i)
            nodes = node.Nodes
        Next
        Tree.SelectedNode = node
    End Sub

    Public Sub Click(controlName As String)
        CType(Control.Controls(controlName), Button).PerformClick()
    End Sub

    ''' <summary>
    ''' Runs the action; each modal form that opens meanwhile gets the next answer. Returns the text of
    ''' each form that opened: its caption, labels and message.
    ''' </summary>
    Public Shared Function Answering(action As Action, ParamArray answers As Action(Of Form)()) As List(Of String)
        Dim seen As New List(Of String)
        Dim handled As New HashSet(Of Form)
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick,
                Sub()
                    For Each f In System.Windows.Forms.Application.OpenForms.Cast(Of Form)().Where(Function(o) o.Modal AndAlso o.Visible AndAlso handled.Add(o)).ToList()
                        seen.Add(f.Text & " " & String.Join(" ", f.GetType().GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
                                 Where(Function(fi) fi.FieldType Is GetType(String)).Select(Function(fi) fi.GetValue(f))))
                        If seen.Count <= answers.Length Then answers(seen.Count - 1)(f) Else Press(DialogResult.OK)(f)
                    Next
                End Sub
            timer.Start()
            action()
        End Using
        Return seen
    End Function

    ''' <summary>Clicks the form's button that gives that result, or that is labelled with it.</summary>
    Public Shared Function Press(result As DialogResult) As Action(Of Form)
        Return Sub(f) Buttons(f).First(Function(b) b.DialogResult = result OrElse b.Text.Replace("&", "") = result.ToString()).PerformClick()
    End Function

    Private Shared Function Buttons(c As Control) As IEnumerable(Of Button)
        Return c.Controls.OfType(Of Button)().Concat(c.Controls.Cast(Of Control)().SelectMany(Function(x) Buttons(x)))
    End Function

    Public Shared ReadOnly Property Doc As Document
        Get
            Return Core.Application.DocumentManager.MdiActiveDocument
        End Get
    End Property

    ''' <summary>Reads the active drawing in a transaction that is disposed afterwards.</summary>
    Public Shared Function Read(Of T)(look As Func(Of Transaction, T)) As T
        Using ta As Transaction = Doc.Database.TransactionManager.StartTransaction()
            Return look(ta)
        End Using
    End Function

    Public Shared Function ByHandle(ta As Transaction, handle As Long) As DBObject
        Return ta.GetObject(Doc.Database.GetObjectId(False, New Handle(handle), 0), OpenMode.ForRead)
    End Function

    ''' <summary>The model-space entities on the layers whose name is Like the pattern.</summary>
    Public Shared Function OnLayer(ta As Transaction, pattern As String) As List(Of DBObject)
        Return ISHAcTools.SelectionSet_to_DBObjectCollection(ISHAcTools.getSelectionSet(Doc.Editor, pattern, False, False, ""), ta, OpenMode.ForRead).ToList()
    End Function

    Public Shared Function Zoom() As Autodesk.AutoCAD.Interop.AcadApplication
        Return CType(Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication, Autodesk.AutoCAD.Interop.AcadApplication)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Dispose()
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
