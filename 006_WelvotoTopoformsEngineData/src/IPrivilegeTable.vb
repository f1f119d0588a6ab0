''' <summary>
''' Cette interface spécialise une table pour les droits 
''' </summary>
Public Interface IPrivilegeTable
   Inherits ITable

   ''' <summary>
   ''' [default] is the answer used when no matching right is found. When omitted it is False.
   ''' </summary>
   Function HasPrivilege(ByVal categorie As String, ByVal type As Decimal, ByVal objectName As String, Optional ByVal [default] As Boolean = False) As Boolean

End Interface
