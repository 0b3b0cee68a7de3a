''' <summary>
''' Displays a supplier's locally synced data in grids. Assigning Supplier loads the sync data and
''' binds its top-level collections to the master grids and the price-level combo box. Each
''' selection event on a master passes the current row's bound item to a private Selected property,
''' whose setter rebinds the matching detail grids. Null-conditional access lets an empty or cleared
''' selection blank those detail grids instead of throwing.
''' </summary>
Public Class frmSmsWebDataView

    Private m_swsSupplier As SMSWebSupplier
    Private m_lswosdData As LocalSyncData
    Private m_lcSelectedLocalCompany As LocalCompany
    Private m_lpSelectedLocalProduct As LocalProduct
    Private m_lsSelectedSpecial As LocalSpecial
    Private m_lpllSelectedLocalPriceListLevel As LocalPriceListLevel
    Private m_lotSelectedTemplate As LocalOrderTemplate

    Public Property Supplier As SMSWebSupplier
        Get
            Return m_swsSupplier
        End Get
        Set(value As SMSWebSupplier)
            ' Every assignment reloads, even when the same supplier is set again, and Nothing
            ' clears the master sources.
            m_swsSupplier = value
            LoadData()
        End Set
    End Property

    Private Property SelectedLocalCompany As LocalCompany
        Get
            Return m_lcSelectedLocalCompany
        End Get
        Set(value As LocalCompany)
            m_lcSelectedLocalCompany = value
            ' With no company selected, ?. yields Nothing for all three sources, so every company
            ' detail grid is emptied together.
            dgvCompanyAssignedProducts.DataSource = m_lcSelectedLocalCompany?.AssignedProducts
            dgvCompanyPriceExceptions.DataSource = m_lcSelectedLocalCompany?.PriceExceptions
            dgvCompanyLinkedCompanies.DataSource = m_lcSelectedLocalCompany?.LinkedCompanies
        End Set
    End Property

    Private Property SelectedLocalProduct As LocalProduct
        Get
            Return m_lpSelectedLocalProduct
        End Get
        Set(value As LocalProduct)
            m_lpSelectedLocalProduct = value
            dgvProductUnitsOfMeasure.DataSource = m_lpSelectedLocalProduct?.ProductUnitsOfMeasure
        End Set
    End Property

    Private Property SelectedSpecial As LocalSpecial
        Get
            Return m_lsSelectedSpecial
        End Get
        Set(value As LocalSpecial)
            m_lsSelectedSpecial = value
            dgvSpecialCompanies.DataSource = m_lsSelectedSpecial?.Companies
            dgvSpecialProducts.DataSource = m_lsSelectedSpecial?.Products
        End Set
    End Property

    Private Property SelectedLocalPriceListLevel As LocalPriceListLevel
        Get
            Return m_lpllSelectedLocalPriceListLevel
        End Get
        Set(value As LocalPriceListLevel)
            m_lpllSelectedLocalPriceListLevel = value
            dgvPriceListProducts.DataSource = m_lpllSelectedLocalPriceListLevel?.Products
        End Set
    End Property

    Private Property SelectedTemplate As LocalOrderTemplate
        Get
            Return m_lotSelectedTemplate
        End Get
        Set(value As LocalOrderTemplate)
            m_lotSelectedTemplate = value
            dgvTemplateItems.DataSource = m_lotSelectedTemplate?.OrderTemplateItems
        End Set
    End Property

    ''' <summary>
    ''' Fetches a fresh snapshot through LocalSyncData.GetSyncData. When either the supplier or the
    ''' returned data is Nothing, the master sources are cleared rather than left showing a previous
    ''' supplier.
    ''' </summary>
    Private Sub LoadData()
        If m_swsSupplier IsNot Nothing Then
            m_lswosdData = LocalSyncData.GetSyncData(m_swsSupplier)
        Else
            m_lswosdData = Nothing
        End If

        If m_lswosdData IsNot Nothing Then
            ' ToList copies the dictionary values into a new list. The grid therefore reflects the
            ' data as of this load, and later dictionary changes appear only after Supplier is
            ' assigned again.
            dgvCompanies.DataSource = m_lswosdData.LocalCompanies.Values.ToList
            dgvMeasures.DataSource = m_lswosdData.LocalMeasures.Values.ToList
            dgvProducts.DataSource = m_lswosdData.LocalProducts.Values.ToList
            dgvSpecials.DataSource = m_lswosdData.LocalSpecials.Values.ToList
            ' DisplayMember is set before DataSource so the items are shown by their PriceLevel as
            ' soon as they are bound.
            cmbPriceListLevel.DisplayMember = “PriceLevel”
            cmbPriceListLevel.DataSource = m_lswosdData.LocalPriceLists.Values.ToList
            dgvTemplates.DataSource = m_lswosdData.LocalOrderTemplates.Values.ToList
        Else
            dgvCompanies.DataSource = Nothing
            dgvMeasures.DataSource = Nothing
            dgvProducts.DataSource = Nothing
            dgvSpecials.DataSource = Nothing
            cmbPriceListLevel.DataSource = Nothing
            dgvTemplates.DataSource = Nothing
        End If
    End Sub

    Private Sub dgvCompanies_SelectionChanged(sender As Object, e As EventArgs) Handles dgvCompanies.SelectionChanged
        ' CurrentRow is Nothing when the grid has no rows, which clears the details. DataBoundItem
        ' is an Object and is narrowed implicitly to LocalCompany here.
        SelectedLocalCompany = dgvCompanies.CurrentRow?.DataBoundItem
    End Sub

    Private Sub dgvProducts_SelectionChanged(sender As Object, e As EventArgs) Handles dgvProducts.SelectionChanged
        SelectedLocalProduct = dgvProducts.CurrentRow?.DataBoundItem
    End Sub

    Private Sub dgvSpecials_SelectionChanged(sender As Object, e As EventArgs) Handles dgvSpecials.SelectionChanged
        SelectedSpecial = dgvSpecials.CurrentRow?.DataBoundItem
    End Sub

    Private Sub cmbPriceListLevel_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbPriceListLevel.SelectedIndexChanged
        ' SelectedItem is Nothing when the combo box is empty or unbound, which empties the price
        ' list product grid.
        SelectedLocalPriceListLevel = cmbPriceListLevel.SelectedItem
    End Sub

    Private Sub dgvTemplates_SelectionChanged(sender As Object, e As EventArgs) Handles dgvTemplates.SelectionChanged
        ' As with the other masters, a missing current row sets the template to Nothing and clears
        ' its item grid.
        SelectedTemplate = dgvTemplates.CurrentRow?.DataBoundItem
    End Sub


End Class
