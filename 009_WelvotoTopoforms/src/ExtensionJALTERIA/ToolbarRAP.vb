' Defines an ArcMap toolbar for three commands through IToolBarDef. Its shared COM registration
' methods add the class to, or remove it from, the MxCommandBars category. The host then queries
' Name, Caption and ItemCount, and calls GetItemInfo for each position.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI

Namespace ExtensionJALTERIA
<ComClass("5cbca4b6-f9f8-41c3-a1e1-9757058e2d32", "238dfd32-23ba-49a0-b4e7-64f1be64aadf", "9ff82497-73cf-4cd6-812c-8f1bdf24437c")> _
Public Class ToolbarRAP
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
    ''' The resource caption has its "%1" placeholder replaced by the extended version text. Any
    ''' exception from either call yields the fixed caption "TopoForms".
    ''' </summary>
    Public ReadOnly Property Caption() As String Implements IToolBarDef.Caption
        Get
            Try
                Dim lTtVersionEx As String = Welvoto.Topoforms.Engine.App.GetTopoFormsVersionExtended()
                Caption = ResMan.GetString("IDS_TOOLBARRAP_CAPTION").Replace("%1", lTtVersionEx)
            Catch
                Caption = "TopoForms"
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Each position sets one command ProgID with no separator before it. Positions other than 0 to
    ''' 2 set nothing.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements IToolBarDef.GetItemInfo
        Select Case pos
            Case 0 : itemDef.ID = "Welvoto.Topoforms.ExtensionJALTERIA.FicheArbre"
                itemDef.Group = False
            Case 1 : itemDef.ID = "Welvoto.Topoforms.ExtensionJALTERIA.Rapport"
                itemDef.Group = False
            Case 2 : itemDef.ID = "Welvoto.Topoforms.ExtensionJALTERIA.BilanPlantation"
                itemDef.Group = False
        End Select
    End Sub

    ''' <summary>
    ''' Kept equal to the three cases handled in GetItemInfo.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer Implements IToolBarDef.ItemCount
        Get
            ItemCount = 3
        End Get
    End Property

    ''' <summary>
    ''' Not wrapped in Try, so a missing name key raises an error to the host.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IToolBarDef.Name
        Get
            Name = ResMan.GetString("IDS_TOOLBARRAP_NAME")
        End Get
    End Property
End Class
End Namespace
