' Holds one collecting-centre record and lets callers read it back. The constructor takes twelve
' strings and stores them unchanged, and read-only properties expose them. A default indexed
' property answers named yes/no questions by parsing the semicolon-separated flag string each time
' it is called, so nothing is cached. As an ICacheObject, the class returns its pick values in a
' fixed order that differs from the constructor order.
Imports Jalvedor.Database
Imports Caching


Namespace IDEP.CacheObjects

    ''' <summary>
    ''' Field names returned
    ''' recipient, organisation, streetAddress, postcode, postalDistrict, contactPerson, contactPhone, contactEmail, contactFax
    ''' </summary>
    Public Class CollectingCentreObject
        Implements ICacheObject

#Region " Constructor "
        ''' <summary>
        ''' Every argument is stored as given, with no validation or trimming, so Nothing or empty
        ''' values pass straight through to the properties.
        ''' </summary>
        Public Sub New(ByVal recipient As String, ByVal routingAddress As String, ByVal organisation As String, ByVal streetAddress As String, ByVal postcode As String, ByVal postalDistrict As String, _
                       ByVal contactPerson As String, ByVal contactPhone As String, ByVal contactEmail As String, ByVal contactFax As String, ByVal otherEmail As String, _
                       ByVal flags As String)
            Me._recipient = recipient
            Me._routingAddress = routingAddress
            Me._organisation = organisation
            Me._streetAddress = streetAddress
            Me._postcode = postcode
            Me._postalDistrict = postalDistrict
            Me._contactPerson = contactPerson
            Me._contactPhone = contactPhone
            Me._contactEmail = contactEmail
            Me._contactFax = contactFax
            Me._otherEmail = otherEmail
            Me._flags = flags
        End Sub
#End Region

#Region " Properties "
        Private _recipient As String
        Public ReadOnly Property Recipient() As String
            Get
                Return Me._recipient
            End Get
        End Property

        Private _routingAddress As String
        Public ReadOnly Property RoutingAddress() As String
            Get
                Return Me._routingAddress
            End Get
        End Property

        Private _organisation As String
        Public ReadOnly Property Organisation() As String
            Get
                Return Me._organisation
            End Get
        End Property

        Private _streetAddress As String
        Public ReadOnly Property StreetAddress() As String
            Get
                Return Me._streetAddress
            End Get
        End Property

        Private _postcode As String
        Public ReadOnly Property Postcode() As String
            Get
                Return Me._postcode
            End Get
        End Property

        Private _postalDistrict As String
        Public ReadOnly Property PostalDistrict() As String
            Get
                Return Me._postalDistrict
            End Get
        End Property

        Private _contactPerson As String
        Public ReadOnly Property ContactPerson() As String
            Get
                Return Me._contactPerson
            End Get
        End Property

        Private _contactPhone As String
        Public ReadOnly Property ContactPhone() As String
            Get
                Return Me._contactPhone
            End Get
        End Property

        Private _contactEmail As String
        Public ReadOnly Property ContactEmail() As String
            Get
                Return Me._contactEmail
            End Get
        End Property

        Private _contactFax As String
        Public ReadOnly Property ContactFax() As String
            Get
                Return Me._contactFax
            End Get
        End Property

        Private _otherEmail As String
        Public ReadOnly Property OtherEmail() As String
            Get
                Return Me._otherEmail
            End Get
        End Property

        ''' <summary>
        ''' The flag string holds "name=value" pairs separated by semicolons. It is only read by
        ''' FlagValue, which parses it again on every call.
        ''' </summary>
        Private _flags As String
        ''' <summary>
        ''' Returns the boolean value of the flag if set, defaultValue otherwise
        ''' </summary>
        Default Public ReadOnly Property FlagValue(ByVal flagName As String, ByVal defaultValue As Boolean) As Boolean
            Get
                ' A missing flag name short-circuits to the default before "=" is appended, so the
                ' concatenation below never sees Nothing.
                If flagName Is Nothing Then
                    Return defaultValue
                End If

                ' Appending "=" makes the prefix test match whole keys only. For example, the flag
                ' "print" matches "print=yes" but not "printer=yes".
                flagName &= "="
                ' A null or empty flag string cannot contain any pair, so the default is returned
                ' without splitting.
                If Me._flags Is Nothing OrElse Me._flags.Length = 0 Then
                    Return defaultValue
                End If
                ' Empty segments, such as those from a trailing ";", simply fail the prefix test
                ' and are skipped.
                For Each pair As String In Me._flags.Split(New Char() {";"c})
                    ' The key is compared case-insensitively and the first matching pair decides.
                    ' With "Print=Yes;print=no", asking for "print" returns True and the later
                    ' pair is never examined.
                    If pair.StartsWith(flagName, System.StringComparison.OrdinalIgnoreCase) Then
                        ' Only case is normalised, not spacing. "YES" becomes "yes" and counts as
                        ' True, but "yes " with a trailing space matches no case and yields the
                        ' default.
                        Dim value As String = pair.Substring(flagName.Length).ToLower(Globalization.CultureInfo.InvariantCulture)
                        Select Case value
                            Case "yes", "true", "1"
                                Return True
                            Case "no", "false", "0"
                                Return False
                            ' An unrecognised value ends the search at once with the default, even
                            ' if a later pair with the same key holds a valid value.
                            Case Else
                                Return defaultValue
                        End Select
                    End If
                Next
                Return defaultValue
            End Get
        End Property

#End Region

#Region " Interface ICacheObject "
        ''' <summary>
        ''' Positions are fixed: Recipient first, ContactFax before ContactEmail, and RoutingAddress
        ''' last at index 10. Callers that read pick values by position depend on this order, so
        ''' inserting or reordering entries shifts every later index.
        ''' </summary>
        Public Function GetPickValues() As String() Implements ICacheObject.GetPickValues
            Return New String() {Recipient, Organisation, StreetAddress, Postcode, PostalDistrict, ContactPerson, ContactPhone, ContactFax, ContactEmail, OtherEmail, _
                                 RoutingAddress}
        End Function
#End Region

    End Class
End Namespace
