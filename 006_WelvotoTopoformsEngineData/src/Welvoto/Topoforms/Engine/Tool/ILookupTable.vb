' Two-way lookup between source values and replacement values, with each direction exposed as a
' read-only indexed property.
Imports Welvoto.Topoforms.Engine.Data
Namespace Global.Welvoto.Topoforms.Engine.Tool
   Public Interface ILookupTable
      Inherits IDataObject

      ReadOnly Property ReplaceValue(ByVal sourceValue As Object) As Object

      ReadOnly Property SourceValue(ByVal replaceValue As Object) As Object
   End Interface
End Namespace
