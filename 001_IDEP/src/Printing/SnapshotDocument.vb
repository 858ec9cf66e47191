' Prints a single-page picture of a control. DumpControl copies the control's client area from the
' screen into a bitmap, the caller stores it in Dump, and OnPrintPage scales the image to fit the
' printable bounds and centres it. The document owns the stored image and disposes it when it is
' replaced or when the document is disposed.
Imports EH.Handler
Imports EH

Imports System.Drawing.Printing

Namespace Printing

  Public Class SnapshotDocument : Inherits MyPrintDocument

#Region "Constructors"

    Public Sub New()
      MyBase.New(Nothing)
    End Sub

#End Region

#Region "Disposal"

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      Try
        If disposing Then
          If _dump IsNot Nothing
            _dump.Dispose
            _dump = Nothing
          End If
        End If
      Finally
        MyBase.Dispose(disposing)
      End Try
    End Sub

#End Region

#Region "Properties"

#Region "Dump"

    Public Property Dump() As Image
      Get
        Return _dump
      End Get
      Set(value As Image)
        ' Assigning the same image again keeps it alive; assigning a different one disposes the
        ' old one, so callers must not keep using a replaced image.
        If _dump IsNot Nothing AndAlso _dump IsNot value Then _dump.Dispose
        _dump = value
      End Set
    End Property

    Private _dump As Image

#End Region

#End Region

#Region "Methods"

    Public Shared Function DumpControl(theForm As Control) As Image

      If theForm Is Nothing Then
        Return Nothing
      End If

      Dim formGraphics As Graphics = Nothing
      Dim memoryGraphics As Graphics = Nothing
      Dim image As Bitmap = Nothing

      Try
        ' The control's graphics only supply the resolution for the new bitmap and are disposed in
        ' Finally.
        formGraphics = theForm.CreateGraphics()
        Dim size As Size = theForm.ClientRectangle.Size

        image = New Bitmap(size.Width, size.Height, formGraphics)
        memoryGraphics = Graphics.FromImage(image)

        ' The control is repainted first because pixels are copied from the screen at its
        ' position, so whatever is shown there ends up in the image.
        theForm.Refresh()
        Dim ulp As Point = theForm.PointToScreen(Point.Empty)
        memoryGraphics.CopyFromScreen(ulp, Point.Empty, size)
        Return image
      Catch fail As Exception
        If memoryGraphics IsNot Nothing Then
          memoryGraphics.Dispose
          memoryGraphics = Nothing
        End If
        ' On failure the half-built bitmap is disposed and Nothing is returned; on success the
        ' caller owns the bitmap.
        If image IsNot Nothing Then image.Dispose
        Report(fail)
        If IsCritical(fail) Then Throw New AppException(fail)
        Return Nothing

      Finally
        If formGraphics IsNot Nothing Then
          formGraphics.Dispose
          formGraphics = Nothing
        End If
        If memoryGraphics IsNot Nothing Then
          memoryGraphics.Dispose
          memoryGraphics = Nothing
        End If
      End Try
    End Function

#End Region

#Region "Overrides"

    Protected Overrides Sub OnBeginPrint(ByVal e As PrintEventArgs)
      MyBase.OnBeginPrint(e)
    End Sub

    Protected Overrides Sub OnEndPrint(ByVal e As PrintEventArgs)
      MyBase.OnEndPrint(e)
    End Sub

    Protected Overrides Sub OnPrintPage(ByVal e As PrintPageEventArgs)
      MyBase.OnPrintPage(e)
      ' A snapshot never spans more than one page.
      e.HasMorePages = False
      If _dump IsNot Nothing Then
        Try
          Dim imageWidth As Integer = _dump.Width
          Dim imageHeight As Integer = _dump.Height
          Dim xFactor As Double = Bounds.Width / imageWidth
          If xFactor < 1 Then xFactor /= 1
          Dim yFactor As Double = Bounds.Height / imageHeight
          If yFactor < 1 Then yFactor /= 1
          ' The smaller ratio keeps the aspect, and it can enlarge as well as shrink. Bounds of
          ' 800 by 1000 and an image of 400 by 300 give ratios 2 and 3.33, so the image prints at
          ' 800 by 600 with offsets 0 and 200.
          Dim factor As Double = Math.Min(xFactor, yFactor)
          imageWidth = Convert.ToInt32(factor * imageWidth)
          imageHeight = Convert.ToInt32(factor * imageHeight)
          Dim offsetX As Integer = (Bounds.Width - imageWidth) \ 2
          Dim offsetY As Integer = (Bounds.Height - imageHeight) \ 2
          e.Graphics.DrawImage(_dump, offsetX, offsetY, imageWidth, imageHeight)
        Catch fail As Exception
          Report(fail)
          If IsCritical(fail) Then Throw New AppException(fail)
        End Try
      End If
    End Sub

#End Region

  End Class

End Namespace
