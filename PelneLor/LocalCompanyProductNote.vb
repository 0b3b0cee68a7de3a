''' <summary>
''' Builds a lookup of company-product notes keyed by note GUID, in a synchronous form and an
''' asynchronous form that follow the same steps. Each loader reads every note and the companies and
''' products returned by the inactive loaders, then indexes those companies and products by ID. It
''' drops any note whose company or product ID appears in those indexes and copies the remaining
''' notes into LocalCompanyProductNote values.
''' </summary>
Public Class LocalCompanyProductNote
    Public Property CompanyID As Integer
    Public Property ProductID As Integer
    Public Property Note As String

    ''' <summary>
    ''' Loads notes, inactive companies and inactive products in that order on the given connection,
    ''' then filters the notes and returns them keyed by CompanyProductNoteID; the result is empty
    ''' when no note survives the filters.
    ''' </summary>
    Public Shared Function LoadByDictionary(scSmsConnection As SqlClient.SqlConnection) As Dictionary(Of Guid, LocalCompanyProductNote)
        Dim result As New Dictionary(Of Guid, LocalCompanyProductNote)
        Dim notes As List(Of DbSmsCompanyProductNote) = DbSmsCompanyProductNote.LoadAll(scSmsConnection, Nothing)
        Dim companies As List(Of DbSmsCompany) = DbSmsCompany.LoadAllInactive(scSmsConnection, Nothing)
        Dim productes As List(Of DbSmsProduct) = DbSmsProduct.LoadAllInActive(scSmsConnection, Nothing)
        Dim dicCompany As New Dictionary(Of Integer, DbSmsCompany)
        Dim dicProduct As New Dictionary(Of Integer, DbSmsProduct)
        ' When two records share an ID, the first one loaded is kept, and the ContainsKey check
        ' stops Add from throwing on the duplicate key.
        For Each item In companies
            If Not dicCompany.ContainsKey(item.CompanyID) Then
                dicCompany.Add(item.CompanyID, item)
            End If
        Next
        For Each item In productes
            If Not dicProduct.ContainsKey(item.ProductID) Then
                dicProduct.Add(item.ProductID, item)
            End If
        Next
        ' Keeps only notes whose company is not in the inactive index, so with inactive companies
        ' {3} a note for company 3 is dropped while one for company 5 moves on to the product
        ' filter.
        notes = notes.Where(Function(x) Not dicCompany.ContainsKey(Convert.ToInt32(x.CompanyID.Value))).ToList()
        ' Applies the same exclusion by product ID to the notes left after the company filter, so
        ' a note stays only if neither its company nor its product is listed as inactive.
        notes = notes.Where(Function(x) Not dicProduct.ContainsKey(Convert.ToInt32(x.ProductID.Value))).ToList()
        notes.ForEach(Sub(note)
                          ' If two notes share a CompanyProductNoteID, only the first in load
                          ' order is kept; the check keeps Add from throwing.
                          If Not result.ContainsKey(note.CompanyProductNoteID) Then
                              Dim noteItem As New LocalCompanyProductNote With {
                                  .CompanyID = Convert.ToInt32(note.CompanyID.Value),
                                  .ProductID = Convert.ToInt32(note.ProductID.Value),
                                  .Note = note.Note
                                  }
                              result.Add(note.CompanyProductNoteID, noteItem)
                          End If
                      End Sub)
        Return result
    End Function
    ''' <summary>
    ''' Gives the same result as LoadByDictionary; the note and product loads are awaited, the
    ''' company load runs synchronously, and all three run one after another on the same connection.
    ''' </summary>
    Public Shared Async Function LoadByDictionaryAsync(scSmsConnection As SqlClient.SqlConnection) As Task(Of Dictionary(Of Guid, LocalCompanyProductNote))
        Dim result As New Dictionary(Of Guid, LocalCompanyProductNote)
        Dim notes As List(Of DbSmsCompanyProductNote) = Await DbSmsCompanyProductNote.LoadAllAsync(scSmsConnection, Nothing)
        Dim companies As List(Of DbSmsCompany) = DbSmsCompany.LoadAllInactive(scSmsConnection, Nothing)
        Dim productes As List(Of DbSmsProduct) = Await DbSmsProduct.LoadAllInActiveAsync(scSmsConnection, Nothing)
        Dim dicCompany As New Dictionary(Of Integer, DbSmsCompany)
        Dim dicProduct As New Dictionary(Of Integer, DbSmsProduct)
        For Each item In companies
            If Not dicCompany.ContainsKey(item.CompanyID) Then
                dicCompany.Add(item.CompanyID, item)
            End If
        Next
        For Each item In productes
            If Not dicProduct.ContainsKey(item.ProductID) Then
                dicProduct.Add(item.ProductID, item)
            End If
        Next
        ' Uses the same two-stage exclusion as the synchronous loader, first by company and then
        ' by product.
        notes = notes.Where(Function(x) Not dicCompany.ContainsKey(Convert.ToInt32(x.CompanyID.Value))).ToList()
        notes = notes.Where(Function(x) Not dicProduct.ContainsKey(Convert.ToInt32(x.ProductID.Value))).ToList()
        notes.ForEach(Sub(note)
                          If Not result.ContainsKey(note.CompanyProductNoteID) Then
                              Dim noteItem As New LocalCompanyProductNote With {
                                  .CompanyID = Convert.ToInt32(note.CompanyID.Value),
                                  .ProductID = Convert.ToInt32(note.ProductID.Value),
                                  .Note = note.Note
                                  }
                              result.Add(note.CompanyProductNoteID, noteItem)
                          End If
                      End Sub)
        Return result
    End Function
End Class
