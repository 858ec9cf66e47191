' Builds a printer for the rows of a DataView laid out like a grid. The constructor turns each
' TextColumn style into a print column with a width and an alignment. GridGetData later feeds the
' document one row of printed values per call. Widths are computed as negative numbers from each
' column's PrintWidth, scaled up more when MyPrintDocument.SafePrinting is set, and capped by a
' minimum that grows in landscape. For the PsiGoodsCodes table, the GoodsDescription column
' instead gets whatever page width the other columns leave.
Imports EH.Handler
Imports EH

Imports Gui
Imports Gui.Grid
Imports System.Windows.Forms
Imports System.Data

Namespace Printing

  Public Class DataGridPrinter : Inherits MyPrinter

#Region "Constructors"

    Public Sub New(theView As DataView, styles As GridColumnStylesCollection, parent As IWin32Window)
      MyBase.New(New MyPrintDocument(Nothing), parent)
      If theView Is Nothing OrElse styles Is Nothing Then Return
      Try
        _view = theView
        _styles = styles

        ' The factor is 1.45 under SafePrinting and 1.1 otherwise; it scales every column and the
        ' gap sum below by the same ratio.
        Dim multiplicator As Single
        If MyPrintDocument.SafePrinting
          multiplicator = 1.45
        Else
          multiplicator = 1.1
        End If

        ' No multiplication applies for the descriptive field if last
        Dim gap As Single
        ' Sums the scaled width plus 20 of every column other than GoodsDescription; a non-zero
        ' gap later tells the loop that GoodsDescription must fill the rest of the page.
        If theView.Table.TableName = "PsiGoodsCodes" Then
          For Each style As TextColumn In _styles
            Dim textColumn As TextColumn = CType(style, TextColumn)
            textColumn.PrepareForPrinting()
            If "GoodsDescription".Equals(textColumn.MappingName) Then Continue For
            gap += (textColumn.PrintWidth + 20) * multiplicator
          Next
        End If

        For Each style As TextColumn In _styles
          Dim textColumn As TextColumn = CType(style, TextColumn)
          textColumn.PrepareForPrinting()
          Dim optimum As Single = -textColumn.PrintWidth * multiplicator
          Dim minimum As Integer
          If MyPrintDocument.SafePrinting
            minimum = -420
          Else
            minimum = -500
          End If
          ' Landscape scales the cap by 297/210 in integer arithmetic: -500 becomes -707 and -420
          ' becomes -594.
          If Landscape Then minimum = minimum * 297 \ 210
          ' Widths are negative, so this limits their magnitude: with SafePrinting off, a
          ' PrintWidth of 300 gives -330 and is kept, while 600 gives -660 and is cut to -500.
          If optimum < minimum Then optimum = minimum
          Dim width As Integer = Convert.ToInt32(optimum, Globalization.CultureInfo.InvariantCulture)
          ' A column whose width rounds to zero still gets -20.
          If width = 0 Then width = -20
          If gap <> 0 AndAlso "GoodsDescription".Equals(textColumn.MappingName)
            Dim bounds As Rectangle = Me.PrinterBounds
            If bounds.Width <> 0
              ' Example: page bounds 800 wide and a gap of 500 give GoodsDescription -300. An
              ' empty bounds rectangle, as PrinterBounds returns after a failure, keeps the
              ' computed width.
              width = -(bounds.Width - Convert.ToInt32(gap, Globalization.CultureInfo.InvariantCulture))
            End If
          End If
          Dim alignment As Positioning
          Select Case textColumn.RealAlignment
            Case HorizontalAlignment.Center
              alignment = Positioning.Middle
            Case HorizontalAlignment.Left
              alignment = Positioning.Left
            Case HorizontalAlignment.Right
              alignment = Positioning.Right
          End Select
          AddDataField(textColumn.HeaderText, width, alignment)
        Next
        ' The document calls this delegate with increasing record indexes until it returns False.
        GetData = AddressOf GridGetData
      Catch fail As Exception
        Report(fail)
        ' Non-critical failures are only reported, so the printer keeps whatever columns were
        ' added so far.
        If IsCritical(fail) Then Throw New AppException(fail)
      End Try
    End Sub
#End Region

#Region "Private"

    ''' <summary>
    ''' Adds one value per column style, in the same order the constructor added the columns.
    ''' Returns False once the index passes the end of the view, or when the constructor returned
    ''' early, so the document stops asking for rows.
    ''' </summary>
    Private Function GridGetData(document As MyPrintDocument, recordIndex As Integer) As Boolean
      If _view Is Nothing OrElse _styles Is Nothing Then Return False
      If recordIndex >= _view.Count Then Return False
      For Each style As TextColumn In _styles
        document.AddData(style.GetPrintValueAtRow(recordIndex))
      Next
      Return True
    End Function

    Private _view As DataView
    Private _styles As GridColumnStylesCollection

#End Region

  End Class

End Namespace
