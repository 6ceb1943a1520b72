''' <summary>
''' J6 ファイル ジオデータベースへの出力とラスター カタログ。ジオデータベースの中はこの代わりのつくり
''' (&lt;名前&gt;.tif とその .stats、カタログは &lt;名前&gt;.cat の表)。
''' </summary>
Public Class GeodatabaseTests
    Private ReadOnly input As String = Sheets.NewFolder()
    ''' <summary>
    ''' The folder name must end in .gdb to open as a file geodatabase.
    ''' </summary>
    Private ReadOnly geodatabase As String = Sheets.NewFolder("x.gdb")

    ''' <summary>
    ''' オンライン版のタブで ZIP ファイルを選び、出力先をジオデータベースにして (laterOutput があれば、
    ''' カタログを選んだ後でそれに変えて) OK を押す。
    ''' </summary>
    Private Function ConvertOnline(catalog As Boolean, archives As String(), Optional laterOutput As String = Nothing) As Session
        ' Not Shared because it writes the instance's geodatabase path into the output box.
        Return New Session().OnDialog(Sub(dialog) Session.Click(dialog, "ImportZipButton")).
            OnFileDialog(archives).
            OnDialog(Sub(dialog)
                         Session.Find(dialog, "OutputWS").Text = geodatabase
                         CType(Session.Find(dialog, "catalogchecbox"), CheckBox).Checked = catalog
                         ' The output is changed after the catalog box is checked, to see whether
                         ' the checked state follows the new output.
                         If laterOutput IsNot Nothing Then Session.Find(dialog, "OutputWS").Text = laterOutput
                         Session.Click(dialog, "OKButton")
                     End Sub)
    End Function

    ''' <summary>
    ''' 各図郭のラスタに位置と統計があり、カタログに図郭ごとに 1 行あること。
    ''' </summary>
    Friend Shared Sub AssertLoaded(geodatabase As String, ParamArray ids As String())
        For Each id In ids
            Sheets.AssertGeoreferenced(Path.Combine(geodatabase, "i25k" & id & ".tif"), clipped:=True)
            ' Each sheet's .stats file must have exactly three lines.
            Assert.Equal(3, File.ReadAllLines(Path.Combine(geodatabase, "i25k" & id & ".stats")).Length)
        Next
        ' Skip(1) drops the header row; column 1 of each tab-separated row is the Name field.
        Dim rows = File.ReadAllLines(Path.Combine(geodatabase, "I25K_denshichizu.cat")).Skip(1).Select(Function(r) r.Split(vbTab(0))(1))
        ' Both sides are sorted, so the catalog rows may be in any order.
        Assert.Equal(ids.Select(Function(id) "i25k" & id).OrderBy(Function(n) n), rows.OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub OnlineSheetsGoIntoANewGeodatabaseAndItsCatalog()
        Dim ui = ConvertOnline(True, {Sheets.OnlineArchive(input, "533946", ".tif"), Sheets.OnlineArchive(input, "533947", ".jpg")})
        ui.Run()
        Assert.Equal({"変換が終了しました。"}, ui.Messages)
        AssertLoaded(geodatabase, "533946", "533947")
    End Sub

    <Fact>
    Public Sub RefusesACatalogInAGeodatabaseThatIsNotNew()
        Dim archive = Sheets.OnlineArchive(input, "533946", ".tif")
        ' The first run creates the geodatabase's catalog, so the second run, again asking for a
        ' catalog, finds the geodatabase not new.
        ConvertOnline(True, {archive}).Run()
        Dim cleared As String = Nothing
        Dim ui = ConvertOnline(True, {archive}).OnDialog(
            Sub(dialog)
                cleared = Session.Find(dialog, "OutputWS").Text
                Session.Click(dialog, "キャンセル")
            End Sub)
        ui.Run()
        Assert.Equal({"新規ファイル ジオデータベースを選択してください。"}, ui.Messages)
        Assert.Equal("", cleared)
        ' The refused run leaves the first run's rasters and its single catalog row intact.
        AssertLoaded(geodatabase, "533946")
    End Sub

    <Fact>
    Public Sub ACatalogCheckedForAGeodatabaseIsNotMadeInAFolderChosenLater()
        Dim folder = Sheets.NewFolder()
        ' CreateRasterCatalog refuses a non-geodatabase workspace, so the success here shows no
        ' catalog was attempted in the folder chosen later.
        Dim ui = ConvertOnline(True, {Sheets.OnlineArchive(input, "533946", ".tif")}, folder)
        ui.Run()
        Assert.Equal({"変換が終了しました。"}, ui.Messages)
        Sheets.AssertGeoreferenced(Path.Combine(folder, "i25k533946.tif"), clipped:=True)
    End Sub

    <Fact>
    Public Sub WithoutTheCatalogASecondRunAddsASuffix()
        Dim archive = Sheets.OnlineArchive(input, "533946", ".tif")
        ConvertOnline(False, {archive}).Run()
        ' Without the catalog the second run is allowed and the same sheet gets the suffix _1
        ' instead of overwriting; no .cat table is ever written.
        ConvertOnline(False, {archive}).Run()
        Sheets.AssertGeoreferenced(Path.Combine(geodatabase, "i25k533946_1.tif"), clipped:=True)
        Assert.False(File.Exists(Path.Combine(geodatabase, "I25K_denshichizu.cat")))
    End Sub
End Class
