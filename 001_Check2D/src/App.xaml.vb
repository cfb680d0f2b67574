''' <summary>
''' Builds a new AssemblyInfo for the executing assembly on each read of Info, exposing its
''' metadata.
''' </summary>
Public Class Application

    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
