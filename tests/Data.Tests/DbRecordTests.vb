Imports System.Data.SqlClient
Imports Xunit

''' <summary>
''' Round trips of the record classes against the SQL Server stand-in, listening on 127.0.0.1 at
''' port SQLSERVER_STANDIN_PORT (default 1433), each test on new databases made by TestDatabase.
''' </summary>
Public Class DbRecordTests

    ''' <summary>Opens a connection to a new SMS database, or with blnIxrorio to a new IXRORIO one.</summary>
    Private Shared Function Open(Optional blnIxrorio As Boolean = False) As SqlConnection
        ' TestDatabase.Create runs on every Open, so each test gets new, empty databases. The
        ' GetCount check at the end of RoundTrip and the Single calls in Product_PriceLevels
        ' depend on no rows being left over from other tests.
        Dim oisDatabases = TestDatabase.Create()
        Return TestDb.Open(If(blnIxrorio, oisDatabases.IXRORIOConnectionString, oisDatabases.SMSConnectionString))
    End Function

    ''' <summary>
    ''' Reads Inserted, Updated and Deleted by late binding from whatever a bulk Save or Sync
    ''' returns, so one helper serves every record class. The array order matches the expected
    ''' arrays in RoundTrip.
    ''' </summary>
    Private Shared Function Counts(oChanges As Object) As Integer()
        Return {oChanges.Inserted, oChanges.Updated, oChanges.Deleted}
    End Function

    ''' <summary>
    ''' Save new, LoadByID, change and Save, bulk Save of two new and one changed record, Sync of
    ''' the two new ones (which deletes the first), Delete of the rest. NewRecord(i) builds record
    ''' number i with its value; Value reads and SetValue changes the tracked column.
    ''' </summary>
    Private Shared Sub RoundTrip(Of T)(NewRecord As Func(Of Integer, T), Value As Func(Of T, Object), SetValue As Action(Of T, Object), Key As Func(Of T, Object),
                                      LoadByID As Func(Of T, T), SaveList As Func(Of List(Of T), Object), SyncList As Func(Of List(Of T), Object),
                                      DeleteList As Func(Of List(Of T), Integer), GetCount As Func(Of Integer), scConnection As SqlConnection, blnIdentity As Boolean)
        Dim tFirst = NewRecord(1)
        ' Save is reached by late binding because T has no shared constraint, and Nothing goes in
        ' as the second argument. For identity records this Save fills in the key on tFirst, which
        ' every later LoadByID(tFirst) depends on.
        CallByName(tFirst, "Save", CallType.Method, scConnection, Nothing)
        ' tLoaded is a separate object with the same key. Later changes go through it, while
        ' tFirst keeps serving as the key holder.
        Dim tLoaded = LoadByID(tFirst)
        Assert.Equal(Value(tFirst), Value(tLoaded))
        SetValue(tLoaded, 11)
        CallByName(tLoaded, "Save", CallType.Method, scConnection, Nothing)
        ' CDec on both sides lets one check cover text columns and decimal ones, since the text
        ' "11" and the decimal 11 both become 11.
        Assert.Equal(CDec(11), CDec(Value(LoadByID(tFirst))))

        Dim tSecond = NewRecord(2), tThird = NewRecord(3)
        SetValue(tLoaded, 12)
        ' Expect {2, 1, 0}. tSecond and tThird are new, so there are two inserts. tLoaded was
        ' saved before and now changes to 12, so there is one update. A bulk Save deletes nothing.
        Assert.Equal({2, 1, 0}, Counts(SaveList(New List(Of T) From {tSecond, tLoaded, tThird})))
        If blnIdentity Then
            ' Identity keys must come out in list order after the earlier save of tFirst, e.g. 1,
            ' 2, 3. Records without identity keys skip this check.
            Assert.True(Key(tFirst) < Key(tSecond) AndAlso Key(tSecond) < Key(tThird))
        End If
        Assert.Equal(CDec(3), CDec(Value(LoadByID(tThird))))
        Assert.Equal(CDec(12), CDec(Value(LoadByID(tFirst))))

        ' Sync makes the table match the list. tSecond and tThird are unchanged since the bulk
        ' Save, so there are no inserts or updates. The row of tFirst is absent from the list, so
        ' it is the one delete.
        Assert.Equal({0, 0, 1}, Counts(SyncList(New List(Of T) From {tSecond, tThird})))
        Assert.Null(LoadByID(tFirst))
        ' Delete returns the number of rows removed, here both remaining records, which leaves the
        ' table empty for the count check.
        Assert.Equal(2, DeleteList(New List(Of T) From {tSecond, tThird}))
        Assert.Equal(0, GetCount())
    End Sub

    <Fact>
    Public Sub IntIdentity_UnitOfMeasure()
        Using sc = Open()
            ' Each record's value is its description text, so record 2 holds "2". The int identity
            ' key lets RoundTrip check key order.
            RoundTrip(Function(i) New DbSmsUnitOfMeasure With {.UnitOfMeasureDescription = CStr(i), .UnitOfMeasureActive = True},
                      Function(r) r.UnitOfMeasureDescription, Sub(r, v) r.UnitOfMeasureDescription = CStr(v), Function(r) r.UnitOfMeasureID,
                      Function(r) DbSmsUnitOfMeasure.LoadByID(r.UnitOfMeasureID, sc), Function(l) DbSmsUnitOfMeasure.Save(l, sc),
                      Function(l) DbSmsUnitOfMeasure.Sync(l, sc), Function(l) DbSmsUnitOfMeasure.Delete(l, sc), Function() DbSmsUnitOfMeasure.GetCount(sc), sc, True)
        End Using
    End Sub

    <Fact>
    Public Sub BigIntIdentity_Sale()
        ' Sales are in the IXRORIO database, so Open picks its connection string.
        Using sc = Open(blnIxrorio:=True)
            RoundTrip(Function(i) New DbIxrorioSale With {.SaleDateTime = #2024-05-01#, .SaleInvoiceNumber = CStr(i)},
                      Function(r) r.SaleInvoiceNumber, Sub(r, v) r.SaleInvoiceNumber = CStr(v), Function(r) r.SaleID,
                      Function(r) DbIxrorioSale.LoadByID(r.SaleID, sc), Function(l) DbIxrorioSale.Save(l, sc),
                      Function(l) DbIxrorioSale.Sync(l, sc), Function(l) DbIxrorioSale.Delete(l, sc), Function() DbIxrorioSale.GetCount(sc), sc, True)
        End Using
    End Sub

    <Fact>
    Public Sub ClientGuid_Country()
        Using sc = Open()
            ' False skips the key-order check, so only saving and loading by CountryID is
            ' exercised.
            RoundTrip(Function(i) New DbSmsCountry With {.CountryName = CStr(i), .CountryIsActive = True},
                      Function(r) r.CountryName, Sub(r, v) r.CountryName = CStr(v), Function(r) r.CountryID,
                      Function(r) DbSmsCountry.LoadByID(r.CountryID, sc), Function(l) DbSmsCountry.Save(l, sc),
                      Function(l) DbSmsCountry.Sync(l, sc), Function(l) DbSmsCountry.Delete(l, sc), Function() DbSmsCountry.GetCount(sc), sc, False)
        End Using
    End Sub

    <Fact>
    Public Sub UnsetText_CXmlOrder()
        Using sc = Open()
            ' Only OrderID is set. Save must still write the row and fill CXmlOrderID, which the
            ' load below uses.
            Dim coOrder As New Valtatia.SMSOrders.Data.DbSmsCXmlOrder With {.OrderID = 5}
            coOrder.Save(sc)
            Dim coLoaded = Valtatia.SMSOrders.Data.DbSmsCXmlOrder.LoadByID(coOrder.CXmlOrderID, sc)
            Assert.Equal(5, coLoaded.OrderID)
            ' The payload was never assigned, so it must come back as Nothing.
            Assert.Null(coLoaded.CXmlSourceOrderPayload)
        End Using
    End Sub

    <Fact>
    Public Sub CompositeKey_SpecialProduct()
        Using sc = Open()
            ' Every record shares SpecialID 7 and differs by ProductID, so the pair forms each
            ' key. SpecialPrice equals i, so record 1 goes 1, then 11, then 12.
            RoundTrip(Function(i) New DbSmsSpecialProduct With {.SpecialID = 7, .ProductID = i, .SpecialPrice = i},
                      Function(r) r.SpecialPrice, Sub(r, v) r.SpecialPrice = CDec(v), Function(r) r.ProductID,
                      Function(r) DbSmsSpecialProduct.LoadByID(r.SpecialID, r.ProductID, sc), Function(l) DbSmsSpecialProduct.Save(l, sc),
                      Function(l) DbSmsSpecialProduct.Sync(l, sc), Function(l) DbSmsSpecialProduct.Delete(l, sc), Function() DbSmsSpecialProduct.GetCount(sc), sc, False)
        End Using
    End Sub

    <Fact>
    Public Sub NVarCharKey_IxrorioProduct()
        Using sc = Open(blnIxrorio:=True)
            ' The text key is built from i, e.g. "P3" for record 3, so each record gets its own
            ' key without an identity column.
            RoundTrip(Function(i) New DbIxrorioProduct With {.ProductCode = "P" & i, .ProductDescription = CStr(i), .ProductGeneralStatement = ""},
                      Function(r) r.ProductDescription, Sub(r, v) r.ProductDescription = CStr(v), Function(r) r.ProductCode,
                      Function(r) DbIxrorioProduct.LoadByID(r.ProductCode, sc), Function(l) DbIxrorioProduct.Save(l, sc),
                      Function(l) DbIxrorioProduct.Sync(l, sc), Function(l) DbIxrorioProduct.Delete(l, sc), Function() DbIxrorioProduct.GetCount(sc), sc, False)
        End Using
    End Sub

    <Fact>
    Public Sub Order_Finders()
        Using sc = Open()
            ' Builds and saves one order. Every order gets the same dates and source, so only the
            ' account, credit reference, flags and company vary.
            Dim NewOrder = Function(strAccount As String, strCreditOf As String, blnInactive As Boolean, blnPrinted As Boolean, intCompany As Integer)
                               Dim dbOrder As New DbSmsOrder With {.CompanyID = intCompany, .OrderAccountID = strAccount, .CreditInvoiceNum = strCreditOf, .OrderInactive = blnInactive,
                                   .OrderPrinted = blnPrinted, .OrderUploaded = False, .OrderedDate = #2024-05-01 10:30#, .OrderCheckoutDate = #2024-05-02#, .OrderSource = "CaterCare"}
                               dbOrder.Save(sc)
                               Return dbOrder
                           End Function
            Dim dbInvoice = NewOrder("INV1", "", True, True, 5)
            NewOrder("INV2", "", False, True, 5)
            NewOrder("INV3", "", True, True, 6)
            Dim dbCredit = NewOrder("CR1", "INV1", True, False, 5)
            ' These rows tie supplier 42 to INV1 and INV2, and supplier 43 to INV3. The offsets
            ' assume the three orders received consecutive IDs in the order they were saved above.
            Exec(sc, "INSERT INTO [CaterCareProcessedFile] ([FileType], [Supplier], [OrderID]) VALUES (1, 42, " & dbInvoice.OrderID & "), (1, 42, " & (dbInvoice.OrderID + 1) & "), (1, 43, " & (dbInvoice.OrderID + 2) & ")")

            Assert.Equal(dbCredit.OrderID, DbSmsOrder.LoadByOrderAccountID("CR1", sc).OrderID)
            ' INV2 is also tied to supplier 42 and differs from INV1 only in OrderInactive, so
            ' INV1 alone is returned.
            Assert.Equal({dbInvoice.OrderID}, DbSmsOrder.LoadOrdersReadyForUpload(42, sc).Select(Function(o) o.OrderID))
            ' CR1 has no processed-file row of its own. It points to INV1 through
            ' CreditInvoiceNum.
            Assert.Equal({dbCredit.OrderID}, DbSmsOrder.LoadCreditNotesReadyForUpload(42, sc).Select(Function(o) o.OrderID))
            ' Company 5 holds INV1, INV2 and CR1, giving 3. INV3 belongs to company 6 and drops
            ' out.
            Assert.Equal(3, DbSmsOrder.Search(#2024-05-01#, Nothing, 5, Nothing, "CaterCare", Nothing, sc).Count)
            ' Searching by the checkout day finds nothing, so the date argument is matched against
            ' the ordered date.
            Assert.Empty(DbSmsOrder.Search(#2024-05-02#, Nothing, Nothing, Nothing, Nothing, Nothing, sc))

            dbInvoice.OrderUploaded = True
            dbInvoice.Save(sc)
            ' Marking INV1 uploaded is enough to take it off the ready list.
            Assert.Empty(DbSmsOrder.LoadOrdersReadyForUpload(42, sc))

            ' The import saves and deletes lines in bulk; Search hands orders back through ToSmsOrder.
            Dim lstLines As New List(Of DbSmsOrderDetail) From {New DbSmsOrderDetail With {.OrderID = dbInvoice.OrderID, .ProductID = 1, .ItemUnitPrice = 2.5D, .ItemQuantity = 3},
                                                                New DbSmsOrderDetail With {.OrderID = dbInvoice.OrderID, .ProductID = 2, .ItemUnitPrice = 1D, .ItemQuantity = 1}}
            Assert.Equal(2, DbSmsOrderDetail.Save(lstLines, sc).Inserted)
            ' Bulk Save writes the new identity keys back into the objects, ascending in list
            ' order.
            Assert.True(lstLines(0).OrderDetailsID > 0 AndAlso lstLines(1).OrderDetailsID > lstLines(0).OrderDetailsID)
            Dim soOrder = DbSmsOrder.Search(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, sc).Single(Function(o) o.OrderID = dbInvoice.OrderID).ToSmsOrder(DbSmsOrderDetail.LoadByOrderID(dbInvoice.OrderID, sc))
            Assert.Equal("INV1", soOrder.InvoiceNumber)
            ' Sorted so the check does not depend on the order in which lines come back.
            Assert.Equal({1, 2}, soOrder.OrderItems.Select(Function(i) i.ProductID).OrderBy(Function(i) i))
            Assert.Equal(1, DbSmsOrderDetail.Delete(lstLines.Take(1).ToList, sc))
            ' Deleting the first line leaves one row for the order.
            Assert.Single(DbSmsOrderDetail.LoadAllByOrderID(dbInvoice.OrderID, sc))
        End Using
    End Sub

    <Fact>
    Public Sub Product_PriceLevels()
        Using sc = Open()
            ' Rows are written directly. Product A is active and has only price level 3 set.
            ' Product B is inactive and has no level price.
            Exec(sc, "INSERT INTO [Product] ([ProductID], [ProductPLUCode], [ProductInactive], [ProductPrice], [ProductWeightBased], [PriceLvl3]) VALUES (1, 'A', 0, 5, 0, 4.5), (2, 'B', 1, 6, 0, NULL)")
            Dim dbActive = DbSmsProduct.LoadAllActive(sc).Single
            Assert.Equal("A", dbActive.ProductPLUCode)
            Assert.True(dbActive.PriceLevelExists(3))
            ' PriceLvl2 was left out of the insert, so level 2 does not exist for A.
            Assert.False(dbActive.PriceLevelExists(2))
            Assert.Equal(4.5D, dbActive(3))
            Assert.Equal(4.5D, dbActive.ProductPricingLevel(3))
            ' Level 11 reads as 0 instead of failing.
            Assert.Equal(0D, dbActive(11))
            Assert.Equal("B", DbSmsProduct.LoadAllInActive(sc).Single.ProductPLUCode)
        End Using
    End Sub

End Class
