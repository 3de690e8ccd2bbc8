' Handles application-wide startup. It parses command-line switches into settings on
' AdminStudio.Main and into read-only shared properties, and it shows any exception that reaches
' the dispatcher in a message box.
Imports Secure.Interface
Imports System.ComponentModel
Imports System.Windows
Partial Public Class Application

    Public Const ArgumentsAdmin As String = "-admin"
	Public Const ArgumentsConfig As String = "-config"
	Public Const ArgumentsProject As String = "-project"
	Public Const ArgumentsImport As String = "-import"


    Private Shared m_IsArgumentLoggedIn As Boolean = False
	Private Shared m_ArgumentImport As String = Nothing

    Private Sub Application_DispatcherUnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
		' Handled stays False, so after the box is closed WPF still treats the exception as
		' unhandled.
		MsgBox(e.Exception.ToString, MsgBoxStyle.Exclamation, "Unbekannter Fehler...")
    End Sub

    Friend Shared ReadOnly Property IsArgumentLoggedIn As Boolean
		Get
			Return m_IsArgumentLoggedIn
		End Get
	End Property
	Friend Shared ReadOnly Property ArgumentImport As String
		Get
			Return m_ArgumentImport
		End Get
	End Property

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
		' Config mode shows the configuration dialog modally and then requests shutdown. Shutdown
		' does not leave this handler, so the remaining switches below are still evaluated.
		If e.Args.Contains(ArgumentsConfig) Then
			AdminStudio.Main.InitializeProperties(True, Nothing)
			Dim FCfg As New FConfig
			FCfg.RestoreValues()
			FCfg.ShowDialog()
			My.Application.Shutdown()
		End If
		If e.Args.Contains(ArgumentsAdmin) Then AdminStudio.Main.AllowRights = True Else AdminStudio.Main.AllowRights = False
		If e.Args.Contains(ArgumentsProject) Then
			Dim ArgumentIndex As Integer = Array.IndexOf(e.Args, ArgumentsProject)
			' A switch counts only when a value follows it. For example, "-project 42" calls
			' InitializeProperties(False, "42"), while "-project" as the last argument is ignored.
			' IndexOf finds only the first occurrence.
			If ArgumentIndex + 1 < e.Args.Count Then
				Dim ArgumentsProjektId = e.Args(ArgumentIndex + 1)
				AdminStudio.Main.InitializeProperties(False, ArgumentsProjektId)
			End If
        End If
        If e.Args.Contains(ArgumentsImport) Then
            Dim ArgumentIndex As Integer = Array.IndexOf(e.Args, ArgumentsImport)
            If ArgumentIndex + 1 < e.Args.Count Then
                Dim ArgumentsImportFile = e.Args(ArgumentIndex + 1)
                ' Both shared fields change only when a file name follows -import; otherwise they
                ' keep their defaults.
                m_IsArgumentLoggedIn = True
                m_ArgumentImport = ArgumentsImportFile
            End If
        End If
    End Sub

    Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <DebuggerHidden>
        Get
            ' Returns a new AssemblyInfo for the executing assembly on every read.
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
End Class
