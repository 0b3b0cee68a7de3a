' Defines database access for product rows: a structure that counts inserted, updated and deleted
' rows, a lookup that turns result-set column names into ordinals, and async methods that count,
' load and save products. The load methods build a command, optionally bound to the caller's
' transaction, and hand it to a shared loader that turns the rows into DbIxrorioProduct objects. A
' loader can read columns by index through an Ordinals built once per reader, instead of searching
' by name for every row. SaveAsync uses the object's new and dirty flags to choose between an
' insert, an update, or no work.
Imports System.Data.SqlClient
Imports System.Threading.Tasks

Partial Public Class DbIxrorioProduct
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Holds the result of a batch of changes, with Total as the sum of the other three counts.
    ''' </summary>
    Public Structure Changes
        ''' <summary>
        ''' Total is computed only in the constructor. Because the fields are public and mutable,
        ''' setting Inserted, Updated or Deleted later leaves Total unchanged.
        ''' </summary>
        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer

        ''' <summary>
        ''' Total is computed from the arguments before the fields are assigned, so it reflects
        ''' exactly the values passed in. For example, New(2, 3, 1) gives Inserted 2, Updated 3,
        ''' Deleted 1 and Total 6.
        ''' </summary>
        Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub

    End Structure

    Partial Public NotInheritable Class Ordinals
        ''' <summary>
        ''' Finds the position of each expected product column in the reader's current result set so
        ''' rows can be read by index. Each lookup is an exact match on a lower-cased name. A column
        ''' the query did not return gets -1, so a consumer must check for -1 before reading by
        ''' index. The optional prefix lets the same mapping work for aliased columns, such as those
        ''' from a join. For example, with prefix "p_" the code looks for "p_fldproductcode".
        ''' </summary>
        Public Sub New(ByVal drReader As SqlDataReader, Optional ByVal strFieldPrefix As String = Nothing)
            ' Names are added in reader order, so a name's index in this list equals its ordinal
            ' in the reader.
            Dim lstFieldNames As New System.Collections.Generic.List(Of String)
            For i As Integer = 0 To drReader.FieldCount - 1
                ' Only the column names are lower-cased, not the prefix. A prefix must therefore
                ' already be lower case, or none of its columns are found. When two columns share
                ' a name, IndexOf returns the first one.
                lstFieldNames.Add(drReader.GetName(i).ToLower)
            Next
            ' A Nothing prefix becomes an empty string, so the plain names are searched. For
            ' example, if fldProductCode is the reader's first column, FieldProductCode becomes 0.
            FieldProductCode = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductcode"))
            FieldProductEANBarcode = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproducteanbarcode"))
            FieldProductGeneralStatement = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductgeneralstatement"))
            FieldProductDescription = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductdescription"))
            FieldProductFixWeight = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductfixweight"))
            FieldProductMinWeight = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductminweight"))
            FieldProductMaxWeight = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductmaxweight"))
            FieldProductMSAGrade = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductmsagrade"))
            FieldProductHungStyle = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproducthungstyle"))
            FieldMSAGrillGradeID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldmsagrillgradeid"))
            FieldMSACornGradeID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldmsacorngradeid"))
            FieldMSARoastGradeID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldmsaroastgradeid"))
            FieldMSAStirFryGradeID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldmsastirfrygradeid"))
            FieldMSASlowCookGradeID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldmsaslowcookgradeid"))
            FieldMSAThinSliceGradeID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldmsathinslicegradeid"))
            FieldProductActive = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductactive"))
            FieldProductEnterPieces = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductenterpieces"))
            FieldProductPrice = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductprice"))
            FieldProductUseExpiry = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductuseexpiry"))
            FieldProductTareWeight = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproducttareweight"))
            FieldProductTypeID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproducttypeid"))
            FieldProductTax = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproducttax"))
            FieldProductWeightBase = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductweightbase"))
            FieldSpecieCode = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldspeciecode"))
            FieldProductPackage = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductpackage"))
            FieldProductGrade = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductgrade"))
            FieldProductAccountingCode = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductaccountingcode"))
            FieldProductMinLevel = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductminlevel"))
            FieldProductValue = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductvalue"))
            FieldProductLevel = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductlevel"))
            FieldProductPieces = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductpieces"))
            ' The match is exact, so "fldproductminlevel2" and "fldproductminlevel" resolve to
            ' different columns even though one name starts with the other.
            FieldProductMinLevel2 = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductminlevel2"))
            FieldProductMaxLevel = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductmaxlevel"))
            FieldProductLevelDays = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductleveldays"))
            ' The same exact matching keeps "fldproductleveldays2" apart from
            ' "fldproductleveldays".
            FieldProductLevelDays2 = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductleveldays2"))
            FieldProductLastPrint = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductlastprint"))
            FieldProductTriger = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproducttriger"))
            FieldProductLastWarning = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductlastwarning"))
            FieldProductMaxLevel2 = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductmaxlevel2"))
            FieldProductLevelWeight = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductlevelweight"))
            FieldProductCounter = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductcounter"))
            FieldProductShelfSize = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductshelfsize"))
            FieldProductPicked = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductpicked"))
            FieldProductLocationID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductlocationid"))
            FieldProductCustCode = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductcustcode"))
            FieldProductNonInventory = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductnoninventory"))
            FieldProductPackets = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductpackets"))
            FieldProductPacked = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductpacked"))
            FieldProductPackedWeight = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductpackedweight"))
            FieldProductNutritionAllergens = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductnutritionallergens"))
            FieldProductNutritionIngredients = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductnutritioningredients"))
            FieldProductNutritionPotassium = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductnutritionpotassium"))
            FieldProductNutritionSodium = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductnutritionsodium"))
            FieldProductNutritionSugars = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductnutritionsugars"))
            FieldProductNutritionCarbTotal = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductnutritioncarbtotal"))
            FieldProductNutritionFat = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductnutritionfat"))
            FieldProductNutritionFatTotal = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductnutritionfattotal"))
            FieldProductNutritionProtein = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductnutritionprotein"))
            FieldProductNutritionEnergy = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductnutritionenergy"))
            FieldProductNutritionSize = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductnutritionsize"))
            FieldProductNutritionServes = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductnutritionserves"))
            FieldProductCategoryID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductcategoryid"))
            FieldProductCustom1 = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductcustom1"))
            FieldProductCustom2 = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductcustom2"))
            FieldProductCustom3 = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductcustom3"))
            FieldProductCustomText1 = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductcustomtext1"))
            FieldProductCustomText2 = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductcustomtext2"))
            FieldProductRetailReadyPackage = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductretailreadypackage"))
            FieldPriceRetailCost = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldpriceretailcost"))
            FieldPriceRetailPrice1 = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldpriceretailprice1"))
            FieldPriceRetailPrice2 = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldpriceretailprice2"))
            FieldPriceRetailPrice3 = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldpriceretailprice3"))
            FieldPriceRetailPrice4 = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldpriceretailprice4"))
            FieldPriceRetailPrice5 = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldpriceretailprice5"))
            FieldPriceRetailPrice6 = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldpriceretailprice6"))
            FieldProductRetailReadyDescription = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductretailreadydescription"))
            FieldProductPickedTarget = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductpickedtarget"))
            FieldProductPickedTargetWeight = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductpickedtargetweight"))
            FieldProductRetailReadyFixWeight = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductretailreadyfixweight"))
            FieldProductPiecesDependent = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductpiecesdependent"))
            FieldPriceRetailPrice7 = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldpriceretailprice7"))
            FieldPriceRetailPrice8 = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldpriceretailprice8"))
            FieldPriceRetailPrice9 = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldpriceretailprice9"))
            ' "fldpriceretailprice10" is matched whole, so it never resolves to the column for
            ' fldpriceretailprice1.
            FieldPriceRetailPrice10 = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldpriceretailprice10"))
            FieldProductHideReplenishment = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproducthidereplenishment"))
            FieldProductWarningDays = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductwarningdays"))
            FieldMSAShabuShabuGradeID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldmsashabushabugradeid"))
            FieldMSAYakinikuGradeID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldmsayakinikugradeid"))
            FieldProductFrozen = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductfrozen"))
            FieldProductExport = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductexport"))
            FieldProductCustom4 = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductcustom4"))
            FieldProductCustom5 = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductcustom5"))
            ' From here the expected column names lose the "fld" prefix, and the lookup strings
            ' follow the column names exactly. Adding "fld" to any of these would give -1.
            FieldProductIsSynch = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "productissynch"))
            FieldProductLabel = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "productlabel"))
            FieldProductPrice2 = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "productprice2"))
            FieldProductPosForeColor = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "productposforecolor"))
            FieldProductPosBackColor = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "productposbackcolor"))
            FieldProductPosSortOrder = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "productpossortorder"))
            FieldProductMinPrice = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "productminprice"))
            ' These two names also lack any "product" part, so only the given prefix, if any, is
            ' added.
            FieldPosAllowDiscount = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "posallowdiscount"))
            FieldIgnoreVariableMeasure = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "ignorevariablemeasure"))
            FieldProductGLCode = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "productglcode"))
            ' These members carry "fld" twice in their own names, but the strings searched use the
            ' ordinary single "fld" column names.
            FieldfldMSARoastCombiOvenGradeID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldmsaroastcombiovengradeid"))
            FieldfldMSASousVideDicedGradeID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldmsasousvidedicedgradeid"))
            FieldfldMSARoastCold2GradeID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldmsaroastcold2gradeid"))
            FieldfldMSARoastCold10GradeID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldmsaroastcold10gradeid"))
            ' The modified-date column is looked up like every other column. If the query leaves
            ' it out, the value is -1.
            FieldfldModifiedDate = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldmodifieddate"))
            FieldfldProductCartonTareWeight = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductcartontareweight"))
            ' These two lookups and the family barcode that follows use unprefixed names, like the
            ' group that starts with productissynch.
            FieldIntegrationSystemProductSource = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "integrationsystemproductsource"))
            FieldIntegrationSystemProductID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "integrationsystemproductid"))
            FieldProductFamilyBarcode = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "productfamilybarcode"))
            ' The last three nutrition columns go back to the "fld" naming. They are looked up the
            ' same way and resolve to -1 when absent.
            FieldfldProductNutritionTransFats = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductnutritiontransfats"))
            FieldfldProductNutritionPolyunsaturatedFats = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductnutritionpolyunsaturatedfats"))
            FieldfldProductNutritionMonounsaturatedFats = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) &
                "fldproductnutritionmonounsaturatedfats"))
        End Sub

    End Class

    ''' <summary>
    ''' Passing Nothing for both the filter and the parameters requests a count with no conditions.
    ''' The Using block ends only after the awaited scalar is returned, so the command stays alive
    ''' while it runs.
    ''' </summary>
    Public Shared Async Function GetCountAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            ' CInt converts whatever object the scalar loader returns into the Integer result. The
            ' command is disposed when the Using block exits, after the await finishes.
            Return CInt(Await LoadFromScalarAsync(scCommand))
        End Using
    End Function

    ''' <summary>
    ''' Passing Nothing for the filter, the parameters and the third array gives an unfiltered
    ''' select. The DirectCast calls give each Nothing a fixed array type, so the call binds to the
    ''' signature taking String(), SqlParameter() and String() arrays.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of System.Collections.Generic.List(Of DbIxrorioProduct))
        ' The optional transaction is passed to the command builder so the read can join work the
        ' caller has already started on the same connection.
        Using scCommand As SqlCommand = CreateSelect(DirectCast(Nothing, String()), DirectCast(Nothing, SqlParameter()), DirectCast(Nothing, String()), scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Looks up a single product by its code through a parameterised WHERE clause. The code is sent
    ''' as a VarChar parameter rather than placed in the SQL text, so quotes or brackets in the
    ''' value do not change the statement.
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(ByVal strProductCode As String, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbIxrorioProduct)
        ' The filter text and the parameter name must match exactly. The single-element arrays
        ' pair the condition "[fldProductCode] = @fldProductCode" with the parameter CreateParam
        ' creates.
        Using scCommand As SqlCommand = CreateSelect(New String() {"[fldProductCode] = @fldProductCode"}, New SqlParameter() {CreateParam("@fldProductCode", SqlDbType.VarChar, strProductCode)}, DirectCast(Nothing, String()), scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Writes this object to the database only when needed. A new object is inserted, an existing
    ''' changed object is updated, and an object that is neither new nor dirty causes no database
    ''' call. The connection and optional transaction are passed to the command builders, so the
    ''' save can commit or roll back with the caller's other work.
    ''' </summary>
    Public Async Function SaveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        ' The new flag is checked first, so a new object is inserted even when it is also marked
        ' dirty.
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                ' Parameter values are taken from the object's current state just before
                ' execution, so changes made before this call are included.
                SetParamsInsert(scCommand)
                ' If the insert throws, the lines below are skipped. The object then stays marked
                ' new, and the next SaveAsync tries the insert again.
                Await scCommand.ExecuteNonQueryAsync()
                ' Clearing the new flag makes any later save of this object take the update branch
                ' instead of inserting a second row.
                m_blnIsNew = False
                ' Clearing the dirty flag means a later SaveAsync with no further changes does
                ' nothing.
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            ' This branch runs only for objects loaded or saved earlier whose values have changed
            ' since.
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                ' As with the insert, an exception here leaves both flags unchanged, so the object
                ' is still considered dirty and can be saved again.
                Await scCommand.ExecuteNonQueryAsync()
                m_blnIsNew = False
                ' Both flags end false after a successful update, the same state as after a
                ' successful insert.
                m_blnIsDirty = False
            End Using
        End If
    End Function

End Class
