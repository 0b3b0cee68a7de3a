Imports System.Data.SqlClient

''' <summary>
''' A barcode of an IXRORIO product (its EAN barcode), as the web orders sync sends it.
''' </summary>
<DebuggerDisplay("{ProductCode}: {Barcode}")>
Public Class LocalBarcode
    Public Property ProductCode As String
    Public Property Barcode As Long

    ''' <summary>
    ''' Both load methods run this one query and share Read. Because NULL and zero barcodes are
    ''' filtered out in SQL, column 1 always holds a number by the time Read converts it.
    ''' </summary>
    Private Const SQL_SELECT As String = "SELECT [fldProductCode], [fldProductEANBarcode] FROM [Product] WHERE [fldProductEANBarcode] IS NOT NULL AND [fldProductEANBarcode] <> 0"

    ''' <summary>
    ''' Returns the barcodes by composite key and grouped by product code.
    ''' </summary>
    Public Shared Function LoadAsDictionary(scIxrorioConnection As SqlConnection, stTransaction As SqlTransaction) As (Dictionary(Of BarcodeCompositeKey, LocalBarcode), Dictionary(Of String, List(Of LocalBarcode)))
        ' The command runs inside stTransaction, which must belong to scIxrorioConnection. The
        ' reader is disposed when the Using ends, so Read has to consume every row before it
        ' returns.
        Using scmBarcodes As New SqlCommand(SQL_SELECT, scIxrorioConnection, stTransaction), drBarcodes = scmBarcodes.ExecuteReader()
            Return Read(drBarcodes)
        End Using
    End Function

    Public Shared Async Function LoadAsDictionaryAsync(scIxrorioConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of (Dictionary(Of BarcodeCompositeKey, LocalBarcode), Dictionary(Of String, List(Of LocalBarcode))))
        Using scmBarcodes As New SqlCommand(SQL_SELECT, scIxrorioConnection, stTransaction), drBarcodes = Await scmBarcodes.ExecuteReaderAsync()
            Return Read(drBarcodes)
        End Using
    End Function

    Private Shared Function Read(drBarcodes As SqlDataReader) As (Dictionary(Of BarcodeCompositeKey, LocalBarcode), Dictionary(Of String, List(Of LocalBarcode)))
        Dim dicByKey As New Dictionary(Of BarcodeCompositeKey, LocalBarcode)
        Dim dicByCode As New Dictionary(Of String, List(Of LocalBarcode))
        While drBarcodes.Read()
            ' Convert.ToInt64 takes whatever numeric type the column holds, such as int, bigint or
            ' decimal.
            Dim lbBarcode As New LocalBarcode With {.ProductCode = drBarcodes.GetString(0), .Barcode = Convert.ToInt64(drBarcodes(1))}
            Dim bckKey As New BarcodeCompositeKey With {.ProductCode = lbBarcode.ProductCode, .Barcode = lbBarcode.Barcode}
            ' A repeated product code and barcode pair keeps only its first row, and
            ' Dictionary.Add would otherwise throw. For example, rows (A,123), (A,123) and (A,456)
            ' give two keyed entries, and the list for A holds 123 and 456 with no duplicate.
            If dicByKey.ContainsKey(bckKey) Then Continue While
            dicByKey.Add(bckKey, lbBarcode)
            ' A list is created the first time a product code is seen, so each list holds at least
            ' one barcode.
            If Not dicByCode.ContainsKey(lbBarcode.ProductCode) Then dicByCode.Add(lbBarcode.ProductCode, New List(Of LocalBarcode))
            dicByCode(lbBarcode.ProductCode).Add(lbBarcode)
        End While
        Return (dicByKey, dicByCode)
    End Function
End Class
