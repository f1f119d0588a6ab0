' Stand-in for ArcObjects (ESRI.ArcGIS.DataSourcesGDB): workspace factories that open the
' stand-in's workspace file (a DataSet XML file, see Geodatabase/Workspace.vb). One workspace
' object per file, so every opener shares its edit session.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.DataSourcesGDB

    Public MustInherit Class WorkspaceFactoryBase
        Implements IWorkspaceFactory2

        Private Shared ReadOnly OpenWorkspaces As New Dictionary(Of String, WorkspaceClass)(StringComparer.Ordinal)

        Public Function GetClassID() As UID Implements IWorkspaceFactory.GetClassID
            Dim u As New UIDClass()
            u.Value = [GetType]().GUID.ToString("B").ToUpperInvariant()
            Return u
        End Function

        ''' <summary>
        ''' Any existing file passes this check; in ArcObjects a file geodatabase is a folder, which
        ''' this check would reject.
        ''' </summary>
        Public Function IsWorkspace(ByVal fileName As String) As Boolean Implements IWorkspaceFactory.IsWorkspace
            Return IO.File.Exists(fileName)
        End Function

        ''' <summary>Opens the file named by the DATABASE property.</summary>
        Public Function Open(ByVal ConnectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.Open
            Return OpenFromFile(CStr(ConnectionProperties.GetProperty("DATABASE")), hWnd)
        End Function

        Public Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Dim path As String = IO.Path.GetFullPath(fileName)
            If Not IO.File.Exists(path) Then Throw New COMException("The workspace file does not exist: " & path)
            SyncLock OpenWorkspaces
                Dim ws As WorkspaceClass = Nothing
                If Not OpenWorkspaces.TryGetValue(path, ws) Then
                    ws = New WorkspaceClass(path, Me)
                    OpenWorkspaces(path) = ws
                End If
                Return ws
            End SyncLock
        End Function

        ''' <summary>Opens from "DATABASE=path[;NAME=value...]".</summary>
        Public Function OpenFromString(ByVal connectStr As String, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory2.OpenFromString
            Dim ps As New PropertySetClass()
            For Each pair As String In connectStr.Split(";"c)
                Dim eq As Integer = pair.IndexOf("="c)
                If eq > 0 Then ps.SetProperty(pair.Substring(0, eq).Trim(), pair.Substring(eq + 1).Trim())
            Next
            Return Open(ps, hWnd)
        End Function
    End Class

    <Guid("71FE75F0-EA0C-4406-873E-B7D53748AE7E")>
    Public Class FileGDBWorkspaceFactoryClass
        Inherits WorkspaceFactoryBase
    End Class

    ''' <summary>
    ''' Opens the same XML workspace files as the other factory, whereas the ArcObjects class opens
    ''' personal geodatabases (Access .mdb files).
    ''' </summary>
    <Guid("5F10B23A-A9BC-4473-8839-07480FE3CE51")>
    Public Class AccessWorkspaceFactoryClass
        Inherits WorkspaceFactoryBase
    End Class

End Namespace
