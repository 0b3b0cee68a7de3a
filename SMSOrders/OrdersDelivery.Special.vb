Imports System.Data.SqlClient

Namespace Global.Valtatia.SMSOrders
Partial Public Class DbSmsOrderDelivery

   ' ============================================================================
   ' (GET JOIN) methods
   ' ============================================================================


   Public Shared Function LoadByOrderID(ByVal intOrderID As Integer, _
                                        ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbSmsOrderDelivery

      'Load the command
      Using cmdToExecute As SqlCommand = DbSmsOrderDelivery.CreateSelect( _
                                         New String() {"[OrderID] = @OrderID"}, _
                                         New SqlParameter() {DbSmsOrderDelivery.CreateParam("@OrderID", SqlDbType.Int, intOrderID)}, _
                                         Nothing, scConnection, stTransaction)

         ' Execute query
         Return DbSmsOrderDelivery.LoadFromCommand(cmdToExecute)

      End Using

   End Function

End Class
End Namespace
