' A custom-drawn progress bar that keeps its own minimum, maximum and current value and paints the
' filled share itself. The fill width is the client width times (value - min) / (max - min), taken
' as zero when max equals min. A centered action text and a two-tone border are drawn on top of
' the fill. The range setters clamp each other and the value so that min <= value <= max holds,
' then repaint. Each repaint calls Invalidate and then Refresh, so the control redraws at once
' rather than waiting for the message loop.
Option Explicit On

Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.ComponentModel

Namespace Gui.Controls

  Partial Public Class ProgressBar

    Private ReadOnly DefaultBarColor As Color = Color.LightGreen

    'ProgressBar erweitert um private Variablen und Properties fuer Minimum, Maximum und Value, sowie live-view fuer Value


    'fuer Maximum und Minimum
    Private min As Integer
    Private max As Integer = 100    'nachfolgende private Variable val refencted mind. auf max. Damit darf fuer max nicht 0 als Startwert verwendet werden (-> DIV/0!)
    Private val As Integer

    Private _actionText As String = ""
    Private _actionTextFormat As StringFormat
    Private _brush As SolidBrush


    Sub New()

      'This call is required by the Windows.Forms Form Designer.
      InitializeComponent()
      ' Center alignment places the text around the x passed to DrawString in OnPaint, which is
      ' half the client width.
      _actionTextFormat = New StringFormat()
      _actionTextFormat.Alignment = StringAlignment.Center
      _brush = New SolidBrush(DefaultBarColor)


    End Sub 'New

    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
      MyBase.OnResize(e)
      Repaint()
    End Sub


    Private Sub Repaint()
      Me.Invalidate()
      Me.Refresh()
    End Sub

    Private Sub Repaint(ByVal rect As Rectangle)
      Me.Invalidate(rect)
      Me.Refresh()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

      'komplette Farbe einfuellen:
      Dim g As Graphics = e.Graphics
      ' Example: min 0, max 200, val 50 gives 0.25, so a 400 pixel wide client gets a 100 pixel
      ' fill.
      Dim tempRatio As Single = If(max = min, 0.0F, CSng(val - min) / CSng(max - min))
      Dim tempRectangle As Rectangle = Me.ClientRectangle
      ' Width is an Integer, so the scaled product is converted back to a whole pixel count.
      tempRectangle.Width *= tempRatio
      g.FillRectangle(_brush, tempRectangle)
      'nur den 3D Rahmen zeichnen:
      DrawBorder(g)
      ' The text is drawn 2 pixels below the top, in the control's own font.
      g.DrawString(_actionText, Me.Font, SystemBrushes.WindowText, Me.ClientRectangle.Width / 2, tempRectangle.Y + 2, _actionTextFormat)

    End Sub

    ''' <summary>
    ''' Setzt die ProgressBar auf 100% 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Ready()
      ' Ready sets the value to max directly rather than going through the Value setter, and
      ' repaints the whole control.
      _actionText = Nothing
      val = max
      Repaint()
    End Sub

    Public Property ActionText() As String
      Get
        Return _actionText
      End Get
      Set(ByVal value As String)
        ' The control repaints only when the text actually changes.
        If _actionText <> value Then
          _actionText = value
          Repaint()
        End If
      End Set
    End Property

    Public Property Minimum() As Integer
      Get
        Return min
      End Get
      Set(ByVal value As Integer)
        ' Minimum is floored at 0 and capped at the current Maximum. For example, with max 100,
        ' setting 150 stores 100, and the value is pulled up if it falls below the new minimum.
        If value < 0 Then value = 0
        If value > max Then
          min = max
        Else
          min = value
        End If
        If val < min Then val = min
        Repaint()
      End Set
    End Property

    Public Property Maximum() As Integer
      Get
        Return max
      End Get
      Set(ByVal value As Integer)
        ' Maximum never drops below Minimum, and a value above the new maximum is pulled down to
        ' it.
        If value < min Then
          max = min
        Else
          max = value
        End If
        If val > max Then val = max
        Repaint()
      End Set
    End Property

    ''' <summary>
    ''' inkrementiert die Progressbar um 1 Einhiet, wenn kleiner max!
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Increment(actionText As String)
      ' A Nothing text still triggers a repaint but keeps the old text.
      If _actionText <> actionText Then
        If actionText IsNot Nothing Then _actionText = actionText
        Repaint()
      End If
      ' At max the counter wraps back to min. For example, with a range of 0..3 the values run 0,
      ' 1, 2, 3, 0.
      If val < max Then
        Me.Value += 1
      Else
        Me.Value = min
      End If
    End Sub


    Public Property Value() As Integer
      Get
        Return val
      End Get
      Set(ByVal value As Integer)
        ' The old value is kept so the strip between the old and new fill edges can be computed.
        Dim oldValue As Integer = val
        If value < min Then
          val = min
        ElseIf value > max Then
          val = max
        Else
          val = value
        End If
        Dim tmp As Single
        '
        'Neuer Wert:
        Dim NewRectangle = Me.ClientRectangle
        Dim OldRectangle = Me.ClientRectangle
        tmp = If(max = min, 0.0F, CSng(val - min) / CSng(max - min))
        NewRectangle.Width *= tmp
        '
        'Alter Wert:
        tmp = If(max = min, 0.0F, CSng(oldValue - min) / CSng(max - min))
        OldRectangle.Width *= tmp
        '
        'Invalid Rectangle berechnen:
        Dim invalidRect As Rectangle = New Rectangle
        ' Example: width 200, range 0..100, old value 30, new value 50 gives old width 60 and new
        ' width 100, so the strip starts at x 60 and is 40 wide.
        If NewRectangle.Width > OldRectangle.Width Then
          invalidRect.X = OldRectangle.Size.Width
          invalidRect.Width = NewRectangle.Width - OldRectangle.Width
        Else
          invalidRect.X = NewRectangle.Size.Width
          invalidRect.Width = OldRectangle.Width - NewRectangle.Width
        End If
        invalidRect.Height = Me.Height
        '
        'live Refresh only this rectangle
        Repaint(invalidRect)
      End Set
    End Property

    <Browsable(True), _
 Description("Use visible message or warning icon (icon = default)"), _
 DefaultValue(GetType(Color), "LightGreen"), Category("Custom")> _
    Public Property ProgressBarColor As Color
      Get
        ' With no brush, the getter reports the default color.
        If _brush Is Nothing Then
          Return DefaultBarColor
        Else

          Return _brush.Color
        End If

      End Get
      Set(ByVal value As Color)
        If _brush IsNot Nothing Then
          ' Setting the same color returns early, with no new brush and no repaint. Otherwise the
          ' old brush is disposed before it is replaced.
          If _brush.Color.Equals(value) Then
            Return
          End If
          _brush.Dispose()
          _brush = Nothing
        End If
        _brush = New SolidBrush(value)
        Repaint()
      End Set
    End Property

    Private Sub DrawBorder(ByVal g As Graphics)
      Dim PenWidth As Integer
      ' Pens.White is 1 pixel wide, so the right and bottom lines sit one pixel inside the client
      ' edge.
      PenWidth = CInt(Pens.White.Width)
      ' Dark top and left lines with white bottom and right lines give the border a sunken look.
      g.DrawLine(Pens.DarkGray, New Point(Me.ClientRectangle.Left, Me.ClientRectangle.Top), New Point(Me.ClientRectangle.Width - PenWidth, Me.ClientRectangle.Top))
      g.DrawLine(Pens.DarkGray, New Point(Me.ClientRectangle.Left, Me.ClientRectangle.Top), New Point(Me.ClientRectangle.Left, Me.ClientRectangle.Height - PenWidth))
      g.DrawLine(Pens.White, New Point(Me.ClientRectangle.Left, Me.ClientRectangle.Height - PenWidth), New Point(Me.ClientRectangle.Width - PenWidth, Me.ClientRectangle.Height - PenWidth))
      g.DrawLine(Pens.White, New Point(Me.ClientRectangle.Width - PenWidth, Me.ClientRectangle.Top), New Point(Me.ClientRectangle.Width - PenWidth, Me.ClientRectangle.Height - PenWidth))
    End Sub

  End Class 'ProgressBar

End Namespace
