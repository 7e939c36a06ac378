Imports System.ComponentModel

''' <summary>
''' Base for view models: raises PropertyChanged and CloseDialog, and holds the data source that
''' subclasses query through m_ds.
''' </summary>
Public Class ViewModelBase
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Event wenn das entsprechende UI geschlossen wird
    ''' </summary>
    Public Event CloseDialog As EventHandler
    ''' <summary>
    ''' Aktuelle Datenquellen
    ''' </summary>
    Protected m_ds As TORTERIO.XMLStructure.TORTERIODataSource


    Public Sub New()
        ' Without an active project or a default data source, m_ds stays Nothing.
        If TORTERIO.XMLStructure.XMLProject.ActiveProject IsNot Nothing Then
            If TORTERIO.XMLStructure.XMLProject.ActiveProject.DefaultDataSource IsNot Nothing Then
                m_ds = TORTERIO.XMLStructure.XMLProject.ActiveProject.DefaultDataSource
            End If
        End If
    End Sub
    Public Sub New(ds As TORTERIO.XMLStructure.TORTERIODataSource)
        m_ds = ds
    End Sub
#Region "Interface INotifyPropertyChanges"
    Public Overridable Sub OnPropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
#End Region

    ''' <summary>
    ''' Registriert das View für den CloseDialog Event
    ''' </summary>
    Public Shared Sub RegisterClosed(ctrl As Windows.Controls.Control, closeDialogHandler As EventHandler)
        ' The handler waits in Tag until a DataContext arrives, so Tag must not be reused between
        ' this call and the DataContext change.
        ctrl.Tag = closeDialogHandler
        AddHandler ctrl.DataContextChanged, AddressOf OnRegisteredDataContextChanged
    End Sub

    Public Shared Sub OnRegisteredDataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs)
        ' The new DataContext must be a ViewModelBase and Tag must still hold the handler from
        ' RegisterClosed. Each DataContext change detaches the handler from the old view model
        ' and attaches it to the new one.
        Dim oldVm As ViewModelBase = TryCast(e.OldValue, ViewModelBase)
        If oldVm IsNot Nothing Then
            RemoveHandler oldVm.CloseDialog, CType(sender.Tag, EventHandler)
        End If
        If sender.DataContext IsNot Nothing Then
            AddHandler CType(sender.DataContext, ViewModelBase).CloseDialog, CType(sender.Tag, EventHandler)
        End If
    End Sub

    ''' <summary>
    ''' Close Event auslösen wenn das entsprechende UI geschlossen wird.
    ''' </summary>
    Public Overridable Sub OnCloseDialog(sender As Object, e As EventArgs)
        RaiseEvent CloseDialog(sender, e)
    End Sub

End Class
