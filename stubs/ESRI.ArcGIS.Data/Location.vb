' Stand-in for ArcObjects (ESRI.ArcGIS.Location): route event sources. A route event source is a
' feature class whose point features are located along route polylines by the measures held in an
' event table (see Geodatabase/RouteEventSource in Workspace.vb).
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Location
    Public Interface IRouteEventSource
        ReadOnly Property EventTable() As ITable
    End Interface
End Namespace
