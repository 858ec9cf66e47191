' Defines fields whose value is a string key chosen from a Cache pick list, plus BooleanField,
' which limits that list to the keys "True" and "False". The constructors register the field with
' its InfluenceGroup when one is given, and each real change to Value runs the shared
' HandleNewValue path in AnyField. BooleanField places a Boolean Value and a caption lookup over
' the same string key, so AnyValue still sees the string.
Imports Caching

Namespace Validation
   ''' <summary>
   ''' Derived, enumeration-value specific field class
   ''' </summary>
   Public Class EnumField
      Inherits AnyField

      Public Sub New(ByVal givenName As String, influenceGroup As InfluenceGroup)
         Me.New(givenName, Nothing, influenceGroup)
      End Sub

      Public Sub New(ByVal givenName As String, alternativeValidator As EnumValidator, influenceGroup As InfluenceGroup)
         MyBase.New(givenName)

         ' Falls back to the shared EnumValidator.Instance when no validator is given; the group
         ' is optional.
         If alternativeValidator IsNot Nothing Then
            myValidator = alternativeValidator
         Else
            myValidator = EnumValidator.Instance
         End If
         If influenceGroup IsNot Nothing Then
            influenceGroup.AddField(Me)
         End If
      End Sub

      Public Overrides Property Validator As IAnyValidator
         Get
            Return myValidator
         End Get
         Set(value As IAnyValidator)
            ' Accepts only an EnumValidator; any other validator type throws InvalidCastException.
            myValidator = DirectCast(value, EnumValidator)
         End Set
      End Property

      Public Property PickList As Cache
         Get
            Return myPickList
         End Get
         Set(value As Cache)
            myPickList = value
         End Set
      End Property

      Public Property Value As String
         Get
            Return myValue
         End Get
         Set(newValue As String)
            ' VB string comparison treats Nothing and the empty string as equal, so setting
            ' Nothing on an empty field triggers no change handling.
            If myValue <> newValue Then
               myValue = newValue
               HandleNewValue()
            End If
         End Set
      End Property
      Public Property NumbersOnly As Boolean
         Get
            Return _numbersOnly
         End Get
         Set(value As Boolean)
            _numbersOnly = value
         End Set
      End Property

      Public Sub SelectIfOnlyOneItem()
         ' With exactly one item, that item's key becomes the value; an empty list, several items
         ' or no list leave the value alone.
         If myPickList IsNot Nothing AndAlso myPickList.Count = 1 Then
            Value = myPickList.GetByIndex(0).Key
         End If
      End Sub

      Private myValue As String = String.Empty
      Private myPickList As Cache
      Private myValidator As EnumValidator
      Private _numbersOnly As Boolean

   End Class

   ''' <summary>
   ''' A two-item picklist whose keys match True and False
   ''' </summary>
   Public Class BooleanField
      Inherits EnumField

      ''' <summary>
      ''' The captions are the localised Yes and No.
      ''' </summary>
      Public Sub New(ByVal givenName As String, influenceGroup As InfluenceGroup)
         Me.New(givenName, Nothing, influenceGroup, Localisation.Constants.Yes, Localisation.Constants.No)
      End Sub

      Public Sub New(ByVal givenName As String, influenceGroup As InfluenceGroup, yesNo() As String)
         ' yesNo(0) is the caption for True and yesNo(1) the caption for False; an array with
         ' fewer than two entries throws.
         Me.New(givenName, Nothing, influenceGroup, yesNo(0), yesNo(1))
      End Sub

      Public Sub New(ByVal givenName As String, validator As EnumValidator, influenceGroup As InfluenceGroup, yesNo() As String)
         Me.New(givenName, validator, influenceGroup, yesNo(0), yesNo(1))
      End Sub

      Public Sub New(ByVal givenName As String, influenceGroup As InfluenceGroup, trueValue As String, falseValue As String)
         Me.New(givenName, Nothing, influenceGroup, trueValue, falseValue)
      End Sub

      Public Sub New(ByVal givenName As String, validator As EnumValidator, influenceGroup As InfluenceGroup, trueValue As String, falseValue As String)
         MyBase.New(givenName, validator, influenceGroup)

         ' Keys are the Boolean strings "True" and "False", and the list sorts by caption rather
         ' than by key.
         PickList = New Caching.Cache("YesNo")
         PickList.Add(Boolean.TrueString, trueValue)
         PickList.Add(Boolean.FalseString, falseValue)
         PickList.SortingColumn = CacheColumn.Description
      End Sub

      Public ReadOnly Property DisplayValue() As String
         Get
            ' Looks up the caption for the current key; any key not in the list, including the
            ' initial empty string, shows the False caption.
            Dim lCache = Me.PickList
            Dim CItem As CacheItem = lCache(MyBase.Value)
            If CItem Is Nothing Then
               CItem = lCache(Boolean.FalseString)
            End If
            Return CItem.Description
         End Get
      End Property

      Public Overloads Property Value() As Boolean
         Get
            ' Any key other than "True" reads as False, so an empty field is False.
            Return MyBase.Value = Boolean.TrueString
         End Get
         Set(value As Boolean)
            ' Writes the string key through EnumField.Value, so change detection and
            ' HandleNewValue run as for any enum field.
            If value Then
               MyBase.Value = Boolean.TrueString
            Else
               MyBase.Value = Boolean.FalseString
            End If
         End Set
      End Property

   End Class
End Namespace
