' Gathers the name, contact and address details of one party from a source chosen by its kind. A
' collecting centre is read from the centre cache, a Psi from the declarant cache, and a Tpd from
' local settings. All lookups happen once in the constructor, and afterwards the object is
' read-only. Empty strings are turned into Nothing, so callers and AddressAvailable can test
' presence with a single Nothing check.
Imports Caching
Imports IDEP.Context
Imports Rows

Namespace IDEP.Output.Edi
	Public Class Party
		Private _id As String
		Private _name As String
		Private _contactPerson As String
		Private _agreementId As String
		Private _password As String
		Private _streetName As String
		Private _streetNumber As String
		Private _postcode As String
		Private _city As String
		Private _country As String
		Private _phone As String
		Private _fax As String
		Private _email As String
		Private _routingAddress As String
		Private _simplifiedAllowed As Boolean
		''' <summary>
		''' The id is kept as given. If the id is not found in the relevant cache, every other field
		''' stays Nothing and SimplifiedAllowed stays False.
		''' </summary>
		Public Sub New(ByVal partyType As PartyKind, ByVal id As String)
			_id = id
			Select Case partyType
				Case PartyKind.CollectingCentre
					Dim centreItem As CacheItem = OverallContext.CcCollectionCentres.Item(id)
					If Not centreItem Is Nothing Then
						Dim cco As IDEP.CacheObjects.CollectingCentreObject = CType(centreItem.Obj, IDEP.CacheObjects.CollectingCentreObject)
						_name = cco.Organisation
						_contactPerson = cco.ContactPerson
						_streetName = cco.StreetAddress
						_postcode = cco.Postcode
						_city = cco.PostalDistrict
						_phone = cco.ContactPhone
						_fax = cco.ContactFax
						_email = cco.ContactEmail
						_routingAddress = cco.RoutingAddress
						' Only for PT is the flag read from the centre record, with True passed as
						' the second argument. Every other member state allows it.
						If OverallContext.MemberState = Culture.EU.MemberState.PT Then
							_simplifiedAllowed = cco("SimplifiedAllowed", True)
						Else
							_simplifiedAllowed = True
						End If
					End If
				' Declarants supply an agreement id and a recipient reference but no routing
				' address. The recipient reference is exposed as Password.
				Case PartyKind.Psi
					Dim declarantItem As CacheItem = OverallContext.CcDeclarants.Item(id)
					If Not declarantItem Is Nothing Then
						Dim ado As IDEP.CacheObjects.DeclarantsCacheObject = CType(declarantItem.Obj, IDEP.CacheObjects.DeclarantsCacheObject)
						_name = ado.Organisation
						_contactPerson = ado.ContactPerson
						_agreementId = ado.AgreementId
						_password = ado.RecipientReference
						_streetName = ado.StreetAddress
						_postcode = ado.Postcode
						_city = ado.PostalDistrict
						_phone = ado.ContactPhone
						_fax = ado.ContactFax
						_email = ado.ContactEmail
					End If
				' Tpd details come from local settings rather than a cache, so the id plays no
				' part in this lookup.
				Case PartyKind.Tpd
					_name = OverallContext.LocalSetting("TpdOrganisation")
					_contactPerson = OverallContext.LocalSetting("TpdContactPerson")
					_agreementId = OverallContext.LocalSetting("TpdAgreementId")
					_password = OverallContext.LocalSetting("TpdRecipientReference")
					_streetName = OverallContext.LocalSetting("TpdStreetAddress")
					_postcode = OverallContext.LocalSetting("TpdPostCode")
					_city = OverallContext.LocalSetting("TpdPostalDistrict")
					_phone = OverallContext.LocalSetting("TpdContactPhone")
					_fax = OverallContext.LocalSetting("TpdContactFax")
					_email = OverallContext.LocalSetting("TpdContactEmail")
			End Select
			' In Visual Basic, string comparison with = treats Nothing as equal to String.Empty,
			' so these checks leave Nothing as it is and only convert empty values.
			If _id = String.Empty Then _id = Nothing
			If _name = String.Empty Then _name = Nothing
			If _contactPerson = String.Empty Then _contactPerson = Nothing
			If _agreementId = String.Empty Then _agreementId = Nothing
			If _password = String.Empty Then _password = Nothing
			If _streetName = String.Empty Then _streetName = Nothing
			If _streetNumber = String.Empty Then _streetNumber = Nothing
			If _postcode = String.Empty Then _postcode = Nothing
			If _city = String.Empty Then _city = Nothing
			If _country = String.Empty Then _country = Nothing
			If _phone = String.Empty Then _phone = Nothing
			If _fax = String.Empty Then _fax = Nothing
			If _email = String.Empty Then _email = Nothing
			If _routingAddress = String.Empty Then _routingAddress = Nothing
		End Sub

		Public ReadOnly Property Id() As String
			Get
				Return _id
			End Get
		End Property

		Public ReadOnly Property Name() As String
			Get
				Return _name
			End Get
		End Property

		Public ReadOnly Property ContactPerson() As String
			Get
				Return _contactPerson
			End Get
		End Property

		Public ReadOnly Property AgreementId() As String
			Get
				Return _agreementId
			End Get
		End Property

		Public ReadOnly Property Password() As String
			Get
				Return _password
			End Get
		End Property

		Public ReadOnly Property StreetName() As String
			Get
				Return _streetName
			End Get
		End Property

		Public ReadOnly Property StreetNumber() As String
			Get
				Return _streetNumber
			End Get
		End Property

		Public ReadOnly Property Postcode() As String
			Get
				Return _postcode
			End Get
		End Property

		Public ReadOnly Property City() As String
			Get
				Return _city
			End Get
		End Property

		Public ReadOnly Property Country() As String
			Get
				Return _country
			End Get
		End Property

		Public ReadOnly Property Phone() As String
			Get
				Return _phone
			End Get
		End Property

		Public ReadOnly Property Fax() As String
			Get
				Return _fax
			End Get
		End Property

		Public ReadOnly Property Email() As String
			Get
				Return _email
			End Get
		End Property

		Public ReadOnly Property RoutingAddress() As String
			Get
				Return _routingAddress
			End Get
		End Property

		''' <summary>
		''' True when any street, postcode, city, country, phone, fax or email value is present.
		''' Name, contact person and routing address are not counted, so a party with only a name
		''' reports False.
		''' </summary>
		Public ReadOnly Property AddressAvailable() As Boolean
			Get
				If _streetName IsNot Nothing Then Return True
				If _streetNumber IsNot Nothing Then Return True
				If _postcode IsNot Nothing Then Return True
				If _city IsNot Nothing Then Return True
				If _country IsNot Nothing Then Return True
				If _phone IsNot Nothing Then Return True
				If _fax IsNot Nothing Then Return True
				If _email IsNot Nothing Then Return True
				Return False
			End Get
		End Property

		''' <summary>
		''' False for Psi and Tpd parties and for a collecting centre missing from the cache.
		''' </summary>
		Public ReadOnly Property SimplifiedAllowed() As Boolean
			Get
				Return _simplifiedAllowed
			End Get
		End Property
	End Class
End Namespace
