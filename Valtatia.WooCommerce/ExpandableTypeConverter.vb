Imports System.ComponentModel

''' <summary>
''' Lets a property grid expand a nested model (addresses, images, categories) into its own
''' properties.
''' </summary>
Public Class ExpandableTypeConverter
    Inherits ExpandableObjectConverter

End Class
