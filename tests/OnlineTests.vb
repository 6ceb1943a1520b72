Imports System.Drawing
Imports System.Reflection
Imports BitMiracle.LibTiff.Classic

''' <summary>
''' オンライン版のタブ: J1 ZIP ファイルの追加、J2 ドロップ、J3 削除、J4 出力先、J5 変換。
''' </summary>
Public Class OnlineTests
    ''' <summary>
    ''' Each test instance gets fresh input and output folders, so file counts start from zero.
    ''' </summary>
    Private ReadOnly input As String = Sheets.NewFolder()
    Private ReadOnly output As String = Sheets.NewFolder()

    ''' <summary>
    ''' 「...」で ZIP ファイルを選び、出力先を入力して OK を押す。
    ''' </summary>
    Private Shared Function Convert(ui As Session, archives As String(), output As String, Optional options As Action(Of Form) = Nothing) As Session
        ' ImportZipButton opens a file dialog answered with archives; the next handler fills in
        ' the output, applies options and presses OK.
        Return ui.OnDialog(Sub(dialog) Session.Click(dialog, "ImportZipButton")).
            OnFileDialog(archives).
            OnDialog(Sub(dialog)
                         Session.Find(dialog, "OutputWS").Text = output
                         If options IsNot Nothing Then options(dialog)
                         Session.Click(dialog, "OKButton")
                     End Sub)
    End Function

    Private Shared Function Entries(dialog As Form) As String()
        ' Entry text is the archive's full path, so tests compare it with the paths they created.
        Return CType(Session.Find(dialog, "ListViewzip"), ListView).Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray
    End Function

    <Fact>
    Public Sub AddsTheArchivesWhoseNamesStartWithASheetNumber()
        Dim sheet = Sheets.OnlineArchive(input, "533946", ".tif")
        ' The copy has the same content as a valid sheet archive but a name that is not accepted,
        ' so only the first is listed: the filter goes by file name, not content.
        Dim other = Path.Combine(input, "2999.zip")
        File.Copy(sheet, other)
        Dim listed As String() = Nothing
        Call New Session().OnDialog(Sub(dialog) Session.Click(dialog, "ImportZipButton")).
            OnFileDialog(sheet, other).
            OnDialog(Sub(dialog)
                         listed = Entries(dialog)
                         Session.Click(dialog, "キャンセル")
                     End Sub).Run()
        Assert.Equal({sheet}, listed)
    End Sub

    <Fact>
    Public Sub RefusesArchivesThatAreNotSheets()
        Dim letters = Path.Combine(input, "abcd.zip")
        Dim shortName = Path.Combine(input, "abc")
        ' Both files are empty; they are refused by name before any content is read.
        File.WriteAllText(letters, "")
        File.WriteAllText(shortName, "")
        Dim listed As String() = Nothing
        Dim ui = New Session().OnDialog(Sub(dialog) Session.Click(dialog, "ImportZipButton")).
            OnFileDialog(letters).
            OnDialog(Sub(dialog) Session.Click(dialog, "ImportZipButton")).
            OnFileDialog(shortName).
            OnDialog(Sub(dialog)
                         listed = Entries(dialog)
                         Session.Click(dialog, "キャンセル")
                     End Sub)
        ui.Run()
        ' Each refused file gives its own message, one per ImportZipButton press, hence two.
        Assert.Equal(2, ui.Messages.Count)
        Assert.All(ui.Messages, Sub(m) Assert.Equal("選択されたファイルは電子地形図のファイルではありません。選択しなおしてください。", m))
        Assert.Empty(listed)
    End Sub

    <Fact>
    Public Sub AddsDroppedFilesAndRemovesTheSelectedOnes()
        Dim first = Sheets.OnlineArchive(input, "533946", ".tif")
        Dim second = Sheets.OnlineArchive(input, "533947", ".jpg")
        Dim afterDrop As String() = Nothing, afterMissingDrop As String() = Nothing, afterDelete As String() = Nothing
        ' A drop is imitated by invoking the protected Control.OnDragEnter with a FileDrop
        ' DataObject, so the list must add files already on DragEnter.
        Dim drop = Sub(list As Control, files As String())
                       Dim data As New DataObject(DataFormats.FileDrop, files)
                       GetType(Control).GetMethod("OnDragEnter", BindingFlags.Instance Or BindingFlags.NonPublic).
                           Invoke(list, {New DragEventArgs(data, 0, 0, 0, DragDropEffects.All, DragDropEffects.None)})
                   End Sub
        Call New Session().OnDialog(
            Sub(dialog)
                Dim list = CType(Session.Find(dialog, "ListViewzip"), ListView)
                drop(list, {first, second})
                afterDrop = Entries(dialog)
                ' Dropping an archive already listed and a file that does not exist changes
                ' nothing: no duplicates and no missing files.
                drop(list, {first, Path.Combine(input, "missing.zip")})
                afterMissingDrop = Entries(dialog)
                ' Only the first entry is selected, so DeleteButton must remove just that one.
                list.Items(0).Selected = True
                Session.Click(dialog, "DeleteButton")
                afterDelete = Entries(dialog)
                Session.Click(dialog, "キャンセル")
            End Sub).Run()
        Assert.Equal({first, second}, afterDrop)
        Assert.Equal({first, second}, afterMissingDrop)
        Assert.Equal({second}, afterDelete)
    End Sub

    <Fact>
    Public Sub ChoosesTheOutputAndOffersTheCatalogForGeodatabasesOnly()
        Dim chosen As String = Nothing
        Dim catalog As New List(Of Boolean)
        ' The folder chosen through referenceButton2 is written into OutputWS.
        Call New Session().OnDialog(Sub(dialog) Session.Click(dialog, "referenceButton2")).
            OnFolderDialog(output).
            OnDialog(Sub(dialog)
                         Dim outputWS = Session.Find(dialog, "OutputWS")
                         chosen = outputWS.Text
                         ' Trace: the plain chosen folder gives False, x.gdb gives True, x.mdb
                         ' gives True, and x without extension gives False; the box is enabled
                         ' from the extension of the typed text alone.
                         For Each typed In {chosen, "C:\data\x.gdb", "C:\data\x.mdb", "C:\data\x"}
                             outputWS.Text = typed
                             catalog.Add(Session.Find(dialog, "catalogchecbox").Enabled)
                         Next
                         Session.Click(dialog, "キャンセル")
                     End Sub).Run()
        Assert.Equal(output, chosen)
        Assert.Equal({False, True, True, False}, catalog)
    End Sub

    <Fact>
    Public Sub ConvertsTiffAndJpegSheetsIntoTheFolder()
        ' DVD 版のタブのチェック ボックスは、このタブの変換に関わらない
        Dim otherTab = Sub(dialog As Form) CType(Session.Find(dialog, "clipcheckbox2"), CheckBox).Checked = False
        ' Each sheet keeps its image format: the .tif archive gives i25k533946.tif and the .jpg
        ' one i25k533947.jpg.
        Dim ui = Convert(New Session, {Sheets.OnlineArchive(input, "533946", ".tif"), Sheets.OnlineArchive(input, "533947", ".jpg")}, output, otherTab)
        ui.Run()
        Assert.Equal({"変換が終了しました。"}, ui.Messages)
        Sheets.AssertGeoreferenced(Path.Combine(output, "i25k533946.tif"), clipped:=True)
        Sheets.AssertGeoreferenced(Path.Combine(output, "i25k533947.jpg"), clipped:=True)
    End Sub

    <Fact>
    Public Sub WithoutClippingKeepsTheWholeImageAndMapsTheTiffColours()
        Dim options = Sub(dialog As Form)
                          CType(Session.Find(dialog, "clipcheckbox"), CheckBox).Checked = False
                          ' colorcheckbox asks for the TIFF colours to be mapped; the result is
                          ' checked through the TIFF photometric tag.
                          CType(Session.Find(dialog, "colorcheckbox"), CheckBox).Checked = True
                      End Sub
        Convert(New Session, {Sheets.OnlineArchive(input, "533946", ".tif"), Sheets.OnlineArchive(input, "533947", ".jpg")}, output, options).Run()
        Sheets.AssertGeoreferenced(Path.Combine(output, "i25k533946.tif"), clipped:=False)
        Sheets.AssertGeoreferenced(Path.Combine(output, "i25k533947.jpg"), clipped:=False)
        Using tif = Tiff.Open(Path.Combine(output, "i25k533946.tif"), "r")
            ' PHOTOMETRIC must be PALETTE, that is, the output TIFF uses a colour map.
            Assert.Equal(Photometric.PALETTE, CType(tif.GetField(TiffTag.PHOTOMETRIC)(0).ToInt, Photometric))
        End Using
    End Sub

    <Fact>
    Public Sub ASecondRunIntoTheSameFolderAddsASuffix()
        Dim archive = Sheets.OnlineArchive(input, "533946", ".tif")
        Convert(New Session, {archive}, output).Run()
        ' The second run into the same folder must not overwrite the first output; it writes
        ' i25k533946_1.tif.
        Convert(New Session, {archive}, output).Run()
        Sheets.AssertGeoreferenced(Path.Combine(output, "i25k533946_1.tif"), clipped:=True)
    End Sub

    <Fact>
    Public Sub RefusesAnEmptyOrMissingOutput()
        Dim archive = Sheets.OnlineArchive(input, "533946", ".tif")
        ' An empty path and a path that does not exist each give their own message and clear the
        ' output box.
        For Each wrong In {"", Path.Combine(output, "missing")}
            Dim cleared As String = Nothing
            Dim ui = Convert(New Session, {archive}, wrong).OnDialog(
                Sub(dialog)
                    cleared = Session.Find(dialog, "OutputWS").Text
                    Session.Click(dialog, "キャンセル")
                End Sub)
            ui.Run()
            Assert.Equal({If(wrong = "", "出力先が指定されていません。", "指定した保存先が存在しません。")}, ui.Messages)
            Assert.Equal("", cleared)
        Next
        ' Neither refused run may write anything.
        Assert.Empty(Directory.GetFiles(output))
    End Sub

    <Fact>
    Public Sub AsksBeforeConvertingTheSameSheetTwice()
        Dim again = Sheets.NewFolder()
        Dim listed As String() = Nothing
        ' Both archives are named for sheet 533946 but sit in different folders, so both are
        ' listed and the duplicate question is asked; Answer No must empty the list and convert
        ' nothing.
        Dim ui = Convert(New Session With {.Answer = DialogResult.No}, {Sheets.OnlineArchive(input, "533946", ".tif"), Sheets.OnlineArchive(again, "533946", ".tif")}, output).
            OnDialog(Sub(dialog)
                         listed = Entries(dialog)
                         Session.Click(dialog, "キャンセル")
                     End Sub)
        ui.Run()
        Assert.Equal({"重複した図郭が選択されています。変換を続行しますか？"}, ui.Messages)
        Assert.Empty(listed)
        Assert.Empty(Directory.GetFiles(output))
    End Sub

    <Fact>
    Public Sub ReportsAFailedSheetAndConvertsNothingUnmatched()
        ' This management row makes clipping fail, so the run reports the clipping error and then
        ' the overall failure.
        Dim outside = Sheets.ManagementRow("533946", New Rectangle(100, 100, 30, 22))
        Dim failed = Convert(New Session, {Sheets.OnlineArchive(input, "533946", ".tif", row:=outside)}, output)
        failed.Run()
        Assert.Equal({"切り抜きに失敗しました。", "変換に失敗しました。"}, failed.Messages)
        ' 失敗した変換の管理ファイルは閉じられ、次の変換が読める
        Convert(New Session, {Sheets.OnlineArchive(Sheets.NewFolder(), "533946", ".tif")}, output).Run()
        Sheets.AssertGeoreferenced(Path.Combine(output, "i25k533946.tif"), clipped:=True)
        ' The archive for 533947 carries a management row only for 533948; this run still ends
        ' with the success message.
        Dim unmatched = Convert(New Session, {Sheets.OnlineArchive(Sheets.NewFolder(), "533947", ".tif", row:=Sheets.ManagementRow("533948"))}, output)
        unmatched.Run()
        Assert.Equal({"変換が終了しました。"}, unmatched.Messages)
        ' An existing x.mdb file as output makes the run fail.
        Dim personal = Path.Combine(output, "x.mdb")
        File.WriteAllText(personal, "")
        Dim notCopied = Convert(New Session, {Sheets.OnlineArchive(Sheets.NewFolder(), "533947", ".tif")}, personal)
        notCopied.Run()
        Assert.Equal({"変換に失敗しました。"}, notCopied.Messages)
        ' The four files include the x.mdb the test wrote itself, so all the runs together wrote
        ' three.
        Assert.Equal(4, Directory.GetFiles(output).Length)
    End Sub

    <Fact>
    Public Sub RefusesArchivesWithoutWorldFiles()
        ' An archive without its world file is refused as another format, and nothing is written.
        Dim ui = Convert(New Session, {Sheets.OnlineArchive(input, "533946", ".tif", withWorldFile:=False)}, output)
        ui.Run()
        Assert.Equal({"オンライン提供（定形図郭）版以外の形式のデータが選択されています。処理を終了します。"}, ui.Messages)
        Assert.Empty(Directory.GetFiles(output))
    End Sub
End Class
