' Holds the one active PSI database context for the process in a shared field. Each context opens
' the deployed PSI file, loads the declarant's properties from OverallContext.CcDeclarants, and
' registers dynamic lookup caches with a CacheManager that then refreshes them. SetCurrentId
' disposes the old context before creating a new one, and keeps the new one only if its
' constructor ran to the end. GetHeader finds an open header for a flow and period or inserts one,
' numbering it from the higher of the PSI's own maximum and the declarant's LastReturnNumber.
' PurgeLocks clears locks on the PSI tables through the active connection or a temporary one.
Imports System.IO
Imports System.Globalization
Imports Jalvedor.Database
Imports IDEP.Caching
Imports IDEP.CacheObjects

Namespace IDEP.Context

Public Class PsiContext
  Implements IDisposable

#Region " Statique "

  ''' <summary>
  ''' Current, CurrentId, IsCurrentId and RefreshCaches all read this field, and only SetCurrentId
  ''' replaces it.
  ''' </summary>
  Private Shared _globalPsiContext As PsiContext

  ''' <summary>
  ''' Does nothing when no context is active, or when its constructor stopped before creating the
  ''' cache manager.
  ''' </summary>
  Public Shared Sub RefreshCaches()
      If _globalPsiContext Is Nothing Then Return
      If _globalPsiContext._cacheManager Is Nothing Then Return
      _globalPsiContext._cacheManager.ForceRefresh()
  End Sub

  Public Shared ReadOnly Property IsPresent() As Boolean
    Get
      Return _globalPsiContext IsNot Nothing
    End Get
  End Property

  Public Shared ReadOnly Property Current() As PsiContext
    Get
      Return _globalPsiContext
    End Get
  End Property

  Public Shared ReadOnly Property CurrentId() As String
    Get
      If _globalPsiContext Is Nothing Then Return Nothing
      Return _globalPsiContext.Id
    End Get
  End Property

  ''' <summary>
  ''' Nothing and the empty string never match, even when the active context itself has no Id.
  ''' </summary>
  Public Shared ReadOnly Property IsCurrentId(ByVal id As String) As Boolean
    Get
      If id Is Nothing Then Return False
      If id = String.Empty Then Return False
      If _globalPsiContext Is Nothing Then Return False
      Return _globalPsiContext.Id = id
    End Get
  End Property

  ''' <summary>
  ''' Returns False only when a new context failed to initialise, and in that case no context is
  ''' left active; clearing with Nothing and re-selecting the active id both return True.
  ''' </summary>
  Public Shared Function SetCurrentId(ByVal id As String) As Boolean
    If id Is Nothing Then
      If _globalPsiContext IsNot Nothing Then
        _globalPsiContext.Dispose()
        _globalPsiContext = Nothing
      End If
      Return True
    ElseIf IsCurrentId(id) Then
      Return True
    Else
      ' The previous context is disposed before the new one opens, so its connection and cache
      ' refreshes are released first, and a failure below leaves nothing active.
      If _globalPsiContext IsNot Nothing Then
        _globalPsiContext.Dispose()
        _globalPsiContext = Nothing
      End If

      ' This only warns; the context is still created however large the file is.
      CheckDatabaseSize(id)

      _globalPsiContext = New PsiContext(id)
      If _globalPsiContext.IsValid Then
        Return True
      Else
        _globalPsiContext.Dispose()
        _globalPsiContext = Nothing
        Return False
      End If
    End If
  End Function

  ''' <summary>
  ''' The check is skipped when the IDEP_NO_SIZE_CHECK environment variable is exactly "yes"
  ''' (case-sensitive) or a NO_SIZE_CHECK.txt file exists in the current working directory.
  ''' Otherwise a warning is shown when the deployed file exceeds 900,000,000 bytes.
  ''' </summary>
  Private Shared Sub CheckDatabaseSize(ByVal id As String)
    Dim path As String = Nothing
    Try
      path = Deployment.Deploy("Psi", id)
      Try
        Dim suppressor As String = Environment.GetEnvironmentVariable("IDEP_NO_SIZE_CHECK")
        If "yes".Equals(suppressor) Then Return
        If IO.File.Exists("NO_SIZE_CHECK.txt") Then Return
      Catch ex As Exception
        EH.Handler.Log(ex, id & " check suppressor")
        If EH.Handler.IsCritical(ex) Then Throw
      End Try
      If File.Exists(path) Then
        Dim info As New IO.FileInfo(path)
        If info.Length > 900000000 Then ' ~ 900 Mb
          Localisation.Message.ShowWarning("DatabaseSizeWarning", id)
        End If
      End If
    Catch ex As Exception
      EH.Handler.Report(ex, path)
      If EH.Handler.IsCritical(ex) Then Throw
    End Try
  End Sub

  ''' <summary>
  ''' Becomes True only on the last step of the constructor and is reset by Dispose, so SetCurrentId
  ''' uses it to keep or discard a new context.
  ''' </summary>
  Public ReadOnly Property IsValid() As Boolean
    Get
      Return _isValid
    End Get
  End Property

#End Region

#Region " Instance "


  Private _name As String
  Private _id As String
  Private _connection As PritalorDataConnection
  Private _isValid As Boolean
  Private _recipient As String
  Private _recipientReference As String
  Private _agreementId As String
  Private _authenticationCode As String
  Private _contactPerson As String
  Private _contactEmail As String
  Private _categoryArrival As Types.ReturnCategory
  Private _categoryDispatch As Types.ReturnCategory
  Private _defaultNationalRegion As String
  Private _totalArrival As Decimal
  Private _totalDispatch As Decimal
  Private _viesEnabled As Boolean
  Private _etsEnabled As Boolean

  ''' <summary>
  ''' These are filled from the PSI tables by the cache manager. Each stays Nothing when the
  ''' constructor stops early, and Dispose only drops the references.
  ''' </summary>
  Private _ccLineModelsArrival As Cache
  Private _ccLineModelsDispatch As Cache
  Private _ccMinMaxRanges As Cache
  Private _ccNetMassFactors As Cache
  Private _ccPsiGoodsCodes As Cache
  Private _ccPsiPartners As Cache
  Private _ccStatisticalFormulas As Cache

  Private _cacheManager As CacheManager
  ''' <summary>
  ''' Loaded from the declarant entry; unlike the totals, setting Checked is not written anywhere.
  ''' </summary>
  Private _checked As Boolean

#Region " Dynamic Properties "

  ''' <summary>
  ''' Each early Return and each caught exception leaves _isValid False. SetCurrentId disposes such
  ''' a half-built instance.
  ''' </summary>
  Public Sub New(ByVal psi As String)
    MyBase.New()

    Const Kind As String = "Psi"
    Dim filename As String = Nothing
    Try
      filename = Context.Deployment.Deploy(Kind, psi)
      ' A missing file returns before _id is set, so Id stays Nothing on this instance.
      If Not File.Exists(filename) Then
        Localisation.Message.ShowWarning("FileDoesNotExist", filename)
        EH.Handler.Log(Nothing, "File does not exist", filename)
        Return
      End If

      _id = psi

      _connection = New PritalorDataConnection("Psi", _id)
      _connection.Open()
      ' A connection that failed to open is kept in _connection so that Dispose still releases it.
      If _connection.State <> ConnectionState.Open Then
        Localisation.Message.ShowWarning("NoPermission", filename)
        EH.Handler.Log(Nothing, "Could not open database", filename)
        Return
      End If

      _cacheManager = New CacheManager("PSI")

      ' This must follow the assignment of _id, because the declarant entry is looked up by that
      ' key.
      RefreshDeclarantProperties()

      ' Cache Autocomplétion Numéro Rubrique
      Dim sql As String = "SELECT ModelName, DeclarantReference, CN8Code, PartnerCountry, Description, SequenceNumber FROM LineModels WHERE IsValid = -1 AND ReturnFlow = 'A'"
      ' Each cache is bound to this connection and its SELECT. LineModels are split into two
      ' caches by ReturnFlow 'A' and 'D', and IsValid = -1 keeps only rows flagged valid.
      _ccLineModelsArrival = _cacheManager.AddCache(_connection, sql, New FillCacheObj( _
          AddressOf CacheObjects.LineModelCacheObject.CreateLineModelCacheObject), CacheType.Dynamic)
      _ccLineModelsArrival.SortingColumn = CacheColumn.Key

      ' Cache Autocomplétion Numéro Rubrique
      sql = "SELECT ModelName, DeclarantReference, CN8Code, PartnerCountry, Description, SequenceNumber FROM LineModels WHERE IsValid = -1 AND ReturnFlow = 'D'"
      _ccLineModelsDispatch = _cacheManager.AddCache(_connection, sql, New FillCacheObj( _
          AddressOf CacheObjects.LineModelCacheObject.CreateLineModelCacheObject), CacheType.Dynamic)
      _ccLineModelsDispatch.SortingColumn = CacheColumn.Key

      ' Cache recherche fourchettes
      sql = "SELECT CN8Code , MinUnitValue, MaxUnitValue, MinNetMassValue, MaxNetMassValue, MinUnitNetMass, MaxUnitNetMass, SequenceNumber FROM MinMaxRanges "
      _ccMinMaxRanges = _cacheManager.AddCache(_connection, sql, New FillCacheObj( _
          AddressOf CacheObjects.MinMaxRangesCacheObject.CreateMinMaxRangesCacheObject), CacheType.Dynamic)
      _ccMinMaxRanges.SortingColumn = CacheColumn.Key

      ' Cache rechercher quantités supplémentaires
      sql = "SELECT FactorName, Description, UnitQualifier, Factor, SequenceNumber FROM NetMassFactors WHERE IsValid = -1"
      _ccNetMassFactors = _cacheManager.AddCache(_connection, sql, New FillCacheObj( _
          AddressOf CacheObjects.NetMassFactorCacheObject.CreateNetMassFactorCacheObject), CacheType.Dynamic)
      _ccNetMassFactors.SortingColumn = CacheColumn.Key

      ' Cache Autocomplétion des codes marchandises du psi
      sql = "SELECT PsiGoodsCode, CN8Code , AdditionalCode, FactorName, GoodsDescription, NeedsValidation, SequenceNumber FROM PsiGoodsCodes WHERE IsValid = -1"
      _ccPsiGoodsCodes = _cacheManager.AddCache(_connection, sql, New FillCacheObj( _
          AddressOf CacheObjects.PsiGoodsCodeCacheObject.CreatePsiGoodsCodeCacheObject), CacheType.Dynamic)
      _ccPsiGoodsCodes.SortingColumn = CacheColumn.Key

      ' Cache Autocomplétion des partenaires du psi
      sql = "SELECT PartnerVat, PartnerName, SequenceNumber FROM PsiPartners WHERE IsValid = -1"
      ' The partner and formula caches use the overload without a FillCacheObj delegate, so no
      ' CacheObjects factory builds their items here.
      _ccPsiPartners = _cacheManager.AddCache(_connection, sql, CacheType.Dynamic)
      _ccPsiPartners.SortingColumn = CacheColumn.Key

      ' Cache formules statistiques
      sql = "SELECT FormulaName, Description, Formula , SequenceNumber FROM StatisticalFormulas WHERE IsValid = -1"
      _ccStatisticalFormulas = _cacheManager.AddCache(_connection, sql, CacheType.Dynamic)
      _ccStatisticalFormulas.SortingColumn = CacheColumn.Key

      ' Refreshing starts only after every cache is registered, so it begins with the full set.
      _cacheManager.StartRefreshment()

      _isValid = True

    Catch ex As Exception
      EH.Handler.Report(ex, filename)
      If EH.Handler.IsCritical(ex) Then Throw
    End Try

  End Sub

  Public ReadOnly Property Name() As String
    Get
      Return _name
    End Get
  End Property

  Public ReadOnly Property Id() As String
    Get
      Return _id
    End Get
  End Property

  Public ReadOnly Property Connection() As PritalorDataConnection
    Get
      Return _connection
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

  Public ReadOnly Property CategoryArrival() As Types.ReturnCategory
    Get
      Return _categoryArrival
    End Get
  End Property

  Public ReadOnly Property CategoryDispatch() As Types.ReturnCategory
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

  Public ReadOnly Property ProdComEnabled() As Boolean
    Get
      Return False
    End Get
  End Property

  ''' <summary>
  ''' True when the declarant has an arrival or a dispatch category other than Null.
  ''' </summary>
  Public ReadOnly Property IntrastatEnabled() As Boolean
    Get
      Return CategoryArrival <> Types.ReturnCategory.Null OrElse CategoryDispatch <> Types.ReturnCategory.Null
    End Get
  End Property

  Public ReadOnly Property DefaultNationalRegion() As String
    Get
      Return _defaultNationalRegion
    End Get
  End Property

  Public ReadOnly Property CcLineModelsArrival() As Cache
    Get
      Return _ccLineModelsArrival
    End Get
  End Property

  Public ReadOnly Property CcLineModelsDispatch() As Cache
    Get
      Return _ccLineModelsDispatch
    End Get
  End Property

  Public ReadOnly Property CcMinMaxRanges() As Cache
    Get
      Return _ccMinMaxRanges
    End Get
  End Property

  Public ReadOnly Property CcNetMassFactors() As Cache
    Get
      Return _ccNetMassFactors
    End Get
  End Property

  Public ReadOnly Property CcPsiGoodsCodes() As Cache
    Get
      Return _ccPsiGoodsCodes
    End Get
  End Property

  Public ReadOnly Property CcPsiPartners() As Cache
    Get
      Return _ccPsiPartners
    End Get
  End Property

  Public ReadOnly Property CcStatisticalFormulas() As Cache
    Get
      Return _ccStatisticalFormulas
    End Get
  End Property


  Public ReadOnly Property CacheManager() As CacheManager
    Get
      Return _cacheManager
    End Get
  End Property

  ''' <summary>
  ''' The setter also passes the value to OverallContext.PutPsiSetting as invariant text, so 1234.5
  ''' is stored as "1234.5" whatever the user's culture. The getter returns only the in-memory
  ''' value.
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

  Public Property [Checked]() As Boolean
    Get
      Return _checked
    End Get
    Set(ByVal value As Boolean)
      _checked = value
    End Set
  End Property

#End Region


#End Region

#Region " IDisposable "

  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

  ''' <summary>
  ''' The cache manager, whose caches were added with this connection, is disposed before the
  ''' connection. _isValid is cleared last, so a disposed context never reports itself valid.
  ''' </summary>
  Private Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      _ccLineModelsArrival = Nothing
      _ccLineModelsDispatch = Nothing
      _ccNetMassFactors = Nothing
      _ccPsiGoodsCodes = Nothing
      _ccPsiPartners = Nothing
      _ccMinMaxRanges = Nothing
      _ccStatisticalFormulas = Nothing

      If _cacheManager IsNot Nothing Then
        _cacheManager.Dispose()
        _cacheManager = Nothing
      End If

      If _connection IsNot Nothing Then
        _connection.Dispose()
        _connection = Nothing
      End If

      _isValid = False
    End If
  End Sub

#End Region

#Region " Actions "

  ''' <summary>
  ''' Copies every declarant field from the OverallContext.CcDeclarants entry keyed by _id,
  ''' overwriting the totals and Checked as well; calling it again picks up changes in that entry.
  ''' </summary>
  Public Sub RefreshDeclarantProperties()
    Dim gp As DeclarantsCacheObject = CType(OverallContext.CcDeclarants.Item(_id).Obj, DeclarantsCacheObject)
    _name = gp.Organisation
    _recipient = gp.Recipient
    _recipientReference = gp.RecipientReference
    _agreementId = gp.AgreementId
    _authenticationCode = gp.AuthenticationCode
    _contactPerson = gp.ContactPerson
    _contactEmail = gp.ContactEmail
    _categoryArrival = gp.CategoryArrival
    _categoryDispatch = gp.CategoryDispatch
    _viesEnabled = gp.ViesEnabled
    _etsEnabled = gp.EtsEnabled
    _defaultNationalRegion = gp.DefaultNationalRegion
    _totalArrival = gp.TotalArrival
    _totalDispatch = gp.TotalDispatch
    _checked = gp.Checked
  End Sub

#End Region

#Region " GetHeader "

  ''' <summary>
  ''' Returns the ReturnNumber of a matching unapproved header, or of one it inserts.
  ''' requiredCategory is only assigned when OverallContext.EtsEnabled is True; otherwise it keeps
  ''' the caller's value.
  ''' </summary>
  Public Function GetHeader( _
          ByVal flow As Types.ReturnFlow, _
          ByVal period As String, _
          ByVal hasServiceCode As Boolean, _
          ByVal hasCn8Code As Boolean, _
          ByRef requiredCategory As Types.ReturnCategory _
          ) As Integer

    'Cherche d'abord si retour dans le psi ou si faut créer une entête
    Dim id As Object
    Dim sql As String
    If OverallContext.EtsEnabled Then
      sql = "SELECT ReturnNumber FROM ReturnHeaders  WHERE {0} ReturnPeriod ='" & SqlText(period) & "'"
      ' A period of four characters or fewer counts as annual. A longer period whose fifth
      ' character is "-" is passed on as the quarterly case. period must not be Nothing here.
      Dim hasPeriodQ As Boolean = period.Length <= 4
      Dim hasPeriodM As Boolean = Not hasPeriodQ AndAlso period.Substring(4, 1) = "-"
      requiredCategory = GetRequiredCat(hasServiceCode, hasCn8Code, flow, hasPeriodM, hasPeriodQ)
      ' ETS headers are not tied to a flow, so the {0} slot is emptied for them; for any other
      ' category it is filled with a ReturnFlow condition.
      If requiredCategory = Types.ReturnCategory.ETS Then
        sql = String.Format(CultureInfo.InvariantCulture, sql, "")
      Else
        Dim s As String = "ReturnFlow ='" & Types.TypeConverter.ToString(flow) & "' AND "
        sql = String.Format(CultureInfo.InvariantCulture, sql, s)
      End If
      sql &= " AND ReturnCategory ='" & Types.TypeConverter.ToString(requiredCategory) & "' "
    Else
      sql = "SELECT ReturnNumber FROM ReturnHeaders  WHERE ReturnFlow ='" & Types.TypeConverter.ToString(flow) & "' AND ReturnPeriod ='" & SqlText(period) & "'"
    End If
    ' Headers whose ReturnType is the Null value are skipped. IsApproved=0 limits the match to
    ' headers not yet approved, so a period whose header is approved gets a new one.
    sql &= " AND ReturnType <>'" & Types.TypeConverter.ToString(Types.ReturnType.Null) & "' AND IsApproved=0"

    id = _connection.Execute(sql)
    If id Is Nothing Then
      Dim category As Types.ReturnCategory
      If OverallContext.EtsEnabled Then
        category = requiredCategory
        ' A new ETS header is stored with flow Unknown, matching the lookup above that ignores
        ' flow for ETS.
        If category = Types.ReturnCategory.ETS Then flow = Types.ReturnFlow.Unknown
      Else
        If flow = Types.ReturnFlow.Arrival Then
          category = CategoryArrival
        Else
          category = CategoryDispatch
        End If
      End If

      id = CreateNewHeader(flow, period, category)
    End If

    Return CInt(id)
  End Function

  ''' <summary>
  ''' When the instance EtsEnabled is set, a service code or an annual or quarterly period returns
  ''' ETS at once, so the quarterly tests below matter only when ETS is off for the declarant.
  ''' Arrivals get CategoryArrival. Dispatches get Fiscal when VIES is on and the period is
  ''' quarterly or CategoryDispatch is Null, and Combined when VIES is on otherwise. Without VIES
  ''' they get CategoryDispatch when it is set and the period is not quarterly. Anything else is
  ''' Unknown; for example, a monthly dispatch with VIES off and CategoryDispatch Null gives
  ''' Unknown.
  ''' </summary>
  Private Function GetRequiredCat(ByVal hasServiceCode As Boolean, ByVal hasCn8Code As Boolean, ByVal flow As Types.ReturnFlow, ByVal quarterly As Boolean, ByVal annually As Boolean) As Types.ReturnCategory
    Dim res As Types.ReturnCategory = Types.ReturnCategory.Unknown
    If EtsEnabled Then
      If hasServiceCode OrElse annually OrElse quarterly Then
        Return Types.ReturnCategory.ETS
      End If
    End If
    If flow = Types.ReturnFlow.Arrival Then
      If CategoryArrival <> Types.ReturnCategory.Null AndAlso Not quarterly Then res = CategoryArrival
    Else
      If ViesEnabled AndAlso (quarterly OrElse CategoryDispatch = Types.ReturnCategory.Null) Then
        res = Types.ReturnCategory.Fiscal
      ElseIf ViesEnabled Then
        res = Types.ReturnCategory.Combined
      ElseIf CategoryDispatch <> Types.ReturnCategory.Null AndAlso Not quarterly Then
        res = CategoryDispatch
      End If
    End If
    Return res

  End Function

  ''' <summary>
  ''' The header is numbered one above GetHighestReturnNumber: with MAX(ReturnNumber) at 41 and
  ''' LastReturnNumber at 45, the new header is 46. ValuesInEuro gets -1 for an EMU country and 0
  ''' otherwise, and IsLocked starts at 0.
  ''' </summary>
  Private Function CreateNewHeader(ByVal flow As Types.ReturnFlow, ByVal period As String, ByVal category As Types.ReturnCategory) As Integer
    Dim id As Integer = GetHighestReturnNumber + 1
    Dim sql As String = "INSERT INTO ReturnHeaders (ReturnNumber, ReturnPeriod, ReturnFlow, ReturnType, ReturnCategory, ValuesInEuro, IsLocked) "
    sql &= " VALUES ("
    sql &= id.ToString(CultureInfo.InvariantCulture) & " , '"
    sql &= SqlText(period) & "' , '"
    sql &= Types.TypeConverter.ToString(flow) & "' , '"
    sql &= Types.TypeConverter.ToString(Types.ReturnType.Normal) & "' , '"
    sql &= Types.TypeConverter.ToString(category) & "' , "
    If OverallContext.IsEmuCountry Then
      sql &= "-1  , "
    Else
      sql &= "0  , "
    End If
    sql &= "0 )"

    _connection.Execute(sql)
    ' Records the number in Declarants, so later numbering stays above it even if this header is
    ' removed from the PSI.
    HighestReturnNumber = id

    Return id
  End Function

  ''' <summary>
  ''' Reading queries both databases each time. The setter writes only when the value is not below
  ''' the current highest, so LastReturnNumber never moves backwards through this property.
  ''' </summary>
  Public Property HighestReturnNumber() As Integer
    Get
      Return GetHighestReturnNumber()
    End Get
    Set(ByVal value As Integer)
      If value >= GetHighestReturnNumber() Then
        Dim sql As String = Nothing
        Try
          sql = "UPDATE Declarants SET LastReturnNumber = {0} WHERE  Declarant ='{1}'"
          sql = String.Format(CultureInfo.InvariantCulture, sql, value, SqlText(Id))
          OverallContext.Connection.ExecuteSimple(sql)
        Catch ex As Exception
          EH.Handler.Report(ex, sql)
          If EH.Handler.IsCritical(ex) Then Throw
        End Try
      End If
    End Set
  End Property

  ''' <summary>
  ''' Takes the larger of the PSI's highest ReturnNumber and the declarant's LastReturnNumber,
  ''' counting each as 0 when its query gives DBNull. Unlike the other methods here, any failure is
  ''' logged and rethrown wrapped in an AppException.
  ''' </summary>
  Private Function GetHighestReturnNumber() As Integer
    ' On consulte la dernière entête créée pour récupérer son numéro
    Dim sql As String = Nothing
    Try
      sql = "SELECT MAX(ReturnNumber) FROM ReturnHeaders "
      Dim result As Object = _connection.Execute(sql)
      Dim psiNumber As Integer
      If result Is DBNull.Value Then
        psiNumber = 0
      Else
        psiNumber = Convert.ToInt32(result, CultureInfo.InvariantCulture)
      End If

      sql = "SELECT LastReturnNumber from Declarants WHERE Declarant ='{0}'"
      sql = String.Format(CultureInfo.InvariantCulture, sql, SqlText(Id))
      result = OverallContext.Connection.Execute(sql)
      Dim contextNumber As Integer
      If result Is DBNull.Value Then
        contextNumber = 0
      Else
        contextNumber = Convert.ToInt32(result, CultureInfo.InvariantCulture)
      End If

      Return Math.Max(psiNumber, contextNumber)
    Catch ex As Exception
      EH.Handler.Log(ex, sql)
      Throw New EH.AppException(ex, sql)
    End Try
  End Function

  ''' <summary>
  ''' Doubles each single quote so the value fits inside a quoted SQL literal; for example, a'b
  ''' becomes a''b. Nothing stays Nothing.
  ''' </summary>
  Private Shared Function SqlText(ByVal value As String) As String
    If value Is Nothing Then Return Nothing
    Return value.Replace("'", "''")
  End Function

#End Region

#Region " PurgeLocks "

  ''' <summary>
  ''' Utilisé par le panneau Outils de la gestion des PSIs. Si on purge le psi actif, on utilise la connection actuelle.
  ''' </summary>
  Public Shared Function PurgeLocks(ByVal id As String, ByVal currentPsiConnection As Jalvedor.Database.PritalorDataConnection) As Boolean
    ' The given connection is reused only when the id is the active one and a connection was
    ' passed. An active id with no connection falls through to opening a second connection to the
    ' same file.
    If PsiContext.IsCurrentId(id) AndAlso currentPsiConnection IsNot Nothing Then
      For Each table As String In New String() {"LineModels", "MinMaxRanges", "NetMassFactors", "PsiGoodsCodes", "PsiPartners", "ReturnHeaders", "ReturnLines", "StatisticalFormulas"}
        currentPsiConnection.PurgeLocks(table)
      Next
    Else
      Dim connection As Jalvedor.Database.PritalorDataConnection = Nothing
      Try
        Const Kind As String = "Psi"
        Dim filename As String = Context.Deployment.Deploy(Kind, id)
        If IO.File.Exists(filename) Then
          connection = New Jalvedor.Database.PritalorDataConnection("Psi", id)
          connection.Open()
          ' The same eight tables are purged as in the branch above.
          For Each table As String In New String() {"LineModels", "MinMaxRanges", "NetMassFactors", "PsiGoodsCodes", "PsiPartners", "ReturnHeaders", "ReturnLines", "StatisticalFormulas"}
            connection.PurgeLocks(table)
          Next
        Else
          EH.Handler.Log(Nothing, "File does not exist", filename)
          ' Returns False for a missing file or a non-critical failure. The Finally block disposes
          ' the temporary connection on every path.
          Return False
        End If
      Catch ex As Exception
        EH.Handler.Report(ex, id)
        If EH.Handler.IsCritical(ex) Then Throw
        Return False
      Finally
        If connection IsNot Nothing Then
          connection.Dispose()
          connection = Nothing
        End If
      End Try
    End If
    Return True
  End Function

#End Region

End Class

End Namespace
