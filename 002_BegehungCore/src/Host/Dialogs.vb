' The host's dialog frame (DOX.Framework.Core FDialog/DialogViewModel, FDialogContainer for
' WinForms controls). Missing from the code base; written from Begehung.Core's callers.
Imports System.Windows
Imports Microsoft.Practices.Unity
Imports TORTERIO.XMLStructure

Namespace Global.DOX.Framework.Core
    Public Interface IDialogUIPart
        Event CloseDialog As EventHandler
        Property CloseOnOK As Boolean
        Sub DialogClosing(sender As Object, e As ComponentModel.CancelEventArgs)
        Property DialogResult As Boolean?
        Property ViewModel As Object
    End Interface

    ''' <summary>View model of a dialog: OK/Cancel events close the hosting FDialog.</summary>
    Public Class DialogViewModel
        Implements ComponentModel.INotifyPropertyChanged
        Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
        Public Event OK As EventHandler
        Public Event Cancel As EventHandler
        Protected m_Container As IUnityContainer
        Protected m_ds As TORTERIODataSource
        Protected m_AppSpace As ApplicationSpace
        Protected m_CloseOnOK As Boolean
        Protected m_DialogResult As Boolean?
        Public Property View As Object

        Public Sub New()
        End Sub

        Public Sub New(eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator, appSpace As ApplicationSpace, container As IUnityContainer, ds As TORTERIODataSource)
            m_AppSpace = appSpace
            m_Container = container
            m_ds = ds
        End Sub

        Friend ReadOnly Property ClosesOnOK As Boolean
            Get
                Return m_CloseOnOK
            End Get
        End Property

        Protected Sub RaiseOKEvent(sender As Object, e As EventArgs)
            m_DialogResult = True
            RaiseEvent OK(sender, e)
        End Sub

        Protected Sub RaiseCancelEvent(sender As Object, e As EventArgs)
            m_DialogResult = False
            RaiseEvent Cancel(sender, e)
        End Sub

        Protected Sub OnPropertyChanged(name As String)
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(name))
        End Sub
    End Class

    ''' <summary>A WPF window around a dialog part whose view model the container resolves.</summary>
    Public Class FDialog
        Inherits Window
        Implements IDisposable
        Public Property UIPart As IDialogUIPart

        Public Shared Function CreateDialog(Of TView As {IDialogUIPart, New}, TViewModel)(title As String, container As IUnityContainer, Optional resizable As Boolean = True) As FDialog
            Dim dlg As New FDialog With {.Title = title, .Width = 800, .Height = 600}
            Dim view As New TView
            Dim vm As Object = container.Resolve(Of TViewModel)()
            view.ViewModel = vm
            dlg.UIPart = view
            dlg.Content = view
            If TypeOf vm Is DialogViewModel Then
                Dim dvm = CType(vm, DialogViewModel)
                dvm.View = view
                AddHandler dvm.OK, Sub() If dvm.ClosesOnOK Then dlg.CloseWith(True)
                AddHandler dvm.Cancel, Sub() dlg.CloseWith(False)
            End If
            AddHandler view.CloseDialog, Sub() dlg.CloseWith(view.DialogResult)
            Return dlg
        End Function

        Private Sub CloseWith(result As Boolean?)
            If IsVisible Then MyBase.DialogResult = result
        End Sub

        Public Overloads Function ShowDialog(Optional owner As IntPtr = Nothing) As Boolean?
            If owner <> IntPtr.Zero Then
                Dim h As New Interop.WindowInteropHelper(Me)
                h.Owner = owner
            End If
            Return MyBase.ShowDialog()
        End Function

        Protected Overrides Sub OnClosing(e As ComponentModel.CancelEventArgs)
            UIPart.DialogClosing(Me, e)
            MyBase.OnClosing(e)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Content = Nothing
        End Sub
    End Class

    ''' <summary>Picks DOX elements of an application space.</summary>
    Public Class ElementSelectorViewModel
        Inherits DialogViewModel
        Public Property SelectedAppSpace As ApplicationSpace
        Public Property IsAppSpaceSelectEnabled As Boolean = True
        Public Property SelectedNodes As New Dictionary(Of String, PIDXNode)
    End Class

    Public Class ElementSelector
        Inherits DialogUIPart
    End Class

    Public Class CompanySelector
    End Class
End Namespace

Namespace Global.Begehung.Core
    ''' <summary>A WinForms dialog around one control (OK/Cancel).</summary>
    Public Class FDialogContainer
        Inherits System.Windows.Forms.Form
        Public Property Control As System.Windows.Forms.Control

        Public Shared Function CreateDialog(ctrl As System.Windows.Forms.Control, title As String) As FDialogContainer
            Dim f As New FDialogContainer With {.Text = title, .Control = ctrl, .Width = 640, .Height = 480}
            Dim pnl As New System.Windows.Forms.FlowLayoutPanel With {.Dock = System.Windows.Forms.DockStyle.Bottom, .FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft, .Height = 34}
            Dim cancel As New System.Windows.Forms.Button With {.Text = "Abbrechen", .DialogResult = System.Windows.Forms.DialogResult.Cancel}
            Dim ok As New System.Windows.Forms.Button With {.Text = "OK", .DialogResult = System.Windows.Forms.DialogResult.OK}
            pnl.Controls.AddRange({cancel, ok})
            ctrl.Dock = System.Windows.Forms.DockStyle.Fill
            f.Controls.Add(ctrl)
            f.Controls.Add(pnl)
            f.AcceptButton = ok
            f.CancelButton = cancel
            Return f
        End Function
    End Class
End Namespace
