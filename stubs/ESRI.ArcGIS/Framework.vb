' ArcObjects の代わり (stand-in): ホスト ArcMap、アドインのボタン、進行状況ダイアログ、出力先を選ぶダイアログ。
' アドインが呼ぶメンバーだけを持つ。
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem

Namespace esriSystem
    Public Class UID
        Public Property Value As Object
    End Class

    Public Interface ITrackCancel
        Property CancelOnClick As Boolean
        Property CancelOnKeyPress As Boolean
    End Interface

    Public Interface IStepProgressor
        Property MinRange As Integer
        Property MaxRange As Integer
        Property Position As Integer
        Property StepValue As Integer
        Property Message As String
        Sub [Step]()
        Sub Hide()
    End Interface
End Namespace

Namespace Display
    Public Class CancelTrackerClass
        Implements ITrackCancel
        Public Property CancelOnClick As Boolean Implements ITrackCancel.CancelOnClick
        Public Property CancelOnKeyPress As Boolean Implements ITrackCancel.CancelOnKeyPress
    End Class
End Namespace

Namespace Framework
    Public Interface IDocument
    End Interface

    Public Interface ICommandItem
    End Interface

    Public Interface IApplication
        ReadOnly Property Document As IDocument
        Property CurrentTool As ICommandItem
        ReadOnly Property hWnd As Integer
    End Interface

    Public Interface IObjectFactory
    End Interface

    Public Interface IProgressDialog2
        Property Title As String
        Property Description As String
        Property CancelEnabled As Boolean
        Sub ShowDialog()
        Sub HideDialog()
    End Interface

    Public Interface IProgressDialogFactory
        Function Create(trackCancel As ITrackCancel, parentWindow As Integer) As IStepProgressor
    End Interface

    Public Class ProgressDialogFactoryClass
        Implements IProgressDialogFactory
        ''' <summary>
        ''' 進行状況ダイアログ (IStepProgressor と IProgressDialog2) を作る。ウィンドウは出さず、値を保持する。
        ''' </summary>
        Public Function Create(trackCancel As ITrackCancel, parentWindow As Integer) As IStepProgressor Implements IProgressDialogFactory.Create
            ' trackCancel and parentWindow are ignored here, so nothing ever marks the tracker
            ' cancelled, whereas the ArcObjects dialog does so when its Cancel button is pressed.
            Return New ProgressDialog
        End Function
    End Class

    Friend Class ProgressDialog
        Implements IStepProgressor, IProgressDialog2
        Public Property MinRange As Integer Implements IStepProgressor.MinRange
        Public Property MaxRange As Integer Implements IStepProgressor.MaxRange
        Public Property Position As Integer Implements IStepProgressor.Position
        Public Property StepValue As Integer Implements IStepProgressor.StepValue
        Public Property Message As String Implements IStepProgressor.Message
        Public Property Title As String Implements IProgressDialog2.Title
        Public Property Description As String Implements IProgressDialog2.Description
        Public Property CancelEnabled As Boolean Implements IProgressDialog2.CancelEnabled
        Public Property Visible As Boolean

        Public Sub [Step]() Implements IStepProgressor.Step
            Position = Math.Min(Position + StepValue, MaxRange)
        End Sub

        Public Sub Hide() Implements IStepProgressor.Hide
            Visible = False
        End Sub

        Public Sub ShowDialog() Implements IProgressDialog2.ShowDialog
            Visible = True
        End Sub

        Public Sub HideDialog() Implements IProgressDialog2.HideDialog
            Visible = False
        End Sub
    End Class
End Namespace

Namespace ArcMapUI
    Public Interface IMxDocument
        Inherits Framework.IDocument
    End Interface
End Namespace

Namespace Desktop.AddIns
    ''' <summary>
    ''' アドインのボタン。ArcMap (の代わり) が OnUpdate と OnClick を呼ぶ。
    ''' </summary>
    Public MustInherit Class Button
        Protected Overridable Sub OnClick()
        End Sub

        Protected Overridable Sub OnUpdate()
        End Sub
    End Class
End Namespace

Namespace Catalog
    Public Interface IGxObject
        ReadOnly Property FullName As String
    End Interface

    Public Interface IEnumGxObject
        Function [Next]() As IGxObject
    End Interface

    Public Interface IGxObjectFilter
    End Interface

    Public Interface IGxObjectFilterCollection
        Sub AddFilter(filter As IGxObjectFilter, defaultFilter As Boolean)
    End Interface

    Public Class GxFilterFileFolderClass
        Implements IGxObjectFilter
    End Class

    Public Class GxFilterFileGeodatabasesClass
        Implements IGxObjectFilter
    End Class

    ''' <summary>
    ''' ダイアログで選ばれたフォルダ (ファイル ジオデータベースもフォルダ)。Next で一度だけ返す。
    ''' </summary>
    Friend Class GxFolder
        Implements IGxObject, IEnumGxObject
        Private given As Boolean

        Public Sub New(fullName As String)
            Me.FullName = fullName
        End Sub

        Public ReadOnly Property FullName As String Implements IGxObject.FullName

        Public Function [Next]() As IGxObject Implements IEnumGxObject.Next
            If given Then Return Nothing
            given = True
            Return Me
        End Function
    End Class
End Namespace

Namespace CatalogUI
    Public Interface IGxApplication
    End Interface

    Public Interface IGxDialog
        Property Title As String
        Property AllowMultiSelect As Boolean
        Function DoModalOpen(parentWindow As Integer, ByRef selection As IEnumGxObject) As Boolean
    End Interface

    Public Class GxDialogClass
        Implements IGxDialog, IGxObjectFilterCollection
        Public Property Title As String Implements IGxDialog.Title
        Public Property AllowMultiSelect As Boolean Implements IGxDialog.AllowMultiSelect
        ''' <summary>
        ''' フォルダとファイル ジオデータベース (これもフォルダ) のフィルタ。フォルダ選択ダイアログはフォルダだけを示す。
        ''' </summary>
        Friend ReadOnly Filters As New List(Of IGxObjectFilter)

        ''' <summary>
        ''' defaultFilter is ignored here, and the stored filters never narrow what DoModalOpen
        ''' shows, whereas the ArcObjects dialog browses by its filters.
        ''' </summary>
        Public Sub AddFilter(filter As IGxObjectFilter, defaultFilter As Boolean) Implements IGxObjectFilterCollection.AddFilter
            Filters.Add(filter)
        End Sub

        ''' <summary>
        ''' フォルダ選択ダイアログを出す。OK なら選んだパスを一つ返して True、キャンセルなら False。
        ''' </summary>
        Public Function DoModalOpen(parentWindow As Integer, ByRef selection As IEnumGxObject) As Boolean Implements IGxDialog.DoModalOpen
            ' AllowMultiSelect and parentWindow are ignored here: the Windows folder browser
            ' yields at most one path, where the ArcObjects dialog can return several items when
            ' multiple selection is allowed.
            Using dialog As New FolderBrowserDialog With {.Description = Title}
                If dialog.ShowDialog() <> DialogResult.OK Then Return False
                selection = New GxFolder(dialog.SelectedPath)
                Return True
            End Using
        End Function
    End Class
End Namespace
