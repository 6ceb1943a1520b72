' An ArcMap add-in button that shows a modal projectTifdialog bound to the running application,
' reports IO errors in a message box, and then resets the active tool.
Imports System
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.ConversionTools
Public Class RasterProject
    Inherits ESRI.ArcGIS.Desktop.AddIns.Button

    Public Sub New()
    End Sub

    Protected Overrides Sub OnClick()
        Dim pMxDoc As IMxDocument = CType(My.ArcMap.Application.Document, IMxDocument)
        Try
            Dim frame = New projectTifdialog(My.ArcMap.Application)
            ' ShowDialog blocks until the user closes the form, so Dispose runs only after the
            ' dialog's work is finished.
            frame.ShowDialog()
            frame.Dispose()
        Catch ex As System.IO.IOException
            MsgBox(String.Format("エラー:{0}", ex.Message), MsgBoxStyle.Critical)
        End Try
        ' Runs after a normal close or a caught IOException; other exception types propagate
        ' before reaching here.
        My.ArcMap.Application.CurrentTool = Nothing
    End Sub

    Protected Overrides Sub OnUpdate()
    End Sub
End Class
