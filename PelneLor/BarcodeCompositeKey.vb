''' <summary>
''' Value-equality key pairing a product code with a barcode for hash-based collections. Both Equals
''' overloads match on both properties, and VB string comparison treats a Nothing code like an empty
''' one, which GetHashCode mirrors by hashing Nothing as String.Empty.
''' </summary>
Public Class BarcodeCompositeKey
    Implements IEquatable(Of BarcodeCompositeKey)

    Public Property ProductCode As String
    Public Property Barcode As Long

    Public Overloads Function Equals(ByVal other As BarcodeCompositeKey) As Boolean Implements IEquatable(Of BarcodeCompositeKey).Equals
        Return Not other Is Nothing AndAlso other.ProductCode = Me.ProductCode AndAlso other.Barcode = Me.Barcode
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim other As BarcodeCompositeKey = TryCast(obj, BarcodeCompositeKey)
        Return Not other Is Nothing AndAlso other.ProductCode = Me.ProductCode AndAlso other.Barcode = Me.Barcode
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return If(Me.ProductCode, String.Empty).GetHashCode() And Me.Barcode.GetHashCode()
    End Function
End Class
