Option Explicit On

Namespace Gui

  ''' <summary>
  ''' Lays out the controls of the forms at run time, starting from the designer's positions.
  ''' LayoutContainer keeps the arrangement of the designer (which control is right of or below
  ''' which, and the gaps between them) but closes the room of hidden controls and follows the
  ''' sizes the controls have now (after AlignCaptions, AutoSizeField, ...), then shrinks the
  ''' container around its contents. Panels, group boxes and tab controls inside are laid out
  ''' first. A control with Tag "$skip" and a docked control are left where they are, as is one
  ''' the window's code moved since it was laid out (others make room for it when it shows); one
  ''' placed with Position is placed so again. A control shown or hidden once its window is open
  ''' lays the window's contents out again.
  ''' </summary>
  Public NotInheritable Class LayoutManager

    Public Enum AttachPosition
      Left
      Right
      Below
      TopLeft
    End Enum

    Public Enum SpacingMode
      Normal
      Tight
    End Enum

    Private Shared _spacing As SpacingMode = SpacingMode.Normal
    Private Shared _relayout As Boolean
    Private Shared ReadOnly _pending As New List(Of Control)
    ''' <summary>Each control's bounds when first laid out (an aligned entry's width with the caption
    ''' width it was aligned to since), from which every layout starts: later bounds only say where
    ''' a hidden control's room was closed.</summary>
    Private Shared ReadOnly _designed As New System.Runtime.CompilerServices.ConditionalWeakTable(Of Control, Object)
    ''' <summary>Where the last layout put each control, and whether it was shown then.</summary>
    Private Shared ReadOnly _laid As New System.Runtime.CompilerServices.ConditionalWeakTable(Of Control, Laid)
    ''' <summary>The control and side each control was last Positioned at.</summary>
    Private Shared ReadOnly _attached As New System.Runtime.CompilerServices.ConditionalWeakTable(Of Control, Object())
    ''' <summary>The caption width AlignCaptions gave a container's entries.</summary>
    Private Shared ReadOnly _captionWidth As New System.Runtime.CompilerServices.ConditionalWeakTable(Of Control, Object)
    ''' <summary>The entries given it.</summary>
    Private Shared ReadOnly _aligned As New System.Runtime.CompilerServices.ConditionalWeakTable(Of Control, Object)

    Private Shared ReadOnly _visibleField As System.Reflection.FieldInfo = GetType(Control).GetField("is_visible", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
    Private Shared ReadOnly _shownRaised As System.Reflection.FieldInfo = GetType(Form).GetField("shown_raised", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
    Private Shared ReadOnly _xplatUI As System.Type = GetType(Control).Assembly.GetType("System.Windows.Forms.XplatUI")
    Private Shared ReadOnly _getState As System.Reflection.MethodInfo = GetType(Control).GetMethod("GetState", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic, Nothing, New System.Type() {GetType(Integer)}, Nothing)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Tight spacing puts Position's controls closer together. It stays until set again.
    ''' </summary>
    Public Shared Property Spacing() As SpacingMode
      Get
        Return _spacing
      End Get
      Set(ByVal value As SpacingMode)
        _spacing = value
      End Set
    End Property

    ''' <summary>
    ''' Height of one field row.
    ''' </summary>
    Public Shared ReadOnly Property FieldSpacing() As Integer
      Get
        Return 24
      End Get
    End Property

    ''' <summary>
    ''' Room between two controls side by side: 8 pixels, 4 when tight.
    ''' </summary>
    Public Shared ReadOnly Property HorizontalSpacing() As Integer
      Get
        If _spacing = SpacingMode.Tight Then Return 4
        Return 8
      End Get
    End Property

    ''' <summary>
    ''' Room between two controls one below the other: 6 pixels, 2 when tight.
    ''' </summary>
    Private Shared ReadOnly Property VerticalSpacing() As Integer
      Get
        If _spacing = SpacingMode.Tight Then Return 2
        Return 6
      End Get
    End Property

    ''' <summary>
    ''' Room between the left and right edges of a group box or tab page and its controls: 8
    ''' pixels. Other containers have none.
    ''' </summary>
    Public Shared Function HorizontalMargin(ByVal container As Control) As Integer
      If TypeOf container Is System.Windows.Forms.GroupBox OrElse TypeOf container Is TabPage Then Return 8
      Return 0
    End Function

    ''' <summary>
    ''' Room between the bottom of a group box or tab page and its controls: 8 pixels. Other
    ''' containers have none.
    ''' </summary>
    Public Shared Function VerticalMargin(ByVal container As Control) As Integer
      If TypeOf container Is System.Windows.Forms.GroupBox OrElse TypeOf container Is TabPage Then Return 8
      Return 0
    End Function

    ''' <summary>
    ''' Top of the first row: below the caption of a group box.
    ''' </summary>
    Private Shared Function TopMargin(ByVal container As Control) As Integer
      If TypeOf container Is System.Windows.Forms.GroupBox Then Return container.Font.Height + 4
      Return VerticalMargin(container)
    End Function

    ''' <summary>
    ''' Places ctl next to reference. When reference is the container of ctl (or ctl is in no
    ''' container yet), ctl goes inside it: TopLeft in the top left corner, Left to the left edge,
    ''' Right to the right edge and Below to the top row. A control in no container yet that goes
    ''' Left is also put below the container's contents. Otherwise ctl goes left of, right of
    ''' (both level with the top of reference), below (same left) or onto reference. Each layout
    ''' of its container places ctl so again.
    ''' </summary>
    Public Shared Sub Position(ByVal ctl As Control, ByVal reference As Control, ByVal where As AttachPosition)
      _attached.Remove(ctl)
      _attached.Add(ctl, New Object() {reference, where})
      If ctl.Parent Is Nothing OrElse reference Is ctl.Parent Then
        Select Case where
          Case AttachPosition.TopLeft
            ctl.Location = New Point(HorizontalMargin(reference), TopMargin(reference))
          Case AttachPosition.Left
            ctl.Left = HorizontalMargin(reference)
            If ctl.Parent Is Nothing Then
              Dim bottom As Integer = TopMargin(reference) - VerticalSpacing
              For Each c As Control In reference.Controls
                If IsShown(c) AndAlso c.Dock = DockStyle.None Then bottom = Math.Max(bottom, c.Bottom)
              Next
              ctl.Top = bottom + VerticalSpacing
            End If
          Case AttachPosition.Right
            ctl.Left = reference.ClientSize.Width - HorizontalMargin(reference) - ctl.Width
          Case AttachPosition.Below
            ctl.Top = TopMargin(reference)
        End Select
        Return
      End If

      Dim r As Rectangle = reference.Bounds
      If reference.Parent IsNot ctl.Parent AndAlso reference.Parent IsNot Nothing Then
        r = ctl.Parent.RectangleToClient(reference.Parent.RectangleToScreen(r))
      End If
      Select Case where
        Case AttachPosition.TopLeft
          ctl.Location = r.Location
        Case AttachPosition.Left
          ctl.Location = New Point(r.Left - HorizontalSpacing - ctl.Width, r.Top)
        Case AttachPosition.Right
          ctl.Location = New Point(r.Right + HorizontalSpacing, r.Top)
        Case AttachPosition.Below
          ctl.Location = New Point(r.Left, r.Bottom + VerticalSpacing)
      End Select
    End Sub

    ''' <summary>
    ''' Gives every shown entry in the container (and in the panels, group boxes and tab pages
    ''' inside it) the caption width of the widest caption, so their value parts line up. Entries
    ''' with the caption above the value (caption width 0), those without caption text and those
    ''' tagged "$skip" keep theirs.
    ''' </summary>
    Public Shared Sub AlignCaptions(ByVal container As Control)
      Dim entries As New List(Of EntryControls.AnyEntry)
      CollectEntries(container, entries)
      If entries.Count = 0 Then Return
      Dim width As Integer = 0
      Using g As Graphics = container.CreateGraphics()
        entries.RemoveAll(Function(entry) entry.PreferredCaptionWidth(g) = 0)
        For Each entry As EntryControls.AnyEntry In entries
          width = Math.Max(width, entry.PreferredCaptionWidth(g))
        Next
      End Using
      GiveCaptionWidth(container, entries, width)
    End Sub

    ''' <summary>
    ''' Gives the entries that caption width and notes it as the one aligned in container. An
    ''' entry aligned and laid out before counts as designed with the new width, so the controls
    ''' right of it stand where they would had it been aligned so before its first layout.
    ''' </summary>
    Private Shared Sub GiveCaptionWidth(ByVal container As Control, ByVal entries As List(Of EntryControls.AnyEntry), ByVal width As Integer)
      For Each entry As EntryControls.AnyEntry In entries
        Dim designed As Object = Nothing
        Dim done As Object = Nothing
        If _aligned.TryGetValue(entry, done) AndAlso _designed.TryGetValue(entry, designed) Then
          Dim r As Rectangle = CType(designed, Rectangle)
          r.Width += width - entry.CaptionWidth
          _designed.Remove(entry)
          _designed.Add(entry, r)
        End If
        entry.ResizeCaption(width)
        _aligned.Remove(entry)
        _aligned.Add(entry, Nothing)
      Next
      _captionWidth.Remove(container)
      _captionWidth.Add(container, width)
    End Sub

    ''' <summary>
    ''' An entry with a caption that was hidden when the captions of its container (in top, or top
    ''' itself) were aligned gets their width once it shows.
    ''' </summary>
    Private Shared Sub AlignShownCaptions(ByVal top As Control)
      Dim given As Object = Nothing
      If _captionWidth.TryGetValue(top, given) Then
        Dim entries As New List(Of EntryControls.AnyEntry)
        CollectEntries(top, entries)
        Dim shown As New List(Of EntryControls.AnyEntry)
        Dim captioned As New List(Of EntryControls.AnyEntry)
        Dim width As Integer = CInt(given)
        Using g As Graphics = top.CreateGraphics()
          For Each entry As EntryControls.AnyEntry In entries
            Dim done As Object = Nothing
            If _aligned.TryGetValue(entry, done) Then
              captioned.Add(entry)
            ElseIf entry.PreferredCaptionWidth(g) > 0 Then
              captioned.Add(entry)
              shown.Add(entry)
              width = Math.Max(width, entry.PreferredCaptionWidth(g))
            End If
          Next
        End Using
        ' A wider caption widens them all.
        GiveCaptionWidth(top, If(width > CInt(given), captioned, shown), width)
      End If
      For Each c As Control In top.Controls
        If IsShown(c) AndAlso (IsLayoutContainer(c) OrElse TypeOf c Is TabPage) Then AlignShownCaptions(c)
      Next
    End Sub

    Private Shared Sub CollectEntries(ByVal container As Control, ByVal entries As List(Of EntryControls.AnyEntry))
      For Each c As Control In container.Controls
        If Skipped(c) OrElse Not IsShown(c) Then Continue For
        Dim entry As EntryControls.AnyEntry = TryCast(c, EntryControls.AnyEntry)
        If entry IsNot Nothing Then
          If entry.CaptionWidth > 0 Then entries.Add(entry)
        ElseIf IsLayoutContainer(c) OrElse TypeOf c Is TabPage Then
          CollectEntries(c, entries)
        End If
      Next
    End Sub

    Public Shared Sub LayoutContainer(ByVal container As Control)
      LayoutContainer(container, Nothing)
    End Sub

    ''' <summary>
    ''' Lays out the container (see the class) and shrinks it around its contents. last, when
    ''' given, is put below everything else at the left.
    ''' </summary>
    Public Shared Sub LayoutContainer(ByVal container As Control, ByVal last As Control)
      Arrange(container, last)
      ShrinkToFit(container)
      Watch(container)
    End Sub

    Private Shared Sub Watch(ByVal container As Control)
      RemoveHandler container.Layout, AddressOf ContentsShownOrHidden
      AddHandler container.Layout, AddressOf ContentsShownOrHidden
    End Sub

    ''' <summary>
    ''' A control shown or hidden in a laid-out container of a window once it has shown (Mono's
    ''' shown_raised; the window's own start-up is left alone): the outermost panel, group box or
    ''' tab control of the window around it is laid out again once the change is done.
    ''' </summary>
    Private Shared Sub ContentsShownOrHidden(ByVal sender As Object, ByVal e As LayoutEventArgs)
      Dim top As Control = DirectCast(sender, Control)
      Dim form As Form = top.FindForm()
      If _relayout OrElse e.AffectedControl Is sender OrElse e.AffectedProperty <> "Visible" OrElse form Is Nothing OrElse Not form.Visible OrElse (_shownRaised IsNot Nothing AndAlso Not CBool(_shownRaised.GetValue(form))) Then Return
      While top.Parent IsNot form AndAlso (IsLayoutContainer(top.Parent) OrElse TypeOf top.Parent Is TabPage)
        top = top.Parent
      End While
      If _pending.Contains(top) Then Return
      _pending.Add(top)
      form.BeginInvoke(New MethodInvoker(Sub() LayoutAgain(form, top)))
    End Sub

    ''' <summary>
    ''' Lays top out again; the window grows or shrinks as much as its contents (as shown when it
    ''' was last laid out), but a window inside its main window's client area (or the screen's work
    ''' area) stays inside, and its own layout runs.
    ''' </summary>
    Private Shared Sub LayoutAgain(ByVal form As Form, ByVal top As Control)
      _pending.Remove(top)
      If form.IsDisposed Then Return
      _relayout = True
      Try
        Dim before As Size = ContentSize(top, True)
        AlignShownCaptions(top)
        Reparent(top)
        ' A docked top gets its size from the window.
        Arrange(top, Nothing)
        If top.Dock = DockStyle.None Then ShrinkToFit(top)
        Dim size As Size = form.Size + ContentSize(top) - before
        Dim area As Rectangle = If(form.IsMdiChild, form.Parent.ClientRectangle, Screen.FromControl(form).WorkingArea)
        Dim inside As Boolean = area.Contains(form.Bounds)
        ' Anchored contents keep the place and size just laid out while the window changes, and
        ' give back what a window that was inside its area can't have.
        KeepPlaces(top, Sub() form.Size = size)
        If inside Then form.Size = New Size(Math.Min(size.Width, area.Right - form.Left), Math.Min(size.Height, area.Bottom - form.Top))
        form.PerformLayout(form, "Visible")
      Finally
        _relayout = False
      End Try
    End Sub

    ''' <summary>
    ''' Mono can leave the window of a control (the combo of a field hidden when its window opened)
    ''' outside its container's window, unseen: each window in c that is elsewhere is put back
    ''' into its container's.
    ''' </summary>
    Private Shared Sub Reparent(ByVal c As Control)
      If _xplatUI Is Nothing Then Return
      Dim flags As System.Reflection.BindingFlags = System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.NonPublic
      For Each child As Control In c.Controls
        If child.IsHandleCreated AndAlso c.IsHandleCreated AndAlso CType(_xplatUI.GetMethod("GetParent", flags).Invoke(Nothing, New Object() {child.Handle, False}), IntPtr) <> c.Handle Then
          _xplatUI.GetMethod("SetParent", flags).Invoke(Nothing, New Object() {child.Handle, c.Handle})
        End If
        Reparent(child)
      Next
    End Sub

    ''' <summary>
    ''' Makes the container just large enough for its shown controls plus its margins. A tab
    ''' control gets the size of its largest page.
    ''' </summary>
    Public Shared Sub ShrinkToFit(ByVal container As Control)
      KeepPlaces(container, Sub() FitContents(container))
    End Sub

    ''' <summary>
    ''' Runs change (a new size of container) with its contents anchored top left, so they keep
    ''' their places and sizes.
    ''' </summary>
    Private Shared Sub KeepPlaces(ByVal container As Control, ByVal change As Action)
      Dim anchors As Dictionary(Of Control, AnchorStyles) = container.Controls.Cast(Of Control)().Where(Function(c) c.Dock = DockStyle.None AndAlso Not TypeOf c Is TabPage).ToDictionary(Function(c) c, Function(c) c.Anchor)
      For Each c As Control In anchors.Keys
        c.Anchor = AnchorStyles.Top Or AnchorStyles.Left
      Next
      change()
      For Each c As Control In anchors.Keys
        c.Anchor = anchors(c)
      Next
    End Sub

    Private Shared Sub FitContents(ByVal container As Control)
      Dim tabs As TabControl = TryCast(container, TabControl)
      If tabs IsNot Nothing Then
        Dim width As Integer = 0
        Dim height As Integer = 0
        For Each page As TabPage In tabs.TabPages
          Dim pageSize As Size = ContentSize(page)
          width = Math.Max(width, pageSize.Width)
          height = Math.Max(height, pageSize.Height)
        Next
        Dim display As Rectangle = tabs.DisplayRectangle
        tabs.Size = New Size(width + tabs.Width - display.Width, height + tabs.Height - display.Height)
        Return
      End If
      ' At least a pixel: Mono keeps a window of no size at its former size and gives that back.
      Dim content As Size = ContentSize(container)
      container.Size = New Size(Math.Max(1, content.Width + container.Width - container.ClientSize.Width), Math.Max(1, content.Height + container.Height - container.ClientSize.Height))
    End Sub

    ''' <summary>The extent of the shown controls, or with laid, of those shown at the last layout.</summary>
    Private Shared Function ContentSize(ByVal container As Control, Optional ByVal laid As Boolean = False) As Size
      Dim right As Integer = 0
      Dim bottom As Integer = 0
      For Each c As Control In container.Controls
        Dim prior As Laid = Nothing
        If Not If(laid AndAlso _laid.TryGetValue(c, prior), prior.Shown, IsShown(c)) OrElse c.Dock <> DockStyle.None Then Continue For
        right = Math.Max(right, c.Right)
        bottom = Math.Max(bottom, c.Bottom)
      Next
      Return New Size(right + HorizontalMargin(container), bottom + VerticalMargin(container))
    End Function

    Private Class Laid
      Public Location As Point
      Public Shown As Boolean
    End Class

    ''' <summary>
    ''' The window's code moved c since the last layout: it is elsewhere than it was put. A control
    ''' anchored to the right edge only is not counted: Mono moves it as its container's width
    ''' changes, also while it is hidden.
    ''' </summary>
    Private Shared Function Moved(ByVal c As Control) As Boolean
      Dim prior As Laid = Nothing
      Return _laid.TryGetValue(c, prior) AndAlso prior.Location <> c.Location AndAlso (c.Anchor And (AnchorStyles.Left Or AnchorStyles.Right)) <> AnchorStyles.Right
    End Function

    ''' <summary>
    ''' A control as found before the layout, and where it goes.
    ''' </summary>
    Private Class Item
      Public Control As Control
      Public Shown As Boolean
      ''' <summary>Placed by the window's code: it stays.</summary>
      Public Fixed As Boolean
      ''' <summary>Position and size before the first layout (a fixed control's own).</summary>
      Public Before As Rectangle
      ''' <summary>Size after the layout of its own contents.</summary>
      Public Size As Size
      Public Left As Integer
      Public Top As Integer
      ''' <summary>Where the next control starts, before its gap: the right or bottom edge of a
      ''' shown control, the start of a hidden one less its own gap.</summary>
      Public OutRight As Integer
      Public OutBottom As Integer
      ''' <summary>Order in the container, which stacks controls added at the same place (as the
      ''' prompt adds its choices) one below the other.</summary>
      Public Index As Integer
    End Class

    Private Shared Sub Arrange(ByVal container As Control, ByVal last As Control)
      Dim items As New List(Of Item)
      Dim lastItem As Item = Nothing
      For Each c As Control In container.Controls
        ' A control the window's code moved since the last layout keeps its place; shown, the
        ' others make room for it.
        Dim moved As Boolean = LayoutManager.Moved(c)
        Dim attached As Object() = Nothing
        If Skipped(c) OrElse c.Dock <> DockStyle.None OrElse (moved AndAlso Not IsShown(c)) OrElse _attached.TryGetValue(c, attached) Then Continue For
        Dim it As New Item()
        it.Control = c
        it.Shown = IsShown(c)
        it.Fixed = moved
        it.Before = If(moved, c.Bounds, CType(_designed.GetValue(c, Function(k As Control) k.Bounds), Rectangle))
        it.Index = items.Count
        If c Is last Then lastItem = it Else items.Add(it)
      Next

      ' The contents first, so the sizes are final.
      For Each c As Control In container.Controls
        If Skipped(c) OrElse c.Dock <> DockStyle.None Then Continue For
        Dim tabs As TabControl = TryCast(c, TabControl)
        If tabs IsNot Nothing Then
          For Each page As TabPage In tabs.TabPages
            Arrange(page, Nothing)
            Watch(page)
          Next
          ShrinkToFit(tabs)
        ElseIf IsLayoutContainer(c) Then
          Arrange(c, Nothing)
          ShrinkToFit(c)
          Watch(c)
        End If
      Next
      For Each it As Item In items
        it.Size = it.Control.Size
      Next

      Dim startX As Integer = HorizontalMargin(container)
      Dim startY As Integer = TopMargin(container)

      ' Left to right: a control right of others (it starts right of their middle and they share
      ' rows) starts right of the rightmost of them, after its gap to the nearest one.
      items.Sort(Function(a As Item, b As Item) If(a.Before.Left <> b.Before.Left, a.Before.Left.CompareTo(b.Before.Left), If(a.Before.Top <> b.Before.Top, a.Before.Top.CompareTo(b.Before.Top), a.Index.CompareTo(b.Index))))
      For i As Integer = 0 To items.Count - 1
        Dim c As Item = items(i)
        Dim found As Boolean = False
        Dim nearest As Integer = 0
        Dim outMost As Integer = 0
        For j As Integer = 0 To i - 1
          Dim p As Item = items(j)
          If p.Before.Left + p.Before.Width \ 2 > c.Before.Left Then Continue For
          If p.Before.Top >= c.Before.Bottom OrElse c.Before.Top >= p.Before.Bottom Then Continue For
          If Not found OrElse p.Before.Right > nearest Then nearest = p.Before.Right
          If Not found OrElse p.OutRight > outMost Then outMost = p.OutRight
          found = True
        Next
        Dim gap As Integer = 0
        If found Then
          gap = c.Before.Left - nearest
          If gap < 0 Then gap = HorizontalSpacing
          c.Left = outMost + gap
        Else
          c.Left = Math.Max(c.Before.Left, startX)
        End If
        If c.Fixed Then c.Left = c.Before.Left
        If c.Shown Then c.OutRight = c.Left + c.Size.Width Else c.OutRight = c.Left - gap
      Next

      ' Top to bottom: a control below others (it starts below their middle and they share
      ' columns) starts below the lowest of them, after its gap to the nearest one.
      items.Sort(Function(a As Item, b As Item) If(a.Before.Top <> b.Before.Top, a.Before.Top.CompareTo(b.Before.Top), If(a.Before.Left <> b.Before.Left, a.Before.Left.CompareTo(b.Before.Left), a.Index.CompareTo(b.Index))))
      For i As Integer = 0 To items.Count - 1
        Dim c As Item = items(i)
        Dim found As Boolean = False
        Dim nearest As Integer = 0
        Dim outMost As Integer = 0
        For j As Integer = 0 To i - 1
          Dim p As Item = items(j)
          If p.Before.Top + p.Before.Height \ 2 > c.Before.Top AndAlso p.Before.Location <> c.Before.Location Then Continue For
          If p.Left >= c.Left + c.Size.Width OrElse c.Left >= p.Left + p.Size.Width Then Continue For
          If Not found OrElse p.Before.Bottom > nearest Then nearest = p.Before.Bottom
          If Not found OrElse p.OutBottom > outMost Then outMost = p.OutBottom
          found = True
        Next
        Dim gap As Integer = 0
        If found Then
          gap = c.Before.Top - nearest
          If gap < 0 Then gap = VerticalSpacing
          c.Top = outMost + gap
        Else
          c.Top = Math.Max(c.Before.Top, startY)
        End If
        If c.Fixed Then c.Top = c.Before.Top
        If c.Shown Then c.OutBottom = c.Top + c.Size.Height Else c.OutBottom = c.Top - gap
      Next

      If lastItem IsNot Nothing Then
        Dim bottom As Integer = startY - VerticalSpacing
        For Each it As Item In items
          If it.Shown Then bottom = Math.Max(bottom, it.OutBottom)
        Next
        lastItem.Left = startX
        lastItem.Top = bottom + VerticalSpacing
        items.Add(lastItem)
      End If

      For Each it As Item In items.Where(Function(i) Not i.Fixed)
        If it.Control.Left <> it.Left OrElse it.Control.Top <> it.Top Then it.Control.Location = New Point(it.Left, it.Top)
        _laid.Remove(it.Control)
        _laid.Add(it.Control, New Laid With {.Location = it.Control.Location, .Shown = it.Shown})
      Next
      For Each c As Control In container.Controls
        Dim attached As Object() = Nothing
        If _attached.TryGetValue(c, attached) Then Position(c, CType(attached(0), Control), CType(attached(1), AttachPosition))
      Next
    End Sub

    ''' <summary>
    ''' Plain panels and group boxes are laid out inside; tab controls through their pages.
    ''' </summary>
    Private Shared Function IsLayoutContainer(ByVal c As Control) As Boolean
      Return c.GetType() Is GetType(Panel) OrElse TypeOf c Is System.Windows.Forms.GroupBox OrElse TypeOf c Is TabControl
    End Function

    Private Shared Function Skipped(ByVal c As Control) As Boolean
      Dim tag As String = TryCast(c.Tag, String)
      Return tag IsNot Nothing AndAlso String.Equals(tag, "$skip", System.StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Control.Visible is False for every control of a form that is not shown yet, so the
    ''' control's own flag is read: is_visible in Mono, GetState(2) in .NET.
    ''' </summary>
    Private Shared Function IsShown(ByVal c As Control) As Boolean
      If _visibleField IsNot Nothing Then Return CBool(_visibleField.GetValue(c))
      If _getState IsNot Nothing Then Return CBool(_getState.Invoke(c, New Object() {2}))
      Return c.Visible
    End Function

  End Class

End Namespace
