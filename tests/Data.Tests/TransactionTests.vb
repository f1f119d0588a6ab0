''' <summary>Counts the database transactions the dataset opens on a table's transaction connection.</summary>
Public Class CountingConnection
    Implements IConnection
    ''' <summary>
    ''' Each counter goes up once per matching call from the dataset, so the test can see how many
    ''' real transactions were begun, committed or rolled back.
    ''' </summary>
    Public Begun, Committed, RolledBack As Integer
    Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement) Implements IObject.Create
    End Sub
    Public Sub Destroy() Implements IObject.Destroy
    End Sub
    Public ReadOnly Property Identifier As String Implements IObject.Identifier
    ''' <summary>
    ''' Returns the caller's default for every name, so the connection carries no settings of its
    ''' own.
    ''' </summary>
    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
        Get
            Return [default]
        End Get
    End Property
    Public ReadOnly Property Workspace As IWorkspace Implements IDataObject.Workspace
    Public ReadOnly Property Name As String = "default" Implements IConnection.Name
    Public ReadOnly Property IsEditing As Boolean Implements IConnection.IsEditing
    ''' <summary>
    ''' Reports itself open from the start, and Open does nothing.
    ''' </summary>
    Public ReadOnly Property IsOpen As Boolean = True Implements IConnection.IsOpen
    Public Property ConnectionString As String Implements IConnection.ConnectionString
    Public Sub Open() Implements IConnection.Open
    End Sub
    ''' <summary>
    ''' Equal only to this very instance.
    ''' </summary>
    Public Function IsEqual(ByVal connection As IConnection) As Boolean Implements IConnection.IsEqual
        Return connection Is Me
    End Function
    Public Sub BeginTransaction() Implements IConnection.BeginTransaction
        Begun += 1
    End Sub
    Public Sub CommitTransaction() Implements IConnection.CommitTransaction
        Committed += 1
    End Sub
    Public Sub RollbackTransaction() Implements IConnection.RollbackTransaction
        RolledBack += 1
    End Sub
End Class

''' <summary>An in-memory table whose changes go through the counting connection.</summary>
Public Class ConnectedTable
    Inherits Table
    ''' <summary>
    ''' Shared because the dataset creates the table itself from its class name; the test puts a
    ''' fresh counting connection here before the dataset is built.
    ''' </summary>
    Public Shared Connection As New CountingConnection
    Public Overrides ReadOnly Property TransactionConnection As IConnection
        Get
            Return Connection
        End Get
    End Property
End Class

Public Class TransactionTests
    <Fact>
    Public Sub TableAndMasterTransactionsNestOnTheConnection()
        Dim conn As New CountingConnection
        ConnectedTable.Connection = conn
        ' The Replace adds assembly and class names to the CHILD element, so the dataset builds
        ' CHILD as a ConnectedTable.
        Dim ds = Config.Open(Config.Xml().Replace("<CHILD name=""CHILD""", "<CHILD name=""CHILD"" assembly_name=""Data.Tests"" class_name=""Data.Tests.ConnectedTable""")).Dataset()
        Dim child As ITable = ds("CHILD")
        ' Two nested begins on one table open a single transaction, and the first commit only
        ' closes the inner level: Begun 1, Committed 0.
        ds.BeginTransaction(child) : ds.BeginTransaction(child)
        ds.CommitTransaction(child)
        Assert.Equal({1, 0}, {conn.Begun, conn.Committed})
        ' The outer commit is the one that reaches the connection.
        ds.CommitTransaction(child)
        Assert.Equal(1, conn.Committed)

        ' Returns True when it starts the master transaction and False when one is already open on
        ' that connection.
        Assert.True(ds.BeginMasterTransaction(conn))
        Assert.False(ds.BeginMasterTransaction(conn))
        ds.BeginTransaction(child)
        Config.Add(child, "CID", 1)
        ' Inside a master transaction, committing a table does not reach the connection.
        ds.CommitTransaction(child)
        Assert.Equal(1, conn.Committed)                 ' still inside the master transaction
        ' The master commit reaches the connection. With the second argument True, the table is
        ' left without rows, as the checks below show.
        ds.CommitMasterTransaction(conn, True)
        Assert.Equal(2, conn.Committed)
        Assert.Empty(child.Select())                     ' clearRows
        Assert.False(ds.InMasterTransaction)

        ds.BeginMasterTransaction(conn)
        ds.BeginTransaction(child)
        Config.Add(child, "CID", 2)
        ' The rollback is counted once, and the row added inside the transaction is gone
        ' afterwards.
        ds.RollbackMasterTransaction(conn, True)
        Assert.Equal(1, conn.RolledBack)
        Assert.Empty(child.Select())
    End Sub
End Class
