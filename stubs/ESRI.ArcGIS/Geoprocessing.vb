' ArcObjects の代わり (stand-in): ジオプロセッサとアドインが使うツール。ツールの入力はパスでも
' ラスタ (データセット) のオブジェクトでもよい。ReturnValue は出力のフルパス。失敗したツールは例外を投げる。
Imports System.Globalization
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

Namespace Geoprocessing
    Public Interface IGeoProcessorResult
        ReadOnly Property ReturnValue As Object
    End Interface

    Public Interface IGpEnumList
        Function [Next]() As String
    End Interface

    Friend Class GeoProcessorResult
        Implements IGeoProcessorResult, IGpEnumList
        Private ReadOnly values As Queue(Of String)

        Public Sub New(ParamArray values As String())
            Me.values = New Queue(Of String)(values)
        End Sub

        Public ReadOnly Property ReturnValue As Object Implements IGeoProcessorResult.ReturnValue
            Get
                Return values.Peek
            End Get
        End Property

        Public Function [Next]() As String Implements IGpEnumList.Next
            Return If(values.Count > 0, values.Dequeue, "")
        End Function
    End Class
End Namespace

Namespace Geoprocessor
    Public Interface IGPProcess
    End Interface

    Public MustInherit Class GPTool
        Implements IGPProcess
        ''' <summary>
        ''' ツールを実行し、出力のパスを返す。
        ''' </summary>
        Friend MustOverride Function Run(gp As Geoprocessor) As String
    End Class

    Public Class Geoprocessor
        ''' <summary>
        ''' Only the workspace entry is ever read back, by ListRasters; other environment settings
        ''' change nothing here, unlike ArcObjects.
        ''' </summary>
        Private ReadOnly environment As New Dictionary(Of String, Object)
        Public Property OverwriteOutput As Boolean
        ''' <summary>
        ''' Only stored here; outputs never reach a map, whereas ArcMap adds them as layers when
        ''' this is True.
        ''' </summary>
        Public Property AddOutputsToMap As Boolean

        Public Function Execute(process As IGPProcess, trackCancel As ITrackCancel) As IGeoProcessorResult
            ' trackCancel is ignored here and the tool runs to its end on the calling thread; in
            ' ArcObjects the tracker can stop a running tool.
            Return New GeoProcessorResult(CType(process, GPTool).Run(Me))
        End Function

        Public Sub SetEnvironmentValue(environmentName As String, value As Object)
            environment(environmentName) = value
        End Sub

        ''' <summary>
        ''' 環境の workspace にあるラスタの名前 (ファイル ジオデータベースでは拡張子なし)。
        ''' </summary>
        Public Function ListRasters(wildCard As String, rasterType As String) As IGpEnumList
            ' wildCard and rasterType are ignored here, so every .tif and .jpg file in the
            ' workspace is listed, where ArcObjects filters the names by both.
            Dim folder = Norm(CStr(environment("workspace")))
            Dim geodatabase = folder.TrimEnd(Path.DirectorySeparatorChar).EndsWith(".gdb", StringComparison.OrdinalIgnoreCase)
            Dim names = From file In Directory.GetFiles(folder)
                        Where {".tif", ".jpg"}.Contains(Path.GetExtension(file).ToLower)
                        Select If(geodatabase, Path.GetFileNameWithoutExtension(file), Path.GetFileName(file))
            Return New GeoProcessorResult(names.ToArray)
        End Function

        ''' <summary>
        ''' 出力のファイル。OverwriteOutput が False で、もうあれば失敗する。
        ''' </summary>
        Friend Function Target(output As Object) As String
            Dim file = Stored(CStr(output))
            If Not OverwriteOutput AndAlso IO.File.Exists(file) Then Throw New IOException(file & " はすでにあります")
            Return file
        End Function
    End Class
End Namespace

Namespace DataManagementTools
    ''' <summary>
    ''' セル サイズを倍率倍にする。左下の角は動かさない。
    ''' </summary>
    Public Class Rescale
        Inherits Geoprocessor.GPTool
        Public Property in_raster As Object
        Public Property out_raster As Object
        Public Property x_scale As Object
        Public Property y_scale As Object

        Friend Overrides Function Run(gp As Geoprocessor.Geoprocessor) As String
            Dim r = Raster.Open(in_raster)
            Dim g = r.Geo
            Dim left = g(1) * r.Height + g(2), bottom = g(4) * r.Height + g(5)
            Dim a = g(0) * x_scale, b = g(1) * y_scale, d = g(3) * x_scale, e = g(4) * y_scale
            Raster.Write(r.Image, gp.Target(out_raster), {a, b, left - b * r.Height, d, e, bottom - e * r.Height})
            Return Stored(CStr(out_raster))
        End Function
    End Class

    ''' <summary>
    ''' 位置を x_value, y_value だけ動かす。
    ''' </summary>
    Public Class Shift
        Inherits Geoprocessor.GPTool
        Public Property in_raster As Object
        Public Property out_raster As Object
        Public Property x_value As Object
        Public Property y_value As Object

        Friend Overrides Function Run(gp As Geoprocessor.Geoprocessor) As String
            Dim r = Raster.Open(in_raster)
            Dim g = r.Geo
            Raster.Write(r.Image, gp.Target(out_raster), {g(0), g(1), g(2) + x_value, g(3), g(4), g(5) + y_value})
            Return Stored(CStr(out_raster))
        End Function
    End Class

    ''' <summary>
    ''' 矩形 "xmin ymin xmax ymax" の中に中心があるセルを切り出す。一つもなければ失敗する。
    ''' </summary>
    Public Class Clip
        Inherits Geoprocessor.GPTool
        Public Property in_raster As Object
        Public Property out_raster As Object
        Public Property rectangle As Object

        Friend Overrides Function Run(gp As Geoprocessor.Geoprocessor) As String
            Dim r = Raster.Open(in_raster)
            Dim g = r.Geo
            Dim box = CStr(rectangle).Split(" "c).Select(Function(v) Double.Parse(v)).ToArray
            Dim column0 = Math.Max(0, CInt(Math.Ceiling((box(0) - g(2)) / g(0) - 0.5)))
            Dim column1 = Math.Min(r.Width - 1, CInt(Math.Floor((box(2) - g(2)) / g(0) - 0.5)))
            Dim row0 = Math.Max(0, CInt(Math.Ceiling((box(3) - g(5)) / g(4) - 0.5)))
            Dim row1 = Math.Min(r.Height - 1, CInt(Math.Floor((box(1) - g(5)) / g(4) - 0.5)))
            If column1 < column0 OrElse row1 < row0 Then Throw New ArgumentException("矩形 " & CStr(rectangle) & " の中にセルがありません")
            Using image = r.Image
                Dim part = image.Clone(New Drawing.Rectangle(column0, row0, column1 - column0 + 1, row1 - row0 + 1), image.PixelFormat)
                Raster.Write(part, gp.Target(out_raster), {g(0), g(1), g(2) + g(0) * column0, g(3), g(4), g(5) + g(4) * row0})
            End Using
            Return Stored(CStr(out_raster))
        End Function
    End Class

    ''' <summary>
    ''' 座標系を定義する: 104020 (JGD2000) の定義を &lt;ラスタ&gt;.prj に書く。ほかのコードは失敗する。
    ''' </summary>
    Public Class DefineProjection
        Inherits Geoprocessor.GPTool
        Public Property in_dataset As Object
        Public Property coor_system As Object

        Friend Overrides Function Run(gp As Geoprocessor.Geoprocessor) As String
            Dim file = Raster.PathOf(in_dataset)
            Dim coordinateSystem As New GeographicCoordinateSystem(CStr(coor_system))
            IO.File.WriteAllText(Path.ChangeExtension(file, ".prj"), GeographicCoordinateSystem.JGD2000)
            Return file
        End Function
    End Class

    ''' <summary>
    ''' 出力の名前が示す形式 (.tif, .jpg、ファイル ジオデータベースの中の名前) で画素を書き、
    ''' ワールド ファイルと .prj も写す。RGB_to_Colormap なら入力の色をカラーマップにした 8 ビットの画像にする。
    ''' </summary>
    Public Class CopyRaster
        Inherits Geoprocessor.GPTool
        Public Property in_raster As Object
        Public Property out_rasterdataset As Object
        Public Property RGB_to_Colormap As Boolean
        Public Property transform As Object

        Friend Overrides Function Run(gp As Geoprocessor.Geoprocessor) As String
            Dim r = Raster.Open(in_raster)
            Dim file = gp.Target(out_rasterdataset)
            Raster.Write(r.Image, file, r.Geo, RGB_to_Colormap)
            Dim projection = Path.ChangeExtension(r.File, ".prj")
            If IO.File.Exists(projection) Then IO.File.Copy(projection, Path.ChangeExtension(file, ".prj"), True)
            Return Norm(CStr(out_rasterdataset))
        End Function
    End Class

    ''' <summary>
    ''' バンド (赤、緑、青) ごとの最小、最大、平均、標準偏差を &lt;ラスタ&gt;.stats に書く。
    ''' </summary>
    Public Class CalculateStatistics
        Inherits Geoprocessor.GPTool
        Public Property in_raster_dataset As Object

        Friend Overrides Function Run(gp As Geoprocessor.Geoprocessor) As String
            Dim r = Raster.Open(in_raster_dataset)
            Dim pixels As Integer()
            Using image = r.Image
                pixels = Raster.Argb(image)
            End Using
            Dim lines As New List(Of String)
            For Each shift In {16, 8, 0}
                Dim band = pixels.Select(Function(p) CDbl((p >> shift) And &HFF)).ToArray
                Dim mean = band.Average
                Dim deviation = Math.Sqrt(band.Select(Function(v) (v - mean) * (v - mean)).Average)
                lines.Add(String.Join(" ", {band.Min, band.Max, mean, deviation}.Select(Function(v) v.ToString("R", CultureInfo.InvariantCulture))))
            Next
            IO.File.WriteAllLines(Path.ChangeExtension(r.File, ".stats"), lines)
            Return Norm(CStr(in_raster_dataset))
        End Function
    End Class
End Namespace

Namespace ConversionTools
    ''' <summary>
    ''' 入力のラスタ (; 区切り) を Output_Geodatabase のラスタ カタログに 1 行ずつ読み込む。同じラスタをもう一度
    ''' 読み込めば、行がもう 1 つ増える。
    ''' </summary>
    Public Class RasterToGeodatabase
        Inherits Geoprocessor.GPTool
        Public Property Input_Rasters As Object
        Public Property Output_Geodatabase As Object

        Friend Overrides Function Run(gp As Geoprocessor.Geoprocessor) As String
            Dim table = Norm(CStr(Output_Geodatabase)) & ".cat"
            Dim rows = File.ReadAllLines(table).ToList
            For Each rasterPath In CStr(Input_Rasters).Split(";"c)
                Dim r = Raster.Open(rasterPath)
                Dim name = Path.GetFileNameWithoutExtension(r.File)
                Dim e = r.Extent
                Dim shape = String.Join(" ", {e.XMin, e.YMin, e.XMax, e.YMax}.Select(Function(v) v.ToString("R", CultureInfo.InvariantCulture)))
                rows.Add(rows.Count & vbTab & name & vbTab & shape)
            Next
            File.WriteAllLines(table, rows)
            Return Norm(CStr(Output_Geodatabase))
        End Function
    End Class
End Namespace
