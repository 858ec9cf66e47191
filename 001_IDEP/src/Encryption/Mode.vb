' Encryption modes: Vanilla 0 and SpecialCryptByteOrderMarker 1, then France 70 and Portugal 80.
Imports System.Security.Cryptography

Namespace Encryption

    Public Enum Mode As Integer
        Vanilla
        SpecialCryptByteOrderMarker
        France = 70
        Portugal = 80
    End Enum

End Namespace
