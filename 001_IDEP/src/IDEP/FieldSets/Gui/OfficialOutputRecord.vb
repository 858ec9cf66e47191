' Lets the user pick the channel for the official output of approved, unsent returns and the range
' of return numbers to include. The constructor loads the candidate returns into a cache and
' creates one boolean field for each channel switched on in OverallContext, plus the scope
' options. It then links the fields so that a change to a scope option or to one range bound
' re-runs the nested validator on From and To. That validator fills the bounds from the cache or
' from the caller's range and rejects a From above To. Loading restores the last saved medium from
' user settings, and saving stores the medium reported by Media.
Imports IDEP.Types
Imports IDEP.CacheObjects
Imports Jalvedor
Imports System.IO
Imports System.Globalization
Imports IDEP.Context
Imports System.Configuration
Imports Culture.EU
Imports Jalvedor.Database
Imports Jalvedor.Services.Base
Imports IDEP.CacheObjects.ReturnsCacheObject
Imports Configuration

Namespace IDEP.FieldSets.Gui

	Public Class OfficialOutputRecord
		Inherits Validation.InfluenceGroup

		''' <summary>
		''' Each channel field stays Nothing when its OverallContext flag is off, so code in this
		''' class checks for Nothing before reading it.
		''' </summary>
		Private _disk As Validation.BooleanField
		Private _telecom As Validation.BooleanField
		Private _email As Validation.BooleanField
		Private _autoEmail As Validation.BooleanField
		Private _ftp As Validation.BooleanField
		Private _post As Validation.BooleanField
        Private _internet As Validation.BooleanField
		Private _allPsis As Validation.BooleanField
		Private _currentPsi As Validation.BooleanField
		Private _allReturns As Validation.BooleanField
		Private _selectedReturns As Validation.BooleanField
		''' <summary>
		''' _fromReturn is always created; _toReturn is created only when the member state is not
		''' PT.
		''' </summary>
		Private _fromReturn As Validation.EnumField
		Private _toReturn As Validation.EnumField

		''' <summary>
		''' When set, SelectReturns starts ticked instead of AllPsis, CurrentPsi or AllEntries.
		''' </summary>
		Private _useSelection As Boolean
        ''' <summary>
        ''' Counts the channel fields created in SetupFields. AutoEmail is not counted.
        ''' </summary>
        Private _outputs As Int32
		''' <summary>
		''' Range passed by the caller; zero means no bound, and both zero means no SelectReturns
		''' field.
		''' </summary>
		Private _rangeFrom As Int32
		Private _rangeTo As Int32
		''' <summary>
		''' Both range fields use this cache as their pick list, sorted by description, so View(0)
		''' and View(Count - 1) are the first and last entries.
		''' </summary>
		Private _returnNumbersCache As Caching.Cache
		Private _settings As Configuration.UserSettings
        Private _ediSettings As EdiSettingsRecord
		Private Class valFromTo
			Inherits Validation.EnumValidator


			''' <summary>
			''' Hides the bound when AllPsis is ticked. Otherwise it refills the bound from the
			''' cache or from the caller's range, validates it, and finally checks it against the
			''' other bound.
			''' </summary>
			Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)
				Dim record As OfficialOutputRecord
				Dim isInfluencedByself As Boolean
				Dim itemsCount As Int32
				Dim nextIndex As Int32

				If field IsNot Nothing Then

					record = CType(field.InfluenceGroup, OfficialOutputRecord)

					' When the field counts as influenced by itself, the selected-returns branch
					' below is skipped and the base validator runs instead.
					If field.IsInfluencedBy(field) Then isInfluencedByself = True

					If record._allPsis IsNot Nothing AndAlso record._allPsis.Value Then

						field.Visible = False

					Else

						field.Visible = True

						itemsCount = record._returnNumbersCache.Count
						If itemsCount > 0 Then
							' A change to any scope option resets the bounds to the ends of the
							' cache. With three cached items, From gets the key of View(0) and To
							' the key of View(2).
							If field.IsInfluencedBy(record.CurrentPsi) _
								Or field.IsInfluencedBy(record.SelectedReturns) Or field.IsInfluencedBy(record.AllPsis) _
								Or field.IsInfluencedBy(record.AllReturns) Then
								If field.Name = "From" Then
									nextIndex = 0
								Else
									nextIndex = itemsCount - 1
								End If
								field.Value = CType(record._returnNumbersCache.View(nextIndex), Caching.CacheItem).Key
							End If
						ElseIf itemsCount = 0 Then
							' An empty cache leaves nothing to pick, so the bound is cleared.
							field.Value = String.Empty
						End If

						' In selected-returns mode the caller's range replaces the text value.
						' With rangeFrom 120 and rangeTo 0, From holds 120 and To stays empty. The
						' field is forced valid, so the base pick-list check does not run.
						If Not isInfluencedByself AndAlso record._selectedReturns IsNot Nothing AndAlso record._selectedReturns.Value Then
							field.Value = String.Empty
							If field.Name = "From" Then
								If record._rangeFrom > 0 Then
									field.AnyValue = record._rangeFrom
									field.IsEmpty = False
								End If
							ElseIf record._rangeTo > 0 Then
								field.AnyValue = record._rangeTo
								field.IsEmpty = False
							End If
							field.IsValid = True
						Else
							MyBase.Evaluate(field)
						End If

						' Compares the bounds as numbers via Alternative.ToDecimal: From above To,
						' or To below From, marks this field invalid. The check is skipped when
						' the other bound is empty or when there is no To field (PT).
						If field.IsValid AndAlso record._toReturn IsNot Nothing Then
							If field.Name = "From" Then
								If record._toReturn.Value.Length <> 0 AndAlso Alternative.ToDecimal(field.Value) > Alternative.ToDecimal(record._toReturn.Value) Then
									field.IsValid = False
								End If
							ElseIf record._fromReturn.Value.Length <> 0 AndAlso Alternative.ToDecimal(field.Value) < Alternative.ToDecimal(record._fromReturn.Value) Then
								field.IsValid = False
							End If
						End If
					End If
				End If
			End Sub

		End Class

		''' <summary>
		''' SetupFields must run before AssignInfluenceLists, because the influence lists refer to
		''' the fields it creates.
		''' </summary>
		Public Sub New(ByVal rangeFrom As Int32, ByVal rangeTo As Int32, ByVal ediSettings As EdiSettingsRecord, _
                        ByVal useSelection As Boolean)
			MyBase.New("OfficialOutput")

			_rangeFrom = rangeFrom
			_rangeTo = rangeTo
			_ediSettings = ediSettings
			_useSelection = useSelection
			_settings = New UserSettings( "OfficialOutput", True, False )
			SetupFields()
			AssignInfluenceLists()
		End Sub

		Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' MyBase.Dispose runs even if clearing the cache throws.
            Try
                _ediSettings = Nothing
                _returnNumbersCache.Clear()
            Finally
                MyBase.Dispose(disposing)
            End Try
		End Sub

		''' <summary>
		''' Reads the directory path stored under the given local setting name. It shows a warning
		''' and returns False if the path is not a valid directory or cannot be created. SetupFields
		''' uses it to disable Telecom.
		''' </summary>
		Public Shared Function ValidPath(ByVal name As String) As Boolean
			Dim path As String
			path = OverallContext.LocalSetting(name)
            If Not FileSystem.Utility.IsValidDirectory(path) Then
				Localisation.Message.ShowWarning("InvalidForm", Localisation.ResourceManager.GetCaption("OfficialOutput", "Title"), _
									Localisation.ResourceManager.GetCaption(name) & ": " & path)
				Return False
            ElseIf Not FileSystem.Utility.CreateDirectory(path) Then
                Localisation.Message.ShowWarning("CantCreateDirectory", Localisation.ResourceManager.GetCaption(name), path)
                Return False
            End If
            Return True
        End Function

		Private Sub SetupFields()
            ' Selects approved, unsent returns in return-number order. Each formatted number is
            ' the workstation (single quotes doubled for SQL) followed by the number padded to six
            ' digits, so return 42 becomes the workstation followed by 000042.
            Dim select310 As String = String.Format(CultureInfo.InvariantCulture, "SELECT ReturnNumber, '{0}'+FORMAT(ReturnNumber, '000000') AS FormattedNumber, " & _
                                                    "ReturnType, ReturnFlow, ReturnPeriod FROM ReturnHeaders WHERE IsSent=0 " & _
                                                    "AND IsApproved=-1 ORDER BY ReturnNumber" _
                                                    , Replace(CStr(OverallContext.Workstation), "'", "''"))
            Dim command As PritalorCommand = New PritalorCommand()

            command.Connection = PsiContext.Current.Connection
            _returnNumbersCache = New Caching.Cache("OutputReturnNumbers")

            Caching.CacheManager.FillCache(_returnNumbersCache, select310, _
                                command, False, AddressOf CacheObjects.ReturnsCacheObject.OutputReturnFactory)

            ' Sorting by description sets which entries the default From and To values pick up
            ' below.
            _returnNumbersCache.SortingColumn = Caching.CacheColumn.Description

            _fromReturn = New Validation.EnumField("From", New valFromTo(), Me)
            _fromReturn.Mandatory = True
            _fromReturn.MaxLength = 6
            _fromReturn.PickList = _returnNumbersCache

            ' PT gets only a From field, so code that touches _toReturn checks it for Nothing.
            If OverallContext.MemberState <> MemberState.PT Then
                _toReturn = New Validation.EnumField("To", New valFromTo(), Me)
                _toReturn.Mandatory = True
                _toReturn.MaxLength = 6
                _toReturn.PickList = _returnNumbersCache
            End If

            ' Defaults the range to the whole cache: From the first entry, To the last.
            If _returnNumbersCache.Count > 0 Then
                _fromReturn.Value = CType(_returnNumbersCache.View(0), Caching.CacheItem).Key
                If _toReturn IsNot Nothing Then
                    _toReturn.Value = CType(_returnNumbersCache.View( _
                                       _returnNumbersCache.Count - 1),  _
                                       Caching.CacheItem).Key
                End If
            End If

            ' The diskette option stays visible but is disabled when neither A:\ nor B:\ is a
            ' valid drive.
            If OverallContext.OfficialOnDiskette Then
                _disk = New Validation.BooleanField("Disk", Me)
                _outputs += 1

                If Not FileSystem.Utility.IsValidDrive("A:\", False) _
                And Not FileSystem.Utility.IsValidDrive("B:\", False) Then _disk.Enabled = False
            End If

            If OverallContext.OfficialByTelecom Then
                _telecom = New Validation.BooleanField("Telecom", Me)
                _outputs += 1

                ' Telecom is disabled when its configured output directory is invalid or cannot be
                ' created.
                If Not ValidPath("TelecomOutputPath") Then _telecom.Enabled = False
            End If

            If OverallContext.OfficialByEmail Then
                _email = New Validation.BooleanField("Email", Me)
				_outputs += 1

                ' AutoEmail modifies e-mail output and is not itself a channel, so _outputs is not
                ' increased.
                _autoEmail = New Validation.BooleanField("AutoEmail", Me)
            End If

            If OverallContext.OfficialByFtp Then
                _ftp = New Validation.BooleanField("Ftp", Me)
                _outputs += 1

                ' FTP is disabled when the EDI settings report that FTP is not configured.
                If Not _ediSettings.FtpIsConfigured Then _ftp.Enabled = False
            End If

            If OverallContext.OfficialByPost Then
                _post = New Validation.BooleanField("Post", Me)
                _outputs += 1
            End If

            If OverallContext.OfficialByInternet Then
                _internet = New Validation.BooleanField("OfficialByInternet", Me)
                _outputs += 1
            End If

			' A range was passed whenever the sum is positive. For example, 0 and 0 creates no
			' SelectReturns field.
			If _rangeFrom + _rangeTo > 0 Then
				_selectedReturns = New Validation.BooleanField("SelectReturns", Me)
			End If

            ' AllPsis and CurrentPsi are offered when TPD is active outside PT, and always for DK.
            ' TPD defaults to AllPsis and otherwise to CurrentPsi, unless a selection was asked
            ' for.
            If (OverallContext.TpdActive AndAlso OverallContext.MemberState <> MemberState.PT) _
                OrElse OverallContext.MemberState = MemberState.DK _
            Then
                _allPsis = New Validation.BooleanField("AllPsis", Me)
                _currentPsi = New Validation.BooleanField("CurrentPsi", Me)

                If OverallContext.TpdActive Then
                    _allPsis.Value = Not _useSelection
                Else
                    _currentPsi.Value = Not _useSelection
                End If
            ElseIf OverallContext.MemberState <> MemberState.PT AndAlso _rangeFrom + _rangeTo > 0 Then
                _allReturns = New Validation.BooleanField("AllEntries", Me)
                _allReturns.Value = Not _useSelection
            End If

            If _selectedReturns IsNot Nothing AndAlso _useSelection Then
                _selectedReturns.Value = True
            End If
		End Sub

		Private Sub AssignInfluenceLists()
            Dim currentReturn As Validation.TextField = Nothing

            ' Each scope option re-evaluates both bounds, and each bound re-evaluates the other,
            ' so the From-not-above-To check reruns whichever side changes. Fields that were not
            ' created are passed as Nothing.
            Validation.Utility.AssignInfluenceList(_allPsis, New Validation.AnyField() {_fromReturn, _toReturn, currentReturn})
            Validation.Utility.AssignInfluenceList(_currentPsi, New Validation.AnyField() {_fromReturn, _toReturn, currentReturn})
            Validation.Utility.AssignInfluenceList(_selectedReturns, New Validation.AnyField() {_fromReturn, _toReturn, currentReturn})
            Validation.Utility.AssignInfluenceList(_allReturns, New Validation.AnyField() {_fromReturn, _toReturn, currentReturn})
            Validation.Utility.AssignInfluenceList(_toReturn, New Validation.AnyField() {_fromReturn})
            Validation.Utility.AssignInfluenceList(_fromReturn, New Validation.AnyField() {_toReturn})
        End Sub

        Public ReadOnly Property EmailIsConfigured() As Boolean
            Get
                ' Reads the configuration straight from the EDI settings given to the constructor.
                Return _ediSettings.EmailIsConfigured
            End Get
        End Property

        Public ReadOnly Property OfficialEmailAddress() As String
            Get
                ' Computes the official address from the EDI settings using the key PRD.
                Return _ediSettings.ComputeEmailAddress("PRD")
            End Get
        End Property

        Public ReadOnly Property Outputs() As Int32
            Get
                Return _outputs
            End Get
        End Property

        Public ReadOnly Property Disk() As Validation.BooleanField
            Get
                Return _disk
            End Get
        End Property

		Public ReadOnly Property Telecom() As Validation.BooleanField
			Get
				Return _telecom
			End Get
		End Property

		Public ReadOnly Property Email() As Validation.BooleanField
			Get
				Return _email
			End Get
		End Property

        Public ReadOnly Property AutoEmail() As Validation.BooleanField
            Get
                Return _autoEmail
            End Get
        End Property

		Public ReadOnly Property Ftp() As Validation.BooleanField
			Get
				Return _ftp
			End Get
		End Property

		Public ReadOnly Property Post() As Validation.BooleanField
			Get
				Return _post
			End Get
        End Property

        Public ReadOnly Property Internet() As Validation.BooleanField
            Get
                Return _internet
            End Get
        End Property

		Public ReadOnly Property AllPsis() As Validation.BooleanField
			Get
				Return _allPsis
			End Get
		End Property

		Public ReadOnly Property CurrentPsi() As Validation.BooleanField
			Get
				Return _currentPsi
			End Get
        End Property

		Public ReadOnly Property SelectedReturns() As Validation.BooleanField
			Get
                Return _selectedReturns
			End Get
		End Property

		Public ReadOnly Property AllReturns() As Validation.BooleanField
			Get
				Return _allReturns
			End Get
        End Property

		Public ReadOnly Property FromReturn() As Validation.EnumField
			Get
				Return _fromReturn
			End Get
        End Property

		Public ReadOnly Property ToReturn() As Validation.EnumField
			Get
				Return _toReturn
			End Get
		End Property

		''' <summary>
		''' Returns the first ticked channel in fixed priority order: Email, Diskette, Ftp, Telecom,
		''' Post, Internet. It returns None when no channel is ticked or none exists.
		''' </summary>
		Public ReadOnly Property Media() As OutputBitmap
			Get
				If _email IsNot Nothing AndAlso _email.Value Then Return OutputBitmap.Email
				If _disk IsNot Nothing AndAlso _disk.Value Then Return OutputBitmap.Diskette
                If _ftp IsNot Nothing AndAlso _ftp.Value Then Return OutputBitmap.Ftp
				If _telecom IsNot Nothing AndAlso _telecom.Value Then Return OutputBitmap.Telecom
                If _post IsNot Nothing AndAlso _post.Value Then Return OutputBitmap.Post
                If _internet IsNot Nothing AndAlso _internet.Value Then Return OutputBitmap.Internet
				Return OutputBitmap.None
        End Get
		End Property

        Protected Overrides Function OnLoadDataRow(ByVal row As System.Data.DataRow) As Boolean
            ' Member-state defaults come first: FR ticks Internet and BE ticks Post. The saved
            ' medium below is then ticked as well.
            If OverallContext.MemberState = MemberState.FR AndAlso _internet IsNot Nothing Then
                _internet.Value = True
            ElseIf OverallContext.MemberState = MemberState.BE AndAlso _post IsNot Nothing Then
                _post.Value = True
            End If

            ' The saved value is the OutputBitmap name written by OnSaveDataRow. Names with no
            ' case here, such as None, change nothing.
            Dim mediaName As String = _settings.GetString("Media")

            Select Case mediaName
                Case "Email"
                    If _email IsNot Nothing Then _email.Value = True

                Case "Diskette"
                    If _disk IsNot Nothing Then _disk.Value = True

                Case "Ftp"
                    If _ftp IsNot Nothing Then _ftp.Value = True

                Case "Telecom"
                    If _telecom IsNot Nothing Then _telecom.Value = True

                Case "Post"
                    If _post IsNot Nothing Then _post.Value = True

                Case "Internet"
                    If _internet IsNot Nothing Then _internet.Value = True
            End Select

            ' AutoEmail always starts from the EDI settings value, not from user settings.
            If _autoEmail IsNot Nothing Then _autoEmail.Value = _ediSettings.AutoEmail.Value

            Return True
        End Function

        Protected Overrides Function OnSaveDataRow(ByVal row As System.Data.DataRow) As Boolean
            ' Stores the enum name of the chosen medium, which OnSaveDataRow's counterpart,
            ' OnLoadDataRow, matches against its case labels.
            _settings.Save("Media", Media.ToString())
			Return True
        End Function

    End Class

End Namespace
