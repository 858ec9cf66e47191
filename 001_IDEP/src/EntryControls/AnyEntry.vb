#Region "Imports"
Imports System.ComponentModel
#End Region

Namespace EntryControls

    ''' <summary>
    ''' Base of the entry controls: a caption on the left (or on top when CaptionWidth is 0) and the
    ''' value part to its right, which the derived controls supply. A Validation field is bound
    ''' through AnyField.Control; the field calls UpdateDisplay after each evaluation, and the entry
    ''' shows the field's caption, visibility and validity colour. The Text property is the caption.
    ''' </summary>
    Public Class AnyEntry
        Inherits System.Windows.Forms.UserControl

        Public Delegate Sub F2EventHandler(ByVal sender As Object, ByVal e As System.EventArgs)

        ''' <summary>
        ''' The handlers attached to F2, kept as a public field so callers can test it for Nothing
        ''' and invoke it directly. The sender passed on is the bound field.
        ''' </summary>
        Public EventHandler As F2EventHandler

        Public Custom Event F2 As F2EventHandler
            AddHandler(ByVal value As F2EventHandler)
                EventHandler = DirectCast([Delegate].Combine(EventHandler, value), F2EventHandler)
            End AddHandler
            RemoveHandler(ByVal value As F2EventHandler)
                EventHandler = DirectCast([Delegate].Remove(EventHandler, value), F2EventHandler)
            End RemoveHandler
            RaiseEvent(ByVal sender As Object, ByVal e As System.EventArgs)
                If EventHandler IsNot Nothing Then EventHandler.Invoke(sender, e)
            End RaiseEvent
        End Event

        ''' <summary>
        ''' Raised at the end of every UpdateDisplay of a bound entry.
        ''' </summary>
        Public Event Updated()

        Protected WithEvents lblCaption As System.Windows.Forms.Label

        ''' <summary>
        ''' Height of the caption row; a taller entry keeps its caption in the top row.
        ''' </summary>
        Protected Const CaptionRowHeight As Integer = 24

        ''' <summary>
        ''' Space between the caption text and the value part.
        ''' </summary>
        Private Const CaptionPadding As Integer = 4

        Private _field As Validation.AnyField
        Private _captionWidth As Integer = 150
        Private _text As String = String.Empty
        Private _setFromOutside As Boolean
        Private Shared _automaticTab As Boolean

        Public Sub New()
            MyBase.New()

            lblCaption = New System.Windows.Forms.Label
            Me.SuspendLayout()
            lblCaption.Location = New Point(0, 0)
            lblCaption.Name = "lblCaption"
            lblCaption.Size = New Size(_captionWidth, CaptionRowHeight)
            lblCaption.TabIndex = 0
            lblCaption.TextAlign = ContentAlignment.MiddleLeft
            Me.Controls.Add(lblCaption)
            Me.Name = "AnyEntry"
            Me.Size = New Size(300, CaptionRowHeight)
            Me.ResumeLayout(False)
        End Sub

#Region " Shared "
        ''' <summary>
        ''' When set, a completed entry moves the focus to the next control.
        ''' </summary>
        Public Shared Property AutomaticTab() As Boolean
            Get
                Return _automaticTab
            End Get
            Set(ByVal value As Boolean)
                _automaticTab = value
            End Set
        End Property
#End Region

#Region " Caption "
        ''' <summary>
        ''' The caption text. The getter returns the text last assigned, while the label may show
        ''' the bound field's own caption.
        ''' </summary>
        <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
        Public Overrides Property Text() As String
            Get
                Return _text
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                _text = value
                lblCaption.Text = value
            End Set
        End Property

        ''' <summary>
        ''' Alignment of the caption. Aligned right, it keeps the gap before the value part.
        ''' </summary>
        Public Property TextAlign() As ContentAlignment
            Get
                Return lblCaption.TextAlign
            End Get
            Set(ByVal value As ContentAlignment)
                lblCaption.TextAlign = value
                If value = ContentAlignment.MiddleRight OrElse value = ContentAlignment.TopRight OrElse value = ContentAlignment.BottomRight Then lblCaption.Padding = New System.Windows.Forms.Padding(0, 0, CaptionPadding, 0) Else lblCaption.Padding = System.Windows.Forms.Padding.Empty
            End Set
        End Property

        Public Overridable Property AutoEllipsis() As Boolean
            Get
                Return lblCaption.AutoEllipsis
            End Get
            Set(ByVal value As Boolean)
                lblCaption.AutoEllipsis = value
            End Set
        End Property

        ''' <summary>
        ''' True when ellipses are on and the caption is wider than its label.
        ''' </summary>
        <Browsable(False)> _
        Public Overridable ReadOnly Property IsShowingEllipsis() As Boolean
            Get
                Return IsClipped(lblCaption)
            End Get
        End Property

        Protected Shared Function IsClipped(ByVal label As System.Windows.Forms.Label) As Boolean
            If Not label.AutoEllipsis OrElse label.Text.Length = 0 Then Return False
            Return System.Windows.Forms.TextRenderer.MeasureText(label.Text, label.Font).Width > label.ClientSize.Width
        End Function

        ''' <summary>
        ''' Width of the caption; 0 puts the caption on top of the value part.
        ''' </summary>
        Public Overridable Property CaptionWidth() As Integer
            Get
                Return _captionWidth
            End Get
            Set(ByVal value As Integer)
                _captionWidth = value
                LayoutCaption()
                LayoutField()
            End Set
        End Property

        Protected ReadOnly Property CaptionHeight() As Integer
            Get
                Return lblCaption.Height
            End Get
        End Property

        ''' <summary>
        ''' Width the caption needs, measured with g, including the gap before the value part. An
        ''' empty caption needs 0.
        ''' </summary>
        Default Public ReadOnly Property CaptionPreferredWidth(ByVal g As Graphics) As Integer
            Get
                If lblCaption.Text.Length = 0 Then Return 0
                Return CInt(Math.Ceiling(g.MeasureString(lblCaption.Text, lblCaption.Font).Width)) + CaptionPadding
            End Get
        End Property

        Public Function PreferredCaptionWidth(ByVal g As Graphics) As Integer
            Return CaptionPreferredWidth(g)
        End Function

        ''' <summary>
        ''' Sets the caption width and changes the control width by the same amount, so the value
        ''' part keeps its width.
        ''' </summary>
        Public Sub ResizeCaption(ByVal width As Integer)
            Dim fieldWidth As Integer = Me.Width - CaptionWidth
            CaptionWidth = width
            Me.Width = width + fieldWidth
        End Sub

        ''' <summary>
        ''' Gives both entries the wider of their two caption widths.
        ''' </summary>
        Public Sub MatchCaptions(ByVal other As AnyEntry, ByVal g As Graphics)
            Dim width As Integer = CaptionPreferredWidth(g)
            If other IsNot Nothing Then width = Math.Max(width, other.CaptionPreferredWidth(g))
            ResizeCaption(width)
            If other IsNot Nothing Then other.ResizeCaption(width)
        End Sub

        Private Sub LayoutCaption()
            Dim height As Integer = Math.Min(Me.Height, CaptionRowHeight)
            If _captionWidth = 0 Then
                lblCaption.SetBounds(0, 0, Me.Width, height)
            Else
                lblCaption.SetBounds(0, 0, _captionWidth, height)
            End If
        End Sub

        ''' <summary>
        ''' Places the value part after a change of size or caption width.
        ''' </summary>
        Protected Overridable Sub LayoutField()
        End Sub

        Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
            MyBase.OnResize(e)
            LayoutCaption()
            LayoutField()
        End Sub

        ''' <summary>
        ''' A window designed at another DPI scales the caption width with the entry; the parts are
        ''' placed again in the layout that follows the scaling of the child controls.
        ''' </summary>
        Protected Overrides Sub ScaleControl(ByVal factor As SizeF, ByVal specified As BoundsSpecified)
            If (specified And BoundsSpecified.Width) <> 0 Then _captionWidth = CInt(_captionWidth * factor.Width)
            MyBase.ScaleControl(factor, specified)
        End Sub

        Protected Overrides Sub OnLayout(ByVal e As LayoutEventArgs)
            MyBase.OnLayout(e)
            LayoutCaption()
            LayoutField()
        End Sub
#End Region

#Region " Field "
        <Browsable(False)> _
        Public Overridable Property Field() As Validation.AnyField
            Get
                Return _field
            End Get
            Set(ByVal value As Validation.AnyField)
                _field = value
            End Set
        End Property

        ''' <summary>
        ''' Sizes the value part to the field's length. A plain entry has no value part to size.
        ''' </summary>
        Public Overridable Sub AutoSizeField()
        End Sub

        ''' <summary>
        ''' Shows the field's caption and visibility and raises Updated. Derived entries show the
        ''' value and colour after calling this.
        ''' </summary>
        Public Overridable Sub UpdateDisplay()
            Dim f As Validation.AnyField = Field
            If f Is Nothing Then Return

            If Not String.IsNullOrEmpty(f.Caption) AndAlso lblCaption.Text <> f.Caption Then
                lblCaption.Text = f.Caption
            End If
            Me.Visible = f.Visible

            RaiseEvent Updated()
        End Sub

        ''' <summary>
        ''' Colour of the value part: Empty for a missing mandatory value, Invalid for a wrong one,
        ''' Correct for a good value and Optional for an empty optional field.
        ''' </summary>
        Protected ReadOnly Property ControlColor() As Gui.Colours.ColorIndex
            Get
                Dim f As Validation.AnyField = Field
                If f Is Nothing Then Return Gui.Colours.ColorIndex.Optional
                If f.IsValid Then
                    If f.IsEmpty Then Return Gui.Colours.ColorIndex.Optional
                    Return Gui.Colours.ColorIndex.Correct
                End If
                If f.IsEmpty Then Return Gui.Colours.ColorIndex.Empty
                Return Gui.Colours.ColorIndex.Invalid
            End Get
        End Property

        ''' <summary>
        ''' Set while the display is written from the field, so the change events of the inner
        ''' controls do not write the value back.
        ''' </summary>
        Protected Property SetFromOutside() As Boolean
            Get
                Return _setFromOutside
            End Get
            Set(ByVal value As Boolean)
                _setFromOutside = value
            End Set
        End Property
#End Region

#Region " Keys "
        ''' <summary>
        ''' Raises F2 with the field as sender, for the look-up handlers.
        ''' </summary>
        Protected Sub OnF2Pressed(ByVal field As Validation.AnyField, ByVal e As System.EventArgs)
            RaiseEvent F2(field, e)
        End Sub

        Protected Shared Sub SelectNextControlOnForm(ByVal ctl As Control, ByVal forward As Boolean)
            If ctl Is Nothing Then Return
            Dim form As Form = ctl.FindForm()
            If form IsNot Nothing Then
                form.SelectNextControl(ctl, forward, True, True, True)
            End If
        End Sub
#End Region

    End Class

End Namespace
