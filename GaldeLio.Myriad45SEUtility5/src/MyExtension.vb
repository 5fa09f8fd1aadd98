Namespace My

    ''' <summary>
    ''' My.Application is this program's Application object (MyType is Custom in a WPF program).
    ''' </summary>
    <HideModuleName>
    Friend Module MyWpfExtension

        Friend ReadOnly Property Application As Application
            Get
                Return CType(Windows.Application.Current, Application)
            End Get
        End Property

    End Module

End Namespace
