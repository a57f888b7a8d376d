' Stand-in for ESRI ArcObjects (ESRI.ArcGIS.Geodatabase, DataSourcesFile, DataSourcesGDB and the
' BasicGeoprocessor of Carto), which cannot be had here. Feature classes are shapefiles, read and
' written with NetTopologySuite.IO.Esri.Shapefile. The personal-geodatabase (Access) workspace
' here keeps each feature class as a shapefile in a folder named by the .mdb path, and its feature
' datasets as subfolders of it.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geometry
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Dbf
Imports NetTopologySuite.IO.Esri.Dbf.Fields
Imports Nts = NetTopologySuite.Geometries
Imports EsriShapeType = NetTopologySuite.IO.Esri.ShapeType

Namespace ESRI.ArcGIS.Geodatabase
    Public Enum esriFeatureType
        esriFTSimple
    End Enum

    Public Interface ITable
    End Interface

    Public Interface IDataset
        Sub Delete()
    End Interface

    Public Interface IFeature
        ReadOnly Property OID As Integer
        Property Shape As IGeometry
        ReadOnly Property ShapeCopy As IGeometry
        Sub Store()
        Sub Delete()
    End Interface

    Public Interface IFeatureCursor
        Function NextFeature() As IFeature
    End Interface

    Public Interface IFeatureClass
        ReadOnly Property ShapeType As esriGeometryType
        ReadOnly Property AliasName As String
        Function Search(ByVal filter As Object, ByVal recycling As Boolean) As IFeatureCursor
        Function Update(ByVal filter As Object, ByVal recycling As Boolean) As IFeatureCursor
    End Interface

    Public Interface IWorkspace
    End Interface

    Public Interface IFeatureWorkspace
        Function OpenFeatureClass(ByVal name As String) As IFeatureClass
    End Interface

    Public Interface IWorkspaceFactory
        Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace
    End Interface

    Public Interface IWorkspaceName
        Property WorkspaceFactoryProgID As String
        Property PathName As String
    End Interface

    Public Interface IDatasetName
        Property Name As String
        Property WorkspaceName As IWorkspaceName
    End Interface

    Public Interface IFeatureDatasetName
    End Interface

    Public Interface IFeatureClassName
        Property FeatureType As esriFeatureType
        Property ShapeFieldName As String
        Property ShapeType As esriGeometryType
        Property FeatureDatasetName As IDatasetName
    End Interface

    Public Class WorkspaceName
        Implements IWorkspaceName
        Public Property WorkspaceFactoryProgID As String Implements IWorkspaceName.WorkspaceFactoryProgID
        Public Property PathName As String Implements IWorkspaceName.PathName
    End Class

    Public Class FeatureDatasetName
        Implements IFeatureDatasetName, IDatasetName
        Public Property Name As String Implements IDatasetName.Name
        Public Property WorkspaceName As IWorkspaceName Implements IDatasetName.WorkspaceName
    End Class

    Public Class FeatureClassName
        Implements IFeatureClassName, IDatasetName
        Public Property Name As String Implements IDatasetName.Name
        Public Property WorkspaceName As IWorkspaceName Implements IDatasetName.WorkspaceName
        Public Property FeatureType As esriFeatureType Implements IFeatureClassName.FeatureType
        Public Property ShapeFieldName As String Implements IFeatureClassName.ShapeFieldName
        Public Property ShapeType As esriGeometryType Implements IFeatureClassName.ShapeType
        Public Property FeatureDatasetName As IDatasetName Implements IFeatureClassName.FeatureDatasetName

        ''' <summary>The shapefile path that the name describes.</summary>
        Friend Function ShapefilePath() As String
            Dim folder = WorkspaceName.PathName
            If FeatureDatasetName IsNot Nothing AndAlso FeatureDatasetName.Name <> "" Then folder = IO.Path.Combine(folder, FeatureDatasetName.Name)
            Directory.CreateDirectory(folder)
            Return IO.Path.Combine(folder, Name & ".shp")
        End Function
    End Class

    ''' <summary>A workspace over a folder of shapefiles; in a geodatabase, its subfolders are searched too.</summary>
    Friend Class FolderWorkspace
        Implements IWorkspace, IFeatureWorkspace
        Private ReadOnly folder As String
        Private ReadOnly searchSubfolders As Boolean

        Friend Sub New(ByVal folder As String, ByVal searchSubfolders As Boolean)
            If Not Directory.Exists(folder) Then Throw New COMException("Workspace " & folder & " does not exist.")
            Me.folder = folder
            Me.searchSubfolders = searchSubfolders
        End Sub

        Public Function OpenFeatureClass(ByVal name As String) As IFeatureClass Implements IFeatureWorkspace.OpenFeatureClass
            Dim found = Directory.GetFiles(folder, IO.Path.GetFileNameWithoutExtension(name) & ".shp",
                If(searchSubfolders, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly))
            If found.Length = 0 Then Throw New COMException("Feature class " & name & " not found in " & folder & ".")
            Return New ShapefileFeatureClass(found(0))
        End Function
    End Class

    Friend Class ShapefileFeature
        Implements IFeature
        Friend FeatureClass As ShapefileFeatureClass
        Friend Values As Object()
        Public Property OID As Integer Implements IFeature.OID
        Public Property Shape As IGeometry Implements IFeature.Shape

        Public ReadOnly Property ShapeCopy As IGeometry Implements IFeature.ShapeCopy
            Get
                Return DirectCast(DirectCast(Shape, esriSystem.IClone).Clone(), IGeometry)
            End Get
        End Property

        Public Sub Store() Implements IFeature.Store
            ' Each Store, and each Delete below, rewrites the whole shapefile from the features
            ' held in memory in this stub, unlike ArcObjects, which writes only that row.
            FeatureClass.Save()
        End Sub

        Public Sub Delete() Implements IFeature.Delete
            FeatureClass.Features.Remove(Me)
            FeatureClass.Save()
        End Sub
    End Class

    Friend Class FeatureCursor
        Implements IFeatureCursor
        Private ReadOnly features As Queue(Of IFeature)

        Friend Sub New(ByVal features As IEnumerable(Of IFeature))
            Me.features = New Queue(Of IFeature)(features)
        End Sub

        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            Return If(features.Count = 0, Nothing, features.Dequeue())
        End Function
    End Class

    ''' <summary>A shapefile held in memory: its fields, and features whose shapes carry one spatial reference.</summary>
    Friend Class ShapefileFeatureClass
        Implements IFeatureClass, ITable, IDataset
        Friend ReadOnly FilePath As String
        Friend Fields As DbfField()
        Friend Features As New List(Of ShapefileFeature)
        Private ReadOnly esriType As EsriShapeType

        Friend Sub New(ByVal shpPath As String)
            FilePath = shpPath
            Dim sr As New UnknownCoordinateSystem()
            Dim prj = IO.Path.ChangeExtension(shpPath, ".prj")
            ' The .prj is only checked for a geographic system to choose the XY units; an unknown
            ' coordinate system with false origin 0, 0 is used regardless. ArcObjects instead
            ' reads the coordinate system from the .prj.
            sr.SetFalseOriginAndUnits(0, 0, If(File.Exists(prj) AndAlso File.ReadAllText(prj).TrimStart().StartsWith("GEOGCS"), 1000000000, 10000))
            Using reader = Shapefile.OpenRead(shpPath)
                esriType = reader.ShapeType
                Fields = reader.Fields.ToArray()
                While reader.Read()
                    Features.Add(New ShapefileFeature With {.FeatureClass = Me, .OID = Features.Count,
                        .Shape = GeometryBase.Make(ShapeTypeOf(esriType), reader.Geometry, sr),
                        .Values = reader.Fields.Select(Function(f) f.Value).ToArray()})
                End While
            End Using
        End Sub

        Friend Shared Function ShapeTypeOf(ByVal t As EsriShapeType) As esriGeometryType
            Select Case t
                Case EsriShapeType.Point : Return esriGeometryType.esriGeometryPoint
                Case EsriShapeType.MultiPoint : Return esriGeometryType.esriGeometryMultipoint
                Case EsriShapeType.PolyLine : Return esriGeometryType.esriGeometryPolyline
                Case Else : Return esriGeometryType.esriGeometryPolygon
            End Select
        End Function

        ''' <summary>Writes a shapefile of the shape type with the fields and the rows of shape and values.</summary>
        Friend Shared Sub Write(ByVal shpPath As String, ByVal type As esriGeometryType, ByVal fields As DbfField(), ByVal rows As IEnumerable(Of (Shape As IGeometry, Values As Object())))
            Dim copies = fields.Select(Function(f) CopyField(f, f.Name)).ToArray()
            Dim esriType = If(type = esriGeometryType.esriGeometryPoint, EsriShapeType.Point, If(type = esriGeometryType.esriGeometryMultipoint, EsriShapeType.MultiPoint,
                If(type = esriGeometryType.esriGeometryPolyline, EsriShapeType.PolyLine, EsriShapeType.Polygon)))
            Using writer = Shapefile.OpenWrite(shpPath, New Shapefiles.Writers.ShapefileWriterOptions(esriType, copies))
                For Each row In rows
                    writer.Geometry = GeometryBase.Nts(row.Shape)
                    For i = 0 To copies.Length - 1
                        writer.Fields(i).Value = If(row.Values(i) Is Nothing OrElse TypeOf copies(i) Is DbfDateField OrElse TypeOf copies(i) Is DbfLogicalField, row.Values(i), If(TypeOf copies(i) Is DbfCharacterField, CStr(row.Values(i)), CType(CDbl(row.Values(i)), Object)))
                    Next
                    writer.Write()
                Next
            End Using
        End Sub

        ''' <summary>A new character, date, logical or numeric field like the given one, under the name.</summary>
        Friend Shared Function CopyField(ByVal f As DbfField, ByVal name As String) As DbfField
            If f.FieldType = DbfType.Character Then Return New DbfCharacterField(name, f.Length)
            If f.FieldType = DbfType.Date Then Return New DbfDateField(name, f.Length)
            If f.FieldType = DbfType.Logical Then Return New DbfLogicalField(name, f.Length)
            Return New DbfNumericDoubleField(name, f.Length, f.NumericScale)
        End Function

        Friend Sub Save()
            Write(FilePath, ShapeType, Fields, Features.Select(Function(f) (f.Shape, f.Values)))
        End Sub

        Public ReadOnly Property ShapeType As esriGeometryType Implements IFeatureClass.ShapeType
            Get
                Return ShapeTypeOf(esriType)
            End Get
        End Property

        Public ReadOnly Property AliasName As String Implements IFeatureClass.AliasName
            Get
                Return IO.Path.GetFileNameWithoutExtension(FilePath)
            End Get
        End Property

        ''' <summary>
        ''' The filter and recycling arguments are ignored and every feature is returned, here and
        ''' in Update, unlike ArcObjects, which applies the query filter.
        ''' </summary>
        Public Function Search(ByVal filter As Object, ByVal recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            Return New FeatureCursor(Features)
        End Function

        Public Function Update(ByVal filter As Object, ByVal recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Update
            Return New FeatureCursor(Features)
        End Function

        ''' <summary>Removes the shapefile with its side files.</summary>
        Public Sub Delete() Implements IDataset.Delete
            For Each f In Directory.GetFiles(IO.Path.GetDirectoryName(FilePath), IO.Path.GetFileNameWithoutExtension(FilePath) & ".*")
                File.Delete(f)
            Next
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.DataSourcesFile
    <ProgId("esriDataSourcesFile.ShapefileWorkspaceFactory")>
    Public Class ShapefileWorkspaceFactory
        Implements Geodatabase.IWorkspaceFactory

        ''' <summary>The workspace of the folder's shapefiles.</summary>
        Public Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As Geodatabase.IWorkspace Implements Geodatabase.IWorkspaceFactory.OpenFromFile
            Return New Geodatabase.FolderWorkspace(fileName, False)
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.DataSourcesGDB
    <ProgId("esriDataSourcesGDB.AccessWorkspaceFactory")>
    Public Class AccessWorkspaceFactory
        Implements Geodatabase.IWorkspaceFactory

        ''' <summary>The workspace of the geodatabase folder named by the .mdb path.</summary>
        Public Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As Geodatabase.IWorkspace Implements Geodatabase.IWorkspaceFactory.OpenFromFile
            Return New Geodatabase.FolderWorkspace(fileName, True)
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.Carto
    Public Interface IBasicGeoprocessor
        Function Clip(ByVal inputTable As Geodatabase.ITable, ByVal useSelectedInput As Boolean, ByVal clipTable As Geodatabase.ITable, ByVal useSelectedClip As Boolean,
                      ByVal tolerance As Double, ByVal outputName As Geodatabase.IFeatureClassName) As Geodatabase.IFeatureClass
        Function Union(ByVal inputTable As Geodatabase.ITable, ByVal useSelectedInput As Boolean, ByVal overlayTable As Geodatabase.ITable, ByVal useSelectedOverlay As Boolean,
                       ByVal tolerance As Double, ByVal outputName As Geodatabase.IFeatureClassName) As Geodatabase.IFeatureClass
    End Interface

    ''' <summary>Clip and Union of two feature classes into the feature class that the name describes.</summary>
    Public Class BasicGeoprocessor
        Implements IBasicGeoprocessor

        ''' <summary>Writes the rows into the named feature class, with the input's .prj.</summary>
        Private Shared Function Output(ByVal input As Geodatabase.ShapefileFeatureClass, ByVal outputName As Geodatabase.IFeatureClassName, ByVal fields As IEnumerable(Of DbfField),
                                       ByVal rows As IEnumerable(Of (Shape As IGeometry, Values As Object()))) As Geodatabase.IFeatureClass
            Dim target = DirectCast(outputName, Geodatabase.FeatureClassName).ShapefilePath()
            Geodatabase.ShapefileFeatureClass.Write(target, outputName.ShapeType, fields.ToArray(), rows)
            Dim prj = IO.Path.ChangeExtension(input.FilePath, ".prj")
            If File.Exists(prj) Then File.Copy(prj, IO.Path.ChangeExtension(target, ".prj"), True)
            Return New Geodatabase.ShapefileFeatureClass(target)
        End Function

        ''' <summary>The input features cut by the clip features, with their attributes; raises when nothing intersects.</summary>
        Public Function Clip(ByVal inputTable As Geodatabase.ITable, ByVal useSelectedInput As Boolean, ByVal clipTable As Geodatabase.ITable, ByVal useSelectedClip As Boolean,
                             ByVal tolerance As Double, ByVal outputName As Geodatabase.IFeatureClassName) As Geodatabase.IFeatureClass Implements IBasicGeoprocessor.Clip
            ' useSelectedInput, useSelectedClip and tolerance are ignored in this stub, as they
            ' are in Union. The ArcObjects geoprocessor honours the selections and the tolerance.
            Dim input = DirectCast(inputTable, Geodatabase.ShapefileFeatureClass), clipper = DirectCast(clipTable, Geodatabase.ShapefileFeatureClass)
            Dim clipArea = GeometryBase.UnionAll(clipper.Features.Select(Function(f) GeometryBase.Nts(f.Shape)))
            Dim rows = input.Features.Select(Function(f) (Shape:=CType(GeometryBase.Make(input.ShapeType, GeometryBase.Run(Function() GeometryBase.Nts(f.Shape).Intersection(clipArea)), f.Shape.SpatialReference), IGeometry), f.Values)).
                Where(Function(r) Not r.Shape.IsEmpty).ToList()
            If rows.Count = 0 Then Throw New COMException("The clip features do not intersect the input features.")
            Return Output(input, outputName, input.Fields, rows)
        End Function

        ''' <summary>Every piece of the union of both inputs, with the attributes of the input features it lies in.</summary>
        Public Function Union(ByVal inputTable As Geodatabase.ITable, ByVal useSelectedInput As Boolean, ByVal overlayTable As Geodatabase.ITable, ByVal useSelectedOverlay As Boolean,
                              ByVal tolerance As Double, ByVal outputName As Geodatabase.IFeatureClassName) As Geodatabase.IFeatureClass Implements IBasicGeoprocessor.Union
            Dim a = DirectCast(inputTable, Geodatabase.ShapefileFeatureClass), b = DirectCast(overlayTable, Geodatabase.ShapefileFeatureClass)
            Dim fields = a.Fields.Concat(b.Fields.Select(Function(f) If(a.Fields.Any(Function(g) g.Name = f.Name), Geodatabase.ShapefileFeatureClass.CopyField(f, Left(f.Name, 8) & "_1"), f))).ToList()
            Dim noValues = Function(c As Geodatabase.ShapefileFeatureClass) New Object(c.Fields.Length - 1) {}
            Dim pieces As New List(Of (Geometry As Nts.Geometry, Values As Object()))
            Dim allA = GeometryBase.UnionAll(a.Features.Select(Function(f) GeometryBase.Nts(f.Shape)))
            Dim allB = GeometryBase.UnionAll(b.Features.Select(Function(f) GeometryBase.Nts(f.Shape)))
            For Each fa In a.Features
                For Each fb In b.Features
                    pieces.Add((GeometryBase.Run(Function() GeometryBase.Nts(fa.Shape).Intersection(GeometryBase.Nts(fb.Shape))), fa.Values.Concat(fb.Values).ToArray()))
                Next
                pieces.Add((GeometryBase.Run(Function() GeometryBase.Nts(fa.Shape).Difference(allB)), fa.Values.Concat(noValues(b)).ToArray()))
            Next
            For Each fb In b.Features
                pieces.Add((GeometryBase.Run(Function() GeometryBase.Nts(fb.Shape).Difference(allA)), noValues(a).Concat(fb.Values).ToArray()))
            Next
            Dim sr = a.Features.Select(Function(f) f.Shape.SpatialReference).FirstOrDefault()
            Dim rows = pieces.Select(Function(p) (Shape:=CType(GeometryBase.Make(esriGeometryType.esriGeometryPolygon, p.Geometry, sr), IGeometry), p.Values)).
                Where(Function(r) Not r.Shape.IsEmpty).ToList()
            Return Output(a, outputName, fields, rows)
        End Function
    End Class
End Namespace
