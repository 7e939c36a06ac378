' Code-behind for a WPF user control with the grids dgPruef and dgAuftraege, an image column
' colImage and an edit row rowDefEdit. The image column's visibility comes from the view model's
' ShowImages when the DataContext is set, and from chkShowImages when it is clicked. The edit
' row's height changes when the control's shape flips between portrait and landscape. An order
' link is opened from either a link click or a single-cell selection in dgAuftraege: a configured
' prefix is looked up by tour type, and the row's AuftragID is appended to it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Xml.Serialization
Imports TORTERIO
Imports TORTERIO.BLL.FMBegehung
Imports TORTERIO.Localization.TranslationExtension


Public Class ucPruefungen

    Private Sub ucTaetigkeiten_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

    End Sub

    ''' <summary>
    ''' Only the column is shown or hidden here, and nothing is written back to the view model, so a
    ''' later DataContext change applies ShowImages again.
    ''' </summary>
    Private Sub chkShowImages_Click(sender As Object, e As RoutedEventArgs) Handles chkShowImages.Click
        If chkShowImages.IsChecked.GetValueOrDefault Then
            colImage.Visibility = Windows.Visibility.Visible

        Else
            colImage.Visibility = Windows.Visibility.Collapsed

        End If
    End Sub

    Private Sub TextBox_TextChanged(sender As Object, e As TextChangedEventArgs)

    End Sub

    ''' <summary>
    ''' ShowImages is read once for each DataContext change, so later changes to it on the same view
    ''' model are not followed. A DataContext of any other type leaves the column as it is.
    ''' </summary>
    Private Sub ucPruefungen_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If Me.DataContext IsNot Nothing AndAlso TypeOf (Me.DataContext) Is PruefungenViewModel Then
            If CType(Me.DataContext, PruefungenViewModel).ShowImages Then
                colImage.Visibility = Windows.Visibility.Visible


            Else
                colImage.Visibility = Windows.Visibility.Collapsed

            End If
        End If
    End Sub

    ''' <summary>
    ''' A previous size of 0x0, as on the first layout, gives 0/0 = NaN and counts as landscape.
    ''' Moving from there to 600x800 (ratio 0.75) sets 500, and moving from 0.75 to 1200x800 (ratio
    ''' 1.5) sets 300. A ratio of exactly 1 counts as landscape.
    ''' </summary>
    Private Sub ucPruefungen_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        Dim oldratio As Double = e.PreviousSize.Width / e.PreviousSize.Height
        Dim newratio As Double = e.NewSize.Width / e.NewSize.Height
        If oldratio >= 1 OrElse Double.IsNaN(oldratio) Then
            If newratio < 1 Then
                'portrait
                rowDefEdit.Height = New GridLength(500)
            End If
            Return
        End If
        ' Only a change of orientation resizes the row, so any height set while the orientation
        ' stays the same is kept.
        If oldratio < 1 AndAlso newratio >= 1 Then
            'landscape
            rowDefEdit.Height = New GridLength(300)
        End If
    End Sub

    ''' <summary>
    ''' Header text is compared to each CONFIG_VALUE without regard to case, and only the configured
    ''' value is trimmed. Matching columns are collapsed, and none are made visible again here.
    ''' </summary>
    Private Sub HideCollumns(bg_typ_id As String)
        Dim dt As DataTable = DBLayer.GetColumnsToHide(DBLayer.DataSource, bg_typ_id)
        For Each col As DataGridColumn In dgPruef.Columns
            For Each HideCol As DataRow In dt.Rows
                If col.Header?.ToString.ToUpper = HideCol("CONFIG_VALUE").ToString.ToUpper.Trim Then
                    col.Visibility = Visibility.Collapsed

                End If
            Next


        Next



    End Sub


    ''' <summary>
    ''' The link prefix is the Auftraglink config entry for the tour type. For a tour the type comes
    ''' from the view model's BG_RG_Typ; otherwise it comes from the RG_TYP_ID of the tour row found
    ''' by Element.RgId.
    ''' </summary>
    Private Sub Auftragsnummer_Click(sender As Object, e As RoutedEventArgs)
        Try

            If Me.DataContext IsNot Nothing AndAlso TypeOf (Me.DataContext) Is PruefungenViewModel Then
                Dim vm As PruefungenViewModel = CType(Me.DataContext, PruefungenViewModel)
                Dim auftraglink As String = ""
                If vm.IsRundgang Then
                    auftraglink = DBLayer.SelectConfig(DBLayer.DataSource, DBLayer.ConfigKeys.Auftraglink, CType(vm.BG_RG_Typ, Integer))
                Else
                    If vm.Element IsNot Nothing Then
                        'muss in der DB per RG-ID gesucht werden welcher RGTYP es ist
                        Dim dt As DataTable = DBLayer.SelectRundgang(DBLayer.DataSource, vm.Element.RgId)
                        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                            Dim rgType As RundgangArt = CType(dt.Rows(0)("RG_TYP_ID"), Integer)
                            auftraglink = DBLayer.SelectConfig(DBLayer.DataSource, DBLayer.ConfigKeys.Auftraglink, rgType)
                        End If

                    End If

                End If
                ' The link stays empty when no tour row is found, when Element is Nothing, or when
                ' the lookup returns an empty string.
                If auftraglink = String.Empty Then
                    MsgBox("Es wurde kein Auftragslink gefunden!")
                Else
                    ' The clicked link's DataContext is the row view, and Row is resolved late-bound.
                    Dim AuftragsNr As String = sender.DataContext.Row("AuftragID").ToString
                    If AuftragsNr <> String.Empty Then
                        ' The URL is plain concatenation, so a prefix ending in "id=" with
                        ' AuftragID 4711 opens "id=4711".
                        Process.Start(auftraglink + AuftragsNr)
                    Else
                        MsgBox("Es wurde kein AuftragsID gefunden!")
                    End If
                End If
            End If

        Catch ex As Exception
            ' Any failure, including the late-bound Row lookup or Process.Start, is reported
            ' through LogHandler rather than thrown.
            LogHandler.ShowError(GetType(ucPruefungen), "Fehler beim Öffnen des Links." + ControlChars.NewLine + ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' This follows the same lookup as Auftragsnummer_Click, but it fires only when exactly one
    ''' cell is selected and that cell's column header equals "Auftragsnummer".
    ''' </summary>
    Private Sub dgAuftrag_CellClick(sender As Object, e As SelectedCellsChangedEventArgs) Handles dgAuftraege.SelectedCellsChanged
        Try
            If dgAuftraege.SelectedCells.Count = 1 Then
                If dgAuftraege.SelectedCells(0).Column.Header = "Auftragsnummer" AndAlso Me.DataContext IsNot Nothing AndAlso TypeOf (Me.DataContext) Is PruefungenViewModel Then
                    Dim vm As PruefungenViewModel = CType(Me.DataContext, PruefungenViewModel)
                    Dim auftraglink As String = ""
                    If vm.IsRundgang Then
                        auftraglink = DBLayer.SelectConfig(DBLayer.DataSource, DBLayer.ConfigKeys.Auftraglink, CType(vm.BG_RG_Typ, Integer))
                    Else
                        If vm.Element IsNot Nothing Then
                            'muss in der DB per RG-ID gesucht werden welcher RGTYP es ist
                            Dim dt As DataTable = DBLayer.SelectRundgang(DBLayer.DataSource, vm.Element.RgId)
                            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                                Dim rgType As RundgangArt = CType(dt.Rows(0)("RG_TYP_ID"), Integer)
                                auftraglink = DBLayer.SelectConfig(DBLayer.DataSource, DBLayer.ConfigKeys.Auftraglink, rgType)


                            End If

                        End If

                    End If
                    ' Unlike the click handler, an empty grid also leads to the "no link" message.
                    If auftraglink <> String.Empty AndAlso dgAuftraege.Items.Count > 0 Then

                        ' Item is the selected row's view, and Row and AuftragID are resolved
                        ' late-bound at run time.
                        Dim AuftragsNr As String = dgAuftraege.SelectedCells(0).Item.Row("AuftragID").ToString

                        If AuftragsNr <> String.Empty Then
                            auftraglink += AuftragsNr
                            Process.Start(auftraglink)
                        Else
                            MsgBox("Es wurde kein AuftragsID gefunden!")
                        End If

                    Else
                        MsgBox("Es wurde kein Auftragslink gefunden!")
                    End If
                End If
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(ucPruefungen), "Fehler beim Öffnen des Links." + ControlChars.NewLine + ex.Message, ex)
        End Try
    End Sub

End Class
