Imports System.ComponentModel

''' <summary>
''' Lets a property grid expand a nested model (price sets, addresses, tax lines) into its own
''' properties.
''' </summary>
Friend Class ExpandableTypeConverter
    Inherits ExpandableObjectConverter

End Class
