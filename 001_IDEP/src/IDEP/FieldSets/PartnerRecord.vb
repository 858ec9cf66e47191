' Holds one partner record keyed by the partner VAT number. A mandatory partner name is stored in
' column 2, after the key data the base class loads and saves. The key's validator uppercases the
' number. In Belgium it accepts three fixed placeholder numbers and two-letter-prefixed numbers
' ending in twelve nines. Every other number goes to the general partner VAT check.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports IDEP.Types
Imports Validation
Imports System.Globalization
Imports System.Data
Imports CN8
Imports IDEP


Namespace IDEP.FieldSets

	Public Class PartnerRecord : Inherits KeyFieldSet

		Private _name As TextField

		Public Sub New(ByVal psiContext As Context.PsiContext)
			MyBase.New(psiContext, psiContext.CcPsiPartners, "PsiPartner", "PartnerVat")
			SetupFields()
		End Sub

		Public ReadOnly Property PartnerName() As TextField
			Get
				Return _name
			End Get
		End Property

		Protected Overrides Function OnLoadDataRow(ByVal row As System.Data.DataRow) As Boolean
			' The base class handles the key; the name follows at position 2.
			MyBase.OnLoadDataRow(row)
			LoadField(_name, row, 2)
			Return True
		End Function

		Protected Overrides Function OnSaveDataRow(ByVal row As System.Data.DataRow) As Boolean
			' Saved at the same position it is loaded from.
			MyBase.OnSaveDataRow(row)
			SaveField(_name, row, 2)
			Return True
		End Function

		Private Sub SetupFields()
			With KeyField
				.Validator = New ValPartnerVat
				.MaxLength = Context.OverallContext.FieldLength("PartnerVat")
				.Mask = "AA"
			End With

			_name = New TextField("PartnerName", Me)
			With _name
				.MaxLength = Context.OverallContext.FieldLength("PartnerName")
				.Mandatory = True
			End With
		End Sub

		Private Class ValPartnerVat : Inherits KeyFieldValidator

			Public Sub New()
				MyBase.New()
			End Sub

			''' <summary>
			''' The extra checks run only after base validation passes, and uppercasing happens
			''' first, so the field ends up holding the uppercase form.
			''' </summary>
			Public Overrides Sub Evaluate(ByVal field As TextField)
				MyBase.Evaluate(field)
				With field
					If .IsValid Then
						.Value = .Value.ToUpper(CultureInfo.InvariantCulture)
						If Context.OverallContext.MemberState = Culture.EU.MemberState.BE AndAlso ("QV999999999999".Equals(.Value, StringComparison.OrdinalIgnoreCase) OrElse "QN999999999999".Equals(.Value, StringComparison.OrdinalIgnoreCase) OrElse "QT999999999999".Equals(.Value, StringComparison.OrdinalIgnoreCase)) Then
							.IsValid = True
							.IsEmpty = False
						ElseIf Context.OverallContext.MemberState = Culture.EU.MemberState.BE AndAlso CType(field.InfluenceGroup, PartnerRecord).IsValidXX9Vat(field) Then
							.IsValid = True
							.IsEmpty = False
						Else
							' All other numbers, and every number outside Belgium, go to the
							' general partner VAT check.
							.IsValid = VatCheck.Check(.Value, IDEP.Types.VatType.Partner, .IsEmpty)
						End If

					End If
				End With
			End Sub
		End Class

		''' <summary>
		''' Accepts a two-letter prefix followed by twelve nines; a null, empty or shorter value
		''' fails. Longer values are cut to 14 characters and written back to the field. Example:
		''' "FR9999999999997" becomes "FR999999999999" and passes if FR is a listed partner country.
		''' </summary>
		Private Function IsValidXX9Vat(ByVal field As TextField) As Boolean
			Dim result As Boolean
			Dim vat As String = field.Value
			If vat = Nothing OrElse vat.Length < 14 Then
				result = False
			Else
				If vat.Substring(2, 12) <> "999999999999" Then
					result = False
				Else
					If vat.Length > 14 Then
						vat = vat.Substring(0, 14)
						field.Value = vat
					End If
					' EL is accepted outright and GR rejected; any other prefix must appear in the
					' latest year's partner country list.
					Select Case field.Value.Substring(0, 2).ToUpperInvariant()
						Case "EL"
							result = True
						Case "GR" ' Not valid for Belgium
							result = False
						Case Else
							result = Context.OverallContext.LatestYearInfo.CcPartnerCountries.Contains(field.Value.Substring(0, 2).ToUpperInvariant())
					End Select
				End If
			End If
			Return result
		End Function

	End Class

End Namespace
