' Provides an ArcMap toolbar combo box for picking an intervention category, limited to the
' categories assigned to a given actor. Load resolves the PARAMETRE table and calls
' LoadIntervention. LoadIntervention reads the actor's codes from ACTEUR_INTERVENTION, fills
' cmbList and an id-to-label Hashtable from PARAMETRE rows, and restores the previous choice. The
' selection handler saves the choice as its ID_PARAM key in the "Intervention" value under
' HKCU\SOFTWARE\Welvoto\TopoForms\Application, and GetCode reads it back from there. The COM
' registration and ICommand/IToolControl members let ArcMap host the control, and OnFocus supplies
' the completion callback that the combo events signal.
Imports Welvoto.Topoforms.Engine
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.ESRI
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.MXEngine.API

Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geodatabase
Imports ITable = ESRI.ArcGIS.Geodatabase.ITable
Imports ICommand = ESRI.ArcGIS.SystemUI.ICommand

Imports System.ComponentModel
Imports System.Runtime.InteropServices


Namespace ExtensionJALTERIA

    ''' <summary>
    ''' Control defining an intervention choice.
    ''' </summary>
    ''' <remarks>
    ''' Implemented interfaces:
    ''' - ICommand
    ''' - IToolControl
    ''' </remarks>
    <ComClass(Intervention.ClassId, Intervention.InterfaceId, Intervention.EventsId)> _
    Partial Public Class Intervention
        Implements ICommand, IToolControl

#Region "Class Factory Component Category Registration"

        ''' <summary>
        ''' Builds the registry path of this class's CLSID from the type GUID and passes it to
        ''' MxCommands, which registers the class in ArcMap's command category.
        ''' </summary>
        Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
            Dim strRegkey As String = "HKEY_CLASSES_ROOT\CLSID\{" + registerType.GUID.ToString + "}"
            MxCommands.Register(strRegkey)

        End Sub

        ''' <summary>
        ''' Uses the same key format as registration, so the entry added there is the one removed.
        ''' </summary>
        Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
            Dim strRegkey As String = "HKEY_CLASSES_ROOT\CLSID\{" + registerType.GUID.ToString + "}"
            MxCommands.Unregister(strRegkey)

        End Sub

        ''' <summary>
        ''' Called during COM registration of the assembly; ComVisible(False) keeps this helper off
        ''' the COM interface.
        ''' </summary>
        <ComRegisterFunction(), ComVisible(False)> _
        Public Shared Sub RegisterFunction(ByVal registerType As Type)
            ' Required for ArcGIS Component Category Registrar support
            ArcGISCategoryRegistration(registerType)

        End Sub

        <ComUnregisterFunction(), ComVisible(False)> _
        Public Shared Sub UnregisterFunction(ByVal registerType As Type)
            ' Required for ArcGIS Component Category Registrar support
            ArcGISCategoryUnregistration(registerType)

        End Sub

#End Region

#Region "COM GUIDs"
        ''' <summary>
        ''' These GUIDs feed the ComClass attribute and fix the class's COM identity; changing
        ''' ClassId makes it a different COM class to ArcMap.
        ''' </summary>
        Public Const ClassId As String = "9a12626f-39e0-4254-99fb-68af9d624f47"
        Public Const InterfaceId As String = "211dd555-14e8-43f8-baf6-e2cffb5f51a5"
        Public Const EventsId As String = "1829ed57-8b18-4e8b-92e3-359a7c3fbbe8"
#End Region

        ''' <summary>
        ''' Callback handed over by the host in OnFocus; the combo events call SetComplete on it to
        ''' return focus to ArcMap. It is Nothing until the first OnFocus, so each use is guarded.
        ''' </summary>
        Private m_completeNotify As ICompletionNotify
        ''' <summary>
        ''' Maps each loaded ID_PARAM, boxed as Integer, to its LIBELLE label. Lookups must also
        ''' pass an Integer, because a Hashtable key of another numeric type or a string does not
        ''' match.
        ''' </summary>
        Private m_pListIntervention As Hashtable
        ''' <summary>
        ''' ID_PARAM values as strings, in PARAMETRE row order, for the categories loaded for the
        ''' actor, or the single entry "-1" when the actor has none. Only LoadIntervention clears
        ''' it.
        ''' </summary>
        Private m_pListActeurIntervention As ArrayList
        ''' <summary>
        ''' Set in OnCreate from the hook; TryCast leaves Nothing when the hook is not an
        ''' IApplication.
        ''' </summary>
        Private m_application As IApplication

        ''' <summary>
        ''' Creates a new instance of this class.
        ''' </summary>
        Public Sub New()
            MyBase.New()

            ' Both collections exist from construction on, so the combo handlers and GetCount
            ' never see Nothing.
            m_pListIntervention = New Hashtable
            m_pListActeurIntervention = New ArrayList

            'This call is required by the Windows Form Designer.
            InitializeComponent()

        End Sub

#Region "ICommand Members"
        ''' <summary>
        ''' Gets the bitmap for this command.
        ''' </summary>
        Public ReadOnly Property Bitmap() As Integer Implements ICommand.Bitmap
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Gets the caption for this command.
        ''' </summary>
        Public ReadOnly Property Caption() As String Implements ICommand.Caption
            Get
                ' Caption, category, message, name and tooltip are each looked up in the resource
                ' manager every time they are read, so they follow the resource culture.
                Return modGlobalJALTERIA.ResMan.GetString("IDS_TLB_INTERVENTION_CAPTION")
            End Get
        End Property

        ''' <summary>
        ''' Gets the category name of this command.
        ''' </summary>
        Public ReadOnly Property Category() As String Implements ICommand.Category
            Get
                Return modGlobalJALTERIA.ResMan.GetString("IDS_TLBINT_CATEGORY")
            End Get
        End Property

        ''' <summary>
        ''' Gets the checked property of this command.
        ''' This property provides control over the display of the button or menu.
        ''' </summary>
        Public ReadOnly Property Checked() As Boolean Implements ICommand.Checked
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Gets the enabled status of this command.
        ''' This property provides control over the active status of the button or menu.
        ''' </summary>
        Public ReadOnly Property Enabled1() As Boolean Implements ICommand.Enabled
            Get
                ' The control is enabled only when the extension object exists and its state is
                ' esriESEnabled; any other state, or no extension, greys it out.
                If modGlobalJALTERIA.Extension Is Nothing OrElse modGlobalJALTERIA.Extension.State <> ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

        ''' <summary>
        ''' Gets the help context identifier for this command.
        ''' </summary>
        Public ReadOnly Property HelpContextID() As Integer Implements ICommand.HelpContextID
            Get
                ' Nothing converts to 0 for an Integer, so no help context is given.
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Gets the help file lowest level file specification information for this command.
        ''' </summary>
        Public ReadOnly Property HelpFile() As String Implements ICommand.HelpFile
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Gets the message for this command.
        ''' This property provides specific information about this command, for example, a tooltip.
        ''' </summary>
        Public ReadOnly Property Message() As String Implements ICommand.Message
            Get
                Return modGlobalJALTERIA.ResMan.GetString("IDS_TLB_INTERVENTION_MESSAGE")
            End Get
        End Property

        ''' <summary>
        ''' Gets the name of this command.
        ''' </summary>
        Public ReadOnly Property Name1() As String Implements ICommand.Name
            Get
                Return modGlobalJALTERIA.ResMan.GetString("IDS_TLB_INTERVENTION_NAME")
            End Get
        End Property

        ''' <summary>
        ''' Do nothing method.
        ''' </summary>
        Public Sub OnClick() Implements ICommand.OnClick

        End Sub

        ''' <summary>
        ''' Initializes the command object.
        ''' </summary>
        ''' <param name="hook">Represents the application being hooked into.</param>
        Public Sub OnCreate(ByVal hook As Object) Implements ICommand.OnCreate
            If Not modGlobalJALTERIA.Extension Is Nothing Then
                If modGlobalJALTERIA.Extension.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled Then
                    Try

                    Catch ex As AppException
                        ex.ShowMsg(modGlobalJALTERIA.ResMan.GetString("IDS_MSG_TITLE"))
                    Catch ex As Exception
                        Dim aex As New AppException(ex)
                        aex.ShowMsg(modGlobalJALTERIA.ResMan.GetString("IDS_MSG_TITLE"))
                    End Try

                End If
            End If

            ' The hook is stored whether or not the extension is enabled.
            m_application = TryCast(hook, IApplication)

        End Sub

        ''' <summary>
        ''' Gets the tooltip of this command.
        ''' </summary>
        ''' <remarks>
        ''' This ToolTip is being used as a ToolStrip label,
        ''' so the actual control should keep a relatively small size.
        ''' </remarks>
        Public ReadOnly Property Tooltip() As String Implements ICommand.Tooltip
            Get
                Return modGlobalJALTERIA.ResMan.GetString("IDS_TLB_INTERVENTION_TOOLTIP")
            End Get
        End Property

        ''' <summary>
        ''' Gets the handle of this command.
        ''' </summary>
        Public ReadOnly Property hWnd() As Integer Implements IToolControl.hWnd
            Get
                ' The host places the control by this window handle, passed as a 32-bit integer.
                Return Me.Handle.ToInt32
            End Get
        End Property


#End Region

#Region "IToolControl Members"

        ''' <summary>
        ''' Occurs when the user drops the control on the toolbar or menu.
        ''' </summary>
        ''' <param name="barType">The type of toolbar or menu.</param>
        ''' <returns></returns>
        Public Function OnDrop(ByVal barType As ESRI.ArcGIS.SystemUI.esriCmdBarType) As Boolean Implements IToolControl.OnDrop
            ' Returning True accepts the control on every bar type, toolbar or menu.
            Return True
        End Function

        ''' <summary>
        ''' Host calls this Sub to allow the control to save state. 
        ''' </summary>
        ''' <param name="complete"></param>
        ''' <remarks></remarks>
        Public Sub OnFocus(ByVal complete As ICompletionNotify) Implements IToolControl.OnFocus
            ' Keeps the most recent callback; the host can pass a new one each time the control
            ' gains focus.
            m_completeNotify = complete

        End Sub

#End Region

#Region "ComboBox events"
        ''' <summary>
        ''' Closing the list hands focus back to the host even when no new item was picked.
        ''' </summary>
        Private Sub cmbList_DropDownClosed(ByVal sender As Object, ByVal e As EventArgs) Handles cmbList.DropDownClosed
            If Not m_completeNotify Is Nothing Then m_completeNotify.SetComplete()
        End Sub
        ''' <summary>
        ''' Stores the Hashtable key rather than the label, by scanning entries for the first whose
        ''' label equals cmbList.Text. With duplicate labels, which key is found depends on
        ''' Hashtable order.
        ''' </summary>
        Private Sub m_pCmbIntervention_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbList.SelectedIndexChanged
            If Not m_completeNotify Is Nothing Then m_completeNotify.SetComplete()
            Try
                Dim itemval As String
                Dim HT As IDictionaryEnumerator

                Dim pCU As Microsoft.Win32.RegistryKey
                Dim pRk As Microsoft.Win32.RegistryKey
                pCU = Microsoft.Win32.Registry.CurrentUser
                ' Opened writable; if the key is missing it is created, so SetValue below has a
                ' target.
                pRk = pCU.OpenSubKey("SOFTWARE\Welvoto\TopoForms\Application", True)

                If pRk Is Nothing Then
                    pRk = pCU.CreateSubKey("SOFTWARE\Welvoto\TopoForms\Application")
                    pRk.Flush()
                End If

                ' Empty text, such as after the items are cleared, writes nothing, so the stored
                ' value is left as it is and LoadIntervention's reset to "-1" stands.
                If cmbList.Text.Length > 0 Then
                    HT = m_pListIntervention.GetEnumerator()
                    HT.Reset()
                    Do While HT.MoveNext
                        itemval = CType(HT.Value, String)
                        If itemval = cmbList.Text Then
                            ' Example: with entries {12: "A", 15: "B"} and "B" selected, "15" is
                            ' stored, and GetCode later returns "15".
                            pRk.SetValue("Intervention", CStr(HT.Key), Microsoft.Win32.RegistryValueKind.String)
                            Exit Do
                        End If
                    Loop
                End If
                pRk.Close()

            Catch ex As Exception
                Throw ex
            End Try
        End Sub
#End Region

        ''' <summary>
        ''' UnLoad the component
        ''' </summary>
        Public Sub UnloadIntervention()
            ' Leaves m_pListActeurIntervention and the stored registry value untouched.
            cmbList.Items.Clear()
            m_pListIntervention.Clear()
        End Sub

        ''' <summary>
        ''' Load data into the component
        ''' </summary>
        ''' <param name="pTable">pointeur de la table des parametres</param>
        Public Sub LoadIntervention(ByVal pTable As ITable, ByVal idActeur As String)

            ' Does nothing when the combo already holds items; Load clears the combo first, so its
            ' calls always reload.
            If pTable Is Nothing Then Exit Sub
            If cmbList.Items.Count > 0 Then Exit Sub

            Dim pCr As ICursor = Nothing
            ' The default "-1" means no earlier choice, and it stays so when the registry key is
            ' created here.
            Dim Value As String = "-1"

            Try
                Dim itemindex As Integer
                Dim itemID As Short
                Dim itemnDX As Short
                Dim itemlIB As Short

                Dim st As String
                Dim pQf As IQueryFilter
                Dim pRow As ESRI.ArcGIS.Geodatabase.IRow

                Dim pCU As Microsoft.Win32.RegistryKey
                Dim pRk As Microsoft.Win32.RegistryKey
                pCU = Microsoft.Win32.Registry.CurrentUser
                pRk = pCU.OpenSubKey("SOFTWARE\Welvoto\TopoForms\Application", True)

                If pRk Is Nothing Then
                    pRk = pCU.CreateSubKey("SOFTWARE\Welvoto\TopoForms\Application")
                    pRk.Flush()
                    pRk.SetValue("Intervention", "-1", Microsoft.Win32.RegistryValueKind.String)
                Else
                    ' Reads the last stored ID_PARAM before it is overwritten below, so the
                    ' previous selection can be restored after the reload.
                    Value = CType(pRk.GetValue("Intervention", "-1"), String)
                End If

                ' Stays empty when the extension, its workspace or the ACTEUR_INTERVENTION table
                ' is missing, which leads to the "-1" branch below and an empty combo.
                Dim acteurInterventionCodeList As ArrayList = New ArrayList
                If Not modGlobalJALTERIA.Extension Is Nothing Then
                    If Not modGlobalJALTERIA.Extension.Workspace Is Nothing Then
                        If modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables.Contains("ACTEUR_INTERVENTION") = True Then
                            Dim pActeurInterventionTable As Welvoto.Topoforms.Engine.ESRI.Data.Table = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("ACTEUR_INTERVENTION")
                            pActeurInterventionTable.Open()
                            Dim acteurInterventionDataRows As Welvoto.Topoforms.Engine.Data.IRow()
                            acteurInterventionDataRows = pActeurInterventionTable.Select("ID_ACTEUR=" + idActeur, "", -1)
                            Dim oDataRow As Welvoto.Topoforms.Engine.Data.IRow
                            For Each oDataRow In acteurInterventionDataRows
                                ' Rows whose CODE_INTERVENTION is DBNull are skipped, so an actor
                                ' with only null codes counts as having none.
                                If TypeOf (oDataRow.Item("CODE_INTERVENTION")) Is System.DBNull = False Then
                                    acteurInterventionCodeList.Add(oDataRow.Item("CODE_INTERVENTION"))
                                End If
                            Next
                        End If
                    End If
                End If
                ' Svg et clear pour ne pas provoquer
                ' de problème de rechargement du CMBList
                pRk.SetValue("Intervention", "-1", Microsoft.Win32.RegistryValueKind.String)
                ' Clearing the combo leaves its text empty, so the selection handler writes
                ' nothing, and the "-1" just written stays until a new item is selected.
                pRk.Close()
                cmbList.Items.Clear()
                m_pListIntervention.Clear()

                m_pListActeurIntervention.Clear()


                If acteurInterventionCodeList.Count > 0 Then
                    ' Field indexes are looked up once and reused for every row of the cursor.
                    itemID = pTable.Fields.FindField("ID_PARAM")
                    itemlIB = pTable.Fields.FindField("LIBELLE")
                    itemnDX = pTable.Fields.FindField("CODE")

                    pQf = New QueryFilter
                    pQf.WhereClause = "COLONNE = 'INTERVENTION_CATEGORIE'"
                    ' The cursor is non-recycling (False), so each NextRow returns a distinct row
                    ' object.
                    pCr = pTable.Search(pQf, False)
                    pRow = pCr.NextRow

                    Do Until pRow Is Nothing

                        ' Contains compares with Equals, so a code matches only when it has the
                        ' same type and exact case as the PARAMETRE CODE value. A list holding
                        ' only "*" admits every category. Item(0) always exists here, because this
                        ' branch requires Count > 0.
                        If acteurInterventionCodeList.Contains(pRow.Value(itemnDX)) Or (acteurInterventionCodeList.Count = 1 And acteurInterventionCodeList.Item(0) = "*") Then
                            ' Hashtable.Add throws on a duplicate ID_PARAM, which ends the load
                            ' through the Catch below.
                            m_pListIntervention.Add(CInt(pRow.Value(itemID)), pRow.Value(itemlIB))
                            cmbList.Items.Add(pRow.Value(itemlIB))

                            m_pListActeurIntervention.Add(pRow.Value(itemID).ToString)

                        End If
                        pRow = pCr.NextRow
                    Loop

                    If cmbList.Items.Count > 0 Then
                        ' With no earlier choice, or a single item, the first item is selected;
                        ' setting SelectedIndex raises SelectedIndexChanged, which stores that
                        ' item's key.
                        If Value = "-1" Or cmbList.Items.Count = 1 Then
                            cmbList.SelectedIndex = 0
                        Else
                            ' Example: stored "15" with keys {12, 15} selects "B" by its label,
                            ' and the handler rewrites "15". A stored id that is not among the
                            ' loaded categories leaves no selection and the registry at "-1".
                            If m_pListIntervention.ContainsKey(CInt(Value)) Then
                                st = CType(m_pListIntervention.Item(CInt(Value)), String)
                                itemindex = cmbList.Items.IndexOf(st)
                                cmbList.SelectedIndex = itemindex
                            End If
                        End If
                    End If
                Else
                    ' This sentinel tells callers of GetListActeurIntervention that the actor has
                    ' no categories.
                    m_pListActeurIntervention.Add("-1")
                End If
            Catch ex As Exception
                Throw ex
            Finally
                ' Releases the geodatabase cursor at once, on success and on error, instead of
                ' waiting for garbage collection.
                If Not pCr Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(pCr) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pCr)
                pCr = Nothing
            End Try
        End Sub


        ''' <summary>
        ''' Charge les item de la liste
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Load(ByVal idActeur As String)

            Try
                ' The PARAMETRE table must exist in the workspace's default dataset; otherwise the
                ' list is only emptied.
                If Not modGlobalJALTERIA.Extension Is Nothing AndAlso Not modGlobalJALTERIA.Extension.Workspace Is Nothing AndAlso modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables.Contains("PARAMETRE") = True Then
                    Dim pTable As ITable
                    Dim pTableES As Welvoto.Topoforms.Engine.ESRI.Data.Table

                    pTableES = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("PARAMETRE")
                    pTable = pTableES.ESRITable

                    ' Clearing first gets past LoadIntervention's early exit, so each Load
                    ' rebuilds the list for the new actor.
                    cmbList.Items.Clear()
                    m_pListIntervention.Clear()

                    LoadIntervention(pTable, idActeur)
                Else
                    cmbList.Items.Clear()
                    m_pListIntervention.Clear()
                End If
            Catch ex As AppException
                Throw ex
            Catch ex As Exception
                ' Errors other than AppException are wrapped with a user message and a warning
                ' icon; an AppException passes through unchanged.
                Throw New AppException(ex, "Impossible de charger la liste des interventions.", MessageBoxIcon.Warning)
            End Try

        End Sub

        ''' <summary>
        ''' Return the number of available interventions for a given piece of equipment
        ''' </summary>
        Public Function GetCount() As Integer
            ' Counts the loaded categories; it is 0 before any load, after UnloadIntervention, or
            ' when the actor has none.
            Return m_pListIntervention.Count
        End Function
        ''' <summary>
        ''' Returns the field itself, so a later load changes what the caller holds.
        ''' </summary>
        Public Function GetListActeurIntervention() As ArrayList
            Return m_pListActeurIntervention
        End Function
        ''' <summary>
        ''' Selects the category whose CODE equals sCode, upper-cased and with single quotes doubled
        ''' for the SQL literal. An empty code, an unknown code, or an id not loaded for the actor
        ''' leaves the combo unchanged. Assumes the extension, its workspace and the PARAMETRE table
        ''' exist.
        ''' </summary>
        Public Sub SetCode(ByVal sCode As String)
            Dim pCr As ICursor = Nothing

            Try
                Dim pTN As ITable
                Dim nId As Integer

                If sCode <> String.Empty Then
                    Dim pTableES As Welvoto.Topoforms.Engine.ESRI.Data.Table

                    pTableES = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("PARAMETRE")
                    pTN = pTableES.ESRITable

                    Dim iIndex As Short
                    Dim pQf As IQueryFilter
                    Dim pRow As ESRI.ArcGIS.Geodatabase.IRow

                    iIndex = pTN.Fields.FindField("ID_PARAM")
                    pQf = New QueryFilter
                    pQf.WhereClause = "COLONNE='INTERVENTION_CATEGORIE' AND CODE='" & sCode.ToUpper.Replace("'", "''") & "'"
                    pCr = pTN.Search(pQf, False)
                    pRow = pCr.NextRow
                    If Not pRow Is Nothing Then
                        ' Only the first matching row is used; its id is held as Integer so the
                        ' lookup matches the Hashtable's Integer keys.
                        nId = pRow.Value(iIndex)

                        If m_pListIntervention.ContainsKey(nId) Then
                            Dim sText As String
                            sText = CType(m_pListIntervention.Item(nId), String)
                            ' Selection is made by label text.
                            cmbList.Text = sText
                        End If
                    End If
                End If
            Catch ex As Exception
                Throw ex
            Finally
                If Not pCr Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(pCr) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pCr)
                pCr = Nothing
            End Try

        End Sub
        ''' <summary>
        ''' Returns the ID_PARAM string saved by the selection handler, which is not the CODE that
        ''' SetCode takes. It gives "-1" after a reset, and an empty string when the key or value is
        ''' missing or reading fails. Registry paths ignore case, so "Software" names the same key.
        ''' </summary>
        Public Function GetCode() As String

            Try

                Dim pCU As Microsoft.Win32.RegistryKey
                Dim pRk As Microsoft.Win32.RegistryKey

                pCU = Microsoft.Win32.Registry.CurrentUser
                pRk = pCU.OpenSubKey("Software\Welvoto\TopoForms\Application")

                If pRk Is Nothing Then
                    Return String.Empty
                Else
                    Dim sCode As String = CType(pRk.GetValue("Intervention", ""), String)
                    pRk.Close()
                    Return sCode
                End If
            Catch
                Return String.Empty
            End Try

        End Function
        ''' <summary>
        ''' Returns the displayed label, which can be empty when nothing is selected.
        ''' </summary>
        Public Function GetText() As String
            Return cmbList.Text
        End Function


    End Class
End Namespace
