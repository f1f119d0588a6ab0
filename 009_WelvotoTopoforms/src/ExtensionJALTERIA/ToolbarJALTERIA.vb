' Defines a second ArcMap toolbar through IToolBarDef, registered in the MxCommandBars category by
' its shared COM registration methods so the host can list it. The host reads Name and Caption,
' then takes ItemCount. It fills each button from GetItemInfo by position, in the order given
' there.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI

Namespace ExtensionJALTERIA
<ComClass("161df996-0d9d-48f8-950a-de9161757cca", "2468a9d0-0596-4c53-9488-874e7408d157", "bb72b861-4755-4afe-844a-5eff138c3375")> _
Public Class ToolbarJALTERIA
    Implements IToolBarDef
#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal regKey As String)
        ' Required for ArcGIS Component Category Registrar support
        MxCommandBars.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal regKey As String)
        ' Required for ArcGIS Component Category Registrar support
        MxCommandBars.Unregister(regKey)
    End Sub
#End Region

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Unlike the other toolbars in this namespace, this caption carries no version text. A failed
    ''' resource lookup falls back to "TopoForms".
    ''' </summary>
    Public ReadOnly Property Caption() As String Implements IToolBarDef.Caption
        Get
            Try
                Caption = ResMan.GetString("IDS_TOOLBARSIPVGESTION_CAPTION")
            Catch
                Caption = "TopoForms"
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Positions 0 to 2 map to three command ProgIDs in display order. A position outside that
    ''' range leaves itemDef untouched.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements IToolBarDef.GetItemInfo
        Select Case pos
            Case 0 : itemDef.ID = "Welvoto.Topoforms.ExtensionJALTERIA.Acteur"
                itemDef.Group = False
            Case 1 : itemDef.ID = "Welvoto.Topoforms.ExtensionJALTERIA.Gestionnaire"
                itemDef.Group = False
            Case 2 : itemDef.ID = "Welvoto.Topoforms.ExtensionJALTERIA.IdentifyToolExtended"
                itemDef.Group = False
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements IToolBarDef.ItemCount
        Get
            ItemCount = 3
        End Get
    End Property

    ''' <summary>
    ''' There is no Try here, so a failed lookup of the name key raises an error to the caller.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IToolBarDef.Name
        Get
            Name = ResMan.GetString("IDS_TOOLBARSIPVGESTION_NAME")
        End Get
    End Property
End Class
End Namespace
