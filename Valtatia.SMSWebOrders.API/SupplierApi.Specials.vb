' Loads and saves a supplier's specials through the remote service and keeps each item's IsNew and
' IsDirty flags in step with the server. Loading checks the session, fetches every special, clears
' the flags on each special and its products, and copies them into a new data source. Saving
' checks the session, sends remove calls for deleted specials, then uploads new or changed ones,
' reporting progress after each call. Every request carries the stored session key, and the
' last-request time is updated after each call.
Imports Newtonsoft.Json

Partial Public Class SupplierApi
    Implements IDisposable

#Region "Specials"

    Public Async Function LoadSpecialsAsync() As Task(Of SMSDataSource(Of Supplier_Special))
        Dim sdsSpecials As New SMSDataSource(Of Supplier_Special)()

        Await CheckSessionAsync()
        ReportProgress("Downloading specials")

        ' GetAllSpecialsAsync has already cleared the change flags, so the data source starts with
        ' every item marked unchanged.
        For Each sSpecial In Await GetAllSpecialsAsync()
            sdsSpecials.Add(sSpecial)
        Next

        Return sdsSpecials
    End Function

    Public Async Function SaveSpecialsAsync(sdsSpecials As SMSDataSource(Of Supplier_Special)) As Task

        Await CheckSessionAsync()
        Await SaveDeletedSpecialsAsync(sdsSpecials)
        Await SaveChangedSpecialsAsync(sdsSpecials)

    End Function

    Private Async Function SaveDeletedSpecialsAsync(sdsSpecials As SMSDataSource(Of Supplier_Special)) As Task

        If sdsSpecials.DeletedItems.Count > 0 Then

            Dim listSpecials As New List(Of Supplier_Special)
            Dim cntSaved As Integer = 0

            For Each company In sdsSpecials.DeletedItems

                ' Specials still marked IsNew are dropped without a remove call; only previously
                ' saved ones are sent for removal.
                If company.IsNew = False Then listSpecials.Add(company)

            Next

            ReportProgress("Deleting specials", cntSaved, listSpecials.Count)

            For Each special In listSpecials

                Await RemoveSpecialAsync(special.SpecialID)

                cntSaved += 1
                ReportProgress("Deleting specials", cntSaved, listSpecials.Count)

            Next

            ' The list is cleared only after every remove call succeeds; if one throws, all
            ' deleted items remain, so the next save sends them all again, including ones already
            ' removed.
            sdsSpecials.DeletedItems.Clear()

        End If

    End Function

    Private Async Function SaveChangedSpecialsAsync(sdsCompanies As SMSDataSource(Of Supplier_Special)) As Task

        Dim listSpecials As New List(Of Supplier_Special)
        Dim cntSaved As Integer = 0

        For Each special In sdsCompanies
            ' Or evaluates both flags, but the result is the same as with OrElse, since reading a
            ' flag has no side effect.
            If special.IsNew Or special.IsDirty Then
                listSpecials.Add(special)
            End If
        Next

        If listSpecials.Count > 0 Then
            ' Progress starts at 0 of the total and advances after each upload; nothing is
            ' reported when no special has changed.
            ReportProgress("Uploading specials", cntSaved, listSpecials.Count)

            For Each special In listSpecials
                Await PutSpecialAsync(special)

                cntSaved += 1
                ReportProgress("Uploading specials", cntSaved, listSpecials.Count)
            Next
        End If
    End Function

    Private Async Function PutSpecialAsync(sSpecial As Supplier_Special) As Task

        Dim request As New SupplierSpecialPutRequest()
        Dim response As ApiResponse

        request.SessionKey = m_strSessionKey
        request.Special = sSpecial

        ' The response is not inspected; the flags below are cleared only when ProcessAsync
        ' returns without throwing.
        response = Await ProcessAsync(Of ApiResponse)(m_strBaseUri, "supplier/special/put", request)

        m_dtLastRequestUtc = DateTime.UtcNow

        ' Product flags are cleared together with the special's own flags, so a later save will
        ' not upload this special again until it or a product changes.
        For Each pd In sSpecial.Products
            pd.IsNew = False
            pd.IsDirty = False
        Next

        sSpecial.IsNew = False
        sSpecial.IsDirty = False

    End Function

    Private Async Function GetAllSpecialsAsync() As Task(Of List(Of Supplier_Special))

        Dim request As New SupplierSpecialGetAllRequest
        Dim response As SupplierSpecialGetAllResponse

        request.SessionKey = m_strSessionKey

        response = Await ProcessAsync(Of SupplierSpecialGetAllResponse)(m_strBaseUri, "supplier/special/getall", request)

        m_dtLastRequestUtc = DateTime.UtcNow

        For Each sp In response.Specials

            For Each pd In sp.Products
                pd.IsNew = False
                pd.IsDirty = False
            Next

            sp.IsNew = False
            sp.IsDirty = False

        Next

        Return response.Specials

    End Function

    Private Async Function RemoveSpecialAsync(intSpecialID As Integer) As Task

        Dim request As New SupplierSpecialRemoveRequest()
        Dim response As ApiResponse

        request.SessionKey = m_strSessionKey
        request.SpecialID = intSpecialID

        response = Await ProcessAsync(Of ApiResponse)(m_strBaseUri, "supplier/special/remove", request)

        m_dtLastRequestUtc = DateTime.UtcNow

    End Function

#End Region

End Class
