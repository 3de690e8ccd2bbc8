Namespace My
    <HideModuleName>
    Friend Module MyWpfExtension
        ''' <summary>
        ''' Each provider hands out one instance per thread, not one per process.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)

        Friend ReadOnly Property Application As AdminStudio.Application
            Get
                ' Gives Nothing when no WPF application is running, and throws if Current is an
                ' application of another type.
                Return CType(Global.System.Windows.Application.Current, AdminStudio.Application)
            End Get
        End Property

        ''' <summary>
        ''' Like the other provider-backed properties below, repeated reads on one thread return the
        ''' same object, while a read on another thread gets its own.
        ''' </summary>
        Friend ReadOnly Property Computer As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property

        Friend ReadOnly Property User As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property

        Friend ReadOnly Property Log As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property

        Friend ReadOnly Property Windows As MyWindows
            <Global.System.Diagnostics.DebuggerHidden>
            Get
                Return s_Windows.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' MyGroupCollection exposes each Window type as a property of this class, routed through
        ''' Create__Instance__ on read and Dispose__Instance__ on assignment, and EditorBrowsable
        ''' Never hides the class from IntelliSense.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
        <MyGroupCollection("System.Windows.Window", "Create__Instance__", "Dispose__Instance__", "My.MyWpfExtenstionModule.Windows")>
        Friend NotInheritable Class MyWindows
            ''' <summary>
            ''' Thread-static, so the reentry guard sees only the windows being built on the current
            ''' thread.
            ''' </summary>
            <Global.System.ThreadStatic>
            Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable

            ''' <summary>
            ''' Returns the cached window when there is one, and otherwise builds a new T while
            ''' guarding against the T constructor asking for its own window.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden>
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(Instance As T) As T
                If Instance Is Nothing Then
                    If s_WindowBeingCreated IsNot Nothing Then
                        ' For example, if the constructor of a window type reads its own
                        ' My.Windows property, that nested call finds the type already registered
                        ' and throws instead of recursing without end.
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        ' Created on the first build on this thread, because the field starts as
                        ' Nothing on every thread.
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable()
                    End If
                    ' Registers the type before construction so that a nested request for it can
                    ' be detected.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        ' The New constraint on T allows this parameterless construction, and the
                        ' value is returned only after the Finally block has cleared the
                        ' registration.
                        Return New T()
                    Finally
                        ' Runs even when the constructor throws, so a failed build does not block
                        ' later attempts.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return Instance
                End If
            End Function

            <Global.System.Diagnostics.DebuggerHidden>
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                instance = Nothing
            End Sub

            <Global.System.Diagnostics.DebuggerHidden>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public Sub New()
                MyBase.New()
            End Sub

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public Overrides Function Equals(o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode()
            End Function

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Friend Shadows Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public Overrides Function ToString() As String
                Return MyBase.ToString()
            End Function
        End Class
    End Module
End Namespace
