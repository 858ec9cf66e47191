' Holds one currency row of the ExchangeRates table, keyed by its currency code, with a
' description, an exchange rate, a euro rate derived from the global OverallContext.EuroRate, and
' a display timestamp. Loading reads columns 2, 4 and 6 and derives the euro rate. Saving writes
' the same columns back, stamps the save time and, for the EUR row, updates the global euro rate.
' The nested validators keep the two rates consistent through influence lists: editing either rate
' recomputes the other, and changing the code re-evaluates both rates and the description, which
' is filled from a localised caption when one exists.
Imports EH
Imports IDEP.Context
Imports Jalvedor
Imports System.Globalization
Imports Validation

Namespace IDEP.FieldSets

    Public Class ExchangeRateRecord
        Inherits KeyFieldSet

#Region "Public properties"
        Public ReadOnly Property Description As TextField
            Get
                Return _description
            End Get
        End Property

        Public ReadOnly Property ExchangeRate As NumberField
            Get
                Return _exchangeRate
            End Get
        End Property

        Public ReadOnly Property EuroRate As NumberField
            Get
                Return _euroRate
            End Get
        End Property

        Public ReadOnly Property Timestamp() As String
            Get
                Return _timestamp
            End Get
        End Property
#End Region

#Region "Public methods"
        Public Sub New(ByVal psiContext As Context.PsiContext)
            ' SetupFields has to run before AssignInfluenceLists, because the influence lists link
            ' the field objects that SetupFields creates.
            MyBase.New(psiContext, OverallContext.CcExchangeRates, "ExchangeRates", "CurrencyCode")
            SetupFields()
            AssignInfluenceLists()
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            MyBase.Dispose(disposing)
        End Sub
#End Region

#Region "Class variables"
        Private _description As TextField
        Private _timestamp As String
        Private _exchangeRate As NumberField
        Private _euroRate As NumberField
#End Region

#Region "Public methods"
        Protected Overrides Function OnLoadDataRow(ByVal row As DataRow) As Boolean
            MyBase.OnLoadDataRow(row)

            InfluenceGroup.LoadField(_description, row, 4)
            InfluenceGroup.LoadField(_exchangeRate, row, 2)
            ' The euro rate is derived rather than read: a global euro rate of 40 and an exchange
            ' rate of 20 give 40 / 20 = 2, rounded to the field's decimal digits. A zero or
            ' negative exchange rate leaves the euro rate as it was, which also avoids dividing by
            ' zero.
            If _exchangeRate.Value > 0 Then _euroRate.Value = Alternative.Round(OverallContext.EuroRate / _exchangeRate.Value, _euroRate.DecimalDigits)

            Try
                Dim d As Date
                ' Column 6 holds the last save time as an integer. The default Date, which is what
                ' Nothing converts to, yields an empty timestamp; any other date is shown as
                ' day/month/year hours:minutes in the local culture.
                d = Alternative.IntegerToDateTime(Rows.Utility.GetInteger(row, 6))
                If d = Nothing Then
                    _timestamp = String.Empty
                Else
                    _timestamp = d.ToString("dd/MM/yyyy HH:mm", Culture.Settings.LocalCulture)
                End If
            Catch ex As Exception
                ' A conversion failure is swallowed unless the handler classes it as critical, in
                ' which case it is rethrown wrapped in AppException. When it is swallowed,
                ' _timestamp keeps whatever value it held before.
                EH.Handler.Ignore(ex)
                If EH.Handler.IsCritical(ex) Then Throw New AppException(ex)
            End Try

            Return True
        End Function

        Protected Overrides Function OnSaveDataRow(ByVal row As DataRow) As Boolean
            MyBase.OnSaveDataRow(row)

            ' A disabled description holds a localised caption placed there by valDescription, so
            ' the currency code itself is stored in column 4 instead.
            If _description.Enabled Then
                SaveField(_description, row, 4)
            Else
                SaveField(KeyField, row, 4)
            End If

            SaveField(_exchangeRate, row, 2)
            ' Saving the EUR row, matched case-insensitively, publishes its rate as the global
            ' euro rate that every euro-rate derivation divides by.
            If String.Compare(KeyField.Value, "EUR", True, CultureInfo.InvariantCulture) = 0 Then OverallContext.EuroRate = _exchangeRate.Value
            ' Every save overwrites column 6 with the current time, in the integer form that
            ' OnLoadDataRow converts back.
            row(6) = Alternative.DateTimeToInteger(Date.Now)
            Return True
        End Function
#End Region

#Region "Private methods"
        Private Sub SetupFields()
            With KeyField
                .Mask = "AAA"
                .MaxLength = OverallContext.FieldLength("CurrencyCode")
                .Validator = New valCurrencyCode
            End With
            _description = New TextField("Description", New valDescription, Me)

            _exchangeRate = New NumberField("ExchangeRate", New valExchangeRate, Me)
            With _exchangeRate
                .DecimalDigits = OverallContext.LatestYearInfo("ExchangeRate")
                .MaxLength = OverallContext.LatestYearInfo.FieldLength("ExchangeRate")
                .ZeroAllowed = False
                .Mandatory = True
            End With

            _euroRate = New NumberField("EuroRate", New valEuroRate, Me)
            With _euroRate
                .DecimalDigits = OverallContext.LatestYearInfo("EuroRate")
                .MaxLength = OverallContext.LatestYearInfo.FieldLength("EuroRate")
                .ZeroAllowed = False
                .Mandatory = True
            End With
        End Sub

        Private Sub AssignInfluenceLists()
            Validation.Utility.AssignInfluenceList(KeyField, _exchangeRate, _euroRate, _description)
            Validation.Utility.AssignInfluenceList(_exchangeRate, _euroRate)
            Validation.Utility.AssignInfluenceList(_euroRate, _exchangeRate)
        End Sub
#End Region

#Region "Field validators"
        Private Class valCurrencyCode
            Inherits KeyFieldValidator
            Public Overrides Sub Evaluate(ByVal [field] As TextField)
                MyBase.Evaluate([field])
                ' A code shorter than the maximum length is flagged as empty, so with MaxLength 3
                ' a two-letter entry does not count as filled.
                If [field].Value.Length < [field].MaxLength Then [field].IsEmpty = True
            End Sub
        End Class

        Private Class valDescription
            Inherits TextValidator
            Public Overrides Sub Evaluate(ByVal [field] As TextField)
                With [field]
                    Dim rec As ExchangeRateRecord
                    rec = .InfluenceGroup
                    ' Because the field is enabled first during an import, it stays enabled when
                    ' no caption is found.
                    If rec.ImportInProgress Then .Enabled = True
                    ' For a valid code with a localised caption, the caption becomes the
                    ' description and the field is locked. HasChanges is restored afterwards so
                    ' that this automatic fill does not mark the record as edited.
                    If rec.KeyField.IsValid Then
                        Dim cap As String
                        cap = Localisation.ResourceManager.GetCaption(rec.KeyField.Value, "Currency")
                        If Not Localisation.ResourceManager.NoTranslation(cap) Then
                            Dim prevState As Boolean
                            prevState = rec.HasChanges
                            .Value = cap
                            rec.HasChanges = prevState
                            .Enabled = False
                            .IsValid = True
                            .IsEmpty = False
                            Exit Sub
                        End If
                    End If
                    ' When there is no caption, a field that an earlier caption locked is unlocked
                    ' and emptied so a description must be typed. In consult-only mode it is left
                    ' as it is.
                    If Not .Enabled And Not rec.ConsultOnly Then
                        .Enabled = True
                        .Value = ""
                    End If
                    MyBase.Evaluate([field])
                End With
            End Sub
        End Class

        Private Class valExchangeRate
            Inherits NumberValidator
            Public Overrides Sub Evaluate(ByVal [field] As NumberField)
                With [field]
                    Dim rec As ExchangeRateRecord
                    rec = .InfluenceGroup
                    ' The base evaluation runs both before and after the adjustments, so validity
                    ' reflects the value that is kept. When the change came from a non-zero,
                    ' visible euro rate, the exchange rate is back-computed: a global euro rate of
                    ' 40 and a euro rate of 2 give 40 / 2 = 20.
                    MyBase.Evaluate([field])
                    If OverallContext.IsEmuCountry AndAlso String.Compare(rec.KeyField.Value, "EUR", True, CultureInfo.InvariantCulture) = 0 Then .Value = 1
                    If .IsInfluencedBy(rec.EuroRate) Then
                        If Not rec.EuroRate.Value = Nothing Then
                            If rec.EuroRate.Visible Then .Value = OverallContext.EuroRate / rec.EuroRate.Value
                        End If
                    End If
                    MyBase.Evaluate([field])
                End With
            End Sub
        End Class

        Private Class valEuroRate
            Inherits NumberValidator
            Public Overrides Sub Evaluate(ByVal [field] As NumberField)
                With [field]
                    Dim rec As ExchangeRateRecord
                    rec = .InfluenceGroup
                    ' The euro rate is hidden when no global euro rate is set or when this record
                    ' is EUR itself. Otherwise it is shown and, after a change to the exchange
                    ' rate, recomputed as the global euro rate divided by that rate, skipping a
                    ' zero rate.
                    If OverallContext.EuroRate = Nothing Or String.Compare(rec.KeyField.Value, "EUR", True, CultureInfo.InvariantCulture) = 0 Then
                        .Visible = False
                    Else
                        .Visible = True
                        If .IsInfluencedBy(rec.ExchangeRate) Then
                            If rec.ExchangeRate.Value <> Nothing Then .Value = OverallContext.EuroRate / rec.ExchangeRate.Value
                        End If
                    End If
                    MyBase.Evaluate([field])
                End With
            End Sub
        End Class
#End Region
    End Class

End Namespace
