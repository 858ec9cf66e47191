' Signature of a callback that receives a table name and a dictionary of strings.
Imports System.Collections.Specialized
Imports Jalvedor
Imports Jalvedor.Xml

Namespace Jalvedor.Xml

    Public Delegate Sub StoreProcedure(ByVal tableName As String, ByVal strings As StringDictionary)

End Namespace
