' An ArcMap command that can be registered in the MxCommands category and that, on click, opens
' the advanced finder form filtered to the current intervention's category code. The constructor
' loads the localized caption, tooltip, message, category and name strings and the toolbar bitmap.
' OnCreate stores the application hook. Enabled shows the command only while the JALTERIA
' extension is enabled and holds at least one intervention. Any error raised during the click is
' shown to the user as an AppException message under the common message title.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports Welvoto.Topoforms.Engine.Mask
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.App
Imports Welvoto.Topoforms.Engine.ESRI.Mask

Namespace ExtensionJALTERIA
<ComClass(InterventionModifier.ClassId, InterventionModifier.InterfaceId, InterventionModifier.EventsId), _
ProgId("Welvoto.Topoforms.ExtensionJALTERIA.InterventionModifier")> _
Public NotInheritable Class InterventionModifier
    Inherits BaseCommand


#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Run by COM registration of the assembly; the ComVisible attribute keeps this method off the
    ''' COM interface.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are format escapes, so the key ends with the class GUID wrapped in
        ' single braces.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' These three GUIDs feed the ComClass attribute above, so changing any of them gives the
    ''' command a new COM identity that must be registered again.
    ''' </summary>
    Public Const ClassId As String = "eb47e312-cd12-4e2f-b12e-1fb4098f12e1"
    Public Const InterfaceId As String = "f06e77db-c604-4f52-879a-f35981c72fd0"
    Public Const EventsId As String = "6017e975-cc6d-4ce7-abf7-8666f0d34689"

    ''' <summary>
    ''' Stays Nothing when OnCreate receives no hook.
    ''' </summary>
    Private m_application As IApplication


    Public Sub New()
        MyBase.New()

        'Call renseignement des accesseurs propriétés
        m_category = ResMan.GetString("IDS_TLBINT_CATEGORY") 'localizable text
        m_caption = ResMan.GetString("IDS_TLB_MODIFIERINT_CAPTION") 'localizable text 
        m_message = ResMan.GetString("IDS_TLB_MODIFIERINT_MESSAGE") 'localizable text
        m_toolTip = ResMan.GetString("IDS_TLB_MODIFIERINT_TOOLTYPE") 'localizable text 
        ' The resource behind m_name serves as the command's unique identifier, so it must not
        ' collide with another command's name.
        m_name = ResMan.GetString("IDS_TLB_MODIFIERINT_NAME") 'unique id

        ' A missing or unreadable bitmap is only traced, so the command is still built, just
        ' without an image.
        Try
            'Call chargement de l'image pour le contrôle
            m_bitmap = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream("Welvoto.Topoforms.InterventionModifier.bmp"))
        Catch ex As System.Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub


    Public Overrides Sub OnCreate(ByVal hook As Object)
        'Call hook de application
        If hook IsNot Nothing Then
            m_application = CType(hook, IApplication)
        End If
    End Sub


    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            'Renseignement de la mise à disposition de la commande en fonction du nombre d'interventions
            If modGlobalJALTERIA.Extension.State = esriExtensionState.esriESEnabled And modGlobalJALTERIA.Extension.Intervention.GetCount > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    Public Overrides Sub OnClick()
        Try
            Dim strCategorie As String = modGlobalJALTERIA.Extension.Intervention.GetCode
            Dim Form As FormClass
            CurrentFormStatus = enumFormStatus.Other
            ' Nothing when no form matches this identifier, in which case the click does nothing.
            Form = modGlobalJALTERIA.Extension.FormByGuid("{f7a6750b-dd96-4063-b9a4-00f9b386eb9a}")
            If Not Form Is Nothing Then
                ' A form of any other type is ignored without a message.
                If TypeOf (Form) Is AdvancedFinderFormClass Then
                    Dim pformadvancedfinder As AdvancedFinderFormClass = Form
                    'Filtre sur la table interventions pour n'afficher que les interventions possédant la catégorie passée en paramètre
                    pformadvancedfinder.Filter = "CATEGORIE=" & strCategorie
                    ' Reloads the finder's data so that the filter just set takes effect.
                    pformadvancedfinder.BindData(Nothing, "")
                End If
            End If
        Catch ex As AppException
            Call ex.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
            Exit Try
        Catch ex As Exception
            ' Any other exception is wrapped so that every failure reaches the user through the
            ' same message box.
            Dim localEx As AppException = New AppException(ex)
            Call localEx.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
            Exit Try
        Finally
        End Try
    End Sub


End Class
End Namespace
