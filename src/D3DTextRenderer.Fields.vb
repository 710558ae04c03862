Partial Friend NotInheritable Class D3DTextRenderer
  ''' <summary>
  ''' The window the text is drawn for, and the GDI font the glyphs are made from.
  ''' </summary>
  Dim OwnerForm As Form
  Dim GdiFont As Font
  ''' <summary>
  ''' The size of the text measured last, and of the text drawn last.
  ''' </summary>
  Dim LastMeasuredBounds As Rectangle
  Dim LastDrawnBounds As Rectangle

  ''' <summary>
  ''' A measured size (a) of a text (b), kept in LastGlyphSizeList.
  ''' </summary>
  Private Structure MeasuredText
    Dim TextExtent As Rectangle
    Dim SourceText As String
  End Structure
End Class
