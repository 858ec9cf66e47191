' Builds a modal prompt whose contents are added one at a time: captions, validated entry fields
' and radio choices all go into PanelContents. A shared tab counter gives fields and radio choices
' their tab order in the order they were added. A radio choice stores its user data in its Name,
' and SelectedOption reads and writes the choice by scanning the panel for that Name. Prompter
' wraps this form and shows it with ShowDialog.
Imports VX = ViewX.ManagedForm


Namespace IDEP.Prompting.Views
    Partial Public Class PromptView
        Inherits VX

#Region "Fields and Properties"
        Private _tabIndex As Integer
        Private _caption As String
#End Region

        Public Sub New()
            MyBase.New()
            InitializeComponent()
        End Sub

        ''' <summary>
        ''' A Nothing context name leaves the default context. The caption is only applied at Load,
        ''' and only when it is not Nothing.
        ''' </summary>
        Public Sub New(ByVal caption As String, ByVal contextName As String)
            Me.New()
            If Not contextName Is Nothing Then
                Me.AssignContextName(contextName)
            End If
            _caption = caption
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        End Sub

        ''' <summary>
        ''' The label and radio choices both carry the "@" tag.
        ''' </summary>
        Public Sub AddCaption(ByVal caption As String)
            Dim lbl As New Windows.Forms.Label()
            lbl.Location = New System.Drawing.Point(0, 0)
            lbl.Name = "Label"
            lbl.Text = caption

            lbl.Tag = "@"
            lbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            lbl.AutoSize = True
            lbl.TabStop = False
            With Me.PanelContents
                .SuspendLayout()
                .Controls.Add(lbl)
            End With
        End Sub

        ''' <summary>
        ''' The field's type picks the entry control. A Nothing field or a type other than text,
        ''' number or enum is ignored without adding anything. Connecting must come before Evaluate
        ''' so the field validates the control's values, and UpdateDisplay comes last so it shows
        ''' the state that results.
        ''' </summary>
        Public Sub AddField(ByVal field As Validation.AnyField)
            If field Is Nothing Then
                Exit Sub
            End If
            Dim entry As EntryControls.AnyEntry = Nothing
            If TypeOf field Is Validation.TextField Then
                entry = New EntryControls.TextEntry()
            ElseIf TypeOf field Is Validation.NumberField Then
                entry = New EntryControls.NumberEntry()
            ElseIf TypeOf field Is Validation.EnumField Then
                entry = New EntryControls.EnumEntry()
            End If
            If entry Is Nothing Then
                Exit Sub
            End If

            entry.CaptionWidth = 150
            entry.Location = New System.Drawing.Point(0, 0)
            entry.Name = field.Name
            entry.Size = New System.Drawing.Size(300, 24)
            entry.Text = field.Name
            entry.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            entry.TabIndex = _tabIndex
            _tabIndex += 1

            With Me.PanelContents
                .SuspendLayout()
                .Controls.Add(entry)
            End With

            'Connect the Control to the Field - this establishes mutual communication
            Validation.Utility.ConnectControl(field, entry)

            'Force the Field to validate the values of the Control - if necessary
            field.Evaluate()

            'Force the Control to update it's display as Fields often change state
            entry.UpdateDisplay()
        End Sub

        ''' <summary>
        ''' The width is the measured text plus 50 pixels. The height is one less than the layout's
        ''' field spacing. userData becomes the control's Name, which is what SelectedOption returns
        ''' and matches, so keys such as "A:\" must be distinct.
        ''' </summary>
        Public Sub AddRadioChoice(ByVal caption As String, ByVal translate As Boolean, _
          ByVal userData As String)
            Dim choice As System.Windows.Forms.RadioButton = New Gui.Controls.FlatRadioButton()
            Dim g As System.Drawing.Graphics = choice.CreateGraphics()
            With choice
                .Location = New System.Drawing.Point(0, 0)
                If translate Then
                    .Text = Localisation.ResourceManager.GetCaptionUI(caption, Me.ContextName)
                Else
                    .Text = caption
                End If
                .Size = g.MeasureString(.Text, choice.Font).ToSize()
                .Width += 50
                .Height = Gui.LayoutManager.FieldSpacing - 1
                .Name = userData
                .Tag = "@"
                .TabIndex = _tabIndex
                _tabIndex += 1
            End With
            With Me.PanelContents
                .SuspendLayout()
                .Controls.Add(choice)
            End With
            g.Dispose()
        End Sub

        ''' <summary>
        ''' Only radio buttons react: they are checked and focused. Other controls are ignored.
        ''' </summary>
        Private Shared Sub ActivateControl(ByVal control As Windows.Forms.Control, ByVal value As String)
            If TypeOf control Is Windows.Forms.RadioButton Then
                DirectCast(control, System.Windows.Forms.RadioButton).Checked = True
                control.Focus()
            End If
        End Sub

        Private Shared Function ValueOfControl(ByVal control As Windows.Forms.Control) As String
            If TypeOf control Is Windows.Forms.RadioButton Then
                Return control.Name
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' The getter returns the Name of the first checked radio button, or Nothing. In the
        ''' setter, Nothing activates the first panel control, which has no effect if that control
        ''' is a caption label. A value matching no radio Name leaves the current choice unchanged.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public Property SelectedOption() As String
            Get
                For Each c As System.Windows.Forms.Control In Me.PanelContents.Controls
                    If TypeOf c Is Windows.Forms.RadioButton AndAlso _
                      DirectCast(c, Windows.Forms.RadioButton).Checked Then
                        Return ValueOfControl(c)
                    End If
                Next
                Return Nothing
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then
                    ActivateControl(Me.PanelContents.Controls.Item(0), Nothing)
                    Exit Property
                End If
                For Each c As System.Windows.Forms.Control In Me.PanelContents.Controls
                    If ValueOfControl(c) = value Then
                        ActivateControl(c, value)
                        Exit For
                    End If
                Next
            End Set
        End Property

        Protected Overrides Sub OnUpdateView()
            Me.ShrinkToFit(False)
        End Sub

        Private Sub PromptView_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            If Not _caption Is Nothing Then
                Me.Text = _caption
            End If
            ' Focuses the first tab-stop control inside the panel, searching nested controls and
            ' wrapping around.
            Me.SelectNextControl(Me.PanelContents, True, True, True, True)
        End Sub

    End Class
End Namespace
