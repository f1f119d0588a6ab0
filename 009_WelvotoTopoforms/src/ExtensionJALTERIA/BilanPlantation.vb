' An ArcMap command that opens the plantation form. COM registration adds the class to the ArcMap
' commands category. The constructor loads the caption, tooltip and icon from resources, and
' Enabled ties the command's availability to the JALTERIA extension state. OnCreate keeps the
' application hook. OnClick first offers to save pending edits in the current edit workspace, then
' shows one form instance and reuses it while it is alive.
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ExtensionJALTERIA
<ComClass(BilanPlantation.ClassId, BilanPlantation.InterfaceId, BilanPlantation.EventsId), _
 ProgId("Welvoto.Topoforms.ExtensionJALTERIA.BilanPlantation")> _
Public NotInheritable Class BilanPlantation
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "GUID"
    Public Const ClassId As String = "a08ac660-b7dc-42f8-a326-b749fdd672b8"
    Public Const InterfaceId As String = "75d5a710-9f18-49e8-9507-3fccde747788"
    Public Const EventsId As String = "f0908584-17a8-4750-99d3-51ba9c38af1f"
#End Region

    ''' <summary>
    ''' Set in OnCreate and handed to each new form; it stays Nothing if ArcMap passes no hook.
    ''' </summary>
    Private m_application As IApplication
    ''' <summary>
    ''' Single form per command, replaced only after the user has closed and disposed it.
    ''' </summary>
    Private m_pfrmPlantation As frmPlantation


#Region "Registration"
    <ComRegisterFunction(), ComVisible(False)> Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)> Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are escapes, so the key reads CLSID\{guid} with literal braces around
        ' the class GUID.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

    Public Sub New()
        MyBase.New()
        m_category = ResMan.GetString("IDS_TLBRAP_CATEGORY")
        m_caption = ResMan.GetString("IDS_TLB_PLANTATION_CAPTION")  'localizable text
        m_message = ResMan.GetString("IDS_TLB_PLANTATION_MESSAGE")  'localizable text
        m_toolTip = ResMan.GetString("IDS_TLB_PLANTATION_TOOLTYPE")
        m_name = ResMan.GetString("IDS_TLB_PLANTATION_NAME")

        Try
            ' If the resource is missing the command simply has no icon; the trace keeps the
            ' constructor from failing, so the command still loads.
            m_bitmap = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream("Welvoto.Topoforms.Plantation.bmp"))
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' Any state other than enabled, such as disabled or unavailable, greys the command
            ' out.
            If modGlobalJALTERIA.Extension.State <> esriExtensionState.esriESEnabled Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)
        End If

    End Sub

    Public Overrides Sub OnClick()
        Try
            ' With no edit session running the cast yields Nothing, and the save prompt is skipped
            ' entirely.
            Dim pWs As IWorkspaceEdit2 = CType(Editor.EditWorkspace, IWorkspaceEdit2)
            If Not pWs Is Nothing Then
                Dim bIsEdit As Boolean = False
                pWs.HasEdits(bIsEdit)
                If bIsEdit Then
                    ' The message asks whether to save the edit session before running the report.
                    ' OK saves through StopEditing(True) and immediately reopens the session so
                    ' the user can keep editing; Cancel leaves the edits unsaved, but the form
                    ' still opens.
                    If Engine.App.InfoMsgBox.Show("Voulez-vous sauvegarder la session d'édition avant d'exécuter le rapport ?", "Afficher un planning", System.Windows.Forms.MessageBoxButtons.OKCancel, System.Windows.Forms.MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1) = System.Windows.Forms.DialogResult.OK Then
                        pWs.StopEditing(True)
                        pWs.StartEditing(True)
                    End If
                End If
            End If

            ' A closed modeless form is disposed, so a new one is built and given the application;
            ' otherwise the same instance, with its current state, is reused.
            If m_pfrmPlantation Is Nothing OrElse m_pfrmPlantation.IsDisposed Then
                m_pfrmPlantation = New frmPlantation()
                m_pfrmPlantation.Application = Me.m_application
            End If
            ' Show is modeless, and calling it again while the form is visible is skipped.
            If Not m_pfrmPlantation.Visible Then
                m_pfrmPlantation.Show()
            End If

        Catch ex As Engine.API.AppException
            ex.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))

        Catch ex As Exception
            ' Other exceptions are wrapped so that every error reaches the user through the same
            ' AppException dialog and title.
            Dim pEx As New Engine.API.AppException(ex)
            pEx.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))

        Finally
        End Try
    End Sub

End Class
End Namespace
