''' <summary>
''' Represents one unit of measure that a product can be sold in, with its multiplier and optional
''' min, max and step amounts. Load and LoadAsync read every product-unit row, turn each one whose
''' unit is known into an instance, and group the results by product ID. The unit dictionary must be
''' loaded before either method is called, because it decides which rows are kept and it supplies
''' the shared LocalUnitOfMeasure objects.
''' </summary>
<DebuggerDisplay("ID:{ProductID}, Unit:{UnitOfMeasure.Name}, Mult:{Multiplier}")> _
Public Class LocalProductUnitOfMeasure
#Region " Properties "
   Public ReadOnly Property ProductID As Integer
   Public ReadOnly Property UnitOfMeasure As LocalUnitOfMeasure
   Public ReadOnly Property Multiplier As Decimal
   Public ReadOnly Property ProductUomMin As Nullable(Of Decimal)
   Public ReadOnly Property ProductUomMax As Nullable(Of Decimal)
   Public ReadOnly Property ProductUomStep As Nullable(Of Decimal)
#End Region
#Region " Constructors "
   Public Sub New(intProductID As Integer, ByVal luomMeasure As LocalUnitOfMeasure, decMultiplier As Decimal, ByVal decProductUomMin As Decimal?, ByVal decProductUomMax As Decimal?, ByVal decProductUomStep As Decimal?)
      Me.ProductID = intProductID
      Me.UnitOfMeasure = luomMeasure
      Me.Multiplier = decMultiplier
      ' Nullable limits are stored exactly as given, so Nothing passes through and callers must
      ' check HasValue.
      _ProductUomMin = decProductUomMin
      _ProductUomMax = decProductUomMax
      _ProductUomStep = decProductUomStep
   End Sub
#End Region
#Region " Shared methods "
   Public Shared Function Load(ByVal scSmsConnection As SqlClient.SqlConnection, dicLocalUnitsOfMeasure As Dictionary(Of Integer, LocalUnitOfMeasure)) As Dictionary(Of Integer, List(Of LocalProductUnitOfMeasure))
      Dim dicUomsPerProduct As New Dictionary(Of Integer, List(Of LocalProductUnitOfMeasure))
      For Each dbspuomUom As DbSmsProductUnitOfMeasure In DbSmsProductUnitOfMeasure.LoadAll(scSmsConnection, Nothing)
         ' Rows whose unit ID is missing from the dictionary are skipped without notice. A product
         ' whose units are all unknown therefore gets no key at all, rather than an empty list.
         If dicLocalUnitsOfMeasure.ContainsKey(dbspuomUom.UnitOfMeasureID) Then
            ' The first row for a product creates its list, and later rows append to it in the
            ' order LoadAll returns them. For example, rows (5, kg), (5, box) and (7, kg) give {5:
            ' [kg, box], 7: [kg]}.
            If dicUomsPerProduct.ContainsKey(dbspuomUom.ProductID) Then
               dicUomsPerProduct(dbspuomUom.ProductID).Add(New LocalProductUnitOfMeasure(dbspuomUom.ProductID, dicLocalUnitsOfMeasure(dbspuomUom.UnitOfMeasureID), dbspuomUom.ProductUnitOfMeasureMultiplier, dbspuomUom.ProductUomMin, dbspuomUom.ProductUomMax, dbspuomUom.ProductUomStep))
            Else
               dicUomsPerProduct.Add(dbspuomUom.ProductID, New List(Of LocalProductUnitOfMeasure)({New LocalProductUnitOfMeasure(dbspuomUom.ProductID, dicLocalUnitsOfMeasure(dbspuomUom.UnitOfMeasureID), dbspuomUom.ProductUnitOfMeasureMultiplier, dbspuomUom.ProductUomMin, dbspuomUom.ProductUomMax, dbspuomUom.ProductUomStep)}))
            End If
         End If
      Next
      ' The result is an empty dictionary when there are no rows or none of them match a known
      ' unit.
      Return dicUomsPerProduct
   End Function

   Public Shared Async Function LoadAsync(ByVal scSmsConnection As SqlClient.SqlConnection, dicLocalUnitsOfMeasure As Dictionary(Of Integer, LocalUnitOfMeasure)) As Task(Of Dictionary(Of Integer, List(Of LocalProductUnitOfMeasure)))
      Dim dicUomsPerProduct As New Dictionary(Of Integer, List(Of LocalProductUnitOfMeasure))
      ' This repeats Load step for step, so any change to the filtering or grouping must be made
      ' in both methods.
      For Each dbspuomUom As DbSmsProductUnitOfMeasure In Await DbSmsProductUnitOfMeasure.LoadAllAsync(scSmsConnection, Nothing)
         If dicLocalUnitsOfMeasure.ContainsKey(dbspuomUom.UnitOfMeasureID) Then
            If dicUomsPerProduct.ContainsKey(dbspuomUom.ProductID) Then
               dicUomsPerProduct(dbspuomUom.ProductID).Add(New LocalProductUnitOfMeasure(dbspuomUom.ProductID, dicLocalUnitsOfMeasure(dbspuomUom.UnitOfMeasureID), dbspuomUom.ProductUnitOfMeasureMultiplier, dbspuomUom.ProductUomMin, dbspuomUom.ProductUomMax, dbspuomUom.ProductUomStep))
            Else
               dicUomsPerProduct.Add(dbspuomUom.ProductID, New List(Of LocalProductUnitOfMeasure)({New LocalProductUnitOfMeasure(dbspuomUom.ProductID, dicLocalUnitsOfMeasure(dbspuomUom.UnitOfMeasureID), dbspuomUom.ProductUnitOfMeasureMultiplier, dbspuomUom.ProductUomMin, dbspuomUom.ProductUomMax, dbspuomUom.ProductUomStep)}))
            End If
         End If
      Next
      Return dicUomsPerProduct
   End Function
#End Region
#Region " Methods "
   Public Overrides Function ToString() As String
      ' For example, product 12 in kg with multiplier 1.5 gives "12/kg @ 1.5".
      Return String.Format("{0}/{1} @ {2}", ProductID, UnitOfMeasure.Name, Multiplier)
   End Function
#End Region
End Class
