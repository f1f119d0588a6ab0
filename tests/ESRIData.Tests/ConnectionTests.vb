Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports EEsri = Welvoto.Topoforms.Engine.ESRI.Data

''' <summary>A server workspace factory as the connection element names one: it keeps the property
''' set it is given and opens the workspace file named by DATABASE.</summary>
Public Class ServerFactory
    Implements IWorkspaceFactory2
    ''' <summary>
    ''' Shared so a test can read the property set the engine built once the connection has opened.
    ''' One value serves every test. That works only because Gdb.vb turns off parallel test runs and
    ''' ConnectionTests.Open clears the value before each use.
    ''' </summary>
    Public Shared Received As IPropertySet
    ''' <summary>
    ''' Every call is passed on to the Access file factory. A server-style property set whose
    ''' DATABASE is a workspace file path therefore still opens a real workspace.
    ''' </summary>
    Private ReadOnly m_files As New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass()
    Public Function GetClassID() As UID Implements IWorkspaceFactory.GetClassID
        Return m_files.GetClassID()
    End Function
    Public Function IsWorkspace(ByVal fileName As String) As Boolean Implements IWorkspaceFactory.IsWorkspace
        Return m_files.IsWorkspace(fileName)
    End Function
    Public Function Open(ByVal ConnectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.Open
        ' Stored before the call is passed on, so the property set is kept even if opening the
        ' file then fails.
        Received = ConnectionProperties
        Return m_files.Open(ConnectionProperties, hWnd)
    End Function
    Public Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
        Return m_files.OpenFromFile(fileName, hWnd)
    End Function
    Public Function OpenFromString(ByVal connectStr As String, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory2.OpenFromString
        Return m_files.OpenFromString(connectStr, hWnd)
    End Function
End Class

''' <summary>Server connections (property set, encrypted password) and connection faults.</summary>
Public Class ConnectionTests
    ''' <summary>
    ''' Factory attributes that name this assembly and ServerFactory, used in a connection element
    ''' in place of Gdb.Factory. The trailing space lets the next attribute follow directly.
    ''' </summary>
    Private Const Server As String = "workspace_factory_assembly_name=""ESRIData.Tests"" workspace_factory_class_name=""ESRIData.Tests.ServerFactory"" "

    ''' <summary>The password and its closing NUL encrypted with the key and IV the registry holds for TopoForms.</summary>
    Private Shared Function Encrypted(ByVal password As String) As String
        ' The key is bytes 1 to 16 and the IV is bytes 100 to 115. Both are stored as hex with the
        ' dashes removed, so the key becomes 0102030405060708090A0B0C0D0E0F10.
        Dim key As Byte() = Enumerable.Range(1, 16).Select(Function(i) CByte(i)).ToArray()
        Dim iv As Byte() = Enumerable.Range(100, 16).Select(Function(i) CByte(i)).ToArray()
        Using k = Registry.LocalMachine.CreateSubKey("Software\Welvoto\TopoForms\Version " & App.GetTopoFormsVersion() & "\Application")
            k.SetValue("AesKey", BitConverter.ToString(key).Replace("-", ""))
            k.SetValue("AesIV", BitConverter.ToString(iv).Replace("-", ""))
        End Using
        ' The closing NUL is encrypted along with the password, so for s3cret seven UTF-8 bytes go
        ' in.
        Dim plain As Byte() = System.Text.Encoding.UTF8.GetBytes(password & vbNullChar)
        Using aes As New RijndaelManaged With {.Mode = CipherMode.CFB, .Padding = PaddingMode.Zeros, .KeySize = 128, .BlockSize = 128, .Key = key, .IV = iv}
            ' In CFB each ciphertext byte is its plain byte XORed with a keystream, so the leading
            ' bytes stand alone. Take drops the bytes produced only by the zero padding: for
            ' s3cret, 7 of 16 bytes are kept, giving 12 Base64 characters.
            Return Convert.ToBase64String(aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length).Take(plain.Length).ToArray())
        End Using
    End Function

    Private Shared Function Open(ByVal connection As String) As EEsri.IConnection
        Dim file = Gdb.NewFile()
        ' Cleared so that a property set left by an earlier test cannot satisfy this test's
        ' assertions.
        ServerFactory.Received = Nothing
        ' Every FILE in the element becomes the new file's path, so DATABASE names a workspace the
        ' Access factory can open.
        Dim ws = Gdb.Open(Gdb.Xml(file, connection:=connection.Replace("FILE", file)))
        Return CType(ws.Connection("gdb"), EEsri.IConnection)
    End Function

    <Fact>
    Public Sub ServerConnectionReachesTheFactoryWithTheDecryptedPassword()
        Dim cnx = Open("<gdb name=""gdb"" " & Gdb.EsriAsm & "class_name=""Welvoto.Topoforms.Engine.ESRI.Data.Connection"" " & Server &
            "server=""srv"" database=""FILE"" instance=""sde:oracle11g"" user=""editor"" version=""SDE.DEFAULT"" password=""" & Encrypted("s3cret") & """/>")
        Assert.True(cnx.IsOpen)
        Dim p = ServerFactory.Received
        ' The five properties are read in this order and must equal the attribute values, with the
        ' password arriving decrypted.
        Assert.Equal({"srv", "sde:oracle11g", "editor", "SDE.DEFAULT", "s3cret"}, {"SERVER", "INSTANCE", "USER", "VERSION", "PASSWORD"}.Select(Function(n) CStr(p.GetProperty(n))).ToArray())
    End Sub

    <Fact>
    Public Sub PartialServerAttributesBuildThePropertySetFromWhatIsThere()
        Dim cnx = Open("<gdb name=""gdb"" " & Gdb.EsriAsm & "class_name=""Welvoto.Topoforms.Engine.ESRI.Data.Connection"" " & Server &
            "database=""FILE"" dbclient=""oracle"" user=""editor"" password=""" & Encrypted("s3cret") & """/>")
        Assert.True(cnx.IsOpen)
        Dim p = ServerFactory.Received
        Assert.Equal("oracle", p.GetProperty("DBCLIENT"))
        Assert.Equal("s3cret", p.GetProperty("PASSWORD"))
        ' A count of 4 matches the four attributes given (database, dbclient, user, password), so
        ' absent attributes add no entries.
        Assert.Equal(4, p.Count)
    End Sub

    <Fact>
    Public Sub ServerConnectionWithoutAPasswordOpens()
        Dim cnx = Open("<gdb name=""gdb"" " & Gdb.EsriAsm & "class_name=""Welvoto.Topoforms.Engine.ESRI.Data.Connection"" " & Server &
            "server=""srv"" database=""FILE"" user=""editor""/>")
        Assert.True(cnx.IsOpen)
        Assert.Equal("srv", ServerFactory.Received.GetProperty("SERVER"))
    End Sub

    <Fact>
    Public Sub AMissingWorkspaceFileFailsWithTheConnectionName()
        Dim cnx As New EEsri.Connection()
        Dim doc As New XmlDocument()
        doc.LoadXml("<gdb name=""parcels"" " & Gdb.Factory & "connection_file=""/nonexistent/gdb.xml""/>")
        Dim ex = Assert.Throws(Of Welvoto.Topoforms.Engine.API.AppException)(Sub() cnx.Create(Nothing, doc.DocumentElement))
        Assert.Contains("'parcels'", ex.Message)
        Assert.False(cnx.IsOpen)
    End Sub

    <Fact>
    Public Sub TransactionsNeedAutoStartOrAnOpenEditSession()
        Dim file = Gdb.NewFile()
        ' Unlike Gdb.Xml's default connection element, this one has no auto_start_edit attribute.
        Dim ws = Gdb.Open(Gdb.Xml(file, connection:="<gdb name=""gdb"" " & Gdb.EsriAsm & "class_name=""Welvoto.Topoforms.Engine.ESRI.Data.Connection"" " & Gdb.Factory & "connection_file=""" & file & """/>"))
        Dim cnx = CType(ws.Connection("gdb"), EEsri.IConnection)
        ' ArcMap is shared, so clearing it removes whatever an earlier test's Gdb.Map set and
        ' leaves no map editor.
        EEsri.modGlobal.ArcMap = Nothing
        Assert.False(cnx.StartEdit())
        Assert.Throws(Of Exception)(Sub() cnx.BeginTransaction())
        ' An edit session opened on the workspace itself, outside the connection, is what lets
        ' BeginTransaction go through.
        CType(cnx.ESRIWorkspace, IWorkspaceEdit).StartEditing(False)
        cnx.BeginTransaction()
        cnx.CommitTransaction()                                       ' no ArcMap to refresh: still committed
        Assert.True(cnx.IsEditing)                                     ' a session started elsewhere stays open
    End Sub
End Class
