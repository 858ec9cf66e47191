Namespace IDEP.Prompting
    ''' <summary>
    ''' 	Encapsulates a group of entries to be prompted to the end user.
    ''' </summary>
    Public Class Prompter
        Implements IDisposable

        ''' <summary>
        ''' Created in the constructor, owned by this prompter and disposed with it.
        ''' </summary>
        Private _promptForm As Views.PromptView
        Private _owner As Windows.Forms.Form

        ''' <summary>
        ''' The caption may be Nothing, in which case the form keeps its default title. The context
        ''' name is used for translation lookups.
        ''' </summary>
        Public Sub New(ByVal caption As String, ByVal contextName As String)
            _promptForm = New Views.PromptView(caption, contextName)
        End Sub

        ''' <summary>
        ''' Only managed objects are released and no finalizer exists, so a call with disposing
        ''' False does nothing.
        ''' </summary>
        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                _owner = Nothing
                If _promptForm IsNot Nothing Then
                    _promptForm.Dispose()
                    _promptForm = Nothing
                End If
            End If
        End Sub

        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' 	Adds a radio button to the list of available values.
        ''' </summary>
        ''' <param name="caption">The caption to be displayed.</param>
        ''' <param name="translate">
        ''' 	A <c>Boolean</c> value flagging whether the given caption
        '''		should undergo translation before it is displayed.
        ''' </param>
        ''' <param name="userData">The value associated with this radio button.</param>
        ''' <remarks>See also <see cref="AddCaption"/>, <see cref="AddField"/>.</remarks>
        Public Sub AddRadioChoice(ByVal caption As String, ByVal translate As Boolean, _
          ByVal userData As String)
            _promptForm.AddRadioChoice(caption, translate, userData)
        End Sub

        ''' <summary>
        ''' 	Adds a caption to the controls.
        ''' </summary>
        ''' <param name="caption">The caption to be displayed.</param>
        ''' <remarks>See also <see cref="AddCaption"/>, <see cref="AddField"/>.</remarks>
        Public Sub AddCaption(ByVal caption As String)
            _promptForm.AddCaption(caption)
        End Sub

        ''' <summary>
        ''' 	Adds a validatable field to the controls.
        ''' </summary>
        ''' <param name="field">The <see cref="Validation.AnyField">Field</see> to be added.</param>
        ''' <remarks>See also <see cref="AddCaption"/>, <see cref="AddField"/>.</remarks>
        Public Sub AddField(ByVal field As Validation.AnyField)
            _promptForm.AddField(field)
        End Sub

        ''' <summary>
        ''' 	Gets/sets the icon image index for this Prompter instance.
        ''' </summary>
        ''' <value>A value in the <see cref="MenuHandling.ImageIndex"/> enumeration.</value>
        Public Property IconImage() As MenuHandling.ImageIndex
            Get
                ' The set value is not stored. The getter always returns Undefined, and only the
                ' form's icon reflects the value.
                Return MenuHandling.ImageIndex.Undefined
            End Get
            Set(ByVal value As MenuHandling.ImageIndex)
                _promptForm.Icon = MenuHandling.MenuHandler.GetIcon(value)
            End Set
        End Property

        ''' <summary>
        ''' 	Gets/sets the owner of this Prompter instance.
        ''' </summary>
        ''' <value>Any class inheriting from <see cref="Windows.Forms.Form"/>.</value>
        Public Property Owner() As Windows.Forms.Form
            Get
                Return _owner
            End Get
            Set(ByVal value As Windows.Forms.Form)
                ' Read only when the dialog is shown; Nothing shows it without an owner.
                _owner = value
            End Set
        End Property

        ''' <summary>
        ''' 	Gets or sets the selected option amongst radio choices.
        ''' </summary>
        ''' <value><c>String</c> value of the radio key selected.</value>
        ''' <remarks>
        '''     Setting of <see cref="SelectedOption">SelectedOption</see> value
        '''     is skipped if value was not found.  In the default case, when <see cref="SelectedOption">SelectedOption</see> value
        '''     was not found, first choice is selected.
        '''     
        '''     Default <c>String</c> value is <c>Nothing</c>.
        ''' </remarks>
        Public Property SelectedOption() As String
            Get
                Return _promptForm.SelectedOption
            End Get
            Set(ByVal value As String)
                ' Radio choices must be added before this is set, because the lookup runs over the
                ' controls that already exist.
                _promptForm.SelectedOption = value
            End Set
        End Property

        ''' <summary>
        ''' 	Prompts for a single option.
        ''' </summary>
        ''' <returns>
        ''' 	A <c>Value</c> representing a single, valid option, or an empty
        '''		<c>Value</c> where no option was picked.
        ''' </returns>
        ''' <remarks>
        ''' 	Individual options are prepared using the <see cref="AddRadioChoice"/>
        '''     Method.
        ''' </remarks>
        Public Function PromptOption() As String
            Dim dr As DialogResult
            If _owner Is Nothing Then
                dr = _promptForm.ShowDialog()
            Else
                dr = _promptForm.ShowDialog(_owner)
            End If
            ' Any result other than OK gives Nothing, even when a radio choice is checked.
            Return If(dr = Windows.Forms.DialogResult.OK, _promptForm.SelectedOption, Nothing)
        End Function

        ''' <summary>
        ''' 	Prompts for values to validatable Fields.
        ''' </summary>
        ''' <returns>
        ''' 	<c>True</c> if the user accepted the values entered, <c>False</c> otherwise.
        ''' </returns>
        ''' <remarks>
        ''' 	Individual fields are prepared using the <see cref="AddCaption"/>
        '''     and <see cref="AddField"/> Methods.
        ''' </remarks>
        Public Function PromptValues() As Boolean
            Dim dr As DialogResult
            If _owner Is Nothing Then
                dr = _promptForm.ShowDialog()
            Else
                dr = _promptForm.ShowDialog(_owner)
            End If
            ' True only for OK; callers still have to check each field's IsValid.
            Return dr = Windows.Forms.DialogResult.OK
        End Function

    End Class
End Namespace
