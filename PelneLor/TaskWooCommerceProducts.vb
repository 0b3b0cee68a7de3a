' Keeps a WooCommerce product catalogue in line with local data, as one part of a task class
' derived from clsTaskBase. DataToXml and LoadAndResizeImage are standalone helpers: the first
' dumps an object's public properties to XML, and the second reads an image file and scales it
' down to fit size limits. ProcessProductsForDeleteAsync deletes remote items in three passes. It
' compares remote products keyed by PLU with local products grouped by a parent key. Each failed
' delete is logged and skipped, and every successful call adds to the returned count.
Imports System.IO
Imports Valtatia.Data
Imports Valtatia.WooCommerce
Imports Newtonsoft.Json

Partial Public Class TaskWooCommerceProducts
    Inherits clsTaskBase

    Private Function DataToXml(objModel As Object, strName As String) As XElement
        Dim xnRoot As New XElement(strName)
        ' Only public instance properties are read, and each becomes one child element named after
        ' the property.
        Dim pis As Reflection.PropertyInfo() = objModel.GetType.GetProperties(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
        For Each pi As Reflection.PropertyInfo In pis
            ' Indexed properties are skipped because GetValue without index arguments would throw
            ' on them.
            If pi.GetIndexParameters().Length = 0 Then
                xnRoot.Add(New XElement(pi.Name, pi.GetValue(objModel)))
            End If
        Next pi
        Return xnRoot
    End Function

    ''' <summary>
    ''' The image is only ever shrunk, never enlarged, and its aspect ratio is kept. For example, a
    ''' 2000x1000 image with limits of 800x800 gives a width ratio of 0.4 and a height ratio of 0.8.
    ''' The smaller ratio, 0.4, wins, so the result is 800x400.
    ''' </summary>
    Private Shared Function LoadAndResizeImage(strFilePath As String, intMaxWidth As Integer, intMaxHeight As Integer) As Byte()
        Dim optScale As Single = 1.0F

        Using imgOriginal As Bitmap = Image.FromFile(strFilePath)
            If imgOriginal.Width > intMaxWidth Then
                optScale = CSng(Math.Min(optScale, intMaxWidth / imgOriginal.Width))
            End If
            If imgOriginal.Height > intMaxHeight Then
                optScale = CSng(Math.Min(optScale, intMaxHeight / imgOriginal.Height))
            End If

            If optScale <> 1.0F Then
                ' A resized image is always re-encoded as JPEG, whatever format the source file
                ' had.
                Using imgNew As New Bitmap(imgOriginal, CInt(imgOriginal.Width * optScale), CInt(imgOriginal.Height * optScale))
                    Using msImage As New MemoryStream()
                        imgNew.Save(msImage, Imaging.ImageFormat.Jpeg)
                        Return msImage.ToArray()
                    End Using
                End Using
            Else
                ' When no scaling is needed, the file's original bytes are returned untouched, in
                ' their original format.
                Return File.ReadAllBytes(strFilePath)
            End If
        End Using
    End Function

    ''' <summary>
    ''' Returns a tuple: whether any delete call succeeded, and how many calls succeeded.
    ''' </summary>
    Private Async Function ProcessProductsForDeleteAsync(wcsSupplier As WooCommerceSupplier, dicRemoteProductsByPLU As Dictionary(Of String, WooCommerceProduct), dicLocalProductsByGrouping As Dictionary(Of String, List(Of LocalProduct)), wcaApi As WooCommerceApi, scSmsConnection As Data.SqlClient.SqlConnection, dicLocalWooProductImagesByPLU As Dictionary(Of String, DbSmsWooProductImage)) As Task(Of (Boolean, Integer))
        Dim blnRet As Boolean = False
        Dim intSyncCount As Integer = 0

        ' Nothing is deleted unless variant grouping is enabled for the supplier.
        If Not wcsSupplier.ProductVariantGroupingEnable Then
            Return (False, 0)
        End If

        ' First pass: a remote product is deleted when one of its metadata keys equals
        ' PRODUCT_VARIANT_PSEUDO_PRODUCT and no local grouping has its PLU key. A metadata entry
        ' with a null key fails the test.
        For Each kvpRemoteProduct In dicRemoteProductsByPLU
            For Each wcmdRemoteProductVariationParentMetaData As WooCommerceProductMetaData In kvpRemoteProduct.Value.MetaData
                If wcmdRemoteProductVariationParentMetaData.Key?.Equals(PRODUCT_VARIANT_PSEUDO_PRODUCT) AndAlso
                   (Not dicLocalProductsByGrouping.ContainsKey(kvpRemoteProduct.Key)) AndAlso dicRemoteProductsByPLU.ContainsKey(kvpRemoteProduct.Key) Then
                    Try
                        Await DeleteProductAsync(wcaApi, scSmsConnection, dicRemoteProductsByPLU(kvpRemoteProduct.Key), dicLocalWooProductImagesByPLU)
                        blnRet = True
                        intSyncCount += 1
                    Catch ex As Exception
                        LogError(ex)
                    End Try
                End If
            Next wcmdRemoteProductVariationParentMetaData
        Next kvpRemoteProduct

        'Clean up variations that no longer exist locally
        Dim lstProductVariationsToDelete As New List(Of WooCommerceProductVariation)
        ' Second pass: for each local grouping that has a matching remote product, that product's
        ' variations are downloaded. Any variation whose Code matches no local PLU is removed. For
        ' example, local PLUs A and B against remote variations A, B and C mean only C is removed.
        For Each kvpLocalProduct As KeyValuePair(Of String, List(Of LocalProduct)) In dicLocalProductsByGrouping
            If dicRemoteProductsByPLU.ContainsKey(kvpLocalProduct.Key) Then
                lstProductVariationsToDelete.Clear()
                Dim wcpSimpleProduct As WooCommerceProduct = dicRemoteProductsByPLU(kvpLocalProduct.Key)
                ' Variations without a Code are left alone. Variations sharing a Code are each
                ' checked against the local products.
                Dim lstWooVariant As List(Of WooCommerceProductVariation) = (Await wcaApi.DownloadProductVariationsAsync(wcpSimpleProduct.ID, Nothing)).
                        Where(Function(v) v.Code IsNot Nothing).ToList()
                For Each wcpvProductVariation As WooCommerceProductVariation In lstWooVariant
                    If Not kvpLocalProduct.Value.Any(Function(product) product.ProductPLUCode = wcpvProductVariation.Code) Then
                        lstProductVariationsToDelete.Add(wcpvProductVariation)
                    End If
                Next
                If lstProductVariationsToDelete.Count > 0 Then
                    Try
                        ' All stale variations of one product go in a single batch call, so the
                        ' count rises by one per product, not per variation.
                        Await wcaApi.SyncProductVariationAsync(wcpSimpleProduct.ID, Nothing, Nothing, lstProductVariationsToDelete.Select(Function(v) v.ID.Value).ToList)
                        blnRet = True
                        intSyncCount += 1
                    Catch ex As Exception
                        LogError(ex)
                    End Try
                End If
            End If
        Next kvpLocalProduct

        'VALTATIA custom implementation: Prepare to delete products which has same PLU as other product's variation in parent code
        For Each kvpLocalProduct As KeyValuePair(Of String, List(Of LocalProduct)) In dicLocalProductsByGrouping
            ' Third pass: any local product whose own PLU is also a remote product key has that
            ' remote product deleted.
            For Each pdtLocalProduct As LocalProduct In dicLocalProductsByGrouping(kvpLocalProduct.Key)
                If dicRemoteProductsByPLU.ContainsKey(pdtLocalProduct.ProductPLUCode) Then
                    Try
                        Await DeleteProductAsync(wcaApi, scSmsConnection, dicRemoteProductsByPLU(pdtLocalProduct.ProductPLUCode), dicLocalWooProductImagesByPLU)
                        blnRet = True
                        intSyncCount += 1
                    Catch ex As Exception
                        LogError(ex)
                    End Try
                End If
            Next pdtLocalProduct
        Next kvpLocalProduct

        Return (blnRet, intSyncCount)
    End Function

End Class
