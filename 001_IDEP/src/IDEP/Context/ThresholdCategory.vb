' Holds arrival and dispatch thresholds for a category, plus a cache of per-field requirements
' keyed by field name. Initialise parses the thresholds and the statistical-value flag from
' strings, and should run before any threshold is read. AddRequirement fills the cache, and
' IsSent, Applicable, FieldRequirement and FindApplicableFields read it back. A threshold equal to
' Infinite marks that flow as having no threshold in this category.
Imports IDEP.Types
Imports Caching

Namespace IDEP.Context
Public Class ThresholdCategory

    Public Const Fiscal = "F"

    Private _thresholdArrival, _thresholdDispatch As Decimal
    Private _useStatisticalValue As Boolean

    Private _fieldRequirementsCache As New Caching.Cache("FieldRequirements")

    Public Sub Initialise(ByVal thresholdArrival As String, ByVal thresholdDispatch As String, ByVal useStatisticalValue As String)
        ' InvariantCulture makes "1234.5" parse with a dot separator whatever the machine culture
        ' is; a non-numeric string throws FormatException.
        _thresholdArrival = Convert.ToDecimal(thresholdArrival, Globalization.CultureInfo.InvariantCulture)
        _thresholdDispatch = Convert.ToDecimal(thresholdDispatch, Globalization.CultureInfo.InvariantCulture)
        ' Case-insensitive comparison with "True", so "true" and "TRUE" both set the flag; any
        ' other value, including Nothing, gives False.
        _useStatisticalValue = (String.Compare(useStatisticalValue, Boolean.TrueString, True, Globalization.CultureInfo.InvariantCulture) = 0)
    End Sub

    ''' <summary>
    ''' An Infinite threshold is reported as zero, so a stored 0 and an Infinite threshold both read
    ''' 0 here; callers use ReturnFlowIsPossible to tell the two apart.
    ''' </summary>
    Default Public ReadOnly Property ThresholdValue(ByVal flow As ReturnFlow) As Decimal
        Get
            If flow = ReturnFlow.Arrival Then
                If _thresholdArrival = ThresholdCategory.Infinite Then
                    Return Decimal.Zero
                Else
                    Return _thresholdArrival
                End If
            Else
                If _thresholdDispatch = ThresholdCategory.Infinite Then
                    Return Decimal.Zero
                Else
                    Return _thresholdDispatch
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' False when the flow's threshold is Infinite: the category has no threshold for that flow.
    ''' Any flow other than Arrival reads the dispatch threshold.
    ''' </summary>
    Public Function ReturnFlowIsPossible(ByVal flow As ReturnFlow) As Boolean
        If flow = ReturnFlow.Arrival Then Return _thresholdArrival <> ThresholdCategory.Infinite
        Return _thresholdDispatch <> ThresholdCategory.Infinite
    End Function

    Public ReadOnly Property UseStatisticalValue() As Boolean
        Get
            Return _useStatisticalValue
        End Get
    End Property

    ''' <summary>
    ''' Sentinel that parsed thresholds are compared against; a match means the flow is not possible
    ''' for this category.
    ''' </summary>
    Public Const Infinite As Decimal = 99999999999999D

    Public ReadOnly Property IsSent(ByVal fieldName As String) As Boolean
        Get
            Select Case fieldName
                ' "Port" is a composite field: it counts as sent if any of the three port fields
                ' is sent. Port fields with no cache entry contribute False through
                ' FieldRequirement.
                Case "Port"
                    Return FieldRequirement("Airport").IsSent Or FieldRequirement("Seaport").IsSent _
                                  Or FieldRequirement("InlandPort").IsSent
                Case Else
                    Return FieldRequirement(fieldName).IsSent
            End Select
        End Get
    End Property

    Public ReadOnly Property Applicable(ByVal fieldName As String) As Boolean
        Get
            Dim cacheItem As CacheItem = _fieldRequirementsCache(fieldName)
            ' A field with no cache entry counts as applicable here, whereas FieldRequirement
            ' returns an all-False requirement for the same field.
            If cacheItem Is Nothing OrElse cacheItem.Obj Is Nothing Then Return True
            Return (DirectCast(cacheItem.Obj, FieldRequirement).Applicable)
        End Get
    End Property

    Public ReadOnly Property FieldRequirement(ByVal fieldName As String) As FieldRequirement
        Get
            Dim cacheItem As CacheItem = _fieldRequirementsCache(fieldName)
            If cacheItem Is Nothing Then
                ' Nothing matches no mnemonic case, so the returned requirement has every flag
                ' False.
                Return New FieldRequirement(Nothing)
            End If
            Dim ret As Boolean = DirectCast(cacheItem.Obj, FieldRequirement).Applicable
            Return DirectCast(cacheItem.Obj, FieldRequirement)
        End Get
    End Property

    ''' <summary>
    ''' The FieldRequirement is built once, at insertion, so later lookups reuse the parsed flags
    ''' instead of re-reading the mnemonic.
    ''' </summary>
    Public Sub AddRequirement(ByVal fieldName As String, ByVal requirementMnemonic As String)
        _fieldRequirementsCache.Add(fieldName, New CacheItem(fieldName, requirementMnemonic, _
                                                             New FieldRequirement(requirementMnemonic)))
    End Sub

    ''' <summary>
    ''' Adds each applicable cached field name to allFields, as both key and value; a Nothing table
    ''' is ignored. Only fields registered through AddRequirement are considered.
    ''' </summary>
    Public Sub FindApplicableFields(ByVal allFields As Hashtable)
        If IsNothing(allFields) Then Exit Sub

        For Each cacheItem As CacheItem In _fieldRequirementsCache
            ' Checking Contains first avoids the ArgumentException that Hashtable.Add throws on a
            ' duplicate key.
            If allFields.Contains(cacheItem.Key) Then GoTo NextEntry
            If Not DirectCast(cacheItem.Obj, FieldRequirement).Applicable Then GoTo NextEntry
            allFields.Add(cacheItem.Key, cacheItem.Key)
NextEntry:
        Next
    End Sub

End Class
End Namespace
