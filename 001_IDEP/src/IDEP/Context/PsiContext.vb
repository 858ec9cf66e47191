' Holds the one open PSI database for the declarant in use. A shared instance, swapped only by
' SetCurrentId, owns a connection opened by id, a cache manager with seven reference-data caches,
' and a copy of the declarant's properties taken from OverallContext.CcDeclarants. The constructor
' opens the connection, loads the declarant properties, registers every cache, and only then
' starts refreshment and marks itself valid; any early exit leaves it invalid, and SetCurrentId
' then disposes it. Return handling looks for an open, unapproved header for a flow and period. If
' none exists, it inserts one numbered one above the larger of the PSI's highest ReturnNumber and
' the declarant's LastReturnNumber in the OverallContext database, then writes that number back.
Imports System.IO
Imports System.Globalization
Imports IDEP.Types
Imports Jalvedor.Database
Imports Configuration
Imports Jalvedor.Parsers
Imports EH
Imports IDEP.Deployment

Namespace IDEP.Context
    Public Class PsiContext
        Implements IDisposable


#Region "Class variables"

        ''' <summary>
        ''' The instance returned by Current; it is replaced and disposed only through SetCurrentId.
        ''' </summary>
        Private Shared _globalPsiContext As PsiContext
        Private _name As String
        Private _id As String
        Private _connection As PritalorDataConnection
        ''' <summary>
        ''' Set to True only as the constructor's last step, so any early Return or caught exception
        ''' leaves the context invalid; Dispose sets it back to False.
        ''' </summary>
        Private _isValid As Boolean = False

        Private _recipient As String
        Private _recipientReference As String
        Private _agreementId As String
        Private _authenticationCode As String
        Private _contactPerson As String
        Private _contactEmail As String
        Private _categoryArrival As ReturnCategory
        Private _categoryDispatch As ReturnCategory
        Private _defaultNationalRegion As String
        ''' <summary>
        ''' Loaded by RefreshDeclarantProperties; the TotalArrival and TotalDispatch setters also
        ''' persist changes through OverallContext.PutPsiSetting.
        ''' </summary>
        Private _totalArrival As Decimal
        Private _totalDispatch As Decimal
        Private _viesEnabled As Boolean
        Private _etsEnabled As Boolean

        ''' <summary>
        ''' Each cache is registered with _cacheManager in the constructor and refreshed by it;
        ''' Dispose only drops these references and disposes the manager.
        ''' </summary>
        Private _ccLineModelsArrival As Caching.Cache
        Private _ccLineModelsDispatch As Caching.Cache
        Private _ccMinMaxRanges As Caching.Cache
        Private _ccNetMassFactors As Caching.Cache
        Private _ccPsiGoodsCodes As Caching.Cache
        Private _ccPsiPartners As Caching.Cache
        Private _ccStatisticalFormulas As Caching.Cache
        Private _cacheManager As Caching.CacheManager
        ''' <summary>
        ''' Kept in memory only: the Checked setter does not persist it, and
        ''' RefreshDeclarantProperties overwrites it from the declarant entry.
        ''' </summary>
        Private _checked As Boolean

#End Region

#Region "Constructors/Destructors"

        ''' <summary>
        ''' Opens the PSI for the given id. Failures do not throw unless the exception is judged
        ''' critical, so the caller must check IsValid afterwards, as SetCurrentId does.
        ''' </summary>
        Sub New(ByVal psi As String)
            Dim psiLocation As String = Nothing
            Dim sqlRt As String

            Try  ' Open the database
                ' The deployed path is used only for the existence check and the messages; the
                ' connection itself is created from the id.
                psiLocation = Deploy("Psi", psi)
                If Not File.Exists(psiLocation) Then
                    Localisation.Message.ShowWarning("FileDoesNotExist", psiLocation)
                    EH.Handler.Log(Nothing, "File does not exist", psiLocation)
                    Return
                End If

                ' _id must be set before RefreshDeclarantProperties runs, because that method
                ' looks up the declarant entry by _id.
                Me._id = psi
                Me._connection = New PritalorDataConnection("Psi", _id)

                ' Open the connection
                Me._connection.Open()
                ' An Open call that does not leave the state Open is handled like a missing file:
                ' a warning is shown and the context stays invalid.
                If Me._connection.State <> ConnectionState.Open Then
                    Localisation.Message.ShowWarning("NoPermission", psiLocation)
                    EH.Handler.Log(Nothing, "Could not open database", psiLocation)
                    Return
                End If

                ' Every cache below is added to this manager, and refreshment is started only
                ' after all of them are registered.
                Me._cacheManager = New Caching.CacheManager("PSI")
                RefreshDeclarantProperties()

                ' LineModels Arrival
                sqlRt = "SELECT ModelName, DeclarantReference, CN8Code, PartnerCountry, Description, SequenceNumber " & _
                    "FROM LineModels WHERE IsValid = -1 AND ReturnFlow = 'A'"
                ' Arrival and dispatch line models share one query shape and factory and differ
                ' only in the ReturnFlow filter; each cache is sorted on its key column.
                Me._ccLineModelsArrival = Me._cacheManager.AddCache(Me._connection, sqlRt, _
                        AddressOf CacheObjects.LineModelCacheObject.CreateLineModelCacheObject, Caching.CacheType.Dynamic)
                Me._ccLineModelsArrival.SortingColumn = Caching.CacheColumn.Key


                ' LineModels Dispatch
                sqlRt = "SELECT ModelName, DeclarantReference, CN8Code, PartnerCountry, Description, SequenceNumber " & _
                    "FROM LineModels WHERE IsValid = -1 AND ReturnFlow = 'D'"
                Me._ccLineModelsDispatch = Me._cacheManager.AddCache(Me._connection, sqlRt, _
                    AddressOf CacheObjects.LineModelCacheObject.CreateLineModelCacheObject, Caching.CacheType.Dynamic)
                Me._ccLineModelsDispatch.SortingColumn = Caching.CacheColumn.Key


                ' MinMaxRanges
                sqlRt = "SELECT CN8Code , MinUnitValue, MaxUnitValue, MinNetMassValue, MaxNetMassValue, " & _
                    "MinUnitNetMass, MaxUnitNetMass, SequenceNumber " & _
                    "FROM MinMaxRanges "
                ' MinMaxRanges is the only cache query without an IsValid filter, so every row of
                ' that table is loaded.
                Me._ccMinMaxRanges = Me._cacheManager.AddCache(Me._connection, sqlRt, _
                        AddressOf CacheObjects.MinMaxRangesCacheObject.CreateMinMaxRangesCacheObject, Caching.CacheType.Dynamic)
                Me._ccMinMaxRanges.SortingColumn = Caching.CacheColumn.Key


                ' NetMassFactors
                sqlRt = "SELECT FactorName, Description, UnitQualifier, Factor, SequenceNumber " & _
                 "FROM NetMassFactors " & _
                "WHERE IsValid = -1"
                Me._ccNetMassFactors = Me._cacheManager.AddCache(Me._connection, sqlRt, _
                   AddressOf CacheObjects.NetMassFactorCacheObject.CreateNetMassFactorCacheObject, Caching.CacheType.Dynamic)
                Me._ccNetMassFactors.SortingColumn = Caching.CacheColumn.Key


                ' PsiGoodsCodes
                sqlRt = "SELECT PsiGoodsCode, CN8Code , AdditionalCode, FactorName, GoodsDescription, NeedsValidation, SequenceNumber " & _
                    "FROM PsiGoodsCodes " & _
                    "WHERE IsValid = -1"
                Me._ccPsiGoodsCodes = Me._cacheManager.AddCache(Me._connection, sqlRt, _
                        AddressOf CacheObjects.PsiGoodsCodeCacheObject.CreatePsiGoodsCodeCacheObject, Caching.CacheType.Dynamic)
                Me._ccPsiGoodsCodes.SortingColumn = Caching.CacheColumn.Key


                ' PsiPartners
                sqlRt = "SELECT PartnerVat, PartnerName, SequenceNumber " & _
                 "FROM PsiPartners WHERE IsValid = -1"
                ' PsiPartners and StatisticalFormulas are registered without a factory delegate,
                ' unlike the other five caches.
                Me._ccPsiPartners = Me._cacheManager.AddCache(Me._connection, sqlRt, Caching.CacheType.Dynamic)
                Me._ccPsiPartners.SortingColumn = Caching.CacheColumn.Key

                ' StatisticalFormulas
                sqlRt = "SELECT FormulaName, Description, Formula , SequenceNumber " & _
                 "FROM StatisticalFormulas WHERE IsValid = -1"
                Me._ccStatisticalFormulas = Me._cacheManager.AddCache(Me._connection, sqlRt, Caching.CacheType.Dynamic)
                Me._ccStatisticalFormulas.SortingColumn = Caching.CacheColumn.Key

                ' Starting refreshment last means the manager sees the full set of seven caches.
                Me._cacheManager.StartRefreshment()
                Me._isValid = True
            Catch ex As Exception
                ' Non-critical exceptions are swallowed here and leave _isValid False; critical
                ' ones propagate out of the constructor.
                EH.Handler.Report(ex, psiLocation)
                If EH.Handler.IsCritical(ex) Then Throw
            End Try
        End Sub

#End Region

#Region "Public, Shared and Overloadable Properties"
        ''' <summary>
        ''' Forces the open context's cache manager to reload. It does nothing when no PSI is open
        ''' or when its manager was never created.
        ''' </summary>
        Public Shared Sub RefreshCaches()
            If Not _globalPsiContext Is Nothing Then
                If Not _globalPsiContext._cacheManager Is Nothing Then
                    _globalPsiContext._cacheManager.ForceRefresh()
                End If
            End If
        End Sub

        Public Shared ReadOnly Property IsPresent() As Boolean
            Get
                Return _
                 Not _globalPsiContext Is Nothing
            End Get
        End Property


        Public Shared ReadOnly Property Current() As PsiContext
            Get
                Return _
                 _globalPsiContext
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing when no PSI is open.
        ''' </summary>
        Public Shared ReadOnly Property CurrentId() As String
            Get
                If _globalPsiContext Is Nothing Then Return Nothing
                Return _
                 _globalPsiContext.Id
            End Get
        End Property

        ''' <summary>
        ''' Returns False for Nothing, for an empty string, or when no PSI is open; otherwise it
        ''' compares the argument with the open id using =.
        ''' </summary>
        Public Shared ReadOnly Property IsCurrentId(ByVal id As String) As Boolean
            Get
                If id Is Nothing Then Return False
                If id = String.Empty Then Return False
                If _globalPsiContext Is Nothing Then Return False
                Return _
                 _globalPsiContext.Id = id
            End Get
        End Property

        ''' <summary>
        ''' Switches the open PSI. Nothing closes the current one and returns True, and the id
        ''' already open returns True without reopening. Any other id disposes the old context
        ''' first, so only one connection is held, and then opens the new one. If the new context
        ''' comes up invalid, it is disposed and False is returned, leaving no PSI open and
        ''' IsPresent False.
        ''' </summary>
        Public Shared Function SetCurrentId(ByVal id As String) As Boolean
            If id Is Nothing Then
                If Not _globalPsiContext Is Nothing Then
                    _globalPsiContext.Dispose()
                    _globalPsiContext = Nothing
                End If
                Return True
            End If

            If IsCurrentId(id) Then Return True

            If Not _globalPsiContext Is Nothing Then
                _globalPsiContext.Dispose()
                _globalPsiContext = Nothing
            End If

            ' The size check only warns and never stops the open below.
            CheckDatabaseSize(id)
            _globalPsiContext = New PsiContext(id)
            If _globalPsiContext.IsValid Then
                Return True
            Else
                _globalPsiContext.Dispose()
                _globalPsiContext = Nothing
                Return False
            End If
        End Function

        ''' <summary>
        ''' Shows a warning when the PSI file is larger than 900,000,000 bytes. The check is skipped
        ''' when IDEP_NO_SIZE_CHECK is exactly lowercase yes, or when NO_SIZE_CHECK.txt exists in
        ''' the process's current directory.
        ''' </summary>
        Private Shared Sub CheckDatabaseSize(ByVal id As String)
            Dim psiLocation As String = Nothing

            Try
                psiLocation = Deploy("Psi", id)
                ' Errors while reading the suppressors are caught on their own, so a failure there
                ' does not skip the size check itself.
                Try
                    Dim ev As String = Environment.GetEnvironmentVariable("IDEP_NO_SIZE_CHECK")
                    If "yes".Equals(ev) Then Return
                    If File.Exists("NO_SIZE_CHECK.txt") Then Return
                Catch ex As Exception
                    EH.Handler.Log(ex, id & " check suppressor")
                    If EH.Handler.IsCritical(ex) Then Throw
                End Try

                If File.Exists(psiLocation) Then
                    Dim fi As New FileInfo(psiLocation)
                    If fi.Length > 900000000L Then
                        Localisation.Message.ShowWarning("DatabaseSizeWarning", id)
                    End If
                End If
            Catch ex As Exception
                EH.Handler.Report(ex, psiLocation)
                If EH.Handler.IsCritical(ex) Then Throw
            End Try
        End Sub

        Public ReadOnly Property IsValid() As Boolean
            Get
                Return _
                 _isValid
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return _
                 _name
            End Get
        End Property


        Public ReadOnly Property Id() As String
            Get
                Return _
                 _id
            End Get
        End Property

        Public ReadOnly Property Connection() As PritalorDataConnection
            Get
                Return _
                _connection
            End Get
        End Property


        Public ReadOnly Property Recipient() As String
            Get
                Return _recipient
            End Get
        End Property
        Public ReadOnly Property RecipientReference() As String
            Get
                Return _recipientReference
            End Get
        End Property
        Public ReadOnly Property AgreementId() As String
            Get
                Return _agreementId
            End Get
        End Property

        Public ReadOnly Property AuthenticationCode() As String
            Get
                Return _authenticationCode
            End Get
        End Property

        Public ReadOnly Property ContactPerson() As String
            Get
                Return _contactPerson
            End Get
        End Property

        Public ReadOnly Property ContactEmail() As String
            Get
                Return _contactEmail
            End Get
        End Property

        Public ReadOnly Property CategoryArrival() As ReturnCategory
            Get
                Return _categoryArrival
            End Get
        End Property

        Public ReadOnly Property CategoryDispatch() As ReturnCategory
            Get
                Return _categoryDispatch
            End Get
        End Property

        Public ReadOnly Property ViesEnabled() As Boolean
            Get
                Return _viesEnabled
            End Get
        End Property

        Public ReadOnly Property EtsEnabled() As Boolean
            Get
                Return _etsEnabled
            End Get
        End Property


        ''' <summary>
        ''' Always False in this class, whatever the declarant data says.
        ''' </summary>
        Public ReadOnly Property ProdComEnabled() As Boolean
            Get
                Return _
                 False
            End Get
        End Property

        ''' <summary>
        ''' True when the declarant has a non-Null category for either flow; for example, a
        ''' declarant with arrival Null and a dispatch category set still counts as enabled.
        ''' </summary>
        Public ReadOnly Property IntrastatEnabled() As Boolean
            Get
                Return Me.CategoryArrival <> ReturnCategory.Null OrElse _
                    Me.CategoryDispatch <> ReturnCategory.Null
            End Get
        End Property


        Public ReadOnly Property DefaultNationalRegion() As String
            Get
                Return _defaultNationalRegion
            End Get
        End Property


        Public ReadOnly Property CcLineModelsArrival() As Caching.Cache
            Get
                Return _
                 _ccLineModelsArrival
            End Get
        End Property


        Public ReadOnly Property CcLineModelsDispatch() As Caching.Cache
            Get
                Return _
                 _ccLineModelsDispatch
            End Get
        End Property


        Public ReadOnly Property CcMinMaxRanges() As Caching.Cache
            Get
                Return _
                 _ccMinMaxRanges
            End Get
        End Property


        Public ReadOnly Property CcNetMassFactors() As Caching.Cache
            Get
                Return _ccNetMassFactors
            End Get
        End Property


        Public ReadOnly Property CcPsiGoodsCodes() As Caching.Cache
            Get
                Return _
                 _ccPsiGoodsCodes
            End Get
        End Property

        Public ReadOnly Property CcPsiPartners() As Caching.Cache
            Get
                Return _ccPsiPartners
            End Get
        End Property

        Public ReadOnly Property CcStatisticalFormulas() As Caching.Cache
            Get
                Return _
                 _ccStatisticalFormulas
            End Get
        End Property


        Public ReadOnly Property CacheManager() As Caching.CacheManager
            Get
                Return _cacheManager
            End Get
        End Property


        ''' <summary>
        ''' The setter updates the field and persists it with the invariant culture, so 1234.5 is
        ''' stored as 1234.5 whatever the user's decimal separator; the getter returns the in-memory
        ''' field only.
        ''' </summary>
        Public Property TotalArrival() As Decimal
            Get
                Return _totalArrival
            End Get
            Set(ByVal value As Decimal)
                _totalArrival = value
                OverallContext.PutPsiSetting(_id, "TotalArrival", value.ToString(CultureInfo.InvariantCulture))
            End Set
        End Property


        Public Property TotalDispatch() As Decimal
            Get
                Return _totalDispatch
            End Get
            Set(ByVal value As Decimal)
                _totalDispatch = value
                OverallContext.PutPsiSetting(_id, "TotalDispatch", value.ToString(CultureInfo.InvariantCulture))
            End Set
        End Property


        ''' <summary>
        ''' The setter changes memory only, unlike TotalArrival and TotalDispatch.
        ''' </summary>
        Public Property Checked() As Boolean
            Get
                Return _
                 _checked
            End Get
            Set(ByVal Value As Boolean)
                _checked = value
            End Set
        End Property


#End Region

#Region "Dispose code"

        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub


        ''' <summary>
        ''' Cache references are dropped before the manager is disposed, and the connection is
        ''' disposed last; the null checks make repeat calls harmless, and IsValid reads False
        ''' afterwards.
        ''' </summary>
        Private Overloads Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                _ccLineModelsArrival = Nothing
                _ccLineModelsDispatch = Nothing
                _ccNetMassFactors = Nothing
                _ccPsiGoodsCodes = Nothing
                _ccPsiPartners = Nothing
                _ccMinMaxRanges = Nothing
                _ccStatisticalFormulas = Nothing

                If Not _cacheManager Is Nothing Then
                    _cacheManager.Dispose()
                    _cacheManager = Nothing
                End If

                If Not _connection Is Nothing Then
                    _connection.Dispose()
                    _connection = Nothing
                End If
                _isValid = False
            End If
        End Sub

#End Region


        ''' <summary>
        ''' Copies every declarant field from the OverallContext.CcDeclarants entry keyed by _id, so
        ''' an entry for that id must exist. The totals are written straight to the fields rather
        ''' than through the setters, so a refresh persists nothing.
        ''' </summary>
        Public Sub RefreshDeclarantProperties()
            Dim db As CacheObjects.DeclarantsCacheObject
            db = CType(OverallContext.CcDeclarants.Item(_id).Obj, CacheObjects.DeclarantsCacheObject)
            _name = db.Organisation
            _recipient = db.Recipient
            _recipientReference = db.RecipientReference
            _agreementId = db.AgreementId
            _authenticationCode = db.AuthenticationCode
            _contactPerson = db.ContactPerson
            _contactEmail = db.ContactEmail
            _categoryArrival = db.CategoryArrival
            _categoryDispatch = db.CategoryDispatch
            _viesEnabled = db.ViesEnabled
            _etsEnabled = db.EtsEnabled
            _defaultNationalRegion = db.DefaultNationalRegion
            _totalArrival = db.TotalArrival
            _totalDispatch = db.TotalDispatch
            _checked = db.Checked
        End Sub


#Region "Returns and ReturnHeader handling"
        ''' <summary>
        ''' Doubles each single quote so the value stays inside a quoted SQL literal; for example,
        ''' a'b becomes a''b, and Nothing becomes an empty string.
        ''' </summary>
        Private Shared Function QuoteSql(ByVal value As String) As String
            If value Is Nothing Then Return String.Empty
            Return value.Replace("'", "''")
        End Function

        ''' <summary>
        ''' Returns the number of the open header for a flow and period, creating one if none
        ''' matches. With ETS enabled in OverallContext, the category comes from GetRequiredCat and
        ''' is written to requiredCategory, and ETS headers are matched regardless of flow.
        ''' Otherwise requiredCategory is left as passed, and headers are matched by flow and period
        ''' only. Headers with ReturnType Null or a non-zero IsApproved never match.
        ''' </summary>
        Public Function GetHeader(ByVal flow As ReturnFlow, ByVal period As String, _
            ByVal hasServiceCode As Boolean, ByVal hasCn8Code As Boolean, ByRef requiredCategory As ReturnCategory) As Integer

            Dim headerObj As Object
            Dim sqlStatement As String
            If OverallContext.EtsEnabled Then
                sqlStatement = "SELECT ReturnNumber FROM ReturnHeaders " & _
                          " WHERE {0} ReturnPeriod ='" & QuoteSql(period) & "'"

                ' A period of 4 characters or fewer is a year. A longer one is an ETS quarter
                ' when its fifth character is "-" (see Formatters.FormatReturnPeriod).
                Dim isAnnual As Boolean = period.Length <= 4
                Dim isQuarterly As Boolean = Not (isAnnual) AndAlso _
                    period.Substring(4, 1) = "-"
                ' Get required category
                requiredCategory = GetRequiredCat(hasServiceCode, hasCn8Code, flow, isQuarterly, isAnnual)
                ' The {0} placeholder becomes an empty string for ETS, or a ReturnFlow condition
                ' ending in AND otherwise, so the WHERE clause is well formed in both cases.
                If requiredCategory = ReturnCategory.ETS Then
                    sqlStatement = String.Format(CultureInfo.InvariantCulture, sqlStatement, _
                                                 "")
                Else
                    Dim t As String = "ReturnFlow ='" & Types.TypeConverter.ToString(flow) & "' AND "
                    sqlStatement = String.Format(CultureInfo.InvariantCulture, sqlStatement, t)
                End If
                sqlStatement &= " AND ReturnCategory ='" & Types.TypeConverter.ToString(requiredCategory) & "' "
            Else
                sqlStatement = "SELECT ReturnNumber FROM ReturnHeaders " & _
                          " WHERE ReturnFlow ='" & Types.TypeConverter.ToString(flow) & "' " & _
                          "AND ReturnPeriod ='" & QuoteSql(period) & "'"
            End If

            sqlStatement &= " AND ReturnType <>'" & Types.TypeConverter.ToString(ReturnType.Null) & _
                        "' AND IsApproved=0"

            ' A Nothing result is treated as no matching header, which leads to creating one.
            headerObj = Me._connection.Execute(sqlStatement)
            If headerObj Is Nothing Then
                Dim cat As ReturnCategory
                If OverallContext.EtsEnabled Then
                    cat = requiredCategory
                    ' ETS headers are created with flow Unknown, to match the query that ignored
                    ' flow for them.
                    If cat = ReturnCategory.ETS Then flow = ReturnFlow.Unknown

                Else
                    ' Without ETS, the category comes from the declarant: the arrival category for
                    ' Arrival, and the dispatch category for every other flow.
                    If flow = ReturnFlow.Arrival Then
                        cat = Me.CategoryArrival
                    Else
                        cat = Me.CategoryDispatch
                    End If
                End If
                headerObj = CreateNewHeader(flow, period, cat)
            End If

            Return CType(headerObj, Integer)
        End Function

        ''' <summary>
        ''' Chooses the category in priority order. ETS wins when this declarant has ETS enabled and
        ''' the line has a service code or the period is annual or quarterly. An arrival gets the
        ''' declarant's arrival category for non-quarterly periods. A dispatch with VIES gets Fiscal
        ''' when the period is quarterly or there is no dispatch category, and Combined otherwise;
        ''' without VIES it gets the dispatch category for non-quarterly periods. Anything else
        ''' gives Unknown; for example, a quarterly arrival for a non-ETS declarant yields Unknown.
        ''' </summary>
        Private Function GetRequiredCat(ByVal hasServiceCode As Boolean, ByVal hasCn8Code As Boolean, ByVal flow As ReturnFlow, ByVal quarterly As Boolean, ByVal annually As Boolean) As ReturnCategory
            Dim requiredCategory As ReturnCategory = ReturnCategory.Unknown

            ' Uses this declarant's EtsEnabled, whereas GetHeader branches on
            ' OverallContext.EtsEnabled.
            If EtsEnabled Then
                If hasServiceCode OrElse annually OrElse quarterly Then
                    requiredCategory = ReturnCategory.ETS
                    Return requiredCategory
                End If
            End If

            ' Checks are not made per flow, but per time/flow
            If flow = ReturnFlow.Arrival Then ' Arrival
                If Not quarterly Then
                    If Me.CategoryArrival <> ReturnCategory.Null Then
                        requiredCategory = Me.CategoryArrival
                    End If
                End If
            Else ' Dispatch
                If ViesEnabled Then
                    If quarterly OrElse CategoryDispatch = ReturnCategory.Null Then
                        requiredCategory = ReturnCategory.Fiscal
                        Return requiredCategory
                    End If
                End If

                ' Reached only when VIES is off, or when VIES is on with a dispatch category set
                ' and a non-quarterly period.
                If ViesEnabled Then
                    requiredCategory = ReturnCategory.Combined
                ElseIf CategoryDispatch <> ReturnCategory.Null AndAlso Not quarterly Then
                    requiredCategory = Me.CategoryDispatch
                End If
            End If

            Return requiredCategory
        End Function

        ''' <summary>
        ''' Inserts a Normal header with IsLocked 0, numbered one past GetHighestReturnNumber; for
        ''' example, a PSI maximum of 17 and a LastReturnNumber of 20 give 21. It then records the
        ''' new number through the HighestReturnNumber setter.
        ''' </summary>
        Private Function CreateNewHeader(ByVal flow As ReturnFlow, _
            ByVal period As String, ByVal category As ReturnCategory) As Integer
            Dim newHighest As Integer
            Dim sqlStatement As String

            newHighest = GetHighestReturnNumber() + 1

            sqlStatement = "INSERT INTO ReturnHeaders (ReturnNumber, ReturnPeriod, ReturnFlow, ReturnType, ReturnCategory, ValuesInEuro, IsLocked) "
            sqlStatement &= " VALUES ("
            sqlStatement &= newHighest.ToString(CultureInfo.InvariantCulture) & " , '"
            sqlStatement &= QuoteSql(period) & "' , '"

            sqlStatement &= Types.TypeConverter.ToString(flow) & "' , '"
            sqlStatement &= Types.TypeConverter.ToString(ReturnType.Normal) & "' , '"
            sqlStatement &= Types.TypeConverter.ToString(category) & "' , "

            ' ValuesInEuro is written as -1 for an EMU country and 0 otherwise.
            If OverallContext.IsEmuCountry Then
                sqlStatement &= "-1  , "
            Else
                sqlStatement &= "0  , "
            End If
            sqlStatement &= "0" & " )"
            _connection.Execute(sqlStatement)

            HighestReturnNumber = newHighest
            Return newHighest
        End Function


        ' ReturnContext
        Public Property HighestReturnNumber() As Integer
            Get
                ' Each read queries both databases; the value is not cached.
                Return _
                 GetHighestReturnNumber()
            End Get
            Set(ByVal Value As Integer)
                ' Lower values are ignored, so the stored LastReturnNumber never moves backwards;
                ' with a current highest of 21, setting 19 does nothing, while 21 or 22 is
                ' written.
                If Value < GetHighestReturnNumber() Then Return

                Dim sqlStatement As String = Nothing
                Try
                    sqlStatement = "UPDATE Declarants " & _
                        "SET LastReturnNumber = {0} " & _
                        "WHERE  Declarant ='{1}'"
                    sqlStatement = String.Format(CultureInfo.InvariantCulture, sqlStatement, _
                        Value, QuoteSql(Me.Id))
                    ' The number is written to the declarant row through the OverallContext
                    ' connection, not to the PSI; failures are reported and swallowed unless
                    ' critical.
                    OverallContext.Connection.ExecuteSimple(sqlStatement)
                Catch e As Exception
                    EH.Handler.Report(e, sqlStatement)
                    If EH.Handler.IsCritical(e) Then Throw
                End Try
            End Set
        End Property

        ' ReturnContext
        Private Function GetHighestReturnNumber() As Integer
            ' Returns the larger of the PSI's highest ReturnNumber and the declarant's
            ' LastReturnNumber, counting DBNull as 0; for example, an empty ReturnHeaders table
            ' and a LastReturnNumber of 20 give 20. Any failure is rethrown wrapped in
            ' AppException, so CreateNewHeader never continues with an unread number.
            Dim sqlStatement As String = Nothing

            Try
                Dim highestPsi As Integer
                Dim highestMs As Integer

                sqlStatement = "SELECT MAX(ReturnNumber) FROM ReturnHeaders "
                Dim result As Object = _connection.Execute(sqlStatement)
                If result Is DBNull.Value Then
                    highestPsi = 0
                Else
                    highestPsi = Convert.ToInt32(result, CultureInfo.InvariantCulture)
                End If
                sqlStatement = "SELECT LastReturnNumber " & _
                    "from Declarants " & _
                    "WHERE Declarant ='{0}'"
                sqlStatement = String.Format(CultureInfo.InvariantCulture, sqlStatement, QuoteSql(Me.Id))
                ' This query runs on the OverallContext connection; a missing declarant row
                ' returns Nothing, which Convert.ToInt32 turns into 0.
                result = OverallContext.Connection.Execute(sqlStatement)
                If result Is DBNull.Value Then
                    highestMs = 0
                Else
                    highestMs = Convert.ToInt32(result, CultureInfo.InvariantCulture)
                End If
                Return Math.Max(highestPsi, highestMs)
            Catch ex As Exception
                EH.Handler.Log(ex, sqlStatement)
                Throw New AppException(ex, sqlStatement)
            End Try
        End Function

        ''' <summary>
        ''' Clears locks on each of the eight listed PSI tables. When id is the open PSI and a
        ''' connection is supplied, that connection is used and left open. Otherwise a temporary
        ''' connection is opened for id and always disposed in Finally. Returns False for a missing
        ''' file or a non-critical exception.
        ''' </summary>
        Public Shared Function PurgeLocks(ByVal id As String, ByVal currentPsiConnection As PritalorDataConnection) As Boolean

            Dim psiArray() As String = { _
                "LineModels", "MinMaxRanges", "NetMassFactors", "PsiGoodsCodes", _
                "PsiPartners", _
            "ReturnHeaders", "ReturnLines", "StatisticalFormulas"}
            Dim tableKey As String

            ' Are they the same
            If IsCurrentId(id) AndAlso Not currentPsiConnection Is Nothing Then
                ' Already open and active
                For Each tableKey In psiArray
                    currentPsiConnection.PurgeLocks(tableKey)
                Next
                Return True
            End If

            ' This is another Psi, so open the database and purge it.
            Dim currentPsi As PritalorDataConnection = Nothing
            Try
                Dim psiSafenetLocation As String = Deploy("Psi", id)
                If Not File.Exists(psiSafenetLocation) Then
                    EH.Handler.Log(Nothing, "File does not exist", psiSafenetLocation)
                    Return False
                End If

                currentPsi = New PritalorDataConnection("Psi", id)


                ' Open the connection
                currentPsi.Open()

                For Each tableKey In psiArray
                    currentPsi.PurgeLocks(tableKey)
                Next
                Return True
            Catch ex As Exception
                EH.Handler.Report(ex, id)
                If EH.Handler.IsCritical(ex) Then Throw
                Return False
            Finally
                If Not currentPsi Is Nothing Then
                    currentPsi.Dispose()
                    currentPsi = Nothing
                End If
            End Try
        End Function

#End Region

    End Class
End Namespace
