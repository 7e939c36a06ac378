' More host pieces Begehung.Core calls (localisation, persons, FM object layer, list views,
' documents, progress window, fixed ids). Missing from the code base; written from its callers.
Imports System.Windows
Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL.Localization
    ''' <summary>Texts by key "Area.Kind$KEY" from table LocalizationResources; without an entry the
    ''' key's part after "$" stands.</summary>
    Public Class ResourceManager
        Private ReadOnly m_Cache As New Dictionary(Of String, String)

        Public Function GetResource(key As String) As String
            SyncLock m_Cache
                If Not m_Cache.ContainsKey(key) Then
                    Dim v As Object = Nothing
                    Dim ds = FMBegehung.DataSource
                    If ds IsNot Nothing Then
                        Try
                            v = ds.GetValue("SELECT RESOURCE_VALUE FROM LocalizationResources WHERE RESOURCE_KEY = @k", ds.GetNewParameter("@k", key))
                        Catch ex As Exception
                            LogHandler.LogError(GetType(ResourceManager), "GetResource " & key, ex)
                        End Try
                    End If
                    m_Cache(key) = If(v Is Nothing OrElse IsDBNull(v), key.Substring(key.IndexOf("$"c) + 1), v.ToString())
                End If
                Return m_Cache(key)
            End SyncLock
        End Function
    End Class

    Public Class TORTERIOResourceManager
        Public Shared ReadOnly Property SR As New ResourceManager
    End Class

    Public NotInheritable Class SR
        Public Shared Function GetResource(key As String) As String
            Return TORTERIOResourceManager.SR.GetResource(key)
        End Function
    End Class

    ''' <summary>A visibility kept as text resource ("Collapsed", "Hidden"; else Visible).</summary>
    Public Class XamlResManVis
        Public Shared Function GetResourceVisibility(key As String) As Visibility
            Dim v As Visibility
            Return If([Enum].TryParse(TORTERIOResourceManager.SR.GetResource(key), True, v), v, Visibility.Visible)
        End Function
    End Class
End Namespace

Namespace Global.TORTERIO.BLL.Persons
    ''' <summary>Picks persons (PNR) from the person table; PNRs/Names are joined by ";".</summary>
    Public Class PersonSelector
        Public Enum FormContent
            AllPersons
            AssignedPersons
        End Enum
        Public Enum FormInitialState
            StandarViewChosen
        End Enum
        Public Enum ExternalActions
            None
            CanSelectPersons
        End Enum

        Public Shared Property TableName As String = "T_FMS_PERSON"
        Public Shared Property TypTableName As String = "T_FMS_PERSON_TYP"
        Private ReadOnly m_ds As TORTERIODataSource
        Private ReadOnly m_Max As Integer
        Public Property PNRs As String
        Public Property Names As String

        Public Sub New(pnrs As Object, maxCount As Integer, ds As TORTERIODataSource, content As Object, state As Object, actions As Object, filter As Object)
            Me.PNRs = If(pnrs Is Nothing OrElse IsDBNull(pnrs), String.Empty, pnrs.ToString())
            m_Max = maxCount
            m_ds = ds
        End Sub

        Public Function ShowSelector(owner As System.Windows.Forms.IWin32Window) As System.Windows.Forms.DialogResult
            Dim persons = m_ds.RunQuery("SELECT PNR, NAME FROM " & TableName & " ORDER BY NAME")
            Dim chosen = PNRs.Split(";"c).ToList()
            Using f As New System.Windows.Forms.Form With {.Text = "Personen", .Width = 360, .Height = 420}
                Dim lst As New System.Windows.Forms.CheckedListBox With {.Dock = System.Windows.Forms.DockStyle.Fill, .CheckOnClick = True, .Name = "lstPersons"}
                For Each r As DataRow In persons.Rows
                    lst.Items.Add(New KeyValuePair(Of String, String)(r("PNR").ToString(), r("NAME").ToString()), chosen.Contains(r("PNR").ToString()))
                Next
                lst.DisplayMember = "Value"
                Dim ok As New System.Windows.Forms.Button With {.Text = "OK", .Dock = System.Windows.Forms.DockStyle.Bottom, .DialogResult = System.Windows.Forms.DialogResult.OK}
                f.Controls.Add(lst)
                f.Controls.Add(ok)
                f.AcceptButton = ok
                Dim res = f.ShowDialog(owner)
                If res = System.Windows.Forms.DialogResult.OK Then
                    Dim sel = lst.CheckedItems.Cast(Of KeyValuePair(Of String, String)).Take(m_Max).ToList()
                    PNRs = String.Join(";", sel.Select(Function(x) x.Key))
                    Names = String.Join(";", sel.Select(Function(x) x.Value))
                End If
                Return res
            End Using
        End Function
    End Class
End Namespace

Namespace Global.TORTERIO.BLL
    Public Class FMPerson
        ''' <summary>"A1;B2" → "Name A, Name B" (outSep) from the person table.</summary>
        Public Shared Function PNRs2Names(ds As TORTERIODataSource, pnrs As Object, sep As String, Optional table As String = "T_FMS_PERSON", Optional outSep As String = ", ") As String
            If pnrs Is Nothing OrElse IsDBNull(pnrs) OrElse pnrs.ToString() = "" Then Return String.Empty
            Dim names As New List(Of String)
            For Each p In pnrs.ToString().Split({sep}, StringSplitOptions.RemoveEmptyEntries)
                Dim n = ds.GetValue("SELECT NAME FROM " & table & " WHERE PNR = @p", ds.GetNewParameter("@p", p))
                names.Add(If(n Is Nothing OrElse IsDBNull(n), p, n.ToString()))
            Next
            Return String.Join(outSep, names)
        End Function
    End Class

    ''' <summary>Objects and properties (Liegenschaften) of the FM register for the list screens.</summary>
    Public Class FMObjektLayer

        Public Shared Function GetAlleObjekteMitLiegenschaften(ds As TORTERIODataSource, withDeleted As Boolean, Optional filter As String = "") As DataTable
            Return ds.RunQuery("SELECT 'Objekt' AS Objekttyp, l.NAME AS Wirtschaftskoerper, o.NAME AS ObjektBezeichnung, o.ADRESSE AS Adresse, o.RKV_ID AS RKVID, l.LIEGID, o.OBJID " &
                               "FROM T_OBJEKT o JOIN T_LIEGENSCHAFT l ON l.LIEGID = o.LIEGID WHERE o.GELOESCHT = 0 OR @del = 1", ds.GetNewParameter("@del", If(withDeleted, 1, 0)))
        End Function

        ''' <summary>Properties as rows shaped like objects (Objekttyp 'Liegenschaft').</summary>
        Public Shared Function GetAlleLiegenschaftenFakeObjekte(ds As TORTERIODataSource, withDeleted As Boolean, Optional filter As String = "") As DataTable
            Return ds.RunQuery("SELECT 'Liegenschaft' AS Objekttyp, l.NAME AS Wirtschaftskoerper, l.NAME AS ObjektBezeichnung, l.ADRESSE AS Adresse, l.RKV_ID AS RKVID, l.LIEGID, '' AS OBJID " &
                               "FROM T_LIEGENSCHAFT l WHERE l.GELOESCHT = 0 OR @del = 1", ds.GetNewParameter("@del", If(withDeleted, 1, 0)))
        End Function
    End Class

    ''' <summary>Column layout of a list per user (table T_LISTENANSICHT).</summary>
    Public Class FMWPFLayer
        Public Shared Sub ApplyListenansicht(ds As TORTERIODataSource, provider As String, list As String, uid As Integer, dgv As System.Windows.Forms.DataGridView)
            Dim t = ds.RunQuery("SELECT SPALTE, EIGENSCHAFT, WERT FROM T_LISTENANSICHT WHERE PROVIDER = @p AND LISTE = @l AND UID = @u",
                                ds.GetNewParameter("@p", provider), ds.GetNewParameter("@l", list), ds.GetNewParameter("@u", uid))
            For Each r As DataRow In t.Rows
                If Not dgv.Columns.Contains(r("SPALTE").ToString()) Then Continue For
                Dim c = dgv.Columns(r("SPALTE").ToString())
                Select Case r("EIGENSCHAFT").ToString()
                    Case "Width" : c.Width = CInt(r("WERT"))
                    Case "Index" : c.DisplayIndex = Math.Min(CInt(r("WERT")), dgv.Columns.Count - 1)
                    Case "Visible" : c.Visible = CBool(r("WERT"))
                End Select
            Next
        End Sub

        Public Shared Sub SaveListenansicht(ds As TORTERIODataSource, provider As String, list As String, uid As Integer, column As String, prop As String, value As String)
            Dim prm = {ds.GetNewParameter("@p", provider), ds.GetNewParameter("@l", list), ds.GetNewParameter("@u", uid), ds.GetNewParameter("@s", column), ds.GetNewParameter("@e", prop), ds.GetNewParameter("@w", value)}
            ds.ExcecuteNonQuery("DELETE FROM T_LISTENANSICHT WHERE PROVIDER = @p AND LISTE = @l AND UID = @u AND SPALTE = @s AND EIGENSCHAFT = @e", prm.Take(5).ToArray())
            ds.ExcecuteNonQuery("INSERT INTO T_LISTENANSICHT (PROVIDER, LISTE, UID, SPALTE, EIGENSCHAFT, WERT) VALUES (@p, @l, @u, @s, @e, @w)",
                {ds.GetNewParameter("@p", provider), ds.GetNewParameter("@l", list), ds.GetNewParameter("@u", uid), ds.GetNewParameter("@s", column), ds.GetNewParameter("@e", prop), ds.GetNewParameter("@w", value)})
        End Sub
    End Class

    ''' <summary>Document categories and kinds of the document register.</summary>
    Public Class FMDocuments
        Public Shared Function CreateCategory(ds As TORTERIODataSource, id As String, name As String, key As String, desc As String) As Boolean
            If CInt(ds.GetValue("SELECT COUNT(*) FROM T_DOC_KATEGORIE WHERE ID = @id", ds.GetNewParameter("@id", id))) > 0 Then Return True
            ds.ExcecuteNonQuery("INSERT INTO T_DOC_KATEGORIE (ID, NAME, SCHLUESSEL, BESCHREIBUNG) VALUES (@id, @n, @k, @d)",
                ds.GetNewParameter("@id", id), ds.GetNewParameter("@n", name), ds.GetNewParameter("@k", key), ds.GetNewParameter("@d", desc))
            Return True
        End Function

        Public Shared Function CreateWord(ds As TORTERIODataSource, category As Integer, id As Integer, name As String) As Boolean
            If CInt(ds.GetValue("SELECT COUNT(*) FROM T_DOC_ART WHERE KATEGORIE_ID = @c AND ID = @id", ds.GetNewParameter("@c", category), ds.GetNewParameter("@id", id))) > 0 Then Return True
            ds.ExcecuteNonQuery("INSERT INTO T_DOC_ART (KATEGORIE_ID, ID, NAME) VALUES (@c, @id, @n)", ds.GetNewParameter("@c", category), ds.GetNewParameter("@id", id), ds.GetNewParameter("@n", name))
            Return True
        End Function
    End Class

    Public Module FMCommonIter
        ''' <summary>All items of a tree (depth first) keyed by key(item).</summary>
        Public Function IterHDic(Of T, K)(items As IEnumerable, children As Func(Of T, IEnumerable), key As Func(Of T, K)) As IDictionary(Of K, T)
            Dim res As New Dictionary(Of K, T)
            For Each item As T In FMCommon.IterH(Of T)(items, children)
                res(key(item)) = item
            Next
            Return res
        End Function
    End Module
End Namespace

Namespace Global.TORTERIO
    ''' <summary>A small window with a text while work runs.</summary>
    Public Class WProgress
        Inherits Window
        Public Shared Function ShowProgress(text As String) As WProgress
            Dim w As New WProgress With {.Title = text, .Content = New System.Windows.Controls.TextBlock With {.Text = text, .Margin = New Thickness(20)},
                                         .SizeToContent = SizeToContent.WidthAndHeight, .WindowStartupLocation = WindowStartupLocation.CenterScreen}
            w.Show()
            Return w
        End Function
    End Class
End Namespace

Namespace Global.TORTERIO.Types
    Public Enum RGSTATI
        ANGELEGT = 10
        FREIGEGEBEN = 20
    End Enum
End Namespace

Namespace Global.Begehung.Core
    ''' <summary>Ids the host fixes for the kinds of rating lists.</summary>
    Public Class FixedGUIDs
        Public Class Begehung
            Public Shared ReadOnly Bewertungen As New Guid("8f1c2d1e-0b6a-4f4e-9a51-1d2b6e0c0a01")
            Public Shared ReadOnly Unterweisungen As New Guid("8f1c2d1e-0b6a-4f4e-9a51-1d2b6e0c0a02")
        End Class
    End Class

    ''' <summary>The host's dock window; FixSplitContainer keeps a split container's splitter.</summary>
    Public Class FDockContentTemplate
        Inherits System.Windows.Forms.Form
        Public Sub FixSplitContainer(sc As System.Windows.Forms.SplitContainer)
            sc.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        End Sub
    End Class
End Namespace

Namespace Global.DOX.Framework.Core.ModuleLayers.WI
    Public Enum GePruefArt
        Elektrisch = 1
        Mechanisch = 2
    End Enum
    Public Enum GePruefGrund
        Anlage = 1
        Betrieb = 2
        Instandsetzung = 3
    End Enum
End Namespace
