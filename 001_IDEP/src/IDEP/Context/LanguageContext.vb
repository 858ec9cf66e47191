' Holds process-wide language data in shared members. Initialise stores the deployment object, and
' Load must follow it to resolve the world currencies file and rebuild the currencies cache. Each
' record of the file's WC table is handed to StoreWorldCurrencies, which adds it to the cache.
Imports Cache = Caching.Cache
Imports CacheItem = Caching.CacheItem

Namespace IDEP.Context
    Public NotInheritable Class LanguageContext

        Private Sub New()
        End Sub

        Public Shared Sub Initialise(ByVal deployer As FileSystem.IDeployment)
            ' A Nothing argument is ignored, so any deployer already stored is kept.
            If deployer Is Nothing Then Exit Sub
            _deployer = deployer
        End Sub

#Region " WORLD CURRENCIES "

        Private Shared _ccWorldCurrencies As Cache

        Public Shared ReadOnly Property CcWorldCurrencies() As Cache
            Get
                Return _ccWorldCurrencies
            End Get
        End Property

        Public Shared Sub Load()
            LoadWorldCurrencies(_deployer.Deploy("WorldCurrencies"))
        End Sub

        Private Shared Function LoadWorldCurrencies(ByVal file As String) As Boolean
            If Not _ccWorldCurrencies Is Nothing Then
                _ccWorldCurrencies.Clear()
                _ccWorldCurrencies = Nothing
            End If
            ' A fresh, empty cache is created before the file check, so a missing file leaves
            ' CcWorldCurrencies empty and makes the function return False.
            _ccWorldCurrencies = New Cache("WorldCurrencies")

            If Not IO.File.Exists(file) Then Return False

            Dim oReader As New Jalvedor.Xml.XmlProcessor(4)
            oReader.AddTable("WC", AddressOf StoreWorldCurrencies, New String() {"C", "D"})

            Return oReader.Read(file)
        End Function

        Private Shared Sub StoreWorldCurrencies(ByVal tableName As String, ByVal stringDictionary As System.Collections.Specialized.StringDictionary)
            Try
                ' Each entry is keyed by field C and stores C, D and the first three characters of
                ' C; e.g. C = ABCD gives ABC as the third value. A record that fails to add is
                ' reported and skipped, unless the error is critical.
                _ccWorldCurrencies.Add(stringDictionary.Item("C"), New CacheItem(stringDictionary.Item("C"), stringDictionary.Item("D"), Strings.Utility.Left(stringDictionary.Item("C"), 3)))
            Catch ex As Exception
                EH.Handler.Report(ex, tableName)

                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex, tableName)
            End Try
        End Sub

#End Region


#Region " LANGUAGE MISC "

        Public Shared Function FormatDialPrefix(ByVal value As String) As String
            Return value
        End Function


        Private Shared _deployer As FileSystem.IDeployment

#End Region

    End Class
End Namespace
