Option Explicit On

Namespace Gui

  Public NotInheritable Class Utility

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Width in pixels of the widest description in the cache, measured with the given graphics
    ''' and font. No cache or no graphics gives 0.
    ''' </summary>
    Public Shared Function CacheWidth(ByVal cache As Caching.Cache, ByVal g As Graphics, ByVal font As Font) As Integer
      If cache Is Nothing OrElse g Is Nothing Then Return 0
      Dim maxWidth As Integer = 0
      For Each item As Caching.CacheItem In cache
        maxWidth = Math.Max(maxWidth, g.MeasureString(item.Description, font).ToSize().Width)
      Next
      Return maxWidth
    End Function

  End Class

End Namespace
