Namespace My

    ''' <summary>
    ''' The VB My pieces that an SDK-style WPF project does not generate: the running application as
    ''' this program's own Application class, and the computer.
    ''' </summary>
    <HideModuleName>
    Friend Module MyWpfExtension

        Friend ReadOnly Property Application As Global.GaldeLio.MyriadMediaEditor6.Application
            Get
                Return CType(Global.System.Windows.Application.Current, Global.GaldeLio.MyriadMediaEditor6.Application)
            End Get
        End Property

        Friend ReadOnly Property Computer As New Global.Microsoft.VisualBasic.Devices.Computer

    End Module

End Namespace
