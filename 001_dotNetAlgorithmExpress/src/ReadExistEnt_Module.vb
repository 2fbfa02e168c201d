' Collects the block definitions, external references and raster images of the active drawing into
' three bindable lists for display. ReadExistEnt walks the block table, skips layouts and names
' starting with "*", and sorts each remaining record into the xref list or the block list. It then
' reads the image dictionary, if one exists, and resolves each image file to build its preview.
' getXrefBitMap turns a block record's preview icon into a WPF bitmap. New items are inserted at
' index 0, so each list ends up in reverse of the order read, in front of any items it already
' held.
Imports ZwSoft.ZwCAD.ApplicationServices.Application
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.GraphicsInterface
Imports ZwSoft.ZwCAD.Runtime
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.Geometry
Imports ZwSoft.ZwCAD.ApplicationServices
Imports System.IO
Imports System.Drawing
Imports System.Windows.Media.Imaging
Imports System.Reflection
Imports System.Collections.ObjectModel
Module ReadExistEnt_Module

    ''' <summary>
    ''' Returns an empty BitmapImage rather than Nothing when there is no icon, so callers can
    ''' always assign the result.
    ''' </summary>
    Public Function getXrefBitMap(acBlkTblRec As BlockTableRecord) As BitmapImage
        If acBlkTblRec.HasPreviewIcon Then
            Dim myImage As New BitmapImage()
            Using stream = New MemoryStream
                acBlkTblRec.PreviewIcon.Save(stream, Drawing.Imaging.ImageFormat.Bmp)
                ' The Save call leaves the stream position at its end; rewinding lets the decoder
                ' read the image from the first byte.
                stream.Position = 0
                myImage.BeginInit()
                myImage.StreamSource = stream
                ' OnLoad decodes the whole image during EndInit, so the bitmap stays usable after
                ' the Using block disposes the stream.
                myImage.CacheOption = BitmapCacheOption.OnLoad
                myImage.EndInit()
            End Using
            getXrefBitMap = myImage
        Else
            getXrefBitMap = New BitmapImage
        End If
    End Function
    Public Sub ReadExistEnt(blockNameList As ObservableCollection(Of BlockObjectDatas),
                            xrefNameList As ObservableCollection(Of XrefObjectDatas),
                            imageNameList As ObservableCollection(Of ImageObjectDatas))
        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database

        Using trans As Transaction = db.TransactionManager.StartTransaction
            Dim bt As BlockTable = trans.GetObject(db.BlockTableId, OpenMode.ForRead)
            For Each btrId As ObjectId In bt
                Dim btr As BlockTableRecord = trans.GetObject(btrId, OpenMode.ForWrite, False)

                If Not btr.IsLayout Then
                    ' Names beginning with "*" are skipped, which keeps them out of both lists.
                    If Not Mid(btr.Name, 1, 1) = "*" Then
                        If btr.IsFromExternalReference Then
                            'is xref
                            Dim xrefObj As XrefObjectDatas = New XrefObjectDatas
                            xrefObj.XrefName = btr.Name
                            ' An unresolved xref gives no database, leaving FullName as Nothing
                            ' while the name and preview are still filled in.
                            If btr.GetXrefDatabase(True) IsNot Nothing Then
                                xrefObj.FullName = btr.GetXrefDatabase(True).Filename
                            End If
                            xrefObj.BitMap = getXrefBitMap(btr)
                            xrefNameList.Insert(0, xrefObj)
                        Else
                            'is block
                            Dim btObj As BlockObjectDatas = New BlockObjectDatas
                            btObj.BlockName = btr.Name
                            blockNameList.Insert(0, btObj)
                        End If

                    End If
                End If
            Next

            Dim bDict As DBDictionary = trans.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead, False)
            ' Drawings without raster images have no such entry, and the image list is then left
            ' as it was.
            If bDict.Contains("ACAD_IMAGE_DICT") Then

                Dim imageDictionary As DBDictionary = trans.GetObject(bDict.GetAt("ACAD_IMAGE_DICT"), OpenMode.ForRead)
                For Each idEntry As DBDictionaryEntry In imageDictionary
                    Dim imageId As ObjectId = idEntry.Value
                    Dim obj As DBObject = trans.GetObject(imageId, OpenMode.ForRead)
                    If TypeOf obj Is RasterImageDef Then
                        Dim imageDef As RasterImageDef = obj
                        Dim imgObj As ImageObjectDatas = New ImageObjectDatas
                        ' The display name drops both the folder and the extension, while FullName
                        ' keeps the path exactly as stored.
                        imgObj.ImageName = Path.GetFileNameWithoutExtension(imageDef.SourceFileName)
                        imgObj.FullName = imageDef.SourceFileName
                        ' Image files are tried in order: the stored path as given, then that path
                        ' relative to the drawing's folder, then a host search by bare file name.
                        If File.Exists(imageDef.SourceFileName) Then
                            imgObj.BitMap = New BitmapImage(New Uri(imageDef.SourceFileName, UriKind.RelativeOrAbsolute))
                        Else
                            Dim p As String = Path.Combine(Path.GetDirectoryName(db.Filename), imageDef.SourceFileName)
                            If File.Exists(p) Then
                                imgObj.BitMap = New BitmapImage(New Uri(p, UriKind.RelativeOrAbsolute))
                            Else
                                ' A failed host search is swallowed, leaving BitMap as Nothing,
                                ' and the image is still added to the list.
                                Try
                                    p = HostApplicationServices.Current.FindFile(Path.GetFileName(imageDef.SourceFileName), db, FindFileHint.EmbeddedImageFile)
                                    imgObj.BitMap = New BitmapImage(New Uri(p, UriKind.RelativeOrAbsolute))
                                Catch ex As System.Exception

                                End Try
                            End If
                        End If

                        imageNameList.Insert(0, imgObj)
                    End If
                Next

            End If
        End Using
    End Sub
End Module
