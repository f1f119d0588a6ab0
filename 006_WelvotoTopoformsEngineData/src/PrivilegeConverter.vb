Imports System.ComponentModel

''' <summary>
''' Type converter named by the privilege status properties (ObjectClassRow.Status).
''' </summary>
Public Class PrivilegeConverter
    Inherits BooleanConverter
End Class
