' Stores and reads inspection records and their images through a TORTERIODataSource, and runs the
' SQL reports behind element evaluations of a round. Most writers build SQL around an
' @schema.@table placeholder, hand it to PrepareSql together with a table constant, and pass the
' values as DbParameters to ExcecuteNonQuery; readers go through RunQuery or GetValue. Images
' travel as bytes: a file is decoded with System.Drawing, turned upright, re-encoded as JPEG and
' wrapped in a BitmapImage whose MemoryStream BufferFromImage later reads back for storage. Read
' methods turn stored DATA back into WPF Image controls held in an extra column. A
' TORTERIOSqlCEServerDS needs different table naming, which GetTableImages and both report queries
' handle.
Imports System.Data.Common
Imports System.IO
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports TORTERIO.XMLStructure

Partial Public Class DBLayer

#Region "table definitions"

#End Region

  ''' <summary>
  ''' Inserts or updates one inspection row, chosen by whether the row's ID is DBNull, and returns
  ''' the ID that was written.
  ''' </summary>
  Public Shared Function SavePruefung(ds As TORTERIODataSource, Row As DataRow) As Guid
    Dim sql As String = ""
    ' A DBNull ID marks a row that was never saved, so it gets the full INSERT; any other ID is
    ' treated as an existing record and only its editable columns are overwritten.
    If IsDBNull(Row("ID")) Then
      sql = "INSERT INTO @schema.@table (ID,RG_EL_HIST_ID,RG_EL_HIST_PID,RG_ABSCHN_ID,geprueft,Schaeden,Frist,Bemerkung,Verantwortung,eingeleitet,erledigt,Massnahme,Abweichung," &
        "Ort,Gewerk,Kosten,Abweichung_zus,Massnahme_zus,Dringlichkeit,Gefaehrdung,IsCopied,PID)" & vbCrLf

      sql += "VALUES (@id,@histid,@histpid,@absid,@gep,@schad,@frist,@bem,@verant,@ein,@erl,@mas,@abw,@ort,@gewerk,@kosten,@abwz,@mnz,@dring,@gef,@iscop,@pid)"
      ' The new Guid is written into the row before the parameters are built, so @id, the stored
      ' record and the return value all carry the same key, and a second save of the same row
      ' takes the UPDATE branch.
      Row("ID") = Guid.NewGuid()
    Else
      sql = "UPDATE @schema.@table SET geprueft=@gep, Schaeden=@schad, Frist=@frist, Bemerkung=@bem, Verantwortung=@verant, eingeleitet=@ein, erledigt=@erl," &
        "Massnahme=@mas,Abweichung=@abw,Ort=@ort,Gewerk=@gewerk,Kosten=@kosten,Abweichung_zus=@abwz,Massnahme_zus=@mnz,Dringlichkeit=@dring,Gefaehrdung=@gef," &
        "IsCopied=@iscop,PID=@pid WHERE ID=@id"
    End If

    ' Parameters are bound by name, so they need not follow the column order of the SQL. The three
    ' key columns (@histid, @histpid, @absid) are also added for the UPDATE, whose text simply
    ' does not reference them.
    Dim p As List(Of DbParameter) = New List(Of DbParameter)
    p.Add(ds.GetNewParameter("@id", Row("ID")))
    p.Add(ds.GetNewParameter("@histid", Row("RG_EL_HIST_ID")))
    p.Add(ds.GetNewParameter("@histpid", Row("RG_EL_HIST_PID")))
    p.Add(ds.GetNewParameter("@absid", Row("RG_ABSCHN_ID")))
    p.Add(ds.GetNewParameter("@gep", Row("geprueft")))
    p.Add(ds.GetNewParameter("@schad", Row("Schaeden")))
    p.Add(ds.GetNewParameter("@frist", Row("Frist")))
    p.Add(ds.GetNewParameter("@bem", Row("Bemerkung")))
    p.Add(ds.GetNewParameter("@mas", Row("Massnahme")))
    p.Add(ds.GetNewParameter("@abw", Row("Abweichung")))
    p.Add(ds.GetNewParameter("@ort", Row("Ort")))
    p.Add(ds.GetNewParameter("@gewerk", Row("Gewerk")))
    p.Add(ds.GetNewParameter("@kosten", Row("Kosten")))
    p.Add(ds.GetNewParameter("@verant", Row("Verantwortung")))
    p.Add(ds.GetNewParameter("@ein", Row("eingeleitet")))
    p.Add(ds.GetNewParameter("@erl", Row("erledigt")))
    p.Add(ds.GetNewParameter("@abwz", Row("Abweichung_zus")))
    p.Add(ds.GetNewParameter("@mnz", Row("Massnahme_zus")))
    p.Add(ds.GetNewParameter("@dring", Row("Dringlichkeit")))
    p.Add(ds.GetNewParameter("@gef", Row("Gefaehrdung")))
    p.Add(ds.GetNewParameter("@iscop", Row("IsCopied")))
    p.Add(ds.GetNewParameter("@pid", Row("PID")))


    ' Row("ID") is an Object and is converted to Guid on return.
    ds.ExcecuteNonQuery(PrepareSql(sql, Table_Pruefungen), p.ToArray)
    Return Row("ID")


  End Function

  Public Shared Sub DeletePruefung(ds As TORTERIODataSource, Row As DataRow)

    Dim sql As String = "DELETE FROM @schema.@table WHERE ID=@id"

    Dim p As List(Of DbParameter) = New List(Of DbParameter)
    ' The Original version is read because a row already marked Deleted throws when its current
    ' values are accessed, which is the usual state of a row passed here.
    p.Add(ds.GetNewParameter("@id", Row("ID", DataRowVersion.Original)))

    ds.ExcecuteNonQuery(PrepareSql(sql, Table_Pruefungen), p.ToArray)


  End Sub

#Region "Images"

  ''' <summary>
  ''' SqlCE sources read the plain images table; every other source reads the expression in
  ''' Table_Images_UNION. The result is used only as a FROM source with alias x, while inserts and
  ''' updates always target Table_Images.
  ''' </summary>
  Private Shared Function GetTableImages(ds As TORTERIODataSource) As String
    Return If(TypeOf ds Is TORTERIOSqlCEServerDS, PrepareSql("@schema.@table", Table_Images), Table_Images_UNION)
  End Function

  Public Shared Function SelectImageData(ds As TORTERIODataSource,
                       id As Guid) As Byte()
    Dim sql = String.Format("SELECT * FROM {0} x WHERE ID=@id", GetTableImages(ds))
    Dim t = ds.RunQuery(sql, ds.GetNewParameter("@id", id))
    ' Returns the DATA bytes of the first matching row, or Nothing when no image has that ID.
    If t.Rows.Count > 0 Then
      Return CType(t.Rows(0)("DATA"), Byte())
    End If
    Return Nothing

  End Function

  ''' <summary>
  ''' Selects all images linked to a RG2014-Rundgang
  ''' </summary>
  ''' <param name="ds"></param>
  ''' <param name="RG_ID"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function SelectImagesByRG_ID(ds As TORTERIODataSource,
                         RG_ID As Guid) As System.Data.DataTable
    ' The RG_EL_HIST_ID IS NULL filter keeps only pictures attached to the round itself. Images
    ' stored through InsertImageByElementHistId also carry RG_ID but are left out here because
    ' their element ID is set.
    Dim sql = String.Format("SELECT * FROM {0} x WHERE RG_ID=@rgid AND RG_EL_HIST_ID IS NULL", GetTableImages(ds))

    Dim Table = ds.RunQuery(sql, ds.GetNewParameter("@rgid", RG_ID))
    AddImagesToTable(Table)
    Return Table
  End Function

  ''' <summary>
  ''' Selects all images linked to a RG2014-Pruefung
  ''' </summary>
  ''' <param name="ds"></param>
  ''' <param name="elHistId"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function SelectImagesByElementHistId(ds As TORTERIODataSource,
                         elHistId As Guid) As System.Data.DataTable
    Dim sql = String.Format("SELECT * FROM {0} x WHERE RG_EL_HIST_ID=@prid", GetTableImages(ds))

    Dim Table = ds.RunQuery(sql, ds.GetNewParameter("@prid", elHistId))
    AddImagesToTable(Table)
    Return Table
  End Function

  ''' <summary>
  ''' Adds an "Image" column, once, holding a WPF Image control built from each row's DATA. Every
  ''' row needs non-null DATA, since DBNull fails the cast to Byte().
  ''' </summary>
  Private Shared Sub AddImagesToTable(ByVal Table As DataTable)
    If Not Table.Columns.Contains("Image") Then
      Table.Columns.Add("Image", GetType(System.Windows.Controls.Image))
    End If
    For Each Row As DataRow In Table.Rows

      Dim img As BitmapImage = ImageFromBuffer(CType(Row("DATA"), Byte()))
      Dim ImageControl As New System.Windows.Controls.Image
      ImageControl.Source = img
      Row("Image") = ImageControl
    Next
    ' AcceptChanges returns the rows to Unchanged, so the added controls do not count as pending
    ' edits for later change tracking.
    Table.AcceptChanges()

  End Sub

  '''<summary>
  ''' Inserts Image to a RG2014-Rundgang
  ''' </summary>
  ''' <param name="ds"></param>
  ''' <param name="imageFile"></param>
  ''' <param name="RG_ID"></param>
  ''' <remarks></remarks>
  Public Shared Sub InsertImageByRG_ID(ds As TORTERIODataSource,
                       imageFile As String,
                       RG_ID As Guid)
    ' The bytes stored are the JPEG produced by ImageFromFile; NAME and EXT come from the path.
    ' For example "C:\fotos\riss.png" gives name "riss" and extension ".png", dot included.
    Dim img As BitmapImage = ImageFromFile(imageFile)
    Dim fn As String = Path.GetFileNameWithoutExtension(imageFile)
    Dim ext As String = Path.GetExtension(imageFile)
    InsertImageByRG_ID(ds, fn, ext, img, RG_ID)

    img = Nothing
  End Sub
  '''<summary>
  ''' Inserts Image to a RG2014-Pruefung
  ''' </summary>
  ''' <param name="ds"></param>
  ''' <param name="imageFile"></param>
  ''' <param name="elHistId"></param>
  ''' <remarks></remarks>
  Public Shared Sub InsertImageByElementHistId(ds As TORTERIODataSource,
                         imageFile As String,
                         elHistId As Guid,
                         RG_ID As Guid)
    Dim img As BitmapImage = ImageFromFile(imageFile)
    Dim fn As String = Path.GetFileNameWithoutExtension(imageFile)
    Dim ext As String = Path.GetExtension(imageFile)
    InsertImageByElementHistId(ds, fn, ext, img, elHistId, RG_ID)
    img = Nothing
  End Sub


  ''' <summary>
  ''' Stores an image for the round only, leaving RG_EL_HIST_ID empty so SelectImagesByRG_ID finds
  ''' it. ISIMAGE is written as a literal 1.
  ''' </summary>
  Public Shared Sub InsertImageByRG_ID(ds As TORTERIODataSource, name As String, extension As String,
                     image As BitmapImage,
                     RG_ID As Guid)
    Dim sql = "INSERT INTO @schema.@table (ID,RG_ID,NAME,EXT,DATA,WIDTH,HEIGHT,ISIMAGE) VALUES "

    sql += "(@id,@rgid,@name,@ext,@img,@width,@height,1)"

    Dim id As Guid = Guid.NewGuid
    ' WIDTH and HEIGHT come from the BitmapImage's pixel size, not from the byte buffer.
    Dim buffer As Byte() = BufferFromImage(image)

    Dim p As List(Of DbParameter) = New List(Of DbParameter)
    p.Add(ds.GetNewParameter("@id", id))
    p.Add(ds.GetNewParameter("@name", name))
    p.Add(ds.GetNewParameter("@ext", extension))
    p.Add(ds.GetNewParameter("@img", buffer))
    p.Add(ds.GetNewParameter("@width", image.PixelWidth))
    p.Add(ds.GetNewParameter("@height", image.PixelHeight))
    p.Add(ds.GetNewParameter("@rgid", RG_ID))


    ds.ExcecuteNonQuery(PrepareSql(sql, Table_Images), p.ToArray)

  End Sub

  ''' <summary>
  ''' Inserts a new image
  ''' </summary>
  ''' <param name="ds"></param>
  ''' <param name="name"></param>
  ''' <param name="extension"></param>
  ''' <param name="image"></param>
  ''' <param name="elHistId"></param>
  ''' <remarks></remarks>
  Public Shared Sub InsertImageByElementHistId(ds As TORTERIODataSource, name As String, extension As String,
                         image As BitmapImage,
                         elHistId As Guid,
                         RG_ID As Guid)
    ' Same insert as the round variant, but it also fills RG_EL_HIST_ID, which ties the image to
    ' an element entry and keeps it out of the round-only selection.
    Dim sql = "INSERT INTO @schema.@table (ID,RG_EL_HIST_ID,NAME,EXT,DATA,WIDTH,HEIGHT,ISIMAGE,RG_ID) VALUES "

    sql += "(@id,@prid,@name,@ext,@img,@width,@height,1,@rgid)"

    Dim id As Guid = Guid.NewGuid
    Dim buffer As Byte() = BufferFromImage(image)

    Dim p As List(Of DbParameter) = New List(Of DbParameter)
    p.Add(ds.GetNewParameter("@id", id))
    p.Add(ds.GetNewParameter("@name", name))
    p.Add(ds.GetNewParameter("@ext", extension))
    p.Add(ds.GetNewParameter("@img", buffer))
    p.Add(ds.GetNewParameter("@width", image.PixelWidth))
    p.Add(ds.GetNewParameter("@height", image.PixelHeight))
    p.Add(ds.GetNewParameter("@prid", elHistId))
    p.Add(ds.GetNewParameter("@rgid", RG_ID))

    ds.ExcecuteNonQuery(PrepareSql(sql, Table_Images), p.ToArray)



  End Sub

  ''' <summary>
  ''' Three overloads form a chain: a file path is loaded and oriented by ImageFromFile, a
  ''' BitmapImage is turned into bytes by BufferFromImage, and the byte overload writes them.
  ''' </summary>
  Public Shared Sub UpdateImage(ds As TORTERIODataSource,
                  id As Guid,
                  imageFile As String)
    Dim img As BitmapImage = ImageFromFile(imageFile)
    Dim fn As String = Path.GetFileNameWithoutExtension(imageFile)
    Dim ext As String = Path.GetExtension(imageFile)
    UpdateImage(ds, id, fn, ext, img)

    img = Nothing

  End Sub

  Public Shared Sub UpdateImage(ds As TORTERIODataSource, id As Guid, name As String, extension As String,
                  image As BitmapImage)
    UpdateImage(ds, id, name, extension, BufferFromImage(image))
  End Sub

  Public Shared Sub UpdateImage(ds As TORTERIODataSource, id As Guid, name As String, extension As String,
                  image As Byte())

    ' Sets only DATA, NAME and EXT of the row with the given ID; an unknown ID updates nothing.
    Dim sql As String = "UPDATE @schema.@table SET DATA = @img, NAME=@name, EXT=@ext WHERE ID = @id"

    Dim p As List(Of DbParameter) = New List(Of DbParameter)
    p.Add(ds.GetNewParameter("@img", image))
    p.Add(ds.GetNewParameter("@name", name))
    p.Add(ds.GetNewParameter("@ext", extension))
    p.Add(ds.GetNewParameter("@id", id))

    ds.ExcecuteNonQuery(PrepareSql(sql, Table_Images), p.ToArray)

  End Sub

  Public Shared Sub UpdateImageBemerkung(ds As TORTERIODataSource,
                                         id As Guid, bemerkung As String)

    ' Changes only the remark column of one image row.
    Dim sql As String = "UPDATE @schema.@table SET BEMERKUNG=@bem WHERE ID = @id"

    Dim p As New List(Of DbParameter)
    p.Add(ds.GetNewParameter("@id", id))
    p.Add(ds.GetNewParameter("@bem", bemerkung))

    ds.ExcecuteNonQuery(PrepareSql(sql, Table_Images), p.ToArray)

  End Sub



  ''' <summary>
  ''' Deletes an image from database
  ''' </summary>
  ''' <param name="ds"></param>
  ''' <param name="imageId"></param>
  ''' <remarks></remarks>
  Public Shared Sub DeleteImage(ds As TORTERIODataSource, imageId As Guid)
    ' The row is deleted from Table_Images first; the matching delete on Table_Images_FILESTREAM
    ' is then tried separately.
    ds.ExcecuteNonQuery(PrepareSql("DELETE FROM @schema.@table WHERE id=@id", Table_Images), ds.GetNewParameter("@id", imageId))
    ' Errors from the second delete are swallowed, so the method succeeds whenever the first
    ' delete succeeds, including on sources without that table.
    Try
      'der eintrag kann aber auch in einer anderen tabelle stehen
      ds.ExcecuteNonQuery(PrepareSql("DELETE FROM @schema.@table WHERE id=@id", Table_Images_FILESTREAM), ds.GetNewParameter("@id", imageId))
    Catch ex As Exception
      'Kann vorkommen wenn dies kein FILESTREAM DS ist.
    End Try

  End Sub


  ''' <summary>
  ''' Duplicates one image row server-side with INSERT ... SELECT, so the bytes never pass through
  ''' the client. NEWID() gives the copy its own ID, and the copy is attached to the given element
  ''' and round.
  ''' </summary>
  Public Shared Sub CopyImage(ds As TORTERIODataSource, imageId As Guid, newRG_EL_HIST_ID As Guid, newRG_ID As Guid)
    Dim SQL = "INSERT INTO @schema.@table (ID,RG_EL_HIST_ID,NAME,EXT,DATA,WIDTH,HEIGHT,ISIMAGE,RG_ID)" & vbCrLf

    ' The source row is read from GetTableImages, so on non-SqlCE sources it may come from the
    ' union expression while the copy is always written to Table_Images. If no row has @imgid,
    ' nothing is inserted.
    SQL += String.Format("SELECT NEWID(),@newELID,NAME,EXT,DATA,WIDTH,HEIGHT,ISIMAGE,@newrgid from {0} x where ID = @imgid", GetTableImages(ds))
    ds.ExcecuteNonQuery(PrepareSql(SQL, Table_Images), ds.GetNewParameter("@imgid", imageId),
                     ds.GetNewParameter("@newELID", newRG_EL_HIST_ID),
                     ds.GetNewParameter("@newrgid", newRG_ID))

  End Sub


#Region "Bildbearbeitung"

  ''' <summary>
  ''' Decodes a file with System.Drawing, applies the rotate or flip selected by the EXIF property
  ''' 274, re-encodes the result as JPEG and hands the bytes to ImageFromBuffer.
  ''' </summary>
  Public Shared Function ImageFromFile(file As String) As BitmapImage

    Dim fnew As System.Drawing.Image = System.Drawing.Image.FromFile(file)
    Dim FlipOrientationToNormal As Integer
    Dim exifKey As Integer = 274
    Dim flipfile As Byte()

    ' Files without property 274 are saved as they are. Only the first byte of its value is read;
    ' 1 and values outside 2 to 8 leave the image unchanged.
    If (Array.IndexOf(fnew.PropertyIdList, exifKey) > -1) Then
      Dim propItem As System.Drawing.Imaging.PropertyItem =
            fnew.GetPropertyItem(exifKey)
      FlipOrientationToNormal = CInt(propItem.Value(0))

      ' Example: value 6 applies Rotate90FlipNone, turning a 4000x3000 picture into 3000x4000
      ' before it is encoded.
      Select Case FlipOrientationToNormal
        Case 1
          'Do Nothing  
        Case 2
          fnew.RotateFlip(System.Drawing.RotateFlipType.RotateNoneFlipX)
        Case 3
          fnew.RotateFlip(System.Drawing.RotateFlipType.Rotate180FlipNone)
        Case 4
          fnew.RotateFlip(System.Drawing.RotateFlipType.Rotate180FlipX)
        Case 5
          fnew.RotateFlip(System.Drawing.RotateFlipType.Rotate90FlipX)
        Case 6
          fnew.RotateFlip(System.Drawing.RotateFlipType.Rotate90FlipNone)
        Case 7
          fnew.RotateFlip(System.Drawing.RotateFlipType.Rotate270FlipX)
        Case 8
          fnew.RotateFlip(System.Drawing.RotateFlipType.Rotate270FlipNone)
      End Select

    End If
    ' Saving to JPEG here means the bytes later stored are JPEG, whatever format the file had.
    Using ms As New MemoryStream
      fnew.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
      flipfile = ms.ToArray
      ms.Close()
    End Using

    ' Disposing the System.Drawing image releases the file handle taken by FromFile; the returned
    ' BitmapImage depends only on the in-memory bytes.
    fnew.Dispose()
    Return ImageFromBuffer(flipfile)


  End Function


  ''' <summary>
  ''' The MemoryStream stays attached as StreamSource, which lets BufferFromImage and GetIcon read
  ''' the original bytes back later.
  ''' </summary>
  Public Shared Function ImageFromBuffer(buffer As Byte()) As BitmapImage
    Dim imageSource As MemoryStream = New MemoryStream(buffer)
    Dim image As BitmapImage = New BitmapImage()

    image.BeginInit()
    image.StreamSource = imageSource
    image.EndInit()

    Return image
  End Function

  Public Shared Function BufferFromImage(image As BitmapImage) As Byte()

    ' Images built by ImageFromBuffer return their stream bytes unchanged; ToArray copies the
    ' whole stream regardless of its position, so nothing is re-encoded.
    If TypeOf (image.StreamSource) Is MemoryStream Then
      Return CType(image.StreamSource, MemoryStream).ToArray
    End If
    ' Any other BitmapImage is encoded as a single JPEG frame.
    Dim buffer As Byte()
    Using ms As New MemoryStream()
      Dim encoder As BitmapEncoder
      encoder = New JpegBitmapEncoder()
      encoder.Frames.Add(BitmapFrame.Create(image))
      encoder.Save(ms)
      buffer = ms.ToArray
      ms.Close()

    End Using
    Return buffer

  End Function

  ''' <summary>
  ''' Draws the image into a new Bitmap with high-quality bicubic interpolation. With
  ''' preserveAspectRatio the smaller of the two scale factors is used, so the result fits inside
  ''' size.
  ''' </summary>
  Public Shared Function ResizeImage(image As System.Drawing.Image,
                       size As System.Drawing.Size,
                       Optional preserveAspectRatio As Boolean = True) As System.Drawing.Image
    Dim newWidth As Integer
    Dim newHeight As Integer
    Dim newimage As System.Drawing.Image
    If (preserveAspectRatio) Then
      Dim originalWidth As Integer = image.Width
      Dim originalHeight As Integer = image.Height
      Dim percentWidth As Single = CSng(size.Width) / CSng(originalWidth)
      Dim percentHeight As Single = CSng(size.Height) / CSng(originalHeight)
      ' Example: 400x200 into 100x100 gives factors 0.25 and 0.5; 0.25 is chosen, so the result is
      ' 100x50.
      Dim percent As Single = If(percentHeight < percentWidth, percentHeight, percentWidth)
      newWidth = CInt(originalWidth * percent)
      newHeight = CInt(originalHeight * percent)

    Else
      newWidth = size.Width
      newHeight = size.Height
    End If
    newimage = New System.Drawing.Bitmap(newWidth, newHeight)
    Using graphicsHandle As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(newimage)
      graphicsHandle.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
      graphicsHandle.DrawImage(image, 0, 0, newWidth, newHeight)
    End Using
    Return newimage
  End Function

  ''' <summary>
  ''' Renders the source into a width x height bitmap at 96 dpi, drawn inside a border of margin
  ''' pixels on every side.
  ''' </summary>
  Private Shared Function ResizeImage(
                    ByVal source As ImageSource,
                    ByVal width As Integer,
                    ByVal height As Integer, margin As Integer) As BitmapFrame

    ' Example: width 100, height 80, margin 5 gives a drawing rectangle at (5,5) sized 90x70
    ' inside the 100x80 bitmap.
    Dim sourceRect As New Windows.Rect(margin, margin, width - margin * 2, height - margin * 2)
    Dim drawing As New DrawingGroup()
    RenderOptions.SetBitmapScalingMode(drawing, BitmapScalingMode.HighQuality)
    drawing.Children.Add(New ImageDrawing(source, sourceRect))
    Dim dv As New DrawingVisual
    Using dc As DrawingContext = dv.RenderOpen()
      dc.DrawDrawing(drawing)
    End Using
    Dim thumbnailBmp As New RenderTargetBitmap(width, height, 96, 96, PixelFormats.Default)
    thumbnailBmp.Render(dv)

    Return BitmapFrame.Create(thumbnailBmp)

  End Function
  ''' <summary>
  ''' Only a BitmapImage is converted: its StreamSource is decoded by System.Drawing and turned into
  ''' an icon through GetHicon. Any other ImageSource returns Nothing.
  ''' </summary>
  Public Shared Function GetIcon(ImageSource As ImageSource) As System.Drawing.Icon
    If TypeOf (ImageSource) Is BitmapImage Then
      Return System.Drawing.Icon.FromHandle(CType(System.Drawing.Image.FromStream(TryCast(ImageSource, BitmapImage).StreamSource, True, True), System.Drawing.Bitmap).GetHicon)
    End If

    Return Nothing
  End Function

#End Region
#End Region

  ''' <summary>
  ''' Lists the non-deleted element entries of a round with their name value, template text columns,
  ''' rating code and cost, the number of checks expected for the template, and the number of checks
  ''' done. EL_TEMPL_UID must parse as a Guid, because New Guid throws on malformed text.
  ''' </summary>
  Public Shared Function Analyse_RundgangsElementBewertungen(ds As TORTERIODataSource, rgId As Guid, RG_EL_HIST_ID As Guid,
                                                             Optional EL_TEMPL_UID As String = "00000000-0000-0000-0000-000000000000") As DataTable
    Dim Sql As String = ""

    Sql += "--- alle Elemente " & vbCrLf
    Sql += "select eld.EL_DATEN_WERT,el.*," & vbCrLf
    ' Cost comes from the rating when it has one, otherwise from the summed costs of the element's
    ' checks.
    Sql += "el_bew.kz,case when el_bew.kosten is not null then el_bew.kosten else el_geprueft.KOSTEN end as kosten,el_bew.MANGEL," & vbCrLf
    Sql += "el_preuf.pruef_anzahl," & vbCrLf
    Sql += "el_geprueft.preuf_anzahl_pruefungen," & vbCrLf

    Sql += "[NAME],[DOX_TYPE_UID],[HID],[BEURTEILUNG],[TEXT_010],[TEXT_020],[TEXT_030],[TEXT_040],[TEXT_050],[TEXT_060],[TEXT_070],[TEXT_080],[TEXT_090],[TEXT_100],[IS_PARENT]" & vbCrLf

    Sql += "from [BGH].[RG_ELEMENTE_HISTORIE] as el" & vbCrLf
    Sql += "inner join [bgh].[RG_ELEMENTE_HISTORIE_DATEN] as eld on el.RG_EL_HIST_ID = eld.RG_EL_HIST_ID and 'NAME'=eld.EL_DATEN_NAME" & vbCrLf
    Sql += "inner join [bgh].[RG_ElementsTemp] as templ on el.EL_TEMPL_UID = templ.EL_TEMPL_UID" & vbCrLf
    Sql += "left join " & vbCrLf
    Sql += "(" & vbCrLf
    Sql += vbTab & "--- bewertete Element" & vbCrLf
    Sql += vbTab & "select bew.RG_EL_HIST_ID,scale.kz,bew.KOSTEN,bew.MANGEL from [BGH].[RG_ELEMENTE_BEWERTUNG] as bew" & vbCrLf
    Sql += vbTab & "inner join [BGH].[RG_BEWERTUNGSART_SKALA] as scale on bew.RG_BEWERTUNGSART_SKALA_ID=scale.RG_BEWERTUNGSART_SKALA_ID" & vbCrLf
    Sql += vbTab & "--group by bew.RG_EL_HIST_ID" & vbCrLf
    Sql += ") as el_bew on el.RG_EL_HIST_ID = el_bew.RG_EL_HIST_ID" & vbCrLf

    Sql += "left join" & vbCrLf
    Sql += "(" & vbCrLf
    Sql += vbTab & "--zu prüfende elemente" & vbCrLf
    ' Counts the checks per template for this round, leaving out templates whose HID appears in
    ' RG_TYP_TEMPLATE_SKALA_TEXT (the IS NULL test after the left join).
    Sql += vbTab & "select pruef.TEMPLATE_UID, count(pruef.UID) as pruef_anzahl" & vbCrLf
    Sql += vbTab & "from [BGH].[RG_ElementsTemp_Pruefungen] as pruef" & vbCrLf
    Sql += "left join [BGH].[RG_ElementsTemp] as templ on pruef.TEMPLATE_UID = templ.EL_TEMPL_UID" & vbCrLf
    Sql += "left join [BGH].[RG_TYP_TEMPLATE_SKALA_TEXT] as skal on templ.HID = skal.HID" & vbCrLf
    Sql += " where pruef.RG_ID = @rgid and skal.HID is NULL" & vbCrLf
    Sql += vbTab & "group by pruef.[TEMPLATE_UID]" & vbCrLf
    Sql += ") as el_preuf on el.el_templ_Uid = el_preuf.TEMPLATE_UID" & vbCrLf

    Sql += "left join" & vbCrLf
    Sql += "(" & vbCrLf
    Sql += vbTab & "--- geprüfte elemenete" & vbCrLf
    ' Per element entry, counts the checks whose geprueft is non-zero and sums their KOSTEN.
    Sql += vbTab & "select RG_EL_HIST_ID,sum(case when geprueft <> 0 then 1 else 0 end) as preuf_anzahl_pruefungen, sum(KOSTEN) as KOSTEN " & vbCrLf
    Sql += vbTab & "from[BGH].[RG_ELEMENTE_HT_PRUEFUNGEN]" & vbCrLf
    Sql += vbTab & "group by [RG_EL_HIST_ID]" & vbCrLf
    Sql += ") as el_geprueft on el.RG_EL_HIST_ID = el_geprueft.RG_EL_HIST_ID" & vbCrLf

    Sql += "" & vbCrLf

    Sql += "where el.RG_ID = @rgid and templ.RG_ID = @rgid and" & vbCrLf
    ' A NULL IS_DELETED counts as 0, so only rows explicitly flagged as deleted are excluded.
    Sql += "case when el.IS_DELETED is null then 0 else el.IS_DELETED end = 0" & vbCrLf
    Sql += "--and templ.IS_PARENT = 0" & vbCrLf

    ' Template and element filters are appended only when their values differ from Guid.Empty; all
    ' three parameters are passed anyway and the unused ones are not referenced.
    If Not New Guid(EL_TEMPL_UID) = Guid.Empty Then
      Sql += "and templ.EL_TEMPL_UID = @templuid" & vbCrLf
    End If

    If Not RG_EL_HIST_ID = Guid.Empty Then
      Sql += "and el.RG_EL_HIST_ID = @elid" & vbCrLf
    End If

    Sql += "order by templ.hid" & vbCrLf

    ' For SqlCE the whole statement is lowercased and the bracketed schema joined into the table
    ' name, e.g. "[BGH].[RG_ELEMENTE_HISTORIE]" becomes "[bgh.rg_elemente_historie]". Parameter
    ' names are already lowercase, so they still match.
    If TypeOf ds Is TORTERIOSqlCEServerDS Then
      Sql = Sql.ToLower.Replace("[bgh].[", "[bgh.")
    End If

    Return ds.RunQuery(Sql,
                       ds.GetNewParameter("@rgid", rgId),
                       ds.GetNewParameter("@elid", RG_EL_HIST_ID),
                       ds.GetNewParameter("@templuid", EL_TEMPL_UID))
  End Function

  ''' <summary>
  ''' Summarizes ratings of a round per rated template: the template name, the summed cost and the
  ''' highest rating code.
  ''' </summary>
  Public Shared Function SelectElementBewertungen(ds As TORTERIODataSource, rgid As Guid) As DataTable
    Dim Sql As String = ""

    Sql += "--- alle Elemente " & vbCrLf
    Sql += "select min(tmplp.NAME) as el_daten_wert,sum(el_bew.kosten) as kosten,max(el_bew.kz) as kz--,min(tmplp.NR) as NR" & vbCrLf
    Sql += "from [BGH].[RG_ELEMENTE_HISTORIE] as el" & vbCrLf
    Sql += "inner join [bgh].[RG_ELEMENTE_HISTORIE_DATEN] as eld on el.RG_EL_HIST_ID = eld.RG_EL_HIST_ID and 'NAME'=eld.EL_DATEN_NAME" & vbCrLf
    Sql += "inner join [bgh].[RG_ElementsTemp] as templ on el.EL_TEMPL_UID = templ.EL_TEMPL_UID" & vbCrLf
    Sql += "left join " & vbCrLf
    Sql += "(" & vbCrLf
    Sql += vbTab & "--- bewertete Element" & vbCrLf
    Sql += vbTab & "select bew.RG_EL_HIST_ID,scale.kz,bew.KOSTEN,bew.MANGEL,bew.EL_TEMPL_GUID from [BGH].[RG_ELEMENTE_BEWERTUNG] as bew" & vbCrLf
    Sql += vbTab & "inner join [BGH].[RG_BEWERTUNGSART_SKALA] as scale on bew.RG_BEWERTUNGSART_SKALA_ID=scale.RG_BEWERTUNGSART_SKALA_ID" & vbCrLf
    Sql += vbTab & "--group by bew.RG_EL_HIST_ID" & vbCrLf
    Sql += ") as el_bew on el.RG_EL_HIST_ID = el_bew.RG_EL_HIST_ID" & vbCrLf
    Sql += "" & vbCrLf
    ' Because this join is inner on el_bew.EL_TEMPL_GUID, elements without a rating drop out even
    ' though el_bew was left-joined.
    Sql += "inner join [bgh].[RG_ElementsTemp] as tmplp on el_bew.EL_TEMPL_GUID = tmplp.EL_TEMPL_UID" & vbCrLf
    Sql += "where el.RG_ID = @rgid and tmplp.RG_ID = @rgid and templ.RG_ID = @rgid and" & vbCrLf
    Sql += "case when el.IS_DELETED is null then 0 else el.IS_DELETED end = 0" & vbCrLf
    Sql += "--and templ.IS_PARENT = 0" & vbCrLf
    ' Grouping is by the rating's template, so several element entries rated against one template
    ' collapse into one row.
    Sql += "group by tmplp.EL_TEMPL_UID" & vbCrLf
    Sql += "order by el_daten_wert" & vbCrLf

    If TypeOf ds Is TORTERIOSqlCEServerDS Then
      Sql = Sql.ToLower.Replace("[bgh].[", "[bgh.")
    End If

    Return ds.RunQuery(Sql, ds.GetNewParameter("@rgid", rgid))

  End Function

  Public Shared Function BewertungExists(ds As TORTERIODataSource, elemhistid As Guid) As Boolean
    Dim Sql = "select count(*) from @schema.@table WHERE RG_EL_HIST_ID = @elid"

    ' Counts rating rows for the element entry; any count above zero means a rating exists.
    Return ds.GetValue(PrepareSql(Sql, Table_ELEMENTE_BEWERTUNG), ds.GetNewParameter("@elid", elemhistid)) > 0

  End Function

  Public Shared Function SelectRundgangHinweise(ds As TORTERIODataSource, rgId As Guid) As DataTable
    Return ds.RunQuery(PrepareSql("SELECT * FROM @schema.@table WHERE RG_ID=@rgid", Table_Hinweise),
                       ds.GetNewParameter("@rgid", rgId))
  End Function

  ''' <summary>
  ''' Inserts a note for a round through InsertUpateManager, generating the key client-side so it
  ''' can be returned without reading it back.
  ''' </summary>
  Public Shared Function InsertRundgangHinweis(ds As TORTERIODataSource, rgId As Guid, Hinweis As String, Verantwortlicher As String) As Guid
    Dim im = New TORTERIO.BLL.InsertUpateManager(ds, PrepareSql("@schema.@table", Table_Hinweise))
    Dim id As Guid = Guid.NewGuid
    im.AddDataParameter("RG_HINWEIS_ID", id)
    im.AddDataParameter("RG_ID", rgId)
    im.AddDataParameter("HINWEIS", Hinweis)
    im.AddDataParameter("VERANTW_NAME", Verantwortlicher)
    im.PerformInsert()
    Return id
  End Function

  ''' <summary>
  ''' Overwrites text and responsible name of the note with the given ID; the round link is left
  ''' unchanged.
  ''' </summary>
  Public Shared Sub UpdateRundgangHinweis(ds As TORTERIODataSource, HinweisId As Guid, Hinweis As String, Verantwortlicher As String)

    Dim im = New TORTERIO.BLL.InsertUpateManager(ds, PrepareSql("@schema.@table", Table_Hinweise))

    im.AddDataParameter("HINWEIS", Hinweis)
    im.AddDataParameter("VERANTW_NAME", Verantwortlicher)
    im.AddWhereParameter("RG_HINWEIS_ID", HinweisId)
    im.PerformUpdate()

  End Sub

End Class
