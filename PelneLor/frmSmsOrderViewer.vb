Imports Valtatia.SMSOrders.Data

Public Class frmSmsOrderViewer

    Private _order As SMSOrder
    Private _orderHeaderDataTable As DataTable
    Private _orderHeaderDeliveryDetailsDataTable As DataTable
    Private _orderItemsDataTable As DataTable

    ''' <summary>
    ''' Every assignment rebuilds all three grids from the new order.
    ''' </summary>
    Public Property SMSOrder As SMSOrder
        Get
            Return _order
        End Get
        Set(value As SMSOrder)
            ' Set form datasource
            _order = value

            ' Update Display
            UpdateOrderDisplay()
        End Set
    End Property

    Private Sub UpdateOrderDisplay()
        ' Reset the data source
        dgvOrderHeader.DataSource = Nothing
        ' Grids are detached before their tables are disposed so none stays bound to a disposed
        ' table.
        dgvOrderHeaderDeliveryDetails.DataSource = Nothing
        dgvOrderItems.DataSource = Nothing

        ' Dispose of data tables
        If _orderHeaderDataTable IsNot Nothing Then
            _orderHeaderDataTable.Dispose()
            _orderHeaderDataTable = Nothing
        End If
        If _orderHeaderDeliveryDetailsDataTable IsNot Nothing Then
            _orderHeaderDeliveryDetailsDataTable.Dispose()
            _orderHeaderDeliveryDetailsDataTable = Nothing
        End If
        If _orderItemsDataTable IsNot Nothing Then
            _orderItemsDataTable.Dispose()
            _orderItemsDataTable = Nothing
        End If

        ' Abort if no data
        If _order Is Nothing Then Exit Sub

        ' Get the datatables 
        _orderHeaderDataTable = ConvertDataModelToTable(_order)
        _orderHeaderDeliveryDetailsDataTable = ConvertDataModelToTable(_order.DeliveryDetails)
        _orderItemsDataTable = ConvertDataModelListToTable(_order.OrderItems)

        ' Update datasources
        dgvOrderHeader.DataSource = _orderHeaderDataTable
        dgvOrderHeaderDeliveryDetails.DataSource = _orderHeaderDeliveryDetailsDataTable
        dgvOrderItems.DataSource = _orderItemsDataTable
    End Sub

    ''' <summary>
    ''' Builds a table holding exactly one row, used for the header and its delivery details.
    ''' </summary>
    Private Function ConvertDataModelToTable(Of T)(model As T) As DataTable
        ' Get a table populated with the model fields
        Dim table As DataTable = CreateDataTableFromModel(Of T)()

        ' Add the data row from the object
        AddModelRecordToDataTable(Of T)(model, table)

        ' Return the table
        Return table
    End Function

    Private Function ConvertDataModelListToTable(Of T)(modelList As List(Of T)) As DataTable
        ' Get a table populated with the model fields
        Dim table As DataTable = CreateDataTableFromModel(Of T)()

        ' Add the table rows
        For Each record As T In modelList
            AddModelRecordToDataTable(Of T)(record, table)
        Next

        ' Return the table
        Return table
    End Function

    Private Function CreateDataTableFromModel(Of T)() As DataTable
        ' Assign a data table
        Dim table As New DataTable

        ' Columns come from the declared type T, not the runtime type of the record.
        For Each prop As System.Reflection.PropertyInfo In GetType(T).GetProperties()
            ' ExtraFields never becomes a fixed column; its entries are added as their own columns
            ' per record in AddModelRecordToDataTable.
            If prop.Name <> ("ExtraFields") Then
                ' A DataColumn cannot be typed as Nullable, so the underlying type is used, e.g.
                ' Integer? becomes Integer; a null value is stored as DBNull.
                table.Columns.Add(prop.Name, If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType))
            End If
        Next

        ' Return the table
        Return table
    End Function

    Private Sub AddModelRecordToDataTable(Of T)(record As T, dataTable As DataTable)
        ' Get the properties
        Dim properties() As System.Reflection.PropertyInfo = GetType(T).GetProperties()

        ' Find the "ExtraFields" property
        Dim extraFieldsProperty = properties.FirstOrDefault(Function(p) p.Name = "ExtraFields" AndAlso p.PropertyType Is GetType(List(Of SMSExtraField)))

        Dim extraFields As List(Of SMSExtraField)

        ' If the property exists, add its FieldNames to the DataTable
        If extraFieldsProperty IsNot Nothing Then
            ' Get the extra fields list
            extraFields = DirectCast(extraFieldsProperty.GetValue(record), List(Of SMSExtraField))

            ' Add new columns for each ExtraField FieldName if they don't already exist
            For Each extraField As SMSExtraField In extraFields
                ' Columns grow as records are read, so rows added before a field first appears
                ' hold DBNull in that column.
                If Not dataTable.Columns.Contains(extraField.FieldName) Then
                    dataTable.Columns.Add(extraField.FieldName, GetType(String)) ' Types don't matter here, since we're only displaying the values
                End If
            Next
        End If

        ' Assign a new data row
        Dim row As DataRow = dataTable.NewRow()

        ' Loop the properties to assign the values to the datarow
        For Each prop As System.Reflection.PropertyInfo In properties
            ' Check if the property is the "ExtraFields" property
            If prop.Name = "ExtraFields" AndAlso prop.PropertyType Is GetType(List(Of SMSExtraField)) Then
                ' Populate the dynamic fields from "ExtraFields.FieldValue"
                For Each extraField As SMSExtraField In DirectCast(prop.GetValue(record), List(Of SMSExtraField))
                    row(extraField.FieldName) = If(extraField.FieldValue, DBNull.Value)
                Next
            Else
                ' Populate normal fields
                row(prop.Name) = If(prop.GetValue(record), DBNull.Value)
            End If
        Next

        ' Add the new row to the table
        dataTable.Rows.Add(row)
    End Sub

End Class
