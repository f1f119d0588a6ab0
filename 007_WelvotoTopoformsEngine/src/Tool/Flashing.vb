' Highlights and locates geodatabase features in the ArcMap view. FlashObjects removes features
' whose shapes are equal, then draws the rest in red with the configured raster operation, pausing
' between passes. It picks line, polygon or marker drawing from the first feature's geometry type.
' PanObjects zooms to the combined envelope of the features plus a margin and holds the scale at
' or above the application minimum, while PanObjectsByScale recentres on one feature at a given
' scale. Interval, repeat count and raster operation start from application settings and can be
' changed through the properties before flashing.
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.ESRI.Data


Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports System.Threading

Namespace Tool

Public Class Flashing
	Implements IFlashing

	Protected m_MxDocument As IMxDocument
	Protected m_FlashInterval As Integer
	Protected m_FlashRepeat As Integer
	''' <summary>
	''' Raster operation given to each flash symbol; the default NotXOrPen inverts pixels, so
	''' drawing the same shape twice restores the screen.
	''' </summary>
	Protected m_RasterOpCode As Global.ESRI.ArcGIS.Display.esriRasterOpCode

	Public Sub New(ByVal mxDoc As Global.ESRI.ArcGIS.ArcMapUI.IMxDocument)
		m_MxDocument = mxDoc

		m_FlashInterval = App.FlashInterval
		m_FlashRepeat = App.FlashRepeat
		m_RasterOpCode = esriRasterOpCode.esriROPNotXOrPen
	End Sub

	Public Sub FlashObjects(ByVal features() As IFeature) Implements IFlashing.FlashObjects

		' An empty array returns before StartDrawing, so no drawing session is opened;
		' GetUniqueShapes also relies on at least one element.
		If features.Length = 0 Then Exit Sub

		Dim av As IActiveView = m_MxDocument.ActiveView
		Dim disp As IScreenDisplay = av.ScreenDisplay

		' Draws straight to the screen with no cache; the Finally block pairs StartDrawing with
		' FinishDrawing even if a draw throws.
		disp.StartDrawing(0, Global.ESRI.ArcGIS.Display.esriScreenCache.esriNoScreenCache)
		Try

		Dim shp As IGeometry
		' Duplicates are dropped because, under an inverting raster operation, two identical
		' shapes drawn in the same pass would cancel each other out.
		Dim aFeats() As IFeature = GetUniqueShapes( _
		 features _
		)

		shp = features(0).Shape

		' Only the first feature's type is checked, so mixed input is drawn with that routine, and
		' any other geometry type draws nothing.
		Select Case shp.GeometryType
			Case Global.ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
				FlashLine(disp, aFeats)


			Case esriGeometryType.esriGeometryPolygon
				FlashPolygon(disp, aFeats)

			Case esriGeometryType.esriGeometryPoint
				FlashPoint(disp, aFeats)

		End Select

		Finally
			disp.FinishDrawing()
		End Try
	End Sub

	Public Sub PanObjects(ByVal features() As IFeature) Implements IFlashing.PanObjects
		PanObjects(features, App.BufferFactor)
	End Sub

	Public Sub PanObjects(ByVal features() As IFeature, ByVal dBufferFactor As Double) Implements IFlashing.PanObjects
		If features.Length = 0 Then Exit Sub

		Dim av As Global.ESRI.ArcGIS.Carto.IActiveView
		Dim aEnv As IEnvelope
		Dim aMap As IMap
		Dim buff As ITopologicalOperator
		Dim pt As IPoint

		av = m_mxDocument.ActiveView
		aEnv = GetEnvelope(features)

		If aEnv Is Nothing = False Then
			If aEnv.IsEmpty = False Then
				' One point, or coincident points, gives a zero-size envelope that a percentage
				' cannot enlarge, so it is replaced by the envelope of a buffer of radius
				' dBufferFactor in map units.
				If aEnv.XMin = aEnv.XMax And aEnv.YMin = aEnv.YMax Then
					pt = New PointClass
					pt.PutCoords(aEnv.XMax, aEnv.YMax)

					buff = pt

					aEnv = buff.Buffer(dBufferFactor).Envelope
				Else
					' Here the factor is a percentage of the envelope size: width 200 and factor
					' 10 give dx = 10 * 200 / 100 = 20 map units, added as a margin because
					' asRatio is False.
					aEnv.Expand(dBufferFactor * aEnv.Width / 100, _
					 dBufferFactor * aEnv.Height / 100, _
					 False _
					)
				End If
				av.Extent = aEnv

				aMap = m_MxDocument.FocusMap
				' A zero or negative minimum turns the clamp off; a scale of 500 with a minimum of
				' 2000 becomes 2000, so a small selection does not zoom in past the limit.
				If App.MinimumZoomScale > 0 Then
					If aMap.MapScale < App.MinimumZoomScale Then
						aMap.MapScale = App.MinimumZoomScale
					End If
				End If

				av.Refresh()
			End If
		End If
	End Sub

	Public Sub PanObjectsByScale(ByVal features() As IFeature, ByVal dScaleFactor As Double) Implements IFlashing.PanObjectsByScale
		' Only a single feature is recentred at a fixed scale; zero or several features go to
		' PanObjects, which exits on an empty array.
		If features.Length = 1 Then
			Dim av As IActiveView = m_MxDocument.ActiveView
			Dim aEnv As IEnvelope = features(0).Shape.Envelope
			
			If Not aEnv Is Nothing Then
				If Not aEnv.IsEmpty Then
					Dim vEnv As IEnvelope = av.Extent
					Dim aGeom As IArea
					
					aGeom = aEnv
					' The current extent keeps its size and is centred on the centroid of the
					' feature's envelope; dScaleFactor is then set as the map scale itself, not
					' used as a multiplier.
					vEnv.CenterAt(aGeom.Centroid)
					av.Extent = vEnv

					Dim aMap As IMap = m_MxDocument.FocusMap

					aMap.MapScale = dScaleFactor

					av.Refresh()
				End If
			End If
		Else
			PanObjects(features, App.BufferFactor)
		End If
	End Sub

	Property FlashInterval() As Integer Implements IFlashing.FlashInterval
		Get
			FlashInterval = m_FlashInterval
		End Get
		Set(ByVal Value As Integer)
			m_FlashInterval = Value
		End Set
	End Property

	Property FlashRepeat() As Integer Implements IFlashing.FlashRepeat
		Get
			FlashRepeat = m_FlashRepeat
		End Get
		Set(ByVal Value As Integer)
			m_FlashRepeat = Value
		End Set
	End Property

	Property RasterOpCode() As esriRasterOpCode Implements IFlashing.RasterOpCode
		Get
			RasterOpCode = m_RasterOpCode
		End Get
		Set(ByVal Value As esriRasterOpCode)
			m_RasterOpCode = Value
		End Set
	End Property

	''' <summary>
	''' Builds the union bounding box by widening the first shape's envelope with each later
	''' envelope's minimum and maximum coordinates.
	''' </summary>
	Private Function GetEnvelope(ByVal features() As IFeature) As Global.ESRI.ArcGIS.Geometry.IEnvelope
		Try
			If features.Length = 0 Then
				GetEnvelope = Nothing
				Exit Function
			End If

			Dim env1 As Global.ESRI.ArcGIS.Geometry.IEnvelope
			Dim env2 As Global.ESRI.ArcGIS.Geometry.IEnvelope
			Dim shp As IGeometry
			Dim i As Integer

			shp = features(0).Shape
			' A feature without geometry stops the whole operation with an AppException, with a
			' different message when only one feature was given.
			If shp Is Nothing Then
				If features.Length = 1 Then
					Throw New AppException("L'entité sélectionnée n'a pas de géométrie définie. Impossible de la localiser.")
				Else
					Throw New AppException("Une des entités sélectionnées n'a pas de géométrie définie. Impossible de localiser les entités.")
				End If
			End If
			env1 = shp.Envelope

			For i = 1 To features.Length - 1
				shp = features(i).Shape
				If shp Is Nothing Then
					Throw New AppException("Une des entités sélectionnées n'a pas de géométrie définie. Impossible de localiser les entités.")
				End If

				env2 = shp.Envelope

				Try
					env1.XMin = IIf(env1.XMin > env2.XMin, env2.XMin, env1.XMin)
					env1.YMin = IIf(env1.YMin > env2.YMin, env2.YMin, env1.YMin)
					env1.XMax = IIf(env1.XMax > env2.XMax, env1.XMax, env2.XMax)
					env1.YMax = IIf(env1.YMax > env2.YMax, env1.YMax, env2.YMax)
				Catch ex As Exception

				End Try

			Next

			GetEnvelope = env1
		Catch ex As AppException
			Throw ex
		Catch ex As Exception
			Throw New AppException(ex, "Impossible de calculer l'enveloppe de la sélection.")
		End Try
	End Function

	Private Sub FlashLine( _
	ByVal displayScreen As IScreenDisplay, _
	ByVal features() As IFeature)
		Dim i As Integer
		Dim line As IFeature
		Dim symL As ISimpleLineSymbol

		' CREATE A SIMPLE RED LINE SYMBOL
		symL = New SimpleLineSymbol
		symL.Color = GetRedColor()
		symL.Style = esriSimpleLineStyle.esriSLSSolid
		symL.Width = 2
		CType(symL, ISymbol).ROP2 = m_RasterOpCode
		' SET SYMBOL, DRAW LINE, WAIT AND FLASH AGAIN
		displayScreen.SetSymbol(symL)
		' Each pass draws every feature and then sleeps m_FlashInterval milliseconds on the
		' calling thread; with an inverting operation, passes alternate between showing and
		' hiding, so an even repeat count leaves the display as it was.
		For i = 1 To m_FlashRepeat
			For Each line In features
				displayScreen.DrawPolyline(line.Shape)
			Next

			Thread.Sleep(m_FlashInterval)
		Next
	End Sub

	Public Sub FlashPolygon( _
	ByVal displayScreen As IScreenDisplay, _
	ByVal features() As IFeature)
		Dim i As Integer
		Dim poly As IFeature
		Dim symP As ISimpleFillSymbol
		Dim symL As ILineSymbol
		Dim symF As ILineFillSymbol

		' CREATE A SIMPLE RED POLYGON SYMBOL
		symP = New SimpleFillSymbol
		symP.Color = GetRedColor()
		symP.Style = esriSimpleFillStyle.esriSFSSolid

		' CREATE RED OUTLINE
		symF = New LineFillSymbol
		' The outline is the line symbol of a new LineFillSymbol, recoloured and widened; only the
		' fill symbol gets the raster operation.
		symL = symF.LineSymbol
		symL.Color = GetRedColor()
		symL.Width = 2
		symP.Outline = symL
		CType(symP, ISymbol).ROP2 = m_RasterOpCode

		' SET SYMBOL, DRAW POLYGON, WAIT AND FLASH AGAIN
		displayScreen.SetSymbol(symP)
		For i = 1 To m_FlashRepeat
			For Each poly In features
				displayScreen.DrawPolygon(poly.Shape)
			Next

			Thread.Sleep(m_FlashInterval)
		Next
	End Sub

	Public Sub FlashPoint( _
	ByVal displayScreen As IScreenDisplay, _
	ByVal features() As IFeature)
		Dim i As Integer
		Dim point As IFeature
		Dim symM As ISimpleMarkerSymbol

		' CREATE A SIMPLE RED DIAMOND SYMBOL
		symM = New SimpleMarkerSymbol
		symM.Style = esriSimpleMarkerStyle.esriSMSDiamond
		symM.Color = GetRedColor()
		CType(symM, ISymbol).ROP2 = m_RasterOpCode

		' SET SYMBOL, DRAW POINT, WAIT AND FLASH AGAIN
		displayScreen.SetSymbol(symM)
		For i = 1 To m_FlashRepeat
			For Each point In features
				displayScreen.DrawPoint(point.Shape)
			Next

			Thread.Sleep(m_FlashInterval)
		Next
	End Sub

	Private Function GetRedColor() As IColor
		Dim clr As IRgbColor = New RgbColor
		clr.RGB = RGB(255, 0, 0)
		Return clr
	End Function

	''' <summary>
	''' Keeps the first feature of each group of spatially equal shapes and preserves input order,
	''' so shapes A, B, A2 with A2 equal to A give A, B. Each kept feature grows the array by one
	''' through ReDim Preserve.
	''' </summary>
	Private Function GetUniqueShapes(ByVal features() As Global.ESRI.ArcGIS.Geodatabase.IFeature) As Global.ESRI.ArcGIS.Geodatabase.IFeature()
		Dim i As Integer
		Dim j As Integer
		Dim isEqual As Boolean
		Dim feat1 As Global.ESRI.ArcGIS.Geodatabase.IFeature
		Dim feat2 As Global.ESRI.ArcGIS.Geodatabase.IFeature
		Dim rel As IRelationalOperator
		Dim uniqueFeats(0) As Global.ESRI.ArcGIS.Geodatabase.IFeature

		i = 0 : j = 0 : isEqual = False
		feat1 = features(0)

		rel = feat1.Shape
		uniqueFeats(0) = feat1

		For i = 1 To features.Length - 1
			isEqual = False
			feat1 = features(i)

			For j = 0 To uniqueFeats.Length - 1
				feat2 = uniqueFeats(j)

				rel = feat2.Shape
				If rel.Equals(feat1.Shape) Then isEqual = True
			Next

			If Not isEqual Then
				ReDim Preserve uniqueFeats(uniqueFeats.Length)

				uniqueFeats(uniqueFeats.Length - 1) = feat1
			End If
		Next

		Return uniqueFeats
	End Function

End Class

End Namespace
