''' <summary>
''' DVD 版のタブ: J7 DVD のフォルダと図郭の一覧、J8 図郭の移動、J9 変換、J6 ジオデータベースとカタログ。
''' </summary>
Public Class DvdTests
    ''' <summary>
    ''' xUnit creates a new instance of the class for each Fact, so every test writes into its own
    ''' empty folder.
    ''' </summary>
    Private ReadOnly output As String = Sheets.NewFolder()

    ''' <summary>
    ''' The cast to String throws if the list holds items of any other type, so this only suits
    ''' lists filled with plain strings.
    ''' </summary>
    Private Shared Function Listed(dialog As Form, name As String) As String()
        Return CType(Session.Find(dialog, name), ListBox).Items.Cast(Of String).ToArray
    End Function

    ''' <summary>
    ''' DVD のタブで「...」から DVD のフォルダを選ぶ。
    ''' </summary>
    Private Shared Function ChooseDvd(ui As Session, dvd As String) As Session
        Return ui.OnDialog(Sub(dialog)
                               ' Index 1 is the second tab, "DVD 版", as HostTests asserts for the
                               ' tab order.
                               CType(Session.Find(dialog, "TabControl1"), TabControl).SelectedIndex = 1
                               ' The folder dialog that referenceButton3 opens is answered by the
                               ' OnFolderDialog handler chained after this one, so the handlers
                               ' must stay in the order the dialogs appear.
                               Session.Click(dialog, "referenceButton3")
                           End Sub).
            OnFolderDialog(dvd)
    End Function

    ''' <summary>
    ''' DVD のフォルダを選び、全部の図郭を移して OK を押す。
    ''' </summary>
    Private Shared Function Convert(dvd As String, output As String, Optional options As Action(Of Form) = Nothing) As Session
        ' MoveAllItem runs first so every listed sheet becomes a target. options runs after the
        ' output text is set and before OK, so it can change any control, including the output,
        ' last.
        Dim ui = ChooseDvd(New Session, dvd).OnDialog(
            Sub(dialog)
                Session.Click(dialog, "MoveAllItem")
                Session.Find(dialog, "OutputWS2").Text = output
                If options IsNot Nothing Then options(dialog)
                Session.Click(dialog, "OKButton2")
            End Sub)
        ' Run drives all the queued handlers. The session is returned so callers can read Messages
        ' afterwards.
        ui.Run()
        Return ui
    End Function

    <Fact>
    Public Sub ChoosingTheDvdListsItsSheets()
        ' Listing needs only the management data, so no archives are created (empty second array).
        Dim dvd = Sheets.DvdFolder({"533946", "533947"}, {})
        Dim chosen As String() = Nothing, pasted As String() = Nothing
        Call ChooseDvd(New Session, dvd).OnDialog(
            Sub(dialog)
                chosen = Listed(dialog, "InIndex")
                ' Clearing the list and retyping the path with a trailing "\" must rebuild the
                ' same list, so it is refilled from the text box and the separator is tolerated.
                CType(Session.Find(dialog, "InIndex"), ListBox).Items.Clear()
                Session.Find(dialog, "InputData").Text = dvd & "\"
                pasted = Listed(dialog, "InIndex")
                Session.Click(dialog, "キャンセル")
            End Sub).Run()
        Assert.Equal({"533946 (sheet533946)", "533947 (sheet533947)"}, chosen)
        Assert.Equal(chosen, pasted)
    End Sub

    <Fact>
    Public Sub RefusesAFolderWithoutTheManagementFile()
        Dim cleared As String = Nothing
        ' The fresh output folder has no management file (KANRI2KN.CSV in the test below), so
        ' choosing it must be refused.
        Dim ui = ChooseDvd(New Session, output).OnDialog(
            Sub(dialog)
                cleared = Session.Find(dialog, "InputData").Text
                Session.Click(dialog, "キャンセル")
            End Sub)
        ui.Run()
        Assert.Equal({"管理ファイルが見つかりません。正しいドライブ先を指定してください。"}, ui.Messages)
        ' The refusal also clears the path, so a bad folder is not kept for the next step.
        Assert.Equal("", cleared)
    End Sub

    <Fact>
    Public Sub MovesSheetsBetweenTheLists()
        Dim dvd = Sheets.DvdFolder({"533946", "533947", "533948"}, {})
        Dim steps As New List(Of String())
        Call ChooseDvd(New Session, dvd).OnDialog(
            Sub(dialog)
                Dim source = CType(Session.Find(dialog, "InIndex"), ListBox)
                Dim target = CType(Session.Find(dialog, "OutIndex"), ListBox)
                ' Substring(0, 6) keeps only the sheet number and drops the " (name)" part shown
                ' in the list.
                Dim record = Sub() steps.Add(target.Items.Cast(Of String).Select(Function(i) i.Substring(0, 6)).ToArray)
                ' Trace: moving index 1 takes 533947; the source then holds 533946 and 533948, and
                ' selecting both appends them after it; deleting target index 0 removes 533947;
                ' DeletAllItem empties the list; MoveAllItem then brings back all three.
                source.SetSelected(1, True)
                Session.Click(dialog, "MoveItem")
                record()
                source.SetSelected(0, True)
                source.SetSelected(1, True)
                Session.Click(dialog, "MoveItem")
                record()
                target.SetSelected(0, True)
                Session.Click(dialog, "DeletItem")
                record()
                Session.Click(dialog, "DeletAllItem")
                record()
                Session.Click(dialog, "MoveAllItem")
                record()
                Session.Click(dialog, "キャンセル")
            End Sub).Run()
        Assert.Equal({"533947"}, steps(0))
        Assert.Equal({"533947", "533946", "533948"}, steps(1))
        Assert.Equal({"533946", "533948"}, steps(2))
        Assert.Empty(steps(3))
        Assert.Equal(3, steps(4).Length)
    End Sub

    <Fact>
    Public Sub ConvertsTheChosenSheetsAndNamesTheMissingArchive()
        ' Three sheets are listed but archives exist only for 533946 and 533947, so 533948 is the
        ' one named as missing.
        Dim ui = ChooseDvd(New Session, Sheets.DvdFolder({"533946", "533947", "533948"}, {"533946", "533947"})).
            OnDialog(Sub(dialog)
                         Session.Click(dialog, "MoveAllItem")
                         ' referenceButton4 opens the output folder dialog, answered by the
                         ' following OnFolderDialog.
                         Session.Click(dialog, "referenceButton4")
                     End Sub).
            OnFolderDialog(output).
            OnDialog(Sub(dialog) Session.Click(dialog, "OKButton2"))
        ui.Run()
        ' The missing archive is reported first and does not stop the run; the run still ends with
        ' the success message.
        Assert.Equal({"以下のファイルが存在しないか、変換対象の画像が別の圧縮ファイルに含まれています。" & vbNewLine & "533948.zip", "変換が終了しました。"}, ui.Messages)
        Sheets.AssertGeoreferenced(Path.Combine(output, "i25k533946.tif"), clipped:=True)
        Sheets.AssertGeoreferenced(Path.Combine(output, "i25k533947.tif"), clipped:=True)
        ' The count covers the whole output folder, so any extra file written, for instance for
        ' 533948, fails the test.
        Assert.Equal(6, Directory.GetFiles(output).Length)
    End Sub

    <Fact>
    Public Sub WithoutClippingKeepsTheWholeImage()
        Convert(Sheets.DvdFolder({"533946"}, {"533946"}), output, Sub(dialog) CType(Session.Find(dialog, "clipcheckbox2"), CheckBox).Checked = False)
        Sheets.AssertGeoreferenced(Path.Combine(output, "i25k533946.tif"), clipped:=False)
    End Sub

    <Fact>
    Public Sub FailsWhenNoChosenArchiveExists()
        ' With no archive at all, the missing-file message is followed by the failure message and
        ' nothing is written.
        Dim ui = Convert(Sheets.DvdFolder({"533946"}, {}), output)
        Assert.Equal({"以下のファイルが存在しないか、変換対象の画像が別の圧縮ファイルに含まれています。" & vbNewLine & "533946.zip", "変換に失敗しました。"}, ui.Messages)
        Assert.Empty(Directory.GetFiles(output))
    End Sub

    <Fact>
    Public Sub StopsWhenASheetCannotBeClippedOrNoArchiveHoldsAnImage()
        Dim outside = Sheets.DvdFolder({"533946"}, {"533946"})
        ' The management file is rewritten with a header line and one row whose rectangle makes
        ' clipping fail, as the expected message shows.
        File.WriteAllLines(Path.Combine(outside, "KANRI2KN.CSV"), {"header", Sheets.ManagementRow("533946", New Drawing.Rectangle(100, 100, 30, 22))})
        Assert.Equal({"切り抜きに失敗しました。"}, Convert(outside, output).Messages)
        ' 管理ファイルは閉じられ、次の DVD も読める
        Dim withoutImage = Sheets.DvdFolder({"533946"}, {})
        ' The archive exists and holds an entry, but no image, so the run stops with the no-image
        ' message.
        Using zip As New Ionic.Zip.ZipFile
            zip.AddEntry("533946/readme.txt", "")
            zip.Save(Path.Combine(withoutImage, "DATA", "533946.zip"))
        End Using
        Assert.Equal({"変換可能な画像が見つかりません。"}, Convert(withoutImage, output).Messages)
        Assert.Empty(Directory.GetFiles(output))
    End Sub

    <Fact>
    Public Sub SheetsGoIntoANewGeodatabaseAndItsCatalog()
        ' The .gdb ending is what makes the catalog box enabled and what the workspace factory
        ' requires.
        Dim geodatabase = Sheets.NewFolder("x.gdb")
        Dim offered As Boolean
        Dim ui = Convert(Sheets.DvdFolder({"533946", "533947"}, {"533946", "533947"}), geodatabase,
                         Sub(dialog)
                             ' Enabled is read before the box is checked, so the assert shows it
                             ' was offered for this output rather than forced on.
                             offered = Session.Find(dialog, "catalogchecbox2").Enabled
                             CType(Session.Find(dialog, "catalogchecbox2"), CheckBox).Checked = True
                         End Sub)
        Assert.True(offered)
        Assert.Equal({"変換が終了しました。"}, ui.Messages)
        ' The same checks as the online geodatabase test: rasters, statistics and one catalog row
        ' per sheet.
        GeodatabaseTests.AssertLoaded(geodatabase, "533946", "533947")
    End Sub
End Class
