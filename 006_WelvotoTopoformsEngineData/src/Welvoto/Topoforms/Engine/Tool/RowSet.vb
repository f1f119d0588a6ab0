Imports Welvoto.Topoforms.Engine.Data
Namespace Global.Welvoto.Topoforms.Engine.Tool

End Namespace
