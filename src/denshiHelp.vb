''' <summary>
''' ヘルプ ドキュメント (アセンブリと同じフォルダの denshiHelp.html) を開く。
''' </summary>
Public Class denshiHelp
    Public Sub OpenHelpFunc()
        Dim HelpFile As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(GetType(denshiHelp).Assembly.Location), "denshiHelp.html")
        Help.ShowHelp(Nothing, HelpFile)
    End Sub
End Class
