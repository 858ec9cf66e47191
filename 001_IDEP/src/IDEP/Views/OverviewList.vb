' A list form that shows overview rows filtered by the current mode of its OverviewListActor, and
' lets the user run that mode's action. The constructor casts the actor and sets up the action
' button from the mode. The Load handler then removes or reorders filter controls, binds the
' period pickers and lays out the top group. The checkbox handlers copy each filter state into the
' actor, and the button dispatches to the actor's Archive or DeleteHeaders.
Imports System.Globalization
Imports Gui
Imports IDEP.Context


Namespace IDEP.Views

	Partial Public Class OverviewList : Inherits ViewX.ListForm

		Private myActor As Actors.OverviewListActor

		'----- configure form as data entry form
		Public Sub New()

			' This call is required by the Windows Form Designer.
			InitializeComponent()

			' Add any initialization after the InitializeComponent() call.

		End Sub

		Public Sub New(ByVal actor As ActorX.ListActor, ByVal viewForm As System.Windows.Forms.Form)
			MyBase.New(actor, viewForm)

			Me.InitializeComponent()
			Me.RestoreMode = ViewX.RestoreKind.SizeAndLocation
			' The cast throws InvalidCastException unless the actor passed in is an
			' OverviewListActor, since every handler below uses myActor.
			Me.myActor = CType(actor, Actors.OverviewListActor)
			Me.GroupTop.Visible = True
			Me.btnAction.Visible = True
			' Only DeleteHeaders and Archive modes show the action button, which btnAction_Click
			' relies on.
			If myActor.CurrentViewMode = Actors.OverviewListActor.OverviewMode.DeleteHeaders Then
				btnAction.Text = "DeleteHeaders"
			ElseIf myActor.CurrentViewMode = Actors.OverviewListActor.OverviewMode.Archive Then
				btnAction.Text = "Archive"
			Else
				btnAction.Visible = False
			End If

		End Sub

		''' <summary>
		''' Gives callers the action button's enabled state without handing them the button itself.
		''' </summary>
		Public Property ActionEnabled() As Boolean
			Get
				Return btnAction.Enabled
			End Get
			Set(Value As Boolean)
				btnAction.Enabled = Value
			End Set
		End Property

		Public Property Count() As Integer
			Get
				' Reads the count back by parsing the label text with the invariant culture, so
				' "12" gives 12; text that is not an integer makes Convert throw a
				' FormatException.
				Return Convert.ToInt32(Me.lblHeaderCount.TextValue, CultureInfo.InvariantCulture)
			End Get
			Set(Value As Integer)
				Me.lblHeaderCount.TextValue = Value.ToString(CultureInfo.InvariantCulture)
			End Set
		End Property

		Private Sub Overview_Load(sender As Object, e As System.EventArgs) Handles Me.Load

			' adjust view to company static vars
			Me.chkAllPsis.Visible = (OverallContext.CcDeclarants.Count > 1)

			' perform shrink
			Me.btnAction.ShrinkToFit()

			lblHeaderCount.Visible = True

			Select Case Me.myActor.CurrentViewMode
				Case Actors.OverviewListActor.OverviewMode.Returns
					' Fixes the child order of the filter controls inside GroupTop before the
					' layout calls run.
					Me.GroupTop.Controls.SetChildIndex(pckFromPeriod, 0)
					Me.GroupTop.Controls.SetChildIndex(pckToPeriod, 1)
					Me.GroupTop.Controls.SetChildIndex(chkAllPsis, 2)
					Me.GroupTop.Controls.SetChildIndex(chkReturnsApproved, 3)
					Me.GroupTop.Controls.SetChildIndex(chkReturnsSent, 4)
					Me.GroupTop.Controls.SetChildIndex(chkReturnsArchived, 5)
					Me.GroupTop.Controls.SetChildIndex(chkReturnsCorrect, 6)
					Me.GroupTop.Controls.SetChildIndex(chkReturnsError, 7)
					' Setting Checked raises the CheckedChanged handler when the value changes, so
					' the actor's ReturnsApproved also becomes True.
					Me.chkReturnsApproved.Checked = True
				Case Actors.OverviewListActor.OverviewMode.Archive, Actors.OverviewListActor.OverviewMode.DeleteHeaders
					' The return-status filters are taken out of their parent, so the later layout
					' and shrink steps leave no space for them.
					Me.chkReturnsApproved.Parent.Controls.Remove(chkReturnsApproved)
					Me.chkReturnsSent.Parent.Controls.Remove(chkReturnsSent)
					Me.chkReturnsArchived.Parent.Controls.Remove(chkReturnsArchived)
					Me.chkReturnsCorrect.Parent.Controls.Remove(chkReturnsCorrect)
					Me.chkReturnsError.Parent.Controls.Remove(chkReturnsError)
					Me.chkAllPsis.Visible = True
			End Select
			Validation.Utility.ConnectControl(Me.myActor.FromPeriod, Me.pckFromPeriod)
			Validation.Utility.ConnectControl(Me.myActor.ToPeriod, Me.pckToPeriod)
			LayoutManager.AlignCaptions(Me.GroupTop)
			LayoutManager.LayoutContainer(GroupTop)
			' The label is placed after LayoutContainer so it uses chkAllPsis's final position:
			' with Left 10 and Width 80, it sits at 90 plus HorizontalSpacing on the same row.
			Me.lblHeaderCount.Top = Me.chkAllPsis.Top
			Me.lblHeaderCount.Left = Me.chkAllPsis.Left + Me.chkAllPsis.Width + LayoutManager.HorizontalSpacing
			LayoutManager.ShrinkToFit(GroupTop)
		End Sub

		Private Sub chkAllPsis_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkAllPsis.CheckedChanged

			myActor.AllPsis = chkAllPsis.Checked

		End Sub

		Private Sub chkReturnsApproved_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkReturnsApproved.CheckedChanged

			Me.myActor.ReturnsApproved = Me.chkReturnsApproved.Checked

		End Sub

		Private Sub chkReturnsSent_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkReturnsSent.CheckedChanged

			Me.myActor.ReturnsSent = Me.chkReturnsSent.Checked

		End Sub

		Private Sub chkReturnsArchived_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkReturnsArchived.CheckedChanged

			Me.myActor.ReturnsArchived = Me.chkReturnsArchived.Checked

		End Sub

		Private Sub chkReturnsCorrect_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkReturnsCorrect.CheckedChanged

			Me.myActor.ReturnsCorrect = Me.chkReturnsCorrect.Checked
			' Correct and Error exclude each other: unchecking the other box runs its handler,
			' which sets the actor flag to False. The loop ends there because that handler acts
			' only when its box becomes checked.
			If chkReturnsCorrect.Checked Then
				Me.chkReturnsError.Checked = False
			End If
		End Sub

		Private Sub chkReturnsError_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkReturnsError.CheckedChanged

			Me.myActor.ReturnsError = Me.chkReturnsError.Checked
			If chkReturnsError.Checked Then
				Me.chkReturnsCorrect.Checked = False
			End If

		End Sub

		Private Sub btnAction_Click(sender As Object, e As System.EventArgs) Handles btnAction.Click

			If myActor.CurrentViewMode = Actors.OverviewListActor.OverviewMode.Archive Then
				' Reached only in Archive or DeleteHeaders mode, since the button is hidden
				' otherwise.
				myActor.Archive(Nothing)
			Else
				myActor.DeleteHeaders(Nothing)
			End If
		End Sub

	End Class
End Namespace
