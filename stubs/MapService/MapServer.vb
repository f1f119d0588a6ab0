' Stand-in for an ArcGIS REST map service (the outside server 005 GetImage calls): an HTTP server on
' 127.0.0.1 that answers token, layer query, map export, legend and legend image requests from the
' data file (mapservice.xml), computing each answer from the request and drawing its own PNG images.
Imports System.Data
Imports System.Drawing.Imaging
Imports System.Web.Script.Serialization

Public Class MapServer
    Private ReadOnly m_pData As XElement
    Private ReadOnly m_pTokens As New HashSet(Of String)
    Private m_pListener As HttpListener

    ''' <summary>Base address, e.g. http://127.0.0.1:40123/arcgis; services sit under /rest/services/NAME/MapServer
    ''' and tokens under /tokens/generateToken.</summary>
    Public Property BaseUrl As String

    Public Sub New(ByVal dataFile As String)
        m_pData = XElement.Load(dataFile)
    End Sub

    ''' <summary>Listens on the given port, or on a free one when 0.</summary>
    Public Sub Start(Optional ByVal port As Integer = 0)
        If port = 0 Then
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            port = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
        End If
        BaseUrl = "http://127.0.0.1:" & port & "/arcgis"
        m_pListener = New HttpListener()
        m_pListener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        m_pListener.Start()
        Dim t As New Threading.Thread(AddressOf Listen) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub [Stop]()
        m_pListener.Close()
    End Sub

    Private Sub Listen()
        While m_pListener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = m_pListener.GetContext()
            Catch ex As Exception
                Exit While
            End Try
            Try
                Answer(ctx)
            Catch ex As Exception
                Send(ctx, 500, "text/plain", Text.Encoding.UTF8.GetBytes(ex.Message))
            End Try
        End While
    End Sub

    Private Sub Answer(ByVal ctx As HttpListenerContext)
        ' Parameters come from the query string and from a form-encoded body, as the REST API takes them.
        Dim p = Web.HttpUtility.ParseQueryString(ctx.Request.Url.Query)
        If ctx.Request.HasEntityBody Then
            Using r As New StreamReader(ctx.Request.InputStream, Text.Encoding.UTF8)
                p.Add(Web.HttpUtility.ParseQueryString(r.ReadToEnd()))
            End Using
        End If
        Dim parts = ctx.Request.Url.AbsolutePath.Trim("/"c).Split("/"c)
        Dim json As Boolean = p("f") = "json" OrElse p("f") = "pjson"

        If parts.Last() = "generateToken" OrElse parts.Last() = "tokens" Then
            Dim user = m_pData.Elements("User").FirstOrDefault(Function(u) u.@name = p("username") AndAlso u.@password = p("password"))
            If user Is Nothing Then
                If json Then SendJson(ctx, ErrorOf(400, "Unable to generate token.")) Else Send(ctx, 403, "text/plain", Text.Encoding.UTF8.GetBytes("Invalid username or password."))
                Return
            End If
            Dim token As String = Guid.NewGuid().ToString("N")
            SyncLock m_pTokens
                m_pTokens.Add(token)
            End SyncLock
            ' Tokens are only kept in memory and this stub never expires them, although the answer
            ' reports an expiry one hour ahead; ArcGIS Server refuses a token once it has expired.
            If json Then SendJson(ctx, New Dictionary(Of String, Object) From {{"token", token}, {"expires", DateTimeOffset.UtcNow.AddHours(1).ToUnixTimeMilliseconds()}}) Else Send(ctx, 200, "text/plain", Text.Encoding.UTF8.GetBytes(token))
            Return
        End If

        ' .../rest/services/NAME/MapServer/[layer/]operation[/image]
        Dim i As Integer = Array.IndexOf(parts, "MapServer")
        Dim service = If(i > 0, m_pData.Elements("Service").FirstOrDefault(Function(s) s.@name = parts(i - 1)), Nothing)
        If service Is Nothing Then
            Send(ctx, 404, "text/plain", Text.Encoding.UTF8.GetBytes("Service not found"))
            Return
        End If
        If service.@secured = "true" Then
            Dim known As Boolean
            SyncLock m_pTokens
                ' Any token this instance has issued passes for every secured service.
                known = p("token") IsNot Nothing AndAlso m_pTokens.Contains(p("token"))
            End SyncLock
            If Not known Then
                SendJson(ctx, ErrorOf(499, "Token Required"))
                Return
            End If
        End If
        Dim rest = parts.Skip(i + 1).ToArray()
        If rest.Length = 1 AndAlso rest(0) = "export" Then
            ' The map is always sent as PNG bytes, whatever the f, format, dpi or spatial
            ' reference parameters ask for; ArcGIS answers f=json with a JSON description that
            ' holds the image address instead.
            SendPng(ctx, Export(service, p))
        ElseIf rest.Length = 1 AndAlso rest(0) = "legend" Then
            SendJson(ctx, Legend(service))
        ElseIf rest.Length = 2 AndAlso rest(1) = "query" Then
            SendJson(ctx, Query(LayerOf(service, rest(0)), p("where")))
        ElseIf rest.Length = 3 AndAlso rest(1) = "images" Then
            SendPng(ctx, Swatch(LayerOf(service, rest(0))))
        Else
            SendJson(ctx, ErrorOf(400, "Unsupported operation"))
        End If
    End Sub

    Private Function LayerOf(ByVal service As XElement, ByVal id As String) As XElement
        Return service.Elements("Layer").FirstOrDefault(Function(l) l.@id = id)
    End Function

    Private Shared Function ErrorOf(ByVal code As Integer, ByVal message As String) As Object
        Return New Dictionary(Of String, Object) From {{"error", New Dictionary(Of String, Object) From {{"code", code}, {"message", message}, {"details", New String() {}}}}}
    End Function

    ''' <summary>The features of the layer whose attributes meet the where clause (evaluated by a DataTable).</summary>
    Private Function Query(ByVal layer As XElement, ByVal where As String) As Object
        If layer Is Nothing Then Return ErrorOf(400, "Invalid or missing input parameters.")
        Dim features = layer.Elements("Feature").ToList()
        Dim table As New DataTable()
        For Each name In features.SelectMany(Function(f) f.Attributes()).Select(Function(a) a.Name.LocalName).Where(Function(n) n <> "shape").Distinct()
            Dim values = features.Select(Function(f) f.Attribute(name)).Where(Function(a) a IsNot Nothing)
            Dim numeric As Boolean = values.All(Function(a) Double.TryParse(a.Value, NumberStyles.Float, CultureInfo.InvariantCulture, Nothing))
            table.Columns.Add(name, If(numeric, GetType(Double), GetType(String)))
        Next
        table.Columns.Add("@feature", GetType(Object))
        For Each f In features
            Dim row = table.NewRow()
            For Each a In f.Attributes().Where(Function(x) x.Name.LocalName <> "shape")
                row(a.Name.LocalName) = If(table.Columns(a.Name.LocalName).DataType Is GetType(Double), CObj(Double.Parse(a.Value, CultureInfo.InvariantCulture)), a.Value)
            Next
            row("@feature") = f
            table.Rows.Add(row)
        Next
        Dim found As DataRow()
        Try
            ' The where clause is evaluated as a DataTable expression, not as the SQL where clause
            ' ArcGIS takes, so some valid ArcGIS clauses fail here with the invalid where clause
            ' error.
            found = table.Select(If(String.IsNullOrEmpty(where), "", where))
        Catch ex As Exception
            Return ErrorOf(400, "Unable to complete operation: invalid where clause.")
        End Try
        Dim type As String = layer.@geometryType
        Dim result As New List(Of Object)
        ' Each matching feature comes back with all its attributes and its geometry; outFields,
        ' returnGeometry and spatial filters, which ArcGIS applies, are ignored here.
        For Each row In found
            Dim attributes As New Dictionary(Of String, Object)
            For Each c As DataColumn In table.Columns
                If c.ColumnName <> "@feature" Then attributes(c.ColumnName) = If(row.IsNull(c), Nothing, row(c))
            Next
            Dim pts = Shape(CType(row("@feature"), XElement))
            Dim coords = pts.Select(Function(q) New Double() {q.X, q.Y}).ToArray()
            Dim geometry As Object
            If type = "esriGeometryPoint" Then
                geometry = New Dictionary(Of String, Object) From {{"x", pts(0).X}, {"y", pts(0).Y}}
            ElseIf type = "esriGeometryPolyline" Then
                geometry = New Dictionary(Of String, Object) From {{"paths", {coords}}}
            Else
                geometry = New Dictionary(Of String, Object) From {{"rings", {coords.Concat({coords(0)}).ToArray()}}}
            End If
            result.Add(New Dictionary(Of String, Object) From {{"attributes", attributes}, {"geometry", geometry}})
        Next
        Return New Dictionary(Of String, Object) From {{"geometryType", type}, {"features", result}}
    End Function

    Private Shared Function Shape(ByVal feature As XElement) As List(Of PointD)
        Return feature.@shape.Split(","c).Select(Function(pair)
                                                     Dim xy = pair.Trim().Split(" "c)
                                                     Return New PointD(Double.Parse(xy(0), CultureInfo.InvariantCulture), Double.Parse(xy(1), CultureInfo.InvariantCulture))
                                                 End Function).ToList()
    End Function

    ''' <summary>The map of the bounding box at the asked size: the service's background (left out when transparent)
    ''' and the features of the shown layers (all when no "show:" list is given).</summary>
    Private Function Export(ByVal service As XElement, ByVal p As Specialized.NameValueCollection) As Bitmap
        Dim box = p("bbox").Split(","c).Select(Function(v) Double.Parse(v, CultureInfo.InvariantCulture)).ToArray()
        Dim size = If(p("size"), "400,400").Split(","c).Select(Function(v) Integer.Parse(v)).ToArray()
        Dim shown As String() = Nothing
        If p("layers") IsNot Nothing AndAlso p("layers").StartsWith("show:") Then shown = p("layers").Substring(5).Split({","c}, StringSplitOptions.RemoveEmptyEntries)
        Dim image As New Bitmap(size(0), size(1), PixelFormat.Format32bppArgb)
        Using g = Graphics.FromImage(image)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            If p("transparent") <> "true" Then g.Clear(ColorOf(service.@background)) Else g.Clear(Color.Transparent)
            Dim toPixel = Function(q As PointD) New PointF(CSng((q.X - box(0)) / (box(2) - box(0)) * size(0)), CSng(size(1) - (q.Y - box(1)) / (box(3) - box(1)) * size(1)))
            For Each layer In service.Elements("Layer").Where(Function(l) shown Is Nothing OrElse shown.Contains(l.@id))
                For Each f In layer.Elements("Feature")
                    Draw(g, layer, Shape(f).Select(toPixel).ToArray())
                Next
            Next
        End Using
        Return image
    End Function

    Private Shared Sub Draw(ByVal g As Graphics, ByVal layer As XElement, ByVal pts As PointF())
        Dim c As Color = ColorOf(layer.@color)
        Using pen As New Pen(c, 2), brush As New SolidBrush(Color.FromArgb(110, c)), solid As New SolidBrush(c)
            Select Case layer.@geometryType
                Case "esriGeometryPoint" : g.FillEllipse(solid, pts(0).X - 5, pts(0).Y - 5, 10, 10)
                Case "esriGeometryPolyline" : g.DrawLines(pen, pts)
                Case Else
                    g.FillPolygon(brush, pts)
                    g.DrawPolygon(pen, pts)
            End Select
        End Using
    End Sub

    ''' <summary>One legend entry per layer, its symbol as a 20x20 swatch (data and image address).</summary>
    Private Function Legend(ByVal service As XElement) As Object
        Dim layers As New List(Of Object)
        For Each layer In service.Elements("Layer")
            Dim png As Byte() = PngBytes(Swatch(layer))
            Dim entry As New Dictionary(Of String, Object) From {{"label", ""}, {"url", "symbol" & layer.@id}, {"imageData", Convert.ToBase64String(png)},
                {"contentType", "image/png"}, {"height", 20}, {"width", 20}}
            layers.Add(New Dictionary(Of String, Object) From {{"layerId", CInt(layer.@id)}, {"layerName", layer.@name}, {"layerType", "Feature Layer"},
                {"minScale", 0}, {"maxScale", 0}, {"legend", {entry}}})
        Next
        Return New Dictionary(Of String, Object) From {{"layers", layers}}
    End Function

    Private Shared Function Swatch(ByVal layer As XElement) As Bitmap
        Dim image As New Bitmap(20, 20, PixelFormat.Format32bppArgb)
        Using g = Graphics.FromImage(image)
            If layer IsNot Nothing Then
                Select Case layer.@geometryType
                    Case "esriGeometryPoint" : Draw(g, layer, {New PointF(10, 10)})
                    Case "esriGeometryPolyline" : Draw(g, layer, {New PointF(2, 16), New PointF(18, 4)})
                    Case Else : Draw(g, layer, {New PointF(2, 2), New PointF(18, 2), New PointF(18, 18), New PointF(2, 18)})
                End Select
            End If
        End Using
        Return image
    End Function

    Private Shared Function ColorOf(ByVal rgb As String) As Color
        Dim v = If(rgb, "255,255,255").Split(","c).Select(Function(s) Integer.Parse(s.Trim())).ToArray()
        Return Color.FromArgb(v(0), v(1), v(2))
    End Function

    Private Shared Function PngBytes(ByVal image As Bitmap) As Byte()
        Using m As New MemoryStream()
            image.Save(m, ImageFormat.Png)
            Return m.ToArray()
        End Using
    End Function

    Private Shared Sub SendPng(ByVal ctx As HttpListenerContext, ByVal image As Bitmap)
        Send(ctx, 200, "image/png", PngBytes(image))
    End Sub

    Private Shared Sub SendJson(ByVal ctx As HttpListenerContext, ByVal value As Object)
        Send(ctx, 200, "application/json", Text.Encoding.UTF8.GetBytes(New JavaScriptSerializer().Serialize(value)))
    End Sub

    Private Shared Sub Send(ByVal ctx As HttpListenerContext, ByVal status As Integer, ByVal type As String, ByVal body As Byte())
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = type
        ctx.Response.ContentLength64 = body.Length
        ctx.Response.OutputStream.Write(body, 0, body.Length)
        ctx.Response.Close()
    End Sub

    Private Structure PointD
        Public X, Y As Double
        Public Sub New(ByVal x As Double, ByVal y As Double)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure
End Class
