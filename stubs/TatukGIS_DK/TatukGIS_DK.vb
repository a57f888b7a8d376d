' Stand-in for the TatukGIS Developer Kernel (namespace TatukGIS_DK), which cannot be had here:
' shapefile layers, shapes and the topology calls that DDMSprocess makes, computed with
' NetTopologySuite and read and written with NetTopologySuite.IO.Esri.Shapefile.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Geometries.Utilities
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Dbf
Imports NetTopologySuite.IO.Esri.Dbf.Fields

Namespace TatukGIS_DK
    ''' <summary>
    ''' These enums hold only the members the program uses, while the TatukGIS enums define more
    ''' values, such as further field types and shape types.
    ''' </summary>
    Public Enum XGIS_FieldType
        gisFieldTypeString
        gisFieldTypeFloat
        gisFieldTypeDate
        gisFieldTypeBoolean
    End Enum

    Public Enum XGIS_ShapeType
        gisShapeTypeArc
        gisShapeTypePolygon
    End Enum

    Public Enum XGIS_InsideType
        gisInsideTypePartial
    End Enum

    Public Enum XGIS_TopologyCombineType
        gisTopologyCombineTypeIntersection
    End Enum

    Public Interface IXGIS_Point
        ReadOnly Property X As Double
        ReadOnly Property Y As Double
    End Interface

    Public Class XGIS_ParamsArea
        Public Color As Integer
    End Class

    Public Interface IXGIS_ParamsSectionVector
        ReadOnly Property Area As XGIS_ParamsArea
    End Interface

    Public Interface IXGIS_Shape
        Function MakeEditable() As IXGIS_Shape
        Function GetField(ByVal name As String) As Object
        Sub SetField(ByVal name As String, ByVal value As Object)
        Function IsInsidePolygon(ByVal shape As IXGIS_Shape, ByVal insideType As XGIS_InsideType) As Boolean
        ReadOnly Property Length As Double
        ReadOnly Property Area As Double
        ReadOnly Property Centroid As IXGIS_Point
        ReadOnly Property Params As IXGIS_ParamsSectionVector
        Sub CopyFields(ByVal shape As IXGIS_Shape)
    End Interface

    Public Interface IXGIS_LayerVector
        Property Path As String
        Sub Open()
        ReadOnly Property IsOpened As Boolean
        ReadOnly Property Items As List(Of IXGIS_Shape)
        ReadOnly Property Extent As Envelope
        Function FindField(ByVal name As String) As Integer
        Sub AddField(ByVal name As String, ByVal fieldType As XGIS_FieldType, ByVal width As Integer, ByVal decimals As Integer)
        Function FindFirst(ByVal extent As Envelope, ByVal query As String, ByVal shape As IXGIS_Shape, ByVal de9im As String) As IXGIS_Shape
        Function FindNext() As IXGIS_Shape
        Sub ImportLayer(ByVal layer As IXGIS_LayerVector, ByVal extent As Envelope, ByVal shapeType As XGIS_ShapeType, ByVal query As String, ByVal truncated As Boolean)
        Sub ExportLayer(ByVal layer As IXGIS_LayerVector, ByVal extent As Envelope, ByVal shapeType As XGIS_ShapeType, ByVal query As String, ByVal truncated As Boolean)
    End Interface

    Public Interface IXGIS_LayerSHP
        Inherits IXGIS_LayerVector
        Sub Build(ByVal path As String, ByVal extent As Envelope, ByVal shapeType As XGIS_ShapeType)
        Sub ImportStructure(ByVal layer As IXGIS_LayerVector)
        Function AddShape(ByVal shape As IXGIS_Shape, ByVal copy As Boolean) As IXGIS_Shape
        Sub SaveAll()
    End Interface

    Public Class XGIS_Point
        Implements IXGIS_Point
        Private ReadOnly p As Point
        Public Sub New(ByVal p As Point)
            Me.p = p
        End Sub
        Public ReadOnly Property X As Double Implements IXGIS_Point.X
            Get
                Return p.X
            End Get
        End Property
        Public ReadOnly Property Y As Double Implements IXGIS_Point.Y
            Get
                Return p.Y
            End Get
        End Property
    End Class

    Public Class XGIS_ParamsSectionVector
        Implements IXGIS_ParamsSectionVector
        Public ReadOnly Property Area As New XGIS_ParamsArea Implements IXGIS_ParamsSectionVector.Area
    End Class

    ''' <summary>A field definition of a layer, as in dBASE.</summary>
    Public Class XGIS_Field
        Public Name As String
        Public FieldType As XGIS_FieldType
        Public Width As Integer
        Public Decimals As Integer
    End Class

    ''' <summary>A shape of a layer: its geometry and its field values.</summary>
    Public Class XGIS_Shape
        Implements IXGIS_Shape
        Public Geometry As Geometry
        Public Layer As XGIS_LayerSHP
        Public ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly paramsSection As New XGIS_ParamsSectionVector

        Public Function MakeEditable() As IXGIS_Shape Implements IXGIS_Shape.MakeEditable
            Return Me
        End Function

        Public Function GetField(ByVal name As String) As Object Implements IXGIS_Shape.GetField
            Dim value As Object = Nothing
            Values.TryGetValue(name, value)
            Return value
        End Function

        ''' <summary>Converts the value to the field's type, width and decimals; a date or logical value is kept as it is.</summary>
        Public Sub SetField(ByVal name As String, ByVal value As Object) Implements IXGIS_Shape.SetField
            Dim i As Integer = Layer.FindField(name)
            If i < 0 Then Exit Sub
            Dim field As XGIS_Field = Layer.Fields(i)
            If value Is Nothing OrElse IsDBNull(value) Then
                Values(field.Name) = Nothing
            ElseIf field.FieldType = XGIS_FieldType.gisFieldTypeString Then
                Dim text As String = CStr(value)
                Values(field.Name) = If(text.Length > field.Width, text.Substring(0, field.Width), text)
            ElseIf field.FieldType <> XGIS_FieldType.gisFieldTypeFloat Then
                Values(field.Name) = value
            ElseIf CStr(value).Trim() = "" Then
                Values(field.Name) = Nothing
            Else
                Values(field.Name) = Math.Round(CDbl(value), field.Decimals, MidpointRounding.AwayFromZero)
            End If
        End Sub

        ''' <summary>Partial: the interiors meet, so the shape lies at least partly inside.</summary>
        Public Function IsInsidePolygon(ByVal shape As IXGIS_Shape, ByVal insideType As XGIS_InsideType) As Boolean Implements IXGIS_Shape.IsInsidePolygon
            Return Geometry.Relate(DirectCast(shape, XGIS_Shape).Geometry, "T********")
        End Function

        Public ReadOnly Property Length As Double Implements IXGIS_Shape.Length
            Get
                Return Geometry.Length
            End Get
        End Property

        Public ReadOnly Property Area As Double Implements IXGIS_Shape.Area
            Get
                Return Geometry.Area
            End Get
        End Property

        Public ReadOnly Property Centroid As IXGIS_Point Implements IXGIS_Shape.Centroid
            Get
                Return New XGIS_Point(Geometry.Centroid)
            End Get
        End Property

        Public ReadOnly Property Params As IXGIS_ParamsSectionVector Implements IXGIS_Shape.Params
            Get
                Return paramsSection
            End Get
        End Property

        ''' <summary>Copies the values of the same-named fields.</summary>
        Public Sub CopyFields(ByVal shape As IXGIS_Shape) Implements IXGIS_Shape.CopyFields
            For Each pair In DirectCast(shape, XGIS_Shape).Values
                If Layer.FindField(pair.Key) >= 0 Then SetField(pair.Key, pair.Value)
            Next
        End Sub
    End Class

    ''' <summary>A shapefile layer held in memory: Open reads it, ExportLayer and SaveAll write it.</summary>
    Public Class XGIS_LayerSHP
        Implements IXGIS_LayerSHP
        Public ReadOnly Fields As New List(Of XGIS_Field)
        Private opened As Boolean
        Private found As List(Of IXGIS_Shape)
        Private foundIndex As Integer
        Private layerShapeType As XGIS_ShapeType = XGIS_ShapeType.gisShapeTypePolygon

        Public Property Path As String Implements IXGIS_LayerVector.Path

        Public ReadOnly Property Items As New List(Of IXGIS_Shape) Implements IXGIS_LayerVector.Items

        Public ReadOnly Property IsOpened As Boolean Implements IXGIS_LayerVector.IsOpened
            Get
                Return opened
            End Get
        End Property

        Public ReadOnly Property Extent As Envelope Implements IXGIS_LayerVector.Extent
            Get
                Dim env As New Envelope()
                For Each shape As XGIS_Shape In Items
                    env.ExpandToInclude(shape.Geometry.EnvelopeInternal)
                Next
                Return env
            End Get
        End Property

        ''' <summary>Reads the shapes and fields of the file at Path; a file that cannot be read leaves the layer closed.</summary>
        Public Sub Open() Implements IXGIS_LayerVector.Open
            Items.Clear()
            Fields.Clear()
            opened = False
            If Not File.Exists(Path) Then Exit Sub
            Using reader = Shapefile.OpenRead(Path)
                For Each f As DbfField In reader.Fields
                    If f.FieldType = DbfType.Character Then
                        AddField(f.Name, XGIS_FieldType.gisFieldTypeString, f.Length, 0)
                    ElseIf f.FieldType = DbfType.Date OrElse f.FieldType = DbfType.Logical Then
                        AddField(f.Name, If(f.FieldType = DbfType.Date, XGIS_FieldType.gisFieldTypeDate, XGIS_FieldType.gisFieldTypeBoolean), f.Length, 0)
                    Else
                        AddField(f.Name, XGIS_FieldType.gisFieldTypeFloat, f.Length, f.NumericScale)
                    End If
                Next
                While reader.Read()
                    Dim shape As New XGIS_Shape With {.Geometry = reader.Geometry, .Layer = Me}
                    For Each f As DbfField In reader.Fields
                        shape.SetField(f.Name, f.Value)
                    Next
                    Items.Add(shape)
                End While
            End Using
            opened = True
        End Sub

        ''' <summary>The index of the field, its name compared case-insensitively; -1 when absent.</summary>
        Public Function FindField(ByVal name As String) As Integer Implements IXGIS_LayerVector.FindField
            Return Fields.FindIndex(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub AddField(ByVal name As String, ByVal fieldType As XGIS_FieldType, ByVal width As Integer, ByVal decimals As Integer) Implements IXGIS_LayerVector.AddField
            Fields.Add(New XGIS_Field With {.Name = name, .FieldType = fieldType, .Width = width, .Decimals = decimals})
        End Sub

        ''' <summary>
        ''' The shapes whose extent meets the given extent and, with a shape and a DE9IM pattern
        ''' (unset positions read as *), that relate to that shape so.
        ''' </summary>
        Public Function FindFirst(ByVal extent As Envelope, ByVal query As String, ByVal shape As IXGIS_Shape, ByVal de9im As String) As IXGIS_Shape Implements IXGIS_LayerVector.FindFirst
            ' The query argument is never read here, so no attribute filter narrows the matches;
            ' TatukGIS applies it as an SQL-style condition on the field values of the shapes
            ' found.
            found = Items.Where(Function(s) extent.Intersects(DirectCast(s, XGIS_Shape).Geometry.EnvelopeInternal) AndAlso
                (shape Is Nothing OrElse de9im = "" OrElse DirectCast(s, XGIS_Shape).Geometry.Relate(DirectCast(shape, XGIS_Shape).Geometry, de9im.PadRight(9, "*"c)))).ToList()
            foundIndex = -1
            Return FindNext()
        End Function

        Public Function FindNext() As IXGIS_Shape Implements IXGIS_LayerVector.FindNext
            foundIndex += 1
            If found Is Nothing OrElse foundIndex >= found.Count Then Return Nothing
            Return found(foundIndex)
        End Function

        ''' <summary>Copies the other layer's fields and shapes into this one; from Nothing it imports nothing.</summary>
        Public Sub ImportLayer(ByVal layer As IXGIS_LayerVector, ByVal extent As Envelope, ByVal shapeType As XGIS_ShapeType, ByVal query As String, ByVal truncated As Boolean) Implements IXGIS_LayerVector.ImportLayer
            ' The extent, shapeType and query arguments are ignored here, so every shape of the
            ' source layer is copied; TatukGIS imports only the shapes that lie in the extent,
            ' have the given type and meet the query.
            If layer Is Nothing Then Exit Sub
            ImportStructure(layer)
            For Each shape In layer.Items
                AddShape(shape, False)
            Next
        End Sub

        ''' <summary>Writes the layer's shapes of the given type, with every field, to this layer's Path.</summary>
        Public Sub ExportLayer(ByVal layer As IXGIS_LayerVector, ByVal extent As Envelope, ByVal shapeType As XGIS_ShapeType, ByVal query As String, ByVal truncated As Boolean) Implements IXGIS_LayerVector.ExportLayer
            ' The query argument is ignored here, so every shape of the chosen type in the extent
            ' is written; TatukGIS writes only the shapes that also meet the query.
            Dim source = DirectCast(layer, XGIS_LayerSHP)
            Dim dbfFields = source.Fields.Select(Function(f) DbfFieldOf(f)).ToArray()
            Dim esriType = If(shapeType = XGIS_ShapeType.gisShapeTypeArc, NetTopologySuite.IO.Esri.ShapeType.PolyLine, NetTopologySuite.IO.Esri.ShapeType.Polygon)
            Using writer = Shapefile.OpenWrite(Path, New Shapefiles.Writers.ShapefileWriterOptions(esriType, dbfFields))
                For Each shape As XGIS_Shape In source.Items
                    If (shapeType = XGIS_ShapeType.gisShapeTypeArc) <> (TypeOf shape.Geometry Is ILineal) OrElse
                        Not extent.Intersects(shape.Geometry.EnvelopeInternal) Then Continue For
                    writer.Geometry = shape.Geometry
                    For i As Integer = 0 To dbfFields.Length - 1
                        writer.Fields(i).Value = shape.GetField(source.Fields(i).Name)
                    Next
                    writer.Write()
                Next
            End Using
        End Sub

        ''' <summary>The dbf field of the field's type, width and decimals.</summary>
        Private Shared Function DbfFieldOf(ByVal f As XGIS_Field) As DbfField
            Select Case f.FieldType
                Case XGIS_FieldType.gisFieldTypeString : Return New DbfCharacterField(f.Name, f.Width)
                Case XGIS_FieldType.gisFieldTypeDate : Return New DbfDateField(f.Name, f.Width)
                Case XGIS_FieldType.gisFieldTypeBoolean : Return New DbfLogicalField(f.Name, f.Width)
                Case Else : Return New DbfNumericDoubleField(f.Name, f.Width, f.Decimals)
            End Select
        End Function

        ''' <summary>Creates a new empty layer file; raises when the file exists.</summary>
        Public Sub Build(ByVal path As String, ByVal extent As Envelope, ByVal shapeType As XGIS_ShapeType) Implements IXGIS_LayerSHP.Build
            If File.Exists(path) Then Throw New IOException("File " & path & " already exists.")
            Me.Path = path
            layerShapeType = shapeType
            Items.Clear()
            Fields.Clear()
            SaveAll()
            opened = True
        End Sub

        Public Sub ImportStructure(ByVal layer As IXGIS_LayerVector) Implements IXGIS_LayerSHP.ImportStructure
            For Each f In DirectCast(layer, XGIS_LayerSHP).Fields
                If FindField(f.Name) < 0 Then AddField(f.Name, f.FieldType, f.Width, f.Decimals)
            Next
        End Sub

        ''' <summary>Adds a copy of the shape, with the values of the same-named fields, and returns the copy.</summary>
        Public Function AddShape(ByVal shape As IXGIS_Shape, ByVal copy As Boolean) As IXGIS_Shape Implements IXGIS_LayerSHP.AddShape
            Dim added As New XGIS_Shape With {.Geometry = DirectCast(shape, XGIS_Shape).Geometry.Copy(), .Layer = Me}
            added.CopyFields(shape)
            Items.Add(added)
            Return added
        End Function

        Public Sub SaveAll() Implements IXGIS_LayerSHP.SaveAll
            ExportLayer(Me, XGIS_Utils.WholeWorld, layerShapeType, "", False)
        End Sub
    End Class

    Public Class XGIS_LayerSHPClass
        Inherits XGIS_LayerSHP
    End Class

    Public Class XGIS_LayerAbstract
    End Class

    Public Class XGIS_LayerAbstractClass
        Inherits XGIS_LayerAbstract
    End Class

    Public Class XGIS_SymbolList
    End Class

    Public Class XGIS_Utils
        Friend Shared ReadOnly WholeWorld As New Envelope(-Double.MaxValue, Double.MaxValue, -Double.MaxValue, Double.MaxValue)

        Public ReadOnly Property GisWholeWorld As Envelope
            Get
                Return WholeWorld
            End Get
        End Property

        Public ReadOnly Property GisNoWorld As Envelope
            Get
                Return New Envelope()
            End Get
        End Property

        ''' <summary>A new layer for the file, chosen by its extension; Nothing for a kind it does not know.</summary>
        Public Function GisCreateLayer(ByVal name As String, ByVal path As String) As IXGIS_LayerVector
            ' Only a .shp path gives a layer in this stub, and any other file gives Nothing;
            ' TatukGIS creates layers for many more vector and raster formats, chosen by the
            ' extension.
            If Not String.Equals(IO.Path.GetExtension(path), ".shp", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Return New XGIS_LayerSHP With {.Path = path}
        End Function
    End Class

    Public Class XGIS_UtilsClass
        Inherits XGIS_Utils
    End Class

    Public Class XGIS_Topology
        ''' <summary>The intersection of the two shapes as a new shape; Nothing when it is empty.</summary>
        Public Function Combine(ByVal shapeA As IXGIS_Shape, ByVal shapeB As IXGIS_Shape, ByVal combineType As XGIS_TopologyCombineType, ByVal fixShape As Boolean) As IXGIS_Shape
            Dim a = DirectCast(shapeA, XGIS_Shape)
            Dim result As Geometry = a.Geometry.Intersection(DirectCast(shapeB, XGIS_Shape).Geometry)
            If TypeOf a.Geometry Is IPolygonal Then result = a.Geometry.Factory.BuildGeometry(PolygonExtracter.GetPolygons(result))
            If result.IsEmpty Then Return Nothing
            Return New XGIS_Shape With {.Geometry = result, .Layer = a.Layer}
        End Function
    End Class

    Public Class XGIS_TopologyClass
        Inherits XGIS_Topology
    End Class
End Namespace
