' Exposes the running assembly's metadata through an AssemblyInfo object built anew each time Info
' is read.
Partial Public Class Application

    <DebuggerHidden()> _
    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
