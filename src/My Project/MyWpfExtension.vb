' The WPF flavour of the My namespace (MyType Custom): My.Application is the running WPF
' Application, My.Computer the Visual Basic Computer object.
Namespace My

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MyWpfExtension
        Private ReadOnly s_Computer As New Global.Microsoft.VisualBasic.Devices.Computer

        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer
            End Get
        End Property

        Friend ReadOnly Property Application() As Global.Aquarius3.Application
            Get
                Return CType(Global.System.Windows.Application.Current, Global.Aquarius3.Application)
            End Get
        End Property
    End Module

End Namespace

Partial Class Application
    Private ReadOnly _info As New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(GetType(Application).Assembly)

    ''' <summary>Company, product, version and folder of the program's assembly.</summary>
    Friend ReadOnly Property Info() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Return _info
        End Get
    End Property
End Class
