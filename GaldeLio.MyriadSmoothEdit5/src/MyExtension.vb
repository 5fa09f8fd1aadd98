Namespace My

    ''' <summary>
    ''' My.Application and My.Computer of a WPF program (MyType is Custom).
    ''' </summary>
    <HideModuleName>
    Friend Module MyWpfExtension

        Private ReadOnly s_Computer As New Devices.Computer

        Friend ReadOnly Property Application As Application
            Get
                Return CType(Windows.Application.Current, Application)
            End Get
        End Property

        Friend ReadOnly Property Computer As Devices.Computer
            Get
                Return s_Computer
            End Get
        End Property

    End Module

End Namespace
