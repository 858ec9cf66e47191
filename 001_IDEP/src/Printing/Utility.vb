Imports System.Drawing.Printing

Namespace Printing

    ''' <summary>
    ''' Printer choice and the printable area of a page.
    ''' </summary>
    Public NotInheritable Class Utility

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The preferred printer when it is installed, else the default printer, else the first
        ''' one; Nothing when there is no printer.
        ''' </summary>
        Public Shared Function GetPrinter(ByVal preferred As String) As String
            Try
                Dim installed As PrinterSettings.StringCollection = PrinterSettings.InstalledPrinters
                If installed.Count = 0 Then Return Nothing
                If preferred IsNot Nothing AndAlso preferred.Length > 0 Then
                    For Each name As String In installed
                        If String.Compare(name, preferred, True, Globalization.CultureInfo.InvariantCulture) = 0 Then Return name
                    Next
                End If
                Dim settings As New PrinterSettings
                If settings.IsValid AndAlso settings.PrinterName IsNot Nothing AndAlso settings.PrinterName.Length > 0 Then
                    Return settings.PrinterName
                End If
                Return installed(0)
            Catch ex As Exception
                EH.Handler.Log(ex, preferred)
                If EH.Handler.IsCritical(ex) Then Throw
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The printable part of the page, in the units of the graphics (hundredths of an inch
        ''' when printing), starting at its top left corner. Mono's printing graphics have an
        ''' empty clip: then it is the page given (the page bounds of the print event).
        ''' </summary>
        Public Shared Function GetHardMargins(ByVal g As Graphics, Optional ByVal page As Rectangle = Nothing) As RectangleF
            Dim area As RectangleF = g.VisibleClipBounds
            If area.Width <= 0 OrElse area.Height <= 0 Then area = page
            Return New RectangleF(0, 0, area.Width, area.Height)
        End Function

        ''' <summary>
        ''' The size of the printable part of the page.
        ''' </summary>
        Public Shared Function GetHardPageSize(ByVal g As Graphics, Optional ByVal page As Rectangle = Nothing) As Size
            Dim area As RectangleF = GetHardMargins(g, page)
            Return New Size(CInt(Math.Floor(area.Width)), CInt(Math.Floor(area.Height)))
        End Function

    End Class

End Namespace
