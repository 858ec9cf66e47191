' Detail actor for one goods code. The constructor wraps a GoodsCodeRecord for the given PSI
' context as the subject, and FieldSet exposes it typed. Dispose releases the record on explicit
' disposal, and the initial update sets the window title to the default text plus the current
' row's prompt field value.
Imports Actor = ActorX.ActorBase
Imports FieldSets = IDEP.FieldSets

Namespace IDEP.Actors
Public Class GoodsCodeActor
    Inherits Actor
    Public Const IdBase As String = "GoodsCodeDetails"

    Public Sub New(ByVal psiContext As Context.PsiContext)
        MyBase.New(IdBase)
        subject = New FieldSets.GoodsCodeRecord(psiContext)
        IconImage = MenuHandling.ImageIndex.GoodsCodes
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Free unmanaged resources
            If disposing Then
                ' Setting subject to Nothing after disposal makes FieldSet return Nothing rather
                ' than a disposed record.
                subject.Dispose()
                subject = Nothing
            End If
        Finally
            ' Call on Base Class
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Public ReadOnly Property FieldSet() As FieldSets.GoodsCodeRecord
        Get
            Return CType(Subject, FieldSets.GoodsCodeRecord)
        End Get
    End Property
    Protected Overrides Sub OnInitialise()
        ' Nothing yet
    End Sub

    Protected Overrides Sub OnUpdate(ByVal state As ViewX.UpdateState)
        Select Case state
            Case ViewX.UpdateState.Initial
                View.Text = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                    "{0} {1}", View.DefaultText, Rows.Utility.GetString(DataRow, PromptFieldName))
        End Select
    End Sub
End Class
End Namespace
