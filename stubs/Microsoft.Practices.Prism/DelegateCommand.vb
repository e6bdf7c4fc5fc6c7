' Stand-in for Prism's DelegateCommand (Microsoft.Practices.Prism), which no registry serves:
' an ICommand that calls the given delegates.
Imports System.Windows.Input

Namespace Microsoft.Practices.Prism.Commands
    Public Class DelegateCommand(Of T)
        Implements ICommand

        Private ReadOnly m_Execute As Action(Of T)
        Private ReadOnly m_CanExecute As Func(Of T, Boolean)

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub New(executeMethod As Action(Of T))
            Me.New(executeMethod, Function(p) True)
        End Sub

        ''' <summary>
        ''' Neither delegate is checked here, whereas Prism's constructor throws
        ''' ArgumentNullException when either is null.
        ''' </summary>
        Public Sub New(executeMethod As Action(Of T), canExecuteMethod As Func(Of T, Boolean))
            m_Execute = executeMethod
            m_CanExecute = canExecuteMethod
        End Sub

        Public Function CanExecute(parameter As T) As Boolean
            Return m_CanExecute(parameter)
        End Function

        Public Sub Execute(parameter As T)
            m_Execute(parameter)
        End Sub

        Public Sub RaiseCanExecuteChanged()
            RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
        End Sub

        Private Function ICommand_CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return CanExecute(CType(parameter, T))
        End Function

        Private Sub ICommand_Execute(parameter As Object) Implements ICommand.Execute
            Execute(CType(parameter, T))
        End Sub
    End Class
End Namespace
