Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Globalization
Imports Ionic.Zip

''' <summary>
''' テストのデータを作り、出力を確かめる。図郭は 40 x 30 画素の画像で、地図の枠は画素 (5,4)-(35,26)、
''' 北西の角が北緯 35°40′ 東経 139°45′、南東の角が北緯 35°35′ 東経 139°52′30″。
''' </summary>
Friend Module Sheets
    ''' <summary>
    ''' Right 35 and bottom 26 give the frame corners (5,4)-(35,26).
    ''' </summary>
    Public ReadOnly Frame As New Rectangle(5, 4, 30, 22)
    ''' <summary>
    ''' 139°45′ is 139.75 and 139°52′30″ is 139.875; North and South are 35°40′ and 35°35′ in
    ''' degrees.
    ''' </summary>
    Public Const West = 139.75, East = 139.875, North = 35 + 40 / 60, South = 35 + 35 / 60

    ''' <summary>
    ''' 一時フォルダの下に空のフォルダを作る。
    ''' </summary>
    Public Function NewFolder(Optional name As String = "") As String
        ' A fresh GUID folder per call keeps tests apart; the default empty name returns that
        ' folder itself.
        Dim folder = Path.Combine(Path.GetTempPath(), "denshichizu-tests", Guid.NewGuid().ToString("N"), name)
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' 管理ファイルの 1 行: 0 図郭記号、2 名前、13-36 北西・南西・南東・北東の角の緯度と経度 (度 分 秒)、
    ''' 45-52 同じ角の画素の位置 (x, y)。画素の枠は frame (既定は Frame)。
    ''' </summary>
    Public Function ManagementRow(id As String, Optional frame As Rectangle = Nothing) As String
        ' A Rectangle default of Nothing is empty, so omitting frame uses the module's Frame.
        If frame.IsEmpty Then frame = Sheets.Frame
        ' 53 fields, indices 0 to 52; those left unset become "0" when joined.
        Dim fields(52) As String
        fields(0) = id
        fields(2) = "sheet" & id
        Dim corners = {{"35", "40", "0", "139", "45", "0"}, {"35", "35", "0", "139", "45", "0"},
                       {"35", "35", "0", "139", "52", "30"}, {"35", "40", "0", "139", "52", "30"}}
        ' VB names ignore case, so Frame here is the parameter; corners follow the row order NW,
        ' SW, SE, NE, giving 5,4,5,26,35,26,35,4 by default.
        Dim pixels = {Frame.Left, Frame.Top, Frame.Left, Frame.Bottom, Frame.Right, Frame.Bottom, Frame.Right, Frame.Top}
        For c = 0 To 3
            For k = 0 To 5
                ' Corner c takes fields 13+6c to 18+6c, e.g. SE (c = 2) fills 25 to 30.
                fields(13 + c * 6 + k) = corners(c, k)
            Next
            ' Pixel x goes to 45+2c and y to 46+2c, so NE ends at fields 51 and 52.
            fields(45 + c * 2) = pixels(c * 2).ToString
            fields(46 + c * 2) = pixels(c * 2 + 1).ToString
        Next
        Return String.Join(",", fields.Select(Function(f) If(f, "0")))
    End Function

    ''' <summary>
    ''' 図郭の画像 (白地に青い地図と赤い線) とワールド ファイルを folder に書き、画像のパスを返す。
    ''' </summary>
    Public Function SheetImage(folder As String, id As String, extension As String, Optional withWorldFile As Boolean = True) As String
        Dim image = Path.Combine(folder, "dkg25000sheet" & id & extension)
        Using bitmap As New Bitmap(40, 30), g = Graphics.FromImage(bitmap)
            g.Clear(Color.White)
            g.FillRectangle(Brushes.Blue, Frame)
            g.FillRectangle(Brushes.Red, Frame.Left, 14, Frame.Width, 2)
            ' Any extension other than .jpg is written as TIFF.
            bitmap.Save(image, If(extension = ".jpg", ImageFormat.Jpeg, ImageFormat.Tiff))
        End Using
        ' The world file's six lines are the same for every id.
        If withWorldFile Then File.WriteAllLines(Path.ChangeExtension(image, If(extension = ".jpg", ".jgw", ".tfw")), {"2.5", "0", "0", "-2.5", "-36000", "-150000"})
        Return image
    End Function

    ''' <summary>
    ''' オンライン提供の ZIP ファイル &lt;id&gt;.zip: &lt;id&gt;/ に図郭の画像、ワールド ファイル、管理ファイル (行は row、既定は id の行)。
    ''' </summary>
    Public Function OnlineArchive(folder As String, id As String, extension As String, Optional withWorldFile As Boolean = True, Optional row As String = Nothing) As String
        ' The content folder is named id, so the archive entries sit under id/.
        Dim content = NewFolder(id)
        SheetImage(content, id, extension, withWorldFile)
        File.WriteAllLines(Path.Combine(content, id & ".csv"), {"header", If(row, ManagementRow(id))})
        Return Archive(content, Path.Combine(folder, id & ".zip"))
    End Function

    ''' <summary>
    ''' DVD のフォルダ: KANRI2KN.CSV (見出しと ids の行)、DATA\&lt;id&gt;.zip (archived の図郭、&lt;id&gt;/ に画像とワールド ファイル)。
    ''' </summary>
    Public Function DvdFolder(ids As String(), archived As String()) As String
        Dim dvd = NewFolder("dvd")
        File.WriteAllLines(Path.Combine(dvd, "KANRI2KN.CSV"), {"header"}.Concat(ids.Select(AddressOf ManagementRow)))
        Directory.CreateDirectory(Path.Combine(dvd, "DATA"))
        For Each id In archived
            Dim content = NewFolder(id)
            SheetImage(content, id, ".tif")
            Archive(content, Path.Combine(dvd, "DATA", id & ".zip"))
        Next
        Return dvd
    End Function

    Private Function Archive(content As String, file As String) As String
        Using zip As New ZipFile
            ' Naming the archive directory after the folder puts every entry under <id>/.
            zip.AddDirectory(content, Path.GetFileName(content))
            zip.Save(file)
        End Using
        Return file
    End Function

    ''' <summary>
    ''' 出力のワールド ファイルが、出力の画像の地図の枠の角を管理ファイルの角の経緯度に移すこと、
    ''' .prj が JGD2000 であることを確かめる。clipped なら出力の画像は枠だけ。
    ''' </summary>
    Public Sub AssertGeoreferenced(output As String, clipped As Boolean)
        Dim extension = Path.GetExtension(output)
        ' The world file extension is the extension's first and last letters plus "w": .tif gives
        ' tfw, .jpg gives jgw.
        Dim w = File.ReadAllLines(Path.ChangeExtension(output, extension.Substring(1, 1) & extension.Substring(extension.Length - 1) & "w")).Select(Function(l) Double.Parse(l, CultureInfo.InvariantCulture)).ToArray
        ' A clipped output starts at the frame, so the frame corner is pixel (0,0).
        Dim origin = If(clipped, New Point(0, 0), Frame.Location)
        For Each corner In {New Point(0, 0), New Point(Frame.Width, Frame.Height), New Point(0, Frame.Height)}
            ' World files map pixel centres, so a pixel edge lies half a pixel before them;
            ' unclipped NW gives column 4.5, row 3.5.
            Dim column = origin.X + corner.X - 0.5, row = origin.Y + corner.Y - 0.5
            ' The comparison is to 6 decimal places.
            Assert.Equal(If(corner.X = 0, West, East), w(0) * column + w(2) * row + w(4), 6)
            Assert.Equal(If(corner.Y = 0, North, South), w(1) * column + w(3) * row + w(5), 6)
        Next
        ' The bytes are read first, so the output file is not held open while the image is loaded.
        Using image = System.Drawing.Image.FromStream(New MemoryStream(File.ReadAllBytes(output)))
            Assert.Equal(If(clipped, Frame.Size, New Size(40, 30)), image.Size)
        End Using
        Assert.Contains("GCS_JGD_2000", File.ReadAllText(Path.ChangeExtension(output, ".prj")))
    End Sub
End Module
