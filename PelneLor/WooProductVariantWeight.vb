''' <summary>
''' Pairs a display text with a decimal weight; ToString returns only the text.
''' </summary>
<DebuggerDisplay("{Text}: {Weight}")>
Public Class WooProductVariantWeight

  Public Property Text As String
  Public Property Weight As Decimal

  Public Overrides Function ToString() As String
    Return Text
  End Function

End Class
