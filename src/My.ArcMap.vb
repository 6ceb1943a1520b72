Namespace My
    ''' <summary>
    ''' ArcMap がアドインに渡すアプリケーション オブジェクト。
    ''' </summary>
    <HideModuleName()>
    Friend Module ArcMap
        Public Property Application As ESRI.ArcGIS.Framework.IApplication
    End Module
End Namespace
