''' <summary>
''' テストのデータを作る。
''' </summary>
Friend Module Sheets
    ''' <summary>
    ''' 一時フォルダの下に空のフォルダを作る。
    ''' </summary>
    Public Function NewFolder(Optional name As String = "") As String
        Dim folder = Path.Combine(Path.GetTempPath(), "denshichizu-tests", Guid.NewGuid().ToString("N"), name)
        Directory.CreateDirectory(folder)
        Return folder
    End Function
End Module
