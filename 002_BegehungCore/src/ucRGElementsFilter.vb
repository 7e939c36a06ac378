' A user control that shows and extends an element filter for the id held in RGId. Setting RGId
' loads two filter tables for that id from the project's default data source and binds the first
' one to the grid. On Load, outside the designer, it fills the application-space combo and the
' fixed lookup for the edit-type column. Both add buttons open a selection dialog and reload the
' filter after a positive result, so the grid shows the new rows.
Imports TORTERIO
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
Imports DOX.Framework.Core

Public Class ucRGElementsFilter

    Private m_ds As TORTERIODataSource
    Private m_RGId As Guid
    Private m_FilterElements As DataTable

    Private m_FilterElementsDOX As DataTable

    Public Property RGId As Guid
        Get
            Return m_RGId
        End Get
        Set(value As Guid)
            ' The setter reloads at once, so RGId may be assigned before Load has run.
            m_RGId = value
            LoadFilter()
        End Set
    End Property

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Only the columns defined in the designer appear when a table is bound, not one column
        ' per table field.
        dgFilter.AutoGenerateColumns = False

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Private Sub ucRGElementsFilter_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The designer skips this branch, so it never calls into XMLProject.
        If Not DesignMode Then
            m_ds = XMLProject.ActiveProject.DefaultDataSource
            LoadAppSpaces()
            LoadEditTypes()
        End If
    End Sub

    Private Sub LoadFilter()
        ' Load may not have run yet when RGId is set, so the data source is fetched here as well.
        If m_ds Is Nothing Then
            m_ds = XMLProject.ActiveProject.DefaultDataSource
        End If
        m_FilterElements = DBLayer.SelectRGElementFilter(m_ds, m_RGId)
        m_FilterElementsDOX = DBLayer.SelectRGElementFilterDOX(m_ds, m_RGId)

        dgFilter.DataSource = m_FilterElements
    End Sub

    Private Sub LoadAppSpaces()
        Try
            ' When there are no application spaces, the combo and the DOX button are both
            ' disabled, so that click handler cannot run from the button.
            If Infrastructure.AppSpaces IsNot Nothing AndAlso Infrastructure.AppSpaces.Count > 0 Then
                cmbAppSpaces.DisplayMember = "Name"
                cmbAppSpaces.DataSource = Infrastructure.AppSpaces.Values.ToArray()


            Else
                cmbAppSpaces.Enabled = False
                cmdAddDOXElements.Enabled = False
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(ucRGElementsFilter), "Fehler beim laden der Applikationsbereiche.", ex)
        End Try
    End Sub


    Private Sub LoadEditTypes()
        ' Grid cells in colEditType store the integer id (1 to 3) and display the matching name.
        Dim dt As New DataTable
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("name", GetType(String))
        dt.Columns.Add("type", GetType(String))
        Dim nrow As DataRow = dt.NewRow
        nrow("id") = 1
        nrow("name") = "Sicherheitsfachkraft Raumbewertung"
        dt.Rows.Add(nrow)
        nrow = dt.NewRow
        nrow("id") = 2
        nrow("name") = "B1300 Gebäudeelement"
        dt.Rows.Add(nrow)
        nrow = dt.NewRow
        nrow("id") = 3
        nrow("name") = "B1300 Prüfeintrag"
        dt.Rows.Add(nrow)

        colEditType.DataSource = dt
        colEditType.DisplayMember = "name"
        colEditType.ValueMember = "id"

    End Sub

    Private Sub cmdSelectNodes_Click(sender As Object, e As EventArgs) Handles cmdSelectNodes.Click
        Dim dlg As FDialogContainer = FDialogContainer.CreateDialog(New ucFMSTreeSelector, "Elementfilter bearbeiten...")
        If dlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            Dim selector As ucFMSTreeSelector = CType(dlg.Control, ucFMSTreeSelector)
            For Each tNode As FmsTreeNodes.cFMSTreeNode In selector.SelectedNodes.Values
                ' This matches on RKV_ID in the loaded table. If three nodes are selected and one
                ' is already in the filter, only two rows are inserted.
                Dim newRow() As DataRow = m_FilterElements.Select("RKV_ID='" & tNode.RKVId & "'")
                If newRow Is Nothing OrElse newRow.Length = 0 Then
                    DBLayer.InsertRGElementFilter(m_ds, m_RGId, tNode.ID, tNode.ClassId, tNode.RKVId, 49)
                End If
            Next
            ' The reload runs once after all inserts, so the duplicate check above works against
            ' the table as it was before the dialog.
            LoadFilter()
        End If
    End Sub

    Private Sub cmdAddDOXElements_Click(sender As Object, e As EventArgs) Handles cmdAddDOXElements.Click
        Try
            If cmbAppSpaces.SelectedItem IsNot Nothing Then
                Dim anyAS As ApplicationSpace = CType(cmbAppSpaces.SelectedItem, ApplicationSpace)

                Dim dlg As FDialog = FDialog.CreateDialog(Of DOXElementFilterEdit, DOXElementFilterEditViewModel)("Elemente wählen...", anyAS.UnityContainer, True)
                Dim vModel = CType(dlg.UIPart.ViewModel, DOXElementFilterEditViewModel)

                Dim selectedNodes = vModel.SelectionTreeViewModel

                ' This handler writes nothing itself. It only reloads the filter when the dialog
                ' returns true.
                If dlg.ShowDialog(Me.ParentForm.Handle) Then
                    LoadFilter()
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(ucRGElementsFilter), "Fehler beim laden der Geräte / Elementauswahl." & vbNewLine & ex.Message, ex)
        End Try

    End Sub
End Class
