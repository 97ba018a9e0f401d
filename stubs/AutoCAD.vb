' AutoCAD stand-in: a plain replacement of the host program's API (Autodesk.AutoCAD.*), not AutoCAD.
' It keeps each drawing in memory (layers, block definitions and model-space entities, each with a
' hex handle), reads drawings from its own plain XML form (see README), undoes what a transaction
' did when it is disposed without Commit, refuses to open an entity on a locked layer for write,
' and computes placements and extents, so that what the plug-in does leaves real results.
' Only what the plug-in, the other stubs, the example and the tests call.
Imports System.Xml.Linq
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.ApplicationServices
    Public Class Application
        Public Shared ReadOnly Property AcadApplication As Object = New Global.Autodesk.AutoCAD.Interop.AcadApplication
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document

        ''' <summary>
        ''' forReadOnly is ignored, so the returned document can still be changed. Unlike AutoCAD's
        ''' collection, this one keeps no list of open documents.
        ''' </summary>
        Public Function Open(fileName As String, forReadOnly As Boolean) As Document
            Dim db As New Database(False, True)
            db.ReadDwgFile(fileName, IO.FileShare.Read, True, "")
            Return New Document(IO.Path.GetFullPath(fileName), db)
        End Function
    End Class

    Public Class Document
        Public ReadOnly Property Name As String
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As Editor
        ''' <summary>The COM side of the document: its layouts.</summary>
        Public ReadOnly Property AcadDocument As Object

        Friend Sub New(fileName As String, db As Database)
            Name = fileName
            Database = db
            Editor = New Editor(Me)
            AcadDocument = New Global.Autodesk.AutoCAD.Interop.AcadDocument(db.LayoutName)
        End Sub

        ''' <summary>
        ''' The returned lock holds nothing, and its Dispose does nothing. AutoCAD's lock keeps
        ''' other commands out of the document until it is disposed.
        ''' </summary>
        Public Function LockDocument() As DocumentLock
            Return New DocumentLock
        End Function
    End Class

    Public Class DocumentLock
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core
    Public Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Interop
    Public Class AcadApplication
        ''' <summary>The corners of the last window that ZoomWindow was asked for.</summary>
        Public ZoomMin, ZoomMax As Double()

        ''' <summary>
        ''' Only copies of the two corners are kept, and no view changes. AutoCAD's ZoomWindow zooms
        ''' the active viewport to that window.
        ''' </summary>
        Public Sub ZoomWindow(lowerLeft As Object, upperRight As Object)
            ZoomMin = CType(CType(lowerLeft, Double()).Clone(), Double())
            ZoomMax = CType(CType(upperRight, Double()).Clone(), Double())
        End Sub
    End Class

    Public Class AcadDocument
        Public Property ActiveLayout As AcadLayout
        Public ReadOnly Property Layouts As New AcadLayouts

        Friend Sub New(layoutName As String)
            ActiveLayout = Layouts.Item(layoutName)
        End Sub
    End Class

    Public Class AcadLayouts
        ''' <summary>
        ''' The layouts are fixed as Model and Layout1, whatever the drawing holds. A drawing that
        ''' names any other layout makes First throw when its document is built. AutoCAD reads the
        ''' layouts from the drawing itself.
        ''' </summary>
        Private ReadOnly all As New List(Of AcadLayout) From {New AcadLayout("Model"), New AcadLayout("Layout1")}

        Public Function Item(name As String) As AcadLayout
            Return all.First(Function(l) l.Name = name)
        End Function
    End Class

    Public Class AcadLayout
        Public ReadOnly Property Name As String
        Friend Sub New(layoutName As String)
            Name = layoutName
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.EditorInput
    Public Class Editor
        Friend ReadOnly Document As ApplicationServices.Document
        Friend ImpliedSelection As ObjectId()

        Friend Sub New(doc As ApplicationServices.Document)
            Document = doc
        End Sub

        Public Sub SetImpliedSelection(ids As ObjectId())
            ImpliedSelection = ids
        End Sub
    End Class

    Public Class SelectionSet
        Friend ReadOnly Ids As New List(Of ObjectId)
        Public ReadOnly Property Count As Integer
            Get
                Return Ids.Count
            End Get
        End Property
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Colors
    Public Structure Transparency
        Public ReadOnly Property Alpha As Byte
        Public Sub New(alphaValue As Byte)
            Alpha = alphaValue
        End Sub
    End Structure

    Public Class Color
        Public ReadOnly Property ColorIndex As Short
        Private Sub New(index As Short)
            ColorIndex = index
        End Sub
        Public Shared Function FromColorIndex(index As Short) As Color
            Return New Color(index)
        End Function
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Geometry
    Public Structure Point2d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public Sub New(xValue As Double, yValue As Double)
            X = xValue
            Y = yValue
        End Sub
    End Structure

    Public Structure Point3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Sub New(xValue As Double, yValue As Double, zValue As Double)
            X = xValue
            Y = yValue
            Z = zValue
        End Sub
        Public Function TransformBy(m As Matrix3d) As Point3d
            Return New Point3d(m.A * X + m.B * Y + m.Tx, m.C * X + m.D * Y + m.Ty, Z + m.Tz)
        End Function
    End Structure

    Public Structure Vector3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Sub New(xValue As Double, yValue As Double, zValue As Double)
            X = xValue
            Y = yValue
            Z = zValue
        End Sub
    End Structure

    Public Structure Scale3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Sub New(xValue As Double, yValue As Double, zValue As Double)
            X = xValue
            Y = yValue
            Z = zValue
        End Sub
    End Structure

    Public Structure Extents3d
        Public ReadOnly Property MinPoint As Point3d
        Public ReadOnly Property MaxPoint As Point3d
        Public Sub New(min As Point3d, max As Point3d)
            MinPoint = min
            MaxPoint = max
        End Sub
        ''' <summary>The extents around all the given points.</summary>
        Friend Shared Function Around(points As IEnumerable(Of Point3d)) As Extents3d
            If Not points.Any() Then Throw New InvalidOperationException("eInvalidExtents")
            Return New Extents3d(New Point3d(points.Min(Function(p) p.X), points.Min(Function(p) p.Y), points.Min(Function(p) p.Z)),
                                 New Point3d(points.Max(Function(p) p.X), points.Max(Function(p) p.Y), points.Max(Function(p) p.Z)))
        End Function
    End Structure

    ''' <summary>A placement in the XY plane: x' = A x + B y + Tx, y' = C x + D y + Ty, z' = z + Tz.</summary>
    Public Structure Matrix3d
        Friend A, B, C, D, Tx, Ty, Tz As Double

        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Return New Matrix3d With {.A = 1, .D = 1, .Tx = v.X, .Ty = v.Y, .Tz = v.Z}
        End Function

        ''' <summary>Turns about the axis through center; the stand-in knows the Z axis only.</summary>
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            If axis.Z < 0 Then angle = -angle
            Return Placement(New Point3d(0, 0, 0), New Scale3d(1, 1, 1), angle).About(center)
        End Function

        ''' <summary>Scales, then rotates, then moves the origin to position.</summary>
        Friend Shared Function Placement(position As Point3d, scale As Scale3d, angle As Double) As Matrix3d
            Return New Matrix3d With {.A = scale.X * Math.Cos(angle), .B = -scale.Y * Math.Sin(angle), .Tx = position.X,
                                      .C = scale.X * Math.Sin(angle), .D = scale.Y * Math.Cos(angle), .Ty = position.Y, .Tz = position.Z}
        End Function

        Private Function About(center As Point3d) As Matrix3d
            Dim m As Matrix3d = Me
            m.Tx = center.X - (A * center.X + B * center.Y)
            m.Ty = center.Y - (C * center.X + D * center.Y)
            Return m
        End Function

        Friend ReadOnly Property Angle As Double
            Get
                Return Math.Atan2(C, A)
            End Get
        End Property

        Friend ReadOnly Property ScaleFactor As Double
            Get
                Return Math.Sqrt(A * A + C * C)
            End Get
        End Property
    End Structure
End Namespace

Namespace Autodesk.AutoCAD.DatabaseServices
    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum
    Public Enum HatchLoopTypes
        [Default]
    End Enum
    Public Enum HatchStyle
        Normal
    End Enum
    Public Enum HatchPatternType
        PreDefined
    End Enum
    Public Enum TextVerticalMode
        TextBase
        TextBottom
        TextVerticalMid
        TextTop
    End Enum
    Public Enum TextHorizontalMode
        TextLeft
        TextCenter
        TextRight
    End Enum
    ''' <summary>Line weights in hundredths of a millimetre; negative values are ByLayer and the like.</summary>
    Public Enum LineWeight
        ByLayer = -1
        LineWeight000 = 0
    End Enum

    Public Structure Handle
        Public ReadOnly Property Value As Long
        Public Sub New(handleValue As Long)
            Value = handleValue
        End Sub
    End Structure

    Public Structure ObjectId
        Friend ReadOnly Db As Database
        Friend ReadOnly Value As Long

        Friend Sub New(database As Database, handleValue As Long)
            Db = database
            Value = handleValue
        End Sub

        ''' <summary>The object, or Nothing where the id is null or the object is erased.</summary>
        Friend Function Target() As DBObject
            Dim obj As DBObject = Nothing
            If Db IsNot Nothing Then Db.Objects.TryGetValue(Value, obj)
            Return obj
        End Function
    End Structure

    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)
    End Class

    Public Class DBObjectCollection
        Inherits List(Of DBObject)
    End Class

    Public Class Database
        Implements IDisposable
        Friend Objects As New SortedDictionary(Of Long, DBObject)
        Private ReadOnly reserved As New HashSet(Of Long)
        Friend LayoutName As String = "Model"
        Public ReadOnly Property TransactionManager As TransactionManager
        Public ReadOnly Property LayerTableId As ObjectId
        Friend ReadOnly Property ModelSpaceId As ObjectId

        ''' <summary>
        ''' Both flags are ignored, and the drawing always starts with layer 0 and model space. In
        ''' AutoCAD, buildDefaultDrawing False gives a database left empty for ReadDwgFile to fill.
        ''' </summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            TransactionManager = New TransactionManager(Me)
            Reset()
        End Sub

        ''' <summary>An empty drawing: the layer table with layer 0, and model space.</summary>
        Private Sub Reset()
            Objects.Clear()
            _LayerTableId = Add(New LayerTable, Nothing)
            _ModelSpaceId = Add(New BlockTableRecord With {.Name = "*Model_Space"}, Nothing)
            Add(New LayerTableRecord With {.Name = "0"}, LayerTableId)
        End Sub

        ''' <summary>Adds the object under the next free handle, or the one given.</summary>
        Friend Function Add(obj As DBObject, owner As ObjectId, Optional handleValue As Long = 0) As ObjectId
            If handleValue = 0 Then
                handleValue = 1
                Do While Objects.ContainsKey(handleValue) OrElse reserved.Contains(handleValue)
                    handleValue += 1
                Loop
            End If
            If Objects.ContainsKey(handleValue) Then Throw New InvalidOperationException("eDuplicateHandle " & Hex(handleValue))
            obj.Db = Me
            obj.HandleValue = handleValue
            obj.OwnerValue = owner.Value
            Objects(handleValue) = obj
            Return obj.ObjectId
        End Function

        ''' <summary>
        ''' createIfNotFound and identifier are ignored. An unknown handle throws ArgumentException,
        ''' where AutoCAD throws its own runtime exception with eUnknownHandle.
        ''' </summary>
        Public Function GetObjectId(createIfNotFound As Boolean, objHandle As Handle, identifier As Integer) As ObjectId
            If Not Objects.ContainsKey(objHandle.Value) Then Throw New ArgumentException("eUnknownHandle " & Hex(objHandle.Value))
            Return New ObjectId(Me, objHandle.Value)
        End Function

        Friend Function Owned(Of T As DBObject)(owner As ObjectId) As List(Of T)
            Return Objects.Values.OfType(Of T).Where(Function(o) o.OwnerValue = owner.Value).ToList()
        End Function

        Friend Function FindBlock(blockName As String) As BlockTableRecord
            Return Owned(Of BlockTableRecord)(Nothing).FirstOrDefault(Function(b) String.Equals(b.Name, blockName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Copies a block definition of another drawing into this one.</summary>
        Friend Function ImportBlock(source As BlockTableRecord) As BlockTableRecord
            Dim btr As New BlockTableRecord With {.Name = source.Name}
            Add(btr, Nothing)
            For Each ent As Entity In source.Entities
                Dim copy As Entity = CType(ent.Copy(), Entity)
                copy.LayerId = Nothing
                Add(copy, btr.ObjectId)
            Next
            Return btr
        End Function

        ''' <summary>Reads a drawing in the stand-in's XML form (README); angles there are in degrees.</summary>
        Public Sub ReadDwgFile(fileName As String, share As IO.FileShare, allowCPConversion As Boolean, password As String)
            ' share, allowCPConversion and password are ignored. The whole file is loaded at once,
            ' and what was in the drawing before is cleared by Reset.
            Dim root As XElement = XDocument.Load(fileName).Root
            reserved.Clear()
            For Each h In root.Descendants().Attributes("handle")
                reserved.Add(Convert.ToInt64(h.Value, 16))
            Next
            Reset()
            LayoutName = If(CStr(root.Attribute("layout")), "Model")
            Dim layers As LayerTable = CType(LayerTableId.Target(), LayerTable)
            For Each el In root.Elements("layer")
                Dim ltr As LayerTableRecord = If(layers.Has(CStr(el.@name)), CType(layers.Item(CStr(el.@name)).Target(), LayerTableRecord), New LayerTableRecord With {.Name = el.@name})
                ltr.Color = Color.FromColorIndex(CShort(If(el.@color, "7")))
                ltr.LineWeight = CType(CInt(If(el.@lineweight, "-1")), LineWeight)
                ltr.IsPlottable = CBool(If(el.@plot, "true"))
                ltr.IsLocked = CBool(If(el.@locked, "false"))
                If ltr.Db Is Nothing Then layers.Add(ltr)
            Next
            For Each el In root.Elements("block")
                Dim btr As New BlockTableRecord With {.Name = el.@name}
                Add(btr, Nothing)
                For Each child In el.Elements()
                    btr.AppendEntity(ReadEntity(child))
                Next
            Next
            For Each el In root.Elements().Where(Function(e) e.Name <> "layer" AndAlso e.Name <> "block")
                Dim ent As Entity = ReadEntity(el)
                ent.LayerId = LayerIdOf(If(el.@layer, "0"))
                Add(ent, ModelSpaceId, HandleOf(el))
                Dim br = TryCast(ent, BlockReference)
                If br IsNot Nothing Then
                    For Each att In el.Elements("attrib")
                        Dim attRef As AttributeReference = CType(ReadEntity(att), AttributeReference)
                        attRef.LayerId = ent.LayerId
                        Add(attRef, br.ObjectId, HandleOf(att))
                    Next
                End If
            Next
        End Sub

        ''' <summary>
        ''' Does nothing here. In AutoCAD it loads every object still on disk and, with closeFile
        ''' True, releases the file.
        ''' </summary>
        Public Sub CloseInput(closeFile As Boolean)
        End Sub

        ''' <summary>The drawing was read whole, so no file is held.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Private Shared Function HandleOf(el As XElement) As Long
            Return If(el.@handle Is Nothing, 0L, Convert.ToInt64(el.@handle, 16))
        End Function

        Private Function LayerIdOf(layerName As String) As ObjectId
            Dim layers As LayerTable = CType(LayerTableId.Target(), LayerTable)
            If layers.Has(layerName) Then Return layers.Item(layerName)
            Return layers.Add(New LayerTableRecord With {.Name = layerName})
        End Function

        Private Function ReadEntity(el As XElement) As Entity
            Dim d = Function(attr As String, dflt As Double) If(el.Attribute(attr) Is Nothing, dflt, Double.Parse(el.Attribute(attr).Value, Globalization.CultureInfo.InvariantCulture))
            Dim at As New Point3d(d("x", 0), d("y", 0), 0)
            Dim rad As Double = d("rotation", 0) / 180 * Math.PI
            Select Case el.Name.LocalName
                Case "circle"
                    Return New Circle(at, New Vector3d(0, 0, 1), d("r", 1))
                Case "polyline"
                    Dim pl As New Polyline With {.Closed = CBool(If(el.@closed, "false"))}
                    For Each v In el.Elements("v")
                        pl.AddVertexAt(pl.NumberOfVertices, New Point2d(CDbl(Val(v.@x)), CDbl(Val(v.@y))), 0, 0, 0)
                    Next
                    Return pl
                Case "insert"
                    Return New BlockReference(at, FindBlock(el.@block).ObjectId) With {.Rotation = rad, .ScaleFactors = New Scale3d(d("sx", 1), d("sy", 1), 1)}
                Case Else
                    Dim txt As DBText = If(el.Name = "text", New DBText, If(el.Name = "attdef", CType(New AttributeDefinition With {.Tag = el.@tag}, DBText), New AttributeReference With {.Tag = el.@tag}))
                    txt.Position = at
                    txt.AlignmentPoint = at
                    txt.TextString = If(el.@text, "")
                    txt.Height = d("height", 1)
                    txt.Rotation = rad
                    Return txt
            End Select
        End Function
    End Class

    Public Class TransactionManager
        Private ReadOnly db As Database
        Friend Sub New(database As Database)
            db = database
        End Sub
        Public Function StartTransaction() As Transaction
            Return New Transaction(db)
        End Function
    End Class

    ''' <summary>Keeps a copy of the drawing from its start; Dispose without Commit puts it back.</summary>
    Public Class Transaction
        Implements IDisposable
        Private ReadOnly db As Database
        Private saved As SortedDictionary(Of Long, DBObject)

        Friend Sub New(database As Database)
            db = database
            saved = New SortedDictionary(Of Long, DBObject)
            For Each pair In db.Objects
                saved(pair.Key) = pair.Value.Copy()
            Next
        End Sub

        ''' <summary>
        ''' No open state is tracked. An object got ForRead can still be changed here, where AutoCAD
        ''' throws eNotOpenForWrite when it is modified. Opening the same object twice also gives
        ''' the same instance.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Dim obj As DBObject = id.Target()
            If obj Is Nothing Then Throw New InvalidOperationException("eWasErased")
            Dim layer = If(TypeOf obj Is Entity, TryCast(CType(obj, Entity).LayerId.Target(), LayerTableRecord), Nothing)
            If mode = OpenMode.ForWrite AndAlso layer IsNot Nothing AndAlso layer.IsLocked Then Throw New InvalidOperationException("eOnLockedLayer " & layer.Name)
            Return obj
        End Function

        ''' <summary>
        ''' Does nothing, since every change is undone from the snapshot taken at the start. In
        ''' AutoCAD this call ties the new object to the transaction, so an abort removes it.
        ''' </summary>
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub

        Public Sub Commit()
            saved = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If saved IsNot Nothing Then db.Objects = saved
            saved = Nothing
        End Sub
    End Class

    Public MustInherit Class DBObject
        Friend Db As Database
        Friend HandleValue As Long
        Friend OwnerValue As Long

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId(Db, HandleValue)
            End Get
        End Property

        Public ReadOnly Property Id As ObjectId
            Get
                Return ObjectId
            End Get
        End Property

        Public ReadOnly Property OwnerId As ObjectId
            Get
                Return New ObjectId(Db, OwnerValue)
            End Get
        End Property

        ''' <summary>Removes the object, and what it owns, from its drawing.</summary>
        Public Sub [Erase]()
            ' AutoCAD only flags an object as erased, and needs it open for write first. Here it
            ' is removed at once, with what it owns, so its id resolves to Nothing and it cannot
            ' be unerased.
            For Each child In Db.Owned(Of DBObject)(ObjectId)
                child.Erase()
            Next
            Db.Objects.Remove(HandleValue)
        End Sub

        Friend Overridable Function Copy() As DBObject
            Return CType(MemberwiseClone(), DBObject)
        End Function
    End Class

    Public Class LayerTable
        Inherits DBObject
        Implements IEnumerable

        Private Function Records() As List(Of LayerTableRecord)
            Return Db.Owned(Of LayerTableRecord)(ObjectId)
        End Function

        Public Function Has(layerName As String) As Boolean
            Return Records().Any(Function(r) String.Equals(r.Name, layerName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' A missing name makes First throw InvalidOperationException. AutoCAD's indexer throws its
        ''' own runtime exception with eKeyNotFound.
        ''' </summary>
        Default Public ReadOnly Property Item(layerName As String) As ObjectId
            Get
                Return Records().First(Function(r) String.Equals(r.Name, layerName, StringComparison.OrdinalIgnoreCase)).ObjectId
            End Get
        End Property

        ''' <summary>
        ''' No name check is made, so a second layer with an existing name is added beside the
        ''' first. AutoCAD refuses it with eDuplicateRecordName, and also needs the table open for
        ''' write.
        ''' </summary>
        Public Function Add(record As LayerTableRecord) As ObjectId
            Return Db.Add(record, ObjectId)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Records().Select(Function(r) r.ObjectId).ToList().GetEnumerator()
        End Function
    End Class

    Public Class LayerTableRecord
        Inherits DBObject
        Public Property Name As String
        Public Property IsLocked As Boolean
        Public Property IsPlottable As Boolean = True
        Public Property Transparency As Transparency
        Public Property Color As Color = Color.FromColorIndex(7)
        Public Property LineWeight As LineWeight = LineWeight.ByLayer
    End Class

    Public Class BlockTableRecord
        Inherits DBObject
        Public Property Name As String

        ''' <summary>
        ''' The block record need not be open for write here, as AutoCAD requires. Text is aligned
        ''' at once from its alignment point.
        ''' </summary>
        Public Function AppendEntity(ent As Entity) As ObjectId
            Dim id As ObjectId = Db.Add(ent, ObjectId)
            Dim txt = TryCast(ent, DBText)
            If txt IsNot Nothing Then txt.AdjustAlignment(Db)
            Return id
        End Function

        Friend Function Entities() As List(Of Entity)
            Return Db.Owned(Of Entity)(ObjectId)
        End Function
    End Class

    Public MustInherit Class Entity
        Inherits DBObject
        Public Property LayerId As ObjectId
        Public MustOverride ReadOnly Property GeometricExtents As Extents3d
        Public MustOverride Sub TransformBy(m As Matrix3d)
    End Class

    Public Class Circle
        Inherits Entity
        Public Property Center As Point3d
        Public Property Normal As Vector3d
        Public Property Radius As Double

        Public Sub New()
        End Sub

        Public Sub New(centerPoint As Point3d, normalVector As Vector3d, circleRadius As Double)
            Center = centerPoint
            Normal = normalVector
            Radius = circleRadius
        End Sub

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return New Extents3d(New Point3d(Center.X - Radius, Center.Y - Radius, Center.Z), New Point3d(Center.X + Radius, Center.Y + Radius, Center.Z))
            End Get
        End Property

        ''' <summary>
        ''' The radius takes the matrix's X scale only. A non-uniform scale is applied here without
        ''' error, where AutoCAD refuses it for a circle with eCannotScaleNonUniformly.
        ''' </summary>
        Public Overrides Sub TransformBy(m As Matrix3d)
            Center = Center.TransformBy(m)
            Radius *= m.ScaleFactor
        End Sub
    End Class

    Public Class Polyline
        Inherits Entity
        Private vertices As New List(Of Point2d)
        Public Property Closed As Boolean

        ''' <summary>Keeps the vertex; bulges and widths are not modeled.</summary>
        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            vertices.Insert(index, pt)
        End Sub

        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return vertices.Count
            End Get
        End Property

        Public Function GetPoint2dAt(index As Integer) As Point2d
            Return vertices(index)
        End Function

        ''' <summary>The extents of the vertices; arcs that bulge out past them are not followed.</summary>
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Extents3d.Around(vertices.Select(Function(v) New Point3d(v.X, v.Y, 0)))
            End Get
        End Property

        Public Overrides Sub TransformBy(m As Matrix3d)
            vertices = vertices.Select(Function(v) New Point3d(v.X, v.Y, 0).TransformBy(m)).Select(Function(p) New Point2d(p.X, p.Y)).ToList()
        End Sub

        Friend Overrides Function Copy() As DBObject
            Dim pl As Polyline = CType(MyBase.Copy(), Polyline)
            pl.vertices = New List(Of Point2d)(vertices)
            Return pl
        End Function
    End Class

    Public Class Hatch
        Inherits Entity
        Private loops As New List(Of ObjectId)
        Public Property HatchStyle As HatchStyle
        Public ReadOnly Property PatternName As String

        Public Sub AppendLoop(loopType As HatchLoopTypes, ids As ObjectIdCollection)
            loops.AddRange(ids)
        End Sub

        Public Sub SetHatchPattern(patternType As HatchPatternType, name As String)
            _PatternName = name
        End Sub

        ''' <summary>The extents of the boundary objects that are still there.</summary>
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Extents3d.Around(loops.Select(Function(id) id.Target()).OfType(Of Entity).SelectMany(Function(e) {e.GeometricExtents.MinPoint, e.GeometricExtents.MaxPoint}))
            End Get
        End Property

        ''' <summary>The hatch follows its boundary.</summary>
        Public Overrides Sub TransformBy(m As Matrix3d)
        End Sub

        Friend Overrides Function Copy() As DBObject
            Dim h As Hatch = CType(MyBase.Copy(), Hatch)
            h.loops = New List(Of ObjectId)(loops)
            Return h
        End Function
    End Class

    Public Class DBText
        Inherits Entity
        Public Property TextString As String = ""
        Public Property Position As Point3d
        Public Property AlignmentPoint As Point3d
        Public Property Height As Double = 1
        Public Property Rotation As Double
        Public Property WidthFactor As Double = 1
        Public Property TextStyleId As ObjectId
        Public Property VerticalMode As TextVerticalMode
        Public Property HorizontalMode As TextHorizontalMode

        Public ReadOnly Property IsDefaultAlignment As Boolean
            Get
                Return HorizontalMode = TextHorizontalMode.TextLeft AndAlso VerticalMode = TextVerticalMode.TextBase
            End Get
        End Property

        ''' <summary>Characters are taken to be as wide as the text is high, times the width factor.</summary>
        Private ReadOnly Property Width As Double
            Get
                Return TextString.Length * Height * WidthFactor
            End Get
        End Property

        ''' <summary>Where the alignment is not the default, Position follows from the alignment point.</summary>
        Public Sub AdjustAlignment(db As Database)
            ' db is ignored, so the text style has no part in the position, unlike AutoCAD, where
            ' the style's font decides the text's width.
            If IsDefaultAlignment Then Return
            Dim dx As Double = If(HorizontalMode = TextHorizontalMode.TextRight, -Width, If(HorizontalMode = TextHorizontalMode.TextCenter, -Width / 2, 0))
            Dim dy As Double = If(VerticalMode = TextVerticalMode.TextTop, -Height, If(VerticalMode = TextVerticalMode.TextVerticalMid, -Height / 2, 0))
            Position = New Point3d(dx, dy, 0).TransformBy(Matrix3d.Placement(AlignmentPoint, New Scale3d(1, 1, 1), Rotation))
        End Sub

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim m As Matrix3d = Matrix3d.Placement(Position, New Scale3d(1, 1, 1), Rotation)
                Return Extents3d.Around({New Point3d(0, 0, 0), New Point3d(Width, 0, 0), New Point3d(Width, Height, 0), New Point3d(0, Height, 0)}.Select(Function(p) p.TransformBy(m)))
            End Get
        End Property

        Public Overrides Sub TransformBy(m As Matrix3d)
            Position = Position.TransformBy(m)
            AlignmentPoint = AlignmentPoint.TransformBy(m)
            Rotation += m.Angle
            Height *= m.ScaleFactor
        End Sub
    End Class

    Public Class AttributeReference
        Inherits DBText
        Public Property Tag As String
    End Class

    Public Class AttributeDefinition
        Inherits DBText
        Public Property Tag As String
    End Class

    Public Class AttributeCollection
        Implements IEnumerable
        Private ReadOnly owner As BlockReference

        Friend Sub New(blockRef As BlockReference)
            owner = blockRef
        End Sub

        Public Function AppendAttribute(attRef As AttributeReference) As ObjectId
            Return owner.Db.Add(attRef, owner.ObjectId)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return owner.Db.Owned(Of AttributeReference)(owner.ObjectId).Select(Function(a) a.ObjectId).ToList().GetEnumerator()
        End Function
    End Class

    Public Class BlockReference
        Inherits Entity
        Public Property Position As Point3d
        Public Property Rotation As Double
        Public Property ScaleFactors As New Scale3d(1, 1, 1)
        Public ReadOnly Property BlockTableRecord As ObjectId

        Public Sub New(pos As Point3d, blockId As ObjectId)
            Position = pos
            BlockTableRecord = blockId
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return CType(BlockTableRecord.Target(), BlockTableRecord).Name
            End Get
        End Property

        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Me)
            End Get
        End Property

        ''' <summary>Where the definition's points land in the drawing.</summary>
        Friend ReadOnly Property BlockTransform As Matrix3d
            Get
                Return Matrix3d.Placement(Position, ScaleFactors, Rotation)
            End Get
        End Property

        ''' <summary>The definition's geometry, placed by position, scale and rotation.</summary>
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim placed = CType(BlockTableRecord.Target(), BlockTableRecord).Entities().Where(Function(e) Not TypeOf e Is AttributeDefinition).Select(
                    Function(e)
                        Dim c As Entity = CType(e.Copy(), Entity)
                        c.TransformBy(BlockTransform)
                        Return c.GeometricExtents
                    End Function).ToList()
                Return Extents3d.Around(placed.SelectMany(Function(x) {x.MinPoint, x.MaxPoint}))
            End Get
        End Property

        ''' <summary>Moves the reference and its attributes.</summary>
        Public Overrides Sub TransformBy(m As Matrix3d)
            Position = Position.TransformBy(m)
            Rotation += m.Angle
            ScaleFactors = New Scale3d(ScaleFactors.X * m.ScaleFactor, ScaleFactors.Y * m.ScaleFactor, ScaleFactors.Z)
            If Db Is Nothing Then Return
            For Each att In Db.Owned(Of AttributeReference)(ObjectId)
                att.TransformBy(m)
            Next
        End Sub
    End Class
End Namespace
