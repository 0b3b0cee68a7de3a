Option Explicit On
Option Strict On
Option Infer Off

Imports SMSOrders.Data
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' Imports, updates and searches orders in the SMS database, using the IXRORIO connection for pricing
''' and product lookups. It can also upload orders to a remote receiver service.
''' </summary>
Public Class SMSImport

#Region " Types "

    ''' <summary>
    ''' Result of an import or update. FailedItems holds the lines skipped because their product is
    ''' missing. It is empty whenever missing products were not ignored, because then any missing
    ''' product throws instead.
    ''' </summary>
    Public Class ImportResult

#Region " Class Member Declarations "

        Private _OrderID As Integer
        Private _FailedItems As List(Of SMSOrderItem)

        Public ReadOnly Property OrderID() As Integer
            Get
                Return _OrderID
            End Get
        End Property

        Public ReadOnly Property FailedItems() As List(Of SMSOrderItem)
            Get
                Return _FailedItems
            End Get
        End Property

#End Region

        Public Sub New(intOrderID As Integer, lstFailedItems As List(Of SMSOrderItem))
            _OrderID = intOrderID
            _FailedItems = lstFailedItems
        End Sub

    End Class

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Copies the order field by field into the service's own types and uploads it. Nothing is
    ''' written to the local databases. On success, the order ID assigned by the receiver is
    ''' returned.
    ''' </summary>
    Public Shared Function ImportRemote(strUrl As String, strPassword As String, soOrder As SMSOrder) As Integer
        Try
            Dim rsOrder As New Receiver_General.SMSOrder

            rsOrder.CustomerID = soOrder.CustomerID
            rsOrder.DeliveryInstructions = soOrder.DeliveryInstructions
            rsOrder.DespatchDate = soOrder.DespatchDate
            rsOrder.EmployeeID = soOrder.EmployeeID
            rsOrder.OrderDate = soOrder.OrderDate
            rsOrder.OrderItems = New List(Of Receiver_General.SMSOrderItem)
            rsOrder.OrderNote = soOrder.OrderNote
            rsOrder.OrderNumber = soOrder.OrderNumber
            rsOrder.OrderSource = soOrder.OrderSource
            rsOrder.OrderCreationSource = soOrder.OrderCreationSource
            rsOrder.UseSpecifiedPrice = soOrder.UseSpecifiedPrice
            rsOrder.Active = soOrder.Active
            rsOrder.InvoiceNumber = soOrder.InvoiceNumber
            ' Without delivery details, the uploaded order carries none.
            If (soOrder.DeliveryDetails IsNot Nothing) Then ' Technically this should always be available
                Dim rsDeliveryDetails As New Receiver_General.SMSOrderDelivery
                rsDeliveryDetails.OnlineOrderID = soOrder.DeliveryDetails.OnlineOrderID
                rsDeliveryDetails.Email = soOrder.DeliveryDetails.Email
                rsDeliveryDetails.CompanyName = soOrder.DeliveryDetails.CompanyName
                rsDeliveryDetails.FirstName = soOrder.DeliveryDetails.FirstName
                rsDeliveryDetails.LastName = soOrder.DeliveryDetails.LastName
                rsDeliveryDetails.Address1 = soOrder.DeliveryDetails.Address1
                rsDeliveryDetails.Address2 = soOrder.DeliveryDetails.Address2
                rsDeliveryDetails.City = soOrder.DeliveryDetails.City
                rsDeliveryDetails.State = soOrder.DeliveryDetails.State
                rsDeliveryDetails.Country = soOrder.DeliveryDetails.Country
                rsDeliveryDetails.Postcode = soOrder.DeliveryDetails.Postcode
                rsDeliveryDetails.Phone = soOrder.DeliveryDetails.Phone
                rsDeliveryDetails.AllowMarketing = soOrder.DeliveryDetails.AllowMarketing
                rsDeliveryDetails.Completed = soOrder.DeliveryDetails.Completed
                rsDeliveryDetails.Paid = soOrder.DeliveryDetails.Paid
                rsDeliveryDetails.PaymentReference = soOrder.DeliveryDetails.PaymentReference
                rsDeliveryDetails.PaymentAmount = soOrder.DeliveryDetails.PaymentAmount

                rsOrder.DeliveryDetails = rsDeliveryDetails
            End If

            For Each soItem As SMSOrderItem In soOrder.OrderItems
                Dim rsItem As New Receiver_General.SMSOrderItem

                rsItem.ItemNotes = soItem.ItemNotes
                rsItem.ItemType = soItem.ItemType
                rsItem.Price = soItem.Price
                rsItem.ProductCode = soItem.ProductCode
                rsItem.ProductID = soItem.ProductID
                rsItem.Qty = soItem.Qty
                rsOrder.OrderItems.Add(rsItem)
            Next

            ' --- Upload order using service. ---

            Dim sscClient As New Receiver_General.ReceiveSoapClient(New BasicHttpBinding(If(strUrl.StartsWith("https:", StringComparison.OrdinalIgnoreCase), BasicHttpSecurityMode.Transport, BasicHttpSecurityMode.None)), New EndpointAddress(strUrl))
            Dim uroResult As Receiver_General.UploadResult

            ' The challenge and the upload go through the same opened client. The nonce returned
            ' with the challenge is sent back alongside the authentication string.
            sscClient.Open()

            Try
                ' First, obtain challenge
                Dim ccChallenge As Receiver_General.Challenge = sscClient.GetChallenge()

                ' Now we have a challenge, generate client authentication
                Dim strClientAuth As String = GenerateAuth(ccChallenge.ChallengeMember, strPassword)

                ' Second, receive order
                uroResult = sscClient.Receive(ccChallenge.Nonce, strClientAuth, rsOrder)
            Finally
                ' Close runs whether or not the calls succeed. If either call throws, the result
                ' handling below is skipped and the exception goes to the outer Catch.
                sscClient.Close()
            End Try

            ' --- Handle upload result ---

            If Not uroResult.Successful Then

                ' Each failure reported by the receiver is turned into the matching local
                ' exception, and the original order is attached to each one.
                Select Case uroResult.ErrorType

                    Case Receiver_General.UploadErrorEnum.GeneralFailure
                        Throw New SMSImportException(uroResult.ErrorMessage, soOrder)

                    Case Receiver_General.UploadErrorEnum.AuthenticationFailure
                        Throw New SMSImportException("Failed to authenticate client for remote upload.", soOrder)

                    Case Receiver_General.UploadErrorEnum.CustomerNotFound
                        Throw New SMSImportCustomerNotFoundException(soOrder)

                    Case Receiver_General.UploadErrorEnum.ProductNotFound
                        Dim lstFailedItems As New List(Of SMSOrderItem)

                        ' Find which items failed during processing, and return them
                        For Each ioItem As SMSOrderItem In soOrder.OrderItems

                            ' The receiver reports missing products by product code, or by "ID:"
                            ' and the product ID when a line has no code. A line with no code and
                            ' ProductID 42 matches the entry "ID:42". An item already in the list
                            ' is not added again.
                            If Not String.IsNullOrEmpty(ioItem.ProductCode) Then
                                ' We have a product code, lets check that first
                                If Not lstFailedItems.Contains(ioItem) AndAlso uroResult.FailedProducts.Contains(ioItem.ProductCode) Then
                                    ' Not yet added this product, and receiver failed to import it, so add it to the list
                                    lstFailedItems.Add(ioItem)
                                End If

                            Else
                                ' No product code, so get product ID
                                If Not lstFailedItems.Contains(ioItem) AndAlso uroResult.FailedProducts.Contains("ID:" & ioItem.ProductID) Then
                                    ' Not yet added this product, and receiver failed to import it, so add it to the list
                                    lstFailedItems.Add(ioItem)
                                End If

                            End If

                        Next

                        ' We've processed each item, throw any failed items
                        Throw New SMSImportProductsNotFoundException(soOrder, lstFailedItems)

                    Case Receiver_General.UploadErrorEnum.PayloadAlreadyProcessed
                        Throw New SMSImportException("Payload has already been processed.", soOrder)

                    Case Else
                        Throw New SMSImportException(uroResult.ErrorMessage, soOrder)

                End Select

            Else
                ' Successful upload, so return order ID
                Return uroResult.OrderID

            End If

        Catch ex As SMSImportException
            Throw

        Catch ex As Exception
            ' Any other failure in this method, including network and service faults, leaves it as
            ' an SMSImportException carrying the order.
            Throw New SMSImportException(ex.Message, soOrder)
        End Try
    End Function

    ''' <summary>
    ''' Opens one transaction on each connection and owns both. IXRORIO is committed before SMS. Any
    ''' exception rolls both back and is rethrown unchanged. Missing products always fail this
    ''' overload.
    ''' </summary>
    Public Shared Function Import(scSmsConnection As SqlConnection, scIxrorioConnection As SqlConnection, soOrder As SMSOrder) As Integer

        Using trSmsTransaction As SqlTransaction = scSmsConnection.BeginTransaction
            Using trIxrorioTransaction As SqlTransaction = scIxrorioConnection.BeginTransaction
                Try
                    Dim intOrderID As Integer

                    intOrderID = ImportInternal(scSmsConnection, trSmsTransaction, scIxrorioConnection, trIxrorioTransaction, soOrder, False, False).OrderID

                    trIxrorioTransaction.Commit()
                    trSmsTransaction.Commit()

                    Return intOrderID

                Catch
                    trIxrorioTransaction.Rollback()
                    trSmsTransaction.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Lines whose product is missing are left out of the order and returned in FailedItems,
    ''' instead of failing the import. The transactions are handled as in Import.
    ''' </summary>
    Public Shared Function ImportIgnoreMissing(scSmsConnection As SqlConnection, scIxrorioConnection As SqlConnection, soOrder As SMSOrder) As ImportResult

        Using trSmsTransaction As SqlTransaction = scSmsConnection.BeginTransaction
            Using trIxrorioTransaction As SqlTransaction = scIxrorioConnection.BeginTransaction
                Try
                    Dim sirResult As ImportResult

                    sirResult = ImportInternal(scSmsConnection, trSmsTransaction, scIxrorioConnection, trIxrorioTransaction, soOrder, False, True)

                    trIxrorioTransaction.Commit()
                    trSmsTransaction.Commit()

                    Return sirResult

                Catch
                    trIxrorioTransaction.Rollback()
                    trSmsTransaction.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Same as the first Import, with the flag that tells the pricer to ignore inactive products.
    ''' </summary>
    Public Shared Function Import(scSmsConnection As SqlConnection, scIxrorioConnection As SqlConnection, soOrder As SMSOrder, blnIgnoreInactiveProducts As Boolean) As Integer

        Using trSmsTransaction As SqlTransaction = scSmsConnection.BeginTransaction
            Using trIxrorioTransaction As SqlTransaction = scIxrorioConnection.BeginTransaction
                Try
                    Dim intOrderID As Integer

                    intOrderID = ImportInternal(scSmsConnection, trSmsTransaction, scIxrorioConnection, trIxrorioTransaction, soOrder, blnIgnoreInactiveProducts, False).OrderID

                    trIxrorioTransaction.Commit()
                    trSmsTransaction.Commit()

                    Return intOrderID

                Catch
                    trIxrorioTransaction.Rollback()
                    trSmsTransaction.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    Public Shared Function ImportIgnoreMissing(scSmsConnection As SqlConnection, scIxrorioConnection As SqlConnection, soOrder As SMSOrder, blnIgnoreInactiveProducts As Boolean) As ImportResult

        Using trSmsTransaction As SqlTransaction = scSmsConnection.BeginTransaction
            Using trIxrorioTransaction As SqlTransaction = scIxrorioConnection.BeginTransaction
                Try
                    Dim sirResult As ImportResult

                    sirResult = ImportInternal(scSmsConnection, trSmsTransaction, scIxrorioConnection, trIxrorioTransaction, soOrder, blnIgnoreInactiveProducts, True)

                    trIxrorioTransaction.Commit()
                    trSmsTransaction.Commit()

                    Return sirResult

                Catch
                    trIxrorioTransaction.Rollback()
                    trSmsTransaction.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' These overloads run inside transactions the caller supplies. Nothing is committed or rolled
    ''' back here, so the caller decides both, even after an exception.
    ''' </summary>
    Public Shared Function Import(scSmsConnection As SqlConnection, stSmsTransaction As SqlTransaction, scIxrorioConnection As SqlConnection, stIxrorioTransaction As SqlTransaction, soOrder As SMSOrder) As Integer

        Return ImportInternal(scSmsConnection, stSmsTransaction, scIxrorioConnection, stIxrorioTransaction, soOrder, False, False).OrderID
    End Function

    Public Shared Function ImportIgnoreMissing(scSmsConnection As SqlConnection, stSmsTransaction As SqlTransaction, scIxrorioConnection As SqlConnection, stIxrorioTransaction As SqlTransaction, soOrder As SMSOrder) As ImportResult

        Return ImportInternal(scSmsConnection, stSmsTransaction, scIxrorioConnection, stIxrorioTransaction, soOrder, False, True)
    End Function

    Public Shared Function Import(scSmsConnection As SqlConnection, stSmsTransaction As SqlTransaction, scIxrorioConnection As SqlConnection, stIxrorioTransaction As SqlTransaction, soOrder As SMSOrder, blnIgnoreInactiveProducts As Boolean) As Integer

        Return ImportInternal(scSmsConnection, stSmsTransaction, scIxrorioConnection, stIxrorioTransaction, soOrder, blnIgnoreInactiveProducts, False).OrderID
    End Function

    Public Shared Function ImportIgnoreMissing(scSmsConnection As SqlConnection, stSmsTransaction As SqlTransaction, scIxrorioConnection As SqlConnection, stIxrorioTransaction As SqlTransaction, soOrder As SMSOrder, blnIgnoreInactiveProducts As Boolean) As ImportResult

        Return ImportInternal(scSmsConnection, stSmsTransaction, scIxrorioConnection, stIxrorioTransaction, soOrder, blnIgnoreInactiveProducts, True)
    End Function

    ''' <summary>
    ''' Updates an existing order under two transactions this call owns. Missing products throw, and
    ''' any exception rolls back both transactions.
    ''' </summary>
    Public Shared Sub Update(scSmsConnection As SqlConnection, scIxrorioConnection As SqlConnection, soOrder As SMSOrder)

        Using trSmsTransaction As SqlTransaction = scSmsConnection.BeginTransaction
            Using trIxrorioTransaction As SqlTransaction = scIxrorioConnection.BeginTransaction
                Try
                    UpdateInternal(scSmsConnection, trSmsTransaction, scIxrorioConnection, trIxrorioTransaction, soOrder, False, False)

                    trIxrorioTransaction.Commit()
                    trSmsTransaction.Commit()

                Catch
                    trIxrorioTransaction.Rollback()
                    trSmsTransaction.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Like Update, but lines with missing products are skipped and returned in FailedItems.
    ''' </summary>
    Public Shared Function UpdateIgnoreMissing(scSmsConnection As SqlConnection, scIxrorioConnection As SqlConnection, soOrder As SMSOrder) As ImportResult

        Using trSmsTransaction As SqlTransaction = scSmsConnection.BeginTransaction
            Using trIxrorioTransaction As SqlTransaction = scIxrorioConnection.BeginTransaction
                Try
                    Dim irResult As ImportResult

                    irResult = UpdateInternal(scSmsConnection, trSmsTransaction, scIxrorioConnection, trIxrorioTransaction, soOrder, False, True)

                    trIxrorioTransaction.Commit()
                    trSmsTransaction.Commit()

                    Return irResult

                Catch
                    trIxrorioTransaction.Rollback()
                    trSmsTransaction.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    Public Shared Sub Update(scSmsConnection As SqlConnection, scIxrorioConnection As SqlConnection, soOrder As SMSOrder, blnIgnoreInactiveProducts As Boolean)

        Using trSmsTransaction As SqlTransaction = scSmsConnection.BeginTransaction
            Using trIxrorioTransaction As SqlTransaction = scIxrorioConnection.BeginTransaction
                Try
                    UpdateInternal(scSmsConnection, trSmsTransaction, scIxrorioConnection, trIxrorioTransaction, soOrder, blnIgnoreInactiveProducts, False)

                    trIxrorioTransaction.Commit()
                    trSmsTransaction.Commit()

                Catch
                    trIxrorioTransaction.Rollback()
                    trSmsTransaction.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    Public Shared Function UpdateIgnoreMissing(scSmsConnection As SqlConnection, scIxrorioConnection As SqlConnection, soOrder As SMSOrder, blnIgnoreInactiveProducts As Boolean) As ImportResult

        Using trSmsTransaction As SqlTransaction = scSmsConnection.BeginTransaction
            Using trIxrorioTransaction As SqlTransaction = scIxrorioConnection.BeginTransaction
                Try
                    Dim irResult As ImportResult

                    irResult = UpdateInternal(scSmsConnection, trSmsTransaction, scIxrorioConnection, trIxrorioTransaction, soOrder, blnIgnoreInactiveProducts, True)

                    trIxrorioTransaction.Commit()
                    trSmsTransaction.Commit()

                    Return irResult

                Catch
                    trIxrorioTransaction.Rollback()
                    trSmsTransaction.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function


    ''' <summary>
    ''' Caller-owned transactions: nothing is committed or rolled back here.
    ''' </summary>
    Public Shared Sub Update(scSmsConnection As SqlConnection, stSmsTransaction As SqlTransaction, scIxrorioConnection As SqlConnection, stIxrorioTransaction As SqlTransaction, soOrder As SMSOrder)

        UpdateInternal(scSmsConnection, stSmsTransaction, scIxrorioConnection, stIxrorioTransaction, soOrder, False, False)
    End Sub

    Public Shared Function UpdateIgnoreMissing(scSmsConnection As SqlConnection, stSmsTransaction As SqlTransaction, scIxrorioConnection As SqlConnection, stIxrorioTransaction As SqlTransaction, soOrder As SMSOrder) As ImportResult

        Return UpdateInternal(scSmsConnection, stSmsTransaction, scIxrorioConnection, stIxrorioTransaction, soOrder, False, True)
    End Function

    Public Shared Sub Update(scSmsConnection As SqlConnection, stSmsTransaction As SqlTransaction, scIxrorioConnection As SqlConnection, stIxrorioTransaction As SqlTransaction, soOrder As SMSOrder, blnIgnoreInactiveProducts As Boolean)

        UpdateInternal(scSmsConnection, stSmsTransaction, scIxrorioConnection, stIxrorioTransaction, soOrder, blnIgnoreInactiveProducts, False)
    End Sub

    Public Shared Function UpdateIgnoreMissing(scSmsConnection As SqlConnection, stSmsTransaction As SqlTransaction, scIxrorioConnection As SqlConnection, stIxrorioTransaction As SqlTransaction, soOrder As SMSOrder, blnIgnoreInactiveProducts As Boolean) As ImportResult

        Return UpdateInternal(scSmsConnection, stSmsTransaction, scIxrorioConnection, stIxrorioTransaction, soOrder, blnIgnoreInactiveProducts, True)
    End Function

    ''' <summary>
    ''' Same upload as ImportRemote, but the payload ID, branch and axis values go to the receiver,
    ''' along with each line's buyer line number.
    ''' </summary>
    Public Shared Function ImportSpotlessRemote(strUrl As String, strPassword As String, soOrder As SMSOrder, strRequestPayloadID As String, strSpotlessBranchID As String, strMincomAxis As String) As Integer
        Try
            Dim rsOrder As New AldaVel.SMSOrder

            rsOrder.CustomerID = soOrder.CustomerID
            rsOrder.DeliveryInstructions = soOrder.DeliveryInstructions
            rsOrder.DespatchDate = soOrder.DespatchDate
            rsOrder.EmployeeID = soOrder.EmployeeID
            rsOrder.OrderDate = soOrder.OrderDate
            rsOrder.OrderItems = New List(Of AldaVel.SMSOrderItem)
            rsOrder.OrderNote = soOrder.OrderNote
            rsOrder.OrderNumber = soOrder.OrderNumber
            rsOrder.OrderSource = soOrder.OrderSource
            rsOrder.OrderCreationSource = soOrder.OrderCreationSource
            rsOrder.UseSpecifiedPrice = soOrder.UseSpecifiedPrice
            rsOrder.Active = soOrder.Active
            rsOrder.InvoiceNumber = soOrder.InvoiceNumber
            If (soOrder.DeliveryDetails IsNot Nothing) Then ' Technically this should always be available
                Dim rsDeliveryDetails As New AldaVel.SMSOrderDelivery
                rsDeliveryDetails.OnlineOrderID = soOrder.DeliveryDetails.OnlineOrderID
                rsDeliveryDetails.Email = soOrder.DeliveryDetails.Email
                rsDeliveryDetails.CompanyName = soOrder.DeliveryDetails.CompanyName
                rsDeliveryDetails.FirstName = soOrder.DeliveryDetails.FirstName
                rsDeliveryDetails.LastName = soOrder.DeliveryDetails.LastName
                rsDeliveryDetails.Address1 = soOrder.DeliveryDetails.Address1
                rsDeliveryDetails.Address2 = soOrder.DeliveryDetails.Address2
                rsDeliveryDetails.City = soOrder.DeliveryDetails.City
                rsDeliveryDetails.State = soOrder.DeliveryDetails.State
                rsDeliveryDetails.Country = soOrder.DeliveryDetails.Country
                rsDeliveryDetails.Postcode = soOrder.DeliveryDetails.Postcode
                rsDeliveryDetails.Phone = soOrder.DeliveryDetails.Phone
                rsDeliveryDetails.AllowMarketing = soOrder.DeliveryDetails.AllowMarketing
                rsDeliveryDetails.Completed = soOrder.DeliveryDetails.Completed
                rsDeliveryDetails.Paid = soOrder.DeliveryDetails.Paid
                rsDeliveryDetails.PaymentReference = soOrder.DeliveryDetails.PaymentReference
                rsDeliveryDetails.PaymentAmount = soOrder.DeliveryDetails.PaymentAmount

                rsOrder.DeliveryDetails = rsDeliveryDetails
            End If

            For Each soItem As SMSOrderItem In soOrder.OrderItems
                Dim rsItem As New AldaVel.SMSOrderItem

                rsItem.ItemNotes = soItem.ItemNotes
                rsItem.ItemType = soItem.ItemType
                rsItem.Price = soItem.Price
                rsItem.ProductCode = soItem.ProductCode
                rsItem.ProductID = soItem.ProductID
                rsItem.Qty = soItem.Qty

                ' Pass the buyer's line number through to the receiver
                rsItem.SpotlessLineNum = soItem.SpotlessLineNum

                rsOrder.OrderItems.Add(rsItem)
            Next

            ' --- Upload order using service. ---

            Dim sscClient As New AldaVel.ElriRexClient(New BasicHttpBinding(If(strUrl.StartsWith("https:", StringComparison.OrdinalIgnoreCase), BasicHttpSecurityMode.Transport, BasicHttpSecurityMode.None)), New EndpointAddress(strUrl))
            Dim uroResult As AldaVel.UploadResult

            sscClient.Open()

            Try
                ' First, obtain challenge
                Dim ccChallenge As AldaVel.Challenge = sscClient.GetChallenge()

                ' Now we have a challenge, generate client authentication
                Dim strClientAuth As String = GenerateAuth(ccChallenge.ChallengeMember, strPassword)

                ' Second, receive order
                uroResult = sscClient.Receive(ccChallenge.Nonce, strClientAuth, rsOrder, strRequestPayloadID, strSpotlessBranchID, strMincomAxis)
            Finally
                sscClient.Close()
            End Try

            ' --- Handle upload result ---

            If Not uroResult.Successful Then

                Select Case uroResult.ErrorType

                    Case AldaVel.UploadErrorEnum.GeneralFailure
                        Throw New SMSImportException(uroResult.ErrorMessage, soOrder)

                    Case AldaVel.UploadErrorEnum.AuthenticationFailure
                        Throw New SMSImportException("Failed to authenticate client for remote upload.", soOrder)

                    Case AldaVel.UploadErrorEnum.CustomerNotFound
                        Throw New SMSImportCustomerNotFoundException(soOrder)

                    Case AldaVel.UploadErrorEnum.ProductNotFound
                        Dim lstFailedItems As New List(Of SMSOrderItem)

                        ' Find which items failed during processing, and return them
                        For Each ioItem As SMSOrderItem In soOrder.OrderItems

                            If Not String.IsNullOrEmpty(ioItem.ProductCode) Then
                                ' We have a product code, lets check that first
                                If Not lstFailedItems.Contains(ioItem) AndAlso uroResult.FailedProducts.Contains(ioItem.ProductCode) Then
                                    ' Not yet added this product, and receiver failed to import it, so add it to the list
                                    lstFailedItems.Add(ioItem)
                                End If

                            Else
                                ' No product code, so get product ID
                                If Not lstFailedItems.Contains(ioItem) AndAlso uroResult.FailedProducts.Contains("ID:" & ioItem.ProductID) Then
                                    ' Not yet added this product, and receiver failed to import it, so add it to the list
                                    lstFailedItems.Add(ioItem)
                                End If

                            End If

                        Next

                        ' We've processed each item, throw any failed items
                        Throw New SMSImportProductsNotFoundException(soOrder, lstFailedItems)

                    Case AldaVel.UploadErrorEnum.PayloadAlreadyProcessed
                        Throw New SMSImportException("Payload has already been processed.", soOrder)

                    Case Else
                        Throw New SMSImportException(uroResult.ErrorMessage, soOrder)

                End Select

            Else
                ' Successful upload, so return order ID
                Return uroResult.OrderID

            End If

        Catch ex As SMSImportCustomerNotFoundException
            ' The import exception types pass through unchanged, so callers can tell a missing
            ' customer or product from other failures. Only other exceptions are wrapped below.
            Throw

        Catch ex As SMSImportProductsNotFoundException
            Throw

        Catch ex As SMSImportException
            Throw

        Catch ex As Exception
            Throw New SMSImportException(ex.Message, soOrder)
        End Try
    End Function

    ''' <summary>
    ''' Owns both transactions for a buyer import. A repeated payload, a missing customer or a
    ''' missing product rolls everything back.
    ''' </summary>
    Public Shared Function ImportSpotless(scSmsConnection As SqlConnection, scIxrorioConnection As SqlConnection, soOrder As SMSOrder, strRequestPayloadID As String, strSpotlessBranchID As String, strMincomAxis As String) As Integer

        Using trSmsTransaction As SqlTransaction = scSmsConnection.BeginTransaction
            Using trIxrorioTransaction As SqlTransaction = scIxrorioConnection.BeginTransaction
                Try
                    Dim intOrderID As Integer

                    intOrderID = ImportSpotless(scSmsConnection, trSmsTransaction, scIxrorioConnection, trIxrorioTransaction, soOrder, strRequestPayloadID, strSpotlessBranchID, strMincomAxis)

                    trIxrorioTransaction.Commit()
                    trSmsTransaction.Commit()

                    Return intOrderID

                Catch
                    trIxrorioTransaction.Rollback()
                    trSmsTransaction.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    Public Shared Function ImportSpotless(scSmsConnection As SqlConnection, scIxrorioConnection As SqlConnection, soOrder As SMSOrder, strRequestPayloadID As String, strSpotlessBranchID As String, strMincomAxis As String, blnIgnoreInactiveProducts As Boolean) As Integer

        Using trSmsTransaction As SqlTransaction = scSmsConnection.BeginTransaction
            Using trIxrorioTransaction As SqlTransaction = scIxrorioConnection.BeginTransaction
                Try
                    Dim intOrderID As Integer

                    intOrderID = ImportSpotless(scSmsConnection, trSmsTransaction, scIxrorioConnection, trIxrorioTransaction, soOrder, strRequestPayloadID, strSpotlessBranchID, strMincomAxis, blnIgnoreInactiveProducts)

                    trIxrorioTransaction.Commit()
                    trSmsTransaction.Commit()

                    Return intOrderID

                Catch
                    trIxrorioTransaction.Rollback()
                    trSmsTransaction.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Imports a buyer order once per payload ID and records the payload and each line against the
    ''' new order. Runs in the caller's transactions.
    ''' </summary>
    Public Shared Function ImportSpotless(scSmsConnection As SqlConnection, stSmsTransaction As SqlTransaction, scIxrorioConnection As SqlConnection, stIxrorioTransaction As SqlTransaction, soOrder As SMSOrder, strRequestPayloadID As String, strSpotlessBranchID As String, strMincomAxis As String) As Integer

        ' Check if payload was already processed.
        If DbSmsSpotlessProcessedOrder.LoadByPayloadID(strRequestPayloadID, scSmsConnection, stSmsTransaction) IsNot Nothing Then
            ' A payload ID that has already been recorded is rejected before the order is priced
            ' or written.
            Throw New SMSImportPayloadAlreadyProcessedException(soOrder)
        End If

        ' Load up the buyer's UOM to SMS UOM mapping
        Dim dicSpotlessUOMToSmsUOM As Dictionary(Of String, String)
        ' Lines whose item type has a mapping are stored under the mapped type. Unmapped types are
        ' stored as given.
        dicSpotlessUOMToSmsUOM = DbSmsSpotlessUnitOfMeasure.LoadSpotlessToSmsDictionaryUpper(scSmsConnection, stSmsTransaction)

        ' Import the order via normal procedure, banking the order ID.
        Dim intOrderID As Integer = ImportInternal(scSmsConnection, stSmsTransaction, scIxrorioConnection, stIxrorioTransaction, soOrder, False, False, dicSpotlessUOMToSmsUOM).OrderID

        ' Add items to processed order items table.
        ' This step must be done after import, because we need the
        ' SMS Order ID from the import.
        For Each soItem As SMSOrderItem In soOrder.OrderItems
            ' Missing products are never ignored on this path. By the time this loop runs, every
            ' line of the order has been imported. One processed row is written per line, linking
            ' the new order ID, the product ID and the buyer's line number.
            Dim snSpotlessOrderItem As New DbSmsSpotlessProcessedOrderItem
            snSpotlessOrderItem.OrderID = intOrderID
            snSpotlessOrderItem.ProductID = soItem.ProductID
            snSpotlessOrderItem.SpotlessItemID = soItem.SpotlessLineNum
            snSpotlessOrderItem.Save(scSmsConnection, stSmsTransaction)
        Next

        ' Add to processed orders.
        Dim snOrder As New DbSmsSpotlessProcessedOrder
        ' The processed-order row is saved in the same SMS transaction as the order and its lines.
        ' A rollback of that transaction removes all of them, so the same payload ID can be sent
        ' again afterwards.
        snOrder.PayloadID = strRequestPayloadID
        snOrder.OrderID = intOrderID
        snOrder.BuyerOrderID = soOrder.OrderNumber
        snOrder.SpotlessBranchID = strSpotlessBranchID
        snOrder.MincomAxis = strMincomAxis
        snOrder.Save(scSmsConnection, stSmsTransaction)

        Return intOrderID
    End Function

    ''' <summary>
    ''' Same as the overload above, with the inactive-products flag passed to the pricer.
    ''' </summary>
    Public Shared Function ImportSpotless(scSmsConnection As SqlConnection, stSmsTransaction As SqlTransaction, scIxrorioConnection As SqlConnection, stIxrorioTransaction As SqlTransaction, soOrder As SMSOrder, strRequestPayloadID As String, strSpotlessBranchID As String, strMincomAxis As String, blnIgnoreInactiveProducts As Boolean) As Integer

        ' Check if payload was already processed.
        If DbSmsSpotlessProcessedOrder.LoadByPayloadID(strRequestPayloadID, scSmsConnection, stSmsTransaction) IsNot Nothing Then
            Throw New SMSImportPayloadAlreadyProcessedException(soOrder)
        End If

        ' Load up the buyer's UOM to SMS UOM mapping
        Dim dicSpotlessUOMToSmsUOM As Dictionary(Of String, String)
        dicSpotlessUOMToSmsUOM = DbSmsSpotlessUnitOfMeasure.LoadSpotlessToSmsDictionaryUpper(scSmsConnection, stSmsTransaction)

        ' Import the order via normal procedure, banking the order ID.
        Dim intOrderID As Integer = ImportInternal(scSmsConnection, stSmsTransaction, scIxrorioConnection, stIxrorioTransaction, soOrder, blnIgnoreInactiveProducts, False, dicSpotlessUOMToSmsUOM).OrderID

        ' Add items to processed order items table.
        ' This step must be done after import, because we need the
        ' SMS Order ID from the import.
        For Each soItem As SMSOrderItem In soOrder.OrderItems
            Dim snSpotlessOrderItem As New DbSmsSpotlessProcessedOrderItem
            snSpotlessOrderItem.OrderID = intOrderID
            snSpotlessOrderItem.ProductID = soItem.ProductID
            snSpotlessOrderItem.SpotlessItemID = soItem.SpotlessLineNum
            snSpotlessOrderItem.Save(scSmsConnection, stSmsTransaction)
        Next

        ' Add to processed orders.
        Dim snOrder As New DbSmsSpotlessProcessedOrder
        snOrder.PayloadID = strRequestPayloadID
        snOrder.OrderID = intOrderID
        snOrder.BuyerOrderID = soOrder.OrderNumber
        snOrder.SpotlessBranchID = strSpotlessBranchID
        snOrder.MincomAxis = strMincomAxis
        snOrder.Save(scSmsConnection, stSmsTransaction)

        Return intOrderID
    End Function

    ' Generates client auth key based on challenge and password.
    Private Shared Function GenerateAuth(strChallenge As String, strPassword As String) As String

        ' Concat nonce with password and generate.
        Dim builder As New StringBuilder

        ' The challenge text comes first and the password second, and both are hashed as UTF-8.
        ' Swapping the order or the encoding gives a different hash for the same inputs.
        Dim byteChallenge As Byte() = Encoding.UTF8.GetBytes(strChallenge & strPassword)
        Dim byteHash As Byte()

        Using sha256 As New SHA256Managed
            byteHash = sha256.ComputeHash(byteChallenge)
        End Using

        For intCounter As Integer = 0 To byteHash.Length - 1
            ' Each hash byte becomes two upper-case hex digits, so byte 10 is written as "0A" and
            ' the 32-byte SHA-256 hash becomes a 64-character string. Any change to case,
            ' separators or byte order changes the string sent as client authentication.
            builder.AppendFormat("{0:X2}", byteHash(intCounter))
        Next

        Return builder.ToString
    End Function

    ''' <summary>
    ''' Each order found costs one more query to load its details.
    ''' </summary>
    Public Shared Function SearchOrders(scSmsConnection As SqlConnection, stSmsTransaction As SqlTransaction, Optional dOrderedDate As Date? = Nothing, Optional dCheckoutDate As Date? = Nothing, Optional intCustomerID As Integer? = Nothing, Optional strOrderNotes As String = Nothing, Optional strOrderSource As String = Nothing, Optional strOrderCreationSource As String = Nothing) As List(Of SMSOrder)

        Dim lstCmsOrders As New List(Of SMSOrder)
        Dim lstDbOrders As List(Of DbSmsOrder)
        Dim lstDbOrderDetails As List(Of DbSmsOrderDetail)

        lstDbOrders = DbSmsOrder.Search(dOrderedDate, dCheckoutDate, intCustomerID, strOrderNotes, strOrderSource, strOrderCreationSource, scSmsConnection, stSmsTransaction)

        For Each dbOrder As DbSmsOrder In lstDbOrders
            lstDbOrderDetails = DbSmsOrderDetail.LoadByOrderID(dbOrder.OrderID, scSmsConnection, stSmsTransaction)
            lstCmsOrders.Add(dbOrder.ToSmsOrder(lstDbOrderDetails))
        Next

        Return lstCmsOrders
    End Function

    ''' <summary>
    ''' Reports the lines whose products cannot be resolved, without creating or changing any order.
    ''' </summary>
    Public Shared Function ResolveProducts(scSmsConnection As SqlConnection, stSmsTransaction As SqlTransaction, scIxrorioConnection As SqlConnection, stIxrorioTransaction As SqlTransaction, soOrder As SMSOrder, blnIgnoreInactiveProducts As Boolean) As List(Of SMSOrderFailedItem)
        Try
            Dim spResolver As New ProductResolver(scIxrorioConnection, stIxrorioTransaction, scSmsConnection, stSmsTransaction)
            Return spResolver.ResolveProducts(soOrder, blnIgnoreInactiveProducts)

        Catch ex As SMSImportCustomerNotFoundException
            ' Already an SMS exception, so throw
            Throw

        Catch ex As SMSImportProductsNotFoundException
            ' Already an SMS exception, so throw
            Throw

        Catch ex As SMSImportPayloadAlreadyProcessedException
            ' Already an SMS exception, so throw
            Throw

        Catch ex As SMSImportException
            ' Already an SMS exception, so throw
            Throw

        Catch ex As Exception
            ' Generic exception, so wrap
            Throw New SMSImportException(ex.Message, soOrder)
        End Try
    End Function

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Updates an existing order. Lines that match an existing detail are updated, and the others
    ''' are created unless their product is missing. FailedItems lists the skipped lines.
    ''' </summary>
    Private Shared Function UpdateInternal(scSmsConnection As SqlConnection, stSmsTransaction As SqlTransaction, scIxrorioConnection As SqlConnection, stIxrorioTransaction As SqlTransaction, soOrder As SMSOrder, blnIgnoreInactiveProducts As Boolean, blnIgnoreMissingProducts As Boolean, Optional dicUomTransform As Dictionary(Of String, String) = Nothing) As ImportResult

        ' Store any items that couldn't be imported due to missing stock items.
        ' NOTE: The conversion is not very efficient. This is because we often
        ' want to return the buyer's item, yet the error provides the SMS item.
        ' Therefore, the easiest way to provide both items is by putting the order
        ' item inside the resolve failed class. The issue is then that the order
        ' item cannot be easily returned when requesting failed items. Hence the
        ' need for a manual conversion step, which is moderately expensive.
        Dim lstFailedItems As New List(Of SMSOrderItem)

        ' An order can only be updated if it has an ID.
        If soOrder.OrderID < 0 Then
            ' A negative ID is rejected before anything is loaded or written.
            Throw New SMSImportException("Cannot update order: OrderID is not set in order.", soOrder)
        End If

        Try
            ' Create new pricing class which works out minimum price.
            Dim smsprPricer As New SMSPricing(scIxrorioConnection, stIxrorioTransaction, scSmsConnection, stSmsTransaction)
            smsprPricer.IgnoreInactiveProducts = blnIgnoreInactiveProducts

            ' Check if any products are missing in SMS.
            ' Just give up and throw an error if so.
            ' This could be fragile, because it's likely that the
            ' failed item could be restored or added later.
            Dim lstFailedProducts As List(Of SMSOrderFailedItem) = smsprPricer.ResolveProducts(soOrder)

            ' If there are failed items, we've got a problem.
            ' Run through the list of failed items and put the
            ' order item details for each failed item
            ' into the lstFailedItems list.
            lstFailedItems = lstFailedProducts.ConvertAll(Function(fii As SMSOrderFailedItem) fii.OrderLine)

            ' If there are items failed and we can't ignore those items
            If lstFailedProducts.Count > 0 AndAlso (Not blnIgnoreMissingProducts) Then
                ' Products are resolved before the customer is checked. So when both are missing,
                ' an update reports the missing products, while an import reports the missing
                ' customer.
                Throw New SMSImportProductsNotFoundException(soOrder, lstFailedProducts)
            End If

            ' Check if customer exists, and throw error if not.
            If (Not smsprPricer.SmsCompanyExists(soOrder.CustomerID)) Then
                Throw New SMSImportCustomerNotFoundException(soOrder)
            End If

            ' For the sake of safety only, set employee ID to import employee ID
            ' if it is negative.
            If soOrder.EmployeeID <= 0 Then
                ' An employee ID of zero or below is replaced on the order itself by the pricer's
                ' import employee ID before the order is saved.
                soOrder.EmployeeID = smsprPricer.ImportEmployeeID
            End If

            ' First, load the order and its details. This is required for update.
            Dim soSmsOrder As DbSmsOrder = DbSmsOrder.LoadByID(soOrder.OrderID, scSmsConnection, stSmsTransaction)
            Dim lstSmsOrderDetails As List(Of DbSmsOrderDetail) = DbSmsOrderDetail.LoadByOrderID(soOrder.OrderID, scSmsConnection, stSmsTransaction)
            Dim sdSmsOrderDelivery As DbSmsOrderDelivery = DbSmsOrderDelivery.LoadByOrderID(soOrder.OrderID, scSmsConnection, stSmsTransaction)

            Dim dicOrderItems As New Dictionary(Of Integer, DbSmsOrderDetail)
            Dim lstOrdersToDelete As New List(Of DbSmsOrderDetail)

            ' Key all existing order details by product ID.
            For Each soOrderDetail As DbSmsOrderDetail In lstSmsOrderDetails
                dicOrderItems(soOrderDetail.ProductID) = soOrderDetail
            Next

            ' First, update the order itself.
            Database.UpdateOrder(soOrder, soSmsOrder)

            ' Update or create delivery details also.
            If (soOrder.DeliveryDetails IsNot Nothing) AndAlso (sdSmsOrderDelivery Is Nothing) Then
                ' A delivery record is created only when none is stored yet. If the incoming order
                ' has no delivery details, the stored record is left as it was and saved back
                ' unchanged.
                sdSmsOrderDelivery = Database.CreateOrderDelivery(soOrder.DeliveryDetails)
            ElseIf (soOrder.DeliveryDetails IsNot Nothing) AndAlso (sdSmsOrderDelivery IsNot Nothing) Then
                Database.UpdateOrderDelivery(sdSmsOrderDelivery, soOrder.DeliveryDetails)
            End If

            ' Go through each item in the order. For each item, we either:
            '   a) Update the item, if it already exists,
            '   b) Create the item, if it does not.
            For Each soItem As SMSOrderItem In soOrder.OrderItems

                ' Attempt to update this item.
                If Not Database.UpdateOrderItem(soItem, lstSmsOrderDetails) AndAlso (Not lstFailedItems.Contains(soItem)) Then

                    ' Item does not yet exist, since update failed.
                    ' If the product doesn't exist and we ignore missing items
                    ' we don't want to create the item.
                    Dim pdPallet As DbSmsProduct = smsprPricer.GetSmsProduct(soItem.ProductID)

                    ' Check to make sure that the unit price is not zero
                    ' If it is, then default to actual customer price
                    ' Check for 0.005 and not zero because there are some rounding issues
                    ' when the primary price for a customer is zero. It actullay gets
                    ' set to like 0.00000003 or something. So, absolute value of the price
                    ' less than 0.005 results in a defaulted price.
                    If Math.Abs(soItem.Price) < 0.005 Then
                        ' Only lines that are created here are repriced. Lines matched to an
                        ' existing detail keep whatever the update step gave them. The threshold
                        ' is the same as on import: an absolute value below 0.005 is replaced by
                        ' the customer's current price.
                        soItem.Price = smsprPricer.PriceItem(soOrder.CustomerID, soItem.ProductID, Date.Now)
                    End If

                    Dim soDetail As DbSmsOrderDetail
                    Dim strItemType As String

                    ' Same mapping rule as on import. With no map, or no entry for the type, the
                    ' item type passes through unchanged.
                    If (dicUomTransform IsNot Nothing) AndAlso (dicUomTransform.ContainsKey(soItem.ItemType)) Then
                        strItemType = dicUomTransform(soItem.ItemType)
                    Else
                        strItemType = soItem.ItemType
                    End If

                    ' A product with no cost is stored with a cost of zero.
                    soDetail = Database.CreateOrderItem(soItem, strItemType, pdPallet.ProductWeightBased, pdPallet.ProductCost.GetValueOrDefault)

                    lstSmsOrderDetails.Add(soDetail)
                    dicOrderItems.Add(soDetail.ProductID, soDetail)

                End If

            Next

            ' Find items to delete: stored lines whose product is no longer in the order.
            For Each dbOrderDetail As DbSmsOrderDetail In lstSmsOrderDetails
                If Not soOrder.OrderItems.Exists(Function(oi As SMSOrderItem) oi.ProductID = dbOrderDetail.ProductID) Then
                    lstOrdersToDelete.Add(dbOrderDetail)
                End If
            Next

            ' Delete any items which need deleting.
            For Each dbOrderDetail As DbSmsOrderDetail In lstOrdersToDelete
                lstSmsOrderDetails.Remove(dbOrderDetail)
            Next

            DbSmsOrderDetail.Delete(lstOrdersToDelete, scSmsConnection, stSmsTransaction)

            ' The order, its details and its delivery record are written together in the SMS
            ' transaction.
            Database.SaveOrder(soSmsOrder, lstSmsOrderDetails, sdSmsOrderDelivery, smsprPricer.InvoiceNoPrefix, scSmsConnection, stSmsTransaction)

        Catch ex As SMSImportCustomerNotFoundException
            ' Already an SMS exception, so throw
            Throw

        Catch ex As SMSImportProductsNotFoundException
            ' Already an SMS exception, so throw
            Throw

        Catch ex As SMSImportPayloadAlreadyProcessedException
            ' Already an SMS exception, so throw
            Throw

        Catch ex As SMSImportException
            ' Already an SMS exception, so throw
            Throw

        Catch ex As Exception
            ' Generic exception, so wrap
            Throw New SMSImportException(ex.Message, soOrder)
        End Try

        Return New ImportResult(soOrder.OrderID, lstFailedItems)
    End Function

    ''' <summary>
    ''' Creates a new order from soOrder within the given transactions. A missing customer always
    ''' throws. A missing product throws unless missing products are ignored.
    ''' </summary>
    Private Shared Function ImportInternal(scSmsConnection As SqlConnection, stSmsTransaction As SqlTransaction, scIxrorioConnection As SqlConnection, stIxrorioTransaction As SqlTransaction, soOrder As SMSOrder, blnIgnoreInactiveProducts As Boolean, blnIgnoreMissingProducts As Boolean, Optional dicUomTransform As Dictionary(Of String, String) = Nothing) As ImportResult

        Try
            ' Create new pricing class which works out minimum price.
            Dim smsprPricer As New SMSPricing(scIxrorioConnection, stIxrorioTransaction, scSmsConnection, stSmsTransaction)
            smsprPricer.IgnoreInactiveProducts = blnIgnoreInactiveProducts

            ' For the sake of safety only, set employee ID to import employee ID
            ' if it is negative.
            Dim intSmsEmployeeID As Integer = If(soOrder.EmployeeID > 0I, soOrder.EmployeeID, smsprPricer.ImportEmployeeID)

            ' Check if the SMS customer exists.
            If Not smsprPricer.SmsCompanyExists(soOrder.CustomerID) Then
                ' The customer is checked before products are resolved. So when both are missing,
                ' an import reports the customer.
                Throw New SMSImportCustomerNotFoundException(soOrder)
            End If

            ' Store any items that couldn't be imported due to missing stock items.
            ' NOTE: The conversion is not very efficient. This is because we often
            ' want to return the buyer's item, yet the error provides the SMS item.
            ' Therefore, the easiest way to provide both items is by putting the order
            ' item inside the resolve failed class. The issue is then that the order
            ' item cannot be easily returned when requesting failed items. Hence the
            ' need for a manual conversion step, which is moderately expensive.
            Dim lstFailedProducts As List(Of SMSOrderFailedItem) = smsprPricer.ResolveProducts(soOrder)
            ' This list is returned in ImportResult.FailedItems, and it decides which lines are
            ' skipped below. When missing products are not ignored, a non-empty list never gets
            ' past the next check.
            Dim lstFailedItems As List(Of SMSOrderItem) = lstFailedProducts.ConvertAll(Function(fii As SMSOrderFailedItem) fii.OrderLine)

            ' If there are items failed and we can't ignore those items
            If lstFailedProducts.Count > 0 AndAlso (Not blnIgnoreMissingProducts) Then
                Throw New SMSImportProductsNotFoundException(soOrder, lstFailedProducts)
            End If

            ' Create order.
            Dim dbOrder As DbSmsOrder = Database.CreateOrder(soOrder, intSmsEmployeeID, smsprPricer.ImportLocationID)

            ' Create order details.
            Dim lstDbOrderDetails As New List(Of DbSmsOrderDetail)
            Dim dspDeliveryDetails As DbSmsOrderDelivery = Nothing

            ' If we've been given delivery details (we should be), then import.
            If (soOrder.DeliveryDetails IsNot Nothing) Then
                dspDeliveryDetails = Database.CreateOrderDelivery(soOrder.DeliveryDetails)
            End If

            For Each soItem As SMSOrderItem In soOrder.OrderItems

                ' Only save those products which are not missing from SMS.
                If Not lstFailedItems.Contains(soItem) Then
                    ' Lines whose product is missing are skipped here. If every line is missing
                    ' and missing products are ignored, the order is still saved with no detail
                    ' lines.
                    Dim pdPallet As DbSmsProduct = smsprPricer.GetSmsProduct(soItem.ProductID)

                    ' If the unit price is ridiculously low, replace it
                    ' with the actual customer price rather than whatever
                    ' is in the system file because it might have been created
                    ' in error.
                    ' Check for 0.005 and not zero because there are some rounding issues
                    ' when the primary price for a customer is zero. It actullay gets
                    ' set to like 0.00000003 or something. So, absolute value of the price
                    ' less than 0.005 results in a defaulted price.
                    If Math.Abs(soItem.Price) < 0.005 Then
                        ' Prices with an absolute value below 0.005 are replaced by the customer's
                        ' price as of now, not as of the order date. For example, 0.00000003,
                        ' 0.004 and -0.004 are all repriced, while 0.005 and -1.00 are kept.
                        soItem.Price = smsprPricer.PriceItem(soOrder.CustomerID, soItem.ProductID, Date.Now)
                    End If

                    Dim strItemType As String

                    ' With no map, or with no entry for the type, the type passes through
                    ' unchanged. When a map is given, a line whose item type is Nothing makes
                    ' ContainsKey throw, and the import fails as an SMSImportException.
                    If (dicUomTransform IsNot Nothing) AndAlso (dicUomTransform.ContainsKey(soItem.ItemType)) Then
                        strItemType = dicUomTransform(soItem.ItemType)
                    Else
                        strItemType = soItem.ItemType
                    End If

                    ' A product with no cost is stored with a cost of zero.
                    lstDbOrderDetails.Add(Database.CreateOrderItem(soItem, strItemType, pdPallet.ProductWeightBased, pdPallet.ProductCost.GetValueOrDefault))
                End If
            Next

            ' Save order.
            Database.SaveOrder(dbOrder, lstDbOrderDetails, dspDeliveryDetails, smsprPricer.InvoiceNoPrefix, scSmsConnection, stSmsTransaction)

            ' Update ID in soOrder
            soOrder.OrderID = dbOrder.OrderID

            ' The ID returned here is the one assigned when the order was saved. The order's
            ' OrderID is set to the same value just above.
            Return New ImportResult(soOrder.OrderID, lstFailedItems)

        Catch ex As SMSImportCustomerNotFoundException
            ' Already an SMS exception, so throw
            Throw

        Catch ex As SMSImportProductsNotFoundException
            ' Already an SMS exception, so throw
            Throw

        Catch ex As SMSImportPayloadAlreadyProcessedException
            ' Already an SMS exception, so throw
            Throw

        Catch ex As SMSImportException
            ' Already an SMS exception, so throw
            Throw

        Catch ex As Exception
            ' Generic exception, so wrap
            Throw New SMSImportException(ex.Message, soOrder, ex)
        End Try
    End Function

#End Region

End Class
