' Shows folder and open/save file dialogs and returns the chosen path, or Nothing on cancel or on
' a non-critical error. The public GetFile overloads turn a FileType and save flag into a filter
' string for the private GetFile. That method seeds the dialog from the given path or the last
' result, picks the filter entry matching the file's extension, and on save renames the extension
' after the chosen filter's caption. Shared state lasts across calls: _textFilter grows through
' the public AddFilter until ResetFilter, _mruFile holds the last result, and _selectedType holds
' the last saved type.
Option Explicit On 
Option Strict On

Imports System.Globalization
Imports EH

Namespace FileSystem

	''' <summary>
	''' Contains methods for acquiring files and folders from the user.
	''' </summary>
	Public NotInheritable Class Prompt

		''' <summary>
		''' Each filter is caption|pattern pairs joined by '|', with several patterns in one entry
		''' separated by ';'. The private GetFile relies on this pairing when it splits the string.
		''' </summary>
		Private Const ANY_FILTER As String = "*.*|*.*"
		Private Const ACCESS_FILTER As String = "Access (*.mdb)|*.mdb"
        Private Const EXCEL_FILTER As String = "Excel (*.xls)|*.xls"
        Private Const EXCEL_FILTER_IMPORT As String = "Excel (*.xls, *.xlsx or *.xlsm)|*.xls;*.xlsx;*.xlsm"
        Private Const EXCELFULL_FILTER As String = "New Excel (*.xlsx or *.xlsm)|*.xlsx;*.xlsm"
		Private Const ACCESS_FILTER_IMPORT As String = "Access (*.mdb or *.accdb)|*.mdb;*.accdb"
		Private Const HTML_FILTER As String = "Html (*.htm)|*.htm|Html (*.html)|*.html"
		Private Const XML_FILTER As String = "Xml (*.xml)|*.xml"
        Private Const ZIP_FILTER As String = "Zip (*.zip)|*.zip"
		Private Const IMG_FILTER As String = "Tiff (*.tif)|*.tif"
		Private Const DBASE_FILTER As String = "dBase (*.dbf)|*.dbf"
        ''' <summary>
        ''' Starts as the Text filter set and gains one entry per public AddFilter call; ResetFilter
        ''' restores it.
        ''' </summary>
        Private Shared _textFilter As String = TEXT_FILTER
        Private Const TEXT_FILTER As String = "Text (*.txt)|*.txt|Csv (*.csv)|*.csv|Sdf (*.sdf)|*.sdf|Asc (*.asc)|*.asc"
		Private Const UNKNOWN_FILTER As String = "*.*|*.*"
        Private Const PLAINTEXT_FILTER As String = "Text (*.txt)|*.txt"
        Private Const BACKUP_FILTER As String = "Backup (*.pritalor , *.zip)|*.pritalor;*.zip|*.*|*.*"

		Private Shared _selectedType As FileType
		Private Shared _mruFile As String

        Public Shared Sub ResetFilter()
            _textFilter = TEXT_FILTER
        End Sub

		''' <summary>
		''' Appends one entry unless the extension or filter set is empty or Nothing, or the pattern
		''' is already present. For example, ("Xml (*.xml)|*.xml", ".CSV") gives "Xml
		''' (*.xml)|*.xml|Csv (*.Csv)|*.csv".
		''' </summary>
		Private Shared Function AddFilter(ByVal filterSet As String, ByVal extension As String) As String
			If extension = String.Empty OrElse filterSet = String.Empty Then Return filterSet
			extension = extension.ToLower(CultureInfo.InvariantCulture)
			If extension.StartsWith(".") Then extension = extension.Substring(1)
			If filterSet.IndexOf("*." & extension) >= 0 Then Return filterSet
			Dim caption As String = extension.Substring(0, 1).ToUpper(CultureInfo.InvariantCulture) & extension.Substring(1).ToLower(CultureInfo.InvariantCulture)
			Return String.Format(CultureInfo.InvariantCulture, "{0}|{1} (*.{1})|*.{2}", filterSet, caption, extension)
		End Function

        ''' <summary>
        ''' Values shorter than two characters are ignored, and nothing checks for duplicates. "DAT"
        ''' appends "|Dat (*.Dat)|*.dat" to the shared text filter used by FileType.Text.
        ''' </summary>
        Public Shared Sub AddFilter(ByVal filter As String)
            If filter Is Nothing OrElse filter.Length < 2 Then Exit Sub
            Dim caption As String = filter.Substring(0, 1).ToUpper(CultureInfo.InvariantCulture) & filter.Substring(1).ToLower(CultureInfo.InvariantCulture)
            _textFilter = String.Format(CultureInfo.InvariantCulture, "{0}|{1} (*.{1})|*.{2}", _textFilter, caption, filter.ToLower(CultureInfo.InvariantCulture))
        End Sub

		''' <summary>
		''' Unknown unless the last save dialog's chosen filter caption contained a FileType name.
		''' </summary>
		Public Shared ReadOnly Property SelectedType() As FileType
			Get
				Return _selectedType
			End Get
		End Property

		Public Shared Function GetDirectory(ByVal initialValue As String, ByVal caption As String) As String
			Return GetDirectory(initialValue, caption, False)
		End Function

		''' <summary>
		''' Nothing starts browsing at the Desktop root. A non-empty relative value starts at the
		''' current directory instead, and anything else goes through Utility.EnsureAbsolutePath.
		''' </summary>
		Public Shared Function GetDirectory(ByVal initialValue As String, ByVal caption As String, ByVal allowNew As Boolean) As String
			Dim dialog As FolderBrowser = Nothing
			Try
				dialog = New FolderBrowser

				If initialValue Is Nothing Then
					dialog.RootFolder = Environment.SpecialFolder.Desktop
				Else
					Dim folder As String
					If initialValue IsNot Nothing AndAlso initialValue <> String.Empty AndAlso Not System.IO.Path.IsPathRooted(initialValue) Then
						folder = Environment.CurrentDirectory
					Else
						folder = Utility.EnsureAbsolutePath(initialValue, False)
					End If
					' Only an existing folder with valid characters is preselected. A failure to
					' set it is logged and rethrown, wrapped, only when critical.
					If Utility.HasValidPathChars(folder) AndAlso System.IO.Directory.Exists(folder) Then
						Try
							dialog.SelectedPath = folder
						Catch exception As Exception
							Handler.Log(exception, folder)
							If Handler.IsCritical(exception) Then
								Throw New AppException(exception, folder)
							End If
						End Try
					End If
					' With no folder preselected, browsing starts at the computer root.
					If dialog.SelectedPath = String.Empty Then
						dialog.RootFolder = Environment.SpecialFolder.MyComputer
					End If
				End If
				dialog.ShowNewFolderButton = allowNew
				dialog.Description = caption

				If dialog.ShowDialog <> DialogResult.Cancel Then
					Return dialog.SelectedPath
				Else
					Return Nothing
				End If

			Catch exception As Exception
				' Non-critical errors give Nothing like a cancel, and critical ones are wrapped in
				' AppException. Finally disposes the dialog on every path.
				Handler.Report(exception)
				If Handler.IsCritical(exception) Then Throw New AppException(exception)
				Return Nothing

			Finally
				If dialog IsNot Nothing Then
					dialog.Dispose()
					dialog = Nothing
				End If
			End Try

		End Function

		Public Shared Function GetFile(ByVal initialValue As String, ByVal caption As String, ByVal theType As FileType) As String
			Return GetFile(initialValue, caption, theType, False, Nothing)
		End Function


		Public Shared Function GetFile(ByVal initialValue As String, ByVal caption As String, ByVal theType As FileType, ByVal save As Boolean) As String
			Return GetFile(initialValue, caption, theType, save, Nothing)
		End Function


		Public Shared Function GetFile(ByVal initialValue As String, ByVal caption As String, ByVal theType As FileType, ByVal save As Boolean, ByVal defaultExtension As String) As String
			Dim filter As String

            ' For Access and Excel, save offers only the older single format, while open also
            ' offers the newer formats and all files.
            Select Case theType
                Case FileType.Access
                    If save Then
                        filter = ACCESS_FILTER
                    Else
                        filter = ACCESS_FILTER_IMPORT & "|" & UNKNOWN_FILTER
                    End If
                Case FileType.Excel
                    If save Then
                        filter = EXCEL_FILTER
                    Else
                        filter = EXCEL_FILTER_IMPORT & "|" & UNKNOWN_FILTER
                    End If
                Case FileType.ExcelFull
                    filter = EXCELFULL_FILTER
                Case FileType.dBase
                    filter = DBASE_FILTER
                Case FileType.Html
                    filter = HTML_FILTER
                Case FileType.Xml
                    filter = XML_FILTER
                Case FileType.Zip
                    filter = ZIP_FILTER
                Case FileType.Image
                    filter = IMG_FILTER
                Case FileType.Backup
                    filter = BACKUP_FILTER
                Case FileType.Text
                    ' The current shared text filter, including any entries added by AddFilter,
                    ' plus all files.
                    filter = _textFilter & "|" & UNKNOWN_FILTER
                Case FileType.Unknown
                    filter = UNKNOWN_FILTER
                Case FileType.Any
                    filter = ACCESS_FILTER & "|" & EXCEL_FILTER & "|" & HTML_FILTER & "|" & PLAINTEXT_FILTER & "|" & XML_FILTER & "|" & UNKNOWN_FILTER
                Case Else
                    filter = UNKNOWN_FILTER
            End Select

			Return GetFile(initialValue, caption, filter, save, defaultExtension)
		End Function

		Private Shared Function GetFile(ByVal initialValue As String, ByVal caption As String, ByVal filter As String, ByVal save As Boolean, ByVal defaultExtension As String) As String
			Dim dialog As FileDialog = Nothing
			Try

				' Without an initial value the last result is reused; that is Nothing after a
				' cancel.
				If initialValue Is Nothing Then initialValue = _mruFile
				' Ensures the default extension has its own filter entry so it can be selected
				' later.
				filter = AddFilter(filter, defaultExtension)

				If caption IsNot Nothing Then caption = caption.Replace("&", String.Empty)

				' Reset so that an open dialog or a cancel leaves SelectedType as Unknown.
				_selectedType = FileType.Unknown

				If save Then
					dialog = New SaveFileDialog
				Else
					dialog = New OpenFileDialog
				End If


				dialog.Title = caption

				If save Then
					' A save dialog neither requires the file to exist nor prompts before create
					' or overwrite, so the caller gets the path as typed.
					dialog.CheckFileExists = False
					With CType(dialog, SaveFileDialog)
						.CreatePrompt = False
						.OverwritePrompt = False
					End With
				Else
					CType(dialog, OpenFileDialog).Multiselect = False
					dialog.CheckFileExists = True
				End If

				dialog.RestoreDirectory = True
				dialog.Filter = filter
				dialog.ShowHelp = False
				dialog.AddExtension = True
				' Odd indexes hold patterns and even ones captions. FilterIndex is the 1-based
				' pair number, (i - 1) \ 2 + 1, so i = 3 gives 2.
				Dim filters As String() = dialog.Filter.Split("|"c)

				' No initial value gives no file (EnsureAbsolutePath would make it the current folder).
				Dim file As String = If(initialValue Is Nothing, Nothing, Utility.EnsureAbsolutePath(initialValue, False))

				' If EnsureAbsolutePath yields Nothing, the raw value is used as given.
				If file Is Nothing AndAlso initialValue IsNot Nothing Then file = initialValue

				If Utility.HasValidPathChars(file) Then
					Try
						' A bare root such as "C:\" has no directory name, so it becomes the
						' initial directory itself.
						If String.IsNullOrEmpty(System.IO.Path.GetDirectoryName(file)) AndAlso file.Length <= 3 Then
							dialog.InitialDirectory = file
						Else
							dialog.InitialDirectory = System.IO.Path.GetDirectoryName(file)
						End If

						Dim ip As String = System.IO.Path.GetFileName(file)

						If ip <> String.Empty Then
							' Lowercased and with its dot, e.g. ".accdb", so it can be compared
							' with the ends of patterns like "*.accdb".
							Dim extension As String = System.IO.Path.GetExtension(initialValue).ToLower(CultureInfo.InvariantCulture)

							' A wildcard name such as "*.dat" leaves the file name box empty and
							' adds its pattern to the filter when missing. The split array is then
							' rebuilt.
							If ip.StartsWith("*.") Then
								dialog.FileName = ""
								If dialog.Filter.IndexOf("*." & extension) < 0 Then
									dialog.Filter = AddFilter(filter, extension)
									filters = dialog.Filter.Split("|"c)
								End If
							Else
								dialog.FileName = ip
							End If

							Dim found As Boolean = False
							Dim wildCardIndex As Integer = -1

							' The first pattern ending with the extension selects its pair.
							' Clearing defaultExtension keeps the later loop from overriding that
							' choice. For "Access (*.mdb or *.accdb)|*.mdb;*.accdb|*.*|*.*" and
							' ".accdb", the index is 1. For ".xyz", the "*.*" entry is remembered
							' as index 2.
							For i As Integer = 1 To filters.Length - 1 Step 2
								Dim exclusions As String() = filters(i).Split(";"c)
								For Each exclusion As String In exclusions
									If extension <> String.Empty AndAlso exclusion.EndsWith(extension) Then
										dialog.FilterIndex = (i - 1) \ 2 + 1
										found = True
										defaultExtension = Nothing
										Exit For
									ElseIf filters(i).EndsWith("*") Then
										'	default to All Files if present
										wildCardIndex = (i - 1) \ 2 + 1
									End If
								Next
								If found Then Exit For
							Next

							' With no match, the last pattern ending in '*' is used.
							If found = False AndAlso wildCardIndex >= 0 Then
								dialog.FilterIndex = wildCardIndex
								defaultExtension = Nothing
							End If
						End If
					Catch exception As Exception
						Handler.Log(exception, file)
						' Errors while seeding the dialog are logged, and the dialog still opens
						' unless they are critical.
						If Handler.IsCritical(exception) Then
							Throw New AppException(exception, file)
						End If
					End Try

				End If

				' Reached only when no extension match cleared it. The first pattern ending with
				' the default extension is selected, with or without its dot.
				If defaultExtension IsNot Nothing Then
					For i As Integer = 1 To filters.Length - 1 Step 2
						If filters(i).EndsWith(defaultExtension) Then
							dialog.FilterIndex = (i - 1) \ 2 + 1
							Exit For
						End If
					Next
				End If

				' Falls back to the user's Documents folder, also when the folder is gone (Mono's
				' dialog then opens elsewhere: its virtual Desktop, where Save does nothing, or the
				' current folder, the program's own, which the callers refuse).
				If Not System.IO.Directory.Exists(dialog.InitialDirectory) Then dialog.InitialDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)

				Dim result As String
				If dialog.ShowDialog() <> DialogResult.Cancel Then
					result = dialog.FileName
					Dim def As String = result
					If save Then
						' The caption of the chosen pair, e.g. FilterIndex 2 reads filters(2).
						Dim t As String = filters((dialog.FilterIndex - 1) * 2)
						' Checked first because the enum-name scan below would otherwise match a
						' shorter name such as Excel in this caption.
						If t.StartsWith("New Excel", StringComparison.OrdinalIgnoreCase) Then
							_selectedType = FileType.ExcelFull
							result = Utility.ChangeExtension(result, FileType.ExcelFull)
						Else
							' The first FileType name, in GetNames order, found case-sensitively
							' in the caption decides the type. "*.*" matches none, leaving Unknown
							' and the name unchanged.
							For Each type As String In [Enum].GetNames(GetType(FileType))
								If t.IndexOf(type) >= 0 Then
									_selectedType = CType([Enum].Parse(GetType(FileType), type), FileType)
									result = Utility.ChangeExtension(result, _selectedType)
									Exit For
								End If
							Next
						End If
					End If
					' When renaming yields nothing, the dialog's own name is returned, and
					' _mruFile is not updated on this path.
					If String.IsNullOrEmpty(result) Then
						Return def
					End If
				Else
					result = Nothing
				End If
				dialog.Dispose()
				' Stored even when Nothing, so a later call without an initial value starts
				' without a preset file.
				_mruFile = result
				Return result
			Catch exception As Exception
				Handler.Report(exception)
				If Handler.IsCritical(exception) Then Throw New AppException(exception)
				Return Nothing
			Finally
				If dialog IsNot Nothing Then
					dialog.Dispose()
					dialog = Nothing
				End If
			End Try
		End Function

		''' <summary>
		''' All members are shared, and the private constructor blocks creating instances.
		''' </summary>
		Private Sub New()

		End Sub
	End Class

End Namespace
