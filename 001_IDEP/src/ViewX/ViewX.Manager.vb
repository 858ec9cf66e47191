' Shared helpers for the application's main MDI window, which MainForm must hold before most of
' them are used. They center dialogs over that window and test whether a window lies off-screen.
' They also give a tagged child the location of a previous one, find an open child by name and
' bring it forward, and close children by name, tag or prefix. All state lives in shared fields,
' so every caller shares one main window and one remembered position.
Namespace ViewX

    Public NotInheritable Class Manager

        ''' <summary>
        ''' Tag value that opts a form into PositionMdiChild.
        ''' </summary>
        Public Const UseMdiPositioning As String = "doemaar"

        Private Shared _mdiForm As Form
        ''' <summary>
        ''' Location and first five name characters of the last tagged child recorded by
        ''' PositionMdiChild.
        ''' </summary>
        Private Shared _previousLocation As Point
        Private Shared _previousName As String

        Private Sub New()
        End Sub

        Public Shared Property MainForm() As Form
            Get
                Return _mdiForm
            End Get
            Set(ByVal value As Form)
                _mdiForm = value
            End Set
        End Property

        ''' <summary>
        ''' True if any corner of the form lies outside the bounds of its screen; a form at (0,0)
        ''' counts as not yet placed and gives False. Contains excludes the right and bottom edges,
        ''' so on a 1920-wide screen a 400-wide form at X=1520 ends at 1920 and counts as
        ''' off-screen.
        ''' </summary>
        Public Shared Function IsOffScreen(ByVal form As Form) As Boolean
            If form Is Nothing Then Return False
            Dim bounds As Rectangle
            Dim corner As Point
            If form.Location.Equals(Point.Empty) Then Return False
            bounds = Screen.FromControl(form).Bounds
            corner = New Point(form.Location.X, form.Location.Y)
            If Not bounds.Contains(corner) Then Return True
            corner = New Point(form.Location.X + form.Width, form.Location.Y)
            If Not bounds.Contains(corner) Then Return True
            corner = New Point(form.Location.X + form.Width, form.Location.Y + form.Height)
            If Not bounds.Contains(corner) Then Return True
            corner = New Point(form.Location.X, form.Location.Y + form.Height)
            If Not bounds.Contains(corner) Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Without a main window the form centers on screen. A non-MDI form is placed at the main
        ''' window's center: main left 100 and width 1000 with form width 400 give left 100 + 300 =
        ''' 400. MDI children keep their own start position.
        ''' </summary>
        Public Shared Sub CenterForm(ByVal form As Form)
            If form Is Nothing Then Return
            If _mdiForm Is Nothing Then
                form.StartPosition = FormStartPosition.CenterScreen
                Return
            End If
            If form.MdiParent Is Nothing Then
                form.StartPosition = FormStartPosition.Manual
                Dim top As Integer = _mdiForm.Top + (_mdiForm.Height - form.Height) \ 2
                Dim left As Integer = _mdiForm.Left + (_mdiForm.Width - form.Width) \ 2
                form.Location = New Point(left, top)
            End If
        End Sub

        ''' <summary>
        ''' For tagged forms, the first one records its location and name prefix, and a later one
        ''' with the same first five characters takes that location. A different prefix clears the
        ''' memory without moving the form, so the next tagged form records afresh.
        ''' </summary>
        Public Shared Sub PositionMdiChild(ByVal form As Form)
            If Not form Is Nothing AndAlso Not form.Tag Is Nothing AndAlso UseMdiPositioning.Equals(form.Tag) Then
                If _previousName = Nothing Then
                    _previousLocation = form.Location
                    _previousName = form.Name.Substring(0, 5)
                    Return
                End If
                If form.Name.Substring(0, 5) = _previousName Then
                    form.Location = _previousLocation
                    Return
                End If
                _previousName = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Names match exactly and case-sensitively. A match is restored if minimized and brought
        ''' forward, so callers can reuse an open window instead of making another.
        ''' </summary>
        Private Shared Function FormExists(ByVal mdiForm As Form, ByVal name As String) As Boolean
            If name Is Nothing OrElse name.Length = 0 Then Return False
            If mdiForm Is Nothing Then Return False
            For Each child As Form In mdiForm.MdiChildren
                If child.Name.Equals(name) Then
                    If child.WindowState = FormWindowState.Minimized Then
                        child.WindowState = FormWindowState.Normal
                    End If
                    child.BringToFront()
                    Return True
                End If
            Next child
            Return False
        End Function

        Public Shared Function FormExists(ByVal name As String) As Boolean
            Return FormExists(_mdiForm, name)
        End Function

        Public Shared Function CloseAllForms() As Boolean
            ' Stops at the first child that is still open after Close and returns False, so the
            ' children after it stay open.
            ' Restore disables the windows first; Mono does not close a disabled form or one in a disabled container.
            For Each client As MdiClient In _mdiForm.Controls.OfType(Of MdiClient)() : client.Enabled = True : Next
            For Each child As Form In _mdiForm.MdiChildren
                If child.IsMdiChild Then
                    child.Enabled = True
                    child.Close()
                    ' Disposed and no longer created is the test for a real close; a close that
                    ' was cancelled leaves the form created.
                    If Not child.IsDisposed OrElse child.Created Then Return False
                End If
            Next child
            Return True
        End Function

        ''' <summary>
        ''' A name ending in a space acts as a prefix: "Order " closes "Order 1" and "Order 2"
        ''' without checking each result. Otherwise a child matches by tag or exact name, and the
        ''' first match that stays open makes the call return False. The main window's enabled state
        ''' is restored in Finally on every path.
        ''' </summary>
        Public Shared Function CloseForms(ByVal name As String) As Boolean
            If name Is Nothing OrElse name.Length = 0 Then Return False
            ' A modal window (the multi-PSI import's) disables the main window and its children, and
            ' Mono does not close a disabled form or one in a disabled container: they are enabled.
            Dim enabled As Boolean = _mdiForm.Enabled
            _mdiForm.Enabled = True
            Try
                For Each child As Form In _mdiForm.MdiChildren
                    If name.EndsWith(" ") AndAlso child.Name.StartsWith(name) Then
                        child.Enabled = True
                        child.Close()
                    ElseIf name.Equals(child.Tag) OrElse child.Name.Equals(name) Then
                        child.Enabled = True
                        child.Close()
                        If Not child.IsDisposed OrElse child.Created Then Return False
                    End If
                Next child
            Finally
                _mdiForm.Enabled = enabled
            End Try
            Return True
        End Function

    End Class

End Namespace
