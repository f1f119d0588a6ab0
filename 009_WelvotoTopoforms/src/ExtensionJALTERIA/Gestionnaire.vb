' Provides a toolbar combo box hosted in ArcMap through COM, listing the "gestionnaires" read from
' the GESTIONNAIRE table of the extension's workspace. Load fills a code-to-name Hashtable and the
' visible list once. Choosing an entry saves its code under
' HKCU\SOFTWARE\Welvoto\TopoForms\Application, value "Gestionnaire". LoadGestionnaire reads that
' value back to restore the last choice, and GetCode returns it to other callers.
' UnloadGestionnaire empties both lists, which is the only way to make a later Load read the table
' again.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Framework
Imports Welvoto.Topoforms.Engine.API
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports Microsoft.Win32

Namespace ExtensionJALTERIA
<ComClass("4b0ae0d4-9928-4812-b263-1a69f1344b24", "f83e5e86-e24b-431a-a5bc-e66d7ec6b679", "e7f38aeb-a942-42de-b3d4-ef090527e394")> _
Public Class Gestionnaire
    Inherits System.Windows.Forms.UserControl
    Implements ICommand, IToolControl
    ''' <summary>
    ''' Maps each row's CODE_GESTIONNAIRE value to its NOM. It holds every row, including those
    ''' hidden from the combo by STATUT. It also serves as the "already loaded" flag for Load.
    ''' </summary>
    Private m_pListGestionnaire As Hashtable = New Hashtable()
    ''' <summary>
    ''' Supplied by the framework in OnFocus. SetComplete is called on it so the host knows the
    ''' control has finished its interaction.
    ''' </summary>
    Private m_completeNotify As ICompletionNotify
    Private m_application As IApplication


#Region "Component Category Registration"
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        Call ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        Call ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The tripled braces produce literal braces around the GUID, e.g.
        ' HKEY_CLASSES_ROOT\CLSID\{4b0ae0d4-9928-4812-b263-1a69f1344b24}.
        Dim strRegKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Registering in the MxCommands category is what lets ArcMap offer this control in its
        ' command lists.
        MxCommands.Register(strRegKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim strRegKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(strRegKey)
    End Sub

#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

    Public ReadOnly Property Bitmap() As Integer Implements ICommand.Bitmap
        Get

        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements ICommand.Caption
        Get
            Caption = ResMan.GetString("IDS_TLB_GESTIONNAIRE_CAPTION")
        End Get
    End Property

    Public ReadOnly Property Category() As String Implements ICommand.Category
        Get
            Category = ResMan.GetString("IDS_TLB_CATEGORY")
        End Get
    End Property

    Public ReadOnly Property Checked() As Boolean Implements ICommand.Checked
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property Enabled1() As Boolean Implements ICommand.Enabled
        Get
            ' The control is usable only while the extension exists and is in the esriESEnabled
            ' state.
            If modGlobalJALTERIA.Extension Is Nothing OrElse modGlobalJALTERIA.Extension.State <> esriExtensionState.esriESEnabled Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property HelpContextID() As Integer Implements ICommand.HelpContextID
        Get

        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ICommand.HelpFile
        Get

        End Get
    End Property

    Public ReadOnly Property Message() As String Implements ICommand.Message
        Get
            Message = ResMan.GetString("IDS_TLB_GESTIONNAIRE_MESSAGE")
        End Get
    End Property

    Public ReadOnly Property Name1() As String Implements ICommand.Name
        Get
            Name1 = ResMan.GetString("IDS_TLB_GESTIONNAIRE_NAME")
        End Get
    End Property

    Public Sub OnClick() Implements ICommand.OnClick
    End Sub


    Public Sub OnCreate(ByVal hook As Object) Implements ICommand.OnCreate
        ' Loading is attempted only when the extension is already enabled at creation time.
        ' Otherwise the list stays empty until Load is called elsewhere.
        If modGlobalJALTERIA.Extension Is Nothing = False Then
            If modGlobalJALTERIA.Extension.State = esriExtensionState.esriESEnabled Then
                Try
                    ' Load errors are shown in a message box here rather than propagated to
                    ' ArcMap. Any other exception is first wrapped in an AppException so it is
                    ' displayed the same way.
                    Load()
                Catch ex As AppException
                    ex.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
                Catch e As Exception
                    Dim Exp As New AppException(e)
                    Exp.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
                End Try
            End If
        End If
        ' Runs whether or not loading succeeded. It holds Nothing if the hook is not an
        ' IApplication.
        m_application = TryCast(hook, IApplication)

    End Sub

    Public ReadOnly Property Tooltip() As String Implements ICommand.Tooltip
        Get
            Tooltip = ResMan.GetString("IDS_TLB_GESTIONNAIRE_TOOLTIP")
        End Get
    End Property

    Public ReadOnly Property hWnd() As Integer Implements IToolControl.hWnd
        Get
            ' IToolControl needs the window handle as a 32-bit integer so the host can embed this
            ' UserControl in a command bar.
            Return MyBase.Handle.ToInt32
        End Get
    End Property

    Public Function OnDrop(ByVal barType As ESRI.ArcGIS.SystemUI.esriCmdBarType) As Boolean Implements IToolControl.OnDrop
        ' Accepts being dropped on every command bar type.
        Return True
    End Function

    Public Sub OnFocus(ByVal complete As ESRI.ArcGIS.SystemUI.ICompletionNotify) Implements IToolControl.OnFocus
        m_completeNotify = complete


    End Sub

    Private Sub cmbList_DropDownClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbList.DropDownClosed
        If m_completeNotify Is Nothing = False Then
            m_completeNotify.SetComplete()
        End If
    End Sub

    Private Sub m_pCmbGestionnaire_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles cmbList.SelectedIndexChanged
        ' Focus is released before the registry work, so a registry failure below does not leave
        ' the host waiting.
        If m_completeNotify Is Nothing = False Then
            m_completeNotify.SetComplete()
        End If
        Try
            'obtenir la cle corespondant au CODE_GESTIONNAIRE
            'pour cela parcourir le hash table
            Dim currentUser As RegistryKey = Global.Microsoft.Win32.Registry.CurrentUser
            ' The key is opened writable because SetValue follows. It is created on first use.
            Dim regKey As RegistryKey = currentUser.OpenSubKey("SOFTWARE\Welvoto\TopoForms\Application", True)
            If regKey Is Nothing Then
                regKey = currentUser.CreateSubKey("SOFTWARE\Welvoto\TopoForms\Application")
                regKey.Flush()
            End If
            ' An empty combo text writes nothing, so the previously saved code stays in place.
            If cmbList.Text.Length > 0 Then
                Dim de As IDictionaryEnumerator = m_pListGestionnaire.GetEnumerator()
                de.Reset()
                Dim s As String
                ' The Hashtable is keyed by code, not name, so the name must be found by a linear
                ' scan. If two codes share a name, whichever the enumerator reaches first is
                ' saved, and that order is not defined.
                While de.MoveNext()
                    s = de.Value
                    If (s = cmbList.Text) Then
                        regKey.SetValue("Gestionnaire", de.Key, RegistryValueKind.String)
                        Exit While
                    End If
                End While
            End If
            regKey.Close()

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub UnloadGestionnaire()
        cmbList.Items.Clear()
        m_pListGestionnaire.Clear()

    End Sub

    Public Sub LoadGestionnaire(ByVal pTable As ESRI.ArcGIS.Geodatabase.ITable)
        'vérification des param
        If (pTable Is Nothing) Then Return
        'si la combo gestionnaire est déjà renseigné alors pas la peine de continuer
        'Car cela veut dire que la procedure a déjà été lancé et elle lance un événement de prise de donnée
        'il n'est alors plus utile de la relancer
        If (cmbList.Items.Count > 0) Then Return
        ' Declared outside the Try so the Finally block can release it.
        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor = Nothing
        Dim lastId As String
        Try
            'enregistrer le dernier gestionnaire selectionné
            Dim currentUser As RegistryKey = Global.Microsoft.Win32.Registry.CurrentUser
            ' Reads the last saved code to restore the selection after filling the list.
            Dim regKey As RegistryKey = currentUser.OpenSubKey("SOFTWARE\Welvoto\TopoForms\Application", True)
            If regKey Is Nothing Then
                regKey = currentUser.CreateSubKey("SOFTWARE\Welvoto\TopoForms\Application")
                regKey.Flush()
                ' On first use the key is created with an empty value. lastId then stays Nothing,
                ' so no entry is preselected.
                regKey.SetValue("Gestionnaire", "", RegistryValueKind.String)
            Else
                ' The "-1" default applies when the key exists but has no Gestionnaire value. It
                ' leads to the first item being selected below.
                lastId = regKey.GetValue("Gestionnaire", "-1")
            End If
            regKey.Close()

            'enlever totalement la combo
            cmbList.Items.Clear()
            m_pListGestionnaire.Clear()

            Dim code As Short
            ' FindField returns -1 for a missing field. STATUT being absent is handled explicitly
            ' below.
            code = pTable.Fields.FindField("CODE_GESTIONNAIRE")
            Dim name As Short
            name = pTable.Fields.FindField("NOM")
            Dim status As Short
            status = pTable.Fields.FindField("STATUT")
            'searchCursor toutes les valeurs de la table gestionnaire
            pCursor = pTable.Search(Nothing, False)
            Dim row As ESRI.ArcGIS.Geodatabase.IRow = pCursor.NextRow
            While (Not row Is Nothing)
                ' A duplicate or null code makes Hashtable.Add throw, which ends the load. Load
                ' then rethrows it as an AppException.
                m_pListGestionnaire.Add(row.Value(code), row.Value(name))
                ' Without a STATUT field every row is listed. With it, only rows whose STATUT is
                ' non-null and equal to 1 appear, so a null STATUT hides the row.
                If (status = -1) OrElse (Not status = -1 AndAlso Not IsDBNull(row.Value(status)) AndAlso row.Value(status) = 1) Then
                    cmbList.Items.Add(row.Value(name))
                End If
                'lire l'élément suivant
                row = pCursor.NextRow
            End While
            ' Affecte une valeur à la liste déroulante
            If (cmbList.Items.Count > 0) Then
                If (lastId = "-1") Then
                    ' Setting SelectedIndex raises SelectedIndexChanged, which writes the selected
                    ' code back to the registry.
                    cmbList.SelectedIndex = 0
                Else
                    If (lastId IsNot Nothing AndAlso m_pListGestionnaire.ContainsKey(lastId)) Then
                        Dim s As String = m_pListGestionnaire(lastId)
                        ' If the saved code's name is not among the listed items, IndexOf gives
                        ' -1, which leaves the combo without a selection.
                        cmbList.SelectedIndex = cmbList.Items.IndexOf(s)
                    End If
                End If
            End If

        Catch ex As Exception
            Throw ex
        Finally
            If (Not pCursor Is Nothing) Then
                ' The geodatabase cursor is released at once rather than waiting for garbage
                ' collection, on both success and failure.
                If Runtime.InteropServices.Marshal.IsComObject(pCursor) Then Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
            End If
            pCursor = Nothing
        End Try
    End Sub

    Public Sub Load()
        ' Once the Hashtable has entries, further calls do nothing until UnloadGestionnaire clears
        ' it.
        If (m_pListGestionnaire.Count > 0) Then Return
        Try
            If Not modGlobalJALTERIA.Extension Is Nothing AndAlso Not modGlobalJALTERIA.Extension.Workspace Is Nothing AndAlso modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables.Contains("GESTIONNAIRE") Then
                'charger la table gestionnaire
                Dim tbl As Engine.ESRI.Data.Table
                tbl = CType(modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("GESTIONNAIRE"), Engine.ESRI.Data.Table)
                Dim pTable As ESRI.ArcGIS.Geodatabase.ITable = tbl.ESRITable

                ' A table without an underlying ITable leaves both lists empty. LoadGestionnaire
                ' then returns immediately on the Nothing argument.
                If (pTable Is Nothing) Then
                    cmbList.Items.Clear()
                    m_pListGestionnaire.Clear()
                End If

                LoadGestionnaire(pTable)
            Else
                'lance un efface  de la combobox gestionnaire
                cmbList.Items.Clear()
                m_pListGestionnaire.Clear()
            End If
        Catch ex As Engine.API.AppException
            Throw ex
        Catch ex As Exception
            ' Errors that are not already AppExceptions are wrapped with a user-facing message and
            ' an exclamation icon. AppExceptions pass through unchanged.
            Throw New Engine.API.AppException(ex, "Impossible de charger la liste des gestionnaires.", MessageBoxIcon.Exclamation)
        End Try
    End Sub

    Public Function GetCode() As String
        Try
            Dim currentUser As RegistryKey = Global.Microsoft.Win32.Registry.CurrentUser
            ' Opened read-only. Registry key names are case-insensitive, so this reaches the same
            ' key the other methods write.
            Dim regKey As RegistryKey = currentUser.OpenSubKey("Software\Welvoto\TopoForms\Application")
            If (regKey Is Nothing) Then
                Return String.Empty
            Else
                Dim value As Object = regKey.GetValue("Gestionnaire", "")
                regKey.Close()
                Return value
            End If
        Catch ex As Exception
            ' Any registry failure is reported as an empty code rather than an exception, as is a
            ' missing key.
            Return String.Empty
        End Try
    End Function
End Class
End Namespace
