' Dialog form that collects a description, a type, a kind lookup value, start, end and assignment
' dates, a duration, a remark and an Erstbegehung flag, either blank for a new entry or prefilled
' through ShowDialogEdit. On load, the type combo is bound to DBLayer.SelectRundgangArten. Each
' type change reloads the lcbArt lookup for that type and, until the user edits the description,
' regenerates the description text. The lcbArt selection is copied into Art only while
' m_AllowChanges is True, and rows loaded into the lookup are highlighted or dropped according to
' FilterArten. A customer setting reorders and hides panels, and OK closes with DialogResult.OK
' only when ValidateChildren passes.
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class FNewRG

    Private m_ds As TORTERIO.XMLStructure.TORTERIODataSource

    Private m_AllowChanges As Boolean = True

    Property Beschreibung() As String
        Get
            Return txtBeschreibung.Text
        End Get
        Set(ByVal Value As String)
            txtBeschreibung.Text = Value
        End Set
    End Property
    Property BeschreibungLang() As String
        Get
            Return txtBeschrLang.Text
        End Get
        Set(ByVal Value As String)
            txtBeschrLang.Text = Value
        End Set
    End Property
    Property Typ() As Integer
        Get
            ' CType of a Nothing SelectedValue yields 0, so with no type selected this returns 0
            ' instead of throwing.
            Return CType(cmbTyp.SelectedValue, Integer)
        End Get
        Set(ByVal Value As Integer)
            cmbTyp.SelectedValue = Value
        End Set
    End Property

    Private _Art As String

    Property Art() As String
        Get
            Return _Art
        End Get
        Set(ByVal Value As String)
            _Art = Value
        End Set
    End Property

    Private _FilterArten As Boolean = False

    Property FilterArten As Boolean
        Get
            Return _FilterArten
        End Get
        Set(ByVal Value As Boolean)
            _FilterArten = Value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the BeginnDatum
    ''' </summary>
    ''' <value>Property Value as <c>System.Nullable(Of date)</c></value>
    ''' <returns>Returns Property Value as <c>System.Nullable(Of date)</c></returns>
    ''' <remarks>Is NULL when UNCHECKED</remarks>
    Property BeginnDatum() As System.Nullable(Of Date)
        Get
            BeginnDatum = dpBeginn.Value
        End Get
        Set(ByVal Value As System.Nullable(Of Date))
            If Value.HasValue Then
                dpBeginn.Value = Value.Value
            Else
                dpBeginn.Checked = False
            End If

        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the EndeDatum
    ''' </summary>
    ''' <value>Property Value as <c>System.Nullable(Of date)</c></value>
    ''' <returns>Returns Property Value as <c>System.Nullable(Of date)</c></returns>
    ''' <remarks>Is NULL when UNCHECKED</remarks>
    Property EndeDatum() As System.Nullable(Of Date)
        Get
            EndeDatum = dpEnde.Value
        End Get
        Set(ByVal Value As System.Nullable(Of Date))
            If Value.HasValue Then
                dpEnde.Value = Value.Value
            Else
                dpEnde.Checked = False
            End If

        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the BeaufAmDatum
    ''' </summary>
    ''' <value>Property Value as <c>System.Nullable(Of date)</c></value>
    ''' <returns>Returns Property Value as <c>System.Nullable(Of date)</c></returns>
    ''' <remarks>Is NULL when UNCHECKED</remarks>
    Property BeaufAmDatum() As System.Nullable(Of Date)
        Get
            ' Unlike the setters of the other two date properties, this getter consults Checked
            ' itself and returns Nothing for a cleared picker, and the setter re-checks the picker
            ' whenever a value is supplied.
            If dpBeaufAm.Checked Then
                BeaufAmDatum = dpBeaufAm.Value
            Else
                BeaufAmDatum = Nothing
            End If
        End Get
        Set(ByVal Value As System.Nullable(Of Date))
            If Value.HasValue Then
                dpBeaufAm.Value = Value.Value
                dpBeaufAm.Checked = True
            Else
                dpBeaufAm.Checked = False
            End If

        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the Dauer
    ''' </summary>
    ''' <value>Property Value as <c>System.TimeSpan</c></value>
    ''' <returns>Returns Property Value as <c>System.TimeSpan</c></returns>
    ''' <remarks></remarks>
    Property Dauer() As TimeSpan
        Get
            ' Both spinner values are truncated to whole numbers, and seconds are always dropped.
            Return New TimeSpan(Convert.ToInt32(numDauerStunden.Value), Convert.ToInt32(numDauerMinuten.Value), 0)
        End Get
        Set(ByVal Value As TimeSpan)
            ' Whole days are folded into hours, so 1 day 3 h 15 min becomes 27 hours and 15
            ' minutes. Negative days count as 0, and the result is capped at the spinner's Maximum
            ' so the assignment cannot go out of range.
            numDauerStunden.Value = Math.Min(Math.Max(Value.Days, 0) * 24 + Value.Hours, numDauerStunden.Maximum)
            numDauerMinuten.Value = Value.Minutes
        End Set
    End Property

    Property Erstbegehung() As Boolean
        Get
            Return cbErstbegehung.Checked
        End Get
        Set(value As Boolean)
            cbErstbegehung.Checked = value
        End Set
    End Property

    Private ReadOnly Property Customer As String
        Get
            ' Reads the customer key from the property service, with an empty-string default.
            ' Every caller lowercases it, so the comparison ignores case.
            Return TORTERIO.PropertyService.Get(Of String)("RKVView.Costumer", "")
        End Get
    End Property

    Public Sub New(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource)
        InitializeComponent()
        Me.Text = TORTERIO.BLL.Localization.TORTERIOResourceManager.SR.GetResource("BGH.DialogHeader$NEWRG")
        Me.Label2.Text = TORTERIO.BLL.Localization.TORTERIOResourceManager.SR.GetResource("BGH.Text$RUNDGANGSTYP")
        Me.Label4.Text = TORTERIO.BLL.Localization.TORTERIOResourceManager.SR.GetResource("BGH.Text$RUNDGANGSART")

        m_ds = ds
        ' The lookup's inner selector raises this event, so the Art mirror also follows selections
        ' made in code, unless m_AllowChanges suppresses it.
        AddHandler Me.lcbArt.cmbInternal.SelectionChanged, AddressOf lcbArt_SelectionChanged

        AddHandler Me.lcbArt.DataLoaded, AddressOf OnlcbArt_Loaded

    End Sub

    Private Sub FNewRG_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The guard matters because ShowDialogEdit calls this handler directly before ShowDialog
        ' raises Load again. Without it, the type list would be re-bound and the selected type
        ' lost.
        If Me.cmbTyp.DataSource Is Nothing Then
            Me.cmbTyp.DisplayMember = "NAME"
            Me.cmbTyp.ValueMember = "RG_TYP_ID"
            Me.cmbTyp.DataSource = DBLayer.SelectRundgangArten(m_ds)
        End If
        LoadDesign()
    End Sub
    Private Sub OnlcbArt_Loaded(sender As Object, e As EventArgs)
        ' Runs only when the lookup is backed by a DataView. It adds a Brush column, paints the
        ' rows whose lowercased ID is in the listed set, and, when FilterArten is set, marks every
        ' other row as deleted.
        If (TypeOf (lcbArt.InternalComboBox.ItemsSource) Is DataView) Then
            Dim viewInternCmbSource As DataView = lcbArt.InternalComboBox.ItemsSource
            viewInternCmbSource.Table.Columns.Add("BackgroundColor", GetType(Brush))

            For Each row As DataRow In viewInternCmbSource.Table.Rows
                Select Case row("ID").ToString.ToLower
                    Case "0b54cda0-cb75-41c0-86df-13cdcd9e742a",
                        "bb6a9d95-1471-4f2d-bb93-cf8fb933c7bf",
                        "4f3e6244-8f21-4a5a-a067-102e56cc51b5",
                        "4b3f05bf-2204-4a14-8dec-716092c8f3e6"
                        row("BackgroundColor") = Brushes.Yellow

                    Case Else
                        If FilterArten Then
                            'row.delete uebernimmt changestate.delete
                            row.Delete()
                        End If

                End Select
            Next

            ' Committing the changes physically removes the rows marked deleted, so they vanish
            ' from the combo. Deleting only marks them, which is also why the loop above can keep
            ' enumerating Rows.
            viewInternCmbSource.Table.AcceptChanges()
        End If
    End Sub
    Private Sub LoadDesign()
        ' For this customer the kind, remark, timing and duration panels move to the front, the
        ' type and description panels are removed, and the search and add buttons and the
        ' assignment-date picker are hidden.
        If Customer.ToLower = "solvalix_brandschutz" Then
            Me.flpControls.Controls.SetChildIndex(pElementArt, 0)
            lcbArt.btnSearch.Visibility = Windows.Visibility.Collapsed
            lcbArt.btnAddLookupValue.Visibility = Windows.Visibility.Collapsed

            Me.flpControls.Controls.SetChildIndex(pBemerkung, 1)
            Me.flpControls.Controls.SetChildIndex(pWann, 2)
            Me.flpControls.Controls.SetChildIndex(pDauer, 3)

            Me.flpControls.Controls.Remove(Me.pElementTyp)
            Me.flpControls.Controls.Remove(Me.pBeschreibung)

            dpBeaufAm.Visible = False
            Label9.Visible = False

        Else
            'Flag hinzugefügt um speziell Brandschau selektierte Rgn anzuzeigen
            Me.flpControls.Controls.Remove(Me.pErstbegehung)

        End If

    End Sub
    Private Sub LoadRundgangsarten()
        If Customer.ToLower = "solvalix_brandschutz" Then
            lcbArt.ShowEmptyElement = False
        End If
        lcbArt.SelectedValuePath = "ID"
        lcbArt.DisplayMemberPath = "WERT"
        lcbArt.LookupBereich = "Rundgangsart"
        ' The kind lookup is scoped by the current type, so it must be reloaded whenever Typ
        ' changes.
        lcbArt.LookupSubBereich = Typ
    End Sub
    Private Sub lcbArt_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If m_AllowChanges Then
            ' A null SelectedValue leaves Art as Nothing through the null-conditional call.
            Art = lcbArt.SelectedValue?.ToString
        End If

    End Sub
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        If ValidateChildren() Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    Public Function ShowDialogEdit(ByVal beschreibung As String, ByVal typ As Integer, ByVal art As String, ByVal beginnDatum As Date?, ByVal endeDatum As Date?, ByVal beaufDatum As Date?, ByVal dauer As TimeSpan, ByVal bemerkung As String, ByVal erstbegehung As Boolean) As Windows.Forms.DialogResult
        ' Order matters. Setting Beschreibung first raises TextChanged, which sets m_TextChanged,
        ' as long as the text actually changes. After that, the type change caused by Typ neither
        ' overwrites the description nor reloads the kinds, which is why LoadRundgangsarten is
        ' called explicitly.
        Me.cmbTyp.Enabled = False
        Me.Beschreibung = beschreibung
        ' Binds the type data source so that the Typ setter below can find the value.
        FNewRG_Load(Me, System.EventArgs.Empty)
        Me.Typ = typ
        ' art must not be Nothing, because ToString is called on it.
        Me.Art = art.ToString
        ' Suppresses the SelectionChanged mirror while the lookup reloads, so the reload cannot
        ' replace the Art passed in before it is reselected.
        m_AllowChanges = False
        LoadRundgangsarten()
        lcbArt.SelectedValue = Me.Art
        m_AllowChanges = True

        Me.BeginnDatum = beginnDatum
        Me.EndeDatum = endeDatum
        Me.BeaufAmDatum = beaufDatum
        Me.Dauer = dauer
        Me.BeschreibungLang = bemerkung
        Me.Erstbegehung = erstbegehung

        Return Me.ShowDialog
    End Function

    Private Sub FNewRG_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Validating
    End Sub

    Private Sub ElementHost2_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ElementHost2.Validating
        ' Triggered by ValidateChildren from the OK button. Cancelling keeps the dialog open and
        ' shows an error icon whose text is built from the localized label.
        If lcbArt.SelectedValue Is Nothing Then
            e.Cancel = True
            errPro.SetIconAlignment(ElementHost2, ErrorIconAlignment.MiddleLeft)
            errPro.SetError(ElementHost2, String.Format("Bitte füllen Sie die {0} aus.", Label4.Text))
        Else
            errPro.SetError(ElementHost2, String.Empty)
        End If
    End Sub

    Private Sub txtBeschreibung_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles txtBeschreibung.Validating
        ' Only an exactly empty string fails, so text consisting of spaces passes.
        If txtBeschreibung.Text = String.Empty Then
            e.Cancel = True
            errPro.SetIconAlignment(txtBeschreibung, ErrorIconAlignment.MiddleLeft)
            errPro.SetError(txtBeschreibung, "Bitte füllen Sie die Beschreibung aus.")
        Else
            errPro.SetError(txtBeschreibung, String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Set once the user edits the description. From then on, type changes neither rewrite the
    ''' description nor reload the kind lookup.
    ''' </summary>
    Private m_TextChanged As Boolean = False
    Private Sub cmbTyp_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmbTyp.SelectedIndexChanged
        If Not m_TextChanged AndAlso cmbTyp.SelectedItem IsNot Nothing Then
            m_DisableEvent = True
            LoadRundgangsarten()
            If Customer.ToLower = "solvalix_brandschutz" Then
                ' The generated text is the type's display name plus today's date in yyyy.MM.dd
                ' format. Other customers get a "Rundgang " prefix in front of it.
                txtBeschreibung.Text = cmbTyp.SelectedItem(cmbTyp.DisplayMember) & " " & Now.ToString("yyyy.MM.dd")
            Else
                txtBeschreibung.Text = "Rundgang " & cmbTyp.SelectedItem(cmbTyp.DisplayMember) & " " & Now.ToString("yyyy.MM.dd")
            End If

            ' m_DisableEvent stays True only around the generated assignment, so the TextChanged
            ' it raises is not counted as a user edit.
            m_DisableEvent = False

        End If
    End Sub

    Private m_DisableEvent As Boolean = False
    Private Sub txtBeschreibung_TextChanged(sender As Object, e As System.EventArgs) Handles txtBeschreibung.TextChanged
        If Not m_DisableEvent Then
            m_TextChanged = True
        End If
    End Sub

    Private Sub cmbTyp_DrawItem(sender As Object, e As DrawItemEventArgs) Handles cmbTyp.DrawItem
        ' Only the background and focus rectangle are drawn here. No item text is painted by this
        ' handler.
        e.DrawBackground()
        e.DrawFocusRectangle()

    End Sub
End Class
