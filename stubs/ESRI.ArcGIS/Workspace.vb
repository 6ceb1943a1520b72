' ArcObjects の代わり (stand-in): ワークスペース (フォルダとファイル ジオデータベース)、ラスタ カタログとそのフィールド。
' ファイル ジオデータベースは名前が .gdb で終わるフォルダで、中はこの代わりだけのつくり:
'   <名前>.tif (.tfw, .prj)  ラスタ データセット。<名前>.stats にバンドごとの統計 (最小 最大 平均 標準偏差)
'   <名前>.cat               ラスタ カタログ。タブ区切りの表で、1 行目が見出し (ObjectID, Name, Shape)、
'                            2 行目から読み込んだラスタ 1 つに 1 行。Shape はフットプリント "xmin ymin xmax ymax"
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' Maps the ESRI workspace, dataset, field and catalog interfaces onto plain folders: a folder
''' whose name ends in .gdb acts as a file geodatabase, raster datasets are .tif files, and a
''' catalog is a tab-separated .cat table. Unlike ArcObjects, which raises a COMException, opening a
''' missing folder, or a file geodatabase whose name does not end in .gdb, throws
''' DirectoryNotFoundException here.
''' </summary>
Friend Module Paths
    ''' <summary>
    ''' \ をこのプラットフォームの区切りにする。
    ''' </summary>
    Friend Function Norm(path As String) As String
        Return path.Replace("\"c, IO.Path.DirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' ラスタのファイル。ファイル ジオデータベースの中の拡張子のない名前は、その .tif。
    ''' </summary>
    Friend Function Stored(path As String) As String
        path = Norm(path).TrimEnd(IO.Path.DirectorySeparatorChar)
        If InGeodatabase(path) AndAlso IO.Path.GetExtension(path) = "" Then Return path & ".tif"
        Return path
    End Function

    Friend Function InGeodatabase(path As String) As Boolean
        Return IO.Path.GetDirectoryName(path).EndsWith(".gdb", StringComparison.OrdinalIgnoreCase)
    End Function
End Module

Namespace Geodatabase
    Public Enum esriDatasetType
        esriDTRasterDataset = 12
        esriDTRasterCatalog = 13
    End Enum

    Public Interface IEnumDataset
        Function [Next]() As IDataset
    End Interface

    Public Interface IWorkspace
        ReadOnly Property PathName As String
        Function Datasets(datasetType As esriDatasetType) As IEnumDataset
    End Interface

    Public Interface IWorkspaceFactory
        Function OpenFromFile(fileName As String, hWnd As Integer) As IWorkspace
    End Interface

    Public Interface IRasterCatalog
        Inherits IDataset
    End Interface

    Public Interface IRasterWorkspaceEx
        Function OpenRasterDataset(name As String) As IRasterDataset
        Function CreateRasterCatalog(name As String, fields As IFields, shapeFieldName As String, rasterFieldName As String, configKeyword As String) As IRasterCatalog
    End Interface

    Public Interface IRasterDef
        Property SpatialReference As ISpatialReference
    End Interface

    Public Class RasterDef
        Implements IRasterDef
        Public Property SpatialReference As ISpatialReference Implements IRasterDef.SpatialReference
    End Class

    Public Interface IGeometryDef
    End Interface

    Public Interface IGeometryDefEdit
        Property GeometryType_2 As esriGeometryType
        WriteOnly Property GridCount_2 As Integer
        WriteOnly Property GridSize_2(index As Integer) As Double
        Property SpatialReference_2 As ISpatialReference
    End Interface

    Public Class GeometryDef
        Implements IGeometryDef, IGeometryDefEdit
        Private GridSizes As Double() = {}
        Public Property GeometryType_2 As esriGeometryType Implements IGeometryDefEdit.GeometryType_2
        Public Property SpatialReference_2 As ISpatialReference Implements IGeometryDefEdit.SpatialReference_2

        Public WriteOnly Property GridCount_2 As Integer Implements IGeometryDefEdit.GridCount_2
            Set(value As Integer)
                ReDim Preserve GridSizes(value - 1)
            End Set
        End Property

        Public WriteOnly Property GridSize_2(index As Integer) As Double Implements IGeometryDefEdit.GridSize_2
            Set(value As Double)
                GridSizes(index) = value
            End Set
        End Property
    End Class

    Public Enum esriFieldType
        esriFieldTypeString = 4
        esriFieldTypeOID = 6
        esriFieldTypeGeometry = 7
        esriFieldTypeRaster = 9
    End Enum

    Public Interface IField
    End Interface

    Public Interface IFieldEdit2
        Property Name_2 As String
        Property Type_2 As esriFieldType
        Property GeometryDef_2 As IGeometryDef
        Property RasterDef As IRasterDef
    End Interface

    Public Class Field
        Implements IField, IFieldEdit2
        Public Property Name_2 As String Implements IFieldEdit2.Name_2
        Public Property Type_2 As esriFieldType Implements IFieldEdit2.Type_2
        Public Property GeometryDef_2 As IGeometryDef Implements IFieldEdit2.GeometryDef_2
        Public Property RasterDef As IRasterDef Implements IFieldEdit2.RasterDef
    End Class

    Public Interface IFields
    End Interface

    Public Interface IFieldsEdit
        WriteOnly Property FieldCount_2 As Integer
        WriteOnly Property Field_2(index As Integer) As IField
    End Interface

    Public Class Fields
        Implements IFields, IFieldsEdit
        Friend Items As IField() = {}

        Public WriteOnly Property FieldCount_2 As Integer Implements IFieldsEdit.FieldCount_2
            Set(value As Integer)
                ReDim Preserve Items(value - 1)
            End Set
        End Property

        Public WriteOnly Property Field_2(index As Integer) As IField Implements IFieldsEdit.Field_2
            Set(value As IField)
                Items(index) = value
            End Set
        End Property
    End Class

    Friend Class RasterCatalog
        Implements IRasterCatalog
        Friend Const Header As String = "ObjectID" & vbTab & "Name" & vbTab & "Shape"
    End Class

    ''' <summary>
    ''' フォルダかファイル ジオデータベース。
    ''' </summary>
    Friend Class Workspace
        Implements IWorkspace, IRasterWorkspace, IRasterWorkspaceEx
        Private ReadOnly folder As String
        Private ReadOnly geodatabase As Boolean

        Public Sub New(fileName As String, geodatabase As Boolean)
            folder = Norm(fileName).TrimEnd(Path.DirectorySeparatorChar)
            If Not Directory.Exists(folder) OrElse (geodatabase AndAlso Not folder.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase)) Then
                Throw New DirectoryNotFoundException("ワークスペース " & folder & " を開けません")
            End If
            Me.geodatabase = geodatabase
        End Sub

        ''' <summary>
        ''' フォルダは区切りで終わり (名前をそのまま足せる)、ファイル ジオデータベースは区切りなし。
        ''' </summary>
        Public ReadOnly Property PathName As String Implements IWorkspace.PathName
            Get
                Return If(geodatabase, folder, folder & Path.DirectorySeparatorChar)
            End Get
        End Property

        Public Function OpenRasterDataset(name As String) As IRasterDataset Implements IRasterWorkspace.OpenRasterDataset, IRasterWorkspaceEx.OpenRasterDataset
            Return New RasterDataset(Stored(Path.Combine(folder, Norm(name))))
        End Function

        Public Function Datasets(datasetType As esriDatasetType) As IEnumDataset Implements IWorkspace.Datasets
            Dim found As New List(Of IDataset)
            For Each file In Directory.GetFiles(folder)
                Select Case Path.GetExtension(file).ToLower
                    Case ".cat"
                        ' Catalogs found here carry no name or other data, unlike the datasets
                        ' ArcObjects enumerates, which each expose their name.
                        If datasetType = esriDatasetType.esriDTRasterCatalog Then found.Add(New RasterCatalog)
                    Case ".tif", ".jpg"
                        If datasetType = esriDatasetType.esriDTRasterDataset Then found.Add(New RasterDataset(file))
                End Select
            Next
            Return New DatasetList(found)
        End Function

        ''' <summary>
        ''' カタログの表を作る。同じ名前のカタログがあるとき、シェープやラスタのフィールドがないときは失敗する。
        ''' </summary>
        Public Function CreateRasterCatalog(name As String, fields As IFields, shapeFieldName As String, rasterFieldName As String, configKeyword As String) As IRasterCatalog Implements IRasterWorkspaceEx.CreateRasterCatalog
            ' configKeyword is ignored here, and only the header row is written, with no field
            ' definitions stored; ArcObjects uses the keyword to choose the catalog's storage
            ' configuration.
            Dim table = Path.Combine(folder, name & ".cat")
            If Not geodatabase OrElse File.Exists(table) Then Throw New IOException("ラスター カタログ " & name & " は作れません")
            Dim names = CType(fields, Fields).Items.Select(Function(f) CType(f, Field).Name_2)
            If Not names.Contains(shapeFieldName) OrElse Not names.Contains(rasterFieldName) Then
                Throw New ArgumentException("フィールド " & shapeFieldName & ", " & rasterFieldName & " がありません")
            End If
            File.WriteAllLines(table, {RasterCatalog.Header})
            Return New RasterCatalog
        End Function
    End Class

    Friend Class DatasetList
        Implements IEnumDataset
        Private ReadOnly items As Queue(Of IDataset)

        Public Sub New(items As IEnumerable(Of IDataset))
            Me.items = New Queue(Of IDataset)(items)
        End Sub

        Public Function [Next]() As IDataset Implements IEnumDataset.Next
            Return If(items.Count > 0, items.Dequeue, Nothing)
        End Function
    End Class
End Namespace

Namespace DataSourcesRaster
    Public Interface IRasterWorkspace
        Function OpenRasterDataset(name As String) As IRasterDataset
    End Interface

    Public Class RasterWorkspaceFactory
        Implements IWorkspaceFactory

        ''' <summary>
        ''' hWnd is ignored here; in ArcObjects it is the parent window for any dialog the factory
        ''' shows.
        ''' </summary>
        Public Function OpenFromFile(fileName As String, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Return New Workspace(fileName, False)
        End Function
    End Class
End Namespace

Namespace DataSourcesGDB
    <ProgId("esriDataSourcesGDB.FileGDBWorkspaceFactory")>
    Public Class FileGDBWorkspaceFactory
        Implements IWorkspaceFactory

        Public Function OpenFromFile(fileName As String, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Return New Workspace(fileName, True)
        End Function
    End Class
End Namespace
