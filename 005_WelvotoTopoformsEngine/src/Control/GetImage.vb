' Builds a map picture and a legend for a PDF template by calling a map service over HTTP.
' ProcessRequest gets a token and runs each criterion's where clause against the query endpoint
' until one returns features. It collects their coordinates with GetPoints and derives a square
' box with GetExtension. It then exports the template's layers and the background service over
' that box and overlays them with MergeImage into a JPEG stream. ProcessRequestLegende reads the
' legend JSON and keeps only the layers listed in showLayers. Both public methods call getToken
' first, pass application exceptions through unchanged and wrap any other failure in one.
Imports System.Web.Script.Serialization
Imports Welvoto.Topoforms.Engine.Data
Imports System.Text
Imports System.IO

Namespace Control
Public Class GetImage
    ''' <summary>
    ''' These are compared with the geometryType of a query response to choose how GetPoints reads
    ''' each feature; any other geometry type contributes no points.
    ''' </summary>
    Private ESRI_GEOMETRY_POINT As String = "esriGeometryPoint"
    Private ESRI_GEOMETRY_POLYLINE As String = "esriGeometryPolyline"
    Private ESRI_GEOMETRY_POLYGON As String = "esriGeometryPolygon"

    ''' <summary>
    ''' Bounds and fallback for the square image side in pixels; CheckValue gives defaultSize when
    ''' the template size is 0, negative or above maxSize.
    ''' </summary>
    Private maxSize As Int32 = 2048
    Private defaultSize As Int32 = 1024
    ''' <summary>
    ''' Used by GetExtension when the template's imageFactor is 0; a factor of 2 makes the exported
    ''' side twice the padded feature span.
    ''' </summary>
    Private defaultFactor As Double = 2

    ''' <summary>
    ''' Class de reponse du service http
    ''' </summary>
    Private Class TokenResult
        ''' <summary>
        ''' Bound from the JSON reply of the portal token request; only this member is read.
        ''' </summary>
        Public token As String
    End Class

#Region "Legend"
    ''' <summary>
    ''' Class de reponse des informations sur la légende
    ''' </summary>
    Public Class LegendInfo
        ''' <summary>
        ''' Field names match the JSON property names of the legend reply, since
        ''' JavaScriptSerializer binds by name; ProcessRequestLegende also returns this type holding
        ''' a filtered copy of the layers.
        ''' </summary>
        Public layers As LegendLayer()
    End Class

    Public Class LegendLayer
        Public layerId As Long
        Public layerName As String
        Public layerType As String
        Public minScale As Long
        Public maxScale As Long
        ''' <summary>
        ''' One entry per symbol; ProcessRequestLegende copies height and width, rebuilds url and
        ''' prefixes label with the layer name, and imageData is not carried into the copy.
        ''' </summary>
        Public legend As LegendLayerInfo()
    End Class

    Public Class LegendLayerInfo
        Public label As String
        Public url As String
        Public imageData As String
        Public height As Long
        Public width As Long
    End Class
#End Region

#Region "Generate image"

    ''' <summary>
    ''' Class de reponse lors du requestage sur le serveur
    ''' </summary>
    Private Class GeometryQuery
        Public geometryType As String
        ''' <summary>
        ''' Only geometryType and each feature's geometry are bound from the query reply.
        ''' </summary>
        Public features As Feature()
    End Class
    Private Class Feature
        Public geometry As Geometry
    End Class
    Private Class Geometry
        ''' <summary>
        ''' Points fill x and y, polylines fill paths and polygons fill rings; each path or ring is
        ''' an array of vertices whose first two values GetPoints reads as x and y.
        ''' </summary>
        Public x As Double
        Public y As Double
        Public paths As Double()()()
        Public rings As Double()()()
    End Class

    ''' <summary>
    ''' Class pour définir la taille de la carte
    ''' </summary>
    Private Class Extension
        ''' <summary>
        ''' Map-unit bounds of the export box, written into the bbox parameter in the order fromX,
        ''' fromY, toX, toY.
        ''' </summary>
        Public fromX As Double
        Public fromY As Double
        Public toX As Double
        Public toY As Double

        ''' <summary>
        ''' Returns a new box covering both inputs from the smaller lower bounds and larger upper
        ''' bounds, leaving the inputs untouched; e.g. (0,0)-(5,5) with (3,-2)-(8,4) gives
        ''' (0,-2)-(8,5).
        ''' </summary>
        Public Function Merge(ByVal a As Extension, ByVal b As Extension) As Extension
            Dim result As New Extension
            result.fromX = Math.Min(a.fromX, b.fromX)
            result.fromY = Math.Min(a.fromY, b.fromY)
            result.toX = Math.Max(a.toX, b.toX)
            result.toY = Math.Max(a.toY, b.toY)
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Class de defintion d'un point
    ''' </summary>
    Private Class Point
        Public x As Double
        Public y As Double
        Public Sub New(ByVal x As Double, ByVal y As Double)
            Me.x = x
            Me.y = y
        End Sub
    End Class

    ''' <summary>
    ''' Retournr l'image de la carte a partir des données d'une DataRow
    ''' </summary>
    Public Function ProcessRequest(ByVal pRow As IRow, ByVal template As PDFTemplate) As MemoryStream
        Dim factor As Double
        Dim stream As New MemoryStream

        Try

            Dim result As Bitmap
            Dim backgroundImage, layerImage As Bitmap

            Dim size As Int32
            ' Example: a template size of 3000 exceeds maxSize and becomes 1024, while 800 stays
            ' 800.
            size = CheckValue(template.imageSize, 0, maxSize, defaultSize)
            ' An imageFactor of 0 is read as unset.
            If (template.imageFactor = 0) Then
                factor = defaultFactor
            Else
                factor = template.imageFactor
            End If

            Dim layer As String = String.Empty

            Dim points As New List(Of Point)
            ' The token is fetched once and reused for every query and the layer export; an empty
            ' value means no token parameter is added.
            Dim token As String = getToken(template)

            ' Criteria are tried in order, and the loop stops at the first whose query returns at
            ' least one feature, so later criteria are not queried after a match.
            For Each criteria In template.criterias
                ' The clause is filled from the row, then URL-escaped before it goes into the form
                ' body.
                Dim clause As String = UpdateWhereClause(pRow, criteria.clause)

                ' For layer 3 this gives {mainService}/3/query?, with the parameters sent in the
                ' POST body.
                Dim uriString As String = String.Format("{0}/{1}/query?", template.mainService, criteria.layerId)
                Dim data As String = String.Format("where={0}&returnGeometry=true&f=json", Uri.EscapeDataString(clause))

                If token <> String.Empty Then
                    data &= "&token=" + token
                End If

                'Créer la requete
                Dim request As System.Net.HttpWebRequest = DirectCast(System.Net.HttpWebRequest.Create(uriString), System.Net.HttpWebRequest)
                request.Method = "POST"
                ' ContentLength is set before the request stream is opened, as HttpWebRequest
                ' needs it to send the body.
                request.ContentLength = data.Length
                request.ContentType = "application/x-www-form-urlencoded"

                'Ecrire dans la requete
                Dim timeWrite As New StreamWriter(request.GetRequestStream())
                timeWrite.Write(data)
                ' Closing the writer flushes the body and closes the request stream, which has to
                ' happen before GetResponse.
                timeWrite.Close()

                'Recuperer la reponse
                Dim response As System.Net.HttpWebResponse = request.GetResponse()
                Dim responseStream As Stream = response.GetResponseStream()
                Dim responseRead As New StreamReader(responseStream)
                Dim responseString As String = responseRead.ReadToEnd()

                'fermer la connexion
                response.Close()

                'processer le resultat
                Dim ser As New JavaScriptSerializer()
                ' A reply without features deserializes with features as Nothing and is skipped by
                ' the test below.
                Dim obj As GeometryQuery = ser.Deserialize(Of GeometryQuery)(responseString)

                'Analyser les point de la reponse du serveur
                If obj IsNot Nothing AndAlso obj.features IsNot Nothing AndAlso obj.features.Length > 0 Then
                    GetPoints(points, obj)
                    layer = criteria.layerId
                    Exit For
                End If
            Next

            'Vérifier si au moins un objet a été trouvé dans le web service
            If points.Count = 0 Then
                ' When no criterion matched, the user is told the PDF will have no map, and
                ' Nothing is returned instead of a stream, so callers must handle a missing image.
                App.InfoMsgBox.Show("Aucun objet trouvé dans le service cartographique. Le PDF sera généré sans la carte.", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                Return Nothing
            End If

            'Déterminer l'étendue de l'image
            Dim extension As Extension = GetExtension(points, factor)

            'Télécharger l'image du service cartographique
            Dim message As String = String.Format("{0}/export?", template.mainService)
            ' Both size values use the same pixel count, so the export is square like the box from
            ' GetExtension; InvariantCulture keeps a dot as the decimal separator in the
            ' coordinates. transparent=true lets the background show through when merged, and
            ' show: limits drawing to the template's layer ids.
            Dim data2 As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "bbox={0},{1},{2},{3}&size={4},{4}&format=png&transparent=true&f=image&layers=show:{5}", extension.fromX, extension.fromY, extension.toX, extension.toY, size.ToString, template.showLayers)

            If token <> String.Empty Then
                data2 &= "&token=" + token
            End If

            'Créer la requete
            Dim Request2 As System.Net.HttpWebRequest = DirectCast(System.Net.HttpWebRequest.Create(message), System.Net.HttpWebRequest)
            Request2.Method = "POST"
            Request2.ContentLength = data2.Length
            Request2.ContentType = "application/x-www-form-urlencoded"

            'Ecrire dans la requete
            Dim tw2 As New StreamWriter(Request2.GetRequestStream())
            tw2.Write(data2)
            tw2.Close()

            'Récupération de la réponse
            Dim Response2 = Request2.GetResponse()
            ' The response body is read directly as an image, so a body that is not an image makes
            ' the Bitmap constructor throw, which the handler below wraps.
            layerImage = New Bitmap(Response2.GetResponseStream())

            'Récupérer le BG
            message = String.Format("{0}/export?", template.backgroundService)
            ' The background export reuses the same box and size so both images line up pixel for
            ' pixel, and it sends no token or layer filter.
            data2 = String.Format(System.Globalization.CultureInfo.InvariantCulture, "bbox={0},{1},{2},{3}&size={4},{4}&format=png&f=image", extension.fromX, extension.fromY, extension.toX, extension.toY, size.ToString)

            'Créer la requete
            Dim Request3 As System.Net.HttpWebRequest = DirectCast(System.Net.HttpWebRequest.Create(message), System.Net.HttpWebRequest)
            Request3.Method = "POST"
            Request3.ContentLength = data2.Length
            Request3.ContentType = "application/x-www-form-urlencoded"

            'Ecrire dans la requete
            Dim tw3 As New StreamWriter(Request3.GetRequestStream())
            tw3.Write(data2)
            tw3.Close()

            'Récupération de la réponse
            Dim Response3 = Request3.GetResponse()
            backgroundImage = New Bitmap(Response3.GetResponseStream())

            'Mettre les deux images ensemble
            result = MergeImage(backgroundImage, layerImage, size)
            ' The bitmaps have been drawn, so their responses are closed and hand their connections back.
            Response2.Close()
            Response3.Close()

            ' Saving as JPEG drops the alpha channel of the merged bitmap; Save leaves the stream
            ' position at its end, so a reader may need to rewind it.
            result.Save(stream, System.Drawing.Imaging.ImageFormat.Jpeg)

        Catch ex As API.AppException
            ' Application exceptions go up unchanged so their own messages reach the user; any
            ' other exception is wrapped with a map generation message.
            Throw ex
        Catch ex As Exception
            Throw New API.AppException(ex, "Une erreur s'est produite lors de la génération de la carte")
        End Try

        Return stream
    End Function
#End Region

#Region "Get Legend info"

    ''' <summary>
    ''' Retourne l'image de la légende
    ''' </summary>
    ''' <param name="pRow">la row source de la donnée</param>
    ''' <param name="template">Le tempalte pour charger l'image du web service</param>
    Public Function ProcessRequestLegende(ByVal pRow As IRow, ByVal template As PDFTemplate) As LegendInfo
        Try
            Dim token As String = getToken(template)
            Dim message As String = String.Format("{0}/legend?", template.mainService)
            ' The legend request needs only the JSON format flag plus an optional token.
            Dim data As String = String.Format("f=json")

            If token <> String.Empty Then
                data &= "&token=" + token
            End If

            'Créer la requete
            Dim request As System.Net.HttpWebRequest = DirectCast(System.Net.HttpWebRequest.Create(message), System.Net.HttpWebRequest)
            request.Method = "POST"
            request.ContentLength = data.Length
            request.ContentType = "application/x-www-form-urlencoded"

            'Ecrire dans la requete
            Dim timeWrite As New StreamWriter(request.GetRequestStream())
            timeWrite.Write(data)
            timeWrite.Close()

            'Recuperer le resultat
            Dim response As System.Net.HttpWebResponse = CType(request.GetResponse(), System.Net.HttpWebResponse)
            Dim responseStream As Stream = response.GetResponseStream()
            Dim responseRead As New StreamReader(responseStream)
            Dim responseString As String = responseRead.ReadToEnd()

            'Fermer la connexion
            response.Close()

            'Serializer
            Dim ser As New JavaScriptSerializer()
            Dim obj As LegendInfo = ser.Deserialize(Of LegendInfo)(responseString)

            'Mettre les propriétés dans un tableau
            Dim layer() As String = template.showLayers.Split(",")

            'Mettrer l'image ensemble
            Dim result As New LegendInfo
            Dim i As Int32 = 0
            For Each item As LegendLayer In obj.layers
                ' Layer ids are compared as text against the split list.
                If Array.IndexOf(layer, item.layerId.ToString) >= 0 Then
                    ' The copy keeps the chosen fields, and its legend array is sized to the
                    ' source symbol count before being filled by index j.
                    Dim itemClone As New LegendLayer With {.layerId = item.layerId,
                                                         .layerName = item.layerName,
                                                         .layerType = item.layerType,
                                                         .minScale = item.minScale,
                                                         .maxScale = item.maxScale,
                                                         .legend = New LegendLayerInfo(item.legend.Length - 1) {}}
                    Dim j As Int32 = 0
                    For Each legend In item.legend
                        ' Each symbol URL becomes
                        ' {mainService}/{layerId}/images/{url}?token={token}, and the token
                        ' parameter is appended even when the token is empty.
                        Dim legendClone As New LegendLayerInfo With {
                            .height = legend.height,
                            .width = legend.width,
                            .url = String.Format("{0}/{1}/images/{2}?token={3}", template.mainService, item.layerId, legend.url, token)
                        }
                        ' An empty label is replaced by the layer name followed by ": Tous";
                        ' otherwise the label is the layer name, ": " and the original label.
                        If legend.label = String.Empty Then
                            legendClone.label = item.layerName + ": Tous"
                        Else
                            legendClone.label = item.layerName + ": " + legend.label
                        End If
                        itemClone.legend(j) = legendClone
                        j += 1
                    Next
                    ' The result array grows by one element per kept layer; if no layer matches,
                    ' layers stays Nothing.
                    ReDim Preserve result.layers(i)
                    result.layers(i) = itemClone
                    i += 1
                End If
            Next

            Return result

        Catch ex As API.AppException
            Throw ex
        Catch ex As Exception
            Throw New API.AppException(ex, "Une erreur s'est produite lors de la génération de la légende")
        End Try
    End Function

#End Region

#Region "Shared"

    ''' <summary>
    ''' Returns the token for the template, with usePortal choosing between two request forms; each
    ''' form throws when any of its settings is empty.
    ''' </summary>
    Private Function getToken(ByVal template As PDFTemplate) As String
        Try

            'Créer les paramètres pour créer le token
            If template.usePortal Then
                ' The portal form also needs a referer, which is posted with the credentials.
                If template.tokenService <> String.Empty And
                    template.mainUser <> String.Empty And
                    template.mainPassword <> String.Empty And
                    template.referer <> String.Empty Then
                    ' S'assurer que les protocol de sécurité soient jour
                    Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls Or
                                                               Net.SecurityProtocolType.Tls11 Or
                                                               Net.SecurityProtocolType.Tls12

                    'Créer le token
                    Dim WebClient As New System.Net.WebClient()
                    Dim postValues As New System.Collections.Specialized.NameValueCollection
                    postValues.Add("method", "gettoken")
                    ' The portal request asks for JSON so that the reply can be parsed for its
                    ' token member.
                    postValues.Add("f", "json")
                    postValues.Add("username", template.mainUser)
                    postValues.Add("password", template.mainPassword)
                    postValues.Add("referer", template.referer)

                    'Envoyer la requete pour le token
                    Dim responseArray As Byte() = WebClient.UploadValues(template.tokenService, "POST", postValues)

                    'Decoder le resultat
                    Dim result As String = System.Text.Encoding.UTF8.GetString(responseArray)

                    'Vérifier s'il y a eu une erreur
                    If result.Contains("error") Then
                        ' A reply containing the text "error" anywhere is treated as a failure.
                        Throw New API.AppException("Impossible d'obtenir le token de connexion. Veuillez vérifier les paramètres.")
                    Else
                        'Déserialiser
                        Dim ser As New JavaScriptSerializer()
                        Dim obj As TokenResult = ser.Deserialize(Of TokenResult)(result)

                        Return obj.token
                    End If
                Else
                    Throw New API.AppException("Les paramètres de connexion au service cartographique ne sont pas définis correctement.")
                End If
            Else
                ' Without a portal no referer or format is sent, and the decoded reply text is
                ' returned whole as the token.
                If template.tokenService <> String.Empty And
                        template.mainUser <> String.Empty And
                        template.mainPassword <> String.Empty Then
                    ' S'assurer que les protocol de sécurité soient jour
                    Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls Or
                                                               Net.SecurityProtocolType.Tls11 Or
                                                               Net.SecurityProtocolType.Tls12

                    'Créer le token
                    Dim WebClient As New System.Net.WebClient()
                    Dim postValues As New System.Collections.Specialized.NameValueCollection
                    postValues.Add("method", "gettoken")
                    postValues.Add("username", template.mainUser)
                    postValues.Add("password", template.mainPassword)

                    'Envoyer la requete pour le token
                    Dim responseArray As Byte() = WebClient.UploadValues(template.tokenService, "POST", postValues)

                    'Decoder le resultat
                    Dim result As String = System.Text.Encoding.UTF8.GetString(responseArray)
                    Return result
                Else
                    Throw New API.AppException("Les paramètres de connexion au service cartographique ne sont pas définis correctement.")
                End If
            End If

        Catch ex As API.AppException
            Throw ex
        Catch ex As Net.WebException
            ' Network failures during the upload get a message about the connection settings, and
            ' other failures get a generic token message.
            Throw New API.AppException(ex, "Impossible d'obtenir le token de connexion. Veuillez vérifier les paramètres.")
        Catch ex As Exception
            Throw New API.AppException(ex, "Une erreur s'est produite lors de la récupération du token.")
        End Try
    End Function

    ''' <summary>
    ''' Fusionner deux images
    ''' </summary>
    Private Function MergeImage(ByVal image1 As Bitmap, ByVal image2 As Bitmap, ByVal s As Int32) As Bitmap
        'Merge the images
        Dim memoryStream As New IO.MemoryStream
        Dim bitmap As Bitmap
        Dim graphics As Graphics
        ' The canvas is s by s pixels; the background is drawn at the origin without being
        ' stretched to s, so a larger one is cropped.
        bitmap = New Bitmap(s, s)
        graphics = Graphics.FromImage(bitmap)
        graphics.DrawImageUnscaled(image1, 0, 0)

        ' This is the identity matrix, so the overlay's colors and alpha pass through unchanged.
        Dim colorMatrixElements = {New Single() {1, 0, 0, 0, 0},
                                   New Single() {0, 1, 0, 0, 0},
                                   New Single() {0, 0, 1, 0, 0},
                                   New Single() {0, 0, 0, 1, 0},
                                   New Single() {0, 0, 0, 0, 1}}

        Dim colorMatrix As New Imaging.ColorMatrix(colorMatrixElements)

        Dim imageAttributes As New Imaging.ImageAttributes()
        imageAttributes.SetColorMatrix(
              colorMatrix,
              Imaging.ColorMatrixFlag.Default,
              Imaging.ColorAdjustType.Bitmap)

        ' The overlay's top-left s by s pixels fill the whole canvas, and its transparent pixels
        ' let the background show.
        graphics.DrawImage(image2,
           New Rectangle(0, 0, s, s),
           0,
           0,
           s,
           s,
           GraphicsUnit.Pixel,
           imageAttributes)

        Return bitmap
    End Function

    ''' <summary>
    ''' vérifie les valeurs entrées par l'utilisateur et les limiter dans une barème réaliste
    ''' </summary>
    Private Function CheckValue(ByVal value As Int32, ByVal min As Int32, ByVal max As Int32, ByVal def As Int32) As Int32
        ' Zero is tested apart from the range, so it falls back to def even when min is 0.
        If value = 0 Or value < min Or value > max Then
            Return def
        Else
            Return value
        End If
    End Function

    ''' <summary>
    ''' Defini les bordures du rectangle de l'image à envoyer
    ''' </summary>
    Private Sub GetPoints(ByVal points As IList(Of Point), ByVal geom As GeometryQuery)
        ' Vertices are appended to the caller's list, and features without geometry are skipped.
        For f As Int32 = 0 To geom.features.Length - 1
            If geom.features(f).geometry IsNot Nothing Then
                If geom.geometryType = ESRI_GEOMETRY_POINT Then
                    Dim p As New Point(geom.features(f).geometry.x, geom.features(f).geometry.y)
                    points.Add(p)
                ElseIf geom.geometryType = ESRI_GEOMETRY_POLYLINE Then
                    If geom.features(f).geometry.paths IsNot Nothing Then
                        ' Only the first path of each polyline is read, and each vertex gives its
                        ' first two values as x and y.
                        For i = 0 To geom.features(f).geometry.paths(0).Length - 1
                            Dim shp As New Point(geom.features(f).geometry.paths(0)(i)(0), geom.features(f).geometry.paths(0)(i)(1))
                            points.Add(shp)
                        Next
                    End If
                ElseIf geom.geometryType = ESRI_GEOMETRY_POLYGON Then
                    ' Only the first ring of each polygon is read, and an empty first ring adds
                    ' nothing.
                    If geom.features(f).geometry.rings IsNot Nothing AndAlso geom.features(f).geometry.rings(0).Length > 0 Then
                        For i = 0 To geom.features(f).geometry.rings(0).Length - 1
                            Dim shp As New Point(geom.features(f).geometry.rings(0)(i)(0), geom.features(f).geometry.rings(0)(i)(1))
                            points.Add(shp)
                        Next
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Généere l'étendue de la carte
    ''' </summary>
    Private Function GetExtension(ByVal points As IList(Of Point), ByVal factor As Double) As Extension
        ' A fixed padding in map units is added on each side of the features before the factor is
        ' applied.
        Dim marge As Int32 = 2
        Dim result As New Extension

        'Déterminer l'amplitude des X et Y
        Dim minX As Double = Double.MaxValue
        ' Starting from the extreme doubles makes the first point set all four bounds; the caller
        ' only gets here with at least one point.
        Dim minY As Double = Double.MaxValue
        Dim maxX As Double = Double.MinValue
        Dim maxY As Double = Double.MinValue
        For Each p In points
            If minX > p.x Then
                minX = p.x
            End If
            If minY > p.y Then
                minY = p.y
            End If
            If maxX < p.x Then
                maxX = p.x
            End If
            If maxY < p.y Then
                maxY = p.y
            End If
        Next

        ' Example: points (10,20) and (30,25) with factor 2 give xDisplacement (32-8)*2 = 48 and
        ' yDisplacement (27-18)*2 = 18.
        Dim xDisplacement = ((maxX + marge) - (minX - marge)) * factor
        Dim yDisplacement = ((maxY + marge) - (minY - marge)) * factor

        ' A single point or repeated identical points have no span, so a fixed box of four padding
        ' units per side is used; (5,5) gives (1,1)-(9,9) whatever the factor.
        If minX = maxX And minY = maxY Then
            result.fromX = minX - (2 * marge)
            result.toX = minX + (2 * marge)
            result.fromY = minY - (2 * marge)
            result.toY = minY + (2 * marge)
        Else
            ' The larger span is used for both axes so the box is square and matches the square
            ' pixel size of the export.
            Dim biggerDisplacement = Math.Max(xDisplacement, yDisplacement)

            ' Centering on the midpoint, the example gives center (20,22.5) and a half-side of 24,
            ' so the box is (-4,-1.5)-(44,46.5).
            result.fromX = (maxX + minX) / 2 - biggerDisplacement / 2
            result.toX = (maxX + minX) / 2 + biggerDisplacement / 2
            result.fromY = (maxY + minY) / 2 - biggerDisplacement / 2
            result.toY = (maxY + minY) / 2 + biggerDisplacement / 2
        End If

        Return result

    End Function

#End Region

End Class
End Namespace
