' Starts the WPF application: Main constructs it, sets MainWindow.xaml as the startup page, then
' runs the message loop. Main is marked STAThread because WPF requires a single-threaded
' apartment.
Imports System.Reflection
Imports System.Resources

Partial Public Class Application

    Public Sub New()
        ' InitializeInstance is a partial method, so the call compiles away unless some partial
        ' declaration gives it a body.
        InitializeInstance(Me)
    End Sub

    Partial Private Sub InitializeInstance(instance As Application)
    End Sub

    <System.Diagnostics.DebuggerHidden()> _
    Friend Function GetAssemblyInfo() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Assembly.GetExecutingAssembly())
    End Function

    '''<summary>
    '''InitializeComponent
    '''</summary>
    Public Sub InitializeComponent()
        MyBase.StartupUri = New System.Uri("MainWindow.xaml", System.UriKind.Relative)
    End Sub

    ''' <summary>
    ''' Application Entry Point.
    ''' </summary>
    <System.STAThreadAttribute()> _
    Public Shared Sub Main()
        Dim app As New Application
        app.InitializeComponent()
        app.Run()
    End Sub

End Class
