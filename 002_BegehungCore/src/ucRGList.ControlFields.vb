Imports TORTERIO.ADGV

Partial Public Class ucRGList
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' These two fields are Public, unlike the Friend members, so code outside this assembly can
    ''' read them, subscribe to their events or swap in another control. Assigning a new instance to
    ''' a WithEvents field moves every Handles-bound handler from the old control to the new one.
    ''' </summary>
    Public WithEvents cmbListType As Windows.Forms.ComboBox
    Public WithEvents dgAnlagenList As TORTERIO.ADGV.AdvancedDataGridView

    ''' <summary>
    ''' Auto-property with no initializer, so it stays Nothing until a caller assigns a row; check
    ''' for Nothing before reading any column. DataRow is a reference type, so edits made through
    ''' this property change the row inside its own DataTable.
    ''' </summary>
#If False Then ' repeat of ucRGList.RoomsAndPersons.vb's m_rgabschn, out of the build
    Public Property m_rgabschn As DataRow
#End If

End Class
