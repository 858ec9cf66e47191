Namespace IDEP.Actors


	''' <summary>
	''' Lists the PsiGoodsCodes table through the Psi context connection. The edit, import, export
	''' and delete menu items appear only when the list is editable.
	''' </summary>
	Public Class GoodsCodeListActor
		Inherits ActorX.ListActor

		Private Const _TABLENAME As String = "PsiGoodsCodes"
		Private Const _ORDERFIELD As String = "PsiGoodsCode"


		Public Const IdBase As String = "PsiGoodsCodes"

		Private _psiContext As Context.PsiContext


		''' -----------------------------------------------------------------------------
		''' <summary>
		''' an actor for altering the list of goodscodes
		''' </summary>
		''' 
		''' <param name="editable">
		''' when <see cref="False"/> the list is viewonly
		''' </param>
		''' 
		''' <history>
		''' 	12/01/2006	Created TIR 844
		''' </history>
		''' -----------------------------------------------------------------------------
		Public Sub New(ByVal editable As Boolean)

			MyBase.New(IdBase, "Psi", editable)

			_psiContext = Context.PsiContext.Current

			'set the fieldname used when "prompting" for a choice
			PromptFieldName = _ORDERFIELD
			IconImage = MenuHandling.ImageIndex.GoodsCodes
		End Sub

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' clean-up managed resources
		''' </summary>
		''' 
		'''<param name="disposing">
		''' <see cref="False"/> when called via the destructor  
		''' </param>
		'''-----------------------------------------------------------------------------
		Protected Overrides Sub Dispose(ByVal disposing As Boolean)

			_psiContext = Nothing
			MyBase.Dispose(disposing)
		End Sub


		Protected Overrides Function ConfigureDataSource() As String
			Connection = _psiContext.Connection
			' Table and field names are constants, so the query holds no user input. Rows are
			' sorted by the same field that is used for prompting.
			Return String.Format(Globalization.CultureInfo.InvariantCulture, "SELECT * FROM {0} ORDER BY {1}", _
			  _TABLENAME, _ORDERFIELD)
		End Function

		Protected Overrides Function CreateColumnStyles() As Gui.Grid.ColumnStyles

			Dim result As New Gui.Grid.ColumnStyles(_TABLENAME)
			result.CenterColumns = "|CN8Code|AdditionalCode|"

			With result
				.Add(_ORDERFIELD, Gui.Grid.ColumnType.Text)
				.Add("CN8Code", Gui.Grid.ColumnType.Text)

				' The AdditionalCode column is added only when the latest year marks it as
				' applicable in thresholds. Otherwise the grid has no such column.
				If Context.OverallContext.LatestYearInfo.ApplicableInThresholds("AdditionalCode") Then
					.Add("AdditionalCode", Gui.Grid.ColumnType.Text)
				End If
				.AddL("GoodsDescription", AddressOf Formatters.LookupGoodsCodeDescription)
				.Add("IsValid", Gui.Grid.ColumnType.YesNo)
				.Add("NeedsValidation", Gui.Grid.ColumnType.YesNo)
				.Add("FactorName", Gui.Grid.ColumnType.Text)
			End With

			With New Settings.Preferences

				' Colouring is applied only when the user preference is switched on.
				If .UseColoring Then _
				  result.ColorCondition(0, False, Drawing.Color.Red)

			End With

			Return result
		End Function

		Protected Overrides Sub OnUpdate(ByVal state As ViewX.UpdateState)

			Select Case state
				Case ViewX.UpdateState.Title
					'view title is based on the class-name
					View.Text = Localisation.ResourceManager.GetCaption(Name, "Title")

			End Select
		End Sub

		''' <summary>
		''' create the list-specific menuitems
		''' </summary>
		''' 
		''' <remarks>
		''' When these are fired the corresponding event-handlers in <b>ListActor_</b> 
		''' are invoked
		''' </remarks>
		Protected Overrides Sub OnInitialise()

			With Menu
				If EditAllowed Then
					.Add("Add", AddressOf Add, MenuHandling.ImageIndex.Add)
					.Add("Modify", AddressOf Edit, MenuHandling.ImageIndex.Modify)
				End If
				.Add("Consult", AddressOf Consult, MenuHandling.ImageIndex.Consult)
				If EditAllowed Then
					.Separator()
					.Add("Import", AddressOf DoImport, _
					  MenuHandling.ImageIndex.Import, Shortcut.F9)
					.Add("Export", AddressOf DoExport, _
					 MenuHandling.ImageIndex.Export)

				End If
				If EditAllowed Then
					.Separator()
					.Add("Delete", AddressOf DeleteFromList, MenuHandling.ImageIndex.Delete)
				End If
				.Separator()
				.Add("Print", AddressOf PrintList, MenuHandling.ImageIndex.Print, _
				 Shortcut.F2)
				.Add("Refresh", AddressOf RefreshList, MenuHandling.ImageIndex.Refresh, _
				 Shortcut.F12)

			End With
		End Sub

		Public Overrides Function Save() As Boolean

			Dim result As Boolean = MyBase.Save()

			' Caches are refreshed after every save, even when the base save fails. The base
			' result is returned unchanged.
			Context.PsiContext.RefreshCaches()

			Return result
		End Function


		''' <summary>
		''' </summary>
		''' <param name="showMode"></param>
		''' <returns>
		''' <see cref="True"/> if the details were shown successfully
		''' </returns>
		''' <remarks>
		''' <para>
		''' if the details do not exist, they are created for the chosen item and given 
		''' the same <paramref name="showMode"/>.
		''' </para>
		''' <para>
		''' if successfull, the detailsview is shown 
		''' </para>
		''' </remarks>
		''' 
		''' <history>
		'''     6/03/01    Created
		''' </history>
		Protected Overloads Overrides Function ShowDetails(
		ByVal showMode As ActorX.Mode) As Boolean

			Dim sel As Gui.Grid.Selection = Nothing
			Dim id As String = Nothing

			' In Add mode no row is needed and id stays Nothing. Every other mode needs exactly
			' one selected row, or nothing is shown.
			If showMode <> ActorX.Mode.Add Then

				sel = Me.GetSelection(Gui.Grid.SelectionKind.SingleRow)

				If sel Is Nothing Then Return False

				' The details key is built from row fields 1 and 0, so both fields identify the
				' item.
				id = Rows.Utility.GetFields(sel.Row, 1, 0)

			End If
			Dim actorId As String = ComputeId(showMode, "GoodsCodeDetails", id)

			'set focus to form if already present
			If ViewX.Manager.FormExists(actorId) Then Return True


			Dim goodsCodeActor As GoodsCodeActor = New GoodsCodeActor(_psiContext)

			' If spawning fails, no view takes ownership of the new actor, so it is disposed here.
			If Not SpawnActor(goodsCodeActor, showMode, actorId, sel) Then
				goodsCodeActor.Dispose()
				goodsCodeActor = Nothing

				Return False
			End If


			With New Views.GoodsCodeDetails(goodsCodeActor, Me)
				.Show()

				Return True
			End With
		End Function

		Public Function DoImport(ByVal sender As Object) As Boolean

			Dim psiGoodsCodeRecord As New FieldSets.GoodsCodeRecord(_psiContext)

			' The method returns True whatever the import manager does.
			Import.Manager.ListActorImport(Me, CacheObjects.ImportType.PsiGoodsCode, _
			  psiGoodsCodeRecord)

			Return True
		End Function

		Private Function DoExport(ByVal sender As Object) As Boolean

			Return Output.Utility.ExportGrid(ListView.Grid, _TABLENAME)
		End Function
	End Class
End Namespace
