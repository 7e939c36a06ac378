' Builds or prepares report data for the selected rounds in this list control, picking a path by
' the report's template extension and then by its name. Word templates (.dotx) and Excel templates
' (.xltx) produce a file in the user's documents folder or at the Excel config's output path, then
' offer to open it. The named reports "buchungsaufstellung", "abweichungen" and "solvalix" instead
' put a changed copy of the event's table into e.UpdatedData for the caller to render. Only the
' Word and general Excel paths set Pfad, and only a set Pfad leads to the closing step that can
' register the file as a document.
Imports System.ComponentModel
Imports TORTERIO
Imports TORTERIO.XMLStructure
Imports System.Data.SqlClient
Imports TORTERIO.BLL.LROOE
Imports TORTERIO.BLL.FMBegehung
Imports TORTERIO.BLL.Report
Imports TORTERIO.BLL
Partial Public Class ucRGList
    Inherits System.Windows.Forms.UserControl


    ''' <summary>
    ''' Handler for the report event; reads SelectedRGIds, SelectedRGBeschreibung,
    ''' SelectedAnlagenList and the grid selection from the control, and either writes a file or
    ''' fills e.UpdatedData, never both in one call.
    ''' </summary>
    Public Sub UpdateReportDataSet(sender As Object, e As TORTERIO.BLL.LROOE.UpdateReportDataSetEventArgs)

        ' Set only once a generated file is confirmed on disk; stays Nothing otherwise, and
        ' Nothing compares equal to String.Empty at the end, so nothing is registered.
        Dim Pfad As String = Nothing

        ' Extensions and names are compared lower-cased, so ".DOTX" and ".dotx" take the same
        ' branch.
        If (e.ReportExtension.ToLower() = ".dotx".ToLower()) Then

            ' Reports whose name starts with "jaltaza" let the user narrow the output to chosen
            ' sites before the Word data is loaded.
            If e.ReportName.ToLower.StartsWith("jaltaza") Then
                Dim dtListSelection As DataTable = Nothing
                Dim ElIdSQLIn As String = Nothing

                dtListSelection = TORTERIO.BLL.FMBegehung.GetBGHUniverseWordArbeitsstaettenAuswahl(_dataSource, SelectedRGIds)

                ' The null-conditional yields Nothing for a missing table, which the If treats as
                ' False; with zero or one row no dialog is shown and ElIdSQLIn stays Nothing.
                If dtListSelection?.Rows.Count > 1 Then
                    Dim uls As New TORTERIO.BLL.Report.ListSelection(dtListSelection, 1, "Selected", True, "Wählen Sie die Arbeitsstätten für den Bericht...", New List(Of String) From {"hid", "el_id", "el_typ_id", "rg_el_hist_id"})

                    ' Cancelling the dialog leaves the whole method at once, so no file is made
                    ' and the document step is skipped.
                    If uls.ShowDialog = DialogResult.OK Then
                        Dim drSelected As DataRow() = uls.GetSelectedRows

                        ' If the user confirms with nothing chosen, ElIdSQLIn stays Nothing just
                        ' as when no dialog was shown.
                        If drSelected IsNot Nothing AndAlso drSelected.Count > 0 Then
                            For Each dr As DataRow In drSelected
                                ' Builds a quoted, comma-separated list with single quotes
                                ' doubled; ids a and b give "'a','b'," before the trailing comma
                                ' is trimmed.
                                ElIdSQLIn &= "'" & dr("rg_el_hist_id").ToString.Replace("'", "''") & "',"
                            Next
                            ElIdSQLIn = ElIdSQLIn.TrimEnd(",")
                        End If

                    Else
                        Exit Sub
                    End If
                End If

                Using dsWordData As DataSet = TORTERIO.BLL.FMBegehung.GetBGHUniverseWordArbeitsstaetten(_dataSource, SelectedRGIds, ElIdSQLIn)
                    ' The template is filled only from a table named "BGH"; without it no file is
                    ' made and no error is shown.
                    If dsWordData IsNot Nothing AndAlso dsWordData.Tables.Count > 0 AndAlso dsWordData.Tables.Contains("BGH") Then

                        Dim outpath As String = SelectedRGBeschreibung
                        ' Characters not allowed in file names are replaced by underscores, so a
                        ' description "A/B" becomes "A_B".
                        For Each c As Char In IO.Path.GetInvalidFileNameChars
                            outpath = outpath.Replace(c, "_"c)
                        Next
                        Dim vorlagenPfad As String = e.ReportPath

                        ' The timestamp down to the second keeps repeated runs from producing the
                        ' same file name.
                        Dim targetPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), outpath & "_" & Now.ToString("yyyyMMddHHmmss") & ".docx")

                        TORTERIO.BLL.Report.Word.NewWordFromTemplate(_dataSource, vorlagenPfad, targetPath, dsWordData.Tables("BGH"))

                        ' Success is judged only by the file existing afterwards, since the fill
                        ' call returns nothing here.
                        If IO.File.Exists(targetPath) Then
                            Pfad = targetPath

                            If MsgBox("Möchten Sie den Bericht öffnen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Bericht...") = MsgBoxResult.Yes Then
                                Process.Start(targetPath)
                            End If
                        Else
                            LogHandler.ShowError(GetType(ucRGList), "Fehler beim Erstellen des Berichts!", New Exception("Bericht wurde nicht erstellt."))
                        End If
                    End If
                End Using

            Else


                ' Other Word reports use all selected rounds with no site selection and name the
                ' file after the report rather than the round description.
                Using dsWordData As DataSet = TORTERIO.BLL.FMBegehung.GetBGHUniverseWord(_dataSource, SelectedRGIds)
                    If dsWordData IsNot Nothing AndAlso dsWordData.Tables.Count > 0 AndAlso dsWordData.Tables.Contains("BGH") Then

                        Dim vorlagenPfad As String = e.ReportPath

                        Dim targetPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), e.ReportName & "_" & Now.ToString("yyyyMMddHHmmss") & ".docx")

                        TORTERIO.BLL.Report.Word.NewWordFromTemplate(_dataSource, vorlagenPfad, targetPath, dsWordData.Tables("BGH"))

                        If IO.File.Exists(targetPath) Then
                            Pfad = targetPath

                            If MsgBox("Möchten Sie den Bericht öffnen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Bericht...") = MsgBoxResult.Yes Then
                                Process.Start(targetPath)
                            End If
                        Else
                            LogHandler.ShowError(GetType(ucRGList), "Fehler beim Erstellen des Berichts!", New Exception("Bericht wurde nicht erstellt."))
                        End If
                    End If
                End Using
            End If
        ElseIf e.ReportExtension.ToLower() = ".xltx".ToLower() Then

            ' This report works on one property, not on the selected rounds, and never sets Pfad,
            ' so its file is not registered as a document.
            If e.ReportName.ToLower() = "Einsatzzeiten SFK".ToLower Then

                ' The list value must be four digits, an underscore and any rest; "0123_xyz"
                ' passes and gives property id 123 from the first four characters.
                If SelectedAnlagenList <> String.Empty AndAlso SelectedAnlagenList Like "####_*" Then

                    Dim liegId As Integer = CInt(SelectedAnlagenList.Substring(0, 4))

                    Dim dt_Details As DataTable = TORTERIO.BLL.FMBegehung.SelectBGHMEZDetails(_dataSource, liegId)
                    Dim dt_Summen As DataTable = TORTERIO.BLL.FMBegehung.SelectBGHMEZSummen(_dataSource, liegId)
                    Dim dt_Begehungen As DataTable = TORTERIO.BLL.FMBegehung.SelectBGHMEZRGDetail(_dataSource, liegId)
                    Dim dt_Jaehrlich As DataTable = TORTERIO.BLL.FMBegehung.SelectBGHMEZSummenJaehrlicheBGH(_dataSource, liegId)

                    ' Tables are renamed before export, and the Excel writer is given these four
                    ' names.
                    dt_Details.TableName = "Detailauswertung"
                    dt_Summen.TableName = "Summen"
                    dt_Begehungen.TableName = "Begehungen"
                    dt_Jaehrlich.TableName = "JaehrlicheBGH_Summen"

                    Dim dsExp As New DataSet
                    dsExp.Tables.Add(dt_Details)
                    dsExp.Tables.Add(dt_Summen)
                    dsExp.Tables.Add(dt_Begehungen)
                    dsExp.Tables.Add(dt_Jaehrlich)

                    Dim rc As New ExcelReportConfig(e.ReportName, e.ReportPath)
                    ' Header rows are turned off for this report only; the general Excel branch
                    ' keeps the config's default.
                    rc.WriteHeaders = False
                    Excel.WriteExcel(_dataSource, dsExp, rc, True)

                    ' The output path is read back from the config after writing, since it is not
                    ' built in this method.
                    If IO.File.Exists(rc.OutPutPath) Then
                        If MsgBox("Möchten Sie den Bericht öffnen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Bericht...") = MsgBoxResult.Yes Then
                            Process.Start(rc.OutPutPath)
                        End If
                    Else
                        LogHandler.ShowError(GetType(ucRGList), "Fehler beim Erstellen des Berichts!", New Exception("Bericht wurde nicht erstellt."))
                    End If
                Else

                    ' An empty or wrongly shaped list value ends here with an info message and no
                    ' report.
                    LogHandler.ShowInfo(GetType(ucRGList), "Bitte wählen Sie eine gültige Arbeitsstättenliste aus.", "Bericht Arbeitsstätten MEZ...")
                End If
            Else
                ' Stays -1 when no round is found; otherwise the type of the first returned round
                ' is used for the whole selection.
                Dim rgArt As FMBegehung.RundgangArt = -1

                Dim dtRG As DataTable = DBLayer.SelectRundgaenge(_dataSource, SelectedRGIds)

                If dtRG IsNot Nothing AndAlso dtRG.Rows.Count > 0 Then
                    rgArt = dtRG.Rows(0).Item("RG_TYP_ID")

                End If

                ' Unlike the Word branches, any non-empty dataset is exported; no particular table
                ' name is required.
                Using dsExp As DataSet = TORTERIO.BLL.FMBegehung.GetBGHUniverse(_dataSource, SelectedRGIds, rgArt)

                    If dsExp IsNot Nothing AndAlso dsExp.Tables.Count > 0 Then

                        Dim rc As New ExcelReportConfig(e.ReportName, e.ReportPath)

                        Excel.WriteExcel(_dataSource, dsExp, rc, True)

                        If IO.File.Exists(rc.OutPutPath) Then
                            Pfad = rc.OutPutPath

                            If MsgBox("Möchten Sie den Bericht öffnen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Bericht...") = MsgBoxResult.Yes Then
                                Process.Start(rc.OutPutPath)
                            End If
                        Else
                            LogHandler.ShowError(GetType(ucRGList), "Fehler beim Erstellen des Berichts!", New Exception("Bericht wurde nicht erstellt."))
                        End If
                    End If
                End Using
            End If
        ElseIf e.ReportName.ToLower() = "buchungsaufstellung" Then
            ' Works on a copy so e.Data keeps its encrypted values while the report gets readable
            ' text.
            e.UpdatedData = e.Data.Copy
            ' Derives a 32-byte key, Base64-encoded, once for all rows, as the decrypt calls below
            ' take the key as a string.
            Dim sk As String = System.Convert.ToBase64String(TORTERIO.Crypto.PasswordDeriveBytes.DeriveBytes(32, "<key-password>", "<key-salt>"))

            ' Decrypts five text columns in place for each row; any row missing one of these
            ' columns fails the loop.
            For Each r As DataRow In e.UpdatedData.Rows
                r("projekt") = TORTERIO.Crypto.AESCrypto.Decrypt(r("projekt"), sk)
                r("proj_beschr") = TORTERIO.Crypto.AESCrypto.Decrypt(r("proj_beschr"), sk)
                r("Teilprodukt") = TORTERIO.Crypto.AESCrypto.Decrypt(r("Teilprodukt"), sk)
                r("Auftragstyp") = TORTERIO.Crypto.AESCrypto.Decrypt(r("Auftragstyp"), sk)
                r("Beschreibung") = TORTERIO.Crypto.AESCrypto.Decrypt(r("Beschreibung"), sk)
            Next
            ' Marks the decrypted values as unchanged, so the copy does not appear to hold pending
            ' edits.
            e.UpdatedData.AcceptChanges()

        ElseIf e.ReportName.ToLower() = "abweichungen" Then

            e.UpdatedData = e.Data.Copy

            ' Adds the image columns only when absent, so a table that already has them keeps its
            ' own.
            If Not e.UpdatedData.Columns.Contains("ImageCount") Then
                e.UpdatedData.Columns.Add("ImageCount", GetType(Integer))
            End If
            If Not e.UpdatedData.Columns.Contains("IMG_BEMERKUNG") Then
                e.UpdatedData.Columns.Add("IMG_BEMERKUNG")
            End If

            If e.UpdatedData.Columns.Contains("DATA") Then
                e.UpdatedData.Columns.Remove("DATA")
            End If
            ' DATA is always dropped and re-added so it holds byte arrays whatever type the source
            ' column had.
            e.UpdatedData.Columns.Add("DATA", GetType(Byte()))

            ' Extra image rows are gathered here and added after the loop, because adding rows to
            ' the table while For Each walks its Rows throws.
            Dim addedRows As New List(Of DataRow)
            For Each r As DataRow In e.UpdatedData.Rows
                ' Images are looked up by the row's PR_ID, once per row, including rows with the
                ' same PR_ID.
                Dim dtImages As DataTable = DBLayer.SelectImagesByElementHistId(Me._dataSource, r("PR_ID"))
                r("ImageCount") = dtImages.Rows.Count
                If dtImages.Rows.Count > 0 Then
                    For i As Integer = 0 To dtImages.Rows.Count - 1

                        Dim targetRow As DataRow
                        ' The first image fills the original row; each further image goes into a
                        ' copy of that row, so a row with three images ends up as three rows.
                        If i = 0 Then
                            targetRow = r
                        Else
                            targetRow = e.UpdatedData.NewRow()
                            ' Copied after ImageCount is set above, so each copy carries the same
                            ' count as its source row.
                            targetRow.ItemArray = r.ItemArray
                            addedRows.Add(targetRow)
                        End If


                        Dim bytes() As Byte = dtImages.Rows(i)("DATA")
                        Dim Stream As New IO.MemoryStream(bytes)
                        Dim ImageOrig As Image = Image.FromStream(Stream)

                        Dim width As Double = ImageOrig.Size.Width
                        Dim height As Double = ImageOrig.Size.Height
                        Dim ratio = width / height

                        ' Images are scaled to 300 pixels wide keeping the aspect ratio; 1200x900
                        ' gives factor 0.25 and a 300x225 result.
                        Dim targetWidth As Double = 300
                        Dim ratioresize = targetWidth / ImageOrig.Size.Width

                        Dim resized As Bitmap = New Bitmap(ImageOrig, New Size(CInt(targetWidth), CInt(ImageOrig.Size.Height * ratioresize)))
                        ImageOrig.Dispose()
                        Stream.Dispose()

                        Stream = New IO.MemoryStream
                        ' Re-encoded as JPEG, so the stored bytes differ in format and size from
                        ' the originals.
                        resized.Save(Stream, System.Drawing.Imaging.ImageFormat.Jpeg)

                        ' Sized to the stream length and read back from position 0, since Save
                        ' leaves the position at the end.
                        Dim barrImg(CInt(Stream.Length) - 1) As Byte
                        Stream.Position = 0
                        Stream.Read(barrImg, 0, barrImg.Length)
                        Stream.Dispose()
                        targetRow.Item("DATA") = barrImg
                        targetRow.Item("IMG_BEMERKUNG") = dtImages.Rows(i)("BEMERKUNG")
                        resized.Dispose()
                    Next
                End If
                dtImages.Dispose()
            Next

            ' Appended copies land at the end of the table, not next to their source rows.
            For Each r In addedRows
                e.UpdatedData.Rows.Add(r)
            Next


        ElseIf e.ReportName.ToLower() = "solvalix" OrElse e.ReportName.ToLower() = "solvalix_bilder" Then

            ' Unlike "abweichungen", every image gets its own new row and the source row stays
            ' without an image.
            e.UpdatedData = e.Data.Copy

            If Not e.UpdatedData.Columns.Contains("ImageCount") Then
                e.UpdatedData.Columns.Add("ImageCount", GetType(Integer))
            End If
            If Not e.UpdatedData.Columns.Contains("IMG_BEMERKUNG") Then
                e.UpdatedData.Columns.Add("IMG_BEMERKUNG")
            End If
            If Not e.UpdatedData.Columns.Contains("IMG_NAME") Then
                e.UpdatedData.Columns.Add("IMG_NAME")
            End If

            If Not e.UpdatedData.Columns.Contains("IMG_ONLY") Then
                ' Defaults apply to rows created later with NewRow; the loop below also sets these
                ' fields on existing rows.
                e.UpdatedData.Columns.Add("IMG_ONLY", GetType(Boolean)).DefaultValue = False
            End If

            If Not e.UpdatedData.Columns.Contains("IMG_NR") Then
                e.UpdatedData.Columns.Add("IMG_NR", GetType(Integer)).DefaultValue = False
            End If
            If Not e.UpdatedData.Columns.Contains("IMG_NRs") Then
                e.UpdatedData.Columns.Add("IMG_NRs", GetType(String)).DefaultValue = ""
            End If


            If e.UpdatedData.Columns.Contains("DATA") Then
                e.UpdatedData.Columns.Remove("DATA")
            End If
            ' DATA is rebuilt as a byte array column defaulting to DBNull, so rows without images
            ' carry no picture.
            e.UpdatedData.Columns.Add("DATA", GetType(Byte())).DefaultValue = DBNull.Value

            Dim addedRows As New List(Of DataRow)

            ' Image numbers run across the whole table, not per check, starting at 1.
            Dim imgNr As Integer = 1

            ' Maps each check id to the image numbers given out for it; it also ensures images for
            ' a check are loaded only once.
            Dim dicPruefIDImgNr As New Dictionary(Of Guid, String)

            For Each r As DataRow In e.UpdatedData.Rows

                ' Resets the image fields on each source row, since the copy of e.Data may carry
                ' values in columns that already existed.
                r("ImageCount") = 0
                r("IMG_ONLY") = False
                r("DATA") = DBNull.Value
                r("IMG_NR") = 0
                r("IMG_NRs") = ""


                ' Rows with no check id, or whose id was already handled, get no image rows; the
                ' first row with a given id supplies the copies.
                If IsDBNull(r("RG_PRUEF_ID")) = False AndAlso Not dicPruefIDImgNr.ContainsKey(r("RG_PRUEF_ID")) Then

                    dicPruefIDImgNr.Add(r("RG_PRUEF_ID"), "")
                    Dim dtImages As DataTable = DBLayer.SelectImagesByElementHistId(Me._dataSource, r("RG_PRUEF_ID"))
                    r("ImageCount") = dtImages.Rows.Count

                    If dtImages.Rows.Count > 0 Then

                        For i As Integer = 0 To dtImages.Rows.Count - 1

                            Dim targetRow As DataRow = e.UpdatedData.NewRow
                            ' Taken after ImageCount is set, so each image row carries its check's
                            ' count along with all other values.
                            targetRow.ItemArray = r.ItemArray
                            addedRows.Add(targetRow)

                            Dim bytes() As Byte = dtImages.Rows(i)("DATA")
                            Dim Stream As New IO.MemoryStream(bytes)
                            Dim ImageOrig As Image = Image.FromStream(Stream)

                            Dim width As Double = ImageOrig.Size.Width
                            Dim height As Double = ImageOrig.Size.Height
                            Dim ratio = width / height

                            ' Images here are scaled to 3000 pixels wide, keeping the aspect
                            ' ratio; 1500x1000 gives factor 2 and 3000x2000.
                            Dim targetWidth As Double = 3000
                            Dim ratioresize = targetWidth / ImageOrig.Size.Width

                            Dim resized As Bitmap = New Bitmap(ImageOrig, New Size(CInt(targetWidth), CInt(ImageOrig.Size.Height * ratioresize)))
                            ImageOrig.Dispose()
                            Stream.Dispose()

                            Stream = New IO.MemoryStream
                            resized.Save(Stream, System.Drawing.Imaging.ImageFormat.Jpeg)

                            Dim barrImg(CInt(Stream.Length) - 1) As Byte
                            Stream.Position = 0
                            Stream.Read(barrImg, 0, barrImg.Length)
                            Stream.Dispose()
                            targetRow.Item("DATA") = barrImg
                            targetRow.Item("IMG_BEMERKUNG") = dtImages.Rows(i)("BEMERKUNG")
                            targetRow.Item("IMG_NAME") = dtImages.Rows(i)("NAME")
                            targetRow.Item("IMG_NR") = imgNr
                            ' Accumulates the numbers for this check; images numbered 3 and 4 give
                            ' "3, 4, " before trimming.
                            dicPruefIDImgNr(r("RG_PRUEF_ID")) &= imgNr & ", "
                            imgNr += 1

                            ' targetRow is always a fresh row here, so every added image row is
                            ' flagged IMG_ONLY and only the source rows keep False.
                            If targetRow IsNot r Then
                                targetRow.Item("IMG_ONLY") = True
                            End If

                            resized.Dispose()
                        Next
                    End If
                    dtImages.Dispose()
                End If
            Next

            For Each r In addedRows
                e.UpdatedData.Rows.Add(r)
            Next

            ' Runs after the image rows are added, so source rows, image rows and any other rows
            ' sharing a check id all get the same number list.
            For Each r In e.UpdatedData.Rows
                If IsDBNull(r("RG_PRUEF_ID")) = False AndAlso dicPruefIDImgNr.ContainsKey(r("RG_PRUEF_ID")) Then

                    r("IMG_NRs") = dicPruefIDImgNr(r("RG_PRUEF_ID")).TrimEnd(", ")

                End If

            Next

        End If


        ' Reached with a set Pfad only from the Word and general Excel branches, once the file was
        ' found.
        If Pfad <> String.Empty AndAlso IO.File.Exists(Pfad) Then

            ' Documents are attached only when the configured customer setting matches this value.
            If PropertyService.Get("RKVView.Costumer", "").ToLower = "galrorex" Then
                ' Quotes are stripped from the id list before splitting, so "'7','9'" yields ids 7
                ' and 9; empty parts are skipped.
                For Each RG_id As String In SelectedRGIds.Replace("'", "").Split(",")

                    If RG_id <> String.Empty Then
                        Dim refId As String = RG_id

                        If Me.cmbListType.SelectedValue = ListTypes.Liegenschaftsliste Then
                            ' For the property list, the RKVID of the first selected grid row is
                            ' prefixed, so RKVID 42 with round 7 gives "42-7".
                            refId = DirectCast(Me.dgLiegObjList.SelectedRows(0).DataBoundItem, DataRowView)("RKVID").ToString() & "-" & refId
                        End If

                        Report.Functions.AddReportToDocuments(Pfad, _dataSource, "3000", "1", refId)
                    End If

                Next

            End If

        ElseIf Pfad <> String.Empty Then

            ' Shown when Pfad was set but the file is no longer found at this point.
            LogHandler.ShowError(GetType(ucRGList), "Fehler beim Hinzufügen des Berichtes zu den Dokumenten!", New Exception("Bericht konnte nicht zu den Dokumenten hinzugefügt werden."))

        End If
    End Sub


End Class
