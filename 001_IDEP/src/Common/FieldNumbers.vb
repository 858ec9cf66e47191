Namespace Common

    ''' <summary>
    ''' Column positions in a ReturnLines row for the import, the same numbers as
    ''' FieldMaps.LineFields. The goods code goes to ExtendedCn8Code (the PSI's own goods code)
    ''' or CN8Code. ImportLineStatus is the column the line record does not write
    ''' (AggregatedLineNumber), which an imported line gets as 0: not yet aggregated.
    ''' Commodity names no column of ReturnLines, so no import field maps to it.
    ''' </summary>
    Public Enum FieldNumbers As Integer
        Commodity = -11
        ImportLineStatus = FieldMaps.LineFields.AggregatedLineNumber
        TransactionCodeA = FieldMaps.LineFields.TransactionCodeA
        TransactionCodeB = FieldMaps.LineFields.TransactionCodeB
        ExtendedCn8Code = FieldMaps.LineFields.PsiGoodsCode
        CN8Code = FieldMaps.LineFields.CN8Code
        GoodsDescription = FieldMaps.LineFields.GoodsDescription
    End Enum

End Namespace
