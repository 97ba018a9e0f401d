' ISH library replacements: small working stand-ins for the maker's message log, graph objects,
' property service, document type and SQL Server data source (SQL Server can't be had: the data
' source opens the SQLite file named by "Data Source").
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports ISH.ISHGeometrics
Imports Mono.Data.Sqlite

Namespace ISH
    Public Class PropertyService
        Private Shared configurationFile As String

        ''' <summary>Keeps where the configuration lies.</summary>
        Public Shared Sub InitializeService(dataDirectory As String, configDirectory As String, fileName As String)
            configurationFile = IO.Path.Combine(configDirectory, fileName)
        End Sub
    End Class
End Namespace

Namespace ISH.BLL.Documents
    Public Class Document
        Public Property Data As Byte()
    End Class
End Namespace

Namespace ISH.XMLStructure
    Public Class ISHSqlServerDS
        Public Property Name As String
        Public Property ConnStr As String
        Friend Connection As SqliteConnection

        Public Sub OpenConnection()
            Connection = New SqliteConnection(ConnStr)
            Connection.Open()
        End Sub
    End Class
End Namespace

Namespace ISH.ISHTools
    ''' <summary>A numbered message log; callers remember the last id and show what came after it.</summary>
    Public Class ISHMessaging
        Public Enum MsgTypes
            All
            Info
            Warning
            [Error]
        End Enum

        Private Class Message
            Public Id As Long
            Public Text, Source As String
            Public Ex As Exception
            Public Type As MsgTypes
        End Class

        Private Shared ReadOnly log As New List(Of Message)

        Public Shared Function MessageAdd(text As String, source As String, ex As Exception, type As MsgTypes, showNow As Boolean, owner As IWin32Window) As Long
            Dim id As Long = MessagesLastID(MsgTypes.All) + 1
            log.Add(New Message With {.Id = id, .Text = text, .Source = source, .Ex = ex, .Type = type})
            If showNow Then MessagesShow(id - 1, type, owner, False, False, False)
            Return id
        End Function

        Public Shared Function MessagesLastID(type As MsgTypes) As Long
            Return log.Where(Function(m) type = MsgTypes.All OrElse m.Type = type).Select(Function(m) m.Id).DefaultIfEmpty(0).Max()
        End Function

        ''' <summary>True where a message came after that id.</summary>
        Public Shared Function MessagesErrOccured(lastId As Long) As Boolean
            Return MessagesLastID(MsgTypes.All) > lastId
        End Function

        ''' <summary>One message box with the messages after that id; the three flags are not modeled.</summary>
        Public Shared Sub MessagesShow(lastId As Long, type As MsgTypes, owner As IWin32Window, details As Boolean, clear As Boolean, silent As Boolean)
            Dim lines = log.Where(Function(m) m.Id > lastId AndAlso (type = MsgTypes.All OrElse m.Type = type)).
                Select(Function(m) m.Source & ": " & m.Text & If(m.Ex Is Nothing, "", vbNewLine & "  " & m.Ex.Message))
            MessageBox.Show(owner, String.Join(vbNewLine, lines), "Meldungen", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Sub
    End Class
End Namespace

Namespace ISH.ISHGeometrics
    Public Class ISHPoint
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
    End Class
End Namespace

Namespace ISH.ISH2DEngine
    ''' <summary>The field values of an object, tag to value.</summary>
    Public Class ISHGraphNode
        Public Property ThemeFieldValColl As New FieldValues
    End Class

    ''' <summary>Written as &lt;field tag="..."&gt;value&lt;/field&gt; elements.</summary>
    Public Class FieldValues
        Inherits Dictionary(Of String, String)
        Implements IXmlSerializable

        Public Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
            Return Nothing
        End Function

        Public Sub ReadXml(reader As XmlReader) Implements IXmlSerializable.ReadXml
            Dim el = XElement.Load(reader.ReadSubtree())
            reader.Skip()
            For Each f In el.Elements("field")
                Me(f.@tag) = f.Value
            Next
        End Sub

        Public Sub WriteXml(writer As XmlWriter) Implements IXmlSerializable.WriteXml
            For Each pair In Me
                writer.WriteStartElement("field")
                writer.WriteAttributeString("tag", pair.Key)
                writer.WriteString(pair.Value)
                writer.WriteEndElement()
            Next
        End Sub
    End Class
End Namespace

Namespace ISH.ISH2DEngine.ISHGraphObjects
    ''' <summary>A graph object; Acad* name its entity and layer in the drawing, angles are in degrees.</summary>
    <XmlInclude(GetType(ISHGText)), XmlInclude(GetType(ISHGPolyLine)), XmlInclude(GetType(ISHGCircle)),
     XmlInclude(GetType(ISHGIcon)), XmlInclude(GetType(ISHGAttribute)), XmlInclude(GetType(ISHGGroupInstance))>
    Public Class ISHGBase
        Public Property AcadHandle As String
        Public Property AcadBlockHandle As String
        Public Property AcadLayer As String
        Public Property BlockName As String
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
        Public Property Rotation As Double
        <XmlElement(GetType(ISHGraphNode))>
        Public Property AttachedObjects As Object
    End Class

    Public Class ISHGText
        Inherits ISHGBase
        Public Property Text As String
        Public Property CadHeight As Double
        Public Property Scaled As Boolean
    End Class

    Public Class ISHGPolyLine
        Inherits ISHGBase
        Public Property Points As New List(Of ISHPoint)
        Public Property Closed As Boolean
        Public Property Filled As Boolean

        ''' <summary>The lower left and upper right corners around the points.</summary>
        Public Function Extends() As ISHPoint()
            Return {New ISHPoint With {.X = Points.Min(Function(p) p.X), .Y = Points.Min(Function(p) p.Y)},
                    New ISHPoint With {.X = Points.Max(Function(p) p.X), .Y = Points.Max(Function(p) p.Y)}}
        End Function
    End Class

    Public Class ISHGCircle
        Inherits ISHGBase
        Public Property Radius As Double
        Public Property Filled As Boolean
    End Class

    Public Class ISHGIcon
        Inherits ISHGBase
        Public Property Scale As Double = 1
    End Class

    ''' <summary>An attribute; X and Y are its offset from the block's insertion point.</summary>
    Public Class ISHGAttribute
        Inherits ISHGBase
        Public Property AcadTag As String
        Public Property WidthFactor As Double = 1
        Public Property TextHeight As Double = 1
    End Class

    Public Class ISHGGroupInstance
        Inherits ISHGBase
        Public Property ScaleX As Double = 1
        Public Property ScaleY As Double = 1
        Public Property Attributes As New List(Of ISHGAttribute)
    End Class
End Namespace
