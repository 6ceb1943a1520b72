Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Display
Imports Ionic.Zip


Public Class projectTifdialog


    ''' <summary>
    ''' Host application, set only by the one-argument constructor; the output-picker handlers cast
    ''' it to IGxApplication and IObjectFactory.
    ''' </summary>
    Private application As ESRI.ArcGIS.Framework.IApplication
    Private Kanritxt As String
    Private kanriname As String
    Private Imagefile As String
    Private counter As Long = 0
    ''' <summary>
    ''' Kept as a field, so ImportZipButton_Click reuses the same dialog and its filter and
    ''' multiselect settings on every click.
    ''' </summary>
    Private OpenFileDialog As New OpenFileDialog
    Private FolderBrowserDialog As New FolderBrowserDialog
    ''' <summary>
    ''' Both tabs share these flags, so a checkbox on either tab overwrites the same field, and each
    ''' OK first reads its own tab's boxes into them.
    ''' clipcheck starts True because the designer sets Checked on the clip boxes after their
    ''' WithEvents handlers are bound.
    ''' </summary>
    Private rcatalogcheck, clipcheck, colorcheck As Boolean
    ''' <summary>
    ''' Both fields refer to one COM object seen through two interfaces, because g_pProgDlg2 is
    ''' assigned from g_pStepProg. A new dialog replaces them for each converted sheet. ShiftTIF and
    ''' CopyRasterFunc call Step on g_pStepProg, so they may run only after a dialog has been
    ''' created.
    ''' </summary>
    Public g_pProgDlg2 As ESRI.ArcGIS.Framework.IProgressDialog2
    Public g_pStepProg As ESRI.ArcGIS.esriSystem.IStepProgressor
    ''' <summary>
    ''' Catalog name shared by CreateRasterCatalog, LoadRasterFunc and LoadRasterFuncDVD. The load
    ''' routines build the catalog path as the output path plus a backslash plus this name, so all
    ''' three must use the same value.
    ''' </summary>
    Private CatalogFileName As String = "I25K_denshichizu"
    ''' <summary>
    ''' Set per sheet to "i25k" plus the sheet id. CopyRasterFunc receives this field by reference
    ''' and may append _1 to _99 to it. CopyRasterFuncDVD reassigns it for every file it copies.
    ''' </summary>
    Private OutTiffName As String


    ''' <summary>
    ''' Builds the controls first and then keeps the application reference, which the catalog browse
    ''' dialogs of both tabs need.
    ''' </summary>
    Sub New(ByRef application As IApplication)


        ' この呼び出しは、Windows Form デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Me.application = application

    End Sub
    ''' <summary>
    ''' Runs neither InitializeComponent nor the application assignment; only the one-argument
    ''' constructor prepares the form for use.
    ''' </summary>
    Sub New()
    End Sub

    ''' <summary>
    ''' Appends the chosen archives to ListViewzip. Only names whose first four characters parse as
    ''' a number strictly between 3000 and 7000 are kept: 5339xxxx.zip is kept and 2999xxxx.zip is
    ''' skipped without a message. A name shorter than four characters makes Substring throw, which
    ''' rejects the whole selection with a message. A selection in which no name is kept gets the
    ''' same message. Cancelling the dialog adds nothing.
    ''' </summary>
    Private Sub ImportZipButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ImportZipButton.Click
        Dim SheetNumber As Integer
        Dim z As String
        Dim ZipFilename As New ArrayList

        OpenFileDialog.Multiselect = True
        OpenFileDialog.Filter = "ZIP file (*.zip)|*.zip"

        If OpenFileDialog.ShowDialog() = DialogResult.OK Then
            Dim FileIndex As Integer
            Dim s() As String
            ' SafeFileNames gives bare names and FileNames gives full paths in the same order, so
            ' FileIndex picks the full path of the name that passed the test.
            s = OpenFileDialog.SafeFileNames
            For FileIndex = 0 To s.Length - 1

                Try
                    z = s(FileIndex).Substring(0, 4)

                    If Integer.TryParse(z, SheetNumber) Then

                        If Integer.Parse(z) > 3000 And Integer.Parse(z) < 7000 Then

                            ZipFilename.Add(OpenFileDialog.FileNames(FileIndex))

                        End If
                    End If

                Catch ex As Exception

                    MsgBox("選択されたファイルは電子地形図のファイルではありません。選択しなおしてください。", MsgBoxStyle.Critical, "電子地形図")
                    Exit Sub
                End Try


            Next

            If ZipFilename.Count = 0 Then
                MsgBox("選択されたファイルは電子地形図のファイルではありません。選択しなおしてください。", MsgBoxStyle.Critical, "電子地形図")
                Exit Sub
            End If

        End If

        Dim index As Integer
        For index = 0 To ZipFilename.Count - 1

            ' The list stores full paths, which UnzipFunc later opens through Item.Text. Earlier
            ' entries stay, so the same archive can be listed twice. The image index restarts at 0
            ' for each batch.
            ListViewzip.Items.Add(ZipFilename(index), index)
        Next

        Me.Refresh()

    End Sub

    ''' <summary>
    ''' Opens a catalog browse dialog limited to folders and file geodatabases, and writes the first
    ''' chosen object's full name to OutputWS. That assignment runs OutputWS_TextChanged, which
    ''' enables or disables the catalog box. A blank name leaves the field unchanged.
    ''' </summary>
    Private Sub referenceButton2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles referenceButton2.Click

        Dim pGxApplication As ESRI.ArcGIS.CatalogUI.IGxApplication
        Dim pGxDialog As IGxDialog '//GxDialog
        Dim pEnumGx As ESRI.ArcGIS.Catalog.IEnumGxObject = Nothing
        Dim pUID As New ESRI.ArcGIS.esriSystem.UID
        Dim pObjFac As ESRI.ArcGIS.Framework.IObjectFactory
        Dim pFilterColl As ESRI.ArcGIS.Catalog.IGxObjectFilterCollection
        Dim pFilter, pFileFilter As ESRI.ArcGIS.Catalog.IGxObjectFilter
        Dim pGxObject As ESRI.ArcGIS.Catalog.IGxObject
        Dim strGDBFilename As String
        Dim blnMulti As Integer

        '出力先
        pGxApplication = application
        pObjFac = pGxApplication
        pUID.Value = "esriCatalogUI.GxDialog"

        pGxDialog = New GxDialogClass
        pFilterColl = pGxDialog

        pFilter = New GxFilterFileGeodatabasesClass
        pFileFilter = New GxFilterFileFolderClass

        pFilterColl.AddFilter(pFileFilter, False)
        pFilterColl.AddFilter(pFilter, False)

        pGxDialog.Title = "出力先を選択"
        pGxDialog.AllowMultiSelect = False

        If pGxDialog.DoModalOpen(blnMulti, pEnumGx) = True Then

            pGxObject = pEnumGx.Next
            strGDBFilename = pGxObject.FullName
            ' Writing OutputWS here is the only way the first tab gets a geodatabase path for the
            ' catalog test in OKButton_Click.
            If (Trim(strGDBFilename) <> "") Then OutputWS.Text = Trim(strGDBFilename)

        End If

    End Sub
    ''' <summary>
    ''' Opens a folder of raster files as a raster workspace. The copy routines use it to probe for
    ''' existing output names, to read PathName for the target path, and to reopen the projected
    ''' warp file. An OpenFromFile failure is not caught here, so it reaches the caller.
    ''' </summary>
    Public Function SetRasterWorkSpace(ByVal sPath As String) As IRasterWorkspace

        Dim pRasterWorkspace As IRasterWorkspace
        Dim pWorkspace As IWorkspace
        Dim pWorkspaceFactory As IWorkspaceFactory

        pWorkspaceFactory = New RasterWorkspaceFactory

        pWorkspace = pWorkspaceFactory.OpenFromFile(sPath, 0)
        pRasterWorkspace = pWorkspace
        Return pRasterWorkspace

    End Function
    ''' <summary>
    ''' Opens a file geodatabase and returns it as IRasterWorkspaceEx. Callers also use the result
    ''' as IWorkspace, to enumerate datasets or to hand it to CreateRasterCatalog.
    ''' </summary>
    Public Function OpenFileGDBWorkspace(ByVal sPath As String) As IRasterWorkspaceEx

        Dim pWorkspaceFactory As IWorkspaceFactory
        Dim pWorkspace As IWorkspace
        Dim pFGDBWorkspace As IRasterWorkspaceEx

        pWorkspaceFactory = New FileGDBWorkspaceFactory
        pWorkspace = pWorkspaceFactory.OpenFromFile(sPath, 0)
        pFGDBWorkspace = pWorkspace
        Return pFGDBWorkspace

    End Function

    ''' <summary>
    ''' Mirrors the first tab's catalog box into the shared flag. OKButton_Click reads the box again
    ''' at start and also requires it to be enabled.
    ''' </summary>
    Private Sub catalogchecbox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles catalogchecbox.CheckedChanged

        If catalogchecbox.Checked = True Then
            rcatalogcheck = True
        Else
            rcatalogcheck = False
        End If

    End Sub

    ''' <summary>
    ''' Mirrors the first tab's colormap box into the shared flag. A JPEG output can still clear the
    ''' flag during a run.
    ''' </summary>
    Private Sub colorcheckbox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles colorcheckbox.CheckedChanged
        If colorcheckbox.Checked = True Then
            colorcheck = True
        Else
            colorcheck = False
        End If

    End Sub
    ''' <summary>
    ''' Mirrors the first tab's clip box into the shared flag, which decides whether the frame is
    ''' clipped and where the warp's source corners come from.
    ''' </summary>
    Private Sub clipcheckbox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles clipcheckbox.CheckedChanged

        If clipcheckbox.Checked = True Then
            clipcheck = True
        Else
            clipcheck = False
        End If
    End Sub
    ''' <summary>
    ''' Removes the selected archives, so UnzipFunc no longer extracts them; an empty selection
    ''' changes nothing.
    ''' </summary>
    Private Sub DeleteButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteButton.Click

        '選択アイテムを削除

        Dim LV As ListViewItem

        For Each LV In ListViewzip.SelectedItems
            ListViewzip.Items.Remove(LV)
        Next LV

        ListViewzip.Refresh()

    End Sub
    ''' <summary>
    ''' Calls the shadowing Close below, which re-enables the form before closing it.
    ''' </summary>
    Private Sub cnclButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cnclButton.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Mono では無効 (Enabled = False) のフォームは閉じないため、有効にしてから閉じる。
    ''' </summary>
    Public Shadows Sub Close()
        Me.Enabled = True
        MyBase.Close()
    End Sub
    Private Sub hlpButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles hlpButton.Click
        Dim denshiHelp As New denshiHelp
        denshiHelp.OpenHelpFunc()

    End Sub

    ''' <summary>
    ''' Runs the first tab. It validates the output path, optionally creates the catalog, extracts
    ''' every listed archive, then reads each extracted CSV row by row and converts each image that
    ''' matches the row. For each image the order is shift (TIFF only), optional clip, warp, define
    ''' projection, copy and optional catalog load. Each step reads a file that the step before
    ''' wrote. The form stays disabled while this runs and closes at the end, whether the run
    ''' succeeded or failed.
    ''' </summary>
    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click

        OKButton2.Enabled = False
        Dim checkError As Integer = 0
        ' confirm returns 1 when OutputWS is blank or names no existing directory. The field is
        ' then cleared and nothing else runs.
        checkError = confirm(checkError)

        If checkError = 1 Then
            OutputWS.Text = ""
            Exit Sub
        End If

        Dim listview As ListViewItem

        ' The catalog is created only in a geodatabase that holds no raster dataset and no raster
        ' catalog, and a failing enumeration is rejected the same way. This check runs before
        ' extraction, so a rejected output stops the run early.
        ' 選択はこのタブのチェック ボックスから読む。カタログは、無効になったチェック ボックスでは作らない。
        rcatalogcheck = catalogchecbox.Enabled And catalogchecbox.Checked
        clipcheck = clipcheckbox.Checked
        colorcheck = colorcheckbox.Checked
        If rcatalogcheck = True Then

            '新規ファイル ジオデータベース かどうか取得するフラグを追加する
            Dim nf_fgdbChk As String

            Dim pSourceGDBWs As IWorkspace
            pSourceGDBWs = OpenFileGDBWorkspace(OutputWS.Text)

            Dim pRasterDatasets As IEnumDataset = Nothing
            pRasterDatasets = pSourceGDBWs.Datasets(esriDatasetType.esriDTRasterDataset)
            Dim pRasterCatalogs As IEnumDataset = Nothing
            pRasterCatalogs = pSourceGDBWs.Datasets(esriDatasetType.esriDTRasterCatalog)
            Dim pRasterdataset As IRasterDataset
            Dim pRastercatalog As IRasterCatalog

            Try
                pRasterdataset = pRasterDatasets.Next
            Catch ex As Exception
                MsgBox("新規ファイル ジオデータベースを選択してください。", MsgBoxStyle.OkOnly, "電子地形図 25000")
                OutputWS.Text = ""
                Exit Sub
            End Try
            Try
                pRastercatalog = pRasterCatalogs.Next
            Catch ex As Exception
                MsgBox("新規ファイル ジオデータベースを選択してください。", MsgBoxStyle.OkOnly, "電子地形図 25000")
                OutputWS.Text = ""
                Exit Sub
            End Try
            If Not pRasterdataset Is Nothing Or Not pRastercatalog Is Nothing Then
                MsgBox("新規ファイル ジオデータベースを選択してください。", MsgBoxStyle.OkOnly, "電子地形図 25000")
                OutputWS.Text = ""
                Exit Sub
            End If

            nf_fgdbChk = Trim(OutputWS.Text)

            CreateRasterCatalog(CatalogFileName, pSourceGDBWs)
            ' 作成に失敗すると出力先が消されるので、変換しない。
            If OutputWS.Text = "" Then Exit Sub

            pSourceGDBWs = Nothing

        End If

        ' The form stays disabled for the whole conversion. Each exit path below re-enables it,
        ' either directly or through the shadowing Close.
        Me.Enabled = False

        '解凍
        Dim UnzipPath As String
        UnzipPath = Environ("temp")

        Dim uzippathes As ArrayList
        uzippathes = New ArrayList

        listview = New ListViewItem
        ' UnzipFunc fills uzippathes with one folder per list entry, in list order. After an
        ' extraction error it returns early, and the run goes on with the folders already added.
        UnzipFunc(listview, uzippathes, UnzipPath)

        Dim RasterNames As New List(Of String)
        Dim KanriNames As New List(Of String)
        Dim flag As Integer = 0

        '解凍したファイルのチェック
        Dim wFlag As Integer = 0

        ' DivideFiles splits the extracted files into image paths and CSV paths, renames the world
        ' files, counts adjacent duplicate sheet keys into flag, and sets wFlag to 1 when it found
        ' at least one world file.
        DivideFiles(uzippathes, RasterNames, KanriNames, flag, wFlag)

        ' Answering No clears the archive list and re-enables the form, which stays open for a new
        ' selection. Answering Yes converts every image, so a repeated sheet is copied again under
        ' a suffixed name.
        If flag > 0 Then
            Dim messageResult As DialogResult
            messageResult = MessageBox.Show("重複した図郭が選択されています。変換を続行しますか？", "電子地形図 25000", MessageBoxButtons.YesNo)
            If messageResult = DialogResult.No Then
                ListViewzip.Items.Clear()
                Me.Enabled = True
                Exit Sub
            End If
        End If

        ' wFlag stays 0 when no .tfw or .jgw file was extracted, and KanriNames is empty when no
        ' CSV was extracted; either case ends the run and closes the form.
        If wFlag = 0 Then
            MsgBox("オンライン提供（定形図郭）版以外の形式のデータが選択されています。処理を終了します。", MsgBoxStyle.Critical, "電子地形図")
            Me.Close()
            Exit Sub
        End If

        If KanriNames.Count = 0 Then
            MsgBox("オンライン提供（定形図郭）版以外の形式のデータが選択されています。処理を終了します。", MsgBoxStyle.Critical, "変換")
            Me.Close()
            Exit Sub
        End If


        Dim i As Integer

        Try
            ' File number i + 1 gives each CSV its own channel. The channel is closed after the
            ' CSV's last row, and the outer Catch closes the same number when a row fails.
            For i = 0 To KanriNames.Count - 1

                '//ラスター・レイヤの作成
                Dim pRasterLayer, pRasterLayer2 As IRasterLayer
                pRasterLayer = New RasterLayer

                Dim m As Integer = 1
                Dim k As Long

                FileOpen(i + 1, KanriNames(i), OpenMode.Input, OpenAccess.Read)
                While Not EOF(i + 1)

                    Dim LineData As String = LineInput(i + 1)
                    Dim KanriFolder As String
                    KanriFolder = System.IO.Path.GetDirectoryName(KanriNames(i))

                    '1行目は見出しのため読み飛ばす (図郭記号が数字でない行も)
                    If m = 1 Or Not IsNumeric(Split(LineData, ",")(0)) Then
                    Else

                        ' Each data row drives everything below. Field 0 is the sheet id. Fields
                        ' 13 to 36 hold four corners in degrees, minutes and seconds, Y triple
                        ' before X triple. Fields 45 to 52 hold the same corners in raster space,
                        ' and their Y values are negated on use.
                        Dim b() As String = Split(LineData, ",")
                        ' Converting through Long drops leading zeros, so a field "0123" becomes
                        ' h1 = "123". That text is used both to find images and to name every
                        ' output.
                        k = CType(b(0), Long)
                        Dim h1 As String = k.ToString

                        Dim q As Integer

                        For q = 0 To RasterNames.Count - 1

                            Dim Rasname As String = RasterNames(q)
                            Dim targetDir1 As String = System.IO.Path.GetDirectoryName(Rasname)

                            Dim result As Integer = targetDir1.IndexOf(KanriFolder)

                            Dim indexOf As Integer = Rasname.IndexOf(h1)

                            ''//indexofとresultを合わせてください
                            If (indexOf >= 0 And result >= 0) Then

                                '--------------------------'
                                'ラスタを表示
                                Dim targetPath As String
                                targetPath = RasterNames(q)


                                'プログレスバー生成の準備
                                Dim g_pProgDlgFact As ESRI.ArcGIS.Framework.IProgressDialogFactory
                                g_pProgDlgFact = New ESRI.ArcGIS.Framework.ProgressDialogFactoryClass
                                Dim pTC As ESRI.ArcGIS.esriSystem.ITrackCancel
                                pTC = New ESRI.ArcGIS.Display.CancelTrackerClass
                                pTC.CancelOnClick = False
                                pTC.CancelOnKeyPress = False
                                ' A new dialog for every matched image, owned by the ArcMap
                                ' window. Click, key press and the cancel button are all turned
                                ' off, so the dialog cannot stop the run.
                                g_pStepProg = g_pProgDlgFact.Create(pTC, My.ArcMap.Application.hWnd)
                                g_pProgDlg2 = g_pStepProg

                                g_pProgDlg2.Title = "電子地形図25000 変換"
                                g_pProgDlg2.CancelEnabled = False
                                g_pProgDlg2.ShowDialog()

                                g_pProgDlg2.Description = "「" & h1 & "」を変換をします。しばらくお待ちください。"
                                g_pStepProg.Position = 0
                                ' Range 0 to 10 with step 1. Later steps advance by 1 or 2
                                ' depending on which optional steps run, so the bar does not
                                ' always reach its end.
                                g_pStepProg.MaxRange = 10
                                g_pStepProg.MinRange = 0
                                g_pStepProg.StepValue = 1
                                g_pStepProg.Step()

                                Dim flagCheck As Boolean = True

                                'ファイル名を取得
                                Dim ImageFolder As String
                                Dim RasForShift As IRaster2
                                Dim RasterCreate_shift As IRaster2
                                Dim format As String

                                '//RasterName の中身はフルパス
                                Dim TifName As String = System.IO.Path.GetFileName(targetPath)

                                ImageFolder = Nothing

                                Dim RWFactry As New RasterWorkspaceFactory
                                Dim ForShiftWorkspace As IRasterWorkspace
                                Dim ForShiftDataset As IRasterDataset

                                RasForShift = Nothing
                                format = ""
                                ' Only the lowercase extensions .tif and .jpg set format. A file
                                ' that DivideFiles collected as .TIF (it compares in lowercase)
                                ' leaves format empty here, so neither ShiftTIF nor a clip routine
                                ' runs for it.
                                Dim fileEx As String = System.IO.Path.GetExtension(TifName)

                                If fileEx = ".tif" Then
                                    format = "TIFF"
                                ElseIf fileEx = ".jpg" Then
                                    format = "JPEG"
                                End If

                                ImageFolder = System.IO.Path.GetDirectoryName(targetPath)
                                ' The image's folder is opened as a raster workspace. The
                                ' _Shift.tif, _Clip.tif and _Warp.tif files for this sheet are all
                                ' written into and reopened from this folder.
                                ForShiftWorkspace = RWFactry.OpenFromFile(ImageFolder, 0)

                                Dim LayerCulmCount As Integer = 0
                                Dim LayerRowCount As Integer = 0

                                ' If the first open fails, a new layer is created and the open is
                                ' tried once more. A second failure leaves this Try and reaches
                                ' the outer Catch, which ends the whole run.
                                Try
                                    ForShiftDataset = ForShiftWorkspace.OpenRasterDataset(TifName)
                                    RasForShift = ForShiftDataset.CreateDefaultRaster
                                    pRasterLayer.CreateFromRaster(RasForShift)
                                    ' The row and column counts come from the original image;
                                    ' ShiftTIF uses the row count as the distance it moves the
                                    ' raster down.
                                    LayerRowCount = pRasterLayer.RowCount
                                    LayerCulmCount = pRasterLayer.ColumnCount
                                Catch ex As Exception
                                    pRasterLayer = New RasterLayer
                                    ForShiftDataset = ForShiftWorkspace.OpenRasterDataset(TifName)
                                    RasForShift = ForShiftDataset.CreateDefaultRaster
                                    pRasterLayer.CreateFromRaster(RasForShift)
                                    LayerRowCount = pRasterLayer.RowCount
                                    LayerCulmCount = pRasterLayer.ColumnCount
                                End Try

                                '出力ファイル名と出力形式
                                OutTiffName = "i25k" & h1
                                ' The warp file name for this sheet; it stays Nothing until the
                                ' warp step below builds it.
                                Dim WarpRasterName As String = Nothing
                                Dim OutFormat As String = ""
                                Dim OutExtension As String = ""
                                OutExtension = System.IO.Path.GetExtension(TifName)
                                ' A path ending in gdb or mdb selects a geodatabase copy.
                                ' Otherwise the image's own extension selects TIFF or JPEG output
                                ' in the folder.
                                If (Strings.Right(Trim(OutputWS.Text), 3) = "gdb") Or (Strings.Right(Trim(OutputWS.Text), 3) = "mdb") Then
                                    OutFormat = "GDB"
                                ElseIf OutExtension = ".tif" Then
                                    OutFormat = "TIFF"
                                ElseIf OutExtension = ".jpg" Then
                                    OutFormat = "JPEG"
                                    ' Setting the shared field here also skips the colormap for
                                    ' later sheets of this run.
                                    colorcheck = False
                                End If

                                ' Second layer that holds the clipped raster when clipping is on.
                                pRasterLayer2 = New RasterLayer

                                Dim pResultShift As IGeoProcessorResult = Nothing

                                ' Only TIFF images are rescaled and shifted; a JPEG goes to the
                                ' clip or warp step as it was read.
                                If format = "TIFF" Then
                                    ShiftTIF(RasForShift, ImageFolder, h1, LayerRowCount, pResultShift)
                                End If

                                Dim pNorthWestPoint_Origin As IPoint = New ESRI.ArcGIS.Geometry.Point
                                Dim pSouthWestPoint_Origin As IPoint = New ESRI.ArcGIS.Geometry.Point
                                Dim pSouthEastPoint_Origin As IPoint = New ESRI.ArcGIS.Geometry.Point
                                Dim pNorthEastPoint_Origin As IPoint = New ESRI.ArcGIS.Geometry.Point

                                ' With clipping on, the four source corners are the corners of the
                                ' clipped raster's visible extent. Without it, they come from
                                ' fields 45 to 52 with Y negated: field 46 = "120" gives Y = -120.
                                If clipcheck = True Then

                                    'プログレスバーの表示を変更
                                    g_pProgDlg2.Description = "「" & h1 & "」を変換しています。"
                                    g_pStepProg.Message = "整飾を切り取っています・・・"
                                    g_pStepProg.Step()

                                    Dim ClipResult As IGeoProcessorResult = Nothing

                                    If format = "JPEG" Then
                                        ' A JPEG is clipped from the raster itself, and a TIFF
                                        ' from the _Shift.tif that ShiftTIF wrote. Both clip
                                        ' routines build their rectangle from fields 45, 46, 49
                                        ' and 50 of this row.
                                        ClipRasterJPG(RasForShift, ImageFolder, h1, ClipResult, b)
                                    ElseIf format = "TIFF" Then
                                        ClipRasterTIF(ImageFolder, h1, ClipResult, b, LayerRowCount, LayerCulmCount)
                                    End If

                                    ''//切り抜いたラスタをレイヤとして読み込む
                                    pRasterLayer2.CreateFromFilePath(ClipResult.ReturnValue.ToString)

                                    ' Corners are added in the order north-west, south-west,
                                    ' south-east, north-east. The degree corners below use the
                                    ' same order, because Warp pairs the points by position.
                                    pNorthWestPoint_Origin.X = pRasterLayer2.VisibleExtent.XMin
                                    pNorthWestPoint_Origin.Y = pRasterLayer2.VisibleExtent.YMax

                                    pSouthWestPoint_Origin.X = pRasterLayer2.VisibleExtent.XMin
                                    pSouthWestPoint_Origin.Y = pRasterLayer2.VisibleExtent.YMin

                                    pSouthEastPoint_Origin.X = pRasterLayer2.VisibleExtent.XMax
                                    pSouthEastPoint_Origin.Y = pRasterLayer2.VisibleExtent.YMin

                                    pNorthEastPoint_Origin.X = pRasterLayer2.VisibleExtent.XMax
                                    pNorthEastPoint_Origin.Y = pRasterLayer2.VisibleExtent.YMax

                                ElseIf clipcheck = False Then

                                    pNorthWestPoint_Origin.X = Double.Parse(b(45))
                                    pNorthWestPoint_Origin.Y = Double.Parse(-b(46))

                                    pSouthWestPoint_Origin.X = Double.Parse(b(47))
                                    pSouthWestPoint_Origin.Y = Double.Parse(-b(48))

                                    pSouthEastPoint_Origin.X = Double.Parse(b(49))
                                    pSouthEastPoint_Origin.Y = Double.Parse(-b(50))

                                    pNorthEastPoint_Origin.X = Double.Parse(b(51))
                                    pNorthEastPoint_Origin.Y = Double.Parse(-b(52))

                                End If

                                Dim pNorthWestPoint_LatLon As IPoint = New ESRI.ArcGIS.Geometry.Point
                                Dim pSouthWestPoint_LatLon As IPoint = New ESRI.ArcGIS.Geometry.Point
                                Dim pSouthEastPoint_LatLon As IPoint = New ESRI.ArcGIS.Geometry.Point
                                Dim pNorthEastPoint_LatLon As IPoint = New ESRI.ArcGIS.Geometry.Point

                                '度分秒を経緯度に変換
                                pNorthWestPoint_LatLon.X = Double.Parse(b(16) + b(17) / 60 + b(18) / 3600)
                                ' Each value is degrees plus minutes/60 plus seconds/3600. VB
                                ' turns the string fields into numbers for the sum, and
                                ' Double.Parse reads back the text of the result. Example: "35",
                                ' "20", "15" give 35 + 0.3333 + 0.004167 = 35.3375. Fields 13 to
                                ' 15 give the north-west Y and 16 to 18 its X, and each later
                                ' corner uses the next six fields.
                                pNorthWestPoint_LatLon.Y = Double.Parse(b(13) + b(14) / 60 + b(15) / 3600)

                                pSouthWestPoint_LatLon.X = Double.Parse(b(22) + b(23) / 60 + b(24) / 3600)
                                pSouthWestPoint_LatLon.Y = Double.Parse(b(19) + b(20) / 60 + b(21) / 3600)

                                pSouthEastPoint_LatLon.X = Double.Parse(b(28) + b(29) / 60 + b(30) / 3600)
                                pSouthEastPoint_LatLon.Y = Double.Parse(b(25) + b(26) / 60 + b(27) / 3600)

                                pNorthEastPoint_LatLon.X = Double.Parse(b(34) + b(35) / 60 + b(36) / 3600)
                                pNorthEastPoint_LatLon.Y = Double.Parse(b(31) + b(32) / 60 + b(33) / 3600)


                                ' Warp fits a first-order polynomial to the four corner pairs and
                                ' applies it to RasterForWarp. Rectify then writes the transformed
                                ' raster to a new TIFF.
                                Dim pRasterGeoProc As IRasterGeometryProc = New RasterGeometryProc

                                ' RasterPtColn holds the source corners and OutRasterPtColn the
                                ' target corners; both need the same count and order.
                                Dim RasterPtColn As IPointCollection = New Multipoint
                                Dim OutRasterPtColn As IPointCollection = New Multipoint

                                RasterPtColn.AddPoint(pNorthWestPoint_Origin)
                                RasterPtColn.AddPoint(pSouthWestPoint_Origin)
                                RasterPtColn.AddPoint(pSouthEastPoint_Origin)
                                RasterPtColn.AddPoint(pNorthEastPoint_Origin)

                                OutRasterPtColn.AddPoint(pNorthWestPoint_LatLon)
                                OutRasterPtColn.AddPoint(pSouthWestPoint_LatLon)
                                OutRasterPtColn.AddPoint(pSouthEastPoint_LatLon)
                                OutRasterPtColn.AddPoint(pNorthEastPoint_LatLon)

                                Dim RasterForWarp As IRaster
                                ' The raster to warp is, in order of the checks: the clipped
                                ' raster; for an unclipped TIFF, the shifted raster reopened from
                                ' _Shift.tif; otherwise the original image.
                                If clipcheck = True Then
                                    RasterForWarp = pRasterLayer2.Raster
                                Else

                                    ''//TIFFの場合で且つ切り抜きを行わない場合の処理
                                    If format = "TIFF" Then
                                        ' pResultShift.ReturnValue is the path of _Shift.tif. Only
                                        ' its file name is needed, because ForShiftWorkspace
                                        ' already points at the image folder.
                                        Dim RasShiftName As String = System.IO.Path.GetFileName(pResultShift.ReturnValue)
                                        Dim pRasterLayer3 As New RasterLayer
                                        ForShiftDataset = ForShiftWorkspace.OpenRasterDataset(RasShiftName)
                                        RasterCreate_shift = ForShiftDataset.CreateDefaultRaster
                                        pRasterLayer3.CreateFromRaster(RasterCreate_shift)
                                        RasterForWarp = pRasterLayer3.Raster

                                    Else
                                        RasterForWarp = pRasterLayer.Raster
                                    End If

                                End If

                                pRasterGeoProc.Warp(RasterPtColn, OutRasterPtColn, esriGeoTransTypeEnum.esriGeoTransPolyOrder1, RasterForWarp)

                                ' WarpRasterName and the name reopened from the workspace a few
                                ' lines below must stay the same. CopyRasterFunc reaches this file
                                ' again through the DefineProjection result.
                                WarpRasterName = ImageFolder & "\" & h1 & "_Warp.tif"
                                pRasterGeoProc.Rectify(WarpRasterName, "TIFF", RasterForWarp)

                                pNorthWestPoint_Origin = New ESRI.ArcGIS.Geometry.Point
                                pSouthWestPoint_Origin = New ESRI.ArcGIS.Geometry.Point
                                pSouthEastPoint_Origin = New ESRI.ArcGIS.Geometry.Point
                                pNorthEastPoint_Origin = New ESRI.ArcGIS.Geometry.Point

                                pNorthWestPoint_LatLon = New ESRI.ArcGIS.Geometry.Point
                                pSouthWestPoint_LatLon = New ESRI.ArcGIS.Geometry.Point
                                pSouthEastPoint_LatLon = New ESRI.ArcGIS.Geometry.Point
                                pNorthEastPoint_LatLon = New ESRI.ArcGIS.Geometry.Point

                                ' Filled by DefineProjectionFunc; its ReturnValue names the
                                ' dataset that CopyRasterFunc copies.
                                Dim pResultDef As IGeoProcessorResult = Nothing

                                'プログレスバーの表示を変更
                                g_pProgDlg2.Description = "「" & h1 & "」を変換しています。"
                                g_pStepProg.Message = "座標系を定義しています・・・"
                                ' Defining the projection and saving each advance the bar by 2.
                                g_pStepProg.StepValue = 2
                                g_pStepProg.Step()

                                ' The warp file is reopened from disk by name, so DefineProjection
                                ' gets a dataset and not the in-memory raster that was warped.
                                ForShiftDataset = ForShiftWorkspace.OpenRasterDataset(h1 & "_Warp.tif")

                                ' On failure, DefineProjectionFunc shows its own message and
                                ' leaves pResultDef Nothing. CopyRasterFunc then throws when it
                                ' reads ReturnValue, and the outer Catch reports the run as
                                ' failed.
                                DefineProjectionFunc(ForShiftDataset, pResultDef)

                                Dim pResultCopy As IGeoProcessorResult = Nothing
                                'プログレスバーの表示を変更
                                g_pProgDlg2.Description = "「" & h1 & "」を変換しています。"
                                g_pStepProg.Message = "ファイルに保存しています・・・"
                                g_pStepProg.StepValue = 2
                                g_pStepProg.Step()

                                ' OutTiffName is passed by reference and may come back with a _n
                                ' suffix. pResultCopy names the copied raster that the catalog
                                ' load reads.
                                CopyRasterFunc(OutTiffName, OutFormat, pResultDef, WarpRasterName, pResultCopy)

                                ' The catalog exists only when rcatalogcheck was True at the start
                                ' of the run, because it is created before extraction.
                                If rcatalogcheck = True Then
                                    'プログレスバーの表示を変更
                                    g_pProgDlg2.Description = "「" & h1 & "」を変換しています。"
                                    g_pStepProg.Message = "ラスタ カタログに追加しています・・・"
                                    g_pStepProg.Step()
                                    ' LoadRasterFunc ignores its own errors, so a failed load does
                                    ' not stop the remaining sheets.
                                    LoadRasterFunc(pResultCopy)
                                End If

                                ' New layers and released references before the next matched
                                ' image, so that image does not reuse this image's layer objects.
                                RWFactry = Nothing
                                ForShiftWorkspace = Nothing
                                ForShiftDataset = Nothing

                                RasForShift = Nothing
                                RasterCreate_shift = Nothing
                                pRasterLayer = New RasterLayer
                                pRasterLayer2 = New RasterLayer

                                'プログレスバーをHIDE
                                g_pStepProg.Hide()
                                g_pProgDlg2.HideDialog()

                            End If
                        Next


                    End If
                    m = m + 1

                End While
                FileClose(i + 1)

            Next

            ' Reached only after every CSV has been read. A failure on any image jumps to the
            ' Catch instead and skips the remaining rows and CSVs.
            Me.Update()

            MsgBox("変換が終了しました。", MsgBoxStyle.OkOnly, "電子地形図25000")
        Catch ex As Exception
            ' 図郭の変換に失敗したときは、開いている管理ファイルを閉じ、失敗を知らせて終わる。
            FileClose(i + 1)
            MsgBox("変換に失敗しました。", MsgBoxStyle.Critical, "電子地形図25000")
        End Try

        'プログレスバーをHIDE (一致する画像がなければ作られていない)
        If Not g_pProgDlg2 Is Nothing Then
            g_pProgDlg2.CancelEnabled = True
            g_pStepProg.Hide()
            g_pProgDlg2.HideDialog()
        End If

        ' The form closes after a completed run and after a failed one alike.
        Me.Close()

    End Sub

    ''' <summary>
    ''' Sets checkError to 1 and returns it when OutputWS is blank or when Dir finds no directory at
    ''' that path. Otherwise it returns the value passed in, which is 0 from OKButton_Click. A
    ''' geodatabase folder passes the test because it is a directory.
    ''' </summary>
    Private Function confirm(ByRef checkError As Integer)
        If Trim(OutputWS.Text) = "" Then
            MsgBox("出力先が指定されていません。", MsgBoxStyle.Critical, "「出力先エラー」")
            checkError = 1
            Return checkError
        End If
        If Dir(Trim(OutputWS.Text), FileAttribute.Directory) = "" Then
            MsgBox("指定した保存先が存在しません。", MsgBoxStyle.Critical, "「出力先エラー」")
            checkError = 1
            Return checkError
        End If

        Return checkError
    End Function

    Private Sub OutputWS_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OutputWS.TextChanged


        ' Disabling the checkbox does not clear Checked, so rcatalogcheck keeps its last value until
        ' OK reads the box again.
        If (Strings.Right(Trim(OutputWS.Text), 3) = "gdb") Or (Strings.Right(Trim(OutputWS.Text), 3) = "mdb") Then
            catalogchecbox.Enabled = True
        Else
            catalogchecbox.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Defines four fields: ObjectID; a polygon Shape with one spatial-index grid of size 1000; a
    ''' Raster field; and a Name string. Shape and Raster both use the geographic system with code
    ''' 104020. The catalog is then created in pRW with the "defaults" keyword. This code must match
    ''' the one used by DefineProjection. On failure the method shows the error text and clears
    ''' OutputWS, which OKButton_Click checks after the call.
    ''' </summary>
    Private Sub CreateRasterCatalog(ByVal CatalogFileName As String, ByVal pRW As IWorkspace)

        ''//スキーマを Existing File geodatabase.gdb\I25K_denshichizu として作成
        Dim pWorkspaceFactory As IWorkspaceFactory
        pWorkspaceFactory = CreateObject("esriDataSourcesGDB.FileGDBWorkspaceFactory")

        Dim pSpatialRefFact As SpatialReferenceEnvironment
        pSpatialRefFact = New SpatialReferenceEnvironment

        Dim pGeoCS As IGeographicCoordinateSystem = pSpatialRefFact.CreateGeographicCoordinateSystem(104020)


        'Set up the field set fields for the raster catalog
        Dim pFields As IFields
        pFields = New ESRI.ArcGIS.Geodatabase.Fields

        Dim pFieldsEdit As IFieldsEdit
        pFieldsEdit = pFields
        ' FieldCount_2 fixes the number of slots before Field_2 fills slots 0 to 3, so adding a
        ' field also means raising this count.
        pFieldsEdit.FieldCount_2 = 4

        Dim pField2 As IFieldEdit2

        '//OBJECT ID
        Dim pField As IField
        pField = New Field

        pField2 = pField
        With pField2
            .Name_2 = "ObjectID"
            .Type_2 = esriFieldType.esriFieldTypeOID
        End With
        pFieldsEdit.Field_2(0) = pField

        pField = New Field
        pField2 = pField
        With pField2
            .Name_2 = "Shape"
            .Type_2 = esriFieldType.esriFieldTypeGeometry
        End With

        Dim pGeoDefEdit As IGeometryDefEdit
        Dim pGeoDef As IGeometryDef
        pGeoDef = New GeometryDef
        pGeoDefEdit = pGeoDef
        With pGeoDefEdit
            .GeometryType_2 = esriGeometryType.esriGeometryPolygon
            .GridCount_2 = 1
            .GridSize_2(0) = 1000
            .SpatialReference_2 = pGeoCS
        End With
        ' pField2 still refers to the Shape field at this point, so the polygon geometry
        ' definition is attached to Shape.
        pField2.GeometryDef_2 = pGeoDef
        pFieldsEdit.Field_2(1) = pField

        'RASTER'
        pField = New Field
        pField2 = pField
        Dim pRstrDef As IRasterDef
        pRstrDef = New RasterDef
        pRstrDef.SpatialReference = pGeoCS
        With pField2
            .Name_2 = "Raster"
            .Type_2 = esriFieldType.esriFieldTypeRaster
            .RasterDef = pRstrDef
        End With
        pFieldsEdit.Field_2(2) = pField

        pField = New Field
        pField2 = pField
        With pField2
            .Name_2 = "Name"
            .Type_2 = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.Field_2(3) = pField

        Dim pRasCat As IRasterCatalog = Nothing
        Dim pRWEx As IRasterWorkspaceEx
        pRWEx = pRW

        Try
            ' Shape and Raster name the fields built above, so renaming either field also means
            ' changing these arguments.
            pRasCat = pRWEx.CreateRasterCatalog(CatalogFileName, pFields, "Shape", "Raster", "defaults")
        Catch ex As Exception
            MsgBox(ex.Message + "。" + "ラスター カタログの作成に失敗しました。", MsgBoxStyle.Critical)
            OutputWS.Text = ""
            Exit Sub
        End Try

        pRWEx = Nothing


    End Sub


    ''' <summary>
    ''' Rescales the image by the inverse of its mean cell size in X and Y and writes
    ''' &lt;id&gt;_CellSize.tif. A 0.5-unit cell gets factor 2, so after the rescale one cell spans
    ''' one unit. It then moves that file down by RowCnt units, for example y_value = -7000 for 7000
    ''' rows, writes &lt;id&gt;_Shift.tif and returns that result in pResultShift. Each call
    ''' advances the progressor twice.
    ''' </summary>
    Private Sub ShiftTIF(ByVal pNewRaster As IRaster2, ByVal pFolder As String, ByVal MeshIndex As String, ByVal RowCnt As Integer, ByRef pResultShift As IGeoProcessorResult)
        '' Purpose: TIFFデータ（i25k）の座標を調整する

        Dim pRasterProps As IRasterProps
        Dim pExtent As IEnvelope

        ''Rescaleのインスタンスを生成してシフトを行う

        Dim pRescale As New ESRI.ArcGIS.DataManagementTools.Rescale
        Dim pShift As New ESRI.ArcGIS.DataManagementTools.Shift
        Dim pGeoProcessor As New ESRI.ArcGIS.Geoprocessor.Geoprocessor

        ''上書きの許可
        pGeoProcessor.OverwriteOutput = True
        ''ツリーへの追加
        pGeoProcessor.AddOutputsToMap = False

        pRasterProps = pNewRaster

        '//セル数を基に比率計算
        pExtent = pRasterProps.Extent
        Dim pCellSize As IPnt
        pCellSize = pRasterProps.MeanCellSize
        Dim CellSizeX As Double = pCellSize.X
        Dim CellSizeY As Double = pCellSize.Y

        'X,Yそれぞれの値を調整する（逆数にする）
        pRescale.in_raster = pNewRaster
        ' CellSizeX and CellSizeY must be non-zero, or the scale factors divide by zero.
        pRescale.x_scale = 1 / CellSizeX
        pRescale.y_scale = 1 / CellSizeY
        pRescale.out_raster = pFolder & "\" & MeshIndex & "_CellSize.tif"
        g_pStepProg.Step()
        pGeoProcessor.Execute(pRescale, Nothing)

        ' The second step reads the file the first step just wrote. Both names are built from
        ' pFolder and MeshIndex, so they must change together. OverwriteOutput lets a repeated
        ' run replace _CellSize.tif and _Shift.tif.
        pShift.in_raster = pFolder & "\" & MeshIndex & "_CellSize.tif"
        pShift.x_value = 0
        ' Only Y moves; X stays where the rescale left it.
        pShift.y_value = (0 - RowCnt)
        pShift.out_raster = pFolder & "\" & MeshIndex & "_Shift.tif"
        g_pStepProg.Step()
        pResultShift = pGeoProcessor.Execute(pShift, Nothing)

    End Sub
    ''' <summary>
    ''' Clips the JPEG raster to a rectangle written as "xmin ymin xmax ymax": xmin is field 45,
    ''' ymin is minus field 50, xmax is field 49 and ymax is minus field 46. Example: 120, 80, 9000
    ''' and 7000 in fields 45, 46, 49 and 50 give "120 -7000 9000 -80". A failed clip shows a
    ''' message, closes the form and leaves pResultClip Nothing.
    ''' </summary>
    Private Sub ClipRasterJPG(ByRef pNewRaster As IRaster2, ByVal pFolder As String, ByVal MeshIndex As String, ByRef pResultClip As IGeoProcessorResult, ByVal LineFields() As String)


        Dim pClipRaster As New ESRI.ArcGIS.DataManagementTools.Clip

        pClipRaster.in_raster = pNewRaster
        pClipRaster.out_raster = pFolder & "\" & MeshIndex & "_Clip.tif"
        Dim CornerCol2(0 To 3) As String
        Dim CornerPointX1 As Double = Double.Parse(LineFields(45))
        Dim CornerPointY1 As Double = Double.Parse(-LineFields(46))
        Dim CornerPointX2 As Double = Double.Parse(LineFields(49))
        Dim CornerPointY2 As Double = Double.Parse(-LineFields(50))
        CornerCol2(0) = CornerPointX1.ToString
        CornerCol2(1) = CornerPointY2.ToString
        CornerCol2(2) = CornerPointX2.ToString
        CornerCol2(3) = CornerPointY1.ToString

        ' The rectangle values are joined with single spaces in the order xmin, ymin, xmax, ymax.
        pClipRaster.rectangle = CornerCol2(0) & " " & CornerCol2(1) & " " & CornerCol2(2) & " " & CornerCol2(3)

        Dim pGeoProcessor As New ESRI.ArcGIS.Geoprocessor.Geoprocessor
        pGeoProcessor.OverwriteOutput = True

        '//ツリーの中にレイヤーをくっつけないようにする
        pGeoProcessor.AddOutputsToMap = False
        Try
            pResultClip = pGeoProcessor.Execute(pClipRaster, Nothing)

        Catch ex As Exception
            MsgBox("切り抜きに失敗しました。", MsgBoxStyle.Critical)
            Me.Close()
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same rectangle rule as ClipRasterJPG, but reads the &lt;id&gt;_Shift.tif that
    ''' ShiftTIF wrote into pFolder. ShiftTIF must therefore run first for the same folder and id.
    ''' On failure this method also shows a message, closes the form and leaves pResultClip Nothing.
    ''' </summary>
    Private Sub ClipRasterTIF(ByVal pFolder As String, ByVal MeshIndex As String, ByRef pResultClip As IGeoProcessorResult, ByVal LineFields() As String, ByRef RowCnt As Integer, ByRef CulmCnt As Integer)


        Dim pClipRaster As New ESRI.ArcGIS.DataManagementTools.Clip
        Dim pGeoProcessor As New ESRI.ArcGIS.Geoprocessor.Geoprocessor

        pGeoProcessor.OverwriteOutput = True

        '//ツリーの中にレイヤーをくっつけないようにする
        pGeoProcessor.AddOutputsToMap = False

        ' The input name must match ShiftTIF's out_raster name for the same folder and id.
        pClipRaster.in_raster = pFolder & "\" & MeshIndex & "_Shift.tif"
        pClipRaster.out_raster = pFolder & "\" & MeshIndex & "_Clip.tif"


        'クリップは南西、北東の２つのポイントでできる四角で行う
        Dim CornerCol2(0 To 3) As String
        Dim CornerPointX1 As Double = Double.Parse(LineFields(45))
        Dim CornerPointY1 As Double = Double.Parse(-LineFields(46))
        Dim CornerPointX2 As Double = Double.Parse(LineFields(49))
        Dim CornerPointY2 As Double = Double.Parse(-LineFields(50))
        CornerCol2(0) = CornerPointX1.ToString
        CornerCol2(1) = CornerPointY2.ToString
        CornerCol2(2) = CornerPointX2.ToString
        CornerCol2(3) = CornerPointY1.ToString

        ' Example: fields 45, 46, 49 and 50 of 120, 80, 9000 and 7000 give the rectangle "120
        ' -7000 9000 -80" on the shifted raster.
        pClipRaster.rectangle = CornerCol2(0) & " " & CornerCol2(1) & " " & CornerCol2(2) & " " & CornerCol2(3)
        Try
            pResultClip = pGeoProcessor.Execute(pClipRaster, Nothing)
        Catch ex As Exception
            MsgBox("切り抜きに失敗しました。", MsgBoxStyle.Critical)
            Me.Close()
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Copies the projected warp raster to the output folder or geodatabase under a unique i25k
    ''' name. A failed copy is passed on to the caller, which reports the run as failed.
    ''' </summary>
    Private Sub CopyRasterFunc(ByRef OutTiffName As String, ByVal checkFormat As String, ByRef pResultDef As IGeoProcessorResult, ByVal NewRasName As String, ByRef pResultCopy As IGeoProcessorResult)
        Try
            Dim pGeoProcessor As New ESRI.ArcGIS.Geoprocessor.Geoprocessor
            pGeoProcessor.OverwriteOutput = True

            '//ツリーの中にレイヤーをくっつけないようにする
            pGeoProcessor.AddOutputsToMap = False

            Dim pRWFactry As IWorkspaceFactory = New RasterWorkspaceFactory
            Dim pCopyRaster As New ESRI.ArcGIS.DataManagementTools.CopyRaster
            Dim pRasterDataset As IRasterDataset = Nothing
            Dim pCalculateStat As New ESRI.ArcGIS.DataManagementTools.CalculateStatistics


            ' For folder output, an existing i25k<id>.tif makes the loop probe i25k<id>_1.tif up
            ' to _99 and take the first name that fails to open. With i25k533945.tif and _1 both
            ' present, the output is i25k533945_2.tif. If all 99 exist, the name stays unchanged
            ' and OverwriteOutput lets the copy replace the file.
            If checkFormat = "TIFF" Then
                Dim pRWAs As IRasterWorkspace
                Dim pWsAs As IWorkspace
                pRWAs = SetRasterWorkSpace(OutputWS.Text)
                pWsAs = pRWAs

                Try
                    pRasterDataset = pRWAs.OpenRasterDataset(OutTiffName & ".tif")
                Catch ex As Exception

                End Try

                If Not pRasterDataset Is Nothing Then
                    Dim i As Integer
                    For i = 1 To 99
                        pRasterDataset = Nothing

                        Try
                            pRasterDataset = pRWAs.OpenRasterDataset(OutTiffName & "_" & i.ToString & ".tif")

                        Catch ex As Exception
                            OutTiffName = OutTiffName + "_" + i.ToString
                            Exit For
                        End Try
                    Next
                End If

                pCopyRaster.out_rasterdataset = pWsAs.PathName & OutTiffName & ".tif"

            ElseIf checkFormat = "JPEG" Then
                Dim pRWAs As IRasterWorkspace
                Dim pWsAs As IWorkspace
                pRWAs = SetRasterWorkSpace(OutputWS.Text)
                pWsAs = pRWAs

                Try
                    pRasterDataset = pRWAs.OpenRasterDataset(OutTiffName & ".jpg")
                Catch ex As Exception

                End Try

                If Not pRasterDataset Is Nothing Then
                    Dim i As Integer
                    For i = 1 To 99
                        pRasterDataset = Nothing

                        Try
                            pRasterDataset = pRWAs.OpenRasterDataset(OutTiffName & "_" & i.ToString & ".jpg")

                        Catch ex As Exception
                            OutTiffName = OutTiffName + "_" + i.ToString
                            Exit For
                        End Try
                    Next
                End If

                pCopyRaster.out_rasterdataset = pWsAs.PathName & OutTiffName & ".jpg"

            Else
                ' The remaining case, GDB or an empty format, probes names without an extension
                ' inside the file geodatabase at OutputWS.
                Dim pRWEx As IRasterWorkspaceEx
                Dim pWs As IWorkspace
                pRWEx = OpenFileGDBWorkspace(OutputWS.Text)
                pWs = pRWEx
                Try
                    pRasterDataset = pRWEx.OpenRasterDataset(OutTiffName)
                Catch ex As Exception

                End Try
                If Not pRasterDataset Is Nothing Then

                    Dim i As Integer
                    For i = 1 To 99
                        pRasterDataset = Nothing

                        Try
                            pRasterDataset = pRWEx.OpenRasterDataset(OutTiffName & "_" & i.ToString)

                        Catch ex As Exception
                            OutTiffName = OutTiffName + "_" + i.ToString
                            Exit For
                        End Try
                    Next

                End If

                pCopyRaster.out_rasterdataset = pWs.PathName & "\" & OutTiffName

            End If

            ' The input is the dataset named by the DefineProjection result, reopened from its own
            ' folder. If pResultDef is Nothing, this line throws.
            Dim DefFolder As String = System.IO.Path.GetDirectoryName(pResultDef.ReturnValue)
            Dim DefFile As String = System.IO.Path.GetFileName(pResultDef.ReturnValue)
            Dim pRWDef As IRasterWorkspace
            Dim pWsDef As IWorkspace
            pRWDef = SetRasterWorkSpace(DefFolder)

            pWsDef = pRWDef
            pRasterDataset = Nothing
            pRasterDataset = pRWDef.OpenRasterDataset(DefFile)

            pCopyRaster.in_raster = pRasterDataset

            ' colorcheck may already have been cleared for JPEG output. When it is set, CopyRaster
            ' converts RGB to a colormap and the progressor takes one more step.
            If colorcheck = True Then

                'プログレスバーの表示を変更
                g_pStepProg.Step()

                'カラーマップを定義
                pCopyRaster.RGB_to_Colormap = True
            End If

            pResultCopy = pGeoProcessor.Execute(pCopyRaster, Nothing)

            ' Statistics are calculated only for geodatabase copies, on the dataset the copy
            ' wrote.
            If checkFormat = "GDB" Then
                pCalculateStat.in_raster_dataset = pResultCopy.ReturnValue
                pGeoProcessor.Execute(pCalculateStat, Nothing)
            End If

            pRWDef = Nothing
            pRWFactry = Nothing

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Gives the dataset coordinate system 104020 through the DefineProjection tool and returns the
    ''' tool result. CopyRasterFunc splits that result's ReturnValue into folder and file name. On
    ''' failure the method shows a message and returns with pResultDef unchanged.
    ''' </summary>
    Private Sub DefineProjectionFunc(ByVal pRd As IRasterDataset, ByRef pResultDef As IGeoProcessorResult)


        Try
            Dim pGeoProcessor As New ESRI.ArcGIS.Geoprocessor.Geoprocessor

            '上書きの許可
            pGeoProcessor.OverwriteOutput = True
            ''ツリーへの追加
            pGeoProcessor.AddOutputsToMap = False

            Dim pDefProj As New ESRI.ArcGIS.DataManagementTools.DefineProjection

            pDefProj.in_dataset = pRd
            ' The same code as the spatial reference of the catalog's Shape and Raster fields.
            pDefProj.coor_system = "104020"
            pResultDef = pGeoProcessor.Execute(pDefProj, Nothing)


        Catch ex As Exception
            MsgBox("投影法の定義に失敗しました。", MsgBoxStyle.Critical)

            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Loads the copied raster named by pResultCopy.ReturnValue into OutputWS\I25K_denshichizu with
    ''' RasterToGeodatabase. Any error is dropped without a message.
    ''' </summary>
    Private Sub LoadRasterFunc(ByRef pResultCopy As IGeoProcessorResult)


        Try
            'ラスタカタログに追加
            Dim pGeoProcessor As New ESRI.ArcGIS.Geoprocessor.Geoprocessor

            '上書きの許可
            pGeoProcessor.OverwriteOutput = True
            ''ツリーへの追加
            pGeoProcessor.AddOutputsToMap = False

            Dim pRastoGDB As New RasterToGeodatabase
            Dim CatalogPath As String
            CatalogPath = Me.OutputWS.Text & "\" & Me.CatalogFileName
            pRastoGDB.Input_Rasters = pResultCopy.ReturnValue
            pRastoGDB.Output_Geodatabase = CatalogPath
            pGeoProcessor.Execute(pRastoGDB, Nothing)


        Catch ex As Exception
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Walks each extraction folder recursively. Files with .tif or .jpg (compared in lowercase) go
    ''' to RasterNames, and .csv files go to KanriNames. Each .tfw or .jgw is renamed with an "out"
    ''' prefix, for example 533945.tfw to out533945.tfw, so it no longer carries its image's name,
    ''' and wFlag is set to 1. The method then counts adjacent duplicate sheet keys into flag.
    ''' </summary>
    Private Sub DivideFiles(ByVal uzippathes As ArrayList, ByRef RasterNames As List(Of String), ByRef KanriNames As List(Of String), ByRef flag As Integer, ByRef wFlag As Integer)
        Dim RasterName As String
        Dim filedata() As String = Nothing
        RasterName = Nothing

        Try
            Dim i As Integer
            Dim targetDirectory As String
            Dim FileExtension As String

            For i = 0 To uzippathes.Count - 1

                targetDirectory = uzippathes(i)

                filedata = System.IO.Directory.GetFiles(targetDirectory, "*", System.IO.SearchOption.AllDirectories)

                Dim file As String
                For Each file In filedata

                    Dim info2 As New System.IO.FileInfo(file)
                    FileExtension = info2.Extension.ToLower

                    If FileExtension = ".tif" Or FileExtension = ".jpg" Then
                        RasterNames.Add(info2.FullName)

                    ElseIf FileExtension = ".csv" Then
                        KanriNames.Add(info2.FullName)

                    End If

                    If FileExtension = ".tfw" Or FileExtension = ".jgw" Then
                        Dim Prefix As String
                        Prefix = "out"

                        ' File.Move throws when the prefixed name already exists. The empty Catch
                        ' then ends the whole method, leaving the lists partial and flag
                        ' uncounted.
                        System.IO.File.Move(file, info2.DirectoryName & "\" & Prefix & info2.Name)
                        'wFlagを立てる
                        wFlag = 1
                    End If

                Next
            Next

            ' With no images, the method shows a message, clears the archive list and returns. The
            ' caller still checks wFlag and KanriNames afterwards.
            If RasterNames.Count = 0 Or RasterNames Is Nothing Then
                MsgBox("変換可能な画像が見つかりません。", MsgBoxStyle.Critical, "電子地形図")
                ListViewzip.Items.Clear()
                Exit Sub
            End If

            '想定異常への考慮
            If RasterNames.Count > 1 Then


                '隣り合うファイル名の図郭記号が同じなら重複として数える
                Dim SheetKeys As New ArrayList
                ' The sheet key is characters 13 to 18 of each image's base name, and only
                ' neighbouring entries in collection order are compared. Keys [533945, 533945,
                ' 533946] count 1, while [A, B, A] count 0. A base name shorter than 19 characters
                ' throws before any comparison, so flag stays 0.
                Dim f As Integer
                Dim BaseName As String = ""
                For f = 0 To RasterNames.Count - 1

                    BaseName = System.IO.Path.GetFileNameWithoutExtension(RasterNames(f))
                    SheetKeys.Add(BaseName.Substring(13, 6))

                Next
                Dim SheetKey1, SheetKey2 As String
                Dim k As Integer
                ' Stops at Count - 2 so that k + 1 is the last valid index.
                For k = 0 To RasterNames.Count - 2

                    SheetKey1 = SheetKeys(k).ToString
                    SheetKey2 = SheetKeys(k + 1).ToString

                    If SheetKey1 = SheetKey2 Then

                        flag = flag + 1

                    End If
                Next

            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub UnzipFunc(ByVal Item As ListViewItem, ByRef uzippathes As ArrayList, ByVal targetDirectory As String)

        Dim GettargetDirectory As String = targetDirectory & "\Denshichizu\"
        If System.IO.Directory.Exists(GettargetDirectory) Then

            Try
                System.IO.Directory.Delete(GettargetDirectory, True)
            Catch ex As Exception
            End Try

        End If

        Dim s As Integer
        For s = 0 To ListViewzip.Items.Count - 1

            Item = ListViewzip.Items.Item(s)


            Dim path As String = Item.Text

            ' The folder name follows the entry's position s in the list, so unzip0 belongs to the
            ' first entry.
            GettargetDirectory = targetDirectory & "\Denshichizu\" & "unzip" & s

            If System.IO.Directory.Exists(GettargetDirectory) Then
                'ディレクトリが存在する
                GettargetDirectory = targetDirectory & "\Denshichizu\" & "unzip" & String.Format("_{0}", System.IO.Path.GetRandomFileName)
            End If

            uzippathes.Add(GettargetDirectory)


            ' //解凍処理を行う（上書きする）
            Using zipFolder As ZipFile = ZipFile.Read(path, New ReadOptions With {.Encoding = System.Text.Encoding.GetEncoding("shift_jis")})
                ' Entry names are decoded as Shift_JIS, and a file that is already present is
                ' replaced without prompting.
                zipFolder.ExtractExistingFile = ExtractExistingFileAction.OverwriteSilently

                Try
                    Dim e As ZipEntry
                    For Each e In zipFolder
                        ' IsInsideDirectory skips any entry whose path resolves outside the target
                        ' folder, so such entries are never written.
                        If IsInsideDirectory(GettargetDirectory, e.FileName) Then
                            e.Extract(GettargetDirectory)
                        End If

                    Next

                Catch ex As Exception
                    MsgBox("ファイルの展開に失敗しました。", MsgBoxStyle.Critical, "解凍")
                    ListViewzip.Items.Clear()
                    Exit Sub

                End Try

            End Using
            path = ""

        Next s

    End Sub
    'ドラッグ＆ドロップ


    Private Sub ListViewzip_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles ListViewzip.ItemDrag
        ' Starts a drag of the list item with every effect allowed.
        Dim dde As System.Windows.Forms.DragDropEffects = ListViewzip.DoDragDrop(e.Item, DragDropEffects.All)

    End Sub

    ''' <summary>
    ''' Accepts a file drop only when every dropped path is an existing file, so a dragged folder
    ''' leaves the effect unset and adds nothing. The dropped paths are added to ListViewzip as soon
    ''' as the drag enters, without the name check that ImportZipButton_Click applies.
    ''' </summary>
    Private Sub ListViewzip_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles ListViewzip.DragEnter

        Dim files() As String
        Dim cFile As String
        Dim i As Integer

        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            files = e.Data.GetData(DataFormats.FileDrop)
            For Each cFile In files
                If Not System.IO.File.Exists(cFile) Then
                    Exit Sub
                End If
            Next

            ' Copy is shown as the effect; the paths are already added below, whether or not the
            ' drop completes.
            e.Effect = DragDropEffects.Copy

        Else
            e.Effect = DragDropEffects.None
        End If

        Dim strArray() As String
        strArray = e.Data.GetData(DataFormats.FileDrop)

        ' Data that is not a file drop gives Nothing here, so nothing is added.
        If Not strArray Is Nothing AndAlso strArray.Length <> 0 Then
            For i = 0 To strArray.Length - 1
                ListViewzip.Items.Add(strArray(i), i)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick the folder that holds KANRI2KN.CSV; OKButton2_Click later reads
    ''' &lt;id&gt;.zip archives from its DATA subfolder. Setting InputData.Text already runs
    ''' InputData_TextChanged, which fills InIndex. The Clear below removes those items before this
    ''' handler fills the list again, so each sheet appears once. Cancelling clears InputData and
    ''' keeps the old InIndex entries.
    ''' </summary>
    Private Sub referenceButton3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles referenceButton3.Click

        Dim folderBrowserDialog As New FolderBrowserDialog

        folderBrowserDialog.Description = "DVD ドライブを指定してください。"
        folderBrowserDialog.RootFolder = Environment.SpecialFolder.MyComputer
        'ルートフォルダの選択
        folderBrowserDialog.ShowNewFolderButton = False
        '新規フォルダ作成ボタンの表示設定

        If folderBrowserDialog.ShowDialog(Me) = DialogResult.OK Then
            InputData.Text = folderBrowserDialog.SelectedPath
        Else
            InputData.Text = ""
            Exit Sub
        End If

        '//ShowDialog以降の処理は、OKボタンをクリックしたときにのみ
        ' //更新する 
        Me.Refresh()

        '読み込むCSVファイルを一括変換したものに修正
        Dim filename As String = "KANRI2KN.CSV"
        Dim BetsuFileMatch As String = InputData.Text & "\" & filename
        ' The management file must sit directly in the chosen folder; otherwise InputData is
        ' cleared.
        If System.IO.File.Exists(BetsuFileMatch) Then
        Else
            MsgBox("管理ファイルが見つかりません。正しいドライブ先を指定してください。", MsgBoxStyle.Critical, "入力データ")
            InputData.Text = ""
            Exit Sub
        End If

        Dim i As Integer
        i = 1

        Dim GetLine As String
        Dim Data() As String
        Dim ResId As Long
        Dim ResName As String
        InIndex.Items.Clear()
        ' File number 1 is free again here, because InputData_TextChanged closed it before
        ' returning.
        FileOpen(1, BetsuFileMatch, OpenMode.Input, OpenAccess.Read)
        While Not EOF(1)

            '1行読み込み
            GetLine = LineInput(1)

            '2行目以降なら分割処理 (図郭記号が数字でない行は読み飛ばす)
            If i <> 1 And IsNumeric(Split(GetLine, ",")(0)) Then
                ' Each data row adds "id (name)" from fields 0 and 2. OKButton2_Click later takes
                ' the first six characters of such an item as the sheet id, for example "533945
                ' (name)" gives 533945.
                Data = Split(GetLine, ",")

                ResId = CType(Data(0), Long)
                ResName = Data(2)
                InIndex.Items.Add(ResId & " (" & ResName & ")")
            End If

            '分割処理が終わったら
            i = i + 1
        End While
        'ファイルをクローズ
        FileClose(1)

        ' //更新する 
        Me.Refresh()

    End Sub

    ''' <summary>
    ''' Warps every selected sheet first, then defines the projection and copies one extraction
    ''' subfolder at a time, and loads the catalog once after the last folder.
    ''' </summary>
    Private Sub OKButton2_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton2.Click

        OKButton2.Enabled = False
        Dim OutFormat As String = ""
        Dim ResId As Long
        Dim Data() As String
        Dim GetLine As String
        Dim InputPath As String = Nothing
        Dim PreviousMeshIndex As String
        Dim checkformat As String
        Dim format As String
        Dim inputMeshIndex As String


        ' One factory and one cancel tracker serve every progress dialog of this run.
        Dim g_pProgDlgFact As ESRI.ArcGIS.Framework.IProgressDialogFactory = New ESRI.ArcGIS.Framework.ProgressDialogFactoryClass


        Dim pTC As ESRI.ArcGIS.esriSystem.ITrackCancel
        pTC = New ESRI.ArcGIS.Display.CancelTrackerClass
        pTC.CancelOnClick = False
        pTC.CancelOnKeyPress = False


        ' 選択はこのタブのチェック ボックスから読む。
        rcatalogcheck = catalogchecbox2.Enabled And catalogchecbox2.Checked
        clipcheck = clipcheckbox2.Checked
        colorcheck = colorcheckbox2.Checked
        ' The same empty-geodatabase test and catalog creation as on the first tab, run against
        ' OutputWS2.
        If rcatalogcheck = True Then

            '新規ファイル ジオデータベース かどうか取得するフラグを追加する
            Dim nf_fgdbChk As String

            Dim pSourceGDBWs As IWorkspace
            pSourceGDBWs = OpenFileGDBWorkspace(OutputWS2.Text)

            Dim pRasterDatasets As IEnumDataset = Nothing
            pRasterDatasets = pSourceGDBWs.Datasets(esriDatasetType.esriDTRasterDataset)
            Dim pRasterCatalogs As IEnumDataset = Nothing
            pRasterCatalogs = pSourceGDBWs.Datasets(esriDatasetType.esriDTRasterCatalog)
            Dim pRasterdataset As IRasterDataset
            Dim pRastercatalog As IRasterCatalog
            Try
                pRasterdataset = pRasterDatasets.Next
            Catch ex As Exception
                MsgBox("新規ファイル ジオデータベースを選択してください。", MsgBoxStyle.OkOnly, "電子地形図 25000")
                OutputWS2.Text = ""
                Exit Sub
            End Try
            Try
                pRastercatalog = pRasterCatalogs.Next
            Catch ex As Exception
                MsgBox("新規ファイル ジオデータベースを選択してください。", MsgBoxStyle.OkOnly, "電子地形図 25000")
                OutputWS2.Text = ""
                Exit Sub
            End Try

            If Not pRasterdataset Is Nothing Or Not pRastercatalog Is Nothing Then
                MsgBox("新規ファイル ジオデータベースを選択してください。", MsgBoxStyle.OkOnly, "電子地形図 25000")
                OutputWS2.Text = ""
                Exit Sub
            End If

            nf_fgdbChk = Trim(OutputWS2.Text)

            CreateRasterCatalog(CatalogFileName, pSourceGDBWs)
            If OutputWS2.Text = "" Then Exit Sub

            pSourceGDBWs = Nothing

        End If
        ' The form stays disabled until it closes; every later exit path goes through Close, which
        ' re-enables it.
        Me.Enabled = False

        '解凍
        Dim UnzipPath As String
        UnzipPath = Environ("temp")
        Dim uzippathes As New ArrayList
        Dim MeshIndexes As ArrayList
        MeshIndexes = New ArrayList
        Dim ZipPathList As New ArrayList

        '図郭記号からZIPファイルへの変換作業
        Dim i As Integer
        For i = 0 To OutIndex.Items.Count - 1
            Dim IndexItem As Object = OutIndex.Items.Item(i)
            ' OutIndex items look like "533945 (name)", so the first six characters give the id
            ' and InputData\DATA\533945.zip the archive. ZipPathList keeps OutIndex order, and
            ' UnzipFunc2 depends on that order.
            MeshIndexes.Add(IndexItem.Substring(0, 6))

            ZipPathList.Add(Me.InputData.Text & "\" & "DATA" & "\" & MeshIndexes.Item(i) & ".zip")
        Next


        Dim ErrFiles As New ArrayList
        ' ErrFiles receives the file names of the selected archives that do not exist.
        UnzipFunc2(ZipPathList, uzippathes, UnzipPath, ErrFiles)

        ' The run fails when every selected archive is missing. With an empty OutIndex both counts
        ' are 0, so an empty selection also ends here.
        If ErrFiles.Count = OutIndex.Items.Count Then
            MsgBox("変換に失敗しました。", MsgBoxStyle.Critical, "電子地形図 25000")
            Me.Close()
            Exit Sub
        End If

        PreviousMeshIndex = ""

        Dim pRasterLayer, pRasterLayer2 As IRasterLayer
        pRasterLayer = New RasterLayer

        Dim KanriFile As String = "KANRI2KN.CSV"
        Dim KanriOut As String = Me.InputData.Text & "\" & KanriFile

        '解凍先のフォルダ
        Dim ExtractFolder As String = uzippathes.Item(0)

        '//パス名を取得する
        Dim listResult As New List(Of String)
        ' RemoveWorldFile collects every .tif and .jpg under that folder and renames the world
        ' files. The matching below compares sheet ids against these paths.
        RemoveWorldFile(uzippathes, listResult)
        ' 変換できる画像がない (RemoveWorldFile が知らせた) ときは、ここで終わる。
        If listResult.Count = 0 Then
            Me.Close()
            Exit Sub
        End If

        '変換数を確認する（Warp作成のため）
        Dim RasterCount As Integer = listResult.Count

        Dim m1 As Integer

        '図郭記号順には並び替えず、管理ファイルの順にラスタと図郭記号を合わせる
        Dim Folders As ArrayList = New ArrayList
        Dim FolderPath As String
        ' Only direct subfolders are listed. The copy phase looks for *_Warp.tif directly inside
        ' each of them, so a warp file written at any other depth is not copied.
        For Each FolderPath In System.IO.Directory.GetDirectories(ExtractFolder)
            Folders.Add(FolderPath)
        Next FolderPath


        m1 = 1
        FileOpen(1, KanriOut, OpenMode.Input, OpenAccess.Read)
        format = ""
        ' The first image's extension decides shift and clip handling for every sheet in this run.
        checkformat = System.IO.Path.GetExtension(listResult(0))

        If checkformat = ".tif" Then
            format = "TIFF"
        ElseIf checkformat = ".jpg" Then
            format = "JPEG"
        End If

        ' Rows are handled in management-file order, and a row whose id matches no image path
        ' produces nothing.
        Do Until EOF(1)

            GetLine = LineInput(1)

            '2行目以降なら分割処理 (図郭記号が数字でない行は読み飛ばす)
            If m1 <> 1 And IsNumeric(Split(GetLine, ",")(0)) Then
                Data = Split(GetLine, ",")

                ResId = CType(Data(0), Long)
                inputMeshIndex = CStr(ResId)

                ' PreviousMeshIndex holds the id of the previous data row once its rasters were
                ' compared. A row that repeats that id ends reading of the management file.
                If PreviousMeshIndex = inputMeshIndex Then
                    Exit Do
                End If

                Dim q As Integer
                For q = 0 To listResult.Count - 1

                    Dim Rasname As String = listResult(q)

                    ' The id is searched anywhere in the full path; id 533945 matches
                    ' ...\533945\533945.tif.
                    Dim indexOf As Integer = Rasname.IndexOf(inputMeshIndex)

                    If indexOf >= 0 Then

                        '--------------------------'
                        'ラスタを表示
                        Dim targetPath As String
                        targetPath = listResult(q)

                        'プログレスバー生成の準備

                        g_pStepProg = g_pProgDlgFact.Create(pTC, My.ArcMap.Application.hWnd)
                        ' A new dialog for each matched image, from the shared factory and
                        ' tracker.
                        g_pProgDlg2 = g_pStepProg

                        g_pProgDlg2.Title = "電子地形図25000 変換"
                        g_pProgDlg2.CancelEnabled = False
                        g_pProgDlg2.ShowDialog()

                        g_pProgDlg2.Description = "「" & inputMeshIndex & "」を変換をします。しばらくお待ちください。"
                        g_pStepProg.Message = ""
                        g_pStepProg.Position = 0
                        ' Range 0 to 5 per image, with one step for each stage that runs.
                        g_pStepProg.MaxRange = 5
                        g_pStepProg.MinRange = 0
                        g_pStepProg.StepValue = 1
                        g_pStepProg.Step()

                        'ファイル名を取得
                        Dim ImageFolder As String
                        Dim RasForShift As IRaster2
                        Dim RasterCreate_shift As IRaster2

                        '//RasterName の中身はフルパス
                        Dim TifName As String = System.IO.Path.GetFileName(targetPath)

                        ImageFolder = Nothing

                        Dim RWFactry As New RasterWorkspaceFactory
                        Dim ForShiftWorkspace As IRasterWorkspace
                        Dim ForShiftDataset As IRasterDataset

                        RasForShift = Nothing

                        ImageFolder = System.IO.Path.GetDirectoryName(targetPath)
                        ForShiftWorkspace = RWFactry.OpenFromFile(ImageFolder, 0)

                        Dim LayerCulmCount As Integer = 0
                        Dim LayerRowCount As Integer = 0

                        Try

                            ForShiftDataset = ForShiftWorkspace.OpenRasterDataset(TifName)
                            RasForShift = ForShiftDataset.CreateDefaultRaster
                            pRasterLayer.CreateFromRaster(RasForShift)
                            LayerRowCount = pRasterLayer.RowCount
                            LayerCulmCount = pRasterLayer.ColumnCount


                        Catch ex As Exception
                            pRasterLayer = New RasterLayer
                            ForShiftDataset = ForShiftWorkspace.OpenRasterDataset(TifName)
                            RasForShift = ForShiftDataset.CreateDefaultRaster
                            pRasterLayer.CreateFromRaster(RasForShift)
                            LayerRowCount = pRasterLayer.RowCount
                            LayerCulmCount = pRasterLayer.ColumnCount

                        End Try

                        ''TIFFファイル用ラスタレイヤー
                        pRasterLayer2 = New RasterLayer

                        '' Call function to shift the TIFF file to the top of the frame.

                        Dim pResultShift As IGeoProcessorResult = Nothing

                        If format = "TIFF" Then
                            g_pStepProg.Step()
                            ' ShiftTIF writes <id>_CellSize.tif and <id>_Shift.tif into the image
                            ' folder, named with the row's id.
                            ShiftTIF(RasForShift, ImageFolder, inputMeshIndex, LayerRowCount, pResultShift)
                        End If

                        Dim pNorthWestPoint_Origin As IPoint = New ESRI.ArcGIS.Geometry.Point
                        Dim pSouthWestPoint_Origin As IPoint = New ESRI.ArcGIS.Geometry.Point
                        Dim pSouthEastPoint_Origin As IPoint = New ESRI.ArcGIS.Geometry.Point
                        Dim pNorthEastPoint_Origin As IPoint = New ESRI.ArcGIS.Geometry.Point

                        ' The corner sources follow the first tab: clipped extent when clipping is
                        ' on, otherwise fields 45 to 52 with Y negated.
                        If clipcheck = True Then

                            'プログレスバーの表示を変更
                            g_pProgDlg2.Description = "「" & inputMeshIndex & "」を変換をしています。"
                            g_pStepProg.Message = "整飾を切り取っています・・・"
                            g_pStepProg.Step()

                            Dim ClipResult As IGeoProcessorResult = Nothing

                            If format = "JPEG" Then

                                'clip要素（１行ごとに分割）
                                ClipRasterJPG(RasForShift, ImageFolder, inputMeshIndex, ClipResult, Data)
                            ElseIf format = "TIFF" Then
                                ' The TIFF clip reads <id>_Shift.tif, so it depends on the
                                ' ShiftTIF call above with the same folder and id.
                                ClipRasterTIF(ImageFolder, inputMeshIndex, ClipResult, Data, LayerRowCount, LayerCulmCount)
                            End If

                            ' 切り抜きに失敗した (メッセージを出し、フォームを閉じた) ときは、管理ファイルを閉じて終わる。
                            If ClipResult Is Nothing Then
                                FileClose(1)
                                g_pStepProg.Hide()
                                g_pProgDlg2.HideDialog()
                                Exit Sub
                            End If

                            ''//切り抜いたラスタをレイヤとして読み込む
                            pRasterLayer2.CreateFromFilePath(ClipResult.ReturnValue.ToString)

                            pNorthWestPoint_Origin.X = pRasterLayer2.VisibleExtent.XMin
                            pNorthWestPoint_Origin.Y = pRasterLayer2.VisibleExtent.YMax

                            pSouthWestPoint_Origin.X = pRasterLayer2.VisibleExtent.XMin
                            pSouthWestPoint_Origin.Y = pRasterLayer2.VisibleExtent.YMin

                            pSouthEastPoint_Origin.X = pRasterLayer2.VisibleExtent.XMax
                            pSouthEastPoint_Origin.Y = pRasterLayer2.VisibleExtent.YMin

                            pNorthEastPoint_Origin.X = pRasterLayer2.VisibleExtent.XMax
                            pNorthEastPoint_Origin.Y = pRasterLayer2.VisibleExtent.YMax

                        ElseIf clipcheck = False Then

                            'i25k切り出し前の座標

                            pNorthWestPoint_Origin.X = Double.Parse(Data(45))
                            ' Example: field 46 = "120" gives a north-west Y of -120.
                            pNorthWestPoint_Origin.Y = Double.Parse(-Data(46))

                            pSouthWestPoint_Origin.X = Double.Parse(Data(47))
                            pSouthWestPoint_Origin.Y = Double.Parse(-Data(48))

                            pSouthEastPoint_Origin.X = Double.Parse(Data(49))
                            pSouthEastPoint_Origin.Y = Double.Parse(-Data(50))

                            pNorthEastPoint_Origin.X = Double.Parse(Data(51))
                            pNorthEastPoint_Origin.Y = Double.Parse(-Data(52))

                        End If

                        Dim pNorthWestPoint_LatLon As IPoint = New ESRI.ArcGIS.Geometry.Point
                        Dim pSouthWestPoint_LatLon As IPoint = New ESRI.ArcGIS.Geometry.Point
                        Dim pSouthEastPoint_LatLon As IPoint = New ESRI.ArcGIS.Geometry.Point
                        Dim pNorthEastPoint_LatLon As IPoint = New ESRI.ArcGIS.Geometry.Point

                        '得た座標を対応する経緯度に変換する（度、分、秒）
                        pNorthWestPoint_LatLon.X = Double.Parse(Data(16) + Data(17) / 60 + Data(18) / 3600)
                        ' The same degree, minute and second arithmetic as on the first tab: 139,
                        ' 45 and 0 give 139.75.
                        pNorthWestPoint_LatLon.Y = Double.Parse(Data(13) + Data(14) / 60 + Data(15) / 3600)

                        pSouthWestPoint_LatLon.X = Double.Parse(Data(22) + Data(23) / 60 + Data(24) / 3600)
                        pSouthWestPoint_LatLon.Y = Double.Parse(Data(19) + Data(20) / 60 + Data(21) / 3600)

                        pSouthEastPoint_LatLon.X = Double.Parse(Data(28) + Data(29) / 60 + Data(30) / 3600)
                        pSouthEastPoint_LatLon.Y = Double.Parse(Data(25) + Data(26) / 60 + Data(27) / 3600)

                        pNorthEastPoint_LatLon.X = Double.Parse(Data(34) + Data(35) / 60 + Data(36) / 3600)
                        pNorthEastPoint_LatLon.Y = Double.Parse(Data(31) + Data(32) / 60 + Data(33) / 3600)

                        Dim pRasterGeoProc As IRasterGeometryProc = New RasterGeometryProc

                        Dim RasterPtColn As IPointCollection = New Multipoint
                        Dim OutRasterPtColn As IPointCollection = New Multipoint

                        RasterPtColn.AddPoint(pNorthWestPoint_Origin)
                        RasterPtColn.AddPoint(pSouthWestPoint_Origin)
                        RasterPtColn.AddPoint(pSouthEastPoint_Origin)
                        RasterPtColn.AddPoint(pNorthEastPoint_Origin)

                        OutRasterPtColn.AddPoint(pNorthWestPoint_LatLon)
                        OutRasterPtColn.AddPoint(pSouthWestPoint_LatLon)
                        OutRasterPtColn.AddPoint(pSouthEastPoint_LatLon)
                        OutRasterPtColn.AddPoint(pNorthEastPoint_LatLon)

                        Dim RasterForWarp As IRaster
                        If clipcheck = True Then
                            RasterForWarp = pRasterLayer2.Raster
                        Else
                            ''//TIFFの場合で且つ切り抜きを行わない場合の処理
                            If format = "TIFF" Then
                                Dim RasShiftName As String = System.IO.Path.GetFileName(pResultShift.ReturnValue)
                                Dim pRasterLayer3 As New RasterLayer
                                ForShiftDataset = ForShiftWorkspace.OpenRasterDataset(RasShiftName)
                                RasterCreate_shift = ForShiftDataset.CreateDefaultRaster
                                pRasterLayer3.CreateFromRaster(RasterCreate_shift)
                                RasterForWarp = pRasterLayer3.Raster

                            Else
                                RasterForWarp = pRasterLayer.Raster
                            End If

                        End If

                        ' The warp goes to <id>_Warp.tif in the image's own folder, where the
                        ' second phase finds it through the *_Warp.tif pattern.
                        pRasterGeoProc.Warp(RasterPtColn, OutRasterPtColn, esriGeoTransTypeEnum.esriGeoTransPolyOrder1, RasterForWarp)

                        InputPath = ImageFolder & "\" & inputMeshIndex & "_Warp.tif"

                        pRasterGeoProc.Rectify(InputPath, "TIFF", RasterForWarp)

                        RWFactry = Nothing
                        ForShiftWorkspace = Nothing
                        ForShiftDataset = Nothing

                        RasForShift = Nothing
                        RasterCreate_shift = Nothing
                        pRasterLayer = New RasterLayer
                        pRasterLayer2 = New RasterLayer

                        'プログレスバーをHIDE
                        g_pStepProg.Hide()
                        g_pProgDlg2.HideDialog()

                    End If

                    PreviousMeshIndex = inputMeshIndex

                Next

            End If

            m1 = m1 + 1


        Loop

        ' Every warp file exists at this point; the second phase defines projections and copies
        ' folder by folder.
        FileClose(1)


        PreviousMeshIndex = ""
        checkformat = ""
        checkformat = System.IO.Path.GetExtension(listResult(0))
        ' The output format is decided once for all folders. Only a path ending in gdb or mdb
        ' gives GDB; otherwise the first image's extension decides. JPEG output clears colorcheck.
        If (Strings.Right(Trim(OutputWS2.Text), 3) = "gdb") Or (Strings.Right(Trim(OutputWS2.Text), 3) = "mdb") Then
            OutFormat = "GDB"

        ElseIf checkformat = ".tif" Then
            OutFormat = "TIFF"

        ElseIf checkformat = ".jpg" Then
            OutFormat = "JPEG"
            colorcheck = False


        End If


        ' One progress dialog with range 0 to 3 covers the whole second phase.
        g_pStepProg = g_pProgDlgFact.Create(pTC, My.ArcMap.Application.hWnd)
        g_pProgDlg2 = g_pStepProg

        g_pProgDlg2.Title = "電子地形図25000 変換"
        g_pProgDlg2.CancelEnabled = False
        g_pProgDlg2.ShowDialog()


        g_pStepProg.Position = 0
        g_pStepProg.MaxRange = 3
        g_pStepProg.MinRange = 0
        g_pStepProg.StepValue = 1
        g_pStepProg.Step()


        Dim pGeoProcessor As New ESRI.ArcGIS.Geoprocessor.Geoprocessor

        '上書きの許可
        pGeoProcessor.OverwriteOutput = True
        ''ツリーへの追加
        pGeoProcessor.AddOutputsToMap = False

        Dim FolderIndex As Integer

        Dim WarpFolder As String
        Dim WarpFile As String

        ' Folders are processed in the order GetDirectories returned them.
        For FolderIndex = 0 To Folders.Count - 1

            WarpFolder = Folders(FolderIndex)

            Dim pResultDef2 As IGeoProcessorResult = Nothing

            'プログレスバーの表示を変更
            g_pProgDlg2.Description = ""
            g_pStepProg.Message = "座標系を定義しています・・・"
            g_pStepProg.Step()

            '座標系定義
            Dim WarpFiles As String()
            ' Only files directly in this folder whose names end in _Warp.tif are projected and
            ' copied.
            WarpFiles = System.IO.Directory.GetFiles(WarpFolder, "*_Warp.tif")

            For i = 0 To WarpFiles.Length - 1

                Try

                    WarpFile = WarpFiles(i)


                    Dim pDefProj As New ESRI.ArcGIS.DataManagementTools.DefineProjection

                    pDefProj.in_dataset = WarpFile
                    pDefProj.coor_system = "104020"
                    ' The same code 104020 as the catalog's coordinate system. A failure stops the
                    ' run, hides the progress dialog and closes the form; folders copied earlier
                    ' stay in the output.
                    pResultDef2 = pGeoProcessor.Execute(pDefProj, Nothing)

                Catch ex As Exception


                    MsgBox("投影法の定義に失敗しました。", MsgBoxStyle.Critical)
                    g_pStepProg.Hide()
                    g_pProgDlg2.HideDialog()
                    Me.Close()

                    Exit Sub

                End Try

            Next


            'コピー処理
            'プログレスバーの表示を変更
            g_pProgDlg2.Description = ""
            g_pStepProg.Message = "ファイルに保存しています・・・"
            g_pStepProg.Step()

            ' CopyRasterFuncDVD copies every file in WarpFiles from this folder and continues past
            ' a failure on a single file.
            CopyRasterFuncDVD(OutFormat, InputPath, WarpFiles)

            WarpFiles = Nothing
            WarpFile = Nothing


            ' LoadRasterFuncDVD はワークスペースのラスタをすべて読み込むので、最後のフォルダの後に 1 度だけ呼ぶ。
            If rcatalogcheck = True And FolderIndex = Folders.Count - 1 Then
                'プログレスバーの表示を変更
                g_pProgDlg2.Description = ""
                g_pStepProg.Message = " ラスター カタログに追加しています・・・"
                g_pStepProg.Step()
                LoadRasterFuncDVD()
            End If

        Next


        '終了メッセージ
        Me.Update() 'フォームを更新
        MsgBox("変換が終了しました。", MsgBoxStyle.OkOnly, "電子地形図 25000")
        'プログレスバーをHIDE
        g_pProgDlg2.CancelEnabled = True
        g_pStepProg.Hide()
        g_pProgDlg2.HideDialog()

        Me.Close()
    End Sub

    ''' <summary>
    ''' Moves the selected InIndex entries to the end of OutIndex. With one selection, SelectedItem
    ''' is moved. With several, the first pass of the outer loop moves all of them and clears the
    ''' selection, so the later passes find nothing to move. Remove takes entries by value, so it
    ''' removes the first equal string.
    ''' </summary>
    Private Sub MoveItem_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MoveItem.Click
        Dim i As Integer
        Dim y As Integer
        Dim s As Integer
        Dim SelectCount As Integer

        s = OutIndex.Items.Count
        SelectCount = InIndex.SelectedItems.Count

        For y = 0 To SelectCount - 1


            If SelectCount = 1 Then
                Dim Index_No As String = InIndex.SelectedItem
                OutIndex.Items.Add(Index_No)
                ' s is the index the new item just received, so this writes the same value back to
                ' that slot.
                OutIndex.Items.Item(s) = Index_No
                InIndex.Items.Remove(Index_No)
                s = s + 1

            ElseIf SelectCount > 1 Then
                ' Mono では項目を除いても後ろの選択の位置がずれないため、選択した項目を先に取り出し、
                ' 選択を外してから移す。
                Dim SelectedNo() As String = InIndex.SelectedItems.Cast(Of String).ToArray
                InIndex.ClearSelected()
                For i = 0 To SelectedNo.Length - 1

                    Dim Indexs_No As String = SelectedNo(i)
                    OutIndex.Items.Add(Indexs_No)
                    OutIndex.Items.Item(s) = Indexs_No
                    InIndex.Items.Remove(Indexs_No)
                    s = s + 1
                    Indexs_No = ""
                Next
            End If

        Next
        InIndex.ClearSelected()

    End Sub


    ''' <summary>
    ''' Appends every InIndex entry to OutIndex in order, then empties InIndex.
    ''' </summary>
    Private Sub MoveAllItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MoveAllItem.Click

        ''すべてのアイテムを移動
        Dim k As Integer
        For k = 0 To InIndex.Items.Count - 1
            OutIndex.Items.Add(InIndex.Items(k))

        Next
        InIndex.Items.Clear()


    End Sub


    ''' <summary>
    ''' Moves the selected OutIndex entries back to the end of InIndex. With several selected, the
    ''' first pass moves them all and clears the selection, so the later passes of the While find
    ''' nothing selected.
    ''' </summary>
    Private Sub DeletItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeletItem.Click

        Dim i, j As Integer
        Dim s As Integer

        s = OutIndex.Items.Count


        ''選択したアイテムをInIndex_boxに移動
        j = 0
        While j < OutIndex.Items.Count
            If OutIndex.SelectedItems.Count = 1 Then

                Dim Index_No As String = OutIndex.SelectedItem
                InIndex.Items.Add(Index_No)
                OutIndex.Items.Remove(Index_No)
                s = s + 1

            ElseIf OutIndex.SelectedItems.Count > 1 Then
                ' 同じく、選択した項目を先に取り出し、選択を外してから移す。
                Dim SelectedNo() As String = OutIndex.SelectedItems.Cast(Of String).ToArray
                OutIndex.ClearSelected()
                For i = 0 To SelectedNo.Length - 1

                    Dim Indexs_No As String = SelectedNo(i)
                    InIndex.Items.Add(Indexs_No)
                    OutIndex.Items.Remove(Indexs_No)
                    s = s + 1
                    Indexs_No = ""

                Next

            End If

            j = j + 1
        End While
        OutIndex.ClearSelected()

    End Sub

    ''' <summary>
    ''' Appends every OutIndex entry back to InIndex, then empties OutIndex.
    ''' </summary>
    Private Sub DeletAllItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeletAllItem.Click

        ''すべてのアイテムを移動
        Dim k As Integer

        For k = 0 To OutIndex.Items.Count - 1

            InIndex.Items.Add(OutIndex.Items(k))

        Next
        OutIndex.Items.Clear()

    End Sub

    ''' <summary>
    ''' The same browse dialog as referenceButton2, writing to the second tab's OutputWS2, which
    ''' runs OutputWS2_TextChanged.
    ''' </summary>
    Private Sub referenceButton4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles referenceButton4.Click

        Dim pGxApplication As ESRI.ArcGIS.CatalogUI.IGxApplication
        Dim pGxDialog As IGxDialog '//GxDialog
        Dim pEnumGx As ESRI.ArcGIS.Catalog.IEnumGxObject = Nothing
        Dim pUID As New ESRI.ArcGIS.esriSystem.UID
        Dim pObjFac As ESRI.ArcGIS.Framework.IObjectFactory
        Dim pFilterColl As ESRI.ArcGIS.Catalog.IGxObjectFilterCollection
        Dim pFilter, pFileFilter As ESRI.ArcGIS.Catalog.IGxObjectFilter
        Dim pGxObject As ESRI.ArcGIS.Catalog.IGxObject
        Dim strGDBFilename As String
        Dim blnMulti As Integer


        pGxApplication = application
        pObjFac = pGxApplication
        pUID.Value = "esriCatalogUI.GxDialog"

        pGxDialog = New GxDialogClass
        pFilterColl = pGxDialog
        pFilter = New GxFilterFileGeodatabasesClass
        pFileFilter = New GxFilterFileFolderClass

        ' Both filters are added with the default flag set to True; referenceButton2 adds them
        ' with False.
        pFilterColl.AddFilter(pFileFilter, True)
        pFilterColl.AddFilter(pFilter, True)


        pGxDialog.Title = "出力先を選択"
        pGxDialog.AllowMultiSelect = False


        If pGxDialog.DoModalOpen(blnMulti, pEnumGx) = True Then
            pGxObject = pEnumGx.Next
            strGDBFilename = pGxObject.FullName

            If (Trim(strGDBFilename) <> "") Then OutputWS2.Text = Trim(strGDBFilename)

        End If

    End Sub


    ''' <summary>
    ''' Mirrors the second tab's catalog box into the shared flag. OKButton2_Click reads the box
    ''' again and also requires it to be enabled.
    ''' </summary>
    Private Sub catalogchecbox2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles catalogchecbox2.CheckedChanged

        If catalogchecbox2.Checked = True Then
            rcatalogcheck = True
        Else
            rcatalogcheck = False
        End If

    End Sub

    ''' <summary>
    ''' Mirrors the second tab's colormap box into the shared flag; JPEG output clears the flag
    ''' during a run.
    ''' </summary>
    Private Sub colorcheckbox2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles colorcheckbox2.CheckedChanged
        If colorcheckbox2.Checked = True Then
            colorcheck = True
        Else
            colorcheck = False
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the second tab's clip box into the shared flag read by OKButton2_Click.
    ''' </summary>
    Private Sub clipcheckbox2_CheckedChanged_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles clipcheckbox2.CheckedChanged

        If clipcheckbox2.Checked = True Then
            clipcheck = True
        Else
            clipcheck = False
        End If
    End Sub

    ''' <summary>
    ''' Extracts every archive in Itempath that exists into one shared folder, temp\Denshichizu,
    ''' after deleting it. If the delete fails, a random-suffixed folder is used instead. Because
    ''' all archives share that folder and files are overwritten without prompting, a file at the
    ''' same relative path in a later archive replaces the earlier one. The names of missing
    ''' archives go to ErrorFile and are reported together at the end.
    ''' </summary>
    Private Sub UnzipFunc2(ByVal Itempath As ArrayList, ByRef uzippathes As ArrayList, ByVal targetDirectory As String, ByRef ErrorFile As ArrayList)

        Dim path, ErrorPath As String

        Dim check As Integer = 0

        Dim GettargetDirectory As String = targetDirectory & "\Denshichizu\"

        If System.IO.Directory.Exists(GettargetDirectory) Then

            Try
                System.IO.Directory.Delete(GettargetDirectory, True)
            Catch ex As Exception

                check = 1
            End Try

        End If

        GettargetDirectory = targetDirectory & "\Denshichizu"

        If check = 1 Then
            ' check = 1 means the old folder could not be deleted, so a fresh random name keeps
            ' this run's files apart from its leftovers.
            GettargetDirectory = targetDirectory & "\Denshichizu" & String.Format("_{0}", System.IO.Path.GetRandomFileName)
        End If

        Dim s As Integer

        For s = 0 To OutIndex.Items.Count - 1

            ' Itempath must have the same count and order as OutIndex, since s runs over OutIndex.
            ' Missing archives are gathered and shown in one message, and an extraction error is
            ' shown as in UnzipFunc.
            If System.IO.File.Exists(Itempath(s)) Then
                path = Itempath(s)

                ' The same folder is added once for each existing archive; callers read only its
                ' first entry.
                uzippathes.Add(GettargetDirectory)

                Using zipFolder As ZipFile = ZipFile.Read(path, New ReadOptions With {.Encoding = System.Text.Encoding.GetEncoding("shift_jis")})
                    zipFolder.ExtractExistingFile = ExtractExistingFileAction.OverwriteSilently

                    Try
                        Dim e As ZipEntry
                        For Each e In zipFolder
                            If IsInsideDirectory(GettargetDirectory, e.FileName) Then
                                e.Extract(GettargetDirectory)
                            End If
                        Next
                    Catch ex As Exception
                        ' An extraction error is reported, and the loop goes on with the next
                        ' archive.
                        MsgBox("ファイルの展開に失敗しました。", MsgBoxStyle.Critical, "解凍")
                    End Try
                End Using
                path = ""
            Else
                '    //DVD以外でかつ、入力した管理ファイルと一致するものがないときに、エラーにならないように。
                ErrorPath = System.IO.Path.GetFileName(Itempath(s))
                ErrorFile.Add(ErrorPath)

            End If
        Next

        Dim getErrorPath2 As String = ""


        If ErrorFile.Count <> 0 Then

            Dim de As Integer
            ' Example: missing 533945.zip and 533946.zip produce the list "533945.zip,
            ' 533946.zip".
            For de = 0 To ErrorFile.Count - 1

                If de = 0 Then
                    getErrorPath2 = ErrorFile(de)
                Else
                    getErrorPath2 = getErrorPath2 & ", " & ErrorFile(de)
                End If
            Next

            MsgBox("以下のファイルが存在しないか、変換対象の画像が別の圧縮ファイルに含まれています。" & vbNewLine & getErrorPath2, MsgBoxStyle.OkOnly, "入力データ")


        End If

    End Sub


    ''' <summary>
    ''' Fills InIndex from KANRI2KN.CSV in the new folder whenever InputData becomes non-empty,
    ''' without clearing the items already there. A folder without that file clears InputData; that
    ''' runs this handler again with empty text, which does nothing.
    ''' </summary>
    Private Sub InputData_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InputData.TextChanged

        If Me.InputData.Text <> "" Then

            '管理用データの読み込み
            Dim i As Integer
            Dim GetLine As String
            Dim Data() As String
            Dim ResId As Long
            Dim ResName As String

            '読み込むCSVファイルを一括変換したものに修正
            Dim filename As String = "KANRI2KN.CSV"
            Dim BetsuFileMatch As String = InputData.Text & "\" & filename

            If System.IO.File.Exists(BetsuFileMatch) Then
            Else
                InputData.Text = ""
                Exit Sub
            End If

            i = 1
            ' Uses file number 1 and closes it before returning, so referenceButton3_Click can
            ' open the same number afterwards.
            FileOpen(1, BetsuFileMatch, OpenMode.Input, OpenAccess.Read)
            While Not EOF(1)
                '1行読み込み
                GetLine = LineInput(1)

                '2行目以降なら分割処理 (図郭記号が数字でない行は読み飛ばす)
                If i <> 1 And IsNumeric(Split(GetLine, ",")(0)) Then
                    Data = Split(GetLine, ",")

                    ResId = CType(Data(0), Long)
                    ResName = Data(2)
                    InIndex.Items.Add(ResId & " (" & ResName & ")")
                End If

                '分割処理が終わったら
                i = i + 1
            End While

            'ファイルをクローズ
            FileClose(1)


            ''更新する
            Me.Refresh()
        End If

    End Sub

    ''' <summary>
    ''' Only a path ending in gdb enables the second tab's catalog box, while the first tab also
    ''' accepts mdb.
    ''' </summary>
    Private Sub OutputWS2_TextChanged_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OutputWS2.TextChanged

        If (Strings.Right(Trim(OutputWS2.Text), 3) = "gdb") Then
            catalogchecbox2.Enabled = True

        Else
            catalogchecbox2.Enabled = False
        End If


    End Sub


    ''階層構造が整飾の1つ上の為、整飾の地図郭までフォルダを探索し画像を順に開く



    Private Sub RemoveWorldFile(ByVal uzippathes As ArrayList, ByRef RasterNames As List(Of String))
        ' Scans only the first folder in uzippathes, recursively. On the second tab that is the
        ' single extraction folder. It collects .tif and .jpg paths into RasterNames and adds an
        ' "out" prefix to .tfw and .jgw files, as DivideFiles does. With no images it shows a
        ' message, and the caller then sees an empty list and closes the form.
        Dim RasterName As String
        Dim filedata() As String = Nothing
        RasterName = Nothing

        Try
            Dim targetDirectory As String
            Dim FileExtension As String

            targetDirectory = uzippathes.Item(0)

            filedata = System.IO.Directory.GetFiles(targetDirectory, "*", System.IO.SearchOption.AllDirectories)

            Dim file As String
            For Each file In filedata

                Dim info2 As New System.IO.FileInfo(file)
                FileExtension = info2.Extension.ToLower

                If FileExtension = ".tif" Or FileExtension = ".jpg" Then
                    RasterNames.Add(info2.FullName)
                End If

                If FileExtension = ".tfw" Or FileExtension = ".jgw" Then
                    Dim Prefix As String
                    Prefix = "out"

                    ' File.Move throws when the prefixed name already exists. The empty Catch then
                    ' ends the scan, and only the paths found so far are returned.
                    System.IO.File.Move(file, info2.DirectoryName & "\" & Prefix & info2.Name)
                End If

            Next

            If RasterNames.Count = 0 Or RasterNames Is Nothing Then
                MsgBox("変換可能な画像が見つかりません。", MsgBoxStyle.Critical, "電子地形図")
                ListViewzip.Items.Clear()
                Exit Sub
            End If

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Copies each projected warp file to OutputWS2 under "i25k" plus the first six characters of
    ''' its file name, with the same _1 to _99 probing as CopyRasterFunc. The input is the file path
    ''' itself, and GDB copies also get statistics. The tool object is reused for every file, so
    ''' options set for one file stay set for the next. An error on one file is shown, and the loop
    ''' goes on.
    ''' </summary>
    Private Sub CopyRasterFuncDVD(ByVal checkFormat As String, ByVal NewRasName As String, ByRef Rasters As String())
        Dim OutFileName As String

        Dim pGeoProcessor As New ESRI.ArcGIS.Geoprocessor.Geoprocessor
        pGeoProcessor.OverwriteOutput = True

        '//ツリーの中にレイヤーをくっつけないようにする
        pGeoProcessor.AddOutputsToMap = False

        Dim pResultCopy As IGeoProcessorResult
        Dim pRWFactry As IWorkspaceFactory = New RasterWorkspaceFactory
        Dim pCopyRaster As New ESRI.ArcGIS.DataManagementTools.CopyRaster
        Dim pRasterDataset As IRasterDataset = Nothing
        Dim pCalculateStat As New ESRI.ArcGIS.DataManagementTools.CalculateStatistics

        Dim m As Integer
        For m = 0 To Rasters.Length - 1

            Try

                'ファイル名を取得
                OutFileName = (System.IO.Path.GetFileName(Rasters(m)))
                ' Example: 533945_Warp.tif gives the prefix 533945, so the output base name is
                ' i25k533945.
                Dim filePrefix As String = OutFileName.Substring(0, 6)
                OutTiffName = "i25k" + filePrefix

                pCopyRaster.in_raster = Rasters(m)
                ' Unlike CopyRasterFunc, this copy sets the CopyRaster transform option to
                ' "Transform".
                pCopyRaster.transform = "Transform"

                If checkFormat = "TIFF" Then
                    Dim pRWAs As IRasterWorkspace

                    Dim pWsAs As IWorkspace
                    pRWAs = SetRasterWorkSpace(OutputWS2.Text)
                    pWsAs = pRWAs

                    Try
                        pRasterDataset = pRWAs.OpenRasterDataset(OutTiffName & ".tif")
                    Catch ex As Exception

                    End Try

                    If Not pRasterDataset Is Nothing Then
                        Dim i As Integer
                        For i = 1 To 99
                            pRasterDataset = Nothing
                            Try
                                pRasterDataset = pRWAs.OpenRasterDataset(OutTiffName & "_" & i.ToString & ".tif")

                            Catch ex As Exception
                                OutTiffName = OutTiffName + "_" + i.ToString
                                Exit For
                            End Try
                        Next
                    End If

                    '変換先
                    pCopyRaster.out_rasterdataset = pWsAs.PathName & OutTiffName & ".tif"

                ElseIf checkFormat = "JPEG" Then
                    Dim pRWAs As IRasterWorkspace

                    Dim pWsAs As IWorkspace
                    pRWAs = SetRasterWorkSpace(OutputWS2.Text)
                    pWsAs = pRWAs

                    Try
                        pRasterDataset = pRWAs.OpenRasterDataset(OutTiffName & ".jpg")
                    Catch ex As Exception

                    End Try


                    If Not pRasterDataset Is Nothing Then
                        Dim i As Integer
                        For i = 1 To 99
                            pRasterDataset = Nothing
                            Try
                                pRasterDataset = pRWAs.OpenRasterDataset(OutTiffName & "_" & i.ToString & ".jpg")

                            Catch ex As Exception
                                OutTiffName = OutTiffName + "_" + i.ToString
                                Exit For
                            End Try
                        Next
                    End If

                    '変換先
                    pCopyRaster.out_rasterdataset = pWsAs.PathName & OutTiffName & ".jpg"

                Else

                    Dim pRWEx As IRasterWorkspaceEx
                    Dim pWs As IWorkspace
                    pRWEx = OpenFileGDBWorkspace(OutputWS2.Text)
                    pWs = pRWEx
                    'File GDBの追加
                    Try
                        pRasterDataset = pRWEx.OpenRasterDataset(OutTiffName)
                    Catch ex As Exception

                    End Try
                    If Not pRasterDataset Is Nothing Then

                        Dim i As Integer
                        For i = 1 To 99
                            pRasterDataset = Nothing
                            Try
                                pRasterDataset = pRWEx.OpenRasterDataset(OutTiffName & "_" & i.ToString)

                            Catch ex As Exception
                                OutTiffName = OutTiffName + "_" + i.ToString
                                Exit For
                            End Try
                        Next

                    End If

                    pCopyRaster.out_rasterdataset = pWs.PathName & "\" & OutTiffName

                End If

                ' colorcheck was already cleared for JPEG output, so the colormap conversion
                ' applies only to TIFF and GDB copies.
                If colorcheck = True Then

                    'プログレスバーの表示を変更
                    g_pProgDlg2.Description = ""
                    g_pStepProg.Message = "RGB をカラーマップに変換しています・・・"

                    'カラーマップを定義
                    pCopyRaster.RGB_to_Colormap = True
                End If

                pResultCopy = pGeoProcessor.Execute(pCopyRaster, Nothing)


                If checkFormat = "GDB" Then
                    pCalculateStat.in_raster_dataset = pResultCopy.ReturnValue
                    pGeoProcessor.Execute(pCalculateStat, Nothing)
                End If

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        Next

        pRWFactry = Nothing
    End Sub

    ''' <summary>
    ''' Points the geoprocessor's workspace at OutputWS2, lists every raster there, and loads each
    ''' one into the I25K_denshichizu catalog with RasterToGeodatabase. The list covers every raster
    ''' in the workspace, not only this run's copies. A failed load still advances to the next name,
    ''' so one bad raster does not stop the rest.
    ''' </summary>
    Private Sub LoadRasterFuncDVD()
        'ラスタカタログに追加
        Dim pGeoProcessor As New ESRI.ArcGIS.Geoprocessor.Geoprocessor

        '上書きの許可
        pGeoProcessor.OverwriteOutput = True
        pGeoProcessor.AddOutputsToMap = False
        pGeoProcessor.SetEnvironmentValue("workspace", OutputWS2.Text)

        Dim pRasterList As IGpEnumList
        ' An empty wildcard and an empty type select every raster in the workspace.
        pRasterList = pGeoProcessor.ListRasters("", "")

        Dim RasterName As String
        RasterName = pRasterList.Next
        Do Until RasterName = ""
            Try

                Dim pRastoGDB As New RasterToGeodatabase()
                Dim CatalogPath As String
                CatalogPath = OutputWS2.Text & "\" & Me.CatalogFileName
                pRastoGDB.Input_Rasters = OutputWS2.Text & "\" & RasterName

                pRastoGDB.Output_Geodatabase = CatalogPath
                pGeoProcessor.Execute(pRastoGDB, Nothing)

                RasterName = pRasterList.Next
            Catch ex As Exception
                RasterName = pRasterList.Next
            End Try

        Loop


    End Sub

    Private Shared Function IsInsideDirectory(ByVal baseDirectory As String, ByVal entryName As String) As Boolean
        Dim basePath As String = System.IO.Path.GetFullPath(baseDirectory)
        If Not basePath.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            basePath = basePath & System.IO.Path.DirectorySeparatorChar
        End If
        ' A rooted entry name replaces the base in Path.Combine and so fails the prefix test. The
        ' trailing separator keeps a sibling such as unzip0x from counting as inside unzip0.
        Dim fullPath As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(basePath, entryName))
        Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub InIndex_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InIndex.SelectedIndexChanged

    End Sub
End Class
