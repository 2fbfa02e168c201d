Imports System.IO
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports ZwSoft.ZwCAD.DatabaseServices
Imports Application = ZwSoft.ZwCAD.ApplicationServices.Application
Imports Document = ZwSoft.ZwCAD.ApplicationServices.Document
Imports DocLock = ZwSoft.ZwCAD.ApplicationServices.DocumentLock
Imports ZwSoft.ZwCAD.Geometry
Imports ZwSoft.ZwCAD.EditorInput
Imports acAppE = ZwSoft.ZwCAD.ApplicationServices
Imports acEntInput = ZwSoft.ZwCAD.EditorInput
Imports acDbServ = ZwSoft.ZwCAD.DatabaseServices
Imports ErrorStatus = ZwSoft.ZwCAD.Runtime.ErrorStatus
Imports acGeo = ZwSoft.ZwCAD.Geometry
Imports BitmapImage = System.Windows.Media.Imaging.BitmapImage
Imports Uri = System.Uri
Imports OpenFileDialog = System.Windows.Forms.OpenFileDialog
Imports MessageBoxButtons = System.Windows.Forms.MessageBoxButtons
Imports dotNetAlgorithmExpress.Utils

''' <summary>
''' Interaction logic for MainDlg.xaml
''' </summary>
Partial Public Class MainDlg
    Inherits System.Windows.Window

    ''' <summary>
    ''' ObservableCollection lets inserts and removals from Browse show in the bound combo boxes
    ''' without rebinding.
    ''' </summary>
    Dim blockNameList As New ObservableCollection(Of BlockObjectDatas)
    Dim xrefNameList As New ObservableCollection(Of XrefObjectDatas)
    Dim ImageNameList As New ObservableCollection(Of ImageObjectDatas)

    ' For block file path: stores the path after selecting Browse
    Dim tempBlockPath As String = ""
    ' For block file path: stores the filename of the selected path or otherwise the activeitem.content from BlocNameCBox
    Dim tempBlockName As String = ""
    ' For xref file path: stores the path after selecting Browse
    Dim tempXrefPath As String = ""
    ''' <summary>
    ''' Path of the last browsed image; a new image definition is loaded from it.
    ''' </summary>
    Dim tempImagePath As String = ""
    ' For block file extent after selecting block path
    Private entOrgBounds As Extents3d
    ' For block file rotation angle
    Private entRotationAng As Double
    ' For block file extent after selecting block path
    Private InsertPoint As Point3d
    ' For No window definition: purple window change pts
    Private customiseBlockBounds As Extents3d
    ''' <summary>
    ''' Tells FilterObject and XclipObject which kind of item is processed, and is saved to LASTTAB
    ''' after OK.
    ''' </summary>
    Dim tabFlag As String = ""
    ''' <summary>
    ''' The first Browse adds an entry at the top; later ones first remove index 0, so at most one
    ''' browsed entry sits at the top of each list.
    ''' </summary>
    Dim firstBrowseBlk As Boolean = True
    Dim firstBrowseXrf As Boolean = True
    Dim firstBrowseImg As Boolean = True

    ''' <summary>
    ''' Placement answer shared by the insert loops, which repeat while it is "No". EntToDoc also
    ''' sets "Cancel", and the image prompt may leave it empty.
    ''' </summary>
    Dim YorN As String = "No"

    ''' <summary>
    ''' InitializeComponent must run before initRes, which writes resource text into the named
    ''' controls.
    ''' </summary>
    Sub New()

        InitializeComponent()
        Call initRes()

        ' Runs before the lists are bound, so the Count checks below see its result.
        ReadExistEnt_Module.ReadExistEnt(blockNameList, xrefNameList, ImageNameList)

        'Set all the properties of the combobox  Name of Block 
        block_name_value.ItemsSource = blockNameList
        If blockNameList.Count > 0 Then
            block_name_value.SelectedIndex = 0
        End If
        block_name_value.DisplayMemberPath = "BlockName"

        'Set all the properties of the combobox  Name of Xref 
        xref_name_value.ItemsSource = xrefNameList
        If xrefNameList.Count > 0 Then
            xref_name_value.SelectedIndex = 0
        End If
        xref_name_value.DisplayMemberPath = "XrefName"

        'Set all the properties of the combobox  Name of Image 
        image_name_value.ItemsSource = ImageNameList
        If ImageNameList.Count > 0 Then
            image_name_value.SelectedIndex = 0
        End If
        image_name_value.DisplayMemberPath = "ImageName"


        Call InitControlBlock()
        Call InitControlXref()
        Call InitControlImage()

        ' LASTTAB lives in the process environment, so the last used tab is remembered across
        ' openings of the dialog while the CAD session runs. When unset the value is Nothing, no
        ' branch matches and the first tab stays selected.
        tabFlag = System.Environment.GetEnvironmentVariable("LASTTAB", EnvironmentVariableTarget.Process)

        If tabFlag = "Block" Then
            TabControl1.SelectedIndex = 0
        ElseIf tabFlag = "Xref" Then
            TabControl1.SelectedIndex = 1
        ElseIf tabFlag = "Image" Then
            TabControl1.SelectedIndex = 2
        End If
    End Sub

    ''' <summary>
    ''' Returns the DialogResult as Object; callers compare CInt of it with 1, the value of
    ''' DialogResult.OK. RestoreDirectory puts the process working directory back after the dialog
    ''' closes.
    ''' </summary>
    Private Function GetBrowseEntResult(ByRef browseEnt As OpenFileDialog)
        'Filter Files So only DWG files are Shown
        browseEnt.DefaultExt = ".dwg"
        browseEnt.Filter = "dwg files (*.dwg)|*.dwg"
        browseEnt.FilterIndex = 1
        browseEnt.RestoreDirectory = True
        Return browseEnt.ShowDialog()
    End Function

    Private Sub image_browse_Click(sender As Object, e As RoutedEventArgs) Handles image_browse.Click

        Dim opDlg As OpenFileDialog = New OpenFileDialog

        opDlg.Title = FromZRX.LoadRes(371, "Open an image file")
        opDlg.DefaultExt = Nothing
        opDlg.Filter = FromZRX.LoadRes(368, "All Image Files") + "|*.jpg;*.jpeg;*.gif;*.tif;*.tiff;*.bmp;*.png|JPGE(*.jpg,*.jpeg)|*.jpg;*.jpeg|GIF(*.gif)|*.gif|TIFF(*.tif,*.tiff)|*.tif;*.tiff|BMP(*.bmp)|*.bmp|PNG(*.png)|*.png"
        opDlg.RestoreDirectory = True

        If opDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' Remove the top item in the combobox
            If firstBrowseImg Then
                firstBrowseImg = False
            Else
                ImageNameList.RemoveAt(0)
            End If

            'Add Object Name to Combo box 
            tempImagePath = opDlg.FileName
            Dim imageAdded As New ImageObjectDatas

            'Add object name and full path to the list item 
            imageAdded.ImageName = System.IO.Path.GetFileNameWithoutExtension(tempImagePath)
            imageAdded.FullName = tempImagePath

            'Show preview of the image in the combo box and location of the image 

            If ImageNameList.Contains(imageAdded) Then
                image_name_value.SelectedIndex = ImageNameList.IndexOf(imageAdded)
            Else
                ImageNameList.Insert(0, imageAdded)
                imageAdded.BitMap = New BitmapImage(New Uri(tempImagePath, UriKind.RelativeOrAbsolute))
                image_name_value.SelectedIndex = 0
                Image_preview.Source = imageAdded.BitMap
            End If

        End If

    End Sub

    Private Sub block_browse_Click(sender As Object, e As RoutedEventArgs) Handles block_browse.Click

        Dim opDlg As OpenFileDialog = New OpenFileDialog

        If CInt(GetBrowseEntResult(opDlg)) = 1 Then
            ' Remove the top item in the combobox
            If firstBrowseBlk Then
                firstBrowseBlk = False
            Else
                blockNameList.RemoveAt(0)
            End If

            'Add Object Name to Combo box
            tempBlockPath = opDlg.FileName
            Dim bbName As New BlockObjectDatas

            'Add object name 
            bbName.BlockName = System.IO.Path.GetFileNameWithoutExtension(tempBlockPath)
            ' SelectedItemChanged compares the selected name with tempBlockName to decide whether
            ' the path label shows tempBlockPath.
            tempBlockName = bbName.BlockName

            If blockNameList.Contains(bbName) Then
                block_name_value.SelectedIndex = blockNameList.IndexOf(bbName)
            Else
                blockNameList.Insert(0, bbName)
                block_name_value.SelectedIndex = 0
            End If
            ' Set here as well because SelectionChanged is not raised when the selected index does
            ' not change.
            block_path_string.Content = tempBlockPath
        End If

    End Sub

    'Load the Preview of the Xref 

    Private Function getXrefPreview(name As String) As BitmapImage

        ' Opens the file in a separate database only to build a model space preview. Any failure
        ' gives an empty bitmap, so Browse still adds the entry. The Using disposes the database
        ' on either return.
        Using acDb As acDbServ.Database = New acDbServ.Database()
            Try
                acDb.ReadDwgFile(name, IO.FileShare.Read, False, "")

                Using acTrans As acDbServ.Transaction = acDb.TransactionManager.StartTransaction()
                    Dim acBlkTbl As BlockTable = acTrans.GetObject(acDb.BlockTableId, acDbServ.OpenMode.ForRead)
                    Return ReadExistEnt_Module.getXrefBitMap(acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForRead))
                End Using
            Catch ex As Exception
                Return New BitmapImage
            End Try
        End Using
    End Function

    Private Sub xref_browse_Click(sender As Object, e As RoutedEventArgs) Handles xref_browse.Click
        Dim opDlg As OpenFileDialog = New OpenFileDialog

        If CInt(GetBrowseEntResult(opDlg)) = 1 Then
            ' Remove the top item in the combobox
            If firstBrowseXrf Then
                firstBrowseXrf = False
            Else
                xrefNameList.RemoveAt(0)
            End If

            'Add Object Name to Combo box
            tempXrefPath = opDlg.FileName
            Dim xrefName As New XrefObjectDatas

            'Add object name and full path to the list item
            xrefName.XrefName = System.IO.Path.GetFileNameWithoutExtension(tempXrefPath)
            xrefName.FullName = tempXrefPath

            'cannot load self
            If xrefName.XrefName = System.IO.Path.GetFileNameWithoutExtension(CStr(Application.GetSystemVariable("DWGNAME"))) Then

                Dim ed As acEntInput.Editor = Application.DocumentManager.MdiActiveDocument.Editor
                ed.WriteMessage(FromZRX.LoadRes(326, "Error!") & vbCrLf)
                Me.Close()
                Exit Sub

            End If

            If xrefNameList.Contains(xrefName) Then
                xref_name_value.SelectedIndex = xrefNameList.IndexOf(xrefName)
            Else
                'Show preview of the xref in the combo box and location of the image 
                xrefName.BitMap = getXrefPreview(xrefName.FullName)
                xrefNameList.Insert(0, xrefName)
                xref_name_value.SelectedIndex = 0

            End If

        End If
    End Sub

    ''' <summary>
    ''' LASTTAB is written after the tab's function returns, whether or not anything was placed.
    ''' </summary>
    Private Sub ok_Click(sender As Object, e As RoutedEventArgs) Handles ok.Click
        ' Run the function of the selected tab and store the tab name in environment variable LASTTAB

        If block.IsSelected Then
            tabFlag = "Block"
            Call OkMainBlockFunc()

        ElseIf xRef.IsSelected Then
            tabFlag = "Xref"
            Call OkMainXrefFunc()

        ElseIf iMage.IsSelected Then
            tabFlag = "Image"
            Call OkMainImageFunc()
        Else
            tabFlag = "Others"
            MsgBox("Others")

        End If

        ' Set environment variable LASTTAB
        Environment.SetEnvironmentVariable("LASTTAB", tabFlag, EnvironmentVariableTarget.Process)

    End Sub

    Private Sub OkMainImageFunc()

        'Add the Object to the drawing

        Dim WarningContent_InvalidImageName As String
        ' SelectedIndex is -1 when the list is empty or nothing is picked; the message is shown
        ' and nothing is placed.
        If image_name_value.SelectedIndex = -1 Then
            WarningContent_InvalidImageName = FromZRX.LoadRes(325, "Invalid Image name") + vbCrLf + FromZRX.LoadRes(313, "Only the following characters are valid:") + vbCrLf + "A-Z" + vbCrLf + "0-9" + vbCrLf + "$_-"
            Call WarningBox(WarningContent_InvalidImageName)
            Exit Sub
        End If

        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        ' SelectedItem is Object, so ImageName is resolved by late binding at run time.
        Dim imageName As String = image_name_value.SelectedItem.ImageName

        Dim InsertedImageID As ObjectId
        InsertedImageID = Nothing

        InsertImageToDocument(InsertedImageID, imageName, acDoc)
        ' Compared with the default ObjectId; Nothing means the user rejected, cancelled or gave
        ' invalid input.
        If InsertedImageID <> Nothing Then

            ComOpara(acDoc, InsertedImageID)


        End If

    End Sub

    ''' <summary>
    ''' Places a raster image, asks whether the placement is acceptable and repeats while the answer
    ''' is No. On return insertedImageID holds the placed image or Nothing.
    ''' </summary>
    Private Sub InsertImageToDocument(ByRef insertedImageID As acDbServ.ObjectId, imageName As String, ByVal ZcDoc As Document)


        Dim imagePos As Point3d
        Dim Orientation As Vector3d
        Dim Orientation1 As Vector3d

        ' Get current database
        Dim acCurDb As Database = ZcDoc.Database

        Do

            Dim imageParam As New List(Of Object)
            Call GetImageParameters(ZcDoc.Editor, imageParam)

            'load image
            If imageParam.Count = 3 Then
                Using acLckDbDoc As DocLock = ZcDoc.LockDocument()
                    ' Add the image def to the image dictionary

                    Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()
                        Dim acUsedImgDef As RasterImageDef

                        'add new def of image
                        Dim isNewDef As Boolean = False
                        Dim nObjId As ObjectId
                        Dim nDictId As ObjectId
                        ' Reuses the definition stored under imageName if there is one, so a
                        ' different file picked under an existing name keeps the old file. A new
                        ' definition is loaded from tempImagePath, the last browsed file.
                        nDictId = RasterImageDef.GetImageDictionary(acCurDb)
                        If nDictId.IsNull Then
                            nDictId = RasterImageDef.CreateImageDictionary(acCurDb)
                        End If
                        Dim nDict As DBDictionary = acTrans.GetObject(nDictId, acDbServ.OpenMode.ForRead)
                        If nDict.Contains(imageName) Then
                            nObjId = nDict.GetAt(imageName)
                            acUsedImgDef = acTrans.GetObject(nObjId, OpenMode.ForWrite)
                        Else
                            Dim acImgDef As New RasterImageDef()
                            acImgDef.SourceFileName = tempImagePath
                            acImgDef.Load()
                            nDict.UpgradeOpen()
                            nObjId = nDict.SetAt(imageName, acImgDef)
                            acTrans.AddNewlyCreatedDBObject(acImgDef, True)
                            acUsedImgDef = acImgDef
                            isNewDef = True
                        End If

                        ' Create the RasterImage object
                        Dim rasterImageObj As New RasterImage()
                        rasterImageObj.ImageDefId = nObjId


                        'Calcuate the vector toward the next pixel
                        If acCurDb.Measurement = MeasurementValue.English Then
                            Orientation = New Vector3d(acUsedImgDef.ResolutionMMPerPixel.X * rasterImageObj.ImageWidth / 25.4, 0, 0)
                            Orientation1 = New Vector3d(0, acUsedImgDef.ResolutionMMPerPixel.Y * rasterImageObj.ImageHeight / 25.4, 0)
                        Else

                            Orientation = New Vector3d(acUsedImgDef.ResolutionMMPerPixel.X * rasterImageObj.ImageWidth, 0, 0)
                            Orientation1 = New Vector3d(0, acUsedImgDef.ResolutionMMPerPixel.Y * rasterImageObj.ImageHeight, 0)
                        End If

                        imagePos = imageParam.Item(0)
                        ' Parameters are in UCS terms; the orientation origin must be in world
                        ' coordinates.
                        imagePos = imagePos.TransformBy(ZcDoc.Editor.CurrentUserCoordinateSystem)
                        ' The axis vectors give both the direction and the size of the image, so
                        ' scaling both by one factor keeps the aspect ratio. Example: a 200 by 100
                        ' image at scale 2 is 400 by 200. Bounds are read below before Rotation is
                        ' set, so entOrgBounds is the unrotated extent.
                        rasterImageObj.Orientation = New CoordinateSystem3d(imagePos, Orientation * imageParam.Item(1), Orientation1 * imageParam.Item(1))

                        'calculate original extent 
                        entOrgBounds = rasterImageObj.Bounds.GetValueOrDefault()

                        ' Add the object to model space
                        InsertPoint = imagePos

                        ' Restore the scale & rotation
                        rasterImageObj.Rotation = imageParam.Item(2)
                        Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject(HostApplicationServices.WorkingDatabase.CurrentSpaceId, acDbServ.OpenMode.ForWrite)
                        ' Add the object to model space
                        insertedImageID = acBlkTblRec.AppendEntity(rasterImageObj)
                        ' Update the dictionary
                        acTrans.AddNewlyCreatedDBObject(rasterImageObj, True)

                        If isNewDef Then
                            acUsedImgDef.Dispose()
                        End If

                        acTrans.Commit()
                        entRotationAng = rasterImageObj.Rotation

                        Dim pkoImage As New PromptKeywordOptions("")
                        pkoImage.Message = vbCrLf + FromZRX.LoadRes(314, "Is the placement acceptable? ")
                        pkoImage.AllowArbitraryInput = False
                        pkoImage.AllowNone = False
                        Dim pkk As KeywordCollection = pkoImage.Keywords
                        pkk.Add("Yes", "Yes", FromZRX.LoadRes(315, "Yes"))
                        pkk.Add("No", "No", FromZRX.LoadRes(316, "No"))
                        pkk.Default = "Yes"
                        Dim pkr As PromptResult = ZcDoc.Editor.GetKeywords(pkoImage)
                        YorN = pkr.StringResult

                        ' Any answer but Yes erases the image. Only "No" repeats the loop; an
                        ' empty result ends it, and the check after the loop clears the id.
                        If YorN <> "Yes" Then
                            DeleteBlock(insertedImageID)
                            insertedImageID = Nothing
                        End If

                    End Using

                End Using
            Else
                ' With incomplete parameters, "Yes" only stops the loop; insertedImageID stays as
                ' the caller passed it.
                YorN = "Yes"

            End If

        Loop While YorN = "No"
        If YorN = "" Then
            insertedImageID = Nothing
        End If

        Exit Sub

    End Sub

    ''' <summary>
    ''' Fields not taken on screen are validated first. Screen_image_point counts them and
    ''' Conform_image_point counts those that passed, so equal counts mean every dialog value is
    ''' valid. Only then is the dialog closed, the on-screen values prompted and three values added:
    ''' point in UCS, scale, and rotation in radians. A failed check or a cancelled prompt leaves
    ''' imageParam empty.
    ''' </summary>
    Private Sub GetImageParameters(ByVal ZcEd As Editor, ByRef imageParam As List(Of Object))

        Dim scaleX As Double
        Dim rotation As Double
        'about pt
        Dim ipt As New Point3d(0, 0, 0)
        Dim Screen_image_point As Short = 0
        Dim Conform_image_point As Short = 0

        'Check image's insertion point
        If image_point_onScreen.IsChecked <> True Then
            Screen_image_point += 1

            If Not IsNumeric(x_image_value.Text) Then
                Dim image_X_WarningContent As String = FromZRX.LoadRes(317, "Invalid X-coordinate value.")
                WarningBox(image_X_WarningContent)
            ElseIf Not IsNumeric(y_image_value.Text) Then
                Dim image_Y_WarningContent As String = FromZRX.LoadRes(318, "Invalid Y-coordinate value.")
                WarningBox(image_Y_WarningContent)
            ElseIf Not IsNumeric(z_image_value.Text) Then
                Dim image_Z_WarningContent As String = FromZRX.LoadRes(319, "Invalid Z-coordinate value.")
                WarningBox(image_Z_WarningContent)
            Else
                ipt = New Point3d(x_image_value.Text, y_image_value.Text, z_image_value.Text)
                Conform_image_point += 1
            End If

        End If


        'Check image's scale "="is not numeric  or "=" is null
        If image_scale_onScreen.IsChecked <> True Then

            Screen_image_point += 1

            If Not IsNumeric(x_image_scale_value.Text) Or x_image_scale_value.Text = "" OrElse CDbl(x_image_scale_value.Text) = 0 Then


                Dim block_scale_WarningContent As String = FromZRX.LoadRes(320, "Invalid scale value.")
                WarningBox(block_scale_WarningContent)
            Else
                scaleX = CDbl(x_image_scale_value.Text)
                Conform_image_point += 1
            End If

        End If


        'Check image's rotation angle, "an" can be string and convert in to double
        If image_angle_onScreen.IsChecked <> True Then

            Screen_image_point += 1

            If Not IsNumeric(image_angle_value.Text) Then


                Dim image_angle_WarningContent As String = FromZRX.LoadRes(321, "Invalid rotation value.")
                WarningBox(image_angle_WarningContent)
            Else
                rotation = CDbl(image_angle_value.Text)


                ' Degrees from the dialog become radians, the unit GetAngle returns. Example: 90
                ' becomes 1.5708.
                rotation = Math.PI * rotation / 180.0
                Conform_image_point += 1

            End If

        End If

        If Screen_image_point = Conform_image_point Then


            'Hide dlg when editor get point.
            Me.Close()

            'Display function
            If image_point_onScreen.IsChecked = True Then
                Dim ppo As PromptPointOptions = New PromptPointOptions(vbCrLf + FromZRX.LoadRes(322, "Specify insertion point:"))


                Dim ppr As PromptPointResult = ZcEd.GetPoint(ppo) 'input base point
                If ppr.Status <> PromptStatus.OK Then
                    Exit Sub
                End If
                ipt = ppr.Value
            End If


            If image_scale_onScreen.IsChecked = True Then
                Dim PdoSX As New PromptDoubleOptions(vbCrLf + FromZRX.LoadRes(323, "Specify X scale factor:"))
                PdoSX.DefaultValue = 1
                ' Zero is refused at the prompt.
                PdoSX.AllowZero = False

                Dim pdrSX As PromptDoubleResult = ZcEd.GetDouble(PdoSX)
                If pdrSX.Status <> PromptStatus.OK Then
                    Exit Sub
                End If
                scaleX = pdrSX.Value
            End If

            If image_angle_onScreen.IsChecked = True Then
                Dim PaoRot As PromptAngleOptions = New PromptAngleOptions(vbCrLf + FromZRX.LoadRes(324, "Rotation angle for image:"))

                PaoRot.DefaultValue = 0
                Dim pdrRot As PromptDoubleResult = ZcEd.GetAngle(PaoRot)
                If pdrRot.Status <> PromptStatus.OK Then
                    Exit Sub
                End If
                rotation = pdrRot.Value
            End If

            imageParam.Add(ipt)
            imageParam.Add(scaleX)
            imageParam.Add(rotation)
        End If

        Exit Sub
    End Sub

    Private Sub OkMainXrefFunc()

        'Load the Xref
        Dim WarningContent_InvalidBlockName As String
        If xref_name_value.SelectedIndex = -1 Then
            WarningContent_InvalidBlockName = FromZRX.LoadRes(325, "Invalid Xref name") + vbCrLf + FromZRX.LoadRes(313, "Only the following characters are valid:") + vbCrLf + "A-Z" + vbCrLf + "0-9" + vbCrLf + "$_-"
            Call WarningBox(WarningContent_InvalidBlockName)
            Exit Sub
        End If

        Dim XrefName As String = xref_name_value.SelectedItem.XrefName

        Dim ZcDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim ZcCurDb As Database = ZcDoc.Database

        'Judge there is no the same name of block in current documents
        Dim caseType As Short = CaseCondition(XrefName, ZcDoc, ZcCurDb, tempXrefPath)

        'Define the variable of the Xref ID
        Dim InsertedXrefID As ObjectId
        InsertedXrefID = Nothing

        ' tempXrefPath is non-empty once any Browse happened in this dialog, so the case depends
        ' on that, not on which list item is selected. Case 1 asks whether to redefine; Cancel
        ' leaves the id Nothing, and nothing is placed.
        If caseType = 1 Then
            Dim flg As Windows.Forms.DialogResult = ReDefineOrNot(XrefName)
            If flg = Windows.Forms.DialogResult.Yes Then
                InsertedXrefID = DefineDWGXref(XrefName)
            ElseIf flg = Windows.Forms.DialogResult.No Then
                InsertedXrefID = GetExistedEntID(XrefName)
            End If

        ElseIf caseType = 2 Then
            InsertedXrefID = DefineDWGXref(XrefName)
        ElseIf caseType = 3 Then
            InsertedXrefID = GetExistedEntID(XrefName)
        Else
            ZcDoc.Editor.WriteMessage(FromZRX.LoadRes(326, "Error!"))
            Exit Sub

        End If


        'Caculate the difference angle value between ACad and Zcad  
        Dim mtx As Matrix3d = ChangeUCS_Module.getUCSTransform(CStr(xref_name_value.SelectedItem.Fullname))
        Dim InsertedEntID As ObjectId
        InsertedEntID = Nothing
        ' The matrix from getUCSTransform for the selected file goes to the placement jig.
        If InsertedXrefID <> Nothing Then
            'Insert the entity model point in to the drawing
            Call InsertXrefToDocument(InsertedEntID, InsertedXrefID, mtx)

        End If


        If InsertedEntID <> Nothing Then

            ComOpara(ZcDoc, InsertedEntID)
        End If

    End Sub

    ''' <summary>
    ''' Opens for write and commits only to set the highlight through the COM object; nothing else
    ''' is changed here.
    ''' </summary>
    Private Sub HighLightBoundary(ByVal id As ObjectId)
        Dim ZcDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = ZcDoc.Database

        ' Start a transaction
        Using acLckDbDoc As DocLock = ZcDoc.LockDocument()
            Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()
                '  Open the entity for write
                Dim acEnt As Entity = acTrans.GetObject(id, OpenMode.ForWrite)
                acEnt.ZcadObject.highlight(True)
                ' Save the new object to the database
                acTrans.Commit()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Update the User Coordinate System to the original one from transMtx
    ''' </summary>
    ''' <param name="ZcDoc">The current document of ZwCAD</param>
    ''' <remarks></remarks>
    ''' <history>
    ''' 2009/08/05 Created
    ''' 2009/09/30 Modify introduction
    ''' 2010/10/08 Fix The rotation angle is not correct while entities are in WCS drawing.
    ''' 2011/03/14 Modify according to the spec
    ''' </history>

    Private Sub ComOpara(ByVal ZcDoc As Document, ByVal InsertedEntID As ObjectId)

        ' The UCS is set through RotateUCS with the item's rotation before the window is drawn and
        ' the boundaries are picked. It is reset to World after the window step and again after
        ' each boundary.
        ChangeUCS_Module.RotateUCS(entRotationAng)

        Dim PurpleId As ObjectId
        PurpleId = Nothing
        Dim purpl As Point3d() = DrawPurpleObject(PurpleId)
        ' DrawPurpleObject returns world corners, but ChangePurpleSizes compares picks in UCS
        ' terms. So both corners are converted by the inverse UCS first and back to world once the
        ' window is settled.
        Dim downPt As Point3d = purpl(0).TransformBy(ZcDoc.Editor.CurrentUserCoordinateSystem.Inverse())
        Dim upPt As Point3d = purpl(1).TransformBy(ZcDoc.Editor.CurrentUserCoordinateSystem.Inverse())

        Dim cancelFlg As Boolean = False

        ChangePurpleSizes(downPt, upPt, cancelFlg, PurpleId)

        'Get the original next axis
        downPt = downPt.TransformBy(ZcDoc.Editor.CurrentUserCoordinateSystem)
        upPt = upPt.TransformBy(ZcDoc.Editor.CurrentUserCoordinateSystem)


        'Set the World Coordinate  System
        ZcDoc.Editor.CurrentUserCoordinateSystem = Matrix3d.Identity


        ' The magenta window is erased before the cancel check, so it never stays in the drawing,
        ' however the window step ended.
        DeleteLastObject(PurpleId)


        ' Esc during the window step erases the inserted item and ends the command.
        If cancelFlg Then
            'Deletion of all entities that remain
            If InsertedEntID <> Nothing Then
                DeleteBlock(InsertedEntID)
            End If
            Exit Sub
        End If


        ' The template item is hidden, not erased. It is positioned and arrayed for every boundary
        ' and erased only after the loop.
        If InsertedEntID <> Nothing Then
            HideBlock(InsertedEntID)
        End If


        'Get the boundary points for all hatchs separately
        Dim ZcHatchBounds As New List(Of ObjectId)
        ' Extents are kept per boundary id, so each boundary's array is sized from its own
        ' extents.
        Dim ExtentDic As New Dictionary(Of ObjectId, Extents3d)

        Dim boundaryResult As Object
        Dim boundaryExtent As Extents3d
        ' BoundaryObject returns an ObjectId for each picked boundary and something else to end
        ' the loop. The run goes on only if at least one boundary was collected and the ending
        ' result is a PromptPointResult whose status is not Cancel.
        Do
            boundaryResult = BoundaryObject_Module.BoundaryObject(entRotationAng, boundaryExtent)
            If boundaryResult Is Nothing OrElse Not TypeOf boundaryResult Is ObjectId Then
                Exit Do
            End If
            ZcHatchBounds.Add(CType(boundaryResult, ObjectId))
            ExtentDic.Add(CType(boundaryResult, ObjectId), boundaryExtent)
            For Each singlehatchBoundary As ObjectId In ZcHatchBounds
                Call HighLightBoundary(singlehatchBoundary)
            Next
        Loop

        Dim boundaryPointResult As PromptPointResult = TryCast(boundaryResult, PromptPointResult)
        If ZcHatchBounds.Count = 0 OrElse boundaryPointResult Is Nothing OrElse boundaryPointResult.Status = PromptStatus.Cancel Then
            ' The hidden item is erased, so it does not stay in the drawing.
            DeleteBlock(InsertedEntID)
            Exit Sub
        End If

        ' The base point is read once, before any boundary is processed. Each pass puts the
        ' template back there, so every boundary starts from the same position.
        Dim newBasePt As Point3d = GetBlockPos(InsertedEntID)

        'Create a collection of object ID
        Dim entColl As New ObjectIdCollection

        'Start of processing cycle hatchs
        For Each hatchBoundaryID As ObjectId In ZcHatchBounds


            'Set Basepoint is the value of insertBlkPnt
            SetBlockPos(InsertedEntID, newBasePt)

            'Set the current user coordinate system is the system before ComOpara
            ChangeUCS_Module.RotateUCS(entRotationAng)

            'Get pline ID and pline Object
            Dim newBoundPlineID As ObjectId = Nothing
            Dim plEntPts As New Point3dCollection
            ' For a polyline with arcs this erases the original boundary and returns a
            ' straight-segment copy. plEntPts receives the vertices either way.
            GetNewBoundID(hatchBoundaryID, plEntPts, newBoundPlineID)

            'Move and array the block for filling hatch object
            If Not MoveAndArrayObject(downPt, upPt, ZcDoc, InsertedEntID, ExtentDic(hatchBoundaryID)) Then

                'Delete the boundaryPoints to make sure there is no entity remain from this stage to the next stage
                DeleteLastObject(newBoundPlineID)
                DeleteBlock(InsertedEntID)
                Exit Sub

            End If

            'Intersect the array of objects within it
            Dim hatchClipObjs As New ObjectIdCollection
            ' An empty result ends the whole command, not just this boundary. Later boundaries are
            ' then not filled and no group is made.
            hatchClipObjs = FilterObject_Module.FilterObject(newBoundPlineID, plEntPts, tabFlag)

            If hatchClipObjs.Count = 0 Then
                DeleteBlock(InsertedEntID)
                Exit Sub
            End If


            'Delete existing objects in the boundary that contained the other overlap insert objects
            DeleteArrayBlock_Module.DeleteArrayBlock(hatchClipObjs)

            XclipObject_Module.XclipObject(hatchClipObjs, newBoundPlineID, plEntPts, tabFlag)


            ' Only the copies clipped for this boundary are added, so the final group holds the
            ' results of every boundary processed.
            For Each resultEntID As ObjectId In hatchClipObjs
                entColl.Add(resultEntID)
            Next

            'Set the current user coordinate system is the World Coordinate un System
            ZcDoc.Editor.CurrentUserCoordinateSystem = Matrix3d.Identity

            'Start the next cycle of hatch boundary

        Next


        'Delete the model point
        DeleteBlock(InsertedEntID)


        'Create the entity colletion as a group
        If entColl <> Nothing Then
            'All entity Create a group
            GroupObject_Module.GroupObject(entColl)
        End If
    End Sub

    Private Sub OkMainBlockFunc()

        'Add Object to Drawing
        Dim WarningContent_InvalidBlockName As String
        If block_name_value.SelectedIndex = -1 Then
            WarningContent_InvalidBlockName = FromZRX.LoadRes(327, "Invalid block name") + vbCrLf + FromZRX.LoadRes(313, "Only the following characters are valid:") + vbCrLf + "A-Z" + vbCrLf + "0-9" + vbCrLf + "$_-"
            Call WarningBox(WarningContent_InvalidBlockName)
            Exit Sub
        End If

        ' Get temporary value
        Dim InsertedBlockID As ObjectId
        InsertedBlockID = Nothing
        'There is no need to load block ,if the block is original
        Dim blockName As String
        blockName = block_name_value.SelectedItem.BlockName

        'Define BlockPath as tempBlockPath
        Dim BlockPath As String
        ' The path label is empty unless the selected name is the last browsed one. An empty path
        ' gives case 3, and the definition already in the drawing is used.
        BlockPath = block_path_string.Content

        Dim ZcDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim ZcCurDb As Database = ZcDoc.Database

        'Judge there is no the same name of block in current documents
        Dim caseType As Short = CaseCondition(blockName, ZcDoc, ZcCurDb, BlockPath)
        Dim InsertedEntID As ObjectId
        InsertedEntID = Nothing
        'Define the variable of the model point ID

        If caseType = 1 Then
            'Re-define or insert existed block
            Dim flg As Windows.Forms.DialogResult = ReDefineOrNot(blockName)
            If flg = Windows.Forms.DialogResult.Yes Then
                InsertedEntID = DefineDWGBlock(BlockPath, blockName)
            ElseIf flg = Windows.Forms.DialogResult.No Then
                InsertedEntID = GetExistedEntID(blockName)
            End If
        ElseIf caseType = 2 Then
            'Define model point block
            InsertedEntID = DefineDWGBlock(BlockPath, blockName)

        ElseIf caseType = 3 Then

            InsertedEntID = GetExistedEntID(blockName)

        Else
            ZcDoc.Editor.WriteMessage(FromZRX.LoadRes(326, "Error!"))
            Exit Sub
        End If

        ' A Cancel from ReDefineOrNot leaves InsertedEntID Nothing, so no reference is created.
        If InsertedEntID <> Nothing Then
            InsertedBlockID = InsertBlockToDocument(InsertedEntID)

        End If


        If InsertedBlockID <> Nothing Then

            ComOpara(ZcDoc, InsertedBlockID)

        End If
    End Sub

    ''' <summary>
    ''' Select re-define or insert existed block
    ''' </summary>
    ''' <param name="EntName">entity name</param>
    ''' <returns>
    ''' vbYes  Re-define
    ''' vbNo   insert existed block
    ''' </returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 2009/05/14 	Created
    ''' 2011/04/12 add icon on message box
    ''' </history>
    Private Function ReDefineOrNot(ByVal EntName)

        Dim InquiryContent As String = EntName & " " & FromZRX.LoadRes(328, "is already defined.") & vbCrLf & FromZRX.LoadRes(329, "Do you want to re-define it?")
        Dim boxType As MessageBoxButtons
        boxType = MessageBoxButtons.YesNoCancel

        ' The WPF MessageBox is given a Windows Forms button enum. YesNoCancel is 3 in both enums,
        ' and the WPF results Yes, No and Cancel (6, 7, 2) equal the DialogResult values, so the
        ' CType keeps the answer. Cancel matches neither branch in the callers, so nothing is
        ' placed.
        Return CType(MessageBox.Show(Me, InquiryContent, "ZWCAD", boxType), Windows.Forms.DialogResult)

    End Function
    ''' <summary>
    ''' Judge there is no the same name of block in current documents
    ''' </summary>
    ''' <param name="EntName">entity name</param>
    ''' <param name="ZcDoc">current document</param>
    ''' <param name="ZcCurDb">current database</param>
    ''' <param name="EntPath">entity path</param>
    ''' <returns>three cases
    ''' case 1:insert has been in the dwg ,and must be redefined or not
    ''' case 2:insert has no name in the dwg,and must be defined
    ''' case 3:selected by userself
    ''' </returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	2009/04/28 	Created
    ''' 	2009/05/14 Add the case who is xref
    ''' 	2011/03/14 Modify according to the spec
    ''' </history>
    Private Function CaseCondition(ByVal EntName As String, ByVal ZcDoc As Document, ByVal ZcCurDb As Database, ByVal EntPath As String)

        ' Lock down the current document to prevent modification from other thread then transaction is started:
        Using docLock As DocLock = ZcDoc.LockDocument()
            Using Trans As Transaction = ZcCurDb.TransactionManager.StartTransaction()
                Dim acBlkTbl As BlockTable = Trans.GetObject(ZcCurDb.BlockTableId, acDbServ.OpenMode.ForRead)

                ' The block table also lists xref names, so case 1 is also returned when an xref
                ' of that name exists. The read-only transaction is disposed without a commit when
                ' the Return leaves the Using.
                If EntPath <> "" Then

                    If acBlkTbl.Has(EntName) Then
                        Return 1 ' the arcHatch has been in the CurrentDocument
                    Else
                        Return 2 'the arcHatch has not been in the CurrentDocument
                    End If
                Else
                    Return 3 'Selected by the user
                End If
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Move the modelling point and Arraying for filling the Xref object purple window
    ''' </summary>
    ''' <param name="PurpleMin">The minimum XYZ point of Purple window</param>
    ''' <param name="PurpleMax">The maximun XYZ point of Purple window</param>
    ''' <param name="ZcDoc">The current document of ZwCAD</param>
    ''' <param name="InsertedBlockID">The model point ID</param>
    ''' <param name="HatchBoundExts">The extents of hatch boundary polyLine</param>
    ''' <remarks></remarks>
    ''' <history>
    ''' 2009/08/05 Created
    ''' 2009/09/30 Modify introduction
    ''' 
    ''' </history>
    Private Function MoveAndArrayObject(ByVal PurpleMin As Point3d, ByVal PurpleMax As Point3d, ByVal ZcDoc As Document, ByVal InsertedBlockID As ObjectId, ByVal HatchBoundExts As Extents3d) As Boolean

        Dim bbWidth, bbHeight As Double
        ' customiseBlockBounds keeps its default value until a window is accepted in
        ' ChangePurpleSizes. Until then the tile size comes from the item's unrotated extents.
        ' Only the X and Y spans are used; Z is dropped.
        If customiseBlockBounds <> Nothing Then
            'Calculate model point extent that no purple window has been delete 
            Dim newCPMin As New Point3d(customiseBlockBounds.MinPoint.X, customiseBlockBounds.MinPoint.Y, 0)
            Dim newCPMax As New Point3d(customiseBlockBounds.MaxPoint.X, customiseBlockBounds.MaxPoint.Y, 0)

            'Calculate the rectang to array the model point
            bbWidth = newCPMax.X - newCPMin.X
            bbHeight = newCPMax.Y - newCPMin.Y
        Else
            'Calculate model point extent that no purple window has been delete 
            Dim newCPMin As New Point3d(entOrgBounds.MinPoint.X, entOrgBounds.MinPoint.Y, 0)
            Dim newCPMax As New Point3d(entOrgBounds.MaxPoint.X, entOrgBounds.MaxPoint.Y, 0)

            'Calculate the rectang to array the model point
            bbWidth = newCPMax.X - newCPMin.X
            bbHeight = newCPMax.Y - newCPMin.Y
        End If

        'Calculate boundary's extent after cliping by purple window
        Dim hbMin As New Point3d(HatchBoundExts.MaxPoint.X, HatchBoundExts.MaxPoint.Y, HatchBoundExts.MaxPoint.Z)
        Dim hbMax As New Point3d(HatchBoundExts.MinPoint.X, HatchBoundExts.MinPoint.Y, HatchBoundExts.MinPoint.Z)
        Dim hbWidth As Double = hbMin.X - hbMax.X
        Dim hbHeight As Double = hbMin.Y - hbMax.Y
        'Calculate the number of rows and columns of Arraying the modelling point's block 
        Dim Rows As Integer = CInt(hbHeight / bbHeight + 2)
        Dim Columns As Integer = CInt(hbWidth / bbWidth + 2)


        'Check the number is  res 320
        If Rows * Columns > 320 Then
            ZcDoc.Editor.WriteMessage(FromZRX.LoadRes(330, "hatch object is very small in relation to the boundary data.") + vbCrLf +
            FromZRX.LoadRes(331, "The operation may take a while to complete."))

            Dim pkoARR As New PromptKeywordOptions("")
            pkoARR.Message = vbCrLf + FromZRX.LoadRes(332, "Are you sure you want to do this?")
            pkoARR.Keywords.Add("Yes", "Yes", FromZRX.LoadRes(315, "Yes"))
            pkoARR.Keywords.Add("No", "No", FromZRX.LoadRes(316, "No"))
            pkoARR.Keywords.Default = "Yes"
            pkoARR.AllowNone = True
            Dim rsr As PromptResult = ZcDoc.Editor.GetKeywords(pkoARR)

            If rsr.StringResult = "Yes" Then
                'MoveObject
                MoveObject_Module.MoveObject(InsertedBlockID, hbMax, PurpleMin, PurpleMax, bbWidth, bbHeight, entRotationAng)

                'Set the World Coordinate  System
                ZcDoc.Editor.CurrentUserCoordinateSystem = Matrix3d.Identity
                ' Target the block to filling the Xref
                ArrayObject_Module.ArrayObject(entRotationAng, InsertedBlockID, bbWidth, bbHeight, Rows, Columns)
            Else
                Return False
            End If
        Else 'Rows * Columns<=320

            'MoveObject
            MoveObject_Module.MoveObject(InsertedBlockID, hbMax, PurpleMin, PurpleMax, bbWidth, bbHeight, entRotationAng)

            'Set the World Coordinate  System
            ZcDoc.Editor.CurrentUserCoordinateSystem = Matrix3d.Identity
            ' Target the block to filling the Xref
            ArrayObject_Module.ArrayObject(entRotationAng, InsertedBlockID, bbWidth, bbHeight, Rows, Columns)
        End If

        Return True

    End Function
    ''' <summary>
    ''' Refresh the boundary for arrayed block and clipped entity
    ''' </summary>
    ''' <param name="HatchBoundPlineID">The hatch boundary polyline</param>
    ''' <param name="plEntPts">The boundary points of boundary polyline</param>
    ''' <param name="NewBoundPlineID">The new boundary polyline</param>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	2009/08/05 	Created
    ''' 	2009/09/30 	Modify introduction
    ''' History
    ''' 2011/04/20 Query select use cross window or not, do not select entity inside
    ''' </history>
    Private Sub GetNewBoundID(ByVal HatchBoundPlineID As ObjectId, ByRef plEntPts As Point3dCollection, ByRef NewBoundPlineID As ObjectId)

        Dim ZcDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim ZcCurDb As Database = ZcDoc.Database

        ' Lock down the current document: 
        Using docLock As DocLock = ZcDoc.LockDocument()

            Using acTrans As Transaction = ZcCurDb.TransactionManager.StartTransaction()

                ' The boundary must be a Polyline. It is opened for write because the second
                ' branch erases it.
                Dim boundaryPLine As Polyline = acTrans.GetObject(HatchBoundPlineID, OpenMode.ForWrite)

                ' A polyline with only straight segments is used as is: its vertices are copied
                ' and it stays the clip boundary. Otherwise GetBoundPts turns it into points, and
                ' the original is erased and replaced by a closed red (color 1) polyline with
                ' straight segments only.
                If boundaryPLine.IsOnlyLines = True Then

                    Dim i As Integer
                    Dim pt_old As Point3d
                    For i = 0 To boundaryPLine.NumberOfVertices - 1
                        pt_old = boundaryPLine.GetPoint3dAt(i)
                        plEntPts.Add(pt_old)
                    Next

                    NewBoundPlineID = HatchBoundPlineID

                Else

                    plEntPts = GetBoundPts_Module.GetBoundPts(boundaryPLine)

                    'Erase the real boundaryPLine 
                    boundaryPLine.Erase()

                    'Open modelSpace 
                    Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject(HostApplicationServices.WorkingDatabase.CurrentSpaceId, acDbServ.OpenMode.ForWrite)

                    'Open a Polyline entity 
                    Dim pLine As New Polyline

                    Dim i As Integer = 0
                    For Each vertextpt In plEntPts
                        Dim vertextPoint3d = CType(vertextpt, Point3d)
                        ' Only X and Y of each point are kept; a new polyline has elevation 0
                        ' whatever the source Z was.
                        pLine.AddVertexAt(i, New Point2d(vertextPoint3d.X, vertextPoint3d.Y), 0, 0, 0)
                        i = i + 1
                    Next
                    pLine.Closed = True

                    pLine.ColorIndex = 1

                    NewBoundPlineID = acBlkTblRec.AppendEntity(pLine)

                    acTrans.AddNewlyCreatedDBObject(pLine, True)

                End If

                'Save the new objects to the database 
                acTrans.Commit()

            End Using
        End Using

        Exit Sub
    End Sub

    ''' <summary>
    ''' Set the model point block to Invisible 
    ''' </summary>
    ''' <param name="InsertedBlockID">The Model point objectID</param>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	2009/08/06 	Created
    ''' 	2009/09/30 	Modify introduction
    ''' 	
    ''' </history>
    Private Sub HideBlock(ByVal InsertedBlockID As ObjectId)

        Dim ZcDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim ZcCurDb As Database = ZcDoc.Database

        ' Lock down the current document: 
        Using docLock As DocLock = ZcDoc.LockDocument()

            ' Start a transaction
            Using acTrans As Transaction = ZcCurDb.TransactionManager.StartTransaction()

                ' Firstly we get the object which bound by variant objectId
                Dim insertedEnt As Entity = acTrans.GetObject(InsertedBlockID, OpenMode.ForWrite)
                ' The entity stays in the database, so its id remains usable for positioning and
                ' arraying.
                insertedEnt.Visible = False

                'Save the new objects to the database 
                acTrans.Commit()

            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Get the block base point 
    ''' </summary>
    ''' <param name="InsertedBlockID">Model point Object ID</param>
    ''' <returns>The object Position</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 2011/08/04 Created
    ''' </history>
    Private Function GetBlockPos(ByVal InsertedBlockID As ObjectId) As Point3d

        Dim ZcDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = ZcDoc.Database

        ' Lock down the current document: 
        Using acLckDbDoc As DocLock = ZcDoc.LockDocument()

            ' Start a transaction
            Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()

                ' Firstly we get the object which bound by variant objectId
                Dim insertedEnt As Entity = acTrans.GetObject(InsertedBlockID, OpenMode.ForRead)


                ' A raster image has no insertion position, so the minimum corner of its geometric
                ' extents serves as its base point. SetBlockPos uses the same rule, so the pair
                ' round-trips.
                If TypeOf insertedEnt Is BlockReference Then
                    Return CType(insertedEnt, BlockReference).Position
                Else
                    Return CType(insertedEnt, RasterImage).GeometricExtents.MinPoint
                End If

            End Using
        End Using

    End Function

    ''' <summary>
    ''' Set the Block Basepoint is curpnt
    ''' </summary>
    ''' <param name="InsertedBlockID">Model point Object ID</param>
    ''' <param name="pos">The pos is origin entity base point </param>
    ''' <remarks></remarks>
    ''' <history>
    ''' 2011/08/04 Created
    ''' </history>
    Private Sub SetBlockPos(ByVal InsertedBlockID As ObjectId, pos As Point3d)

        Dim ZcDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = ZcDoc.Database

        ' Lock down the current document: 
        Using acLckDbDoc As DocLock = ZcDoc.LockDocument()

            ' Start a transaction
            Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()

                ' Firstly we get the object which bound by variant objectId
                Dim insertedEnt As Entity = acTrans.GetObject(InsertedBlockID, OpenMode.ForWrite)


                If TypeOf insertedEnt Is BlockReference Then
                    CType(insertedEnt, BlockReference).Position = pos
                Else
                    Dim mRasterImage = CType(insertedEnt, RasterImage)
                    ' Example: an extents minimum at (5, 5) and pos at (0, 0) give a displacement
                    ' of (-5, -5).
                    mRasterImage.TransformBy(Matrix3d.Displacement(pos - mRasterImage.GeometricExtents.MinPoint))
                End If


                ' Save the new object to the database
                acTrans.Commit()

            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Delete the model point entity in the current document
    ''' </summary>
    ''' <param name="InsertedBlockID">The model point ID</param>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	2009/05/04 	Created
    ''' 	2009/09/23 	Modified the historyS
    ''' 	2010/02/03 	Fix the bug that doesn't recorder the history
    ''' 	2011/11/29 Modify 
    ''' </history>
    Private Sub DeleteBlock(ByVal InsertedBlockID As ObjectId)

        Dim ZcDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim ZcCurDb As Database = ZcDoc.Database

        ' Lock down the current document to prevent modification from 
        ' other thread then transaction is started:
        Using docLock As DocLock = ZcDoc.LockDocument()
            ' Start the transaction
            Using Trans As Transaction = ZcCurDb.TransactionManager.StartTransaction()

                ' Firstly we get the object which bound by variant objectId
                Dim insertedEnt As Entity = Trans.GetObject(InsertedBlockID, OpenMode.ForWrite)

                ' Delete the current objects
                insertedEnt.Erase()

                Trans.Commit()

            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Deleete object
    ''' </summary>
    ''' <param name="id">object ID</param>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	2014/04/28 	Created
    ''' </history>
    Public Sub DeleteLastObject(ByVal id As ObjectId)
        ' IsValid is False for a default id, so an id that was never assigned is skipped.
        If id.IsValid Then
            Dim ZcDoc As Document = Application.DocumentManager.MdiActiveDocument
            Dim acCurDb As Database = ZcDoc.Database
            ' Lock down the current document: 
            Using acLckDbDoc As DocLock = ZcDoc.LockDocument()
                ' Start a transaction
                Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()
                    If id.IsValid Then
                        Dim ent As Entity = acTrans.GetObject(id, OpenMode.ForWrite)
                        ent.Erase()
                        acTrans.Commit()
                    End If
                End Using
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Let the user redefine the magenta window around the entity
    ''' </summary>
    ''' <param name="PurpleMin">The minimum XYZ point of Purple window</param>
    ''' <param name="PurpleMax">The maximun XYZ point of Purple window</param>
    ''' <remarks></remarks>
    ''' <history>
    ''' 2009/08/05 Created
    ''' 2009/09/30 Modify introduction
    ''' 2010/12/02 Jig the user specified rectangle and shift the object center to this point if click No 
    ''' 2011/04/12 Add 'return color to red' when changed color to magenta in this fuction 
    ''' </history>
    Public Sub ChangePurpleSizes(ByRef PurpleMin As Point3d, ByRef PurpleMax As Point3d, ByRef exitFlag As Boolean, ByRef PurpleId As ObjectId)

        Dim ZcDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim flag As Boolean = False
        Dim OriginMin As Point3d = PurpleMin
        Dim OriginMax As Point3d = PurpleMax
        Dim p1, p2 As Point3d

        ' Loops until Enter. Each accepted window replaces the previous magenta polyline, so the
        ' user can redraw it any number of times. An invalid window only prints a message and asks
        ' again. Esc at either corner sets exitFlag and leaves PurpleMin and PurpleMax as they
        ' were.
        Do
            Dim ptPP As New PromptPointOptions("")

            ptPP.Message = vbCrLf + FromZRX.LoadRes(333, "Specify the first corner <magenta rectang>: ")
            ptPP.AllowNone = True
            Dim ptrs As PromptPointResult = ZcDoc.Editor.GetPoint(ptPP)

            If ptrs.Status = PromptStatus.Cancel Then
                exitFlag = True
                Exit Sub
            End If


            If ptrs.Status = PromptStatus.OK Then
                exitFlag = False
                p1 = ptrs.Value
                ZcDoc.Editor.WriteMessage(" " + FromZRX.LoadRes(334, "Other corner:") + vbCrLf)

                Dim UCSGetCornerHelper As UCSGetCornerHelper = New UCSGetCornerHelper(p1)
                Dim rs As PromptResult = ZcDoc.Editor.Drag(UCSGetCornerHelper)

                If rs.Status = PromptStatus.Cancel Then
                    exitFlag = True
                    Exit Sub
                End If

                If rs.Status = PromptStatus.OK Then
                    ' _curPt is transformed by the inverse UCS so p2 is in the same UCS terms as
                    ' p1 and as the corners passed in by ComOpara.
                    p2 = UCSGetCornerHelper._curPt.TransformBy(Application.DocumentManager.MdiActiveDocument.Editor.CurrentUserCoordinateSystem.Inverse())
                End If

                'Script create the legal window 
                Dim origPt1 As New Point3d(Math.Min(p1.X, p2.X), Math.Min(p1.Y, p2.Y), Math.Min(p1.Z, p2.Z))
                Dim origPt2 As New Point3d(Math.Max(p1.X, p2.X), Math.Max(p1.Y, p2.Y), Math.Max(p1.Z, p2.Z))

                'Check up the window whether valid 
                Dim newWinXmin As Double = Math.Min(origPt1.X, OriginMin.X)
                Dim newWinYmin As Double = Math.Min(origPt1.Y, OriginMin.Y)

                Dim newWinXmax As Double = Math.Max(origPt2.X, OriginMax.X)
                Dim newWinYmax As Double = Math.Max(origPt2.Y, OriginMax.Y)

                Dim xSameMin As Boolean = False
                Dim ySameMin As Boolean = False
                ' A pick is accepted only when its window contains the original one in X and Y.
                ' The combined minimum must equal the picked minimum, and the combined maximum the
                ' picked maximum. Example: original (0,0)-(10,10); picks (-1,-1) and (12,11) pass,
                ' picks (1,-1) and (12,11) fail. Z is not checked.
                If newWinXmin = origPt1.X And newWinYmin = origPt1.Y Then
                    xSameMin = True
                End If

                If newWinXmax = origPt2.X And newWinYmax = origPt2.Y Then
                    ySameMin = True
                End If
                If xSameMin And ySameMin Then

                    'Draw purple object
                    DeleteLastObject(PurpleId)
                    Dim acCurDb As Database = ZcDoc.Database
                    Dim p3 As New Point3d(p2.X, p1.Y, 0)
                    Dim p4 As New Point3d(p1.X, p2.Y, 0)

                    ' p3 and p4 are the other two rectangle corners in UCS, set to Z 0. All four
                    ' corners are moved to world coordinates before their X and Y become vertices.
                    Dim pMin As Point3d = p1.TransformBy(ZcDoc.Editor.CurrentUserCoordinateSystem)
                    Dim p3W As Point3d = p3.TransformBy(ZcDoc.Editor.CurrentUserCoordinateSystem)
                    Dim pMax As Point3d = p2.TransformBy(ZcDoc.Editor.CurrentUserCoordinateSystem)
                    Dim p4W As Point3d = p4.TransformBy(ZcDoc.Editor.CurrentUserCoordinateSystem)

                    ' Lock the document
                    Using acLckDbDoc As DocLock = ZcDoc.LockDocument()
                        ' Start the transaction for draw purple
                        Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()

                            'Open ModelSpace to draw magenta window
                            Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject(HostApplicationServices.WorkingDatabase.CurrentSpaceId, acDbServ.OpenMode.ForWrite)

                            ' Create a polyline
                            Dim pLine As New Polyline()
                            pLine.SetDatabaseDefaults()

                            PurpleId = acBlkTblRec.AppendEntity(pLine)
                            acTrans.AddNewlyCreatedDBObject(pLine, True)
                            pLine.AddVertexAt(0, New Point2d(pMin.X, pMin.Y), 0, 0, 0)
                            pLine.AddVertexAt(1, New Point2d(p3W.X, p3W.Y), 0, 0, 0)

                            pLine.AddVertexAt(2, New Point2d(pMax.X, pMax.Y), 0, 0, 0)
                            pLine.AddVertexAt(3, New Point2d(p4W.X, p4W.Y), 0, 0, 0)
                            pLine.Closed = True
                            pLine.ColorIndex = 6

                            ' customiseBlockBounds and the returned corners hold UCS values, while
                            ' the polyline itself is drawn with the world-transformed corners.
                            Dim extMaxMin As New Extents3d(origPt1, origPt2)
                            PurpleMin = extMaxMin.MinPoint
                            PurpleMax = extMaxMin.MaxPoint

                            customiseBlockBounds = extMaxMin
                            ' Save the new objects to the database
                            acTrans.Commit()

                        End Using
                    End Using
                Else

                    flag = False
                    ZcDoc.Editor.WriteMessage(vbCrLf + FromZRX.LoadRes(335, "*Invalid* Window must fully contain the block.") + vbCrLf)
                End If


            ElseIf ptrs.Status = PromptStatus.None Then
                exitFlag = False
                flag = True
            End If
        Loop While (Not flag)
        Exit Sub
    End Sub
    ''' <summary>
    ''' draw purple object
    ''' </summary>
    ''' <param name="PurpleId">purple object id</param>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	2014/03/08 	Created
    ''' </history>
    Public Function DrawPurpleObject(ByRef PurpleId As ObjectId)
        'Script create the original window 
        Dim p1 As New Point3d(entOrgBounds.MinPoint.X, entOrgBounds.MinPoint.Y, entOrgBounds.MinPoint.Z)
        Dim p2 As New Point3d(entOrgBounds.MaxPoint.X, entOrgBounds.MaxPoint.Y, entOrgBounds.MaxPoint.Z)

        ' p3 and p4 complete the rectangle; they get Z 0, while p1 and p2 keep the extents' Z.
        Dim p3 As New Point3d(p2.X, p1.Y, 0)
        Dim p4 As New Point3d(p1.X, p2.Y, 0)

        ' entOrgBounds holds unrotated extents, captured before the rotation was set. So all four
        ' corners are rotated about InsertPoint by entRotationAng to frame the item as placed.
        ' Example: at 90 degrees, a corner 10 units right of InsertPoint ends up 10 units above
        ' it.
        Dim p1R As Point3d = p1.TransformBy(Matrix3d.Rotation(entRotationAng, Vector3d.ZAxis, InsertPoint))
        Dim p3R As Point3d = p3.TransformBy(Matrix3d.Rotation(entRotationAng, Vector3d.ZAxis, InsertPoint))
        Dim p2R As Point3d = p2.TransformBy(Matrix3d.Rotation(entRotationAng, Vector3d.ZAxis, InsertPoint))
        Dim p4R As Point3d = p4.TransformBy(Matrix3d.Rotation(entRotationAng, Vector3d.ZAxis, InsertPoint))
        ' Holds only the rotated first and opposite corners, in world coordinates. ComOpara reads
        ' them as the window's lower and upper points.
        Dim p1p2AtWC(1) As Point3d
        p1p2AtWC(0) = p1R
        p1p2AtWC(1) = p2R

        ' Get the current document and database
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database

        ' Lock the document
        Using acLckDbDoc As DocLock = acDoc.LockDocument()
            ' Start the transaction for draw purple
            Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()

                'Open ModelSpace to draw magenta window
                Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject(HostApplicationServices.WorkingDatabase.CurrentSpaceId, acDbServ.OpenMode.ForWrite)

                ' Create a polyline
                Dim pLine As New Polyline()
                pLine.AddVertexAt(0, New Point2d(p1R.X, p1R.Y), 0, 0, 0)
                pLine.AddVertexAt(1, New Point2d(p3R.X, p3R.Y), 0, 0, 0)
                pLine.AddVertexAt(2, New Point2d(p2R.X, p2R.Y), 0, 0, 0)
                pLine.AddVertexAt(3, New Point2d(p4R.X, p4R.Y), 0, 0, 0)

                pLine.Closed = True
                pLine.ColorIndex = 6

                PurpleId = acBlkTblRec.AppendEntity(pLine)
                acTrans.AddNewlyCreatedDBObject(pLine, True)

                ' Save the new objects to the database
                acTrans.Commit()

            End Using
        End Using
        Return p1p2AtWC

    End Function

    ''' <summary>
    ''' Returns the definition record id, not a reference; the caller creates a new reference to it.
    ''' </summary>
    Private Function GetExistedEntID(ByVal EntName As String)

        Dim ZcDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim ZcCurDb As Database = ZcDoc.Database

        ' Lock down the current document to prevent modification from 
        ' other thread then transaction is started:

        Using docLock As DocLock = ZcDoc.LockDocument()
            Using trans As Transaction = ZcCurDb.TransactionManager.StartTransaction()

                Dim acBlkTbl As BlockTable
                '  Open the block table record for read
                acBlkTbl = trans.GetObject(ZcCurDb.BlockTableId, acDbServ.OpenMode.ForRead)

                Dim acBlkTblRec As BlockTableRecord
                acBlkTblRec = trans.GetObject(acBlkTbl(EntName), acDbServ.OpenMode.ForRead)

                ' Firstly we get the object which bound by variant objectId
                Return acBlkTblRec.Id
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Define the model point block
    ''' </summary>
    ''' <param name="BlockPath">The path of entity</param>
    ''' <param name="BlockName">Block name</param>
    ''' <returns>inserted model point</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	2009/05/07 	Created
    ''' 	2009/09/29 	Add Histories
    ''' 2011/04/12 delete objectsItem If Purple window system variable: Histories in zcad
    ''' 2011/11/29 catch error during data import, transaction have not been abort
    ''' </history>
    Private Function DefineDWGBlock(ByVal BlockPath As String, ByVal BlockName As String)
        Dim ZcDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim ZcCurDb As Database = ZcDoc.Database
        'Insert a Block defined by geometry from a specified path


        Dim file1 As String = BlockPath

        ' The side database is created without a default drawing so ReadDwgFile can fill it; the
        ' second argument marks it as not tied to a document.
        Using dbNew As New Database(False, True)
            dbNew.ReadDwgFile(file1, System.IO.FileShare.Read, True, "")

            ' Lock down the current document to prevent modification from 
            ' other thread then transaction is started:
            Using docLock As DocLock = ZcDoc.LockDocument()
                ' Insert copies the whole side drawing into a definition named BlockName, replacing
                ' one of that name. The side database is disposed when this method is left. An
                ' exception from ReadDwgFile or Insert leaves this method.
                Dim model As ObjectId = ZcCurDb.Insert(BlockName, dbNew, True)
                Return model
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Define the model point block
    ''' </summary>
    ''' <param name="XrefName">The Xref` ID</param>
    ''' <returns>inserted model point</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	Created
    ''' 	2009/10/22 15:37:00 	bug
    ''' 2011/10/19 error 
    ''' </history>
    Private Function DefineDWGXref(ByVal XrefName As String)

        Dim ZcDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim ZcCurDb As Database = ZcDoc.Database

        Dim XrefID As ObjectId
        XrefID = Nothing

        Dim xrefPath As String = ""
        Dim index As Integer = xref_path_value.SelectedIndex
        ' Path type 0 stores the full browsed path, 2 only the file name, 1 a path relative to the
        ' drawing.
        If index = 0 Then
            xrefPath = tempXrefPath

        ElseIf index = 2 Then
            xrefPath = Path.GetFileName(tempXrefPath)

        Else
            Dim cdrawing As String = ZcCurDb.Filename.ToUpper()
            Dim apps As String = Path.Combine(CStr(Application.GetSystemVariable("DWGPREFIX")), CStr(Application.GetSystemVariable("DWGNAME"))).ToUpper()
            ' When the database file name differs from DWGPREFIX plus DWGNAME, compared in upper
            ' case, the user is told to save and the full path is stored instead.
            If cdrawing <> apps Then
                MsgBox(FromZRX.LoadRes(364, "Current drawing must be saved before attacthing an Xref with a relative path. The Xref will be assigned a Full path."), , FromZRX.LoadRes(370, "Super Hatch"))
                xrefPath = tempXrefPath
            Else
                Dim uriOrig As Uri = New Uri(cdrawing)
                Dim uriBlock As Uri = New Uri(tempXrefPath)
                ' MakeRelativeUri yields forward slashes, which become backslashes here. Example:
                ' drawing C:\A\B\MAIN.DWG and xref C:\A\C\X.DWG give ..\C\X.DWG. An xref in the
                ' same folder gives X.DWG, which then gets the .\ prefix.
                xrefPath = uriOrig.MakeRelativeUri(uriBlock).ToString().Replace("/", "\")
                If Not xrefPath.Contains("\") Then
                    xrefPath = ".\" & xrefPath
                End If
            End If

        End If


        Using docLock As DocLock = ZcDoc.LockDocument()
            Try

                ' With neither radio button checked, XrefID stays Null. Any exception from attach
                ' or overlay shows the name-clash message and also returns Null.
                If attachement.IsChecked Then
                    XrefID = ZcCurDb.AttachXref(xrefPath, XrefName)
                ElseIf overlay.IsChecked Then
                    XrefID = ZcCurDb.OverlayXref(xrefPath, XrefName)
                End If

            Catch ex As Exception
                MsgBox(String.Format(FromZRX.LoadRes(369, "Error: {0} is already a standard block in the current drawing."), XrefName), , FromZRX.LoadRes(370, "Super Hatch"))
                Exit Try
            End Try

        End Using
        Return XrefID
    End Function

    ''' <summary>
    ''' Insert the xref entity to current document
    ''' </summary>
    ''' <param name="objID">The original xref entity id</param>
    ''' <param name="mtx">Transfer matrix3d of xref</param>
    ''' <remarks></remarks>
    ''' <history>
    ''' 2011/03/29 Created 
    ''' </history>

    Private Sub InsertXrefToDocument(ByRef InsertedXrefID As ObjectId, ByVal objID As ObjectId, ByVal mtx As Matrix3d)

        ' Same loop as InsertBlockToDocument, for xrefs. InsertedXrefID receives the reference of
        ' the last pass and keeps the caller's value when the parameters are incomplete.
        Dim ZcDoc As Document = Application.DocumentManager.MdiActiveDocument
        Do
            'Move and Arraying the modelling point 
            Dim xrefParam As New List(Of Object)
            Call GetXrefParameters(ZcDoc.Editor, xrefParam, objID, mtx)
            If xrefParam.Count = 5 Then
                ' Added entity to the document
                InsertedXrefID = EntToDoc(ZcDoc, objID, xrefParam, mtx)
            Else
                YorN = "Yes"
            End If
        Loop While YorN = "No"

    End Sub

    ''' <summary>
    ''' Repeats placement while the user answers No at the placement prompt. Returns the reference
    ''' id, or Nothing when input was invalid, cancelled or rejected.
    ''' </summary>
    Private Function InsertBlockToDocument(ByVal objID As ObjectId) As ObjectId

        Dim ZcDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim InsertedBlockID As ObjectId = Nothing

        Do


            'Move and Arraying the modelling point 
            InsertedBlockID = Nothing
            Dim blockParam As New List(Of Object)
            ' With on-screen parameters the dialog closes first so the drawing can take the picks.
            ' With dialog values, GetBlockParameterFromDlg closes it only after every field
            ' passes, so a warning leaves it open.
            If Block_Parameters_value.IsChecked Then
                Me.Close()
                GetBlockParameterFromCom(ZcDoc.Editor, blockParam, objID)
            Else
                GetBlockParameterFromDlg(ZcDoc.Editor, blockParam)
            End If


            ' Fewer than five values means invalid input or a cancelled prompt. YorN is set to
            ' "Yes" only to end the loop, and Nothing is returned.
            If blockParam.Count = 5 Then
                ' Added entity to the document
                InsertedBlockID = EntToDoc(ZcDoc, objID, blockParam, Matrix3d.Identity)
            Else
                YorN = "Yes"
            End If
        Loop While YorN = "No"

        Return InsertedBlockID

    End Function

    ''' <summary>
    ''' Add entity to current document
    ''' </summary>
    ''' <param name="ZcDoc">Current document</param>
    ''' <param name="objID">entity ID</param>
    ''' <param name="entParam">entity's parameters, if insert entity of xref ,entParam's count is 5,scalefactors's member of xref are three</param>
    ''' <param name="mtx">transfer maxtrix3d</param>
    ''' <remarks></remarks>
    ''' <history>
    ''' 2014/02/13 Created
    ''' </history>
    Private Function EntToDoc(ByVal ZcDoc As Document, ByVal objID As ObjectId, ByVal entParam As List(Of Object), ByVal mtx As Matrix3d)
        Dim InsertedEntID As ObjectId
        InsertedEntID = Nothing

        ' Lock down the current document: 
        Using acLckDbDoc As DocLock = ZcDoc.LockDocument()

            ' Start a transaction
            Using acTrans As Transaction = ZcDoc.Database.TransactionManager.StartTransaction()

                'Open the current space to insert Block 
                Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject(HostApplicationServices.WorkingDatabase.CurrentSpaceId, acDbServ.OpenMode.ForWrite)

                'Generate the curposition's base point 
                Dim BasePoint As Point3d = CType(entParam(0), Point3d)
                ' entParam(0) is in UCS coordinates; the reference position is stored in world
                ' coordinates.
                BasePoint = BasePoint.TransformBy(ZcDoc.Editor.CurrentUserCoordinateSystem)

                ' Create a new block reference object to insert Block 
                Dim blkRef As New BlockReference(BasePoint, objID)


                ' entParam layout: 0 insertion point, 1 to 3 X, Y and Z scale, 4 rotation in
                ' radians. The dialog path for blocks stores the scale as text, which CDbl
                ' converts here.
                blkRef.ScaleFactors = New Scale3d(CDbl(entParam(1)), CDbl(entParam(2)), CDbl(entParam(3)))
                ' Bounds are read after scaling but before Rotation is set, so entOrgBounds holds
                ' the unrotated extents that DrawPurpleObject rotates itself.
                entOrgBounds = blkRef.Bounds

                blkRef.Rotation = CDbl(entParam(4))
                InsertedEntID = acBlkTblRec.AppendEntity(blkRef)
                acTrans.AddNewlyCreatedDBObject(blkRef, True)
                ' Committed before the prompt. A rejected or cancelled placement is then erased in
                ' a separate transaction by DeleteBlock.
                acTrans.Commit()

                ' entRotationAng and InsertPoint feed DrawPurpleObject. They are set even when the
                ' placement is later rejected, and the next pass overwrites them.
                entRotationAng = blkRef.Rotation
                InsertPoint = blkRef.Position

                Dim pko As New PromptKeywordOptions("")

                pko.Message = vbCrLf + FromZRX.LoadRes(314, "Is the placement acceptable? ")
                pko.Keywords.Add("Yes", "Yes", FromZRX.LoadRes(315, "Yes"))
                pko.Keywords.Add("No", "No", FromZRX.LoadRes(316, "No"))
                pko.Keywords.Default = "Yes"
                pko.AllowArbitraryInput = False
                pko.AppendKeywordsToMessage = True
                pko.AllowNone = True
                Dim pkresult As PromptResult = ZcDoc.Editor.GetKeywords(pko)

                ' Only an OK status records the keyword. Any other status sets YorN to "Cancel",
                ' erases the reference and ends the caller's loop. "No" erases it and makes the
                ' caller ask for parameters again.
                If pkresult.Status = PromptStatus.OK Then

                    YorN = pkresult.StringResult

                    If YorN = "No" Then
                        DeleteBlock(InsertedEntID)
                        InsertedEntID = Nothing
                    End If

                Else
                    YorN = "Cancel"
                    DeleteBlock(InsertedEntID)
                    InsertedEntID = Nothing
                    Return InsertedEntID

                End If
            End Using

        End Using

        Return InsertedEntID

    End Function
    ''' <summary>
    ''' Geting block parameter is from command
    ''' </summary>
    ''' <param name="ZcEd">The editor of current document</param>
    ''' <param name="blockParam">List blocks parameters for output</param>
    ''' <param name="objID">The block id</param>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	2009/09/23 	Modified the histories
    ''' 2011/09/22 block parameter clear and get one by one
    ''' </history>
    Private Sub GetBlockParameterFromCom(ByVal ZcEd As Editor, ByRef blockParam As List(Of Object), ByVal objID As ObjectId)

        Dim msg As String = vbCrLf + FromZRX.LoadRes(322, "Specify insertion point:")
        'Get insert base point
        Dim result As Object = AcquireBlkPara(ZcEd, 1, objID, Matrix3d.Identity, Point3d.Origin, 1, msg)
        If result Is Nothing Then
            Exit Sub
        End If
        blockParam.Add(result)

        'store the scale ratio    
        msg = vbCrLf + FromZRX.LoadRes(361, "Specify scale factor:")
        result = AcquireBlkPara(ZcEd, 2, objID, Matrix3d.Identity, blockParam(0), 1, msg)
        If result Is Nothing Then
            Exit Sub
        End If
        ' One uniform scale is asked for and added three times, once per axis. A cancelled step
        ' returns early with fewer than five values, which the caller treats as the end.
        blockParam.Add(result)
        blockParam.Add(result)
        blockParam.Add(result)

        'Get rotation angle
        msg = vbCrLf + FromZRX.LoadRes(336, "Rotation angle for block:")
        ' The rotation jig gets the chosen point and scale so its preview matches them.
        result = AcquireBlkPara(ZcEd, 3, objID, Matrix3d.Identity, blockParam(0), blockParam(1), msg)
        If result Is Nothing Then
            Exit Sub
        End If
        blockParam.Add(result)
    End Sub


    ''' <summary>
    ''' Displaying warning message
    ''' </summary>
    ''' <param name="Message">Warning message</param>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	2009/09/23 	Modified the introduction
    ''' </history>
    Private Sub WarningBox(ByVal Message As String)

        ' The WPF MessageBox receives the Windows Forms OK value, which is 0 in both enums.
        Dim boxType As MessageBoxButtons
        boxType = MessageBoxButtons.OK

        Dim boxResult As MessageBoxResult = MessageBox.Show(Me, Message, "ZWCAD", boxType)
        If boxResult = MessageBoxResult.Yes Then
            Me.Close()
        End If
    End Sub

    Private Sub GetBlockParameterFromDlg(ByVal ZcEd As Editor, ByRef blockParam As List(Of Object))
        'Check block's insertion point
        Dim pt_x As Double
        Dim pt_y As Double
        Dim pt_z As Double

        Dim pAngle As Double

        Dim errMessage As String


        'User specify the block name  center position and relative X Y Z scale and rotation angle
        'Check block's insertion point

        If Not IsNumeric(x_block_value.Text) Then
            errMessage = FromZRX.LoadRes(317, "Invalid X-coordinate value.")
            Call WarningBox(errMessage)
            Exit Sub
        ElseIf Not IsNumeric(y_block_value.Text) Then
            errMessage = FromZRX.LoadRes(318, "Invalid Y-coordinate value.")
            Call WarningBox(errMessage)
            Exit Sub
        ElseIf Not IsNumeric(z_block_value.Text) Then
            errMessage = FromZRX.LoadRes(319, "Invalid Z-coordinate value.")
            Call WarningBox(errMessage)
            Exit Sub
        End If

        pt_x = CDbl(x_block_value.Text)
        pt_y = CDbl(y_block_value.Text)
        pt_z = CDbl(z_block_value.Text)

        If Not IsNumeric(x_block_scale_value.Text) Then
            errMessage = FromZRX.LoadRes(320, "Invalid scale value.")
            Call WarningBox(errMessage)
            Exit Sub
        End If

        If Not IsNumeric(block_angle_value.Text) Then
            errMessage = FromZRX.LoadRes(321, "Invalid rotation value.")
            Call WarningBox(errMessage)
            Exit Sub
        End If

        ' Zero is refused; negative values pass. Only the X box is read and used for all three
        ' axes.
        If CDbl(x_block_scale_value.Text) = 0 Then
            errMessage = FromZRX.LoadRes(320, "Invalid scale value.")
            Call WarningBox(errMessage)
            Exit Sub
        End If

        ' EntToDoc reads index 0 as the point, 1 to 3 as the scales and 4 as the angle, so this
        ' order must hold.
        blockParam.Add(New Point3d(pt_x, pt_y, pt_z))

        blockParam.Add(x_block_scale_value.Text)
        blockParam.Add(x_block_scale_value.Text)
        blockParam.Add(x_block_scale_value.Text)

        'Check block's rotation angle, "bRotate" can be string and convert in to double
        Dim tempAngDeg As Double = CDbl(block_angle_value.Text)
        'convert angle to radius
        pAngle = Math.PI * tempAngDeg / 180.0
        ' Example: 45 degrees becomes 0.7854 radians.
        blockParam.Add(pAngle)

        'Hide dlg when editor get point.
        Me.Close()


    End Sub
    ''' <summary>
    ''' Acquire parameters
    ''' </summary>
    ''' <param name="ZcEd">The editor of current document</param>
    ''' <param name="iStep">1.asking center point, 2.asking scale factors, 3.asking rotation angle</param>
    ''' <param name="objID">The block id</param>
    ''' <param name="mtx">the transform matrix of entity between CAD and ZWCAD, current one</param>
    ''' <param name="pt">The block's center point</param>
    ''' <param name="sc">The block's scale factor, default value can be one</param>
    '''         when iStep=2, need baseline distance from pt to the cursor
    '''                           =3, then sc is distance from pt to blkRef.ScalePoint(0) 
    ''' <param name="msg">The prompt message</param>
    ''' <returns>bPoint, return point or distance
    ''' iStep ==1: point
    ''' iStep ==2: scale factors
    ''' iStep ==3: rotation angle
    ''' </returns>
    '''<history>
    ''' Modify to double class
    ''' Modify the has Cancel from ESC
    ''' 2010/09/29 add command for UCS transform from spot rotation angle
    ''' 2011/06/13 Transfer acPS = Nothing  to Using acPS, and keep transMtx is not nothing
    '''</history>
    Private Function AcquireBlkPara(ByVal ZcEd As Editor, ByVal iStep As Integer, ByVal objID As ObjectId, ByVal mtx As Matrix3d, ByVal pt As Point3d, ByVal sc As Double, ByVal msg As String) As Object

        ' Nothing is the cancel signal: it is returned for every status other than OK. The jig's
        ' transaction is committed before the result is read.
        AcquireBlkPara = Nothing

        ' Get the current document and database
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database

        ' Lock down the current document: 
        Using acLckDbDoc As DocLock = acDoc.LockDocument()
            ' Start a transaction
            Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()


                Dim jig As BlockPreviewHelper = New BlockPreviewHelper(objID, mtx, iStep, acTrans, pt, sc, msg)
                Dim res As PromptResult = ZcEd.Drag(jig)

                acTrans.Commit()
                If res.Status = PromptStatus.OK Then
                    If iStep = 1 Then

                        ' The point is returned in UCS coordinates because EntToDoc transforms it
                        ' by the UCS again; returning world values would apply the UCS twice.
                        Return jig._curPt.TransformBy(ZcEd.CurrentUserCoordinateSystem.Inverse())
                    ElseIf iStep = 2 Then
                        Return jig._scale
                    Else
                        Return jig._angle
                    End If
                End If
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Same counting as GetImageParameters. xrefParam gets five values (point in UCS, X, Y and Z
    ''' scale, rotation in radians) only when every dialog value passed and no prompt was cancelled.
    ''' </summary>
    Private Sub GetXrefParameters(ByVal ZcEd As Editor, ByRef xrefParam As List(Of Object), ByVal objID As ObjectId, ByVal mtx As Matrix3d)

        Dim XrefAng As Double
        'about pt
        Dim ipt As Point3d
        Dim iScale As New List(Of Double)

        Dim Screen_xref_point As Short = 0
        Dim Conform_xref_point As Short = 0

        'Check block's insertion point
        If xref_point_onScreen.IsChecked <> True Then

            Screen_xref_point += 1

            If Not IsNumeric(x_xref_value.Text) Then
                Dim xref_X_WarningContent As String = FromZRX.LoadRes(317, "Invalid X-coordinate value.")
                WarningBox(xref_X_WarningContent)
            ElseIf Not IsNumeric(y_xref_value.Text) Then
                Dim xref_Y_WarningContent As String = FromZRX.LoadRes(318, "Invalid Y-coordinate value.")
                WarningBox(xref_Y_WarningContent)
            ElseIf Not IsNumeric(z_xref_value.Text) Then
                Dim xref_Z_WarningContent As String = FromZRX.LoadRes(319, "Invalid Z-coordinate value.")
                WarningBox(xref_Z_WarningContent)
            Else
                ipt = New Point3d(x_xref_value.Text, y_xref_value.Text, z_xref_value.Text)
                Conform_xref_point += 1

            End If

        End If


        'Check block's scale "="is not numeric  or "=" is null
        If xref_scale_onScreen.IsChecked <> True Then

            Screen_xref_point += 1

            If Not IsNumeric(x_xref_scale_value.Text) Or Not IsNumeric(y_xref_scale_value.Text) Or Not IsNumeric(z_xref_scale_value.Text) Then
                Dim xref_scale_WarningContent As String = FromZRX.LoadRes(320, "Invalid scale value.")
                WarningBox(xref_scale_WarningContent)
            ElseIf CDbl(x_xref_scale_value.Text) = 0 Or CDbl(y_xref_scale_value.Text) = 0 Or CDbl(z_xref_scale_value.Text) = 0 Then
                Dim xref_scale_WarningContent As String = FromZRX.LoadRes(320, "Invalid scale value.")
                WarningBox(xref_scale_WarningContent)
            Else
                iScale.Add(CDbl(x_xref_scale_value.Text))
                iScale.Add(CDbl(y_xref_scale_value.Text))
                iScale.Add(CDbl(z_xref_scale_value.Text))
                Conform_xref_point += 1
            End If

        End If

        'Check block's rotation angle, "bRotate" can be string and convert in to double
        If xref_angle_onScreen.IsChecked <> True Then
            Screen_xref_point += 1

            If Not IsNumeric(xref_angle_value.Text) Then
                Dim xref_angle_WarningContent As String = FromZRX.LoadRes(321, "Invalid rotation value.")
                WarningBox(xref_angle_WarningContent)
            Else
                XrefAng = CDbl(xref_angle_value.Text)
                XrefAng = Math.PI * XrefAng / 180.0
                Conform_xref_point += 1

            End If

        End If
        If Screen_xref_point = Conform_xref_point Then

            'Hide dlg when editor get point.
            Me.Close()

            'Display function
            If xref_point_onScreen.IsChecked = True Then
                Dim msg_pt As String = vbCrLf + FromZRX.LoadRes(322, "Specify insertion point:")
                'Get insert base point
                Dim result As Object = AcquireBlkPara(ZcEd, 1, objID, mtx, Point3d.Origin, 1, msg_pt)
                If result Is Nothing Then
                    Exit Sub
                End If
                ipt = CType(result, Point3d)
            End If

            If xref_scale_onScreen.IsChecked = True Then
                Dim msg_X As String = vbCrLf + FromZRX.LoadRes(323, "Specify X scale factor:")
                Dim result As Object = AcquireBlkPara(ZcEd, 2, objID, mtx, ipt, 1, msg_X)
                If result Is Nothing Then
                    Exit Sub
                End If
                iScale.Add(CDbl(result))

                ' On screen, X comes from the jig and Y from a prompt that offers X as the
                ' default; Z is fixed at 1.
                Dim PdoSY As New PromptDoubleOptions(vbCrLf + FromZRX.LoadRes(337, "Specify Y scale factor<use X scale factor>:"))
                PdoSY.DefaultValue = iScale(0)
                PdoSY.AllowZero = False

                Dim pdrSY As PromptDoubleResult = ZcEd.GetDouble(PdoSY)
                If pdrSY.Status <> PromptStatus.OK Then
                    Exit Sub
                End If
                iScale.Add(pdrSY.Value)
                iScale.Add(1)

            End If
            If xref_angle_onScreen.IsChecked = True Then

                Dim msg_Rot As String = vbCrLf + FromZRX.LoadRes(338, "Rotation angle for xref:")
                ' iScale(0) is the X scale from the dialog or from the jig.
                Dim result As Object = AcquireBlkPara(ZcEd, 3, objID, mtx, ipt, iScale(0), msg_Rot)
                If result Is Nothing Then
                    Exit Sub
                End If
                XrefAng = CDbl(result)
            End If
            xrefParam.Add(ipt)
            xrefParam.Add(iScale(0))
            xrefParam.Add(iScale(1))
            xrefParam.Add(iScale(2))
            xrefParam.Add(XrefAng)

        End If
        Exit Sub
    End Sub


    ''' <summary>
    ''' Parameters default to on screen, so the value boxes start disabled. Defaults are point
    ''' 0,0,0, scale 1 and angle 0. Numbers assigned to Text become strings, so 1.0 shows as "1".
    ''' </summary>
    Private Sub InitControlBlock()

        'Init the dlg to original
        Block_Parameters_value.IsChecked = True

        'all group Set Disable
        x_block_value.IsEnabled = False
        y_block_value.IsEnabled = False
        z_block_value.IsEnabled = False

        x_block_scale_value.IsEnabled = False
        y_block_scale_value.IsEnabled = False
        z_block_scale_value.IsEnabled = False

        block_angle_value.IsEnabled = False
        'Init the text of all group to defalult
        x_block_value.Text = 0
        y_block_value.Text = 0
        z_block_value.Text = 0

        x_block_scale_value.Text = 1
        block_angle_value.Text = 0

    End Sub

    Private Sub InitControlXref()
        'Init the dlg to original

        xref_angle_onScreen.IsChecked = True
        xref_angle_value.IsEnabled = False
        xref_angle_value.Text = 0

        xref_point_onScreen.IsChecked = True

        x_xref_value.IsEnabled = False
        y_xref_value.IsEnabled = False
        z_xref_value.IsEnabled = False

        x_xref_value.Text = 0.0
        y_xref_value.Text = 0.0
        z_xref_value.Text = 0.0

        xref_scale_onScreen.IsChecked = True

        x_xref_scale_value.IsEnabled = False
        y_xref_scale_value.IsEnabled = False
        z_xref_scale_value.IsEnabled = False

        x_xref_scale_value.Text = 1.0
        y_xref_scale_value.Text = 1.0
        z_xref_scale_value.Text = 1.0

        attachement.IsChecked = True
        xref_path_value.SelectedIndex = 0

    End Sub

    Private Sub InitControlImage()

        'Init the dlg to original
        image_angle_onScreen.IsChecked = True
        image_angle_value.IsEnabled = False
        image_angle_value.Text = 0


        image_point_onScreen.IsChecked = True

        x_image_value.IsEnabled = False
        y_image_value.IsEnabled = False
        z_image_value.IsEnabled = False

        x_image_value.Text = 0.0
        y_image_value.Text = 0.0
        z_image_value.Text = 0.0

        image_scale_onScreen.IsChecked = True

        x_image_scale_value.IsEnabled = False
        x_image_scale_value.Text = 1.0


        image_path_value.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Y and Z scale stay disabled in both states because only the X scale is read and applied to
    ''' all axes.
    ''' </summary>
    Private Sub Block_Parameters_value_Click(sender As Object, e As RoutedEventArgs) Handles Block_Parameters_value.Click
        If Block_Parameters_value.IsChecked Then
            x_block_value.IsEnabled = False
            y_block_value.IsEnabled = False
            z_block_value.IsEnabled = False

            x_block_scale_value.IsEnabled = False
            y_block_scale_value.IsEnabled = False
            z_block_scale_value.IsEnabled = False

            block_angle_value.IsEnabled = False
        Else
            x_block_value.IsEnabled = True
            y_block_value.IsEnabled = True
            z_block_value.IsEnabled = True

            x_block_scale_value.IsEnabled = True
            y_block_scale_value.IsEnabled = False
            z_block_scale_value.IsEnabled = False
            block_angle_value.IsEnabled = True
        End If
    End Sub

    Private Sub xref_point_onScreen_Click(sender As Object, e As RoutedEventArgs) Handles xref_point_onScreen.Click
        If xref_point_onScreen.IsChecked Then
            x_xref_value.IsEnabled = False
            y_xref_value.IsEnabled = False
            z_xref_value.IsEnabled = False
        Else
            x_xref_value.IsEnabled = True
            y_xref_value.IsEnabled = True
            z_xref_value.IsEnabled = True
        End If
    End Sub

    Private Sub xref_scale_onScreen_Click(sender As Object, e As RoutedEventArgs) Handles xref_scale_onScreen.Click
        If xref_scale_onScreen.IsChecked Then
            x_xref_scale_value.IsEnabled = False
            y_xref_scale_value.IsEnabled = False
            z_xref_scale_value.IsEnabled = False
        Else
            x_xref_scale_value.IsEnabled = True
            y_xref_scale_value.IsEnabled = True
            z_xref_scale_value.IsEnabled = True
        End If
    End Sub

    Private Sub xref_angle_onScreen_Click(sender As Object, e As RoutedEventArgs) Handles xref_angle_onScreen.Click
        If xref_angle_onScreen.IsChecked Then
            xref_angle_value.IsEnabled = False

        Else
            xref_angle_value.IsEnabled = True


        End If
    End Sub

    ''' <summary>
    ''' An empty path label makes OkMainBlockFunc use the definition already in the drawing (case
    ''' 3).
    ''' </summary>
    Private Sub SelectedItemChanged(sender As Object, e As SelectionChangedEventArgs) Handles block_name_value.SelectionChanged
        'Check the blockname repeated?
        If block_name_value.SelectedIndex <> -1 Then
            If block_name_value.SelectedItem.BlockName = tempBlockName Then
                block_path_string.Content = tempBlockPath
            Else
                block_path_string.Content = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Esc closes the dialog without placing anything.
    ''' </summary>
    Private Sub MainDlg_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyUp
        If e.Key = Windows.Input.Key.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub cancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles cancelBtn.Click
        Me.Close()
    End Sub

    Private Sub image_scale_onScreen_Click(sender As Object, e As RoutedEventArgs) Handles image_scale_onScreen.Click
        If image_scale_onScreen.IsChecked Then
            x_image_scale_value.IsEnabled = False

        Else
            x_image_scale_value.IsEnabled = True

        End If
    End Sub

    Private Sub image_point_onScreen_Click(sender As Object, e As RoutedEventArgs) Handles image_point_onScreen.Click
        If image_point_onScreen.IsChecked Then
            x_image_value.IsEnabled = False
            y_image_value.IsEnabled = False
            z_image_value.IsEnabled = False
        Else
            x_image_value.IsEnabled = True
            y_image_value.IsEnabled = True
            z_image_value.IsEnabled = True

        End If
    End Sub

    Private Sub image_angle_onScreen_Click(sender As Object, e As RoutedEventArgs) Handles image_angle_onScreen.Click
        If image_angle_onScreen.IsChecked Then
            image_angle_value.IsEnabled = False

        Else
            image_angle_value.IsEnabled = True

        End If
    End Sub

    Private Sub help_Click(sender As Object, e As RoutedEventArgs)
        Dim strHelpfile As String = "zwcad.chm"
        Dim strHelpTopic As String = "SUPERHATCH"
        Utils.FromZRX.zcedHelp(strHelpfile, strHelpTopic, 0)
    End Sub

    ''' <summary>
    ''' AddedItems is empty when the selection is cleared, and the preview then keeps its last
    ''' image.
    ''' </summary>
    Private Sub image_name_value_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If e.AddedItems.Count > 0 Then
            If TypeOf e.AddedItems(0) Is ImageObjectDatas Then
                Dim ImageL = CType(e.AddedItems(0), ImageObjectDatas)
                Image_preview.Source = ImageL.BitMap
            End If
        End If

    End Sub

    ''' <summary>
    ''' AddedItems is empty when the selection is cleared, and the preview then keeps its last
    ''' image.
    ''' </summary>
    Private Sub xref_name_value_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If e.AddedItems.Count > 0 Then
            If TypeOf e.AddedItems(0) Is XrefObjectDatas Then
                Dim XrefL = CType(e.AddedItems(0), XrefObjectDatas)
                xref_preview.Source = XrefL.BitMap
            End If
        End If
    End Sub

End Class
