Namespace EntryControls

    ''' <summary>
    ''' Read-only entry: a caption and a value label. The value is set through TextValue, or comes
    ''' from a bound field: through ValueFormatter when one is given, else a number in Format (local
    ''' culture), a yes/no field as its caption, an enumeration as the chosen columns of its pick
    ''' list item, and anything else as text.
    ''' </summary>
    Public Class LabelEntry
        Inherits AnyEntry

        Private WithEvents lblValue As System.Windows.Forms.Label
        Private _format As String
        Private _valueFormatter As Formatter
        Private _showFields() As Caching.CacheColumn = {Caching.CacheColumn.Key, Caching.CacheColumn.Description}

        ''' <summary>
        ''' Space added to the measured value text.
        ''' </summary>
        Private Const ValuePadding As Integer = 4

        Public Sub New()
            MyBase.New()

            lblValue = New System.Windows.Forms.Label
            Me.SuspendLayout()
            lblValue.Name = "lblValue"
            lblValue.TabIndex = 1
            lblValue.TextAlign = ContentAlignment.MiddleLeft
            lblValue.UseMnemonic = False
            Me.Controls.Add(lblValue)
            Me.Controls.SetChildIndex(lblValue, 0)
            Me.Name = "LabelEntry"
            Me.TabStop = False
            Me.ResumeLayout(False)
            LayoutField()
        End Sub

#Region " Properties "
        Public Property TextValue() As String
            Get
                Return lblValue.Text
            End Get
            Set(ByVal value As String)
                lblValue.Text = value
            End Set
        End Property

        ''' <summary>
        ''' Format of a numeric value, e.g. "#,##0".
        ''' </summary>
        Public Property Format() As String
            Get
                Return _format
            End Get
            Set(ByVal value As String)
                _format = value
                If Field IsNot Nothing Then TextValue = FieldText()
            End Set
        End Property

        Public Property ValueFormatter() As Formatter
            Get
                Return _valueFormatter
            End Get
            Set(ByVal value As Formatter)
                _valueFormatter = value
                If Field IsNot Nothing Then TextValue = FieldText()
            End Set
        End Property

        Public Property ValueAlign() As ContentAlignment
            Get
                Return lblValue.TextAlign
            End Get
            Set(ByVal value As ContentAlignment)
                lblValue.TextAlign = value
            End Set
        End Property

        Public Overrides Property AutoEllipsis() As Boolean
            Get
                Return MyBase.AutoEllipsis
            End Get
            Set(ByVal value As Boolean)
                MyBase.AutoEllipsis = value
                lblValue.AutoEllipsis = value
            End Set
        End Property

        Public Overrides ReadOnly Property IsShowingEllipsis() As Boolean
            Get
                Return MyBase.IsShowingEllipsis OrElse IsClipped(lblValue)
            End Get
        End Property

        ''' <summary>
        ''' The pick list columns shown for an enumeration field, joined by " - ".
        ''' </summary>
        Public Sub AssignShowFields(ByVal ParamArray fields() As Caching.CacheColumn)
            _showFields = fields
            If Field IsNot Nothing Then TextValue = FieldText()
        End Sub
#End Region

#Region " Layout "
        Protected Overrides Sub LayoutField()
            If lblValue Is Nothing Then Return

            Dim top As Integer = 0
            If CaptionWidth = 0 Then top = CaptionHeight
            lblValue.SetBounds(CaptionWidth, top, Math.Max(0, Me.Width - CaptionWidth), Math.Max(0, Me.Height - top))
        End Sub

        ''' <summary>
        ''' Appends a colon to the caption, once.
        ''' </summary>
        Public Sub AddColon()
            If Not Text.EndsWith(":") Then Text &= ":"
        End Sub

        Private Function ValuePreferredWidth(ByVal g As Graphics) As Integer
            If lblValue.Text.Length = 0 Then Return ValuePadding
            Return CInt(Math.Ceiling(g.MeasureString(lblValue.Text, lblValue.Font).Width)) + ValuePadding
        End Function

        ''' <summary>
        ''' Sizes caption and value to their texts.
        ''' </summary>
        Public Sub ShrinkToFit(Optional ByVal g As Graphics = Nothing)
            Dim ownGraphics As Boolean = (g Is Nothing)
            If ownGraphics Then g = Me.CreateGraphics()
            Try
                ' A width of 0 would put the caption on top, so an empty caption keeps 1 pixel.
                Dim captionPart As Integer = Math.Max(1, CaptionPreferredWidth(g))
                Dim valuePart As Integer = ValuePreferredWidth(g)
                CaptionWidth = captionPart
                Me.Width = captionPart + valuePart
            Finally
                If ownGraphics Then g.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Fits both entries to their texts, then gives both the wider caption and the wider value
        ''' part, so they line up in one column.
        ''' </summary>
        Public Sub MatchWidths(ByVal other As LabelEntry, ByVal g As Graphics)
            ShrinkToFit(g)
            If other Is Nothing Then Return
            other.ShrinkToFit(g)

            Dim captionPart As Integer = Math.Max(CaptionWidth, other.CaptionWidth)
            Dim valuePart As Integer = Math.Max(Me.Width - CaptionWidth, other.Width - other.CaptionWidth)
            CaptionWidth = captionPart
            Me.Width = captionPart + valuePart
            other.CaptionWidth = captionPart
            other.Width = captionPart + valuePart
        End Sub
#End Region

#Region " Value "
        Public Overrides Sub UpdateDisplay()
            MyBase.UpdateDisplay()
            If Field Is Nothing Then Return
            TextValue = FieldText()
        End Sub

        Private Function FieldText() As String
            Dim f As Validation.AnyField = Field

            If _valueFormatter IsNot Nothing Then
                Return _valueFormatter.Invoke(f.AnyValue)
            End If

            If TypeOf f Is Validation.NumberField Then
                Dim nf As Validation.NumberField = DirectCast(f, Validation.NumberField)
                If nf.Cleared Then Return String.Empty
                If String.IsNullOrEmpty(_format) Then Return nf.Value.ToString(Culture.Settings.LocalCulture)
                Return nf.Value.ToString(_format, Culture.Settings.LocalCulture)
            End If

            If TypeOf f Is Validation.BooleanField Then
                Return DirectCast(f, Validation.BooleanField).DisplayValue
            End If

            If TypeOf f Is Validation.EnumField Then
                Dim ef As Validation.EnumField = DirectCast(f, Validation.EnumField)
                If ef.PickList IsNot Nothing AndAlso Not String.IsNullOrEmpty(ef.Value) AndAlso ef.PickList.Contains(ef.Value) Then
                    Dim item As Caching.CacheItem = ef.PickList.Item(ef.Value)
                    Dim parts As New List(Of String)
                    For Each column As Caching.CacheColumn In _showFields
                        parts.Add(item(column))
                    Next
                    If parts.Count > 0 Then Return String.Join(" - ", parts.ToArray())
                End If
                Return ef.Value
            End If

            Return Convert.ToString(f.AnyValue, Culture.Settings.LocalCulture)
        End Function
#End Region

    End Class

End Namespace
