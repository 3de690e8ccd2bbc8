' Stand-in for the Microsoft.Practices.Prism library (not served by any registry): the delegate commands of
' Microsoft.Practices.Prism.Commands. Like Prism's, they raise CanExecuteChanged only when RaiseCanExecuteChanged is called.
Imports System.Windows.Input

Namespace Global.Microsoft.Practices.Prism.Commands

    ''' <summary>An ICommand that hands Execute and CanExecute on to delegates.</summary>
    Public MustInherit Class DelegateCommandBase
        Implements ICommand

        Private ReadOnly m_Execute As Action(Of Object)
        Private ReadOnly m_CanExecute As Func(Of Object, Boolean)

        Protected Sub New(executeMethod As Action(Of Object), canExecuteMethod As Func(Of Object, Boolean))
            If executeMethod Is Nothing Then Throw New ArgumentNullException("executeMethod")
            m_Execute = executeMethod
            m_CanExecute = canExecuteMethod
        End Sub

        ''' <summary>
        ''' Handlers are held by strong references here, while Prism's delegate commands keep
        ''' CanExecuteChanged subscribers weakly.
        ''' </summary>
        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        ''' <summary>Tells the bound controls to ask CanExecute again.</summary>
        Public Sub RaiseCanExecuteChanged()
            RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
        End Sub

        Protected Function CanExecuteCore(parameter As Object) As Boolean
            If m_CanExecute Is Nothing Then Return True
            Return m_CanExecute(parameter)
        End Function

        Protected Sub ExecuteCore(parameter As Object)
            m_Execute(parameter)
        End Sub

        Private Function ICommand_CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return CanExecuteCore(parameter)
        End Function

        Private Sub ICommand_Execute(parameter As Object) Implements ICommand.Execute
            ExecuteCore(parameter)
        End Sub
    End Class

    ''' <summary>A command without a parameter.</summary>
    Public Class DelegateCommand
        Inherits DelegateCommandBase

        Public Sub New(executeMethod As Action, Optional canExecuteMethod As Func(Of Boolean) = Nothing)
            MyBase.New(ToAction(executeMethod), ToFunc(canExecuteMethod))
        End Sub

        Private Shared Function ToAction(executeMethod As Action) As Action(Of Object)
            If executeMethod Is Nothing Then Return Nothing
            Return Sub(o As Object) executeMethod()
        End Function

        Private Shared Function ToFunc(canExecuteMethod As Func(Of Boolean)) As Func(Of Object, Boolean)
            If canExecuteMethod Is Nothing Then Return Nothing
            Return Function(o As Object) canExecuteMethod()
        End Function

        Public Sub Execute()
            ExecuteCore(Nothing)
        End Sub
    End Class

    ''' <summary>A command whose parameter is of type T.</summary>
    Public Class DelegateCommand(Of T)
        Inherits DelegateCommandBase

        Public Sub New(executeMethod As Action(Of T))
            Me.New(executeMethod, Nothing)
        End Sub

        ''' <summary>
        ''' A null canExecuteMethod is accepted here and makes the command always executable;
        ''' Prism's constructor throws ArgumentNullException when either delegate is null, and also
        ''' throws for a T that is a non-nullable value type.
        ''' </summary>
        Public Sub New(executeMethod As Action(Of T), canExecuteMethod As Func(Of T, Boolean))
            MyBase.New(ToAction(executeMethod), ToFunc(canExecuteMethod))
        End Sub

        Private Shared Function ToAction(executeMethod As Action(Of T)) As Action(Of Object)
            If executeMethod Is Nothing Then Return Nothing
            Return Sub(o As Object) executeMethod(CType(o, T))
        End Function

        Private Shared Function ToFunc(canExecuteMethod As Func(Of T, Boolean)) As Func(Of Object, Boolean)
            If canExecuteMethod Is Nothing Then Return Nothing
            Return Function(o As Object) canExecuteMethod(CType(o, T))
        End Function

        Public Sub Execute(parameter As T)
            ExecuteCore(parameter)
        End Sub

        Public Function CanExecute(parameter As T) As Boolean
            Return CanExecuteCore(parameter)
        End Function
    End Class

End Namespace
