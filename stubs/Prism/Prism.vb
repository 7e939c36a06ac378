' Stand-in for Prism 4 (Microsoft.Practices.Prism.dll, not served by the package feed):
' DelegateCommand(Of T) and the IEventAggregator the view models pass on.
Namespace Microsoft.Practices.Prism.Commands
    Public Class DelegateCommand(Of T)
        Implements System.Windows.Input.ICommand
        Private ReadOnly m_Execute As Action(Of T)
        Private ReadOnly m_CanExecute As Func(Of T, Boolean)

        Public Sub New(executeMethod As Action(Of T), Optional canExecuteMethod As Func(Of T, Boolean) = Nothing)
            m_Execute = executeMethod
            m_CanExecute = canExecuteMethod
        End Sub

        Public Event CanExecuteChanged As EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged

        Public Function CanExecute(parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return m_CanExecute Is Nothing OrElse m_CanExecute(CType(parameter, T))
        End Function

        Public Sub Execute(parameter As Object) Implements System.Windows.Input.ICommand.Execute
            m_Execute(CType(parameter, T))
        End Sub

        Public Sub RaiseCanExecuteChanged()
            RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace

Namespace Microsoft.Practices.Prism.Events
    Public Interface IEventAggregator
    End Interface
End Namespace

Namespace Microsoft.Practices.Prism.Events
    ''' <summary>The host's aggregator (the start makes one); the view models only pass it on.</summary>
    Public Class EventAggregator
        Implements IEventAggregator
    End Class
End Namespace
