' ArcObjects の代わり (stand-in): ラスタ。TIFF (.tif) と JPEG (.jpg) を System.Drawing で読み書きし、
' 位置はワールド ファイル (.tfw, .jgw の 6 行) で持つ。ワールド ファイルがなければセル サイズ 1 の画素の空間に置く:
' TIFF は (0,0)-(列数,行数)、JPEG は (0,-行数)-(列数,0)。カラーマップ付きの TIFF は LibTiff.NET で書く。
' パスには \ も使える。返すパスの区切りはこのプラットフォームのもの。
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports BitMiracle.LibTiff.Classic
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace Geodatabase
    Public Interface IRaster
    End Interface

    Public Interface IPnt
        ReadOnly Property X As Double
        ReadOnly Property Y As Double
    End Interface

    Public Interface IRasterProps
        ReadOnly Property Extent As IEnvelope
        ReadOnly Property MeanCellSize As IPnt
    End Interface

    Public Interface IDataset
    End Interface

    Public Interface IRasterDataset
        Inherits IDataset
        Function CreateDefaultRaster() As IRaster
    End Interface
End Namespace

Namespace Carto
    Public Interface IRasterLayer
        Sub CreateFromRaster(raster As IRaster)
        Sub CreateFromFilePath(path As String)
        ReadOnly Property RowCount As Integer
        ReadOnly Property ColumnCount As Integer
        ReadOnly Property VisibleExtent As IEnvelope
        ReadOnly Property Raster As IRaster
    End Interface

    Public Class RasterLayer
        Implements IRasterLayer
        Private source As DataSourcesRaster.Raster

        Public Sub CreateFromRaster(raster As IRaster) Implements IRasterLayer.CreateFromRaster
            source = raster
        End Sub

        Public Sub CreateFromFilePath(path As String) Implements IRasterLayer.CreateFromFilePath
            source = DataSourcesRaster.Raster.Open(path)
        End Sub

        Public ReadOnly Property RowCount As Integer Implements IRasterLayer.RowCount
            Get
                Return source.Height
            End Get
        End Property

        Public ReadOnly Property ColumnCount As Integer Implements IRasterLayer.ColumnCount
            Get
                Return source.Width
            End Get
        End Property

        Public ReadOnly Property VisibleExtent As IEnvelope Implements IRasterLayer.VisibleExtent
            Get
                Return source.Extent
            End Get
        End Property

        Public ReadOnly Property Raster As IRaster Implements IRasterLayer.Raster
            Get
                Return source
            End Get
        End Property
    End Class
End Namespace

Namespace DataSourcesRaster
    Public Interface IRaster2
    End Interface

    Public Enum esriGeoTransTypeEnum
        esriGeoTransPolyOrder1 = 1
    End Enum

    Public Interface IRasterGeometryProc
        Sub Warp(sourceControlPoints As IPointCollection, targetControlPoints As IPointCollection, transformType As esriGeoTransTypeEnum, ipRaster As IRaster)
        Sub Rectify(fullName As String, format As String, pRaster As IRaster)
    End Interface

    Public Class RasterGeometryProc
        Implements IRasterGeometryProc

        ''' <summary>
        ''' n 番目の元の点を n 番目の先の点に移す一次多項式 (アフィン) を最小二乗で求め、ラスタの位置に重ねる。
        ''' </summary>
        Public Sub Warp(sourceControlPoints As IPointCollection, targetControlPoints As IPointCollection, transformType As esriGeoTransTypeEnum, ipRaster As IRaster) Implements IRasterGeometryProc.Warp
            ' transformType is ignored here and a first-order fit is always used, while ArcObjects
            ' also offers higher orders.
            Dim source = CType(sourceControlPoints, Multipoint).Points
            Dim target = CType(targetControlPoints, Multipoint).Points
            Dim fx = Fit(source, target.Select(Function(p) p.X).ToList)
            Dim fy = Fit(source, target.Select(Function(p) p.Y).ToList)
            Dim r As Raster = ipRaster
            Dim g = r.Geo
            r.Geo = {fx(0) * g(0) + fx(1) * g(3), fx(0) * g(1) + fx(1) * g(4), fx(0) * g(2) + fx(1) * g(5) + fx(2),
                     fy(0) * g(0) + fy(1) * g(3), fy(0) * g(1) + fy(1) * g(4), fy(0) * g(2) + fy(1) * g(5) + fy(2)}
        End Sub

        ''' <summary>
        ''' value ≒ a * x + b * y + c の a, b, c (正規方程式をガウスの消去法で解く)。
        ''' </summary>
        Private Shared Function Fit(points As List(Of IPoint), values As List(Of Double)) As Double()
            Dim m(2, 3) As Double
            For i = 0 To points.Count - 1
                Dim row = {points(i).X, points(i).Y, 1.0, values(i)}
                For j = 0 To 2
                    For k = 0 To 3
                        m(j, k) += row(j) * row(k)
                    Next
                Next
            Next
            For c = 0 To 2
                Dim pivot = c
                For r = c + 1 To 2
                    If Math.Abs(m(r, c)) > Math.Abs(m(pivot, c)) Then pivot = r
                Next
                For k = 0 To 3
                    Dim t = m(c, k)
                    m(c, k) = m(pivot, k)
                    m(pivot, k) = t
                Next
                For r = 0 To 2
                    If r <> c Then
                        Dim f = m(r, c) / m(c, c)
                        For k = c To 3
                            m(r, k) -= f * m(c, k)
                        Next
                    End If
                Next
            Next
            Return {m(0, 3) / m(0, 0), m(1, 3) / m(1, 1), m(2, 3) / m(2, 2)}
        End Function

        ''' <summary>
        ''' ラスタの画素をそのまま (リサンプリングなしで) TIFF に書き、位置をワールド ファイルに書く。
        ''' </summary>
        Public Sub Rectify(fullName As String, format As String, pRaster As IRaster) Implements IRasterGeometryProc.Rectify
            Dim r As Raster = pRaster
            ' format is ignored here: the file type follows the extension of fullName (.jpg gives
            ' JPEG, anything else gives TIFF), whereas ArcObjects writes the format that this
            ' argument names.
            Raster.Write(r.Image, Stored(fullName), r.Geo)
        End Sub
    End Class

    ''' <summary>
    ''' 画像ファイルと位置。位置はセルの角の座標で x = Geo(0) * 列 + Geo(1) * 行 + Geo(2)、
    ''' y = Geo(3) * 列 + Geo(4) * 行 + Geo(5)。
    ''' </summary>
    Friend Class Raster
        Implements IRaster, IRaster2, IRasterProps
        Friend ReadOnly File As String
        Friend ReadOnly Width, Height As Integer
        Friend Geo As Double()

        Private Sub New(file As String)
            Me.File = file
            Using image = Me.Image
                Width = image.Width
                Height = image.Height
            End Using
            Dim world = WorldFile(file)
            If IO.File.Exists(world) Then
                Dim w = IO.File.ReadAllLines(world).Take(6).Select(Function(l) Double.Parse(l, CultureInfo.InvariantCulture)).ToArray
                Geo = {w(0), w(2), w(4) - w(0) / 2 - w(2) / 2, w(1), w(3), w(5) - w(1) / 2 - w(3) / 2}
            ElseIf Path.GetExtension(file).ToLower = ".jpg" Then
                Geo = {1, 0, 0, 0, -1, 0}
            Else
                Geo = {1, 0, 0, 0, -1, Height}
            End If
        End Sub

        ''' <summary>
        ''' ラスタ オブジェクト、ラスタ データセット、パスのどれからでも開く。
        ''' </summary>
        Friend Shared Function Open(source As Object) As Raster
            If TypeOf source Is Raster Then Return source
            Return New Raster(PathOf(source))
        End Function

        Friend Shared Function PathOf(source As Object) As String
            If TypeOf source Is RasterDataset Then Return CType(source, RasterDataset).File
            If TypeOf source Is Raster Then Return CType(source, Raster).File
            Return Stored(CStr(source))
        End Function

        Friend Function Image() As Bitmap
            Using stream = IO.File.OpenRead(File), picture = Drawing.Image.FromStream(stream)
                Return New Bitmap(picture)
            End Using
        End Function

        Public ReadOnly Property Extent As IEnvelope Implements IRasterProps.Extent
            Get
                Dim xs = {Geo(2), Geo(0) * Width + Geo(2), Geo(1) * Height + Geo(2), Geo(0) * Width + Geo(1) * Height + Geo(2)}
                Dim ys = {Geo(5), Geo(3) * Width + Geo(5), Geo(4) * Height + Geo(5), Geo(3) * Width + Geo(4) * Height + Geo(5)}
                Return New Envelope(xs.Min, ys.Min, xs.Max, ys.Max)
            End Get
        End Property

        Public ReadOnly Property MeanCellSize As IPnt Implements IRasterProps.MeanCellSize
            Get
                Return New Pnt With {.X = Math.Sqrt(Geo(0) ^ 2 + Geo(3) ^ 2), .Y = Math.Sqrt(Geo(1) ^ 2 + Geo(4) ^ 2)}
            End Get
        End Property

        ''' <summary>
        ''' .tif には .tfw、.jpg には .jgw。
        ''' </summary>
        Friend Shared Function WorldFile(file As String) As String
            Dim extension = Path.GetExtension(file)
            Return Path.ChangeExtension(file, extension.Substring(1, 1) & extension.Substring(extension.Length - 1) & "w")
        End Function

        ''' <summary>
        ''' 画素を拡張子の形式 (.jpg は JPEG、ほかは TIFF) で書き、位置をワールド ファイルに書く。
        ''' colormap なら画像の色をカラーマップにした 8 ビットの TIFF にする。
        ''' </summary>
        Friend Shared Sub Write(image As Bitmap, file As String, geo As Double(), Optional colormap As Boolean = False)
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            If colormap Then
                WriteColormap(image, file)
            Else
                image.Save(file, If(Path.GetExtension(file).ToLower = ".jpg", ImageFormat.Jpeg, ImageFormat.Tiff))
            End If
            image.Dispose()
            Dim world = {geo(0), geo(3), geo(1), geo(4), geo(2) + geo(0) / 2 + geo(1) / 2, geo(5) + geo(3) / 2 + geo(4) / 2}
            IO.File.WriteAllLines(WorldFile(file), world.Select(Function(v) v.ToString("R", CultureInfo.InvariantCulture)))
        End Sub

        Private Shared Sub WriteColormap(image As Bitmap, file As String)
            Dim pixels = Argb(image)
            Dim colors As New List(Of Integer)
            Dim indexes(pixels.Length - 1) As Byte
            Dim known As New Dictionary(Of Integer, Byte)
            For i = 0 To pixels.Length - 1
                Dim c = pixels(i) Or &HFF000000
                If Not known.ContainsKey(c) Then
                    If colors.Count < 256 Then
                        colors.Add(c)
                        known(c) = CByte(colors.Count - 1)
                    Else
                        ' 256 色を超えた色は一番近い色にする
                        known(c) = CByte(Enumerable.Range(0, 256).OrderBy(Function(k) Distance(colors(k), c)).First)
                    End If
                End If
                indexes(i) = known(c)
            Next
            ' TIFF のカラーマップは 16 ビット (0-65535) の値
            Dim level = Function(c As Integer, shift As Integer) CShort(((c >> shift) And &HFF) * 257 - If(((c >> shift) And &HFF) >= 128, 65536, 0))
            Dim red(255), green(255), blue(255) As Short
            For k = 0 To colors.Count - 1
                red(k) = level(colors(k), 16)
                green(k) = level(colors(k), 8)
                blue(k) = level(colors(k), 0)
            Next
            Using tif = Tiff.Open(file, "w")
                tif.SetField(TiffTag.IMAGEWIDTH, image.Width)
                tif.SetField(TiffTag.IMAGELENGTH, image.Height)
                tif.SetField(TiffTag.BITSPERSAMPLE, 8)
                tif.SetField(TiffTag.SAMPLESPERPIXEL, 1)
                tif.SetField(TiffTag.PHOTOMETRIC, Photometric.PALETTE)
                tif.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG)
                tif.SetField(TiffTag.ROWSPERSTRIP, image.Height)
                tif.SetField(TiffTag.COLORMAP, red, green, blue)
                For y = 0 To image.Height - 1
                    tif.WriteScanline(indexes, y * image.Width, y, 0)
                Next
            End Using
        End Sub

        Private Shared Function Distance(a As Integer, b As Integer) As Integer
            Distance = 0
            For shift = 0 To 16 Step 8
                Dim d = ((a >> shift) And &HFF) - ((b >> shift) And &HFF)
                Distance += d * d
            Next
        End Function

        ''' <summary>
        ''' 画素を 32 ビット ARGB の値で並べる (行ごと、左から)。
        ''' </summary>
        Friend Shared Function Argb(image As Bitmap) As Integer()
            Dim data = image.LockBits(New Rectangle(0, 0, image.Width, image.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            Dim pixels(image.Width * image.Height - 1) As Integer
            Marshal.Copy(data.Scan0, pixels, 0, pixels.Length)
            image.UnlockBits(data)
            Return pixels
        End Function
    End Class

    Friend Class Pnt
        Implements IPnt
        Public Property X As Double Implements IPnt.X
        Public Property Y As Double Implements IPnt.Y
    End Class

    Friend Class RasterDataset
        Implements IRasterDataset
        Friend ReadOnly File As String

        Public Sub New(file As String)
            If Not IO.File.Exists(file) Then Throw New FileNotFoundException("ラスタ " & file & " がありません", file)
            Me.File = file
        End Sub

        Public Function CreateDefaultRaster() As IRaster Implements IRasterDataset.CreateDefaultRaster
            Return Raster.Open(Me)
        End Function
    End Class
End Namespace
