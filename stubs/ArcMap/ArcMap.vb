' ArcMap の代わり (stand-in): アプリケーション オブジェクトを作り、Config.esriaddinx が示すアドインのライブラリを
' 読み込んでそのオブジェクトを渡し (My.ArcMap.Application)、ボタンのクラスを作って押す (OnUpdate、OnClick)。
' OnClick から戻ると終わる。
Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework

Public Class ArcMapApplication
    Implements IApplication, IGxApplication, IObjectFactory

    Public ReadOnly Property Document As IDocument = New MxDocument Implements IApplication.Document
    ''' <summary>
    ''' 起動したときは要素の選択ツール。
    ''' </summary>
    Public Property CurrentTool As ICommandItem = New SelectElementsTool Implements IApplication.CurrentTool
    ''' <summary>
    ''' Always 0 here; real ArcMap gives the handle of its main window.
    ''' </summary>
    Public ReadOnly Property hWnd As Integer Implements IApplication.hWnd

    Private Class MxDocument
        Implements IMxDocument
    End Class

    Private Class SelectElementsTool
        Implements ICommandItem
    End Class
End Class

Public Module Host
    <STAThread>
    Public Sub Main(args As String())
        Start(args(0))
    End Sub

    ''' <summary>
    ''' アドインのマニフェスト (Config.esriaddinx) に従ってアドインを読み込み、そのボタンを押す。
    ''' </summary>
    Public Function Start(manifest As String) As ArcMapApplication
        Dim application As New ArcMapApplication
        Dim config = XDocument.Load(manifest)
        Dim addIn = config.Descendants().First(Function(e) e.Name.LocalName = "AddIn")
        Dim folder = Path.GetDirectoryName(Path.GetFullPath(manifest))
        ' アドインが使うライブラリは、版が違ってもアドインのフォルダから読み込む
        AddHandler AppDomain.CurrentDomain.AssemblyResolve,
            Function(sender, e)
                Dim dll = Path.Combine(folder, New AssemblyName(e.Name).Name & ".dll")
                Return If(File.Exists(dll), Assembly.LoadFrom(dll), Nothing)
            End Function
        Dim library = Assembly.LoadFrom(Path.Combine(folder, addIn.Attribute("library").Value))
        Dim ns = addIn.Attribute("namespace").Value
        library.GetType(ns & ".My.ArcMap").GetProperty("Application").SetValue(Nothing, application)
        For Each button In config.Descendants().Where(Function(e) e.Name.LocalName = "Button")
            Dim command = Activator.CreateInstance(library.GetType(ns & "." & button.Attribute("class").Value))
            For Each name In {"OnUpdate", "OnClick"}
                ' Each button gets one OnUpdate and then one OnClick, with no user action; real
                ' ArcMap calls OnUpdate repeatedly and calls OnClick on each click.
                GetType(ESRI.ArcGIS.Desktop.AddIns.Button).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(command, Nothing)
            Next
        Next
        Return application
    End Function
End Module
