Option Explicit On

Namespace Gui

  ''' <summary>
  ''' Location, client size and window state of a form, kept in the user settings as a string
  ''' "x,y,width,height,state", for example "10,20,640,480,Normal".
  ''' </summary>
  Public Class Geometry

    Private _location As Point
    Private _size As Size
    Private _windowState As FormWindowState
    Private _parsed As Boolean

    Public Sub New(ByVal location As Point, ByVal size As Size, ByVal windowState As FormWindowState)
      _location = location
      _size = size
      _windowState = windowState
      _parsed = True
    End Sub

    ''' <summary>
    ''' Reads the string made by ToString. A string that does not have that form gives a geometry
    ''' that is not valid.
    ''' </summary>
    Public Sub New(ByVal serialized As String)
      If serialized Is Nothing Then Return
      Dim parts() As String = serialized.Split(","c)
      If parts.Length <> 5 Then Return
      Dim x, y, w, h As Integer
      Dim inv As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
      If Not Integer.TryParse(parts(0), System.Globalization.NumberStyles.Integer, inv, x) Then Return
      If Not Integer.TryParse(parts(1), System.Globalization.NumberStyles.Integer, inv, y) Then Return
      If Not Integer.TryParse(parts(2), System.Globalization.NumberStyles.Integer, inv, w) Then Return
      If Not Integer.TryParse(parts(3), System.Globalization.NumberStyles.Integer, inv, h) Then Return
      If Not [Enum].IsDefined(GetType(FormWindowState), parts(4).Trim()) Then Return
      _location = New Point(x, y)
      _size = New Size(w, h)
      _windowState = CType([Enum].Parse(GetType(FormWindowState), parts(4).Trim()), FormWindowState)
      _parsed = True
    End Sub

    Public Property Location() As Point
      Get
        Return _location
      End Get
      Set(ByVal value As Point)
        _location = value
      End Set
    End Property

    Public Property Size() As Size
      Get
        Return _size
      End Get
      Set(ByVal value As Size)
        _size = value
      End Set
    End Property

    Public Property WindowState() As FormWindowState
      Get
        Return _windowState
      End Get
      Set(ByVal value As FormWindowState)
        _windowState = value
      End Set
    End Property

    ''' <summary>
    ''' A minimized window or an empty size is not worth restoring.
    ''' </summary>
    Public ReadOnly Property IsValid() As Boolean
      Get
        Return _parsed AndAlso _size.Width > 0 AndAlso _size.Height > 0 AndAlso _windowState <> FormWindowState.Minimized
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0},{1},{2},{3},{4}", _location.X, _location.Y, _size.Width, _size.Height, _windowState)
    End Function

  End Class

End Namespace
