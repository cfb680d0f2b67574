' The My extension of a VB WPF program (MyType Custom): My.Application is the running
' Application, and My.Computer the machine.
Namespace My

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Module MyWpfExtension

        Private ReadOnly s_Computer As New Global.Microsoft.VisualBasic.Devices.Computer

        Friend ReadOnly Property Application As Global.Check2D.Application
            Get
                Return CType(Global.System.Windows.Application.Current, Global.Check2D.Application)
            End Get
        End Property

        Friend ReadOnly Property Computer As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer
            End Get
        End Property

    End Module

End Namespace
