Imports System.IO
Imports System.Web
Imports Valtatia.WooCommerce

Partial Public Class TaskWooCommerceProducts
	Inherits clsTaskBase

	''' <summary>
	''' Applies one of three cases: first image upload, image removal, or resync. It also adds and
	''' removes entries in dicLocalWooProductImagesByPLU so later calls in the same run see the
	''' current records.
	''' </summary>
	Private Async Function UpdateProductWithImageAsync(wcsSupplier As WooCommerceSupplier, wcaApi As WooCommerceApi, scSmsConnection As SqlClient.SqlConnection, lpLocalProduct As LocalProduct, wcpRemoteProduct As WooCommerceProduct, lstRemoteProductVariations As List(Of WooCommerceProductVariation), dicLocalWooProductImagesByPLU As Dictionary(Of String, DbSmsWooProductImage), dicRemoteWooProductImagesByMediaID As Dictionary(Of Integer, WPImage)) As Task
		Dim _dbSmsWooProductImage As DbSmsWooProductImage
		Dim _lstImagesToDelete As New List(Of Integer)

		' ----------------------------------------------------------------
		If wcsSupplier.EnableProductImageCreate AndAlso Not String.IsNullOrEmpty(lpLocalProduct.ProductImagePath) AndAlso wcpRemoteProduct.Images.Count = 0 Then
			' --------------------------------
			' wcp remote product doesn't have images yet, so simply upload the image from local computer and add it ==> nothing to delete
			' --------------------------------
			Dim _tplUploadedImage As (mediaItemId As Integer, fileUrl As String) = Await UploadNewImageAsync(wcsSupplier, wcaApi, lpLocalProduct)

			wcpRemoteProduct.Images.Add(New WooCommerceProductImage() With {.ID = _tplUploadedImage.mediaItemId, .URL = _tplUploadedImage.fileUrl, .Name = lpLocalProduct.ProductPLUCode, .AltText = lpLocalProduct.ProductName})

			' perform the API call & update WP product
			wcpRemoteProduct = Await wcaApi.UpdateExistingProductAsync(wcpRemoteProduct)

			' update product variations at the same time (if enabled)
			If wcsSupplier.ProductWeightVariantsEnable OrElse wcsSupplier.ProductVariantGroupingEnable Then
				Await UploadProductVariationsAsync(wcaApi, wcpRemoteProduct, lstRemoteProductVariations)
			End If

			' create the local record
			_dbSmsWooProductImage = If(dicLocalWooProductImagesByPLU.ContainsKey(lpLocalProduct.ProductPLUCode), dicLocalWooProductImagesByPLU.Item(lpLocalProduct.ProductPLUCode), New DbSmsWooProductImage())
			' Reuses the record already held for this PLU. Otherwise the new one is registered so
			' a second pass does not create a duplicate.
			If Not dicLocalWooProductImagesByPLU.ContainsKey(lpLocalProduct.ProductPLUCode) Then
				dicLocalWooProductImagesByPLU.Add(lpLocalProduct.ProductPLUCode, _dbSmsWooProductImage)
			End If
			_dbSmsWooProductImage.ProductPLUCode = lpLocalProduct.ProductPLUCode
			' The media ID comes from the product returned by the update call, not from the upload
			' result. It assumes that response lists the new image first and throws if Images is
			' empty.
			_dbSmsWooProductImage.WooProductImageMediaID = wcpRemoteProduct.Images(0).ID
			_dbSmsWooProductImage.WooProductImageFileName = lpLocalProduct.ProductImagePath
			_dbSmsWooProductImage.WooProductImageMD5 = lpLocalProduct.ProductImageMD5

			_dbSmsWooProductImage.save(scSmsConnection)
		ElseIf wcsSupplier.EnableProductImageDelete AndAlso String.IsNullOrEmpty(lpLocalProduct.ProductImagePath) AndAlso wcpRemoteProduct.Images.Count > 0 Then
			' ----------------------------------------------------------------
			' no products on local system, but an image exists on WP, so delete it
			' ----------------------------------------------------------------

			_lstImagesToDelete.AddRange(wcpRemoteProduct.Images.Select(Function(wcpiImage) wcpiImage.ID))
			wcpRemoteProduct.Images.Clear()

			' perform the API call & update WP product in 1 single step
			wcpRemoteProduct = Await wcaApi.UpdateExistingProductAsync(wcpRemoteProduct)

			' update product variations at the same time (if enabled)
			If wcsSupplier.ProductWeightVariantsEnable OrElse wcsSupplier.ProductVariantGroupingEnable Then
				Await UploadProductVariationsAsync(wcaApi, wcpRemoteProduct, lstRemoteProductVariations)
			End If

			' The product update above has already dropped these media IDs, so the product never
			' points at a deleted image. The IDs were captured before Images was cleared.
			For Each intImageID As Integer In _lstImagesToDelete
				Await wcaApi.DeleteImageAsync(intImageID)
			Next

			If dicLocalWooProductImagesByPLU.ContainsKey(lpLocalProduct.ProductPLUCode) Then
				' The database row is deleted before the dictionary entry is dropped, so the
				' record is still reachable if the delete throws.
				dicLocalWooProductImagesByPLU.Item(lpLocalProduct.ProductPLUCode).delete(scSmsConnection)
				dicLocalWooProductImagesByPLU.Remove(lpLocalProduct.ProductPLUCode)
			End If
		Else
			' ----------------------------------------------------------------
			' product images have become out of sync between local and remote systems, so update the remote image to match the local one
			' ----------------------------------------------------------------
			_dbSmsWooProductImage = If(dicLocalWooProductImagesByPLU.ContainsKey(lpLocalProduct.ProductPLUCode), dicLocalWooProductImagesByPLU.Item(lpLocalProduct.ProductPLUCode), New DbSmsWooProductImage())
			' Reuses the record already held for this PLU. Otherwise the new one is registered so
			' a second pass does not create a duplicate.
			If Not dicLocalWooProductImagesByPLU.ContainsKey(lpLocalProduct.ProductPLUCode) Then
				dicLocalWooProductImagesByPLU.Add(lpLocalProduct.ProductPLUCode, _dbSmsWooProductImage)
			End If

			' A record created just above has no stored MD5, which forces an upload unless image
			' creation is disabled and the remote product has no images. With no local
			' image path, only the product and its variations are updated, whatever images the
			' remote side holds.
			If (_dbSmsWooProductImage.WooProductImageMD5 IsNot Nothing AndAlso CompareByteArrays(_dbSmsWooProductImage.WooProductImageMD5, lpLocalProduct.ProductImageMD5)) OrElse String.IsNullOrEmpty(lpLocalProduct.ProductImagePath) OrElse (Not wcsSupplier.EnableProductImageCreate AndAlso wcpRemoteProduct.Images.Count = 0) Then
				' the MD5 hashes match, so don't waste time uploading the image over this one again on each cycle if the image has changed, say from .jpg to .png, it will upload
				' or there is no local image, so do not upload anything

				' ----------------------------------------------------------------
				' update the product in WP, even though no product image change, perhaps product name change, descriptions changes, price changes, etc...
				' ----------------------------------------------------------------
				wcpRemoteProduct = Await wcaApi.UpdateExistingProductAsync(wcpRemoteProduct)

				' update product variations at the same time (if enabled)
				If wcsSupplier.ProductWeightVariantsEnable OrElse wcsSupplier.ProductVariantGroupingEnable Then
					Await UploadProductVariationsAsync(wcaApi, wcpRemoteProduct, lstRemoteProductVariations)
				End If
			Else
				' first, upload the new image to remote WP server so that we have a media ID and URL for it... we'll upload it using the existing name to overwrite the existing image
				Dim _tplUploadedImage As (mediaItemId As Integer, fileUrl As String) = Await UploadNewImageAsync(wcsSupplier, wcaApi, lpLocalProduct)

				' remove all existing WP images from the product
				wcpRemoteProduct.Images.Clear()

				' add the newly uploaded image to the product
				wcpRemoteProduct.Images.Add(New WooCommerceProductImage() With {.ID = _tplUploadedImage.mediaItemId, .URL = _tplUploadedImage.fileUrl, .Name = lpLocalProduct.ProductPLUCode, .AltText = lpLocalProduct.ProductName})

				' perform the API call & update WP product
				wcpRemoteProduct = Await wcaApi.UpdateExistingProductAsync(wcpRemoteProduct)

				' update product variations at the same time (if enabled)
				If wcsSupplier.ProductWeightVariantsEnable OrElse wcsSupplier.ProductVariantGroupingEnable Then
					Await UploadProductVariationsAsync(wcaApi, wcpRemoteProduct, lstRemoteProductVariations)
				End If

				' update the local record
				_dbSmsWooProductImage.ProductPLUCode = lpLocalProduct.ProductPLUCode
				' The media ID comes from the product returned by the update call, not from the
				' upload result. It assumes that response lists the new image first and throws if
				' Images is empty.
				_dbSmsWooProductImage.WooProductImageMediaID = wcpRemoteProduct.Images(0).ID
				_dbSmsWooProductImage.WooProductImageFileName = lpLocalProduct.ProductImagePath
				_dbSmsWooProductImage.WooProductImageMD5 = lpLocalProduct.ProductImageMD5

				_dbSmsWooProductImage.save(scSmsConnection)
			End If
		End If

	End Function

	''' <summary>
	''' Sorts variations into create, update and the fourth set of remote IDs. Example: remote IDs
	''' {10, 11, 12} and local variations with IDs 10, 12 and Nothing give one create, two updates
	''' and {11} as the unmatched set.
	''' </summary>
	Private Async Function UploadProductVariationsAsync(wcaApi As WooCommerceApi, wcpRemoteProduct As WooCommerceProduct, lstRemoteProductVariations As List(Of WooCommerceProductVariation)) As Task
		Dim _lstAddVariations, _lstUpdateVariations As New List(Of WooCommerceProductVariation)
		Dim _lstAddRemoteVariationIDs, _lstUpdateRemoteVariationIDs As New List(Of Integer)

		For Each wcpvVariation As WooCommerceProductVariation In lstRemoteProductVariations
			If wcpvVariation.ID Is Nothing Then
				' ----------------------------------------------------------------
				' variation does not exist on remote WP server ==> so create it
				' ----------------------------------------------------------------

				_lstAddVariations.Add(wcpvVariation)
			ElseIf (wcpvVariation.ID IsNot Nothing AndAlso wcpRemoteProduct.VariationIDs.Contains(wcpvVariation.ID.Value)) Then
				' ----------------------------------------------------------------
				' variation does exist on remote WP server
				' ----------------------------------------------------------------

				_lstUpdateVariations.Add(wcpvVariation)
				_lstUpdateRemoteVariationIDs.Add(wcpvVariation.ID.Value)
			Else
				' ----------------------------------------------------------------
				' variation not valid, so ignore it
				' ----------------------------------------------------------------
			End If
		Next

		' Remote variation IDs that no local variation matched are collected here. The comment
		' below marks them for deletion.
		For Each intRemoteVariationID As Integer In wcpRemoteProduct.VariationIDs
			If Not _lstUpdateRemoteVariationIDs.Contains(intRemoteVariationID) Then
				' ----------------------------------------------------------------
				' variations exists on remote server that will not be updated, so mark it as pending delete
				' ----------------------------------------------------------------

				_lstAddRemoteVariationIDs.Add(intRemoteVariationID)
			End If
		Next

		' Empty sets are passed as Nothing rather than as empty lists.
		If _lstAddVariations.Count = 0 Then
			_lstAddVariations = Nothing
		End If
		If _lstUpdateVariations.Count = 0 Then
			_lstUpdateVariations = Nothing
		End If
		If _lstAddRemoteVariationIDs.Count = 0 Then
			_lstAddRemoteVariationIDs = Nothing
		End If

		' With all three sets empty, no API call is made.
		If _lstAddVariations Is Nothing AndAlso _lstUpdateVariations Is Nothing AndAlso _lstAddRemoteVariationIDs Is Nothing Then
			' do not perform API calls, since nothing needed to be performed
			Exit Function
		End If

		Await wcaApi.SyncProductVariationAsync(wcpRemoteProduct.ID, _lstAddVariations, _lstUpdateVariations, _lstAddRemoteVariationIDs)
	End Function

	Private Async Function UploadNewImageAsync(wcsSupplier As WooCommerceSupplier, wcaApi As WooCommerceApi, lpLocalProduct As LocalProduct) As Task(Of (mediaItemId As Integer, fileUrl As String))
		Dim _byImageData As Byte() = Nothing
		' Example: PLU "A/12" with path "C:\img\x.PNG" gives "Product-A.12.PNG". Slashes in the
		' PLU are replaced so they cannot act as path separators.
		Dim _strUploadImageFileName As String = $"Product-{lpLocalProduct.ProductPLUCode}{Path.GetExtension(lpLocalProduct.ProductImagePath)}"
		_strUploadImageFileName = _strUploadImageFileName.Replace("/", ".").Replace("\", ".")

		' The MIME type comes from the local path's extension, which is the same extension used in
		' the upload name.
		Dim _strContentType As String = MimeMapping.GetMimeMapping(lpLocalProduct.ProductImagePath)

		If wcsSupplier.ProductImageEnableResize Then
			' https://blog.wp-cli.org/image-resizing-in-wordpress/
			' courtesy of https://www.dreamincode.net/forums/topic/355229-how-to-resize-an-image-and-save-it/
			Try
				' Any resize failure is swallowed, and the original file bytes are sent instead.
				_byImageData = LoadAndResizeImage(lpLocalProduct.ProductImagePath, wcsSupplier.ProductImageMaxWidth, wcsSupplier.ProductImageMaxHeight)
			Catch
			End Try
		End If

		If _byImageData Is Nothing Then
			' This throws if the local file is missing, and the error reaches the caller.
			_byImageData = File.ReadAllBytes(lpLocalProduct.ProductImagePath)
		End If

		Dim wcpiImage As WPImage = Await wcaApi.UploadNewImageAsync(_strUploadImageFileName, _strContentType, _byImageData)

		Return (wcpiImage.MediaID, wcpiImage.SourceUrl)
	End Function

End Class
