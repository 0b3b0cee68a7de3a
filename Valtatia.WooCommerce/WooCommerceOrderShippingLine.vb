Imports Newtonsoft.Json

''' <summary>
''' In the debugger an instance shows its ID and method title, for example "3: Flat rate".
''' </summary>
<DebuggerDisplay("{ID}: {MethodTitle}")>
Public Class WooCommerceOrderShippingLine

  <JsonProperty("id")>
  Public Property ID As Integer

  <JsonProperty("method_id")>
  Public Property MethodID As String

  <JsonProperty("method_title")>
  Public Property MethodTitle As String

  <JsonIgnore>
  Public ReadOnly Property TotalInc As Decimal
    Get
      ' Computed and not serialized. For example, 5.00 plus 1.05 tax gives 6.05.
      Return Me.TotalEx + Me.TotalTax
    End Get
  End Property

  ''' <summary>
  ''' The JSON "total" is taken as the amount before tax, and TotalInc adds TotalTax to it.
  ''' </summary>
  <JsonProperty("total")>
  Public Property TotalEx As Decimal

  ''' <summary>
  ''' Tax is read separately from "total_tax", so it stays apart from TotalEx.
  ''' </summary>
  <JsonProperty("total_tax")>
  Public Property TotalTax As Decimal

End Class
