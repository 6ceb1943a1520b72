''' <summary>
''' J0 ボタンでダイアログが開き、閉じるとツールが戻る。J11 キャンセル。J10 ヘルプ。
''' </summary>
Public Class HostTests
    <Fact>
    Public Sub ButtonOpensTheDialogAndCancelClosesIt()
        Dim title As String = Nothing
        Dim tabs As String() = Nothing
        Dim application = New Session().OnDialog(
            Sub(dialog)
                title = dialog.Text
                tabs = CType(Session.Find(dialog, "TabControl1"), TabControl).TabPages.Cast(Of TabPage).Select(Function(p) p.Text).ToArray
                Session.Click(dialog, "キャンセル")
            End Sub).Run()
        Assert.Equal("電子地形図25000 変換ツール", title)
        Assert.Equal({"オンライン版", "DVD 版"}, tabs)
        ' CurrentTool must be cleared once the dialog closes, so the tool is handed back.
        Assert.Null(application.CurrentTool)
    End Sub

    <Fact>
    Public Sub HelpOpensTheHelpDocument()
        Dim folder = Sheets.NewFolder()
        Dim opened = Path.Combine(folder, "opened.txt")
        Dim viewer = Path.Combine(folder, "viewer")
        ' The viewer is a shell script that writes its first argument, the document path, into
        ' opened.txt; it needs sh and chmod, so this test only runs on a Unix-like system.
        File.WriteAllText(viewer, "#!/bin/sh" & vbLf & "echo ""$1"" > " & opened & vbLf)
        Process.Start("chmod", "+x " & viewer).WaitForExit()
        ' The test relies on the help button starting the program named by MONO_HELP_VIEWER.
        Environment.SetEnvironmentVariable("MONO_HELP_VIEWER", viewer)
        Call New Session().OnDialog(
            Sub(dialog)
                Session.Click(dialog, "ヘルプ")
                Session.Click(dialog, "キャンセル")
            End Sub).Run()
        Dim waited = 0
        ' The viewer runs on its own process, so the test polls: at most 101 sleeps of 100 ms,
        ' about 10 s. If the file never appears, ReadAllText below throws.
        Do Until File.Exists(opened) OrElse waited > 100
            Threading.Thread.Sleep(100)
            waited += 1
        Loop
        Dim document = File.ReadAllText(opened).Trim
        Assert.Equal("denshiHelp.html", Path.GetFileName(document))
        Assert.Contains("DVD 版", File.ReadAllText(document))
    End Sub
End Class
