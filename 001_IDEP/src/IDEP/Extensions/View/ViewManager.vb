' Provides per-category column views for return lists. They are built from a shared view-settings
' file and an optional per-user overlay. A single ViewManager, created through Instance for LU or
' DK only, loads the shared settings when it is created and on Reload. User settings are loaded
' lazily the first time GetView needs them, and again whenever UserSettings is read. GetView
' filters the settings for one category, turns the rows into an OrderedView and caches it per year
' and category, while SaveView writes the user settings to disk and drops that cache. Every shared
' entry point does nothing, returning Nothing or False, until Instance has created the singleton.
#Region " Imports "

Imports System.IO
Imports IDEP.Schemas

#End Region

Namespace IDEP.Extensions.View

    ''' <summary>
    ''' Immutable description of one view column: every value is fixed by the constructor and no
    ''' member changes a field afterwards.
    ''' </summary>
    Public Class ViewItem

#Region " Private declarations "

        Private _fieldName As String
        Private _format As String
        Private _center As Boolean
        Private _formatter As Gui.Grid.LookupFunction
        Private _maxValue As String

#End Region

#Region " Properties "

        Public ReadOnly Property FieldName() As String
            Get
                Return _fieldName
            End Get
        End Property

        ''' <summary>
        ''' Derived purely from the name with a case-sensitive prefix test, so "IsPaid" gives True
        ''' while "Paid" and "isPaid" give False.
        ''' </summary>
        Public ReadOnly Property IsBoolean() As Boolean
            Get
                Return _fieldName.StartsWith("Is")
            End Get
        End Property

        Public ReadOnly Property Center() As Boolean
            Get
                Return _center
            End Get
        End Property

        Public ReadOnly Property Format() As String
            Get
                Return _format
            End Get
        End Property

        Public ReadOnly Property Formatter() As Gui.Grid.LookupFunction
            Get
                Return _formatter
            End Get
        End Property

        Public ReadOnly Property MaxValue() As String
            Get
                Return _maxValue
            End Get
        End Property


#End Region

#Region " Constructor / Destructor "

        Public Sub New(ByVal fieldName As String, ByVal format As String, ByVal center As Boolean, ByVal formatter As Gui.Grid.LookupFunction, ByVal maxValue As String)
            MyBase.New()
            _fieldName = fieldName
            _format = format
            _center = center
            _formatter = formatter
            _maxValue = maxValue
        End Sub

#End Region

    End Class
    ''' <summary>
    ''' The constructor is private and the class cannot be inherited, so the Instance property is
    ''' the only way to obtain a manager.
    ''' </summary>
    Public NotInheritable Class ViewManager : Implements IDisposable

#Region " Private declarations "

        ''' <summary>
        ''' Shared by all callers; it is set by Instance and cleared by Dispose, and every shared
        ''' member checks it before doing anything.
        ''' </summary>
        Private Shared _singleton As ViewManager

        Private _cnaViewSettings As ViewSettings
        Private _userViewSettings As ViewSettings
        ''' <summary>
        ''' Cache of built OrderedView objects keyed as year, underscore, category text, compared
        ''' case-insensitively; it is cleared whenever the settings behind it are reloaded or saved.
        ''' </summary>
        Private _preparedViews As Collections.Hashtable

#End Region

#Region " Constructors "

        Private Sub New()
            MyBase.New()
            _preparedViews = New Collections.Hashtable(StringComparer.InvariantCultureIgnoreCase)
        End Sub

#End Region

#Region " Methods & Functions "

        ''' <summary>
        ''' Reloads the shared settings and, as a side effect, discards the user settings and cached
        ''' views; the user settings come back lazily on the next GetView.
        ''' </summary>
        Public Shared Sub Reload()
            ' -- Purpose: Reload the view settings.

            ' ** get instance
            If _singleton IsNot Nothing Then
                _singleton.LoadCnaView()
            End If

        End Sub

        Private Function GetViewCore(ByVal category As Types.ReturnCategory, ByVal year As Integer) As OrderedView

            ' For year 2005 the key is "2005_" followed by the category's text form, so the same
            ' year and category pair always hits the same cache entry.
            Dim key As String = String.Concat(CStr(year), "_", Types.TypeConverter.ToString(category))
            If _preparedViews.Contains(key) AndAlso _preparedViews(key) IsNot Nothing Then
                Return CType(_preparedViews(key), OrderedView)
            End If

            ' ** do we have a view specification at all ?
            If _cnaViewSettings Is Nothing Then Return Nothing
            ' An empty shared table means no view is configured, so callers get Nothing rather
            ' than an empty view.
            If _cnaViewSettings.bf.Rows.Count = 0 Then Return Nothing

            ' ** load user view
            If _userViewSettings Is Nothing Then LoadUserView(Context.OverallContext.User.Id)

            ' ** get view 
            Dim rows() As DataRow = Nothing
            ' Only rows flagged Used for this category are taken, in ascending Order, so the Order
            ' column alone fixes the column sequence of the view.
            Dim filter As String = String.Concat("Category = '", Types.TypeConverter.ToString(category), "' And Used = True")
            Dim sort As String = "Order ASC"
            If _userViewSettings Is Nothing Then
                rows = _cnaViewSettings.bf.Select(filter, sort)
            Else
                rows = _userViewSettings.bf.Select(filter, sort)
                ' When the user overlay has no rows for this category, the shared rows are used
                ' instead, so the category still gets its default columns.
                If rows Is Nothing OrElse rows.Length = 0 Then
                    rows = _cnaViewSettings.bf.Select(filter, sort)
                End If
            End If
            If rows Is Nothing OrElse rows.Length = 0 Then Return Nothing

            ' ** get threshold category
            Dim yearInfo As Context.MsYearContext = Context.OverallContext.YearContext(year)

            ' An unknown year falls back to the latest year's context instead of failing.
            If yearInfo Is Nothing Then
                yearInfo = Context.OverallContext.LatestYearInfo
            End If
            Dim category2 As Context.ThresholdCategory = yearInfo.ThresholdCategory(category)
            ' A Nothing result is never cached, so these lookups repeat on each call until a view
            ' can be built.
            If category2 Is Nothing Then Return Nothing

            ' ** get view
            Dim view As New OrderedView(year, category2)
            For Each row As ViewSettings.ViewSettingsRow In rows
                view.Add(row.Field, row.Center)
            Next

            ' ** add to prepared views
            If Not _preparedViews.Contains(key) Then
                _preparedViews.Add(key, view)
            End If

            Return view

        End Function
        ''' <summary>
        ''' An exception goes to EH.Handler.Report and is rethrown only when EH.Handler.IsCritical
        ''' returns True; otherwise the caller just gets Nothing.
        ''' </summary>
        Public Shared Function GetView(ByVal category As Types.ReturnCategory, ByVal year As Integer) As OrderedView
            If _singleton Is Nothing Then Return Nothing
            Try
                Return _singleton.GetViewCore(category, year)
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The cache is cleared first so the next GetView rebuilds views from the edited user rows.
        ''' The method returns True whenever no critical exception escapes, including when no user
        ''' settings are loaded.
        ''' </summary>
        Private Function SaveViewCore() As Boolean

            ' ** Purpose: Save the view settings.

            ' ** discard prepared views
            _preparedViews.Clear()

            Dim viewSettings As ViewSettings = _userViewSettings

            ' ** get file path

            Dim fileName As String

            Try
                If _userViewSettings IsNot Nothing Then
                    fileName = ViewManager.GetFileName(Context.OverallContext.User.Id)

                    ' AcceptChanges runs before WriteXml so pending edits and deletions are
                    ' committed and the file holds only the current rows.
                    _userViewSettings.AcceptChanges()
                    _userViewSettings.WriteXml(fileName)
                End If
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
            End Try

            Return True

        End Function
        Public Shared Function SaveView() As Boolean
            If _singleton Is Nothing Then Return False
            Try
                Return _singleton.SaveViewCore()
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The user settings are disposed along with the shared ones because LoadUserView merges
        ''' against the shared table and must run again after it changes.
        ''' </summary>
        Private Sub LoadCnaView()

            ' ** Purpose: Load the CNA view settings.

            ' ** dispose view settings
            If _cnaViewSettings IsNot Nothing Then
                _cnaViewSettings.Dispose()
                _cnaViewSettings = Nothing
            End If
            If _userViewSettings IsNot Nothing Then
                _userViewSettings.Dispose()
                _userViewSettings = Nothing
            End If

            ' ** discard prepared views
            _preparedViews.Clear()

            ' ** clear views (no views is default)
            Dim encrypted As Boolean = True
            Dim fileName As String = ViewManager.GetFileName("Cna_Views.eml")
            ' A plain .xml file beside the .eml takes precedence and is read without decryption.
            ' If neither file exists, _cnaViewSettings stays Nothing and every GetView returns
            ' Nothing.
            Dim xmlFileName As String = Path.ChangeExtension(fileName, ".xml")
            If IO.File.Exists(xmlFileName) Then
                encrypted = False
            ElseIf Not IO.File.Exists(fileName) Then
                Return
            End If

            ' ** load and decrypt settings
            Dim reader As Encryption.CryptoIO = Nothing
            Dim input As Stream = Nothing
            Try
                If encrypted Then
                    reader = New Encryption.CryptoIO
                    input = reader.Reader(fileName)
                Else
                    input = New FileStream(xmlFileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                End If

                ' ** load parameters
                _cnaViewSettings = New ViewSettings
                ' The table is assigned before ReadXml, so a non-critical read failure leaves it
                ' holding whatever was read before the error.
                _cnaViewSettings.ReadXml(input)
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
            Finally
                ' The stream is closed before the CryptoIO reader that produced it is disposed.
                If input IsNot Nothing Then
                    input.Close()
                    input = Nothing
                End If
                If reader IsNot Nothing Then
                    reader.Dispose()
                    reader = Nothing
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Merges the user's file with the shared table. Without a user file every shared row is
        ''' copied, otherwise only the Mandatory shared rows the user lacks are added; user rows
        ''' whose Category and Field pair no longer exists in the shared table are then removed.
        ''' </summary>
        Private Sub LoadUserView(ByVal userId As String)

            ' ** Purpose: Load user view settings.

            ' ** check system
            If _cnaViewSettings Is Nothing Then Return

            ' ** dispose user settings
            If _userViewSettings IsNot Nothing Then
                _userViewSettings.Dispose()
                _userViewSettings = Nothing
            End If

            ' ** get file path
            Dim fileName As String = ViewManager.GetFileName(userId)

            ' ** load and decrypt settings
            Dim input As FileStream = Nothing
            Try
                ' ** create new user settings table
                Dim reset As Boolean
                _userViewSettings = New ViewSettings

                ' ** load settings
                If IO.File.Exists(fileName) Then
                    input = New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                    _userViewSettings.ReadXml(input)
                Else
                    reset = True
                End If

                ' ** add mandatory fields
                Dim rows() As DataRow = Nothing
                If reset Then
                    rows = _cnaViewSettings.bf.Select
                Else
                    rows = _cnaViewSettings.bf.Select("Mandatory = true")
                End If
                If rows IsNot Nothing Then
                    For Each rowCna As ViewSettings.ViewSettingsRow In rows
                        ' Lookup is by the Category and Field pair, so a row already present in
                        ' the user file keeps its own Order, Center and Used values.
                        If _userViewSettings.bf.FindByCategoryField(rowCna.Category, rowCna.Field) Is Nothing Then
                            _userViewSettings.bf.AddViewSettingsRow(rowCna.Category, rowCna.Field, rowCna.Order, rowCna.Mandatory, rowCna.Center, rowCna.Used)
                        End If
                    Next
                End If

                ' ** remove obsolete fields
                Dim deleted As New ArrayList
                ' Rows are collected first and deleted afterwards because changing the row
                ' collection inside the For Each would break the enumeration.
                For Each rowUser As ViewSettings.ViewSettingsRow In _userViewSettings.bf.Rows
                    If _cnaViewSettings.bf.FindByCategoryField(rowUser.Category, rowUser.Field) Is Nothing Then
                        deleted.Add(rowUser)
                    End If
                Next
                If deleted.Count > 0 Then
                    For Each rowUser As ViewSettings.ViewSettingsRow In deleted
                        rowUser.Delete()
                    Next
                End If

                ' Commits both the added and the deleted rows, so the merged table starts with no
                ' pending changes and deleted rows are gone from Rows.
                _userViewSettings.AcceptChanges()

            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
            Finally
                If input IsNot Nothing Then
                    input.Close()
                    input = Nothing
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Ignored before Instance has run or for an empty id; the file is deleted through
        ''' FileSystem.Utility with True as its second argument.
        ''' </summary>
        Public Shared Sub DeleteUser(ByVal userId As String)
            ' ** Purpose: Delete a user view file.
            If _singleton Is Nothing Then Return
            If userId Is Nothing OrElse userId.Length = 0 Then Return

            ' ** get filename
            FileSystem.Utility.DeleteFile(GetFileName(userId), True)

        End Sub
        Public Shared Sub RenameUser(ByVal oldUser As String, ByVal newUser As String)
            ' ** Purpose: Rename a user view file.
            If _singleton Is Nothing Then Return
            If oldUser Is Nothing OrElse oldUser.Length = 0 Then Return
            If newUser Is Nothing OrElse newUser.Length = 0 Then Return

            ' ** get filenames
            Dim fileNameOld As String = ViewManager.GetFileName(oldUser)
            ' Skipped when the old file is missing or the new name is already taken, so an
            ' existing user file is never overwritten.
            If Not IO.File.Exists(fileNameOld) Then Return
            Dim fileNameNew As String = ViewManager.GetFileName(newUser)
            If IO.File.Exists(fileNameNew) Then Return

            ' ** rename file
            FileSystem.Utility.Rename(fileNameOld, fileNameNew)

        End Sub

        ''' <summary>
        ''' Checks only for the encrypted .eml file, not for the plain .xml alternative that
        ''' LoadCnaView also accepts.
        ''' </summary>
        Public Shared ReadOnly Property Enabled() As Boolean
            Get
                If _singleton Is Nothing Then Return False
                Return IO.File.Exists(GetFileName("Cna_Views.eml"))
            End Get
        End Property

#End Region

#Region " Properties "

        Public Shared ReadOnly Property Instance(ByVal memberState As Culture.EU.MemberState) As ViewManager
            Get

                ' Only LU and DK get a manager; any other member state receives Nothing and no
                ' instance is created.
                If memberState <> Culture.EU.MemberState.LU AndAlso memberState <> Culture.EU.MemberState.DK Then Return Nothing

                ' ** get instance
                If _singleton Is Nothing Then
                    _singleton = New ViewManager
                    _singleton.LoadCnaView()
                End If

                Return _singleton

            End Get
        End Property

        ''' <summary>
        ''' Each read reloads the user file from disk and disposes the previous table. Unsaved edits
        ''' made on an earlier returned table are lost unless SaveView runs before this property is
        ''' read again.
        ''' </summary>
        Public ReadOnly Property UserSettings() As Schemas.ViewSettings.ViewSettingsDataTable
            Get
                LoadUserView(Context.OverallContext.User.Id)
                If _userViewSettings Is Nothing Then Return Nothing
                Return _userViewSettings.bf
            End Get
        End Property

#End Region

#Region " Private functions "

        ''' <summary>
        ''' For userId "u1" this gives "u1-Views.xml" in the member state's Config folder. The
        ''' literal "Cna_Views.eml" maps to the shared file itself, and an empty or Nothing id gives
        ''' Nothing.
        ''' </summary>
        Private Shared Function GetFileName(ByVal userId As String) As String

            If userId Is Nothing OrElse userId.Length = 0 Then Return Nothing
            If userId = "Cna_Views.eml" Then
                Return Deployment.MemberStateFile("Config", "Cna_Views.eml")
            Else
                Return Deployment.MemberStateFile("Config", userId & "-Views.xml")
            End If

        End Function

#End Region

#Region " IDisposable "

        ''' <summary>
        ''' Releases the cache and both settings tables, then clears the shared singleton so the
        ''' next Instance call builds and loads a fresh manager.
        ''' </summary>
        Public Sub Dispose() Implements System.IDisposable.Dispose

            ' ** get rid of the prepared views
            If _preparedViews IsNot Nothing Then
                _preparedViews.Clear()
                _preparedViews = Nothing
            End If

            ' ** dispose view settings
            If _cnaViewSettings IsNot Nothing Then
                _cnaViewSettings.Dispose()
                _cnaViewSettings = Nothing
            End If
            If _userViewSettings IsNot Nothing Then
                _userViewSettings.Dispose()
                _userViewSettings = Nothing
            End If

            ' ** maintain singleton
            _singleton = Nothing

        End Sub

#End Region

    End Class

End Namespace
