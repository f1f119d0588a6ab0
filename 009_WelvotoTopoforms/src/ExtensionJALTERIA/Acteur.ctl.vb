' Provides an ArcGIS toolbar combo box, registered as a COM command, that lists actors from the
' ACTEUR table of the extension's workspace and remembers the chosen actor in the current user's
' registry. OnCreate calls Load when the extension is enabled. Load locates the table and hands it
' to LoadActeur, which fills the id-to-"NOM - PRENOM" hashtable and the combo items, then
' reselects the actor stored under the "Acteur" registry value. Picking an entry runs the
' SelectedIndexChanged handler, which maps the text back to an id, saves it and passes id and
' category to the extension's Intervention object. The hashtable and combo list are shared state
' that UnloadActeur empties.
Imports Welvoto.rtfManager
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.UserControls.BindingObjects
Imports System.Collections
Imports System.Text
Imports Welvoto.Topoforms.UserControls
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ITable = ESRI.ArcGIS.Geodatabase.ITable

Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.SystemUI
Imports System.Windows.Forms
Imports Welvoto.Topoforms.Engine.ESRI.Data
Imports ESRI.ArcGIS.Framework



Namespace ExtensionJALTERIA
<Microsoft.VisualBasic.ComClass("2247372a-c7ab-48d7-bf15-df217f27c45e", "aa9158d1-cc72-4acd-a412-f8112ab1e9d9", "00ea2534-07ae-4330-a7e7-c1fa82b7a33f")> _
Public Class Acteur
    Inherits System.Windows.Forms.UserControl
    Implements ESRI.ArcGIS.SystemUI.ICommand
    Implements ESRI.ArcGIS.SystemUI.IToolControl

#Region "Component Object Model"

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM, so that ArcGIS can list the class as a
    ''' command.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Overloads Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Overloads Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The key path is built from the class GUID; the doubled braces in the format string
        ' produce literal braces around it, giving HKEY_CLASSES_ROOT\CLSID\{guid}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Mirrors registration, removing the class from the MxCommands category under the same CLSID
    ''' key.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

#End Region

    'Variable contenant l'objet TopoFormsApplication une fois démarré
    Private m_application As ESRI.ArcGIS.Framework.IApplication

    'Variable contenant la correspondance entre l'id de l'acteur et sa désignation
    Public m_pListActeur As New Hashtable()

    ''' <summary>
    ''' Received in OnFocus; both combo handlers call SetComplete on it so the framework knows the
    ''' control's interaction has finished.
    ''' </summary>
    Private m_completeNotify As ICompletionNotify


    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub


    ''' <summary>
    ''' Assigning Nothing to an Integer yields 0, so the command exposes no bitmap.
    ''' </summary>
    Public ReadOnly Property Bitmap() As Integer Implements ICommand.Bitmap
        Get
            Bitmap = Nothing
        End Get
    End Property


    Public ReadOnly Property Caption() As String Implements ICommand.Caption
        Get
            Return ResMan.GetString("IDS_TLB_ACTEUR_CAPTION")

        End Get
    End Property

    Public ReadOnly Property Category() As String Implements ICommand.Category
        Get
            Return ResMan.GetString("IDS_TLB_CATEGORY")
        End Get
    End Property


    Public ReadOnly Property Checked() As Boolean Implements ICommand.Checked
        Get
            Checked = False
        End Get
    End Property

    ''' <summary>
    ''' The command is usable only while the extension exists and reports the enabled state; a
    ''' missing extension counts as disabled.
    ''' </summary>
    Public ReadOnly Property Enabled1() As Boolean Implements ICommand.Enabled

        Get
            If modGlobalJALTERIA.Extension Is Nothing OrElse modGlobalJALTERIA.Extension.State <> ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled Then
                Enabled1 = False
            Else
                Enabled1 = True
            End If

        End Get
    End Property

    ''' <summary>
    ''' Nothing becomes 0 here, meaning no help context.
    ''' </summary>
    Public ReadOnly Property HelpContextID() As Integer Implements ICommand.HelpContextID
        Get
            HelpContextID = Nothing

        End Get
    End Property


    Public ReadOnly Property HelpFile() As String Implements ICommand.HelpFile

        Get
            HelpFile = Nothing

        End Get
    End Property

    Public ReadOnly Property Message() As String Implements ICommand.Message
        Get
            Return ResMan.GetString("IDS_TLB_ACTEUR_MESSAGE")
        End Get
    End Property

    Public ReadOnly Property Name1() As String Implements ICommand.Name
        Get
            Return ResMan.GetString("IDS_TLB_ACTEUR_NAME")
        End Get
    End Property


    ''' <summary>
    ''' Nothing happens on click; all the work runs through the combo box events.
    ''' </summary>
    Public Overloads Sub OnClick() Implements ICommand.OnClick
    End Sub


    ''' <summary>
    ''' Load errors are shown in a message box instead of propagating, so creating the command still
    ''' completes when the actor list cannot be read.
    ''' </summary>
    Public Sub OnCreate(ByVal hook As Object) Implements ICommand.OnCreate
        'Si l'application TopoForms est lancée
        If modGlobalJALTERIA.Extension IsNot Nothing Then
            If modGlobalJALTERIA.Extension.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled Then
                Try
                    Load()
                Catch ex As AppException
                    ex.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
                Catch ex As Exception
                    Dim MyEx As New AppException(ex)
                    MyEx.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))

                End Try

            End If
        End If
        ' The hook is stored even when the extension is absent or disabled; TryCast leaves Nothing
        ' if the hook is not an IApplication.
        m_application = TryCast(hook, ESRI.ArcGIS.Framework.IApplication)

    End Sub

    Public ReadOnly Property Tooltip() As String Implements ICommand.Tooltip
        Get
            Return ResMan.GetString("IDS_TLB_ACTEUR_TOOLTIP")
        End Get
    End Property


    ''' <summary>
    ''' The UserControl's window handle is what the toolbar hosts.
    ''' </summary>
    Public ReadOnly Property hWnd() As Integer Implements IToolControl.hWnd
        Get
            hWnd = Me.Handle.ToInt32
        End Get
    End Property

    ''' <summary>
    ''' Returning True lets the control be dropped on any command bar type.
    ''' </summary>
    Public Function OnDrop(ByVal barType As esriCmdBarType) As Boolean Implements IToolControl.OnDrop
        OnDrop = True
    End Function


    Public Sub OnFocus(ByVal complete As ICompletionNotify) Implements IToolControl.OnFocus
        m_completeNotify = complete
    End Sub


    Private Sub cmbList_DropDownClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbList.DropDownClosed

        If m_completeNotify IsNot Nothing Then
            m_completeNotify.SetComplete()
        End If


    End Sub


    ''' <summary>
    ''' Selection handler: it saves the chosen actor's id in the registry and loads that actor into
    ''' the extension's Intervention object.
    ''' </summary>
    Private Sub m_pCmbActeur_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbList.SelectedIndexChanged

        If m_completeNotify IsNot Nothing Then
            m_completeNotify.SetComplete()
        End If

        Dim Key As RegistryKey = Nothing
        Try
            With Registry.CurrentUser
                ' The key is opened writable and created if absent, so SetValue below always has a
                ' target.
                Key = .OpenSubKey("SOFTWARE\Welvoto\TopoForms\Application", True)
                If Key Is Nothing Then
                    Key = .CreateSubKey("SOFTWARE\Welvoto\TopoForms\Application")
                    Key.Flush()
                End If
                ' Empty text (no selection) leaves the stored actor unchanged; the Finally block
                ' still closes the key.
                If cmbList.Text.Length > 0 Then

                    ' The hashtable is keyed by id, so the displayed text is matched against its
                    ' values. When two actors share the same "NOM - PRENOM", the one that
                    ' enumerates first wins, and Hashtable order is unspecified.
                    Dim enumerator As IDictionaryEnumerator = m_pListActeur.GetEnumerator
                    enumerator.Reset()
                    Do While enumerator.MoveNext
                        Dim value As String = CType(enumerator.Value, String)

                        'Recherche l'id correspondant à la désignation affichée dans la liste déroulante
                        If value = cmbList.Text Then
                            ' The id is stored as text, e.g. actor 12 is saved as "12".
                            Key.SetValue("Acteur", CStr(enumerator.Key), RegistryValueKind.String)

                            'Stocke la désignation de l'acteur
                            modGlobalJALTERIA.Extension.Intervention.Load(CStr(enumerator.Key))
                            ' GetCategorie returns an empty string on any failure, so SetCode can
                            ' receive "".
                            modGlobalJALTERIA.Extension.Intervention.SetCode(GetCategorie(CInt(enumerator.Key)))
                            Exit Do

                        End If

                    Loop

                Else
                    Exit Sub
                End If
            End With
        Catch ex As Exception
            Throw ex
        Finally
            ' Runs on normal exit, on the early Exit Sub and on exceptions alike.
            If Key IsNot Nothing Then Key.Close()
        End Try

    End Sub

    'Libère les ressources
    Public Sub UnloadActeur()

        ' Clearing both collections lets the next Load pass its Count check and reread the table.
        cmbList.Items.Clear()
        m_pListActeur.Clear()


    End Sub

    'Charge la liste des acteurs
    Public Overloads Sub LoadActeur(ByVal pTable As ITable)

        ' Nothing to read, so the current list is left as it is.
        If pTable Is Nothing Then
            Exit Sub
        End If
        ' A filled combo box means the list is already loaded, so repeated calls keep it until
        ' UnloadActeur clears it.
        If cmbList.Items.Count > 0 Then
            Exit Sub
        End If

        'Charge la liste des acteurs

        Dim pCursor As ICursor = Nothing
        Dim iFldId As Short, iFldNom As Short, iFldPrenom As Short, iFldEdition As Short
        ' -1 means no actor is stored; the same sentinel is written to the registry.
        Dim CurrentActeur As Integer = -1
        Dim Key2 As RegistryKey = Nothing


        Try

            Dim key As Microsoft.Win32.RegistryKey = Registry.CurrentUser
            Key2 = key.OpenSubKey("SOFTWARE\Welvoto\TopoForms\Application", True)
            ' On first use the key is created and seeded with "-1", and CurrentActeur stays -1, so
            ' nothing is selected.
            If Key2 Is Nothing Then
                Key2 = key.CreateSubKey("SOFTWARE\Welvoto\TopoForms\Application")

                Key2.Flush()
                Key2.SetValue("Acteur", "-1", RegistryValueKind.String)


            Else
                ' GetValue falls back to -1 when the value is absent; a stored "12" becomes 12,
                ' while a non-numeric string makes CInt throw into the Catch.
                CurrentActeur = CInt(Key2.GetValue("Acteur", -1))
            End If
            cmbList.Items.Clear()
            m_pListActeur.Clear()
            ' FindField returns -1 for a missing field, which the EDITION test below relies on.
            iFldId = pTable.Fields.FindField("ID_ACTEUR")
            iFldNom = pTable.Fields.FindField("NOM")
            iFldPrenom = pTable.Fields.FindField("PRENOM")
            iFldEdition = pTable.Fields.FindField("EDITION")
            Dim pRow As ESRI.ArcGIS.Geodatabase.IRow
            ' A Nothing filter returns every row, and the non-recycling cursor gives a distinct
            ' row object on each NextRow.
            pCursor = pTable.Search(Nothing, False)

            pRow = pCursor.NextRow

            While (Not pRow Is Nothing)

                ' Every row enters the hashtable, even rows hidden from the combo box; Add throws
                ' if two rows share an ID_ACTEUR.
                Me.m_pListActeur.Add(CInt(pRow.Value(iFldId)), pRow.Value(iFldNom) & " - " & pRow.Value(iFldPrenom))
                ' A row is listed when the table has no EDITION field, or when EDITION is non-null
                ' and equals 1. A row with EDITION 0 stays in the hashtable but is not shown.
                If CBool((iFldEdition = -1)) OrElse CBool(((Not (iFldEdition = -1)) And (Not TypeOf pRow.Value(iFldEdition) Is System.DBNull AndAlso pRow.Value(iFldEdition) = 1))) Then
                    cmbList.Items.Add(pRow.Value(iFldNom) & " - " & pRow.Value(iFldPrenom))
                End If

                pRow = pCursor.NextRow

            End While

            ' Exit Sub inside Try still runs the Finally block, closing the key and releasing the
            ' cursor.
            If CurrentActeur = -1 Then
                cmbList.SelectedIndex = -1
                Exit Sub
            End If
            If m_pListActeur.ContainsKey(CurrentActeur) Then
                Dim currentValue As String = CType(m_pListActeur.Item(CurrentActeur), String)
                ' IndexOf gives -1 for a stored actor whose row is hidden, leaving no selection. A
                ' changed index raises SelectedIndexChanged, which writes the same id back and
                ' loads the Intervention.
                cmbList.SelectedIndex = cmbList.Items.IndexOf(currentValue)
            End If

        Catch ex As Exception
            Throw (ex)
        Finally
            If Key2 IsNot Nothing Then Key2.Close()
            If Not (pCursor Is Nothing) Then
                ' The COM cursor is released at once instead of waiting for garbage collection.
                If Marshal.IsComObject(pCursor) Then Marshal.ReleaseComObject(pCursor)
            End If
            pCursor = Nothing
        End Try


    End Sub

#Region "Public Sub Load()"
    ''' <summary>
    ''' Loads the list only when the hashtable is empty. A missing extension, workspace, ACTEUR
    ''' table or underlying ESRI table clears both collections instead. Other errors are wrapped in
    ''' an AppException with a message box icon, while existing AppExceptions pass through
    ''' unchanged.
    ''' </summary>
    Public Sub Load()


        If m_pListActeur.Count > 0 Then Exit Sub

        Try
            'S'il existe un workspace pour le projet
            If modGlobalJALTERIA.Extension IsNot Nothing Then
                If modGlobalJALTERIA.Extension.Workspace IsNot Nothing Then
                    'Et si la table ACTEUR se trouve bien dans ce workspace, remplit le tableau m_pListActeur
                    If modGlobalJALTERIA.Extension.Workspace.Dataset.Tables.Contains("ACTEUR") Then
                        Dim pESRITable As ITable
                        Dim ptable As Welvoto.Topoforms.Engine.ESRI.Data.Table = modGlobalJALTERIA.Extension.Workspace.Dataset.Tables("ACTEUR")
                        pESRITable = ptable.ESRITable
                        ' The wrapper table can exist while its ESRI table is Nothing; this is
                        ' treated like a missing table.
                        If pESRITable Is Nothing Then
                            cmbList.Items.Clear()
                            m_pListActeur.Clear()
                        Else

                            LoadActeur(pESRITable)
                        End If


                    Else
                        cmbList.Items.Clear()
                        m_pListActeur.Clear()
                        Exit Sub
                    End If
                Else
                    cmbList.Items.Clear()
                    m_pListActeur.Clear()
                    Exit Sub
                End If
            Else
                cmbList.Items.Clear()
                m_pListActeur.Clear()

                Exit Sub
            End If

        Catch ex As AppException
            Throw (ex)
        Catch ex As Exception
            Throw New AppException(ex, "Impossible de charger la liste des acteurs.", MessageBoxIcon.Exclamation)
        End Try


    End Sub
#End Region

#Region "Public Sub GetActeurCode"
    ''' <summary>
    ''' Returns the stored actor id as a string, which may be "-1" as seeded by LoadActeur. It
    ''' returns an empty string when the key is absent or reading fails; registry key names are
    ''' case-insensitive, so this path matches the one written above.
    ''' </summary>
    Public Function GetCode() As String

        Dim value As String

        Dim key As RegistryKey = Nothing
        Try
            With Registry.CurrentUser
                key = .OpenSubKey("Software\Welvoto\TopoForms\Application")
                If key Is Nothing Then
                    Return String.Empty

                End If
                ' The "" default covers a key that exists without an Acteur value.
                value = key.GetValue("Acteur", "")
            End With
        Catch ex As Exception

            Return String.Empty

        Finally
            If key IsNot Nothing Then key.Close()
        End Try
        Return value


    End Function

#End Region

    ''' <summary>
    ''' Looks up one actor's CATEGORIE_INTERVENTION by id, e.g. 12 gives the where clause
    ''' "ID_ACTEUR=12". Only the first matching row is read. No row, a null category or any
    ''' exception (such as no extension or workspace) yields an empty string.
    ''' </summary>
    Public Function GetCategorie(ByVal idActeur As Integer) As String
        Dim pCursor As ICursor = Nothing
        Try
            Dim Ptable As Welvoto.Topoforms.Engine.ESRI.Data.Table = modGlobalJALTERIA.Extension.Workspace.Dataset.Tables("ACTEUR")
            Dim pESRITable As ITable = Ptable.ESRITable
            Dim iFID_ACTEUR As Short = pESRITable.Fields.FindField("ID_ACTEUR")
            Dim iFCATEGORIE_INTERVENTION As Short = pESRITable.Fields.FindField("CATEGORIE_INTERVENTION")

            Dim pQueryF As IQueryFilter = New QueryFilter
            pQueryF.WhereClause = "ID_ACTEUR=" & idActeur
            pCursor = pESRITable.Search(pQueryF, False)

            Dim pRow As ESRI.ArcGIS.Geodatabase.IRow = pCursor.NextRow

            If pRow Is Nothing Then
                Return String.Empty
            Else
                If Not (TypeOf pRow.Value(iFCATEGORIE_INTERVENTION) Is System.DBNull) Then
                    ' The field value is an Object that is converted implicitly to String on
                    ' return.
                    Return pRow.Value(iFCATEGORIE_INTERVENTION)

                Else
                    Return String.Empty
                End If
            End If


        Catch ex As Exception
            Return String.Empty
        Finally
            If Not (pCursor Is Nothing) Then
                ' Released here on every path, including the early returns above.
                If Marshal.IsComObject(pCursor) Then Marshal.ReleaseComObject(pCursor)
            End If
            pCursor = Nothing
        End Try

    End Function


End Class
End Namespace
