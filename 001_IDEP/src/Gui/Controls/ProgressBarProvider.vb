Option Explicit On

Namespace Gui.Controls

  ''' <summary>
  ''' Shows the progress of a long action on a bar: either the program's own ProgressBar, whose
  ''' caption shows the action text, or a WinForms ProgressBar in the status bar, with the action
  ''' text in one status bar panel and a stop sign in another. While MayInterrupt is True a click
  ''' on the stop sign sets Interrupted; the action checks Interrupted and stops. Every update
  ''' then lets the window handle its messages, so the click gets through.
  ''' Configure sets the range and the step of Increment; Reset ends the action (value 0, no
  ''' text, no stop sign, not interrupted).
  ''' </summary>
  Public Class ProgressBarProvider
    Implements System.IDisposable

    Private _ownBar As ProgressBar
    Private _bar As System.Windows.Forms.ProgressBar
    Private _textPanel As StatusBarPanel
    Private _buttonPanel As StatusBarPanel
    Private _statusBar As StatusBar

    Private _minimum As Integer = 0
    Private _maximum As Integer = 100
    Private _step As Integer = 1
    Private _value As Integer
    Private _text As String
    Private _mayInterrupt As Boolean
    Private _interrupted As Boolean

    Public Sub New(ByVal bar As ProgressBar)
      _ownBar = bar
      Reset()
    End Sub

    Public Sub New(ByVal bar As System.Windows.Forms.ProgressBar, ByVal textPanel As StatusBarPanel, ByVal buttonPanel As StatusBarPanel)
      _bar = bar
      _textPanel = textPanel
      _buttonPanel = buttonPanel
      If _buttonPanel IsNot Nothing Then
        _statusBar = _buttonPanel.Parent
        If _statusBar IsNot Nothing Then AddHandler _statusBar.PanelClick, AddressOf StatusBar_PanelClick
      End If
      Reset()
    End Sub

    ''' <summary>
    ''' Starts an action: the bar runs from min to max and each Increment adds stepSize.
    ''' actionText Nothing keeps the text shown.
    ''' </summary>
    Public Sub Configure(ByVal min As Integer, ByVal max As Integer, ByVal stepSize As Integer, ByVal actionText As String)
      _minimum = min
      _maximum = Math.Max(min, max)
      _step = stepSize
      _value = min
      _interrupted = False
      If actionText IsNot Nothing Then _text = actionText
      Update(False)
    End Sub

    Public Sub Increment()
      Increment(False)
    End Sub

    ''' <summary>
    ''' One step further; text Nothing keeps the text shown.
    ''' </summary>
    Public Sub Increment(ByVal text As String)
      If text IsNot Nothing Then _text = text
      Increment(False)
    End Sub

    ''' <summary>
    ''' One step further, up to the maximum. doEvents: let the window handle its messages even
    ''' when the action may not be interrupted.
    ''' </summary>
    Public Sub Increment(ByVal doEvents As Boolean)
      _value = Math.Min(_maximum, _value + _step)
      Update(doEvents)
    End Sub

    Public Sub Show(ByVal value As Integer)
      _value = Math.Max(_minimum, Math.Min(_maximum, value))
      Update(False)
    End Sub

    Public Sub Show(ByVal value As Integer, ByVal text As String)
      _text = text
      Show(value)
    End Sub

    Public Sub Show(ByVal text As String)
      _text = text
      Update(False)
    End Sub

    ''' <summary>
    ''' Progress callback (Inet.Progress, Compression and Printing ShowProgress, Import.Progress):
    ''' shows the percentage of the range and the info, and returns True when the user
    ''' interrupted the action.
    ''' </summary>
    Public Function ShowInterrupted(ByVal percentage As Integer, ByVal info As String) As Boolean
      If info IsNot Nothing Then _text = info
      Show(_minimum + CInt(CLng(_maximum - _minimum) * Math.Max(0, Math.Min(100, percentage)) \ 100))
      Return _interrupted
    End Function

    ''' <summary>
    ''' True shows the stop sign, so the user can interrupt the action.
    ''' </summary>
    Public Property MayInterrupt() As Boolean
      Get
        Return _mayInterrupt
      End Get
      Set(ByVal value As Boolean)
        _mayInterrupt = value
        If _buttonPanel IsNot Nothing Then
          If value Then
            _buttonPanel.Icon = SystemIcons.Hand
          Else
            _buttonPanel.Icon = Nothing
          End If
        End If
      End Set
    End Property

    Public Property Interrupted() As Boolean
      Get
        Return _interrupted
      End Get
      Set(ByVal value As Boolean)
        _interrupted = value
      End Set
    End Property

    Public ReadOnly Property Value() As Integer
      Get
        Return _value
      End Get
    End Property

    ''' <summary>
    ''' Ends the action: range 0 to 100, value 0, no text, no stop sign, not interrupted.
    ''' </summary>
    Public Sub Reset()
      _minimum = 0
      _maximum = 100
      _step = 1
      _value = 0
      _text = String.Empty
      _interrupted = False
      MayInterrupt = False
      Update(False)
    End Sub

    ''' <summary>
    ''' An action on another thread (an import) has the bar updated on the window's thread.
    ''' </summary>
    Private Sub Update(ByVal doEvents As Boolean)
      Dim target As Control = _ownBar
      If target Is Nothing Then target = _bar
      If target IsNot Nothing AndAlso target.InvokeRequired Then
        target.BeginInvoke(New MethodInvoker(AddressOf ShowOnBar))
        Return
      End If
      ShowOnBar()
      If doEvents OrElse _mayInterrupt Then Application.DoEvents()
    End Sub

    Private Sub ShowOnBar()
      If _ownBar IsNot Nothing Then
        _ownBar.Maximum = Math.Max(_maximum, _ownBar.Minimum)
        _ownBar.Minimum = _minimum
        _ownBar.Maximum = _maximum
        _ownBar.Value = _value
        _ownBar.ActionText = _text
      End If
      If _bar IsNot Nothing Then
        _bar.Maximum = Math.Max(_maximum, _bar.Minimum)
        _bar.Minimum = _minimum
        _bar.Maximum = _maximum
        _bar.Value = _value
        _bar.Refresh()
      End If
      If _textPanel IsNot Nothing Then _textPanel.Text = _text
    End Sub

    Private Sub StatusBar_PanelClick(ByVal sender As Object, ByVal e As StatusBarPanelClickEventArgs)
      If e.StatusBarPanel Is _buttonPanel AndAlso _mayInterrupt Then _interrupted = True
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
      If _statusBar IsNot Nothing Then
        RemoveHandler _statusBar.PanelClick, AddressOf StatusBar_PanelClick
        _statusBar = Nothing
      End If
      _ownBar = Nothing
      _bar = Nothing
      _textPanel = Nothing
      _buttonPanel = Nothing
    End Sub

  End Class

End Namespace
