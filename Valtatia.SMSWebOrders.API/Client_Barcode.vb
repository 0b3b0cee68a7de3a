''' <summary>
''' Pairs a product ID with its barcode, held as a Long number.
''' </summary>
Public Class Client_Barcode

    Public Property ProductID As Integer
    Public Property ProductBarcode As Long

End Class
