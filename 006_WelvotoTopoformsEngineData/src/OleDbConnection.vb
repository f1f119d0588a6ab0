' Wraps a System.Data.OleDb.OleDbConnection so the engine can use it through IConnection and other
' code can use it as a standard IDbConnection. Create must run first. It reads the name and open
' attributes from an XML element, builds the connection string from the connection_string tag,
' tries to decrypt any Password value, and opens the connection when open is true. Most
' IDbConnection members pass straight through to the inner connection. Close, Dispose and
' OpenDbConnection first write a debug trace of the connection string with the password parts
' masked.
Imports Welvoto.Topoforms.Engine.API

Public Class OleDbConnection
    Implements IConnection, IDbConnection

    ''' <summary>
    ''' Set by Create; Workspace returns it only when it implements IWorkspace.
    ''' </summary>
    Protected m_pParent As IObject
    ''' <summary>
    ''' Kept so Identifier can fall back to the element's tag name.
    ''' </summary>
    Protected m_pXmlElement As System.Xml.XmlElement

    Protected m_pOleDbConnection As System.Data.OleDb.OleDbConnection
    ''' <summary>
    ''' Filled by Create; Attribute, Name and Identifier read from this table rather than from the
    ''' XML.
    ''' </summary>
    Protected m_pAttributes As Hashtable ' Extra attributes not Stored for API
    ''' <summary>
    ''' CommitTransaction and RollbackTransaction act on this only when it is set, and clear it
    ''' afterwards.
    ''' </summary>
    Protected m_transaction As IDbTransaction

    ''' <summary>
    ''' The table exists before Create runs, so Attribute returns its default instead of failing on
    ''' an unconfigured instance.
    ''' </summary>
    Public Sub New()
        m_pAttributes = New Hashtable
    End Sub

#Region "PUBLIC IConnection"
    Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IConnection.Create

        Dim xconn As XML
        ' With a null element no inner connection is built, so any later member that touches it
        ' will throw.
        If XMLElement Is Nothing Then Exit Sub
        m_pParent = Parent
        m_pXmlElement = XMLElement

        xconn = New XML(m_pXmlElement)
        ' Stores name and open in m_pAttributes; open is read back below to decide whether to
        ' connect at once.
        xconn.SetAttribute(m_pAttributes, "name", "default", "empty")
        xconn.SetAttribute(m_pAttributes, "open", True, "boolean")

        m_pOleDbConnection = New System.Data.OleDb.OleDbConnection
        If Not m_pOleDbConnection Is Nothing Then
            Dim sPass As String
            Dim sConnectionString As String = CStr(xconn.LoadTag("connection_string", "string", True, False, True, Nothing))
            'Se ha la Password cifrata provo a decifrarla
            Dim s() As String = sConnectionString.Split(";"c)
            ' Each segment that starts with "Password" (case-sensitive, no trimming) goes through
            ' App.AesDecryptPass. If decryption throws, the value is kept as written, so
            ' plain-text passwords still work. For example, "Provider=P;Password=abc" splits into
            ' two parts and only the second is rewritten.
            For i As Integer = 0 To s.Length - 1
                If s(i).StartsWith("Password") Then
                    sPass = s(i).Replace("Password=", "")
                    Try
                        Dim sPassCript As String = App.AesDecryptPass(sPass)
                        s(i) = "Password=" + sPassCript
                    Catch ex As Exception
                        s(i) = "Password=" + sPass  'Lo lascio com'era nel caso non fosse criptata
                    End Try
                End If
            Next
            ' Rejoining with ";" keeps the segment order. Empty segments from a trailing ";" come
            ' back as they were.
            Dim sConnectionStringDeCipher As String = String.Join(";", s)
            'Provo ad assegnare ...
            Try
                ' If the provider rejects the rebuilt string, the original string from the XML is
                ' assigned instead.
                m_pOleDbConnection.ConnectionString = sConnectionStringDeCipher
            Catch ex2 As Exception
                'In caso di anomalia carico la connection string originale
                m_pOleDbConnection.ConnectionString = sConnectionString
            End Try
            ' The open attribute is late-bound and compared to True. Only then does the connection
            ' open during Create.
            If m_pAttributes.Item("open") = True Then Open()
        End If
    End Sub

    Public Sub Destroy() Implements IConnection.Destroy
        Close()
        ' After Destroy, members that use the inner connection can no longer be called.
        m_pOleDbConnection = Nothing
    End Sub

    Public ReadOnly Property Workspace() As IWorkspace Implements IConnection.Workspace
        Get
            If m_pParent Is Nothing Then Return Nothing
            If TypeOf m_pParent Is IWorkspace Then
                Return CType(m_pParent, IWorkspace)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Property ConnectionString() As String Implements IConnection.ConnectionString
        Get
            Return m_pOleDbConnection.ConnectionString
        End Get
        Set(ByVal Value As String)
            m_pOleDbConnection.ConnectionString = Value
        End Set
    End Property

    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IConnection.Attribute
        Get
            Try
                ' A missing key, or any error in the lookup, returns the caller's default.
                If m_pAttributes.Contains(Name) = False Then Return [default]
                Return m_pAttributes.Item(Name)
            Catch
                Return [default]
            End Try
        End Get
    End Property

    Public ReadOnly Property Identifier() As String Implements IConnection.Identifier
        Get
            ' Identifier order: "identifier" first, then "name", then the XML element's tag name.
            If m_pAttributes.Contains("identifier") Then Return CType(m_pAttributes.Item("identifier"), String)
            If m_pAttributes.Contains("name") Then Return CType(m_pAttributes.Item("name"), String)
            Return m_pXmlElement.Name
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IConnection.Name
        Get
            Return CStr(Attribute("name"))
        End Get
    End Property

    Public ReadOnly Property IsEditing() As Boolean Implements IConnection.IsEditing
        Get
            ' Reports True whatever the connection state is.
            Return True
        End Get
    End Property

    Public ReadOnly Property IsOpen() As Boolean Implements IConnection.IsOpen
        Get
            Try
                ' Any error, such as there being no inner connection yet, is reported as closed
                ' instead of being thrown.
                Return m_pOleDbConnection.State = ConnectionState.Open
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public Sub Open() Implements IConnection.Open
        OpenDbConnection()
    End Sub

    Public Function IsEqual(ByVal connection As IConnection) As Boolean Implements IConnection.IsEqual
        If connection Is Nothing Then Return False
        If TypeOf connection Is OleDbConnection Then
            Dim pOleDbConnection As OleDbConnection = CType(connection, OleDbConnection)
            ' Two connections are equal only if both are this class and their connection strings
            ' match, ignoring case.
            Return String.Compare(ConnectionString, pOleDbConnection.ConnectionString, True) = 0
        Else
            Return False
        End If
    End Function

    Public Sub BeginTransaction_TF() Implements IConnection.BeginTransaction
    End Sub

    Public Sub CommitTransaction() Implements IConnection.CommitTransaction
        If Not m_transaction Is Nothing Then
            ' The reference is cleared after commit, so a second call does nothing.
            m_transaction.Commit()
            m_transaction = Nothing
        End If
    End Sub

    Public Sub RollbackTransaction() Implements IConnection.RollbackTransaction
        If Not m_transaction Is Nothing Then
            m_transaction.Rollback()
            m_transaction = Nothing
        End If
    End Sub

#End Region
#Region "PUBLIC IDbConnection"
    Public Function BeginTransaction() As IDbTransaction Implements IDbConnection.BeginTransaction
        ' The provider transaction is returned to the caller and not stored in m_transaction, so
        ' CommitTransaction and RollbackTransaction do not act on it.
        Return m_pOleDbConnection.BeginTransaction
    End Function

    Public Function BeginTransaction(ByVal il As System.Data.IsolationLevel) As IDbTransaction Implements IDbConnection.BeginTransaction
        Return m_pOleDbConnection.BeginTransaction(il)
    End Function

    Public Sub ChangeDatabase(ByVal databaseName As String) Implements IDbConnection.ChangeDatabase
        m_pOleDbConnection.ChangeDatabase(databaseName)
    End Sub

    Public Sub Close() Implements IDbConnection.Close
        'Elimino elementi sensibili...
        Dim s() As String = ConnectionString.Split(";"c)
        Dim MessTrace As String
        For i As Integer = 0 To s.Length - 1
            If s(i).Trim().StartsWith("Password", StringComparison.OrdinalIgnoreCase) OrElse s(i).Trim().StartsWith("Pwd", StringComparison.OrdinalIgnoreCase) Then s(i) = "Password=xxxxxx"
        Next
        MessTrace = String.Join(";", s)

        App.Trace("tdDLLxmlDATA-Connection-Close:" + MessTrace, App.logSeverity.Debug)
        ' The "-OK" trace is written only if Close returns without throwing.
        m_pOleDbConnection.Close()
        App.Trace("tdDLLxmlDATA-Connection-Close-OK", App.logSeverity.Debug)
    End Sub

    ''' <summary>
    ''' Private implementation, so IDbConnection callers reach the same inner string as the public
    ''' ConnectionString property.
    ''' </summary>
    Private Property IDbConnection_ConnectionString() As String Implements IDbConnection.ConnectionString
        Get
            Return m_pOleDbConnection.ConnectionString
        End Get
        Set(ByVal Value As String)
            m_pOleDbConnection.ConnectionString = Value
        End Set
    End Property

    Public ReadOnly Property ConnectionTimeout() As Integer Implements IDbConnection.ConnectionTimeout
        Get
            ' Each read writes the timeout to the debug trace before returning it.
            App.Trace("tdDLLxmlDATA-ConnectionTimeout:" + CStr(m_pOleDbConnection.ConnectionTimeout), App.logSeverity.Debug)
            Return m_pOleDbConnection.ConnectionTimeout
        End Get
    End Property

    Public Function CreateCommand() As IDbCommand Implements IDbConnection.CreateCommand
        Return m_pOleDbConnection.CreateCommand
    End Function

    Public ReadOnly Property Database() As String Implements IDbConnection.Database
        Get
            Return m_pOleDbConnection.Database
        End Get
    End Property

    Public Sub Dispose() Implements IDbConnection.Dispose
        'Elimino elementi sensibili...
        Dim s() As String = ConnectionString.Split(";"c)
        Dim MessTrace As String
        For i As Integer = 0 To s.Length - 1
            If s(i).Trim().StartsWith("Password", StringComparison.OrdinalIgnoreCase) OrElse s(i).Trim().StartsWith("Pwd", StringComparison.OrdinalIgnoreCase) Then s(i) = "Password=xxxxxx"
        Next
        MessTrace = String.Join(";", s)
        App.Trace("tdDLLxmlDATA-Connection-Dispose:" + MessTrace, App.logSeverity.Debug)
        ' Runs after the masked trace. A second trace confirms that Dispose returned.
        m_pOleDbConnection.Dispose()
        App.Trace("tdDLLxmlDATA-Connection-Dispose:", App.logSeverity.Debug)
    End Sub

    ''' <summary>
    ''' Shared by Open and IDbConnection.Open, so both paths trace and open the connection the same
    ''' way.
    ''' </summary>
    Public Sub OpenDbConnection()
        'Elimino elementi sensibili...
        Dim s() As String = ConnectionString.Split(";"c)
        Dim MessTrace As String
        For i As Integer = 0 To s.Length - 1
            If s(i).Trim().StartsWith("Password", StringComparison.OrdinalIgnoreCase) OrElse s(i).Trim().StartsWith("Pwd", StringComparison.OrdinalIgnoreCase) Then s(i) = "Password=xxxxxx"
        Next
        MessTrace = String.Join(";", s)
        App.Trace("tdDLLxmlDATA-Connection-OpenDbConnection:" + MessTrace, App.logSeverity.Debug)
        ' OleDbConnection.Open throws if the connection is already open or the string is invalid,
        ' and the trace below is then skipped.
        m_pOleDbConnection.Open()
        App.Trace("tdDLLxmlDATA-Connection-OpenDbConnection-OK", App.logSeverity.Debug)
    End Sub

    Private Sub IDbConnection_Open() Implements IDbConnection.Open
        OpenDbConnection()
    End Sub

    Public ReadOnly Property State() As ConnectionState Implements IDbConnection.State
        Get
            Return m_pOleDbConnection.State
        End Get
    End Property

    ''' <summary>
    ''' Exposes the inner provider connection itself. Calls made on it bypass the tracing in this
    ''' class.
    ''' </summary>
    Public ReadOnly Property DbConnection() As IDbConnection
        Get
            Return m_pOleDbConnection
        End Get
    End Property

#End Region

End Class
