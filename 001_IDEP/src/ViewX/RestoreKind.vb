' Restore options None 0, Size 1, Location 2 and SizeAndLocation 3, which equals Size plus
' Location, though the enum is not marked Flags.
Namespace ViewX

    Public Enum RestoreKind As Integer
        None
        Size
        Location
        SizeAndLocation
    End Enum

End Namespace
