Imports System.Reflection

''' <summary>
''' ArcMap (の代わり) がアドインを起動するのと同じ道で起動し、開いたモーダルのフォームに順に答える。
''' メッセージ ボックスは文言を Messages に残して閉じる (はい/いいえ は Answer)。手順が進まないまま
''' 時間が過ぎたら、開いているフォームを閉じて失敗にする。
''' </summary>
Friend Class Session
    ''' <summary>
    ''' Each step pairs a test that the top form is the one the step expects with the action to run
    ''' on it; only the head of the queue is tested, so steps run strictly in the order they were
    ''' added.
    ''' </summary>
    Private ReadOnly steps As New Queue(Of KeyValuePair(Of Func(Of Form, Boolean), Action(Of Form)))
    Public ReadOnly Messages As New List(Of String)
    Public Answer As DialogResult = DialogResult.Yes
    ''' <summary>
    ''' Counts ticks that had a visible form but handled nothing; at 100 ms a tick, passing 300
    ''' means about 30 seconds without progress.
    ''' </summary>
    Private idle As Integer
    ''' <summary>
    ''' Failure text set by a throwing step or by the timeout; Run asserts it is still Nothing.
    ''' </summary>
    Private stuck As String

    ''' <summary>
    ''' 変換ツールのダイアログが一番上にあるときに行う手順。
    ''' </summary>
    Public Function OnDialog(action As Action(Of Form)) As Session
        Return OnForm(Function(f) f.Name = "projectTifdialog", action)
    End Function

    ''' <summary>
    ''' ファイルを開くダイアログでファイルを選んで「開く」。
    ''' </summary>
    Public Function OnFileDialog(ParamArray files As String()) As Session
        Return OnForm(Function(f) f.Controls.OfType(Of ComboBox).Any,
                      Sub(f)
                          ' The file name box is the ComboBox with DropDown style; each path is
                          ' quoted and joined by spaces, so a.tif and b.tif become "a.tif"
                          ' "b.tif".
                          f.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = String.Join(" ", files.Select(Function(p) """" & p & """"))
                          Click(f, "Open")
                      End Sub)
    End Function

    ''' <summary>
    ''' フォルダを選ぶダイアログで、ツリーをたどって folder を選び OK。
    ''' </summary>
    Public Function OnFolderDialog(folder As String) As Session
        ' Selecting the node and clicking OK are queued as two steps, so OK is pressed on a later
        ' tick, after the selection has gone through the message loop.
        Return OnForm(Function(f) f.Controls.OfType(Of TreeView).Any,
                      Sub(f)
                          Dim tree = f.Controls.OfType(Of TreeView).First
                          ' RealPath is read by reflection from the node's runtime type, because
                          ' TreeNode itself does not declare it.
                          Dim realPath = Function(n As TreeNode) CStr(n.GetType().GetProperty("RealPath").GetValue(n))
                          Dim node = tree.Nodes(0)
                          Do Until realPath(node) = folder
                              node.Expand()
                              ' Candidates are the MyComputer node and children whose path is a
                              ' prefix of folder on a '/' boundary; MyComputer sorts with key 0
                              ' and the rest by length, so Last takes the longest prefix, e.g.
                              ' "C:/" over MyComputer. With no candidate Last throws, and Tick
                              ' records the failure.
                              node = node.Nodes.Cast(Of TreeNode).
                                  Where(Function(c) realPath(c) = "MyComputer://" OrElse (folder & "/").StartsWith(realPath(c).TrimEnd("/"c) & "/")).
                                  OrderBy(Function(c) If(realPath(c) = "MyComputer://", 0, realPath(c).Length)).Last
                          Loop
                          tree.SelectedNode = node
                      End Sub).
            OnForm(Function(f) f.Controls.OfType(Of TreeView).Any, Sub(f) Click(f, "OK"))
    End Function

    Public Function OnForm(ready As Func(Of Form, Boolean), action As Action(Of Form)) As Session
        steps.Enqueue(New KeyValuePair(Of Func(Of Form, Boolean), Action(Of Form))(ready, action))
        ' Returning Me lets the steps of one test be chained.
        Return Me
    End Function

    ''' <summary>
    ''' アドインを起動し、ボタンの OnClick が戻ったらホストのアプリケーション オブジェクトを返す。
    ''' </summary>
    Public Function Run() As ArcMap.ArcMapApplication
        ' 展開先 (Environ("temp")) はテストごとに別のフォルダ
        Environment.SetEnvironmentVariable("temp", Sheets.NewFolder("temp"))
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, AddressOf Tick
            timer.Start()
            ' Start blocks while the add-in runs its modal forms; the WinForms timer keeps ticking
            ' in those message loops and answers them.
            Dim application = ArcMap.Host.Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Config.esriaddinx"))
            timer.Stop()
            Assert.True(stuck Is Nothing, stuck)
            ' Every queued step must have been used.
            Assert.Empty(steps)
            Return application
        End Using
    End Function

    Private Sub Tick(sender As Object, e As EventArgs)
        ' The last visible open form is taken as the one on top.
        Dim top = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Visible)
        If top Is Nothing Then Return
        idle += 1
        ' A form whose type has the non-public field msgbox_text is handled as a message box.
        Dim field = top.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
        If field IsNot Nothing Then
            idle = 0
            Messages.Add(CStr(field.GetValue(top)))
            Dim buttons = CType(top.GetType().GetField("msgbox_buttons", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(top), MessageBoxButtons)
            ' Setting DialogResult closes the modal box: YesNo boxes get Answer, all others OK.
            top.DialogResult = If(buttons = MessageBoxButtons.YesNo, Answer, DialogResult.OK)
        ElseIf steps.Count > 0 AndAlso steps.Peek().Key.Invoke(top) Then
            idle = 0
            ' タイマーの Tick の中で開いたモーダルのフォームには Tick が来ないので、手順はメッセージ ループから実行する
            Dim action = steps.Dequeue().Value
            ' The step is dequeued before it runs, so the next tick cannot start it again.
            top.BeginInvoke(New Action(
                Sub()
                    Try
                        action(top)
                    Catch ex As Exception
                        ' The form is enabled and closed so its modal loop ends and Run can report
                        ' the error.
                        stuck = ex.ToString
                        top.Enabled = True
                        top.Close()
                    End Try
                End Sub))
        ElseIf idle > 300 Then
            stuck = "応答のないフォーム: " & top.Text & " (メッセージ: " & String.Join(" / ", Messages) & ")"
            top.Enabled = True
            top.Close()
        End If
    End Sub

    ''' <summary>
    ''' 名前か表示の文字がそれのボタンを押す。
    ''' </summary>
    Public Shared Sub Click(form As Control, nameOrText As String)
        ' Searches every descendant, not only direct children; throws if no button matches.
        All(form).OfType(Of Button).First(Function(b) b.Name = nameOrText OrElse b.Text = nameOrText).PerformClick()
    End Sub

    Public Shared Function Find(form As Control, name As String) As Control
        ' Index 0 throws when no control at any depth has this name.
        Return form.Controls.Find(name, True)(0)
    End Function

    ''' <summary>
    ''' Yields depth-first, each parent before its children.
    ''' </summary>
    Private Shared Iterator Function All(parent As Control) As IEnumerable(Of Control)
        For Each child As Control In parent.Controls
            Yield child
            For Each grandchild In All(child)
                Yield grandchild
            Next
        Next
    End Function
End Class
