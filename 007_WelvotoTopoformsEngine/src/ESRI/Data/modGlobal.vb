' Holds module-wide state shared by the ESRI data classes: the ArcMap application, a selected
' dataset, the zoom setting used when locating rows, and a resource manager created on first use.
' The lookup functions read the document from ArcMap, so that property must be set before any of
' them runs. They walk the focus map's raster or feature layers and compare names ignoring case,
' and the feature layer lookups also accept a match on the part after the last dot. GetLayer and
' both GetLayers release their document reference when done.
Imports System.Resources 
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework 
Imports ESRI.ArcGIS.Geodatabase 
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.API

Namespace ESRI.Data

Public Module modGlobal 

	''' <summary>
	''' Set once Initialize has built m_pResMan, so ResMan creates it only on first use.
	''' </summary>
	Private m_bInitialized As Boolean 
	Private m_pResMan As ResourceManager
    Private m_pArcMap As Global.ESRI.ArcGIS.Framework.IApplication
    Private m_pSelectedDataset As Global.ESRI.ArcGIS.Geodatabase.IDataset
    ''' <summary>
    ''' Zoom setting that Row.Locate passes to its zoom step: empty for a default pan, a single
    ''' value, or value:ScaleRatio.
    ''' </summary>
    Private m_sSelectedZoomFactor As String

    Public ReadOnly Property ResMan() As ResourceManager 
	    Get 
		    If Not m_bInitialized Then Initialize
		    Return m_pResMan
	    End Get 
    End Property

    ''' <summary>
    ''' Set by the host before use; the lookups below and the map actions of Row read Document from
    ''' it and throw when it is Nothing.
    ''' </summary>
    Public Property ArcMap() As Global.ESRI.ArcGIS.Framework.IApplication
        Get
            Return m_pArcMap
        End Get
        Set(ByVal value As Global.ESRI.ArcGIS.Framework.IApplication)
            m_pArcMap = value
        End Set
    End Property
     ''' <summary>
     ''' Only stored here; nothing in this module reads it.
     ''' </summary>
     Public Property SelectedDataset() As Global.ESRI.ArcGIS.Geodatabase.IDataset
        Get
            Return m_pSelectedDataset
        End Get
        Set(ByVal value As Global.ESRI.ArcGIS.Geodatabase.IDataset)
            m_pSelectedDataset = value
        End Set
    End Property
    Public Property SelectedZoomFactor() As String
        Get
            Return m_sSelectedZoomFactor
        End Get
        Set(ByVal value As String)
            m_sSelectedZoomFactor = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the raster of the first raster layer whose name equals name ignoring case, or
    ''' Nothing when none matches. Layers with True as its second argument also recurses into group
    ''' layers.
    ''' </summary>
    Public Function FindRaster(ByVal name As String) As IGeoDataset
        Dim pMapDocument As Global.ESRI.ArcGIS.ArcMapUI.IMxDocument = ArcMap.Document
        FindRaster = Nothing
        Try
            Dim pLayers As Global.ESRI.ArcGIS.Carto.IEnumLayer
            Dim pUID As Global.ESRI.ArcGIS.esriSystem.IUID

            'Set the UID to a raster Layer
            pUID = New Global.ESRI.ArcGIS.esriSystem.UID
            pUID.Value = "{D02371C7-35F7-11D2-B1F2-00C04F8EDEFF}" 'CLSID of RasterLayer
            'Get an enumeration of all the layers
            pLayers = pMapDocument.FocusMap.Layers(pUID, True)
            pLayers.Reset()

            ' Next returns Nothing after the last layer, which ends the loop.
            Dim rasterLayer As Global.ESRI.ArcGIS.Carto.IRasterLayer = pLayers.Next
            Do While Not rasterLayer Is Nothing
                If rasterLayer.Name.ToLower = name.ToLower() Then
                    Return CType(rasterLayer.Raster, IGeoDataset)
                End If
                rasterLayer = pLayers.Next()
            Loop
        Catch ex As System.Exception
            'Throw exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the first feature layer whose dataset name matches tableName ignoring case, either
    ''' whole or by its part after the last dot. Returns Nothing when the map has no layers or none
    ''' matches.
    ''' </summary>
    Public Function GetLayer(ByVal tableName As String) As Global.ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pMapDocument As Global.ESRI.ArcGIS.ArcMapUI.IMxDocument = ArcMap.Document
        Try
            If pMapDocument.FocusMap.LayerCount > 0 Then

                Dim pLayers As Global.ESRI.ArcGIS.Carto.IEnumLayer
                Dim pUID As Global.ESRI.ArcGIS.esriSystem.IUID
                Dim pDataset As Global.ESRI.ArcGIS.Geodatabase.IDataset
                Dim pLayer As Global.ESRI.ArcGIS.Carto.IFeatureLayer
                Dim rsnames() As String
                Dim pEventSource As Global.ESRI.ArcGIS.Location.IRouteEventSource


                'Set the UID to a feature Layer
                pUID = New Global.ESRI.ArcGIS.esriSystem.UID
                pUID.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}" 'CLSID of FeatureLayer

                'Get an enumeration of all the layers
                pLayers = pMapDocument.FocusMap.Layers(pUID, True)
                pLayers.Reset()

                pLayer = pLayers.Next

                Do While Not pLayer Is Nothing
                    ' A layer whose feature class or dataset cannot be read is skipped by the
                    ' empty Catch, and the search goes on.
                    Try
                        If TypeOf pLayer.FeatureClass Is Global.ESRI.ArcGIS.Location.IRouteEventSource Then
                            pEventSource = pLayer.FeatureClass
                            pDataset = pEventSource.EventTable
                        Else
                            pDataset = pLayer.FeatureClass
                        End If
                        rsnames = pDataset.Name.Split(".")
                        If rsnames.Length > 1 Then
                            ' For OWNER.ROADS and a tableName of roads, the last part ROADS
                            ' matches; names without a dot only get the full-name test below.
                            If UCase(rsnames(rsnames.Length - 1)) = UCase(tableName) Then
                                Return pLayer
                            End If
                        End If
                        If UCase(pDataset.Name) = UCase(tableName) Then
                            Return pLayer
                        End If
                    Catch
                    End Try
                    pLayer = pLayers.Next
                Loop
            End If
            Return Nothing
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw ex
        Finally
            ' Releases the document reference whether a layer was found or an exception is thrown.
            If Not (pMapDocument Is Nothing) AndAlso Marshal.IsComObject(pMapDocument) Then Marshal.ReleaseComObject(pMapDocument)
        End Try
    End Function

    ''' <summary>
    ''' Collects every feature layer that matches tableName by the same rules as GetLayer, in
    ''' enumeration order. Returns Nothing rather than an empty array when nothing matches, so
    ''' callers must test for Nothing.
    ''' </summary>
    Public Function GetLayers(ByVal tableName As String) As Global.ESRI.ArcGIS.Carto.IFeatureLayer()
        Dim pLayers() As Global.ESRI.ArcGIS.Carto.IFeatureLayer = Nothing
        Dim pMapDocument As Global.ESRI.ArcGIS.ArcMapUI.IMxDocument = ArcMap.Document

        Try
            If pMapDocument.FocusMap.LayerCount > 0 Then

                Dim l_pLayers As Global.ESRI.ArcGIS.Carto.IEnumLayer
                Dim ipUID As Global.ESRI.ArcGIS.esriSystem.IUID
                Dim pDataset As Global.ESRI.ArcGIS.Geodatabase.IDataset
                Dim pLayer As Global.ESRI.ArcGIS.Carto.IFeatureLayer
                Dim rsnames() As String
                Dim pEventSource As Global.ESRI.ArcGIS.Location.IRouteEventSource
                Dim i As Integer

                'Initialisation de l'index
                i = 0

                'Set the UID to a feature Layer
                ipUID = New Global.ESRI.ArcGIS.esriSystem.UID
                ipUID.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}" 'CLSID of FeatureLayer

                'Get an enumeration of all the layers
                l_pLayers = pMapDocument.FocusMap.Layers(ipUID, True)
                l_pLayers.Reset()

                pLayer = l_pLayers.Next

                Do While Not pLayer Is Nothing
                    Try
                        If TypeOf pLayer.FeatureClass Is Global.ESRI.ArcGIS.Location.IRouteEventSource Then
                            pEventSource = pLayer.FeatureClass
                            pDataset = pEventSource.EventTable
                        Else
                            pDataset = pLayer.FeatureClass
                        End If
                        rsnames = pDataset.Name.Split(".")
                        If rsnames.Length > 1 Then
                            If UCase(rsnames(rsnames.Length - 1)) = UCase(tableName) Then
                                ' The array grows by one slot per match, with ReDim for the first
                                ' and ReDim Preserve after it, so two matching layers give a
                                ' two-element array.
                                If i = 0 Then
                                    ReDim pLayers(i)
                                Else
                                    ReDim Preserve pLayers(i)
                                End If
                                pLayers(i) = pLayer
                                i = i + 1
                            End If
                        End If
                        If UCase(pDataset.Name) = UCase(tableName) Then
                            If i = 0 Then
                                ReDim pLayers(i)
                            Else
                                ReDim Preserve pLayers(i)
                            End If
                            pLayers(i) = pLayer
                            i = i + 1
                        End If
                    Catch
                    End Try
                    pLayer = l_pLayers.Next
                Loop
            End If
            Return pLayers
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw ex
        Finally
            If Not (pMapDocument Is Nothing) AndAlso Marshal.IsComObject(pMapDocument) Then Marshal.ReleaseComObject(pMapDocument)
        End Try
    End Function

    ' Renvoie le tableau de toutes les couches
    Public Function GetLayers() As Global.ESRI.ArcGIS.Carto.IFeatureLayer()
        ' Gathers every feature layer of the focus map, group contents included, in enumeration
        ' order, and stays Nothing when there are none.
        Dim pLayers() As Global.ESRI.ArcGIS.Carto.IFeatureLayer = Nothing
        Dim pMapDocument As Global.ESRI.ArcGIS.ArcMapUI.IMxDocument = ArcMap.Document
        Try
            If pMapDocument.FocusMap.LayerCount > 0 Then

                Dim l_pLayers As Global.ESRI.ArcGIS.Carto.IEnumLayer
                Dim ipUID As Global.ESRI.ArcGIS.esriSystem.IUID
                Dim pLayer As Global.ESRI.ArcGIS.Carto.IFeatureLayer
                Dim i As Integer

                'Initialisation de l'index
                i = 0

                'Set the UID to a feature Layer
                ipUID = New Global.ESRI.ArcGIS.esriSystem.UID
                ipUID.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}" 'CLSID of FeatureLayer

                'Get an enumeration of all the layers
                l_pLayers = pMapDocument.FocusMap.Layers(ipUID, True)
                l_pLayers.Reset()

                pLayer = l_pLayers.Next

                Do While Not pLayer Is Nothing
                    Try
                        If i = 0 Then
                            ReDim pLayers(i)
                        Else
                            ReDim Preserve pLayers(i)
                        End If
                        pLayers(i) = pLayer
                        i = i + 1
                    Catch
                    End Try
                    pLayer = l_pLayers.Next
                Loop
            End If
            Return pLayers
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw ex
        Finally
            If Not (pMapDocument Is Nothing) AndAlso Marshal.IsComObject(pMapDocument) Then Marshal.ReleaseComObject(pMapDocument)
        End Try
    End Function
    ''' <summary>
    ''' Builds the resource manager for the xmlESRIDATA resources in this module's assembly; the
    ''' flag makes repeated calls do nothing.
    ''' </summary>
    Private Sub Initialize
        If m_bInitialized Then Return 
        m_pResMan = New ResourceManager("Welvoto.Topoforms.Engine.xmlESRIDATA", GetType(modGlobal).Assembly)
  	    m_bInitialized = True 
    End Sub 

End Module 

End Namespace
