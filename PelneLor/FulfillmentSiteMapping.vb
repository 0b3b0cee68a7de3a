''' <summary>
''' Holds one WooSiteName-to-SMSSiteName pairing, which the debugger shows with an arrow between
''' them.
''' </summary>
<DebuggerDisplay("{WooSiteName} -> {SMSSiteName}")>
Public Class FulfillmentSiteMapping

  Public Property WooSiteName As String
  Public Property SMSSiteName As String

End Class
