' Wraps an ArcGIS geodatabase workspace as an engine connection configured from an XML element.
' Create loads the element's settings into a hashtable and calls Open when the open setting is
' true. Open builds a workspace factory and connects by connection string, by connection file, or
' by a property set built either from a connection dictionary or from the individual settings. The
' transaction methods run edit operations inside the workspace's edit session, and m_startEdited
' records whether this object started that session, so commit and rollback end only a session it
' began. OpenTable, OpenFeatureClass and OpenDomain open the connection on demand and return
' Nothing on any failure.
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.API
Imports System.Xml
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports Welvoto.ConnectWorkspace

Namespace ESRI.Data
Public Class Connection
    Implements IConnection

#Region "Members"
    ''' <summary>
    ''' Set by Create; the Workspace property returns it only when it implements the engine
    ''' IWorkspace.
    ''' </summary>
    Protected m_pParent As IObject
    Protected m_pXmlElement As XmlElement
    ''' <summary>
    ''' Connection settings keyed by name, filled in Create and read through Attribute.
    ''' </summary>
    Protected m_pAttributes As Hashtable = New Hashtable

    ''' <summary>
    ''' The open ArcGIS workspace; IsOpen is True while this is not Nothing, and Destroy releases
    ''' and clears it.
    ''' </summary>
    Protected m_pWorkspace As Global.ESRI.ArcGIS.Geodatabase.IWorkspace

    ''' <summary>
    ''' Loaded from the auto_start_edit tag in Create; when False, BeginTransaction throws and
    ''' StartEdit returns False if no edit session is already running.
    ''' </summary>
    Protected m_autoStartEdit As Boolean = False
    ''' <summary>
    ''' True only while an edit session started by BeginTransaction or StartEdit is open, so commit
    ''' and rollback stop only that session and leave one opened elsewhere running.
    ''' </summary>
    Protected m_startEdited As Boolean = False
#End Region

#Region "Constructor"
    Sub New()
    End Sub
    ''' <summary>
    ''' Wraps an already open workspace, so IsOpen is True at once and Open does nothing; Attribute
    ''' finds no settings until Create runs.
    ''' </summary>
    Sub New(ByVal workspace As Global.ESRI.ArcGIS.Geodatabase.IWorkspace)
        m_pWorkspace = workspace
    End Sub
#End Region

#Region "Create"
    Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement) Implements IConnection.Create
        m_pParent = Parent
        m_pXmlElement = XMLElement
        Dim pXML As API.XML = New API.XML(m_pXmlElement)

        ' Each call records one setting in m_pAttributes, which Open, Identifier and Name read
        ' later; the keys given Nothing here are the ones Open tests against Nothing to choose how
        ' to connect.
        pXML.SetAttribute(m_pAttributes, "name", "spatial", "empty")
        pXML.SetAttribute(m_pAttributes, "connection_string", Nothing, "empty")
        pXML.SetAttribute(m_pAttributes, "connection_file", Nothing, "empty")
        pXML.SetAttribute(m_pAttributes, "db_connection_properties", Nothing, "empty")
        pXML.SetAttribute(m_pAttributes, "dbclient", Nothing, "empty")
        pXML.SetAttribute(m_pAttributes, "server", Nothing, "empty")
        pXML.SetAttribute(m_pAttributes, "database", Nothing, "empty")
        pXML.SetAttribute(m_pAttributes, "instance", Nothing, "empty")
        pXML.SetAttribute(m_pAttributes, "user", Nothing, "empty")
        pXML.SetAttribute(m_pAttributes, "password", Nothing, "empty")
        pXML.SetAttribute(m_pAttributes, "version", Nothing, "empty")
        pXML.SetAttribute(m_pAttributes, "workspace_factory_assembly_name", "ESRI.ArcObjects.Core", "empty")
        pXML.SetAttribute(m_pAttributes, "workspace_factory_class_name", String.Empty, "empty")
        pXML.SetAttribute(m_pAttributes, "open", True, "boolean")

        m_autoStartEdit = pXML.LoadTag("auto_start_edit", "empty", False, False, True, False)

        ' Connecting happens at load time unless the open setting is false; otherwise a caller
        ' must call Open or one of the Open* methods.
        If m_pAttributes("open") = True Then Open()
    End Sub
#End Region

#Region "Destroy"
    Sub Destroy() Implements IConnection.Destroy
        ' Only the workspace reference held here is released; clearing the field makes IsOpen
        ' False, so a later Open can reconnect.
        If Not m_pWorkspace Is Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(m_pWorkspace) Then Runtime.InteropServices.Marshal.ReleaseComObject(m_pWorkspace)
        m_pWorkspace = Nothing
    End Sub
#End Region

#Region "Identifier"
    Public ReadOnly Property Identifier() As String Implements IConnection.Identifier
        Get
            ' Order of preference is an identifier setting, then name, then the XML element's tag
            ' name; that last fallback needs Create to have run.
            If m_pAttributes.Contains("identifier") Then Return m_pAttributes("identifier")
            If m_pAttributes.Contains("name") Then Return m_pAttributes("name")
            Return m_pXmlElement.Name
        End Get
    End Property
#End Region

#Region "Attributes"
    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IConnection.Attribute
        Get
            Try
                ' A missing key and any lookup error both yield the caller's default, so a stored
                ' Nothing and an absent key look the same.
                If Not m_pAttributes.Contains(Name) Then Return [default]
                Return m_pAttributes(Name)
            Catch ex As Exception
                Return [default]
            End Try
        End Get
    End Property
#End Region

#Region "Workspace"
    Public ReadOnly Property Workspace() As Welvoto.Topoforms.Engine.Data.IWorkspace Implements IConnection.Workspace
        Get
            If m_pParent Is Nothing OrElse Not TypeOf m_pParent Is Welvoto.Topoforms.Engine.Data.IWorkspace Then Return Nothing
            Return m_pParent
        End Get
    End Property
#End Region

#Region "ESRIWorkspace"
    Public ReadOnly Property ESRIWorkspace() As Global.ESRI.ArcGIS.Geodatabase.IWorkspace Implements IConnection.ESRIWorkspace
        Get
            Return m_pWorkspace
        End Get
    End Property
#End Region

#Region "ConnectionString"
    Public Property ConnectionString() As String Implements IConnection.ConnectionString
        Get
            Try
                ' The getter reads the live workspace, not the connection_string setting, so it
                ' returns an empty string until the connection is open.
                If m_pWorkspace Is Nothing Then Return String.Empty
                Dim PSet As IPropertySet = m_pWorkspace.ConnectionProperties
                Dim VP, VI As Object

                VP = Nothing
                VI = Nothing

                ' GetAllProperties fills parallel arrays of property names and values.
                PSet.GetAllProperties(VP, VI)
                Dim Str As String = String.Empty

                Dim n As Integer
                ' Builds KEY=value; pairs. For example, SERVER=srv and USER=u give
                ' SERVER=srv;USER=u once the trailing semicolon is cut. With no properties,
                ' Substring gets length -1 and throws, and the catch turns that into an empty
                ' string.
                For n = 0 To PSet.Count - 1
                    Str += VP(n).ToString + "=" + VI(n) + ";"
                Next
                Return Str.Substring(0, Str.Length - 1)
            Catch nex As AppException
                Return String.Empty
            Catch ex As Exception
                Return String.Empty
            End Try
        End Get
        Set(ByVal Value As String)
            ' Only the stored setting changes; it takes effect on the next Open, and only if no
            ' workspace is open yet.
            m_pAttributes("connection_string") = Value
        End Set
    End Property
#End Region

#Region "Name" 'Nom de la connexion
    Public ReadOnly Property Name() As String Implements IConnection.Name
        Get
            Return Attribute("name")
        End Get
    End Property
#End Region

#Region "IsOpen" 'Etat de l'ouverture de la connexion
    Public ReadOnly Property IsOpen() As Boolean Implements IConnection.IsOpen
        Get
            Return Not m_pWorkspace Is Nothing
        End Get
    End Property
#End Region

#Region "Open"
    Sub Open() Implements IConnection.Open
        ' Opening twice does nothing; Destroy drops the current workspace so that a later Open can
        ' reconnect.
        If IsOpen Then Return
        Dim pWSF2 As Global.ESRI.ArcGIS.Geodatabase.IWorkspaceFactory2
        Dim pPSet As IPropertySet
        ' The factory comes from the two workspace_factory settings; if none is produced, Open
        ' returns without error and IsOpen stays False.
        pWSF2 = Assembly.CreateInstance(Attribute("workspace_factory_assembly_name"), Attribute("workspace_factory_class_name"), Nothing)

        If pWSF2 Is Nothing Then Return

        pPSet = Nothing

        Try
            Dim pConnect As Dictionary(Of String, String) = Nothing
            Dim strMsg As Object = String.Empty
            Try
                ' strMsg stays empty only when the connection dictionary was obtained. A failure
                ' here is not fatal; it makes the property-set route below use the individual
                ' settings instead.
                pConnect = clsConnect.Instance.GetKeyValuePropertySetConnect(m_pXmlElement)

            Catch ex As Exception
                strMsg = ex.Message
            End Try

            ' Precedence is a connection_string setting, then connection_file, then a property
            ' set.
            If Not Attribute("connection_string") Is Nothing Then
                m_pWorkspace = pWSF2.OpenFromString(Attribute("connection_string"), 0)
            ElseIf Not Attribute("connection_file") Is Nothing Then
                m_pWorkspace = pWSF2.OpenFromFile(Attribute("connection_file"), 0)
            Else
                If strMsg <> String.Empty Then
                    pPSet = New PropertySetClass
                    ' Only settings that are present are added to the property set.
                    If Not Attribute("server") Is Nothing Then pPSet.SetProperty("SERVER", Attribute("server"))
                    If Not Attribute("db_connection_properties") Is Nothing Then pPSet.SetProperty("DB_CONNECTION_PROPERTIES", Attribute("db_connection_properties"))
                    If Not Attribute("dbclient") Is Nothing Then pPSet.SetProperty("DBCLIENT", Attribute("dbclient"))
                    If Not Attribute("database") Is Nothing Then pPSet.SetProperty("DATABASE", Attribute("database"))
                    If Not Attribute("instance") Is Nothing Then pPSet.SetProperty("INSTANCE", Attribute("instance"))
                    If Not Attribute("user") Is Nothing Then pPSet.SetProperty("USER", Attribute("user"))
                    If Not Attribute("version") Is Nothing Then pPSet.SetProperty("VERSION", Attribute("version"))
                    If Not Attribute("password") Is Nothing Then
                        ' The stored password is first tried as an encrypted value; if decryption
                        ' or the open with the decrypted text throws, the open is retried with the
                        ' stored text as is.
                        Try
                            Dim StrPass As String = App.AesDecryptPass(Attribute("password"))
                            pPSet.SetProperty("PASSWORD", StrPass)
                            m_pWorkspace = pWSF2.Open(pPSet, 0)
                        Catch ex As Exception
                            pPSet.SetProperty("PASSWORD", Attribute("password"))
                            m_pWorkspace = pWSF2.Open(pPSet, 0)
                        End Try
                    Else
                        m_pWorkspace = pWSF2.Open(pPSet, 0)
                    End If
                Else
                    pPSet = New PropertySetClass
                    ' The dictionary route copies six fixed keys; a key missing from pConnect
                    ' throws, and the outer catch wraps that error.
                    pPSet.SetProperty("SERVER", pConnect("SERVER"))
                    pPSet.SetProperty("DATABASE", pConnect("DATABASE"))
                    pPSet.SetProperty("INSTANCE", pConnect("INSTANCE"))
                    pPSet.SetProperty("USER", pConnect("USER"))
                    pPSet.SetProperty("VERSION", pConnect("VERSION"))
                    ' Same decrypt-then-raw fallback as the settings route.
                    Try
                        Dim StrPass As String = App.AesDecryptPass(pConnect("PASSWORD"))
                        pPSet.SetProperty("PASSWORD", StrPass)
                        m_pWorkspace = pWSF2.Open(pPSet, 0)
                    Catch ex As Exception
                        pPSet.SetProperty("PASSWORD", pConnect("PASSWORD"))
                        m_pWorkspace = pWSF2.Open(pPSet, 0)
                    End Try

                End If
            End If

        Catch ex As Exception
            ' Every failure surfaces as an AppException naming the connection, with the original
            ' exception passed along.
            Throw New AppException(ex, "Impossible d'ouvrir la connection '" + m_pAttributes("name").ToString + "'")
        Finally
            ' The factory and the property set are released on every path; only the workspace is
            ' kept.
            If Runtime.InteropServices.Marshal.IsComObject(pWSF2) Then Runtime.InteropServices.Marshal.ReleaseComObject(pWSF2)
            If Not pPSet Is Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(pPSet) Then Runtime.InteropServices.Marshal.ReleaseComObject(pPSet)
        End Try
    End Sub
#End Region

#Region "IsEqual"
    Function IsEqual(ByVal otherConnection As Welvoto.Topoforms.Engine.Data.IConnection) As Boolean Implements IConnection.IsEqual
        If otherConnection Is Nothing Then Return False

        ' Any exception, such as either workspace being Nothing, gives False.
        Try
            If TypeOf otherConnection Is Connection Then
                Dim cnx As Connection = otherConnection
                ' Equal means both are Connection objects whose workspaces report the same number
                ' of properties, with equal values at each index; array values are skipped. For
                ' example, SERVER=a and USER=u on both sides give True, while a different USER
                ' gives False.
                If m_pWorkspace.ConnectionProperties.Count = cnx.m_pWorkspace.ConnectionProperties.Count Then
                    Dim i, n As Integer
                    n = m_pWorkspace.ConnectionProperties.Count

                    Dim Vp1p, Vp1v, Vp2p, Vp2v As Object

                    Vp1p = Nothing : Vp1v = Nothing
                    m_pWorkspace.ConnectionProperties.GetAllProperties(Vp1p, Vp1v)
                    Vp2p = Nothing : Vp2v = Nothing
                    cnx.m_pWorkspace.ConnectionProperties.GetAllProperties(Vp2p, Vp2v)

                    Dim Res As Boolean = True

                    For i = 0 To n - 1
                        If TypeOf Vp1v(i) Is Array Then
                        Else
                            Res = Res And (Vp1v(i) = Vp2v(i))
                        End If

                        If Not Res Then Return False

                    Next
                    Return True
                End If
            End If
        Catch ex As AppException

        Catch ex As Exception

        End Try

        Return False
    End Function
#End Region

#Region "Transaction"
    Sub BeginTransaction() Implements IConnection.BeginTransaction
        Dim pEdit As Global.ESRI.ArcGIS.Geodatabase.IWorkspaceEdit = m_pWorkspace
        If Not pEdit Is Nothing Then
            ' An existing session is reused; otherwise one is started with undo/redo only if auto
            ' start is on, and the call throws when it is off. Each call opens one edit operation
            ' that CommitTransaction or RollbackTransaction must close.
            If Not pEdit.IsBeingEdited Then
                If Not m_autoStartEdit Then Throw New Exception("Edition non démarrée")
                pEdit.StartEditing(True)
                m_startEdited = True
            End If
            pEdit.StartEditOperation()
        End If
    End Sub
    Sub CommitTransaction() Implements IConnection.CommitTransaction
        Dim pEdit As Global.ESRI.ArcGIS.Geodatabase.IWorkspaceEdit = m_pWorkspace

        If Not pEdit Is Nothing Then
            ' The edit operation is always stopped, but the session is saved and ended only when
            ' this object started it.
            pEdit.StopEditOperation()
            If pEdit.IsBeingEdited AndAlso m_startEdited = True Then pEdit.StopEditing(True)
            m_startEdited = False

            ''REFRESH
            Dim pDoc As IMxDocument = Nothing
            ' Redraws ArcMap's active view so committed edits appear; any failure in this refresh
            ' is swallowed.
            Try
                pDoc = ArcMap.Document
                Dim pView As IActiveView = pDoc.ActiveView
                pView.Refresh()
            Catch
            Finally
                If Not pDoc Is Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(pDoc) Then Runtime.InteropServices.Marshal.ReleaseComObject(pDoc)
            End Try
        End If
    End Sub
    Sub RollbackTransaction() Implements IConnection.RollbackTransaction
        Dim pEdit As Global.ESRI.ArcGIS.Geodatabase.IWorkspaceEdit = m_pWorkspace
        If Not pEdit Is Nothing Then
            Try
                ' Errors from aborting the operation are ignored, so the session can still be
                ' ended.
                pEdit.AbortEditOperation()
            Catch ex As AppException

            Catch ex As Exception

            End Try
            ' StopEditing(False) discards the session's edits, again only for a session this
            ' object started.
            If pEdit.IsBeingEdited AndAlso m_startEdited = True Then pEdit.StopEditing(False)
            m_startEdited = False
        End If
    End Sub

    Property AutoStartEdit() As Boolean Implements IConnection.AutoStartEdit
        Get
            Return m_autoStartEdit
        End Get
        Set(ByVal Value As Boolean)
            m_autoStartEdit = Value
        End Set
    End Property
#End Region

#Region "OpenTable"
    Public Function OpenTable(ByVal tableName As String) As Global.ESRI.ArcGIS.Geodatabase.ITable Implements IConnection.OpenTable
        Try
            ' Open runs first, so the connection opens on demand; a failure to connect or a name
            ' that cannot be opened gives Nothing.
            Open()
            Dim pFWS As Global.ESRI.ArcGIS.Geodatabase.IFeatureWorkspace = m_pWorkspace
            Return pFWS.OpenTable(tableName)
        Catch ex As AppException

        Catch ex As Exception

        End Try
        Return Nothing
    End Function
#End Region

#Region "OpenFeatureClass"
    Public Function OpenFeatureClass(ByVal featureClassName As String) As Global.ESRI.ArcGIS.Geodatabase.IFeatureClass Implements IConnection.OpenFeatureClass
        Try
            ' Same on-demand open and Nothing-on-failure as OpenTable.
            Open()
            Dim pFWS As Global.ESRI.ArcGIS.Geodatabase.IFeatureWorkspace = m_pWorkspace
            Return pFWS.OpenFeatureClass(featureClassName)
        Catch ex As AppException

        Catch ex As Exception

        End Try
        Return Nothing
    End Function
#End Region

#Region "OpenDomain"
    Public Function OpenDomain(ByVal domainName As String) As Global.ESRI.ArcGIS.Geodatabase.IDomain Implements IConnection.OpenDomain
        Try
            ' Same on-demand open and Nothing-on-failure as OpenTable.
            Open()
            Dim pWD As Global.ESRI.ArcGIS.Geodatabase.IWorkspaceDomains = m_pWorkspace
            Return pWD.DomainByName(domainName)
        Catch ex As AppException

        Catch ex As Exception

        End Try
        Return Nothing
    End Function
#End Region

#Region "StartEdit"
    Public Function StartEdit() As Boolean Implements IConnection.StartEdit
        Dim pEdit As Global.ESRI.ArcGIS.Geodatabase.IWorkspaceEdit = m_pWorkspace
        If pEdit Is Nothing Then Return False
        ' A session that is already running counts as success, even if something else started it,
        ' and m_startEdited is left unchanged.
        If pEdit.IsBeingEdited Then Return True
        If Not m_autoStartEdit Then Return False
        pEdit.StartEditing(True)
        m_startEdited = True
        ' The result reflects the workspace's state after the start request.
        Return pEdit.IsBeingEdited
    End Function
    Public ReadOnly Property IsEditing() As Boolean Implements IConnection.IsEditing
        Get
            Try
                ' A missing workspace, or one that does not support editing, raises an error here
                ' that is caught and gives False.
                Dim pEdit As Global.ESRI.ArcGIS.Geodatabase.IWorkspaceEdit = m_pWorkspace
                Return pEdit.IsBeingEdited
            Catch ex As AppException

            Catch ex As Exception

            End Try
            Return False
        End Get
    End Property
#End Region
End Class
End Namespace
