Option Explicit On

Namespace Gui.Controls

  ''' <summary>
  ''' Page chooser shaped like a horizontal scroll bar: first, previous, "page of pages", next
  ''' and last. Value runs from Minimum to Maximum; setting or clicking a new value raises
  ''' ValueChanged (as with a scroll bar, a value moved by a new Minimum or Maximum does not).
  ''' LargeChange is the step of the previous and next buttons (0 or less steps by 1).
  ''' </summary>
  Public Class Pager
    Inherits System.Windows.Forms.UserControl

    Public Event ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    Private _minimum As Integer
    Private _maximum As Integer
    Private _value As Integer
    Private _largeChange As Integer

    Private WithEvents _first As Button
    Private WithEvents _previous As Button
    Private WithEvents _next As Button
    Private WithEvents _last As Button
    Private _page As Label

    Public Sub New()
      MyBase.New()
      _first = NewButton("|<")
      _previous = NewButton("<")
      _next = NewButton(">")
      _last = NewButton(">|")
      _page = New Label()
      _page.TextAlign = ContentAlignment.MiddleCenter
      Me.Controls.Add(_page)
      Me.Size = New Size(200, 24)
      ShowPage()
    End Sub

    Private Function NewButton(ByVal text As String) As Button
      Dim b As New Button()
      b.Text = text
      b.FlatStyle = FlatStyle.Flat
      b.TabStop = False
      Me.Controls.Add(b)
      Return b
    End Function

    Public Property Minimum() As Integer
      Get
        Return _minimum
      End Get
      Set(ByVal value As Integer)
        _minimum = value
        If _maximum < _minimum Then _maximum = _minimum
        If _value < _minimum Then _value = _minimum
        ShowPage()
      End Set
    End Property

    Public Property Maximum() As Integer
      Get
        Return _maximum
      End Get
      Set(ByVal value As Integer)
        _maximum = value
        If _minimum > _maximum Then _minimum = _maximum
        If _value > _maximum Then _value = _maximum
        ShowPage()
      End Set
    End Property

    Public Property LargeChange() As Integer
      Get
        Return _largeChange
      End Get
      Set(ByVal value As Integer)
        _largeChange = value
      End Set
    End Property

    ''' <summary>
    ''' Kept between Minimum and Maximum. Setting a different value raises ValueChanged.
    ''' </summary>
    Public Property Value() As Integer
      Get
        Return _value
      End Get
      Set(ByVal value As Integer)
        value = Math.Max(_minimum, Math.Min(_maximum, value))
        If value <> _value Then
          _value = value
          ShowPage()
          RaiseEvent ValueChanged(Me, System.EventArgs.Empty)
        Else
          ShowPage()
        End If
      End Set
    End Property

    Private ReadOnly Property [Step]() As Integer
      Get
        If _largeChange > 0 Then Return _largeChange
        Return 1
      End Get
    End Property

    Private Sub ShowPage()
      _page.Text = String.Format(System.Globalization.CultureInfo.CurrentCulture, "{0} / {1}", _value, _maximum)
      _first.Enabled = _value > _minimum
      _previous.Enabled = _value > _minimum
      _next.Enabled = _value < _maximum
      _last.Enabled = _value < _maximum
    End Sub

    ''' <summary>
    ''' Square buttons at both ends, the page text in the middle.
    ''' </summary>
    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
      MyBase.OnResize(e)
      If _page Is Nothing Then Return
      Dim h As Integer = Me.ClientSize.Height
      Dim w As Integer = Me.ClientSize.Width
      _first.SetBounds(0, 0, h, h)
      _previous.SetBounds(h, 0, h, h)
      _next.SetBounds(w - 2 * h, 0, h, h)
      _last.SetBounds(w - h, 0, h, h)
      _page.SetBounds(2 * h, 0, Math.Max(0, w - 4 * h), h)
    End Sub

    Private Sub _first_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _first.Click
      Me.Value = _minimum
    End Sub

    Private Sub _previous_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _previous.Click
      Me.Value = _value - [Step]
    End Sub

    Private Sub _next_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _next.Click
      Me.Value = _value + [Step]
    End Sub

    Private Sub _last_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _last.Click
      Me.Value = _maximum
    End Sub

  End Class

End Namespace
