''' <summary>
''' Cette interface spécialise un <see cref="IObject">Object</see> permettant de supporter 
''' une fonction génératrice de valeur par colonne
''' </summary>
''' <history>
''' Une valeur par défaut peut être utilisé afin d'initialiser ou non une nouvelle valeur 
''' dans une colonne lorsque celle-ci est ajoutée à une (ou des) ligne(s)
''' </history>
Public Interface IValueGenerator
   Inherits IDataObject

   ''' <exclude />
   Sub SetValue(ByVal column As IColumn, ByVal row As IRow)
End Interface
