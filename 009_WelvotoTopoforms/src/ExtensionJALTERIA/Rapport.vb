Imports System
Imports System.Drawing
Imports System.Data
Imports System.Runtime.InteropServices
Imports Welvoto.Topoforms.Engine


Namespace ExtensionJALTERIA

    ''' <summary>
    ''' These GUIDs must stay identical to ClassId, InterfaceId and EventsId below.
    ''' </summary>
    <ComClass("2012da59-0ba5-4762-8747-94f9d3690f2c", _
              "38d6d440-5f8f-47c9-a6c8-97906d03d20f", _
              "f3ac6775-3432-4dfe-b8fe-e776f94a3473"), _
     ProgId("Welvoto.Topoforms.ExtensionJALTERIA.Rapport")> _
    Public NotInheritable Class Rapport
        Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

        ' ReSharper disable InconsistentNaming
        Public Const ClassId As String = "2012da59-0ba5-4762-8747-94f9d3690f2c"
        Public Const InterfaceId As String = "38d6d440-5f8f-47c9-a6c8-97906d03d20f"
        Public Const EventsId As String = "f3ac6775-3432-4dfe-b8fe-e776f94a3473"
        ' ReSharper restore InconsistentNaming

#Region "COM GUIDs"
        'These GUIDs provide the COM identity for this class 
        'and its COM interfaces. If you change them, existing 
        'clients will no longer be able to access the class.
#End Region
        ' A creatable COM class must have a Public Sub New() 
        ' with no parameters, otherwise, the class will not be 
        ' registered in the COM registry and cannot be created 
        ' via CreateObject.

#Region "Object Migré"

        ' ReSharper disable InconsistentNaming
        Private m_application As ESRI.ArcGIS.Framework.IApplication
        Private m_pfrmRapport As frmRapport
        ' ReSharper restore InconsistentNaming

#End Region

#Region "Class Entry Point (COM Registration)"
#Region "COM Registration Function(s)"
        <ComRegisterFunction(), ComVisible(False)> _
        Public Overloads Shared Sub RegisterFunction(ByVal registerType As Type)
            '
            ' Required for ArcGIS Component Category Registrar support
            '
            ArcGISCategoryRegistration(registerType)
        End Sub
        <ComUnregisterFunction(), ComVisible(False)> _
        Public Overloads Shared Sub UnregisterFunction(ByVal registerType As Type)
            '
            ' Required for ArcGIS Component Category Registrar support
            '
            ArcGISCategoryUnregistration(registerType)
        End Sub

        Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
            ' The doubled braces are literal braces, giving a key such as
            ' HKEY_CLASSES_ROOT\CLSID\{2012da59-0ba5-4762-8747-94f9d3690f2c}.
            Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
            ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

        End Sub
        Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
            Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
            ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
        End Sub

#End Region
#End Region

        Public Sub New()
            MyBase.New()

            m_category = modGlobalJALTERIA.ResMan.GetString("IDS_TLBRAP_CATEGORY") 'localizable text 
            m_caption = modGlobalJALTERIA.ResMan.GetString("IDS_TLB_RAPPORT_CAPTION")  'localizable text 
            m_message = modGlobalJALTERIA.ResMan.GetString("IDS_TLB_RAPPORT_MESSAGE")  'localizable text 
            m_toolTip = modGlobalJALTERIA.ResMan.GetString("IDS_TLB_RAPPORT_TOOLTYPE")  'localizable text 
            m_name = modGlobalJALTERIA.ResMan.GetString("IDS_TLB_RAPPORT_NAME") 'unique id, non-localizable (e.g. "MyCategory_MyCommand")

            ' If the bitmap resource is missing or unreadable, the error is only traced and the
            ' command is created without an icon.
            Try
                m_bitmap = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream("Welvoto.Topoforms.Rapport.bmp"))
            Catch ex As Exception
                System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
            End Try

        End Sub

        Public Overrides ReadOnly Property Enabled() As Boolean
            Get
                ' The command is enabled only while the extension is enabled and holds at least
                ' one intervention. Both operands of And are evaluated.
                If modGlobalJALTERIA.Extension.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled And modGlobalJALTERIA.Extension.Intervention.GetCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        ''' <summary>
        ''' If the hook is Nothing, m_application stays Nothing and is handed to the report form as
        ''' is.
        ''' </summary>
        Public Overrides Sub OnCreate(ByVal hook As Object)
            If Not hook Is Nothing Then
                m_application = CType(hook, ESRI.ArcGIS.Framework.IApplication)

            End If

        End Sub

        Public Overrides Sub OnClick()

            Try

                Dim pWorkEd As ESRI.ArcGIS.Geodatabase.IWorkspaceEdit2
                pWorkEd = Editor.EditWorkspace
                ' With no edit session open there is nothing to save, so the prompt is skipped.
                If Not (pWorkEd Is Nothing) Then
                    Dim bHasEdits As Boolean = False
                    ' Verify if there is edits
                    pWorkEd.HasEdits(bHasEdits)
                    If bHasEdits Then
                        ' Demande de sauvegarde de l'édition de la base pour prendre en compte les modifications
                        Dim Reponse As DialogResult = App.InfoMsgBox.Show("Voulez-vous sauvegarder la session d'édition avant d'exécuter le rapport ?", "Afficher un planning", System.Windows.Forms.MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                        If Reponse = Windows.Forms.DialogResult.OK Then
                            ' Saving ends the edit session, so it is restarted straight away to
                            ' leave the user still editing. On Cancel nothing is saved and the
                            ' report still opens.
                            pWorkEd.StopEditing(True)
                            pWorkEd.StartEditing(True)
                        End If
                    End If
                End If

                ' One report window is kept per command. It is rebuilt only when none exists yet
                ' or the user has closed it, since a closed form is disposed and cannot be shown
                ' again.
                If m_pfrmRapport Is Nothing OrElse m_pfrmRapport.IsDisposed Then
                    m_pfrmRapport = New frmRapport
                    m_pfrmRapport.Application = m_application
                End If

                ' A window that is already open is left as it is.
                If Not m_pfrmRapport.Visible Then
                    m_pfrmRapport.Show()
                End If
            Catch eApp As API.AppException
                eApp.ShowMsg(modGlobalJALTERIA.ResMan.GetString("IDS_MSG_TITLE")) 'ne pas régénérer
            Catch ex As Exception
                Dim eApp As New API.AppException(ex)
                eApp.ShowMsg(modGlobalJALTERIA.ResMan.GetString("IDS_MSG_TITLE")) 'ne pas régénérer
            Finally

            End Try

        End Sub
    End Class

    ' -- OK Mig 10.0 --
End Namespace
