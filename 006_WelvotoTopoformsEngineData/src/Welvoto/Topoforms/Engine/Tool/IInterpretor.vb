Imports Welvoto.Topoforms.Engine.Data
Namespace Global.Welvoto.Topoforms.Engine.Tool
   ''' <summary>
   ''' An engine object that interprets a configured element against the workspace data.
   ''' </summary>
   Public Interface IInterpretor
      Inherits Data.IDataObject
   End Interface

   Public Interface IRelationInterpretor
      Inherits IInterpretor
   End Interface
End Namespace
