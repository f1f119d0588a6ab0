Imports System.Windows.Forms
Imports Welvoto.Topoforms.Engine.API

' Test doubles linked into several test projects (Compile Include="..\Shared\Doubles.vb").

''' <summary>The form that hosts what a test creates: it hands its workspace on.</summary>
Public Class HostForm
    Inherits Form
    Implements Welvoto.Topoforms.Engine.Data.IDataObject

    ''' <summary>
    ''' The test sets this; Workspace returns it as is, so code given this form finds the test's
    ''' workspace.
    ''' </summary>
    Public Ws As Welvoto.Topoforms.Engine.Data.IWorkspace

    ''' <summary>
    ''' Create ignores its parent and XML element, and Destroy releases nothing: the form needs no
    ''' configuration.
    ''' </summary>
    Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement) Implements IObject.Create
    End Sub
    Public Sub Destroy() Implements IObject.Destroy
    End Sub
    Public ReadOnly Property Identifier As String Implements IObject.Identifier
        Get
            ' The identifier is the form's Name property.
            Return Name
        End Get
    End Property
    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
        Get
            ' Every attribute lookup gets the caller's default back, whatever the name, as if no
            ' attribute were configured.
            Return [default]
        End Get
    End Property
    Public ReadOnly Property Workspace As Welvoto.Topoforms.Engine.Data.IWorkspace Implements Welvoto.Topoforms.Engine.Data.IDataObject.Workspace
        Get
            Return Ws
        End Get
    End Property
End Class

''' <summary>The user at the message boxes: records each text and gives the set answer.</summary>
Public Class Answers
    Implements IInfoMsgBox

    ''' <summary>
    ''' Each message text, unchanged and in the order shown; nothing here clears it.
    ''' </summary>
    Public Shown As New List(Of String)
    ''' <summary>
    ''' Every box returns this value, whatever its buttons, so a test that must answer Yes to a
    ''' question sets it first.
    ''' </summary>
    Public Answer As DialogResult = DialogResult.OK

    Public Property Caption As String Implements IInfoMsgBox.Caption
    Public Property Owner As IntPtr Implements IInfoMsgBox.Owner
    ''' <summary>
    ''' Only this overload records. The three others forward here with an empty caption or a zero
    ''' owner handle, so each call is noted exactly once.
    ''' </summary>
    Public Function Show(ByVal hWnd As IntPtr, ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon, Optional ByVal defaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1) As DialogResult Implements IInfoMsgBox.Show
        Shown.Add(text)
        Return Answer
    End Function
    Public Function Show(ByVal hWnd As IntPtr, ByVal text As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon, Optional ByVal defaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1) As DialogResult Implements IInfoMsgBox.Show
        Return Show(hWnd, text, "", buttons, icon, defaultButton)
    End Function
    Public Function Show(ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon, Optional ByVal defaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1) As DialogResult Implements IInfoMsgBox.Show
        Return Show(IntPtr.Zero, text, caption, buttons, icon, defaultButton)
    End Function
    Public Function Show(ByVal text As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon, Optional ByVal defaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1) As DialogResult Implements IInfoMsgBox.Show
        Return Show(IntPtr.Zero, text, "", buttons, icon, defaultButton)
    End Function
End Class

''' <summary>A connection that logs the transactions opened on it (B, C, R); editing or not as set.</summary>
Public Class LoggingConnection
    Implements Welvoto.Topoforms.Engine.Data.IConnection
    ''' <summary>
    ''' One letter per transaction call, in call order: a begin then a commit gives "BC", and a
    ''' begin then a rollback gives "BR".
    ''' </summary>
    Public Log As String = ""
    Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement) Implements IObject.Create
    End Sub
    Public Sub Destroy() Implements IObject.Destroy
    End Sub
    ''' <summary>
    ''' Never assigned, so it stays Nothing, as Workspace does too.
    ''' </summary>
    Public ReadOnly Property Identifier As String Implements IObject.Identifier
    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
        Get
            Return [default]
        End Get
    End Property
    Public ReadOnly Property Workspace As Welvoto.Topoforms.Engine.Data.IWorkspace Implements Welvoto.Topoforms.Engine.Data.IDataObject.Workspace
    Public ReadOnly Property Name As String = "default" Implements Welvoto.Topoforms.Engine.Data.IConnection.Name
    ''' <summary>
    ''' The test sets this so that code sees an edit session or not; the transaction methods leave
    ''' it unchanged.
    ''' </summary>
    Public Property IsEditing As Boolean Implements Welvoto.Topoforms.Engine.Data.IConnection.IsEditing
    ''' <summary>
    ''' Always open, and Open does nothing, so callers that open the connection before use go
    ''' straight on.
    ''' </summary>
    Public ReadOnly Property IsOpen As Boolean = True Implements Welvoto.Topoforms.Engine.Data.IConnection.IsOpen
    Public Property ConnectionString As String Implements Welvoto.Topoforms.Engine.Data.IConnection.ConnectionString
    Public Sub Open() Implements Welvoto.Topoforms.Engine.Data.IConnection.Open
    End Sub
    ''' <summary>
    ''' Equal only to this same instance: two doubles never match, even with the same settings.
    ''' </summary>
    Public Function IsEqual(ByVal connection As Welvoto.Topoforms.Engine.Data.IConnection) As Boolean Implements Welvoto.Topoforms.Engine.Data.IConnection.IsEqual
        Return connection Is Me
    End Function
    ''' <summary>
    ''' The method only logs; no transaction state is kept, so a commit without a begin is logged
    ''' all the same.
    ''' </summary>
    Public Sub BeginTransaction() Implements Welvoto.Topoforms.Engine.Data.IConnection.BeginTransaction
        Log &= "B"
    End Sub
    Public Sub CommitTransaction() Implements Welvoto.Topoforms.Engine.Data.IConnection.CommitTransaction
        Log &= "C"
    End Sub
    Public Sub RollbackTransaction() Implements Welvoto.Topoforms.Engine.Data.IConnection.RollbackTransaction
        Log &= "R"
    End Sub
End Class
