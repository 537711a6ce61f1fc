' Provides typed accessors for application-wide objects and lazily creates and caches the main
' window. Each Get function reads from its own read-only provider field. MainWindowHolder creates
' the window on the first GetMainWindow call and returns the same instance after that.
' SetMainWindow only accepts the cached window or Nothing, and Nothing clears the cache so the
' next GetMainWindow builds a fresh window.
Imports System.ComponentModel
Imports System.Windows

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Friend Module MyServices

        Private ReadOnly computerProvider As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private ReadOnly userProvider As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Private ReadOnly windowHolderProvider As New ThreadSafeObjectProvider(Of MainWindowHolder)
        Private ReadOnly logProvider As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)

        Friend Function GetApplication() As Global.Dravonix.Application
            ' CType returns Nothing when Application.Current is Nothing, and throws
            ' InvalidCastException when the current application is some other Application
            ' subclass.
            Return CType(Global.System.Windows.Application.Current, Global.Dravonix.Application)
        End Function

        Friend Function GetComputer() As Global.Microsoft.VisualBasic.Devices.Computer
            Return computerProvider.GetInstance()
        End Function

        Friend Function GetUser() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Return userProvider.GetInstance()
        End Function

        Friend Function GetLog() As Global.Microsoft.VisualBasic.Logging.Log
            Return logProvider.GetInstance()
        End Function

        <Global.System.Diagnostics.DebuggerHidden()> _
        Friend Function GetWindowHolder() As MainWindowHolder
            Return windowHolderProvider.GetInstance()
        End Function

        <Global.Microsoft.VisualBasic.MyGroupCollection("System.Windows.Window", "Create__Instance__", "Dispose__Instance__", "My.MyWpfExtenstionModule.Windows")> _
        <EditorBrowsable(EditorBrowsableState.Never)> _
        Partial Friend NotInheritable Class MainWindowHolder

            ''' <summary>
            ''' Kept per thread, so the guard below only sees windows being created on the calling thread.
            ''' </summary>
            <Global.System.ThreadStatic()> _
            Private Shared windowsBeingCreated As Hashtable

            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public MainWindowInstance As Global.Dravonix.MainWindow

            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Window})(ByVal Instance As T) As T
                If Instance Is Nothing Then
                    If windowsBeingCreated IsNot Nothing Then
                        ' A window type still being built on this thread throws rather than
                        ' building a second window.
                        If windowsBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New InvalidOperationException("")
                        End If
                    Else
                        ' ThreadStatic field initializers only run on one thread, so the table is
                        ' created lazily the first time each thread builds a window.
                        windowsBeingCreated = New Hashtable()
                    End If
                    ' Only the key matters; the value is never read.
                    windowsBeingCreated.Add(GetType(T), Nothing)
                    Try
                        Return New T()
                    Finally
                        ' Finally removes the mark even when the constructor throws, so a later
                        ' call can try to construct T again.
                        windowsBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return Instance
                End If
            End Function

            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Window)(ByRef instance As T)
                instance = Nothing
            End Sub

            <EditorBrowsable(EditorBrowsableState.Never)> _
            <Global.System.Diagnostics.DebuggerHidden()> _
            Public Sub New()
                MyBase.New()
                InitializeInstance(Me)
            End Sub

            Partial Private Sub InitializeInstance(instance As MainWindowHolder)
            End Sub

            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function

            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode()
            End Function

            <EditorBrowsable(EditorBrowsableState.Never)> _
            Friend Function GetWindowType() As Type
                Return GetType(MainWindowHolder)
            End Function

            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString()
            End Function

            Public Function GetMainWindow() As Global.Dravonix.MainWindow
                ' The first call finds the field Nothing and stores a new window. Later calls pass
                ' that window back and get it returned unchanged.
                MainWindowInstance = Create__Instance__(Of Global.Dravonix.MainWindow)(MainWindowInstance)
                Return MainWindowInstance
            End Function

            Public Sub SetMainWindow(ByVal window As Global.Dravonix.MainWindow)
                ' Passing the cached window, or Nothing when nothing is cached, is a no-op.
                If window Is MainWindowInstance Then Return
                If window IsNot Nothing Then
                    ' Any other window is rejected; the holder only caches windows it created
                    ' itself.
                    Throw New ArgumentException("")
                End If
                ' This is reached only when window is Nothing and a window is cached. It drops the
                ' reference so the next GetMainWindow creates a new window.
                Dispose__Instance__(Of Global.Dravonix.MainWindow)(MainWindowInstance)
            End Sub

        End Class

    End Module

End Namespace
