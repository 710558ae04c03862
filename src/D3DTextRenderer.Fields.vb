Partial Friend NotInheritable Class D3DTextRenderer
  ''' <summary>
  ''' The window the text is drawn for, and the GDI font the glyphs are made from.
  ''' </summary>
  Dim o As Form
  Dim c As Font
  ''' <summary>
  ''' The size of the text measured last, and of the text drawn last.
  ''' </summary>
  Dim axh As Rectangle
  Dim axj As Rectangle

  ''' <summary>
  ''' A measured size (a) of a text (b), kept in LastGlyphSizeList.
  ''' </summary>
  Private Structure sw
    Dim a As Rectangle
    Dim b As String
  End Structure
End Class
