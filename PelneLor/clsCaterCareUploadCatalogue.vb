' Builds a product catalogue from a CaterCare supplier's SMS database and uploads it through
' clsCaterCare. TaskProcAsync wraps DoTaskAsync, which reads active products priced at the
' supplier's configured price level, along with the company record that holds the rebate. It turns
' each product into a catalogue row with tax, credit and rebate applied, then raises and saves the
' upload ID before sending the dataset. A product that fails is logged and skipped, while a
' failure of the whole run is emailed on scheduled runs and then rethrown. Each uploaded item also
' becomes a status entry that feeds a success report.
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Text
Imports CaterCareInterface
Imports Valtatia.SMSOrders

Public Class clsCaterCareUploadCatalogue
    Inherits clsTaskBase

    Public Sub New()
        MyBase.New("CaterCare", "Upload Catalogue", New clsSchedule(New TimeSpan(3, 0, 0)))
    End Sub

    Public Overrides Function GetSuppliers() As List(Of SupplierEntry)
        ' Cast throws InvalidCastException if any configured entry is not a SupplierEntry, so the
        ' whole list fails rather than silently dropping entries.
        Return New List(Of SupplierEntry)(Settings.CaterCareSuppliers.Cast(Of SupplierEntry))
    End Function

    Protected Overrides Function IsFeatureEnabled(seSupplier As SupplierEntry) As Boolean
        ' Assumes every supplier handed to this task is a CaterCareSupplier; the CType throws
        ' otherwise.
        Return CType(seSupplier, CaterCareSupplier).CaterCareEnableCatalogue
    End Function

    ''' <summary>
    ''' Returns objDefault both for DBNull and for a column that does not exist, because
    ''' Columns(name) then yields Nothing and the Ordinal access throws into the Catch.
    ''' </summary>
    Private Function DeNull(drRow As DataRow, strField As String,
                            objDefault As Object) As Object
        Try
            Dim intIndex As Integer = drRow.Table.Columns(strField).Ordinal
            If drRow.IsNull(intIndex) Then
                Return objDefault
            End If
            Return drRow(intIndex)
        Catch
            Return objDefault
        End Try
    End Function
    Private Function GetProducts(scConnection As SqlConnection, ccsSupplier As CaterCareSupplier) As DataTable
        Dim dtTable As New DataTable("Product")
        Dim strSQL As String

        ' The price level is spliced into the column name, so level 2 filters on p.[PriceLvl2];
        ' only products with a positive price at that level that are not marked inactive are
        ' returned.
        strSQL = "SELECT * FROM [Product] p LEFT JOIN [ProductGroup] pg ON pg.[ProductGroupID] = p.[ProductGroupID] LEFT JOIN [ProductPackaging] pp ON pp.ProductPackagingID = p.ProductPackagingID LEFT JOIN [UnitOfMeasure] uom ON uom.UnitOfMeasureID = p.UnitOfMeasureID WHERE p.[PriceLvl" + CStr(ccsSupplier.CaterCareCataloguePriceLevel) + "] > 0 AND p.[ProductInactive] = 0"

        ' The command must be enlisted in the connection's transaction; the work here only reads,
        ' so disposing the transaction without a commit discards nothing.
        Using stTrans As SqlTransaction = scConnection.BeginTransaction()
            Using scmdGet As New SqlCommand(strSQL, scConnection, stTrans)
                Using sdaGet As New SqlDataAdapter(scmdGet)
                    sdaGet.Fill(dtTable)
                End Using
            End Using
        End Using
        Return dtTable
    End Function

    ''' <summary>
    ''' Carries one uploaded item into the success report, which writes its four fields as child
    ''' elements of the report item.
    ''' </summary>
    Private Class CatalogueStatusEntry
        Inherits clsTaskStatus

        Public Code As String
        Public Description As String
        Public UnitOfMeasure As String
        Public Price As String
        Public Sub New(strCode As String, strDescription As String, strUnitOfMeasure As String, strPrice As String)
            Code = strCode
            Description = strDescription
            UnitOfMeasure = strUnitOfMeasure
            Price = strPrice
        End Sub

        Protected Overrides Sub CompileReport(xeItem As XElement)
            xeItem.Add(New XElement("Code", Code))
            xeItem.Add(New XElement("Description", Description))
            xeItem.Add(New XElement("UnitOfMeasure", UnitOfMeasure))
            xeItem.Add(New XElement("Price", Price))
        End Sub
    End Class

    Protected Overrides Async Function TaskProcAsync(seSupplier As SupplierEntry, blnIsManualRun As Boolean) As Task
        Dim ccsSupplier As CaterCareSupplier = CType(seSupplier, CaterCareSupplier)
        Dim exException As Exception = Nothing

        ' The exception is captured rather than handled in Catch because Visual Basic does not
        ' allow Await inside a Catch block, and the email send below must be awaited.
        Try
            Await DoTaskAsync(CType(ccsSupplier, CaterCareSupplier))
        Catch ex As Exception
            exException = ex
        End Try

        If exException IsNot Nothing Then
            ' Manual runs never email, and the exception still reaches the caller through the
            ' rethrow below.
            If (blnIsManualRun = False) AndAlso (ccsSupplier.CaterCareEmailEnabledCatalogueException) Then
                Dim sbBody As New StringBuilder
                Dim mmMessage As New MailMessage

                sbBody.AppendLine("There was an error exporting the latest CaterCare catalog.")
                sbBody.AppendLine()
                sbBody.AppendLine($"Upload routines threw the following error:")
                sbBody.AppendLine($"{exException.GetType.Name}: {exException.Message}")
                sbBody.AppendLine()
                sbBody.AppendLine($"The error was thrown for supplier {If(ccsSupplier.Name, "<unnamed>")}")
                sbBody.AppendLine()
                sbBody.AppendLine($"This may be a temporary issue. However, if the problem persists, contact your IT support.")

                For Each maAddress As MailAddress In EmailProcessor.ParseEmailAddresses(
                    ccsSupplier.CaterCareEmailExceptionTo, Nothing)
                    mmMessage.To.Add(maAddress)
                Next
                mmMessage.From = New MailAddress(Settings.EmailSender)
                mmMessage.Subject = $"IXRORIO CaterCare Sync - Error uploading catalog - Supplier {If(ccsSupplier.Name, "<unnamed>")}, Supplier #{ccsSupplier.CaterCareSupplierNumber}"
                mmMessage.IsBodyHtml = False
                mmMessage.Body = sbBody.ToString
                Await EmailProcessor.SendAsync(mmMessage, Nothing, Nothing)
            End If
            ' Rethrown whether or not an email was sent, so the base task still sees the failure.
            Throw exException
        End If
    End Function

    Private Async Function DoTaskAsync(ccsSupplier As CaterCareSupplier) As Task
        Dim ccTest As New clsCaterCare
        Dim dsProducts As New dsProductCatalogue
        Dim dtProducts As DataTable
        Dim rowCatalogue As dsProductCatalogue.CatalogueRow
        Dim intTax As Integer
        Dim decUnitCost As Decimal
        Dim strUnitOfMeasure As String
        Dim strShortUnitOfMeasure As String
        Dim Credit As Decimal
        Dim lstCatalogueStatus As New List(Of clsTaskStatus)
        Dim dbCompany As DbSmsCompany
        ' Products and company data are fully loaded into memory and the connection closed before
        ' any API work starts.
        Using scConnection As New SqlConnection(ccsSupplier.CaterCareSMSConnectionString)
            scConnection.Open()
            dtProducts = Me.GetProducts(scConnection, ccsSupplier)
            ' dbCompany supplies the rebate used on every product below.
            dbCompany = DbSmsCompany.LoadByID(GetCaterCareGroupID(ccsSupplier), scConnection, Nothing)
            scConnection.Close()
        End Using

        ccsSupplier.SetApiOptions(ccTest)

        'filling data set
        For Each rowProduct As DataRow In dtProducts.Rows
            Try
                ' A missing or null ProductTax counts as taxed. For example, a price of 10 with a
                ' 10 percent tax becomes 10 + 10 × 0.10 = 11.
                If CType(Me.DeNull(rowProduct, "ProductTax", True), Boolean) Then
                    intTax = ccsSupplier.CaterCareTaxPercentage
                    ' A missing price level value defaults to 0, which later excludes the product.
                    decUnitCost = CType(Me.DeNull(rowProduct, "PriceLvl" + CStr(ccsSupplier.CaterCareCataloguePriceLevel), 0D), Decimal)
                    decUnitCost += decUnitCost * (CType(intTax, Decimal) / 100D)
                Else
                    intTax = 0
                    decUnitCost = CType(Me.DeNull(rowProduct, "PriceLvl" + CStr(ccsSupplier.CaterCareCataloguePriceLevel), 0D), Decimal)
                End If

                Credit = 0D
                'Is there a credit on the product
                If rowProduct.IsNull("ProductCustomText5") OrElse Decimal.TryParse(CStr(rowProduct("ProductCustomText5")), Credit) Then
                    decUnitCost = (decUnitCost + Credit) / (1D - If(dbCompany.CompanyRebate, 0D) / 100D)
                Else
                    decUnitCost = decUnitCost / (1D - If(dbCompany.CompanyRebate, 0D) / 100D)
                End If

                ' The field is read without DeNull, so a null or missing value throws and the
                ' product is logged and skipped.
                If CType(rowProduct.Item("ProductWeightBased"), Boolean) Then
                    strUnitOfMeasure = "Kg"
                    strShortUnitOfMeasure = "KG"
                Else
                    strUnitOfMeasure = "Each"
                    strShortUnitOfMeasure = "EA"
                End If

                ' Rows whose final cost is zero or negative, for example because of a negative
                ' credit, are left out of the upload and the report.
                If decUnitCost > 0D Then
                    rowCatalogue = dsProducts.Catalogue.NewCatalogueRow()
                    rowCatalogue.ProductCode = CStr(Me.DeNull(rowProduct, "ProductPLUCode", ""))
                    ' When the product has no brand, the supplier's default catalogue brand is
                    ' used.
                    rowCatalogue.BrandName = CStr(Me.DeNull(rowProduct, "ProductBrandName", ccsSupplier.CaterCareCatalogueBrand))
                    rowCatalogue.ProductDesc = CStr(Me.DeNull(rowProduct, "ProductDescription", ""))
                    rowCatalogue.PackSize = strUnitOfMeasure
                    rowCatalogue.UOM = strShortUnitOfMeasure
                    rowCatalogue.TaxPercent = intTax
                    rowCatalogue.UnitCost = decUnitCost
                    ' Both the category code and the category name take the product group
                    ' description.
                    rowCatalogue.ProductCatCode = CStr(Me.DeNull(rowProduct, "ProductGroupDescription", ""))
                    rowCatalogue.ProductCatName = CStr(Me.DeNull(rowProduct, "ProductGroupDescription", ""))
                    dsProducts.Catalogue.AddCatalogueRow(rowCatalogue)

                    ' The price is formatted with the current culture's currency format to two
                    ' decimals.
                    lstCatalogueStatus.Add(New CatalogueStatusEntry(rowCatalogue.ProductCode, rowCatalogue.ProductDesc, strShortUnitOfMeasure, rowCatalogue.UnitCost.ToString("c2")))
                End If
            Catch ex As Exception
                ' The loop carries on after logging, so one bad product does not stop the upload.
                Me.LogDebug(CStr("Product """ & Me.DeNull(rowProduct, "ProductDescription", "") & """ threw exception: " & ex.GetType.Name & ": " & ex.Message))
            End Try
        Next

        ' The ID is incremented and saved before the upload, so each attempt gets a fresh ID and a
        ' failed upload still uses one up.
        ccsSupplier.CaterCareCatalogueLastUploadID += 1
        Settings.SaveSettings()
        ' Runs synchronously, and any exception it throws reaches TaskProcAsync's error email.
        ccTest.UploadProductCatalogue(dsProducts, CStr(ccsSupplier.CaterCareCatalogueLastUploadID))
        Me.LogInfo("Uploaded " & dsProducts.Catalogue.Rows.Count & " catalogue items.")

        ' The report is built from the uploaded items' status entries, and the supplier's
        ' success-email flag is passed to the generator.
        Dim rgReportGenerator As New ReportGenerator("CatalogueSuccessReport.xslt", Nothing, ccsSupplier.CaterCareEmailEnabledCatalogueSuccess, False)
        Await rgReportGenerator.SendReportCaterCareAsync(ccsSupplier, lstCatalogueStatus)
    End Function
End Class
