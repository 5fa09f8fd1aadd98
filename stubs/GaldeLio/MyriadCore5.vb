' Stand-in for the maker's GaldeLio.MyriadCore5 library: the enums the programs use.
Namespace GaldeLio.MyriadCore5.DataLocations

    Public Enum LocationTypeEnum
        Primary = 0
    End Enum

End Namespace

Namespace GaldeLio.MyriadCore5.Media

    Public Enum MediaTransferFormatEnum
        Mp3 = 1
    End Enum

    <Flags>
    Public Enum MediaFilePartFlags
        Preview = 8
    End Enum

End Namespace
