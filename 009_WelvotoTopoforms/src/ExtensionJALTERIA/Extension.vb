' Implements an ArcMap extension that loads a forms configuration, called a thematic, from a
' workspace folder and keeps a tree combo selector in step with the map's layers and tables,
' grouped under a consultation root and an edition root. Enabling it through the State setter runs
' StartUpExtension, which checks the licence delay and folders, reads the default thematic from
' the registry and calls LoadFromThematic. That builds preferences, workspace and form classes
' from AppTopoforms.xml, then GenerateFormList and UpdateSelector. Editor, document and
' active-view events, all ignored unless m_pExtState is enabled, rebuild the selector and maintain
' derived fields during edits.
Imports System.Diagnostics
Imports System.IO
Imports System.Xml
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Location
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports Microsoft.VisualBasic
Imports Welvoto.Topoforms.Engine
Namespace ExtensionJALTERIA
''' <summary>
''' The three constants feed the ComClass attribute, so the CLSID, interface and event identifiers
''' registered for COM stay fixed across builds. The class is both the ArcMap extension and the root
''' data object of the engine: form classes and the workspace are created with Me as their parent.
''' m_pExtState is the switch every event handler checks first, so handlers do nothing while the
''' extension is disabled.
''' </summary>
<ComClass(Extension.ClassId, Extension.InterfaceId, Extension.EventsId)> Public Class Extension
    Inherits Topoforms.Engine.App
    Implements IExtension
    Implements IExtensionConfig
    Implements Topoforms.Engine.Data.IDataObject
    ''' <summary>
    ''' The GUID identifier for this ArcMap extension.
    ''' </summary>
    Public Const ClassId As String = "00482370-3dea-498e-a7d4-946766e5272b"
    ''' <summary>
    ''' The interface identifier for this ArcMap extension.
    ''' </summary>
    Public Const InterfaceId As String = "f7d9e986-198e-4bde-852f-1edf9184ff50"
    ''' <summary>
    ''' The event identifier for this ArcMap extension.
    ''' </summary>
    Public Const EventsId As String = "c72daaa5-c077-48e5-98b9-0b01a7ab0921"

    ''' <summary>
    ''' The current state for this ArcMap extension.
    ''' </summary>
    Private m_pExtState As esriExtensionState
#Region "Declarations OUTILS"
    ''' <summary>
    ''' Parent object passed to Create; LoadFromThematic passes Nothing, so for the extension it is
    ''' normally empty.
    ''' </summary>
    Protected m_pParent As Engine.IObject
    ''' <summary>
    ''' The main_form_node element of the loaded AppTopoforms.xml, stored by Create.
    ''' </summary>
    Protected m_pxmlElement As XmlElement
    ''' <summary>
    ''' Engine workspace built by CreateWorkspace; Nothing until a thematic loads, which is why the
    ''' undo, redo, stop-editing and stop-operation handlers test it first.
    ''' </summary>
    Protected m_pWorkspace As Engine.Data.IWorkspace
    ''' <summary>
    ''' Preferences object built from the preferences_node element; stays Nothing when that element
    ''' is absent or creation yields nothing.
    ''' </summary>
    Protected m_preferences As Preferences
    ''' <summary>
    ''' Form-class container built from forms_classes_node; the Forms property exposes the same
    ''' object as a Hashtable keyed by group, each value an ArrayList of form classes.
    ''' </summary>
    Protected m_pFormClasses As Engine.Binding.IDataReceiver
    ''' <summary>
    ''' Tree combo shown as the selector; Startup creates it, and almost every selector method
    ''' assumes it exists.
    ''' </summary>
    Private m_pCmbContext As ComboBoxTree
    ''' <summary>
    ''' Built by GenerateFormList: upper-cased managed-table source name mapped to the ArrayList of
    ''' form classes visible in the selector for that table.
    ''' </summary>
    Private m_pForms As Hashtable
    ''' <summary>
    ''' Root nodes of the selector tree. Both are recreated on each rebuild, so any reference to an
    ''' old root or its children is stale after UpdateSelector or ShutdownExtension.
    ''' </summary>
    Private m_pConsultationNode, m_pEditionNode As Engine.Control.TreeView.TreeNode
#End Region

#Region "Method COM_REGISTRATION"
    ''' <summary>
    ''' Called by regasm on registration; the ArcGIS category step is what makes ArcMap list the
    ''' class as an extension.
    ''' </summary>
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComVisible(False)> _
    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    ''' <summary>
    ''' Adds the class's CLSID key to the ArcMap extension component category.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are literal braces in String.Format, so the key reads
        ' HKEY_CLASSES_ROOT\CLSID\{guid}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxExtension.Register(regKey)
    End Sub
    ''' <summary>
    ''' Mirror of the registration step, removing the CLSID from the ArcMap extension category on
    ''' unregistration.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxExtension.Unregister(regKey)
    End Sub

#End Region

#Region "Handlers Extension"
#Region "Interfaces Implémentées"
#Region "IExtension"
    ''' <summary>
    ''' Gets the description for this ArcMap extension.
    ''' </summary>
    ''' <value>The description for this ArcMap extension.</value>
    Public ReadOnly Property Description() As String Implements IExtensionConfig.Description
        Get
            ' Description and ProductName read the same resource string, so the extension manager
            ' shows the same text for both.
            Return ResMan.GetString("IDS_TOOLBARSIPVGESTION_CAPTION")
        End Get
    End Property

    ''' <summary>
    ''' Gets the name for this ArcMap extension.
    ''' </summary>
    ''' <value>The name for this ArcMap extension.</value>
    Public ReadOnly Property ProductName() As String Implements IExtensionConfig.ProductName
        Get
            ' Same resource key as Description.
            Return ResMan.GetString("IDS_TOOLBARSIPVGESTION_CAPTION")
        End Get
    End Property
    ''' <summary>
    ''' Returns the cached state; the setter starts or stops the extension and records the new state
    ''' only once that step succeeds, because an exception jumps to the Catch before the assignment.
    ''' </summary>
    Public Property State() As ESRI.ArcGIS.esriSystem.esriExtensionState Implements ESRI.ArcGIS.esriSystem.IExtensionConfig.State
        Get
            Return m_pExtState
        End Get
        Set(ByVal Value As esriExtensionState)
            Try
                Dim pUid As ESRI.ArcGIS.esriSystem.UID
                Dim pExtConfig As IExtensionConfig
                pUid = New ESRI.ArcGIS.esriSystem.UID()
                ' The UID identifies a companion extension looked up by CLSID; it is Nothing when
                ' that extension is not loaded.
                pUid.Value = "{243771c8-55f8-4a23-a245-c60c4b78fefd}"
                ' TopoFormsAnalys
                pExtConfig = ArcMAP.FindExtensionByCLSID(pUid)

                ' Enabling: the companion is switched off first if it is enabled, so the two are
                ' never enabled together by this path.
                If Value = esriExtensionState.esriESEnabled Then
                    If Not pExtConfig Is Nothing Then
                        If pExtConfig.State = esriExtensionState.esriESEnabled Then
                            pExtConfig.State = esriExtensionState.esriESDisabled
                        End If
                    End If
                    ' StartUpExtension can throw for an expired licence, a missing folder or a bad
                    ' configuration; the state then keeps its old value and the error is shown.
                    Me.StartUpExtension()
                    m_pExtState = Value
                Else
                    ' Disabling when the companion is absent does not shut down: StartUpExtension
                    ' runs and the state is forced to enabled. Only with the companion present
                    ' does the extension actually stop.
                    If pExtConfig Is Nothing Then
                        StartUpExtension()
                        m_pExtState = esriExtensionState.esriESEnabled
                    Else
                        Me.ShutdownExtension()
                        m_pExtState = Value
                    End If
                End If

            Catch ex As Engine.API.AppException
                ' Errors from the setter are shown to the user rather than passed back to ArcMap.
                ex.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
            Catch ex As Exception
                Dim ae As New Topoforms.Engine.API.AppException(ex)
                ae.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Gets the unique name for this ArcMap extension.
    ''' </summary>
    ''' <value>The unique name for this ArcMap extension.</value>
    Public ReadOnly Property Name() As String Implements IExtension.Name
        Get
            ' Joining the resource name and the engine version with an underscore gives a distinct
            ' extension name per installed version.
            Return ResMan.GetString("IDS_EXTENSION_NAME") + "_" + App.GetTopoFormsVersion()
        End Get
    End Property

    ''' <summary>
    ''' Called by ArcMap to terminate this ArcMap extension.
    ''' </summary>
    Public Sub Shutdown() Implements IExtension.Shutdown
        ' Order: detach events and reset the selector, release the workspace and form classes,
        ' then ask COM to unload libraries no longer in use.
        Me.ShutdownExtension()
        Me.Destroy()
        Me.CoFreeUnusedLibraries()

        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = ArcMAP.Document
        If Not pMxDoc Is Nothing Then
            ' ReleaseComObject returns the remaining reference count of the runtime callable
            ' wrapper, so the loop keeps releasing until it reaches zero.
            While System.Runtime.InteropServices.Marshal.IsComObject(pMxDoc) AndAlso System.Runtime.InteropServices.Marshal.ReleaseComObject(pMxDoc) > 0
            End While
            pMxDoc = Nothing
        End If


    End Sub

    ''' <summary>
    ''' Called by ArcMap to initialize this ArcMap extension.
    ''' </summary>
    Public Sub Startup(ByRef initializationData As Object) Implements IExtension.Startup

#If DEBUG Then
        Debug.Print("Extension Startup")
#End If
        ' Startup only wires ArcMap and builds the selector; no thematic is loaded until the State
        ' setter calls StartUpExtension.
        Try
            'TopoFormsAnalys
            If TypeOf (initializationData) Is IMxApplication Then

                ' The application is published to the engine's data and mask modules, which use it
                ' for their own ArcMap lookups.
                ArcMAP = CType(initializationData, IApplication)
                Engine.ESRI.Data.modGlobal.ArcMap = ArcMAP
                Engine.ESRI.Mask.modGlobal.ArcMap = ArcMAP
                ' The main window handle is kept so forms can be parented to ArcMap and
                ' LoadFromThematic can give focus back to it.
                App.ParentHwnd = ArcMAP.Document.Parent.hWnd
                App.ParentArcMap = True

                Dim fi As New FileInfo(Me.GetType().Assembly.Location)
                ' The folder holding this assembly is added to the engine's assembly search list
                ' so classes named in the XML configuration can be resolved from it.
                Engine.API.Assembly.AssemblyFolders.Add(fi.DirectoryName)

                Dim sWorkspacePath As String
                ' Reading the workspace path early aborts startup with a message when it is not
                ' configured; the combo and event sinks are then never set up.
                Try
                    sWorkspacePath = App.GetTopoFormsWorkspacePath()
                Catch ex As Exception
                    Dim ae As New Engine.API.AppException(ex)
                    ae.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
                    Exit Sub
                End Try

                ' Assigning the WithEvents fields attaches the Handles methods; m_pEditorEvents2
                ' is the same editor object seen through its second event interface.
                m_pDocEvents = ArcMAP.Document
                m_pEditorEvents = Editor
                m_pEditorEvents2 = m_pEditorEvents

                ' The combo width and drop-down size are display settings only; the tree is left
                ' unsorted so nodes keep the insertion order of UpdateSelector.
                m_pCmbContext = New ComboBoxTree
                m_pCmbContext.Width = 200
                m_pCmbContext.TreeView = New Engine.Control.TreeView.TreeView
                m_pCmbContext.TreeView.Font = m_pCmbContext.Font
                m_pCmbContext.TreeView.Sorted = False
                m_pCmbContext.DropDownSize = New Size(267, 300)
                ' Clicking a node in the drop-down tree runs SelectorNodeSelected, which applies
                ' the selection through AfterSelectNode.
                AddHandler m_pCmbContext.TreeView.AfterSelect, AddressOf Me.SelectorNodeSelected

            End If

        Catch ex As Engine.API.AppException
            ex.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
        Catch ex As Exception
            Dim ae As New Engine.API.AppException(ex, ResMan.GetString("ERR_UNEXPECTED_ERROR"))
            ae.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
        End Try

    End Sub
#End Region

#Region "Methods IDataObject"

    Public Sub Create(ByVal Parent As Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Engine.Data.IDataObject.Create
        ' Only stores the references; no parsing happens here.
        m_pParent = Parent
        m_pxmlElement = XMLElement
    End Sub

    Public Sub Destroy() Implements Engine.Data.IDataObject.Destroy
        ' Each owned object is destroyed through its engine IObject interface before the field is
        ' cleared, so a second call finds Nothing and does nothing.
        If Not m_pWorkspace Is Nothing Then
            Dim pIObject As Engine.IObject
            pIObject = CType(m_pWorkspace, Engine.IObject)
            pIObject.Destroy()
        End If
        If Not m_pFormClasses Is Nothing Then
            Dim pIObject As Engine.IObject
            pIObject = CType(m_pFormClasses, Engine.IObject)
            pIObject.Destroy()
        End If
        m_pWorkspace = Nothing
        m_pFormClasses = Nothing
    End Sub
    Public ReadOnly Property Identifier() As String Implements Engine.Data.IDataObject.Identifier
        Get
            ' The extension has no identifier of its own as a data object.
            Identifier = String.Empty
        End Get
    End Property

    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Engine.Data.IDataObject.Attribute
        Get
            ' The extension holds no attributes, so every name returns the caller's default.
            Attribute = [default]
        End Get
    End Property
    Public ReadOnly Property Workspace() As Topoforms.Engine.Data.IWorkspace Implements Engine.Data.IDataObject.Workspace
        Get
            Return m_pWorkspace
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Detaches editor and active-view events but keeps document events, releases the thematic
    ''' objects and leaves the selector with only its two empty roots.
    ''' </summary>
    Public Sub ShutdownExtension()
        Try
            ' Setting the WithEvents fields to Nothing unhooks their handlers, so editor callbacks
            ' stop reaching this class.
            m_pEditorEvents = Nothing
            m_pEditorEvents2 = Nothing
            m_pActiveEvents = Nothing
            ' Destroy clears m_pWorkspace, which the undo, redo and stop-operation handlers test
            ' before touching tables.
            Destroy()
            Engine.ESRI.Data.modGlobal.SelectedDataset = Nothing
            Engine.ESRI.Mask.modGlobal.SelectedDataset = Nothing
            With CType(m_pCmbContext.TreeView, Engine.Control.TreeView.TreeView)
                .UnbindData(Nothing, Engine.Binding.transactionAction.None)
                ' The roots are rebuilt here, as in UpdateSelector, so the node fields always
                ' point at roots in the current tree.
                m_pConsultationNode = New Engine.Control.TreeView.TreeNode
                m_pConsultationNode.Text = ResMan.GetString("IDS_TLB_SELECTOR_CONSULTATION_NODE")
                .AddNode(Nothing, m_pConsultationNode, -1)

                m_pEditionNode = New Engine.Control.TreeView.TreeNode
                m_pEditionNode.Text = ResMan.GetString("IDS_TLB_SELECTOR_EDITION_NODE")
                .AddNode(Nothing, m_pEditionNode, -1)
            End With
        Catch ex As Engine.API.AppException
            ' AppException is passed through unchanged; any other exception is wrapped with a
            ' shutdown message.
            Throw ex
        Catch ex As Exception
            Throw New Engine.API.AppException(ex, ResMan.GetString("ERR_UE_EXTENSION_SHUTDOWN"))
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Checks the licence, the thematic folders and the registry default before loading anything;
    ''' any failure is raised as an AppException for the State setter to show.
    ''' </summary>
    Public Sub StartUpExtension()

        Try
            ' Delay is treated as a number of days: zero or less is an invalid licence. 1 to 9
            ' also throws, with an information icon, and the message shows today plus that many
            ' days, so a Delay of 7 reports the date a week ahead and startup stops there.
            Dim nDelay As Integer = Me.Delay
            If nDelay <= 0 Then
                Throw New Engine.API.AppException(ResMan.GetString("ERR_INVALID_LICENCE") + vbCr + ResMan.GetString("ERR_INVALID_LICENCE1"), MessageBoxIcon.Information)
            End If
            If nDelay < 10 Then
                Throw New Engine.API.AppException(ResMan.GetString("INF_INVALID_LICENCE").Replace("%0", Date.Today.AddDays(nDelay).ToString) + vbCr + ResMan.GetString("ERR_INVALID_LICENCE2"), MessageBoxIcon.Information)
            End If

            ' Added again here because StartUpExtension can run from the State setter without a
            ' prior successful Startup.
            Dim fi As New FileInfo(Me.GetType().Assembly.Location)
            Engine.API.Assembly.AssemblyFolders.Add(fi.DirectoryName)

            'Vérification des valeurs obligatoires dans le fichier de configuration
            Dim sWorkspacePath As String

            sWorkspacePath = App.GetTopoFormsWorkspacePath()
            ' The path is concatenated directly, so GetTopoFormsWorkspacePath must return a value
            ' ending in a separator; GetThematicPath below handles both forms.
            If Not Directory.Exists(sWorkspacePath + "ThematicsJALTERIA\") Then
                Throw New Engine.API.AppException(ResMan.GetString("ERR_WORKSPACE_INVALID_PATH").Replace("%0", sWorkspacePath))
            End If
            ' Each subfolder of ThematicsJALTERIA is a thematic; with none present startup fails
            ' even if the registry names one.
            Dim aFolder() As String = Directory.GetDirectories(sWorkspacePath + "ThematicsJALTERIA\")
            If aFolder.Length = 0 Then
                Throw New Engine.API.AppException(ResMan.GetString("ERR_WORKSPACE_NO_THEMATIC").Replace("%0", sWorkspacePath + "ThematicsJALTERIA\"))
            End If

            ' Rehooks the document and editor events, which ShutdownExtension may have cleared.
            m_pDocEvents = ArcMAP.Document
            m_pEditorEvents = Editor
            m_pEditorEvents2 = m_pEditorEvents

            Dim sTheme As String
            Dim sSubKey As String = "Software\Welvoto\TopoForms\Version " + App.GetTopoFormsVersion()
            ' Read-only lookup under HKEY_LOCAL_MACHINE; a missing key or value yields an empty
            ' name and no thematic is loaded.
            Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sSubKey + "\Application")
            If key Is Nothing Then
                sTheme = ""
            Else
                sTheme = CStr(key.GetValue("JALTERIA", ""))
            End If
            ' The thematic named under the registry value JALTERIA is loaded only if its folder
            ' exists. A stale name clears the stored default, and the extension then runs with no
            ' forms until one is chosen.
            If sTheme <> String.Empty Then
                If Not Directory.Exists(sWorkspacePath + "ThematicsJALTERIA\" + sTheme) Then
                    sTheme = String.Empty
                    App.SetTopoFormsDefaultThematic(String.Empty)
                Else
                    App.SetTopoFormsDefaultThematic(sTheme)
                    ' Writing the default back before loading keeps the stored default equal to
                    ' the name actually found on disk; LoadFromThematic clears it again if the
                    ' configuration is invalid.
                    LoadFromThematic(sWorkspacePath, sTheme)
                    If Me.Acteur IsNot Nothing Then Me.Acteur.Load()
                    If Me.Gestionnaire IsNot Nothing Then Me.Gestionnaire.Load()
                End If
            End If


        Catch ex As Engine.API.AppException
            ' Errors are rethrown so the State setter can show them and keep the previous state.
            Throw ex
        Catch ex As Exception
            Throw New Engine.API.AppException(ex, ResMan.GetString("ERR_UE_EXTENSION_STARTUP"))
        End Try
    End Sub

#Region "Methods App"
    ''' <summary>
    ''' Loads one thematic from the ThematicsJALTERIA folder. With workspace D:\WS\ and thematic
    ''' Parcs it reads D:\WS\ThematicsJALTERIA\Parcs\Configuration\AppTopoforms.xml, writes its
    ''' trace under a Parcs folder in the user's roaming application data, then builds the objects
    ''' and the selector.
    ''' </summary>
    Public Sub LoadFromThematic(ByVal sWorkspacePath As String, ByVal sDefaultThematic As String)

        Try
            ' Engine error messages are suppressed while loading; the Finally block turns them
            ' back on on every path.
            App.ShowErrorMessage = False
            App.ThematicName = sDefaultThematic

            Engine.ESRI.Data.modGlobal.SelectedDataset = Nothing
            Engine.ESRI.Mask.modGlobal.SelectedDataset = Nothing

            ' The selected datasets were cleared first so no engine code keeps pointing at data
            ' from the previous thematic while this one loads.
            Dim sConfigPath As String = (sWorkspacePath + "ThematicsJALTERIA\" + App.ThematicName + "\Configuration\")
            ' A missing configuration folder or file clears both the current and the stored
            ' default thematic, so the next start does not retry the same name.
            If Not Directory.Exists(sConfigPath) Then
                App.ThematicName = String.Empty
                App.SetTopoFormsDefaultThematic(String.Empty)
                Throw New Engine.API.AppException(ResMan.GetString("ERR_CONFIG_INVALID_PATH").Replace("%0", sConfigPath))
            End If
            Dim sConfigFile As String = sConfigPath + "AppTopoforms.xml"
            If Not File.Exists(sConfigFile) Then
                App.ThematicName = String.Empty
                App.SetTopoFormsDefaultThematic(String.Empty)
                Throw New Engine.API.AppException(ResMan.GetString("ERR_CONFIG_INVALID_FILE").Replace("%0", sConfigPath))
            End If

            Dim sSettingsPath As String
            ' Settings and trace files live per user and per thematic; the folder is created on
            ' first use.
            sSettingsPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\Welvoto Technologies SA\TopoForms\Thematics\" + App.ThematicName + "\"
            If Not Directory.Exists(sSettingsPath) Then Directory.CreateDirectory(sSettingsPath)

            Dim sTraceFileName As String = sSettingsPath + "Topoforms.log"

            App.TraceFileName = sTraceFileName
            App.HasTraced = False
            ' App.Initialize receives the trace file path set just above, and ManagedTables is
            ' emptied so tables from a previous thematic are not kept.
            App.Initialize(App.GetProductNameExtended, sTraceFileName)
            App.ManagedTables.Clear()

            Dim oXmlDoc As Engine.API.XmlLineInfoDocument
            Try
                ' Any load or parse error is rewrapped with the configuration path so the message
                ' names the file.
                oXmlDoc = New Engine.API.XmlLineInfoDocument(App.GetTopoFormsWorkspacePath() + "ThematicsJALTERIA\" + App.ThematicName + "\Configuration\AppTopoforms.xml")
                oXmlDoc.Load(App.GetTopoFormsWorkspacePath() + "ThematicsJALTERIA\" + App.ThematicName + "\Configuration\AppTopoforms.xml")
            Catch ex As Exception
                Throw New Engine.API.AppException(ex, ResMan.GetString("ERR_CONFIG_INVALID_FILEFORMAT").Replace("%0", sConfigPath))
            End Try

            Engine.App.InfoMsgBox.Caption = Engine.App.GetProductNameExtended
            Dim pXmlReaderApp As New Engine.API.XML(oXmlDoc.DocumentElement)
            ' The main_form_node element is stored by Create; the other three elements each
            ' instantiate a class named in their assembly_name and class_name attributes.
            Create(Nothing, pXmlReaderApp.LoadReferenceTag("main_form_node", False, False, True))
            CreatePreferences(pXmlReaderApp.LoadReferenceTag("preferences_node", True, False, True))
            ' The workspace is created before the form classes, so when they receive Me as parent
            ' the Workspace property already returns it.
            CreateWorkspace(pXmlReaderApp.LoadReferenceTag("workspace_node", True, False, True))
            CreateFormClasses(pXmlReaderApp.LoadReferenceTag("forms_classes_node", True, False, True))

            ' Failures in building the form list or the selector are ignored, so a thematic with a
            ' faulty form still loads.
            Try
                GenerateFormList()
            Catch ex As Exception
            End Try

            Try
                UpdateSelector()
            Catch ex As Exception
            End Try

            ' The trace is shown only after messages are enabled again, and reports what was
            ' logged during the load.
            App.ShowErrorMessage = True

            App.ShowTrace(ResMan.GetString("ERR_LOAD_THEMATIC"))

        Catch ex As Engine.API.AppException
            Throw ex
        Catch ex As Exception
            Throw New Engine.API.AppException(ex)
        Finally
            App.ShowErrorMessage = True
            ' Gives keyboard focus back to the ArcMap window whose handle was stored at Startup.
            SetFocus(CType(App.ParentHwnd, IntPtr))
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the selector from the focus map. Each feature layer and standalone table whose name
    ''' has forms in m_pForms becomes a node under the edition root when its workspace is being
    ''' edited, otherwise under the consultation root. The previously selected node is restored when
    ''' a new node wraps the same dataset object.
    ''' </summary>
    Public Sub UpdateSelector()
        Dim pFormTreeNode As FormTreeNode
        Dim pSelectedDataset As IDataset = Nothing
        Dim pSelectedNode As FormTreeNode

        ' The old selection is kept only as its dataset reference and node, and the combo value is
        ' cleared so it does not hold a node from the tree about to be emptied.
        If TypeOf m_pCmbContext.Value Is FormTreeNode Then
            pSelectedNode = CType(m_pCmbContext.Value, FormTreeNode)
            pSelectedDataset = pSelectedNode.Dataset
            m_pCmbContext.Value = Nothing
        End If

        Dim pMxDoc As IMxDocument
        With CType(m_pCmbContext.TreeView, Engine.Control.TreeView.TreeView)
            ' UnbindData with no rows empties the tree before the roots are added again.
            .UnbindData(Nothing, Engine.Binding.transactionAction.None)

            m_pConsultationNode = New Engine.Control.TreeView.TreeNode
            m_pConsultationNode.Text = ResMan.GetString("IDS_TLB_SELECTOR_CONSULTATION_NODE")
            .AddNode(Nothing, m_pConsultationNode, -1)

            m_pEditionNode = New Engine.Control.TreeView.TreeNode
            m_pEditionNode.Text = ResMan.GetString("IDS_TLB_SELECTOR_EDITION_NODE")
            .AddNode(Nothing, m_pEditionNode, -1)
            ' With no forms the tree keeps only the two empty roots and nothing stays selected;
            ' ExpandAll is skipped on this path.
            If m_pForms Is Nothing Then Exit Sub
            If m_pForms.Count = 0 Then Exit Sub

            pMxDoc = ArcMAP.Document

            Try

                ' Layers with the True argument walks into group layers, so nested layers get
                ' nodes too.
                If pMxDoc.FocusMap.LayerCount > 0 Then
                    Dim pUid As IUID = New UID
                    pUid.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}"
                    Dim pLayers As IEnumLayer = pMxDoc.FocusMap.Layers(pUid, True)
                    Dim pDSet As IDataset


                    pLayers.Reset()
                    Dim pLayer As IFeatureLayer = pLayers.Next
                    While Not pLayer Is Nothing
                        pDSet = pLayer.FeatureClass
                        Dim pFClass As IFeatureClass = pLayer.FeatureClass
                        ' Ajout du dataset et de la layer
                        If Not pDSet Is Nothing Then
                            ' For a route event layer the form lookup uses the name of the
                            ' underlying event table, not the feature class name.
                            If TypeOf pFClass Is IRouteEventSource Then
                                Dim pREventSource As IRouteEventSource = CType(pFClass, IRouteEventSource)
                                Dim pREventSet As IDataset = CType(pREventSource.EventTable, IDataset)
                                pFormTreeNode = AddFormInSelect(pREventSet.Name, pLayer, pFClass)
                            Else
                                pFormTreeNode = AddFormInSelect(pDSet.Name, pLayer, pFClass)
                            End If

                            ' Matching is by object reference, so the old selection is restored
                            ' only when the map returns the same dataset instance.
                            If Not pFormTreeNode Is Nothing AndAlso ReferenceEquals(pFormTreeNode.Dataset, pSelectedDataset) Then
                                m_pCmbContext.Value = pFormTreeNode
                            End If
                            ' Forms bound to a LayerTable are pointed at this layer's dataset;
                            ' when several layers share a name the last one processed wins.
                            If Not pFormTreeNode Is Nothing AndAlso TypeOf pFormTreeNode.Form.ManagedTable Is Engine.ESRI.Data.LayerTable Then
                                CType(pFormTreeNode.Form.ManagedTable, Engine.ESRI.Data.LayerTable).SetLayerTable(pFormTreeNode.Dataset)
                            End If
                        End If
                        pLayer = pLayers.Next
                    End While
                End If

                Dim pStandaloneTables As IStandaloneTableCollection
                Dim pStandaloneTable As IStandaloneTable

                ' Standalone tables are added after all layers, with no feature class, so a table
                ' node sorts after the layer nodes of the same root.
                pStandaloneTables = pMxDoc.FocusMap
                For i As Integer = 0 To pStandaloneTables.StandaloneTableCount - 1
                    pStandaloneTable = pStandaloneTables.StandaloneTable(i)
                    pFormTreeNode = AddFormInSelect(pStandaloneTable.Name, pStandaloneTable, Nothing)
                    If Not pFormTreeNode Is Nothing AndAlso ReferenceEquals(pFormTreeNode.Dataset, pSelectedDataset) Then
                        m_pCmbContext.Value = pFormTreeNode
                    End If
                    If Not pFormTreeNode Is Nothing AndAlso TypeOf pFormTreeNode.Form.ManagedTable Is Engine.ESRI.Data.LayerTable Then
                        CType(pFormTreeNode.Form.ManagedTable, Engine.ESRI.Data.LayerTable).SetLayerTable(pFormTreeNode.Dataset)
                    End If
                Next

                ' pSelectedNode is Nothing when nothing was selected before, and SelectByNode then
                ' picks the first node and applies it; otherwise the node with the same name is
                ' selected.
                SelectByNode(pSelectedNode)

            Finally
                ' Releases the runtime wrapper obtained from ArcMAP.Document for this call.
                If Not pMxDoc Is Nothing Then
                    If Marshal.IsComObject(pMxDoc) Then Marshal.ReleaseComObject(pMxDoc)
                End If

            End Try

            ' Expanding both roots makes every available form visible when the drop-down opens.
            .ExpandAll()

        End With
    End Sub
    ''' <summary>
    ''' Regroups all form classes by their managed table's source name so AddFormInSelect can look
    ''' up the forms of a layer in one step.
    ''' </summary>
    Public Sub GenerateFormList()
        m_pForms = New Hashtable
        Dim pForms As ArrayList
        Dim pFormClass As Engine.Mask.IFormClass
        Dim entry As DictionaryEntry
        Dim ctr As IDictionaryEnumerator
        Try
            ' Any error, including Forms being Nothing, is swallowed and leaves m_pForms with
            ' whatever was grouped so far, possibly empty.
            ctr = Forms.GetEnumerator
            While ctr.MoveNext
                entry = CType(ctr.Current, DictionaryEntry)
                pForms = CType(entry.Value, ArrayList)
                For Each pFormClass In pForms
                    ' A form needs a managed table and visible_in_selector not set to False; when
                    ' the attribute is missing the default True includes the form.
                    If Not pFormClass.ManagedTable Is Nothing And pFormClass.Attribute("visible_in_selector", True) = True Then
                        ' Keys are upper-cased on both sides, so forms on arbre and ARBRE land in
                        ' one ARBRE list of two entries.
                        Dim pCollection As ArrayList = CType(m_pForms(UCase(pFormClass.ManagedTable.SourceName)), ArrayList)
                        If pCollection Is Nothing Then
                            pCollection = New ArrayList
                            m_pForms.Add(UCase(pFormClass.ManagedTable.SourceName), pCollection)
                        End If
                        pCollection.Add(pFormClass)
                    End If
                Next
            End While
        Catch
        End Try

    End Sub
    ''' <summary>
    ''' Looks under the edition root first, then the consultation root, matching the node text
    ''' against the layer name; the first match wins.
    ''' </summary>
    Public Function GetNodeByLayer(ByVal pLayer As IFeatureLayer) As FormTreeNode
        With CType(m_pCmbContext.TreeView, Engine.Control.TreeView.TreeView)

            Dim oNode As FormTreeNode = Nothing
            For Each oNode In m_pEditionNode.Nodes
                If oNode.Text = pLayer.Name Then
                    GetNodeByLayer = oNode
                    Exit Function
                End If
            Next

            For Each oNode In m_pConsultationNode.Nodes
                If oNode.Text = pLayer.Name Then
                    GetNodeByLayer = oNode
                    Exit Function
                End If
            Next

            Return Nothing

        End With
    End Function
    ''' <summary>
    ''' Only nodes under the edition root are candidates, since the editor's current layer must
    ''' belong to an edited workspace. Any exception is swallowed and the function returns False.
    ''' </summary>
    Public Function SelectByEditLayer(ByVal pLayer As IFeatureLayer) As Boolean
        Try
            With CType(m_pCmbContext.TreeView, Engine.Control.TreeView.TreeView)

                Dim oNode As FormTreeNode = Nothing
                For Each oNode In m_pEditionNode.Nodes
                    If oNode.Text = pLayer.Name Then
                        .SelectedNode = oNode
                        m_pCmbContext.Value = oNode
                        SelectByEditLayer = True
                        Exit Function
                    End If
                Next

                SelectByEditLayer = False

            End With
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Search order: by name under consultation, then under edition; with no match, or with Nothing
    ''' passed, the first consultation node, then the first edition node. Only the fallback and
    ''' Nothing paths call AfterSelectNode directly. Returns False when both roots are empty.
    ''' </summary>
    Public Function SelectByNode(ByVal node As FormTreeNode) As Boolean
        Try
            With CType(m_pCmbContext.TreeView, Engine.Control.TreeView.TreeView)

                Dim oNode As FormTreeNode = Nothing
                For Each oNode In m_pConsultationNode.Nodes
                    ' With Nothing the first consultation child is selected and applied at once.
                    If node Is Nothing Then
                        .SelectedNode = oNode
                        AfterSelectNode(oNode)
                        m_pCmbContext.Value = oNode
                        SelectByNode = True
                        Exit Function
                    Else
                        ' Nodes are matched by Name because the argument belongs to the tree that
                        ' UpdateSelector has just rebuilt.
                        If node.Name = oNode.Name Then
                            .SelectedNode = oNode
                            m_pCmbContext.Value = oNode
                            SelectByNode = True
                            Exit Function
                        End If
                    End If
                Next

                For Each oNode In m_pEditionNode.Nodes
                    If node Is Nothing Then
                        .SelectedNode = oNode
                        AfterSelectNode(oNode)
                        m_pCmbContext.Value = oNode
                        SelectByNode = True
                        Exit Function
                    Else
                        If node.Name = oNode.Name Then
                            ' Clearing the selection first makes the assignment a change even when
                            ' the same node is already selected.
                            .SelectedNode = Nothing
                            .SelectedNode = oNode
                            m_pCmbContext.Value = oNode
                            SelectByNode = True
                            Exit Function
                        End If
                    End If
                Next

                ' The loop body exits on its first pass, so it only picks the first child when one
                ' exists.
                For Each oNode In m_pConsultationNode.Nodes
                    .SelectedNode = oNode
                    AfterSelectNode(oNode)
                    m_pCmbContext.Value = oNode
                    SelectByNode = True
                    Exit Function
                Next

                For Each oNode In m_pEditionNode.Nodes
                    .SelectedNode = oNode
                    AfterSelectNode(oNode)
                    m_pCmbContext.Value = oNode
                    SelectByNode = True
                    Exit Function
                Next

                SelectByNode = False

            End With
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Returns the thematic folder under the workspace root with a trailing separator: D:\WS and T1
    ''' give D:\WS\T1\, as does D:\WS\. Nothing gives an empty string, as does an empty workspace
    ''' path or any exception.
    ''' </summary>
    Public ReadOnly Property GetThematicPath(ByVal sThematic As String) As String
        Get
            Try
                If IsNothing(sThematic) Then Return ""

                Dim sWorkspacePath As String = App.GetTopoFormsWorkspacePath()
                If sWorkspacePath = String.Empty Then Return String.Empty
                ' The separator check lets this work whether or not the configured path ends with
                ' a backslash.
                If sWorkspacePath.EndsWith("\") Then
                    Return sWorkspacePath + sThematic + "\"
                Else
                    Return sWorkspacePath + "\" + sThematic + "\"
                End If
            Catch
                Return String.Empty
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Exposes the form-class container as a Hashtable; the conversion happens on return, and the
    ''' value is Nothing before a thematic loads.
    ''' </summary>
    Public ReadOnly Property Forms() As Hashtable
        Get
            Return m_pFormClasses
        End Get
    End Property
    ''' <summary>
    ''' Reads the application_name attribute of the form-class container; it fails if no thematic is
    ''' loaded.
    ''' </summary>
    Public ReadOnly Property ApplicationName() As String
        Get
            Return CStr(m_pFormClasses.Attribute("application_name", Nothing))
        End Get
    End Property
    ''' <summary>
    ''' The command item is looked up by UID on each access, so callers checking for Nothing and
    ''' then calling a method repeat the lookup. A missing command, a failed cast or any other error
    ''' returns Nothing.
    ''' </summary>
    Public ReadOnly Property Acteur() As Acteur
        Get
            Try
                Dim id As ICommandBars = ArcMAP.Document.CommandBars
                Dim pCommandItem As ICommandItem
                Dim pUid As ESRI.ArcGIS.esriSystem.UID
                pUid = New ESRI.ArcGIS.esriSystem.UID()
                pUid.Value = "{2247372a-c7ab-48d7-bf15-df217f27c45e}"
                ' Find returns Nothing when no command has this UID, and the following Command
                ' access then throws into the Catch.
                pCommandItem = id.Find(pUid, False, False)
                Acteur = CType(pCommandItem.Command, Acteur)
            Catch
                Acteur = Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Same lookup pattern as Acteur, with a different command UID.
    ''' </summary>
    Public ReadOnly Property Gestionnaire() As Gestionnaire
        Get
            Try
                Dim id As ICommandBars = ArcMAP.Document.CommandBars
                Dim pCommandItem As ICommandItem
                Dim pUid As ESRI.ArcGIS.esriSystem.UID
                pUid = New ESRI.ArcGIS.esriSystem.UID()
                pUid.Value = "{4b0ae0d4-9928-4812-b263-1a69f1344b24}"
                pCommandItem = id.Find(pUid, False, False)
                Gestionnaire = CType(pCommandItem.Command, Gestionnaire)
            Catch
                Gestionnaire = Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Same lookup pattern as Acteur, with a different command UID.
    ''' </summary>
    Public ReadOnly Property Intervention() As Intervention
        Get
            Try
                Dim id As ICommandBars = ArcMAP.Document.CommandBars
                Dim pCommandItem As ICommandItem
                Dim pUid As ESRI.ArcGIS.esriSystem.UID
                pUid = New ESRI.ArcGIS.esriSystem.UID()
                pUid.Value = "{9a12626f-39e0-4254-99fb-68af9d624f47}"
                pCommandItem = id.Find(pUid, False, False)
                Intervention = CType(pCommandItem.Command, Intervention)
            Catch
                Intervention = Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' The getter returns the dataset of the selected FormTreeNode, or Nothing when a root or
    ''' nothing is selected.
    ''' </summary>
    Public Property SelectedDataset() As IDataset
        Get
            If TypeOf m_pCmbContext.Value Is FormTreeNode Then
                Dim node As FormTreeNode = CType(m_pCmbContext.Value, FormTreeNode)
                Return node.Dataset
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As IDataset)
            ' Nodes are matched by text against the dataset name, consultation first; with no
            ' match the selection is left unchanged. Passing Nothing throws.
            With CType(m_pCmbContext.TreeView, Engine.Control.TreeView.TreeView)

                Dim oNode As FormTreeNode = Nothing
                For Each oNode In m_pConsultationNode.Nodes
                    If oNode.Text = Value.Name Then
                        .SelectedNode = oNode
                        m_pCmbContext.Value = oNode
                        Exit Property
                    End If
                Next

                For Each oNode In m_pEditionNode.Nodes
                    If oNode.Text = Value.Name Then
                        .SelectedNode = oNode
                        m_pCmbContext.Value = oNode
                        Exit Property
                    End If
                Next

            End With
        End Set
    End Property

    ''' <summary>
    ''' Returns the form class of the selected node; root nodes carry no form, so selecting one
    ''' gives Nothing.
    ''' </summary>
    Public ReadOnly Property SelectedForm() As Engine.Mask.IFormClass
        Get
            If TypeOf m_pCmbContext.Value Is FormTreeNode Then
                Dim node As FormTreeNode = CType(m_pCmbContext.Value, FormTreeNode)
                Return node.Form
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property ConsultationNode() As Engine.Control.TreeView.TreeNode
        Get
            Return m_pConsultationNode
        End Get
    End Property
    Public ReadOnly Property EditionNode() As Engine.Control.TreeView.TreeNode
        Get
            Return m_pEditionNode
        End Get
    End Property
    ''' <summary>
    ''' Searches every group; only concrete FormClass instances are compared, by their engine
    ''' identifier. With duplicates the result depends on Hashtable enumeration order, which is not
    ''' insertion order.
    ''' </summary>
    Public ReadOnly Property FormByGuid(ByVal sGuid As String) As Engine.Mask.IFormClass
        Get
            Dim pFormClass As Engine.Mask.IFormClass
            Dim pForms As ArrayList
            Dim entry As DictionaryEntry
            Dim ctr As IDictionaryEnumerator = Forms.GetEnumerator

            While ctr.MoveNext
                entry = CType(ctr.Current, DictionaryEntry)
                pForms = CType(entry.Value, ArrayList)
                For Each pFormClass In pForms
                    ' Forms implementing IFormClass by another type are skipped even when their
                    ' identifier matches.
                    If TypeOf pFormClass Is Engine.Mask.FormClass AndAlso CType(pFormClass, Engine.IObject).Identifier = sGuid Then
                        Return pFormClass
                    End If
                Next
            End While
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Same search as FormByGuid, comparing the form name exactly, including case.
    ''' </summary>
    Public ReadOnly Property FormByName(ByVal sName As String) As Engine.Mask.IFormClass
        Get
            Dim pFormClass As Engine.Mask.IFormClass
            Dim pForms As ArrayList
            Dim entry As DictionaryEntry
            Dim ctr As IDictionaryEnumerator = Forms.GetEnumerator

            While ctr.MoveNext
                entry = CType(ctr.Current, DictionaryEntry)
                pForms = CType(entry.Value, ArrayList)
                For Each pFormClass In pForms
                    If TypeOf pFormClass Is Engine.Mask.FormClass AndAlso pFormClass.FormName = sName Then
                        Return pFormClass
                    End If
                Next
            End While
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' A node matches when its managed table is named tableName or tableName_Features, so UG
    ''' matches a table named UG or UG_Features.
    ''' </summary>
    Public ReadOnly Property FormByTableName(ByVal tableName As String, ByVal inEdition As Boolean) As Engine.Mask.IFormClass
        Get
            With CType(m_pCmbContext.TreeView, Engine.Control.TreeView.TreeView)

                Dim oNode As FormTreeNode = Nothing
                For Each oNode In m_pEditionNode.Nodes
                    ' The edition root is always searched first, so an edited layer takes
                    ' precedence over a consultation layer of the same table.
                    If oNode.Form.ManagedTable.Name = tableName Or oNode.Form.ManagedTable.Name = tableName & "_Features" Then
                        Return oNode.Form
                    End If
                Next

                ' inEdition limits the search to edited layers; when nothing matches the property
                ' returns Nothing.
                If inEdition Then Return Nothing

                For Each oNode In m_pConsultationNode.Nodes
                    If oNode.Form.ManagedTable.Name = tableName Or oNode.Form.ManagedTable.Name = tableName & "_Features" Then
                        Return oNode.Form
                    End If
                Next

            End With
        End Get
    End Property
    ''' <summary>
    ''' Same matching as FormByTableName but returns the node text, which is the layer or table name
    ''' shown in the map.
    ''' </summary>
    Public ReadOnly Property LayerByTableName(ByVal tableName As String, ByVal inEdition As Boolean) As String
        Get
            With CType(m_pCmbContext.TreeView, Engine.Control.TreeView.TreeView)

                Dim oNode As FormTreeNode = Nothing
                For Each oNode In m_pEditionNode.Nodes
                    If oNode.Form.ManagedTable.Name = tableName Or oNode.Form.ManagedTable.Name = tableName & "_Features" Then
                        Return oNode.Text
                    End If
                Next

                ' With inEdition set a miss returns an empty string; without it a miss returns
                ' Nothing, since the getter ends without an explicit value.
                If inEdition Then Return String.Empty

                For Each oNode In m_pConsultationNode.Nodes
                    If oNode.Form.ManagedTable.Name = tableName Or oNode.Form.ManagedTable.Name = tableName & "_Features" Then
                        Return oNode.Text
                    End If
                Next

            End With
        End Get
    End Property
#Region "Methods Création de tag"
    ''' <summary>
    ''' A missing preferences element leaves m_preferences unchanged; the created instance receives
    ''' the extension as parent and its element to read.
    ''' </summary>
    Private Sub CreatePreferences(ByVal pXMLElement As XmlElement)
        If pXMLElement Is Nothing Then Exit Sub
        Dim pXmlReader As New Engine.API.XML(pXMLElement)
        m_preferences = CType(pXmlReader.CreateInstance("assembly_name", "class_name", Nothing), Preferences)
        If Not m_preferences Is Nothing Then
            m_preferences.Create(Me, pXMLElement)
        End If
    End Sub

    ''' <summary>
    ''' The workspace class is named by the element's assembly_name and class_name attributes; any
    ''' failure is rewrapped with a workspace-creation message that includes the original text.
    ''' </summary>
    Private Sub CreateWorkspace(ByVal xmlElement As XmlElement)
        If xmlElement Is Nothing Then Exit Sub
        Try
            Dim xmlReaderWorkspace As New Engine.API.XML(xmlElement)
            Dim pIObject As Engine.IObject
            m_pWorkspace = CType(xmlReaderWorkspace.CreateInstance("assembly_name", "class_name", Nothing), Engine.Data.IWorkspace)
            If Not m_pWorkspace Is Nothing Then
                pIObject = CType(m_pWorkspace, Engine.IObject)
                pIObject.Create(Me, xmlElement)
            End If
        Catch ex As Exception
            ' %0 is replaced by the stage label and %1 by the original message, and the original
            ' exception is kept as the inner one.
            Throw New Exception(ResMan.GetString("ERR_UNEXPECTED_ERROR_").Replace("%0", ResMan.GetString("ERR_UE_WORKSPACE_CREATION")).Replace("%1", ex.Message), ex)
        End Try
    End Sub


    ''' <summary>
    ''' Creates the form-class container, then copies its settings into engine-wide fields; later
    ''' code such as AfterSelectNode and the create handler reads those fields.
    ''' </summary>
    Private Sub CreateFormClasses(ByVal xmlElement As XmlElement)
        If xmlElement Is Nothing Then Exit Sub
        Try
            Dim xmlReaderFormClass As New Engine.API.XML(xmlElement)
            Dim pIObject As Engine.IObject
            m_pFormClasses = CType(xmlReaderFormClass.CreateInstance("assembly_name", "class_name", Nothing), Engine.Binding.IDataReceiver)
            If Not m_pFormClasses Is Nothing Then
                pIObject = CType(m_pFormClasses, Engine.IObject)
                pIObject.Create(Me, xmlElement)
            End If

            ' If an attribute yields Nothing, CBool gives False, CInt gives 0 and Color.FromName
            ' gives an unnamed-colour value, so missing settings fall back to those values.
            Engine.App.BackDisabledColor = Color.FromName(CStr(m_pFormClasses.Attribute("back_disabled_color", Nothing)))
            Engine.App.BackEnabledColor = Color.FromName(CStr(m_pFormClasses.Attribute("back_enabled_color", Nothing)))
            Engine.App.ForeDisabledColor = Color.FromName(CStr(m_pFormClasses.Attribute("fore_disabled_color", Nothing)))
            Engine.App.SelectableLayer = CBool(m_pFormClasses.Attribute("selectable_layer", Nothing))
            Engine.App.AlwaysValidateOnUpdate = CBool(m_pFormClasses.Attribute("always_validate_on_update", Nothing))
            Engine.App.ValidateOnNodeChange = CBool(m_pFormClasses.Attribute("validate_on_node_change", Nothing))
            Engine.App.FlashInterval = CInt(m_pFormClasses.Attribute("flash_interval", Nothing))
            Engine.App.FlashRepeat = CInt(m_pFormClasses.Attribute("flash_repeat", Nothing))
            Engine.App.DocumentPath = CStr(m_pFormClasses.Attribute("document_path", Nothing))
            Engine.App.BufferFactor = CInt(m_pFormClasses.Attribute("buffer_factor", Nothing))
            Engine.App.MinimumZoomScale = CInt(m_pFormClasses.Attribute("minimum_zoom_scale", Nothing))
            Engine.App.EditMode = CBool(m_pFormClasses.Attribute("edit_mode", Nothing))
            Engine.App.OpenFormOnCreate = CBool(m_pFormClasses.Attribute("open_form_on_create", Nothing))
        Catch ex As Exception
            Throw New Exception(ResMan.GetString("ERR_UNEXPECTED_ERROR_").Replace("%0", ResMan.GetString("ERR_UE_FORMS_CREATION")).Replace("%1", ex.Message), ex)
        End Try
    End Sub
#End Region

#End Region

#Region "Handlers Private Extension"


    ''' <summary>
    ''' Reconciles unique columns between a new geodatabase row and the engine row loaded from it,
    ''' and returns the engine row, or Nothing when loading fails. The geodatabase row is updated in
    ''' place; no Store is called here.
    ''' </summary>
    Private Function UpdateUniqueNumbers(ByVal layerTable As Engine.ESRI.Data.LayerTable, ByVal pOID As ESRI.ArcGIS.Geodatabase.IObject) As Engine.Data.IRow
        Try
            Dim pRow As Engine.ESRI.Data.Row
            Dim pColumn As Engine.Data.IColumn
            Dim pDataRow As ESRI.ArcGIS.Geodatabase.IRow = pOID
            Dim bIsEmpty As Boolean = False

            ' bIsEmpty is True as soon as one unique column of the new row holds DBNull, and that
            ' choice selects the branch below.
            For Each pColumn In layerTable.Columns
                If pColumn.IsUnique AndAlso TypeOf pDataRow.Value(pDataRow.Fields.FindField(pColumn.ColumnName)) Is DBNull Then
                    bIsEmpty = True
                    Exit For
                End If
            Next

            ' The engine row is built from the new row; the Boolean arguments are passed as the
            ' engine expects for a creation.
            pRow = layerTable.LoadData(pDataRow, False, True)

            If pRow Is Nothing Then
                Return Nothing
            End If

            Dim nPosition As Integer

            '****** ajout extension pour controlé si la creation venait d'un import
            '****** on garde le numero de code unique
            If bIsEmpty Then

                ' Some unique value is missing: unique columns are copied from the engine row, as
                ' are columns with a default value. Other columns are copied only where the new
                ' row is null and the engine row is not. Columns without a matching field, where
                ' FindField gives -1, are skipped.
                For Each pColumn In layerTable.Columns
                    nPosition = pDataRow.Table.Fields.FindField(pColumn.ColumnName)

                    If nPosition <> -1 Then
                        If pColumn.IsUnique = True Then
                            pDataRow.Value(nPosition) = pRow.Item(pColumn.ColumnName)
                        Else
                            ' So a column with a default always takes the engine value, and a
                            ' column without one keeps whatever the new row already had.
                            If Not TypeOf (pColumn.DefaultValue) Is DBNull Then
                                pDataRow.Value(nPosition) = pRow.Item(pColumn.ColumnName)
                            ElseIf TypeOf pDataRow.Value(nPosition) Is DBNull And Not TypeOf (pRow.Item(pColumn.ColumnName)) Is DBNull Then
                                pDataRow.Value(nPosition) = pRow.Item(pColumn.ColumnName)
                            End If
                        End If
                    End If
                Next
            Else
                ' Every unique value is present: each unique column is regenerated. It is cleared,
                ' GenerateValue is called and the value is written back to the new row.
                For Each pColumn In layerTable.Columns
                    If pColumn.IsUnique Then
                        Dim BackUp As Object = pRow.Item(pColumn.ColumnName)
                        pRow.Item(pColumn.ColumnName) = DBNull.Value
                        pColumn.GenerateValue(pRow)
                        ' If generation leaves the column empty the previous value is put back, so
                        ' the row never loses a value it had.
                        If TypeOf pRow.Item(pColumn.ColumnName) Is DBNull Then pRow.Item(pColumn.ColumnName) = BackUp

                        nPosition = pDataRow.Table.Fields.FindField(pColumn.ColumnName)
                        pDataRow.Value(nPosition) = pRow.Item(pColumn.ColumnName)
                    End If
                Next
            End If

            'set unique number in form
            UpdateUniqueNumbers = pRow
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Makes a node the current context: publishes its dataset and zoom factor to the engine, drops
    ''' the events tool if it is active and closes the drop-down. Then it updates editor target and
    ''' selectability across feature layers.
    ''' </summary>
    Private Sub AfterSelectNode(ByVal node As FormTreeNode)
        Dim pEditLayers As IEditLayers

        m_pCmbContext.Value = node


        Dim pSelectedNode As FormTreeNode = CType(m_pCmbContext.Value, FormTreeNode)

        ' zoom_factor defaults to an empty string when the form does not set it.
        Engine.ESRI.Data.modGlobal.SelectedDataset = pSelectedNode.Dataset
        Engine.ESRI.Data.modGlobal.SelectedZoomFactor = CStr(pSelectedNode.Form.Attribute("zoom_factor", ""))
        Engine.ESRI.Mask.modGlobal.SelectedDataset = pSelectedNode.Dataset

        Dim cmd As ICommandItem = Nothing
        Try
            ' The command name is built from a resource string and the engine version; a failed
            ' lookup leaves cmd as Nothing and the tool check is skipped.
            cmd = ArcMAP.Document.CommandBars.Find(ResMan.GetString("IDS_TLB_EVENTS_CMD_NAME") + "_" + App.GetTopoFormsVersion, False, False)
        Catch
        End Try
        If Not ArcMAP.CurrentTool Is Nothing AndAlso Not cmd Is Nothing AndAlso cmd.Name = ArcMAP.CurrentTool.Name Then
            ArcMAP.CurrentTool = Nothing
        End If

        ' Closes the drop-down after a pick, since selection can happen from a click inside it.
        If Not m_pCmbContext.TreeView Is Nothing Then
            If m_pCmbContext.TreeView.Visible Then m_pCmbContext.ToggleTreeView()
        End If

        pEditLayers = CType(m_pEditorEvents, IEditLayers)
        Dim pMxDoc As IMxDocument = ArcMAP.Document

        'TopoFormsAnalys
        Try
            If pMxDoc.FocusMap.LayerCount > 0 Then
                Dim pUid As IUID
                pUid = New UID
                pUid.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}"

                Dim pLayers As IEnumLayer = pMxDoc.FocusMap.Layers(pUid, True)

                pLayers.Reset()
                Dim pLayer As IFeatureLayer = pLayers.Next

                ' Layers are matched by name. A layer under the edition root becomes the editor's
                ' current target layer. With App.SelectableLayer False the loop stops at the first
                ' match and leaves other layers untouched; with True every other layer is made
                ' non-selectable.
                While Not pLayer Is Nothing
                    If pLayer.Name = node.Text Then
                        If (node.Parent.Text = ResMan.GetString("IDS_TLB_SELECTOR_EDITION_NODE")) And (Not pEditLayers Is Nothing) Then
                            pEditLayers.SetCurrentLayer(pLayer, 0)
                        End If
                        pLayer.Selectable = True
                        If App.SelectableLayer = False Then Exit While
                    Else
                        If App.SelectableLayer = True Then
                            pLayer.Selectable = False
                        End If
                    End If
                    pLayer = pLayers.Next
                End While
            End If

            ' Refreshes the table of contents so the selectable flags just changed are shown.
            pMxDoc.UpdateContents()
        Finally
            If Not pMxDoc Is Nothing Then
                If Marshal.IsComObject(pMxDoc) Then Marshal.ReleaseComObject(pMxDoc)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Creates the selector node for one layer or table when forms exist for its upper-cased name,
    ''' under the edition root when the dataset's workspace is being edited. Returns Nothing for a
    ''' Nothing dataset, a name without forms, a duplicate route-event node or any error.
    ''' </summary>
    Private Function AddFormInSelect(ByVal name As String, ByVal dataset As IDataset, ByVal featureClass As Esri.ArcGIS.Geodatabase.IFeatureClass) As FormTreeNode
        If dataset Is Nothing Then Return Nothing

        Dim pFormTreeNode As FormTreeNode = Nothing


        Try
            ' The key is upper-cased as in GenerateFormList, so the lookup ignores case.
            Dim oForms As ArrayList = CType(m_pForms(UCase(name)), ArrayList)

            'TopoFormsAnalys Ajout de lien avec les form du cette layer (ex : UG)
            If Not oForms Is Nothing Then
                Dim pNode As Engine.Control.TreeView.TreeNode
                Dim bContains As Boolean

                Dim oParentNode As Engine.Control.TreeView.TreeNode = Nothing
                With CType(m_pCmbContext.TreeView, Engine.Control.TreeView.TreeView)
                    Dim oWorkspaceEdit As IWorkspaceEdit = dataset.Workspace
                    ' The parent root depends on the edit session at the time of the rebuild,
                    ' which is why the editor start and stop handlers call UpdateSelector.
                    If oWorkspaceEdit.IsBeingEdited Then
                        oParentNode = m_pEditionNode
                    Else
                        oParentNode = m_pConsultationNode
                    End If

                    bContains = False
                    ' Only existing route event nodes are compared, by event table name; plain
                    ' layers with the same name each get their own node.
                    For Each pNode In CType(oParentNode, TreeNode).Nodes
                        pFormTreeNode = CType(pNode, FormTreeNode)
                        If TypeOf pFormTreeNode.featureClass Is IRouteEventSource Then
                            Dim pREventSource As IRouteEventSource = CType(pFormTreeNode.featureClass, IRouteEventSource)
                            Dim pREventSet As IDataset = CType(pREventSource.EventTable, IDataset)
                            If pREventSet.Name = name Then
                                bContains = True
                                Exit For
                            End If
                        End If
                    Next
                    ' The variable is reset so a skipped duplicate returns Nothing and the caller
                    ' does not reselect the existing node.
                    pFormTreeNode = Nothing
                    If bContains = False Then
                        pFormTreeNode = New FormTreeNode(oForms, dataset, featureClass)
                        .AddNode(oParentNode, pFormTreeNode, -1)
                    End If
                End With
            End If

            Return pFormTreeNode
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Binds a single row to the selected form when that form edits a LayerTable and is not yet
    ''' shown. The wait cursor is restored in the Finally block on every path.
    ''' </summary>
    Private Sub OpenForm(ByVal pRow As Engine.Data.IRow, ByVal layerTable As Engine.ESRI.Data.LayerTable)
        Try

            Dim sMsg As String = ResMan.GetString("IDS_TLB_IDENTIFYEXTENDED_TOOLGESTION_MESSAGE")

            Cursor.Current = Cursors.WaitCursor

            ' Forms that do not edit a LayerTable are left untouched and nothing is shown.
            If TypeOf SelectedForm.ManagedTable Is Topoforms.Engine.ESRI.Data.LayerTable Then


                ArcMAP.StatusBar.Message(0) = sMsg
                ArcMAP.StatusBar.ProgressAnimation.Show()


                Dim rows() As Engine.Data.IRow = {pRow}
                If rows.Length > 0 Then
                    Dim pForm As Engine.Mask.IFormClass = SelectedForm


                    ' A form that is already open keeps its current row.
                    If Not CType(pForm, Form).Visible Then
                        ArcMAP.CurrentTool = Nothing
                        m_pActiveEvents = CType(CType(ArcMAP.Document, IMxDocument).FocusMap, IActiveViewEvents_Event)


                        Engine.App.ParentForm = Nothing

                        ' The first table of the default dataset of the global extension's
                        ' workspace decides the open mode; for a local database workspace the form
                        ' opens modally during BindData and the flag is reset after.
                        Dim pDataset As IDataset = CType(modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables(0), Topoforms.Engine.ESRI.Data.ITable).ESRITable
                        Dim pWorkspace As IWorkspace = pDataset.Workspace

                        If pWorkspace.Type = esriWorkspaceType.esriLocalDatabaseWorkspace Then
                            pForm.OpenModal = True
                        End If

                        CType(pForm, Engine.Binding.IDataReceiver).BindData(rows, "")

                        pForm.OpenModal = False


                    End If
                End If

            End If

        Catch ex As Exception

            '*** ajout extension on n'affiche pas cette erreur
            '*** car avec les champs uniq on va créer la nouvelle valeur de conteur
            '*** sur le main. il font automatiquement le nouveau numero
            Throw ex

        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Finishes a new UG feature. It finds the ARBRE features of the current manager lying inside
    ''' its shape, hands each to CreerLienUgArbre, and passes the list to CreerParamDendro. It then
    ''' generates NOM and stores the tree counts on both the feature and the engine row before
    ''' Store.
    ''' </summary>
    Private Sub FinirCreerUG(ByVal pRow As Welvoto.Topoforms.Engine.Data.IRow, ByVal esriRow As ESRI.ArcGIS.Geodatabase.IRow)
        'créer le lien entre unite de gestion d'entretien et les arbres contenus à l'intérieur

        Dim pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim pSpatialFilter As ISpatialFilter = New SpatialFilterClass
        Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter = pSpatialFilter

        Try
            Dim pTableArbre As Engine.ESRI.Data.ITable = CType(modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("ARBRE"), Engine.ESRI.Data.ITable)
            Dim pLayerArbre As ESRI.ArcGIS.Carto.IFeatureLayer
            Dim pFClAr As ESRI.ArcGIS.Geodatabase.IFeatureClass

            pLayerArbre = Engine.ESRI.Data.modGlobal.GetLayer(pTableArbre.SourceName)
            pFClAr = pLayerArbre.FeatureClass
            Dim pIdFldAr As Integer = pLayerArbre.FeatureClass.FindField(pTableArbre.Column("ID_ARBRE").SourceColumnName)

            Dim pTableUG As Engine.ESRI.Data.ITable = CType(modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("UG"), Engine.ESRI.Data.ITable)
            Dim pLayerUG As ESRI.ArcGIS.Carto.IFeatureLayer
            pLayerUG = Engine.ESRI.Data.modGlobal.GetLayer(pTableUG.SourceName)

            Dim pIdFldUg As Integer = pLayerUG.FeatureClass.FindField(pTableUG.Column("ID_UG").SourceColumnName)
            Dim pIdFldR As Integer = pLayerUG.FeatureClass.FindField(pTableUG.Column("ID_ARBRE").SourceColumnName)
            Dim pIdFldN As Integer = pLayerUG.FeatureClass.FindField(pTableUG.Column("NOM").SourceColumnName)
            Dim pIdFldNa As Integer = pLayerUG.FeatureClass.FindField(pTableUG.Column("NB_ARBRE_PRESENT").SourceColumnName)
            Dim pIdFldNc As Integer = pLayerUG.FeatureClass.FindField(pTableUG.Column("NB_CALCULE").SourceColumnName)

            Dim pTableUGA As Engine.ESRI.Data.ITable = CType(modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("UG_ARBRE"), Engine.ESRI.Data.ITable)
            Dim pUGAfClAr As ITable = pTableUGA.ESRITable
            Dim pIdFldUgID As Integer = pUGAfClAr.FindField(pTableUGA.Column("ID_UG").SourceColumnName)
            Dim pIdFldUGR As Integer = pUGAfClAr.FindField(pTableUGA.Column("ID_ARBRE").SourceColumnName)
            Dim pIdFldUGD As Integer = pUGAfClAr.FindField(pTableUGA.Column("DT_DEBUT_ATTACHEMENT").SourceColumnName)
            Dim pIdFldUGC As Integer = pUGAfClAr.FindField(pTableUGA.Column("CREE").SourceColumnName)

            Dim sGestionnaire As String = modGlobalJALTERIA.Extension.Gestionnaire.GetCode

            ' The filter keeps trees of the current manager code with an ID_ARBRE value; single
            ' quotes in the code are doubled, so O'Neil is written 'O''Neil'.
            Dim strTB1 As String = pTableArbre.Column("CODE_GESTIONNAIRE").SourceColumnName & "='" & Replace(sGestionnaire, "'", "''") & "' AND " & pTableArbre.Column("ID_ARBRE").SourceColumnName & " is not null"

            Dim pFeature As IFeature = esriRow
            Dim shape As ESRI.ArcGIS.Geometry.IGeometry = pFeature.Shape

            'Create spatial filter and set its geometry to the envelope.
            With pSpatialFilter
                ' The spatial filter only returns candidates that intersect the UG shape; Within
                ' below narrows them to trees lying inside it.
                .Geometry = shape
                .GeometryField = pFClAr.ShapeFieldName
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                .WhereClause = strTB1
            End With

            Dim i As Integer = 0
            Dim oid, id As Long
            id = CLng(esriRow.Value(pIdFldUg))
            Dim alFeaturesAr As New ArrayList
            pFeatureCursor = pFClAr.Search(pQueryFilter, False)
            Dim pFeatureAr As IFeature = pFeatureCursor.NextFeature
            While Not pFeatureAr Is Nothing
                Dim BSG As ESRI.ArcGIS.Geometry.IGeometry = pFeatureAr.Shape
                Dim pRelOperator As ESRI.ArcGIS.Geometry.IRelationalOperator = BSG

                ' Trees touching the boundary but not inside it are not linked and not counted.
                If pRelOperator.Within(shape) Then
                    alFeaturesAr.Add(pFeatureAr)
                    oid = CLng(pFeatureAr.Value(pIdFldAr))
                    CreerLienUgArbre(pUGAfClAr, pIdFldUgID, pIdFldUGR, pIdFldUGD, pIdFldUGC, id, oid)
                    i = i + 1
                End If

                pFeatureAr = pFeatureCursor.NextFeature
            End While

            ' Runs after all links are made, with the complete list of contained trees.
            CreerParamDendro(pLayerUG.FeatureClass, pTableUG, pFeature, pRow, alFeaturesAr, pTableArbre, pFClAr)

            Dim pColumn As Engine.Data.IColumn
            pColumn = pTableUG.Column("NOM")
            ' NOM is generated on the engine row and then copied to the feature, so both carry the
            ' same name.
            pColumn.GenerateValueOnCreate(pRow)
            pFeature.Value(pIdFldN) = pRow.Item("NOM")

            ' The UG's ID_ARBRE field is filled only for exactly one contained tree, using that
            ' tree's ID; with 0 or 2 or more it is left as is.
            If i = 1 Then
                pFeature.Value(pIdFldR) = oid
            End If

            ' Both counters receive the same value: 3 trees inside give 3 in NB_ARBRE_PRESENT and
            ' NB_CALCULE.
            pFeature.Value(pIdFldNa) = i
            pRow.Item("NB_ARBRE_PRESENT") = i
            pFeature.Value(pIdFldNc) = i
            pRow.Item("NB_CALCULE") = i

            ' Store writes the UG feature once after every field is set.
            pFeature.Store()
        Catch ex As Exception
            Throw ex
        Finally
            ' pQueryFilter and pSpatialFilter refer to the same filter object; the cursor is
            ' released as well, whether or not an error occurred.
            If Not pFeatureCursor Is Nothing Then
                If Marshal.IsComObject(pFeatureCursor) Then Marshal.ReleaseComObject(pFeatureCursor)
            End If
            If Not pQueryFilter Is Nothing Then
                If Marshal.IsComObject(pQueryFilter) Then Marshal.ReleaseComObject(pQueryFilter)
            End If
            If Not pSpatialFilter Is Nothing Then
                If Marshal.IsComObject(pSpatialFilter) Then Marshal.ReleaseComObject(pSpatialFilter)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Before an edit operation ends, flags UG and ARBRE features whose update in this operation
    ''' touched more than one field. CREE is set on both, GEOMETRIE_MODIFIEE on UG as well, and the
    ''' UG cache is emptied.
    ''' </summary>
    Private Sub VerifyEditGeometry()
        Dim pArbreFClass As IFeatureLayer
        Dim nPosition As Integer
        Dim pArbreTable As Engine.ESRI.Data.ITable
        Dim pLayerUG As IFeatureLayer
        Dim pTableUG As Engine.ESRI.Data.ITable

        pArbreTable = CType(modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("ARBRE"), Engine.ESRI.Data.ITable)
        pArbreFClass = Nothing
        If Not pArbreTable Is Nothing Then
            pArbreFClass = Engine.ESRI.Data.modGlobal.GetLayer(pArbreTable.SourceName)
        End If

        pTableUG = CType(modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("UG"), Engine.ESRI.Data.ITable)
        pLayerUG = Nothing
        If Not pTableUG Is Nothing Then
            pLayerUG = Engine.ESRI.Data.modGlobal.GetLayer(pTableUG.SourceName)
        End If

        Dim pEWorkspace2 As IWorkspaceEdit2 = Nothing

        pEWorkspace2 = CType(Editor.EditWorkspace, IWorkspaceEdit2)

        ' Only runs inside an open edit operation; otherwise there are no within-operation changes
        ' to read.
        If pEWorkspace2.IsInEditOperation Then
            Dim pDataChangeEx As IDataChangesEx = Nothing
            Try
                ' A failure to read the changes is treated as no changes.
                pDataChangeEx = pEWorkspace2.EditDataChanges(esriEditDataChangesType.esriEditDataChangesWithinOperation)
            Catch ex As Exception
                pDataChangeEx = Nothing
            End Try
            If Not pDataChangeEx Is Nothing Then
                'ajout extension
                'il faut ajouter le champ "cree" pour les objets modifies en geometries
                Dim pArbreFCls As IFeatureClass = Nothing
                If Not pArbreFClass Is Nothing Then
                    pArbreFCls = pArbreFClass.FeatureClass
                End If
                Dim pUgFCls As IFeatureClass = Nothing
                If Not pLayerUG Is Nothing Then
                    pUgFCls = pLayerUG.FeatureClass
                End If

                'faire loop pour recuperer la liste des oid qui ont ete modifies en geometrie
                Dim pEnumBSTR As IEnumBSTR = pDataChangeEx.ModifiedClasses
                Dim sNomFClass As String = pEnumBSTR.Next
                While Not sNomFClass Is Nothing
                    ' Each modified class is scanned for updated rows; the cursor signals its end
                    ' by setting nID to -1.
                    Dim pDifferenceCursor As IDifferenceCursorEx = pDataChangeEx.ExtractEx(sNomFClass, esriDifferenceType.esriDifferenceTypeUpdateNoChange)
                    Dim nID As Integer = -1
                    Dim ptmpDRow As IRow = Nothing
                    Dim pDRow As IRow = Nothing
                    Dim longarr As ILongArray = Nothing
                    pDifferenceCursor.Next(nID, ptmpDRow, pDRow, longarr)
                    While nID <> -1
                        ' longarr lists the changed field indexes; the test is on their count only
                        ' and does not check which fields they are.
                        If longarr.Count > 1 Then
                            ' Class names are compared exactly with UG and ARBRE, so a qualified
                            ' name such as owner.UG is not matched.
                            If sNomFClass = "UG" And Not pUgFCls Is Nothing Then
                                'ajout extension
                                'il faut maj le champ cree pour les ug modifies
                                Dim pNewUGFeature2 As IFeature = pUgFCls.GetFeature(nID)
                                nPosition = pNewUGFeature2.Fields.FindField("CREE")
                                If nPosition <> -1 Then
                                    pNewUGFeature2.Value(nPosition) = 1
                                End If

                                'TOPOFORMSANALYS champ geometrie modifiee
                                nPosition = pNewUGFeature2.Fields.FindField("GEOMETRIE_MODIFIEE")
                                If nPosition <> -1 Then
                                    pNewUGFeature2.Value(nPosition) = 1
                                End If
                                pNewUGFeature2.Store()
                            ElseIf sNomFClass = "ARBRE" And Not pArbreFCls Is Nothing Then
                                'ajout extension
                                'il faut maj le champ cree pour les arbre modifies
                                Dim pNewArbreFeature2 As IFeature = pArbreFCls.GetFeature(nID)
                                nPosition = pNewArbreFeature2.Fields.FindField("CREE")
                                If nPosition <> -1 Then
                                    pNewArbreFeature2.Value(nPosition) = 1
                                End If
                                pNewArbreFeature2.Store()
                            End If
                        End If
                        pDifferenceCursor.Next(nID, ptmpDRow, pDRow, longarr)
                    End While
                    sNomFClass = pEnumBSTR.Next
                End While

                'ajout pour arbre avec le tableau datachange en mode edition(pour export vers scmac)
                If Not pTableUG Is Nothing Then
                    ' The UG table's cached engine rows are dropped so later reads see the flags
                    ' just stored.
                    pTableUG.ClearRows()
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Called for a changed feature: when its update in the current operation starts with the shape
    ''' field, CREE is set to 1. When no update for it is found and the class has no updated IDs,
    ''' CREE is set too. Errors are ignored.
    ''' </summary>
    Private Sub VerifyEdit(ByVal pDataset As IDataset, ByVal pFeature As ESRI.ArcGIS.Geodatabase.IFeature)
        Dim pFClass As IFeatureClass = pDataset
        Dim pEWorkspace2 As IWorkspaceEdit2

        pEWorkspace2 = CType(m_pEditorEvents, IEditor).EditWorkspace

        If pEWorkspace2.IsInEditOperation Then
            Dim pDataChangeEx As IDataChangesEx = pEWorkspace2.EditDataChanges(esriEditDataChangesType.esriEditDataChangesWithinOperation)
            Dim pTmpDRow, pDRow As IRow
            Dim pFeatIDs As IFIDSet = Nothing
            Try

                Dim hasUpdated As Boolean = False
                ' Updates are read from the open edit operation only, keyed by the dataset name.
                Dim pDifferenceCursor As IDifferenceCursorEx = pDataChangeEx.ExtractEx(pDataset.Name, esriDifferenceType.esriDifferenceTypeUpdateNoChange)
                Dim nID As Integer = -1
                pTmpDRow = Nothing
                pDRow = Nothing
                Dim pLongArray As ILongArray = Nothing
                pDifferenceCursor.Next(nID, pTmpDRow, pDRow, pLongArray)
                While nID <> -1
                    If nID = pFeature.OID Then
                        hasUpdated = True
                        ' Only the first changed field is looked at; if it is not the shape field
                        ' the feature is left as is.
                        If pLongArray.Count > 0 Then
                            ' ShapeFieldName comes from the feature's own class, so this compares
                            ' against that class's geometry column.
                            If pFeature.Fields.Field(pLongArray.Element(0)).Name <> pFClass.ShapeFieldName Then
                                Exit While
                            End If

                            Dim nCreePos As Integer = pFeature.Fields.FindField("CREE")
                            If nCreePos <> -1 Then
                                pFeature.Value(nCreePos) = 1
                            End If
                            'ajout extension
                            'il faut maj le champ cree si la geometrie est modifiee
                            Exit While
                        End If
                    End If
                    pDifferenceCursor.Next(nID, pTmpDRow, pDRow, pLongArray)
                End While

                ' Here CREE is set without checking FindField; when the field is missing the
                ' assignment throws and the empty Catch hides it.
                If Not hasUpdated Then
                    'ajout extension
                    'il faut ajouter le champ "cree"
                    pFeatIDs = pDataChangeEx.ChangedIDs(pDataset.Name, esriDifferenceType.esriDifferenceTypeUpdateNoChange)
                    If Not pFeatIDs Is Nothing AndAlso pFeatIDs.Count() = 0 Then
                        Dim nCreePos As Integer = pFeature.Fields.FindField("CREE")
                        pFeature.Value(nCreePos) = 1
                    End If

                End If
            Catch ex As Exception
            End Try
        End If


    End Sub

#End Region

#Region "Handle selector"
    ''' <summary>
    ''' Root nodes are not FormTreeNode instances, so clicking a root changes nothing.
    ''' </summary>
    Private Sub SelectorNodeSelected(ByVal sender As Object, ByVal e As TreeViewEventArgs)
        If TypeOf e.Node Is FormTreeNode Then
            AfterSelectNode(CType(e.Node, FormTreeNode))
        End If

    End Sub
#End Region

#Region "Handle EditorEvents "

    ''' <summary>
    ''' Every editor and document handler starts with the same state check, so nothing runs while
    ''' the extension is disabled.
    ''' </summary>
    Private Sub m_pEditorEvents_OnChangeFeature(ByVal obj As ESRI.ArcGIS.Geodatabase.IObject) Handles m_pEditorEvents.OnChangeFeature
        '//////////////////////////////////////////////////////
        'Pour conditionner lancement dans extension JALTERIA
        If m_pExtState <> esriExtensionState.esriESEnabled Then Exit Sub
        '//////////////////////////////////////////////////////

        If obj Is Nothing Then Exit Sub

        Try

            ' Only features in a workspace that exposes IWorkspaceEdit2 are checked, since
            ' VerifyEdit reads edit changes through that interface.
            If TypeOf obj Is IFeature And TypeOf Editor.EditWorkspace Is IWorkspaceEdit2 Then
                'traiter seulement les changements dans un workspace editable
                Dim pFeature As IFeature = obj
                Dim pDataset As IDataset = pFeature.Class
                Dim pFClass As IFeatureClass = pFeature.Class

                VerifyEdit(pDataset, pFeature)

            End If

        Catch ex As Exception
            Dim ae As New Engine.API.AppException(ex, "Une erreur s'est produite lors de la vérification du type de modification effectuée.")
            ae.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
        End Try

    End Sub

    ''' <summary>
    ''' CancelEvents is raised around the rebuild so handlers that check it, such as current-layer
    ''' change, create and delete, ignore events the rebuild triggers. Starting an edit session
    ''' moves edited layers under the edition root.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing
        '//////////////////////////////////////////////////////
        'Pour conditionner lancement dans extension JALTERIA
        If m_pExtState <> esriExtensionState.esriESEnabled Then Exit Sub
        '//////////////////////////////////////////////////////

        App.CancelEvents = True
        UpdateSelector()
        If Not Forms Is Nothing AndAlso TypeOf Forms Is Engine.Binding.IDataReceiver Then CType(Forms, Engine.Binding.IDataReceiver).RefreshRow()
        App.CancelEvents = False
    End Sub
    ''' <summary>
    ''' A visible form is refreshed, its master transaction rolled back and its row unbound with
    ''' rollback; then tables flagged refresh_on_select drop their cache and the selector is rebuilt
    ''' for the now unedited layers.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStopEditing(ByVal Save As Boolean) Handles m_pEditorEvents.OnStopEditing
        '//////////////////////////////////////////////////////
        'Pour conditionner lancement dans extension JALTERIA
        If m_pExtState <> esriExtensionState.esriESEnabled Then Exit Sub
        '//////////////////////////////////////////////////////

        If Not SelectedForm Is Nothing AndAlso CType(SelectedForm, Form).Visible = True Then
            CType(SelectedForm, Engine.Binding.IDataReceiver).RefreshRow()
            ' Rollback runs before UnbindData so the unbind does not commit pending form changes.
            SelectedForm.ManagedTable.Dataset.RollbackMasterTransaction(SelectedForm.ManagedTable.TransactionConnection, True)
            CType(SelectedForm, Engine.Binding.IDataReceiver).UnbindData(Nothing, Engine.Binding.transactionAction.Rollback)
        End If

        Dim pTable As Engine.Data.ITable
        ' Only tables flagged refresh_on_select drop their cached rows at stop editing. Undo and
        ' redo below clear every table. With no thematic loaded there is no workspace.
        If Not m_pWorkspace Is Nothing Then
            For Each pTable In CType(m_pWorkspace.Dataset(""), Engine.Data.IDataset).Tables
                If CType(pTable, Engine.IObject).Attribute("refresh_on_select", Nothing) = True Then
                    pTable.ClearRows()
                End If
            Next pTable
        End If

        UpdateSelector()
        If Not Forms Is Nothing AndAlso TypeOf Forms Is Engine.Binding.IDataReceiver Then CType(Forms, Engine.Binding.IDataReceiver).RefreshRow()
    End Sub
    ''' <summary>
    ''' Undo can restore any row, so every table of the default dataset drops its cached rows.
    ''' </summary>
    Private Sub m_pEditorEvents_OnUndo() Handles m_pEditorEvents.OnUndo
        '//////////////////////////////////////////////////////
        'Pour conditionner lancement dans extension JALTERIA
        If m_pExtState <> esriExtensionState.esriESEnabled Then Exit Sub
        '//////////////////////////////////////////////////////
        ' With no thematic loaded there is no workspace and no cached table.
        If m_pWorkspace Is Nothing Then Exit Sub

        Dim pTable As Engine.Data.ITable
        Try
            For Each pTable In CType(m_pWorkspace.Dataset(""), Engine.Data.IDataset).Tables
                pTable.ClearRows()
            Next pTable
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Same as undo: every cached table is cleared.
    ''' </summary>
    Private Sub m_pEditorEvents_OnRedo() Handles m_pEditorEvents.OnRedo
        '//////////////////////////////////////////////////////
        'Pour conditionner lancement dans extension JALTERIA
        If m_pExtState <> esriExtensionState.esriESEnabled Then Exit Sub
        '//////////////////////////////////////////////////////
        ' With no thematic loaded there is no workspace and no cached table.
        If m_pWorkspace Is Nothing Then Exit Sub

        Dim pTable As Engine.Data.ITable
        Try
            For Each pTable In CType(m_pWorkspace.Dataset(""), Engine.Data.IDataset).Tables
                pTable.ClearRows()
            Next pTable
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Keeps the selector on the editor's target layer; ignored while CancelEvents is set, such as
    ''' during the rebuild in OnStartEditing.
    ''' </summary>
    Private Sub m_pEditorEvents_OnCurrentLayerChanged() Handles m_pEditorEvents.OnCurrentLayerChanged
        '//////////////////////////////////////////////////////
        'Pour conditionner lancement dans extension JALTERIA
        If m_pExtState <> esriExtensionState.esriESEnabled Then Exit Sub
        '//////////////////////////////////////////////////////

        If App.CancelEvents Then Exit Sub

        Dim pEditLayers As IEditLayers = m_pEditorEvents
        If Not pEditLayers Is Nothing Then
            If pEditLayers.CurrentLayer Is Nothing Then Exit Sub
            SelectByEditLayer(pEditLayers.CurrentLayer)
        End If
    End Sub
    ''' <summary>
    ''' Handles a new row while a form is selected: fills unique numbers, finishes UG creation for
    ''' the listed creation types, and may open the form for a new tree. Rows created by the
    ''' shapefile importer or the reconciler are skipped.
    ''' </summary>
    Private Sub m_pEditorEvents_OnCreateFeature(ByVal obj As ESRI.ArcGIS.Geodatabase.IObject) Handles m_pEditorEvents.OnCreateFeature

        '//////////////////////////////////////////////////////
        'Pour conditionner lancement dans extension JALTERIA
        If m_pExtState <> esriExtensionState.esriESEnabled Then Exit Sub
        '//////////////////////////////////////////////////////

        ' retour si la commande éditer n'est pas activée
        If App.CancelEvents Then Exit Sub

        If obj Is Nothing Then Exit Sub
        If Not TypeOf (obj) Is IRow Then Exit Sub
        If SelectedForm Is Nothing Then Exit Sub

        Try
            Cursor.Current = Cursors.WaitCursor

            ' appel de cette methode sur un add xy
            ' utilisation de la stack pour detecter code add xy

            Dim sF As StackFrame = Nothing
            ' Frames from index 1 upward are the callers of this handler; a caller named
            ' clsshpimporter.import or clsreconcilier.copyattributes, compared in lower case, ends
            ' processing.
            Dim st As New Diagnostics.StackTrace(True)
            For i As Integer = 1 To st.FrameCount - 1
                sF = st.GetFrame(i)
                If Not sF Is Nothing Then
                    If LCase(sF.GetMethod().ReflectedType.Name) = "clsshpimporter" And LCase(sF.GetMethod().Name) = "import" Then
                        Exit Sub
                    End If
                    If LCase(sF.GetMethod().ReflectedType.Name) = "clsreconcilier" And LCase(sF.GetMethod().Name) = "copyattributes" Then
                        Exit Sub
                    End If
                End If
            Next

            ' appel de detectgeomtry ici pour appliquer les champs unique meme
            ' si l'extension est dans l'outil

            Dim pRow As IRow = obj
            Dim pTable As ITable = pRow.Table
            Dim pDataset As IDataset = pTable
            ' The table is looked up under the full dataset name through the selected form's
            ' dataset; rows of tables unknown to that dataset are ignored.
            Dim layerTable As Engine.ESRI.Data.LayerTable = TryCast(SelectedForm.ManagedTable.Dataset.SourceTable(pDataset.Name), Engine.ESRI.Data.LayerTable)

            If Not layerTable Is Nothing Then
                ' The LayerTable is pointed at the table of the new row before the engine row is
                ' loaded from it.
                layerTable.SetLayerTable(CType(obj, IRow).Table)

                ' Ajout extension
                ' creation d'une ug ( import osm)

                Dim newUgCode As Engine.Data.IRow = UpdateUniqueNumbers(layerTable, obj)

                'ajout extension
                'si c'est une creation dans UG faire le lien avec arbre
                If Not newUgCode Is Nothing AndAlso newUgCode.Table.Name = "UG" And (UgCreerType = enmUgCreerType.Autre Or UgCreerType = enmUgCreerType.Fusion Or UgCreerType = enmUgCreerType.Decoupage) Then
                    ' The link step needs a UG engine row and a creation type of Autre, Fusion or
                    ' Decoupage.
                    FinirCreerUG(newUgCode, CType(obj, IRow))
                End If

                ' The form opens only for a new tree whose table is the selected form's own table,
                ' named arbre in any case, and only when the form is visible in the selector.
                ' OpenFormOnCreate must be set and no parent form may be open.
                If SelectedForm.ManagedTable.Name = layerTable.Name And _
                    SelectedForm.ManagedTable.Name.ToLower = "arbre" AndAlso _
                    Not newUgCode Is Nothing And SelectedForm.Attribute("visible_in_selector", False) = True Then
                    ' on affiche pas le formulaire si on creer une ug à la volée
                    If App.OpenFormOnCreate And App.ParentForm Is Nothing Then OpenForm(newUgCode, layerTable)
                End If


            End If
        Catch ex As Exception
            Throw ex
        Finally
            Cursor.Current = Cursors.Default
        End Try

    End Sub
    ''' <summary>
    ''' Deletes child rows of every child relation of the deleted row's LayerTable, through their
    ''' geodatabase rows; only rows that expose the engine's ESRI IRow are deleted.
    ''' </summary>
    Private Sub m_pEditorEvents_OnDeleteFeature(ByVal obj As ESRI.ArcGIS.Geodatabase.IObject) Handles m_pEditorEvents.OnDeleteFeature
        '//////////////////////////////////////////////////////
        'Pour conditionner lancement dans extension JALTERIA
        If m_pExtState <> esriExtensionState.esriESEnabled Then Exit Sub
        '//////////////////////////////////////////////////////
        If App.CancelEvents Then Exit Sub

        If obj Is Nothing Then Exit Sub
        If Not TypeOf (obj) Is IRow Then Exit Sub
        ' As for creates, the table is looked up through the selected form's dataset.
        If SelectedForm Is Nothing Then Exit Sub


        Try
            Dim pRow As IRow = obj
            Dim pTable As ITable = pRow.Table
            Dim pDataset As IDataset = pTable

            ' The owner prefix is stripped, so SDE.OWNER.ARBRE is looked up as ARBRE, unlike the
            ' create handler which uses the full name.
            Dim layerTableName As String = pDataset.Name.Substring(pDataset.Name.LastIndexOf(".") + 1)
            Dim layerTable As Engine.ESRI.Data.LayerTable = TryCast(SelectedForm.ManagedTable.Dataset.SourceTable(layerTableName), Engine.ESRI.Data.LayerTable)

            If Not layerTable Is Nothing Then
                ' The engine row is loaded from the row being deleted so its child rows can still
                ' be read.
                Dim newRow As Engine.Data.IRow = layerTable.LoadData(pRow, True, False)


                ' Ajout extension
                ' Suppression des lignes fille au delete
                Dim pRelation As Engine.Data.IRelation
                Dim rows As Engine.Data.IRow()
                Dim row As Engine.Data.IRow
                ' Only direct children are removed here.
                For Each pRelation In layerTable.ChildRelations
                    rows = newRow.GetChildRows(pRelation.Name)
                    If Not rows Is Nothing AndAlso rows.Length > 0 Then
                        For Each row In rows
                            If TypeOf (row) Is Topoforms.Engine.ESRI.Data.IRow Then
                                CType(row, Engine.ESRI.Data.IRow).ESRIRow.Delete()
                            End If
                        Next
                    End If
                Next

            End If
        Catch ex As Exception
            Throw ex
        Finally
            Cursor.Current = Cursors.Default
        End Try

    End Sub

    ''' <summary>
    ''' Runs before each edit operation closes so VerifyEditGeometry can still read its changes and
    ''' write the flags inside the same operation.
    ''' </summary>
    Private Sub m_pEditorEvents2_BeforeStopOperation() Handles m_pEditorEvents2.BeforeStopOperation
        '//////////////////////////////////////////////////////
        'Pour conditionner lancement dans extension JALTERIA
        If m_pExtState <> esriExtensionState.esriESEnabled Then Exit Sub
        '//////////////////////////////////////////////////////
        ' With no thematic loaded there is no workspace and no table to check.
        If m_pWorkspace Is Nothing Then Exit Sub

        Try
            If TypeOf Editor.EditWorkspace Is IWorkspaceEdit2 Then
                'traiter seulement les changements dans un workspace editable
                VerifyEditGeometry()
            End If

        Catch ex As Exception
            Dim ae As New Engine.API.AppException(ex, "Une erreur s'est produite lors de la vérification du type de modification effectuée.")
            ae.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
        End Try


    End Sub
#End Region

#Region "Handler DocEvents"

    ''' <summary>
    ''' A newly opened document may hold different layers and tables, so the selector is rebuilt and
    ''' the actor and manager data reloaded.
    ''' </summary>
    Private Sub m_pDocEvents_OpenDocument() Handles m_pDocEvents.OpenDocument
        '//////////////////////////////////////////////////////
        'Pour conditionner lancement dans extension JALTERIA
        If m_pExtState <> esriExtensionState.esriESEnabled Then Exit Sub
        '//////////////////////////////////////////////////////


        Try
            'TOPOFORMSANALYS update du sélecteur au load d'un document
            ' pour s'assurer d'avoir toute les layers avec application id
            UpdateSelector()
            If Not Me.Acteur Is Nothing Then
                Me.Acteur.Load()
            End If
            If Not Me.Gestionnaire Is Nothing Then
                Me.Gestionnaire.Load()
            End If

        Catch ex As Exception
            Dim ae As New Engine.API.AppException(ex, "Une erreur s'est produite lors de l'initialisation des acteurs et des interventions.")
            ae.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
        End Try
    End Sub

    ''' <summary>
    ''' Rehooks active-view events to the new focus map and unloads the actor, manager and
    ''' intervention data and the bound form rows. Errors are shown with the extension name as
    ''' title.
    ''' </summary>
    Private Sub m_pDocEvents_NewDocument() Handles m_pDocEvents.NewDocument
        '//////////////////////////////////////////////////////
        'Pour conditionner lancement dans extension JALTERIA
        If m_pExtState <> esriExtensionState.esriESEnabled Then Exit Sub
        '//////////////////////////////////////////////////////

        Dim pMxDoc As IMxDocument = ArcMAP.Document

        Try
            ' Rebinding the WithEvents field moves the ContentsChanged, ItemAdded and ItemDeleted
            ' handlers to the new map.
            m_pActiveEvents = CType(pMxDoc.FocusMap, IActiveViewEvents_Event)

            If Not Me.Acteur Is Nothing Then
                Me.Acteur.UnloadActeur()
            End If
            If Not Me.Gestionnaire Is Nothing Then
                Me.Gestionnaire.UnloadGestionnaire()
            End If
            If Not Me.Intervention Is Nothing Then
                Me.Intervention.UnloadIntervention()
            End If

            ' Throws when no thematic is loaded; the Catch shows that as an error message.
            CType(Forms, Engine.Binding.IDataReceiver).UnbindData(Nothing, Engine.Binding.transactionAction.None)

        Catch ex As Exception
            Dim ae As New Engine.API.AppException(ex, "Une erreur s'est produite lors de l'appel a l'évènement NewDocument.")
            ae.ShowMsg(Name)
        Finally
            If Not pMxDoc Is Nothing Then
                If Marshal.IsComObject(pMxDoc) Then Marshal.ReleaseComObject(pMxDoc)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Acts only when the focus map differs from the one already hooked and the toolbar with this
    ''' UID is loaded; it then rehooks the map, rebuilds the selector and reloads actor and manager
    ''' data.
    ''' </summary>
    Private Sub m_pDocEvents_ActiveViewChanged() Handles m_pDocEvents.ActiveViewChanged
        '//////////////////////////////////////////////////////
        'Pour conditionner lancement dans extension JALTERIA
        If m_pExtState <> esriExtensionState.esriESEnabled Then Exit Sub
        '//////////////////////////////////////////////////////

        ' evenement plantait une deuxieme fois sans Initialisation de la
        ' layer par defaut encore à cause de la geodatabase disque
        ' ajout de la verification de JALTERIA contenu (menu Analys)

        Dim pMxDoc As IMxDocument = ArcMAP.Document

        Dim pCb As ICommandBar
        Dim pUID As New UID
        pUID.Value = "{161df996-0d9d-48f8-950a-de9161757cca}" ' toolbar jalteria gestion

        Try

            ' Reference comparison avoids rebuilding on every view change within the same map.
            If Not ReferenceEquals(m_pActiveEvents, pMxDoc.FocusMap) Then
                Try
                    pCb = ArcMAP.Document.CommandBars.Find(pUID, False, False)
                Catch ex As Exception
                    pCb = Nothing
                End Try
                If Not IsNothing(pCb) Then
                    m_pActiveEvents = CType(pMxDoc.FocusMap, IActiveViewEvents_Event)
                    UpdateSelector()
                    Try
                        If Not Me.Acteur Is Nothing Then
                            Me.Acteur.Load()
                        End If
                        If Not Me.Gestionnaire Is Nothing Then
                            Me.Gestionnaire.Load()
                        End If
                    Catch ex As Exception
                        Dim ae As New Engine.API.AppException(ex, "Une erreur s'est produite lors de l'initialisation des acteurs ou des interventions.")
                        ae.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
                    End Try
                End If

            End If

        Catch ex As Exception
            Dim ae As New Engine.API.AppException(ex, "Une erreur s'est produite lors de l'appel a l'évènement ActiveViewChanged.")
            ae.ShowMsg(Name)
        Finally
            If Not pMxDoc Is Nothing Then
                If Marshal.IsComObject(pMxDoc) Then Marshal.ReleaseComObject(pMxDoc)
            End If
        End Try
    End Sub

#End Region

#Region "Handler ActiveEvents"
    ''' <summary>
    ''' Any change of map contents rebuilds the selector, reloads actor and manager data and puts
    ''' the selected node's text back into the combo.
    ''' </summary>
    Private Sub m_pActiveEvents_ContentsChanged() Handles m_pActiveEvents.ContentsChanged

        Try

            '//////////////////////////////////////////////////////
            'Pour conditionner lancement dans extension JALTERIA
            If m_pExtState <> esriExtensionState.esriESEnabled Then Exit Sub
            '//////////////////////////////////////////////////////

            UpdateSelector()
            Try
                If Not Me.Acteur Is Nothing Then
                    Me.Acteur.Load()
                End If
                If Not Me.Gestionnaire Is Nothing Then
                    Me.Gestionnaire.Load()
                End If
            Catch ex As Exception
                Dim ae As New Engine.API.AppException(ex, "Une erreur s'est produite lors de l'initialisation des acteurs ou des interventions.")
                ae.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
            End Try
            ' The rebuild can leave the combo text different from the selected node; it is
            ' rewritten only when it differs.
            If TypeOf m_pCmbContext.TreeView.SelectedNode Is FormTreeNode Then
                If m_pCmbContext.Text <> m_pCmbContext.TreeView.SelectedNode.ToString Then
                    m_pCmbContext.Text = m_pCmbContext.TreeView.SelectedNode.ToString
                End If
            End If

        Catch ex As Exception
            Dim ae As New Engine.API.AppException(ex, "Une erreur s'est produite lors de l'appel a l'évènement ContentChanged.")
            ae.ShowMsg(Name)
        End Try

    End Sub

    ''' <summary>
    ''' Removing a feature layer, table or group rebuilds the selector; a removed ACTEUR,
    ''' GESTIONNAIRE or PARAMETRE table unloads the matching data.
    ''' </summary>
    Private Sub m_pActiveEvents_ItemDeleted(ByVal Item As Object) Handles m_pActiveEvents.ItemDeleted
        '//////////////////////////////////////////////////////
        'Pour conditionner lancement dans extension JALTERIA
        If m_pExtState <> esriExtensionState.esriESEnabled Then Exit Sub
        '//////////////////////////////////////////////////////

        If TypeOf Item Is IGeoFeatureLayer OrElse
        TypeOf Item Is IStandaloneTable OrElse
        TypeOf Item Is IGroupLayer Then
            UpdateSelector()

            If TypeOf Item Is IStandaloneTable Then
                Dim pTable As IStandaloneTable = CType(Item, IStandaloneTable)
                ' The name is taken after the last dot and upper-cased, so dbo.Acteur matches
                ' ACTEUR.
                If UCase(pTable.Name.Substring(pTable.Name.LastIndexOf(".") + 1)) = "ACTEUR" And Not Me.Acteur Is Nothing Then
                    Me.Acteur.UnloadActeur()
                End If
                If UCase(pTable.Name.Substring(pTable.Name.LastIndexOf(".") + 1)) = "GESTIONNAIRE" And Not Me.Gestionnaire Is Nothing Then
                    Me.Gestionnaire.UnloadGestionnaire()
                End If
                If UCase(pTable.Name.Substring(pTable.Name.LastIndexOf(".") + 1)) = "PARAMETRE" And Not Me.Intervention Is Nothing Then
                    Me.Intervention.UnloadIntervention()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' An added ACTEUR or GESTIONNAIRE table is loaded from that table before the selector is
    ''' rebuilt; feature and group layers only trigger the rebuild.
    ''' </summary>
    Private Sub m_pActiveEvents_ItemAdded(ByVal Item As Object) Handles m_pActiveEvents.ItemAdded

        Try

            '//////////////////////////////////////////////////////
            'Pour conditionner lancement dans extension JALTERIA
            If m_pExtState <> esriExtensionState.esriESEnabled Then Exit Sub
            '//////////////////////////////////////////////////////

            If TypeOf Item Is IStandaloneTable Then
                Dim pTable As IStandaloneTable = CType(Item, IStandaloneTable)
                If UCase(pTable.Name.Substring(pTable.Name.LastIndexOf(".") + 1)) = "ACTEUR" And Not Me.Acteur Is Nothing Then
                    Me.Acteur.LoadActeur(CType(pTable, ITable))
                End If
                If UCase(pTable.Name.Substring(pTable.Name.LastIndexOf(".") + 1)) = "GESTIONNAIRE" And Not Me.Gestionnaire Is Nothing Then
                    Me.Gestionnaire.LoadGestionnaire(CType(pTable, ITable))
                End If
                UpdateSelector()
            ElseIf TypeOf Item Is IGeoFeatureLayer OrElse
            TypeOf Item Is IGroupLayer Then
                UpdateSelector()
            End If

        Catch ex As Exception
            Dim ae As New Engine.API.AppException(ex, "Une erreur s'est produite lors de l'appel a l'évènement ItemAdded.")
            ae.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
        End Try

    End Sub
#End Region


#End Region

#Region "Attributes extension"

    ''' <summary>
    ''' Bound to the focus map; rebinding it by assignment moves the map-content handlers, and
    ''' ShutdownExtension clears it.
    ''' </summary>
    Private WithEvents m_pActiveEvents As IActiveViewEvents_Event

    Private WithEvents m_pDocEvents As IDocumentEvents_Event

    ''' <summary>
    ''' Editor events sink; ShutdownExtension sets it to Nothing, which stops create, change, delete
    ''' and layer handlers.
    ''' </summary>
    Private WithEvents m_pEditorEvents As IEditEvents_Event

    ''' <summary>
    ''' Same editor seen through its second event interface, used only for BeforeStopOperation.
    ''' </summary>
    Private WithEvents m_pEditorEvents2 As IEditEvents2_Event

#End Region

#Region "TopoFormsAnalys"
    ''' <summary>
    ''' With DllImport the empty body is ignored and calls go to the ole32 function of the same
    ''' name, which unloads COM libraries no longer in use.
    ''' </summary>
    <DllImport("ole32.dll")> _
    Private Shared Sub CoFreeUnusedLibraries()
        ' Required to allow shutdown of tool dlls.
    End Sub

    ' Windows API
    Public Declare Function SetFocus Lib "user32" (ByVal Hwnd As IntPtr) As IntPtr


    ''' <summary>
    ''' Counters and state set to zero in the constructor.
    ''' </summary>
    Private m_lastTicksGenerated As Long
    Private m_iNbCreateEvent As Integer
    Private m_iNbDeleteEvent As Integer
    Private m_pOIDToChange() As ESRI.ArcGIS.Geodatabase.IObject


    'TopoFormsAnalys
    Dim m_pExtensionState As ESRI.ArcGIS.esriSystem.esriExtensionState

    ''' <summary>
    ''' ComClass registration needs a public parameterless constructor for COM to create the
    ''' extension.
    ''' </summary>
    Public Sub New()

        m_lastTicksGenerated = 0
        m_iNbCreateEvent = 0
        m_iNbDeleteEvent = 0

    End Sub
#End Region

End Class
End Namespace
