' Output channel flags, where every nonzero member is a single bit, InetEmail 128 and MapiEmail
' 256 included.
Namespace IDEP.Types

    <Flags()> Public Enum OutputBitmap As Integer

        None = 0
        Telecom = 1
        Email = 2
        Ftp = 4
        Diskette = 8
        Post = 16
        Internet = 32
        ''' <summary>
        ''' 32 + 96 is 128, a bit of its own, so InetEmail does not contain the Internet bit 32;
        ''' likewise MapiEmail is 256.
        ''' </summary>
        InetEmail = 32 + 96
        MapiEmail = 32 + 224
        OneGateManual = 2048
        OneGateDirect = 4096

    End Enum

End Namespace
