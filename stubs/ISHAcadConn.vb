' ISH.ISHAcadConn replacement: a small working stand-in for the maker's AutoCAD helper library,
' working on the AutoCAD stand-in. Flags that this replacement does not model are accepted as the
' plug-in passes them and left unused.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports ISH.ISHGeometrics
Imports ISH.ISHTools

Namespace ISH.ISHAcadConn
    Public Class ISHAcTools
        Public Shared Function getModelSpace(ta As Transaction, db As Database, mode As OpenMode) As BlockTableRecord
            Return CType(ta.GetObject(db.ModelSpaceId, mode), BlockTableRecord)
        End Function

        ''' <summary>The id of the layer of that name; a missing one is made with the given colour, plot flag and transparency.</summary>
        Public Shared Function createLayer(ta As Transaction, db As Database, layerName As String, colorIndex As Short, lineWeight As Integer, lineTypeScale As Double,
                                           lineType As String, isPlottable As Boolean, isOn As Boolean, transparency As Integer) As ObjectId
            Dim layers As LayerTable = CType(ta.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)
            If layers.Has(layerName) Then Return layers.Item(layerName)
            Return layers.Add(New LayerTableRecord With {.Name = layerName, .Color = Color.FromColorIndex(colorIndex), .LineWeight = CType(lineWeight, LineWeight),
                                                         .IsPlottable = isPlottable, .Transparency = New Transparency(CByte(transparency))})
        End Function

        ''' <summary>The layer of that name, or Nothing where the drawing lacks it.</summary>
        Public Shared Function getLayerDef(ta As Transaction, db As Database, layerName As String, mode As OpenMode) As LayerTableRecord
            Dim layers As LayerTable = CType(ta.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)
            If Not layers.Has(layerName) Then Return Nothing
            Return CType(ta.GetObject(layers.Item(layerName), mode), LayerTableRecord)
        End Function

        Public Shared Function BlockExistsInDocument(ta As Transaction, doc As Document, blockName As String) As Boolean
            Return doc.Database.FindBlock(blockName) IsNot Nothing
        End Function

        ''' <summary>Inserts a block that the drawing holds, into blkRec or, where that is Nothing, into model space.</summary>
        Public Shared Function BlockRefInsert(ta As Transaction, doc As Document, ByRef blkRec As BlockTableRecord, blockName As String, position As Point3d, layerId As ObjectId,
                                              scale As Scale3d, rotation As Double, withAttributes As Boolean, msgType As ISHMessaging.MsgTypes) As ObjectId
            If blkRec Is Nothing Then blkRec = getModelSpace(ta, doc.Database, OpenMode.ForWrite)
            Return BlockRefInsert(ta, blkRec, blockName, Nothing, position, layerId, scale, rotation, withAttributes, msgType)
        End Function

        ''' <summary>Inserts a block; where the drawing lacks it, its definition is brought in from the drawing file.</summary>
        Public Shared Function BlockRefInsert(ta As Transaction, space As BlockTableRecord, blockName As String, fileName As String, position As Point3d, layerId As ObjectId,
                                              scale As Scale3d, rotation As Double, withAttributes As Boolean, msgType As ISHMessaging.MsgTypes) As ObjectId
            Dim db As Database = space.ObjectId.Db
            Dim def As BlockTableRecord = db.FindBlock(blockName)
            If def Is Nothing AndAlso Not String.IsNullOrEmpty(fileName) AndAlso IO.File.Exists(fileName) Then
                Dim source As New Database(False, True)
                source.ReadDwgFile(fileName, IO.FileShare.Read, True, "")
                If source.FindBlock(blockName) IsNot Nothing Then def = db.ImportBlock(source.FindBlock(blockName))
            End If
            If def Is Nothing Then Throw New ArgumentException("Block '" & blockName & "' ist nicht vorhanden: " & fileName)
            Dim br As New BlockReference(position, def.ObjectId) With {.ScaleFactors = scale, .Rotation = rotation, .LayerId = layerId}
            Dim id As ObjectId = space.AppendEntity(br)
            If withAttributes Then
                For Each attDef In def.Entities().OfType(Of AttributeDefinition)
                    Dim attRef As New AttributeReference With {.Tag = attDef.Tag, .TextString = attDef.TextString, .Height = attDef.Height, .Rotation = attDef.Rotation,
                        .WidthFactor = attDef.WidthFactor, .Position = attDef.Position, .AlignmentPoint = attDef.AlignmentPoint, .LayerId = layerId,
                        .HorizontalMode = attDef.HorizontalMode, .VerticalMode = attDef.VerticalMode}
                    attRef.TransformBy(br.BlockTransform)
                    br.AttributeCollection.AppendAttribute(attRef)
                Next
            End If
            Return id
        End Function

        ''' <summary>The attribute with that tag, or Nothing.</summary>
        Public Shared Function BlockRefGetAttRef(ta As Transaction, atts As AttributeCollection, tag As String, mode As OpenMode) As AttributeReference
            For Each id As ObjectId In atts
                Dim att As AttributeReference = CType(ta.GetObject(id, OpenMode.ForRead), AttributeReference)
                If String.Equals(att.Tag, tag, StringComparison.OrdinalIgnoreCase) Then Return CType(ta.GetObject(id, mode), AttributeReference)
            Next
            Return Nothing
        End Function

        ''' <summary>Writes the value into the attribute with that tag; False where there is none.</summary>
        Public Shared Function BlockRefSetAttValue(ta As Transaction, atts As AttributeCollection, tag As String, value As String, adjust As Boolean, upperCase As Boolean) As Boolean
            Dim att As AttributeReference = BlockRefGetAttRef(ta, atts, tag, OpenMode.ForWrite)
            If att Is Nothing Then Return False
            att.TextString = value
            Return True
        End Function

        ''' <summary>The model-space entities whose layer name is Like the pattern.</summary>
        Public Shared Function getSelectionSet(ed As Editor, layerPattern As String, onlyVisible As Boolean, askUser As Boolean, prompt As String) As SelectionSet
            Dim db As Database = ed.Document.Database
            Dim sset As New SelectionSet
            For Each ent In db.Owned(Of Entity)(db.ModelSpaceId)
                Dim layer = TryCast(ent.LayerId.Target(), LayerTableRecord)
                If layer IsNot Nothing AndAlso layer.Name Like layerPattern Then sset.Ids.Add(ent.ObjectId)
            Next
            Return sset
        End Function

        Public Shared Function SelectionSet_to_DBObjectCollection(sset As SelectionSet, ta As Transaction, mode As OpenMode) As DBObjectCollection
            Dim coll As New DBObjectCollection
            For Each id In sset.Ids
                coll.Add(ta.GetObject(id, mode))
            Next
            Return coll
        End Function
    End Class

    Public Class AcadVersionSpecific
        Public Shared Function getAcadDocCOM(doc As Document, activate As Boolean) As Autodesk.AutoCAD.Interop.AcadDocument
            Return CType(doc.AcadDocument, Autodesk.AutoCAD.Interop.AcadDocument)
        End Function

        Public Shared Function openAcadDocument(docs As DocumentCollection, fileName As String, forReadOnly As Boolean) As Document
            Return docs.Open(fileName, forReadOnly)
        End Function
    End Class

    Public Class ISHAcConn
        Public Shared ReadOnly Property AcadDocCOLL As DocumentCollection
            Get
                Return Core.Application.DocumentManager
            End Get
        End Property
    End Class

    Public Class mMath
        Public Shared Function GetDist2d(p1 As Point2d, p2 As Point2d) As Double
            Return Math.Sqrt((p2.X - p1.X) ^ 2 + (p2.Y - p1.Y) ^ 2)
        End Function

        Public Shared Function GetDist2d(p1 As Point3d, p2 As Point3d) As Double
            Return GetDist2d(New Point2d(p1.X, p1.Y), New Point2d(p2.X, p2.Y))
        End Function

        Public Shared Function GetDist2d(p1 As ISHPoint, p2 As ISHPoint) As Double
            Return GetDist2d(ISHPnt2P2D(p1), ISHPnt2P2D(p2))
        End Function

        Public Shared Function ISHPnt2P2D(p As ISHPoint) As Point2d
            Return New Point2d(p.X, p.Y)
        End Function
    End Class
End Namespace
