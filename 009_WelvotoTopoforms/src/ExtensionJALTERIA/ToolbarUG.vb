' Defines the largest toolbar shown here, six commands, through IToolBarDef. Shared COM
' registration methods add the class to, or remove it from, the MxCommandBars category so the host
' can find it. The host reads Name and Caption, then calls GetItemInfo for each position below
' ItemCount.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI

Namespace ExtensionJALTERIA
<ComClass("25d70cb0-cecc-4e67-8d9a-663f988e6b3e", "88bc6aaf-77c3-446d-a0d1-3ec72580bf69", "580d1080-5f0f-4409-ac98-98d77be9cad5")> _
Public Class ToolbarUG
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
    ''' "%1" in the resource caption becomes the extended version text. If either call fails, the
    ''' caption falls back to "TopoForms".
    ''' </summary>
    Public ReadOnly Property Caption() As String Implements IToolBarDef.Caption
        Get
            Try
                Dim lTtVersionEx As String = Welvoto.Topoforms.Engine.App.GetTopoFormsVersionExtended()
                Caption = ResMan.GetString("IDS_TOOLBARUG_CAPTION").Replace("%1", lTtVersionEx)
            Catch
                Caption = "TopoForms"
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Positions 0 to 5 each map to one command ProgID, and the case order sets the button order.
    ''' Group is False for all six, so no separators are drawn. Any other position leaves itemDef
    ''' unchanged.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements IToolBarDef.GetItemInfo
        Select Case pos
            Case 0 : itemDef.ID = "Welvoto.Topoforms.ExtensionJALTERIA.UGArbreCreer"
                itemDef.Group = False
            Case 1 : itemDef.ID = "Welvoto.Topoforms.ExtensionJALTERIA.UGSelectionCreer"
                itemDef.Group = False
            Case 2 : itemDef.ID = "Welvoto.Topoforms.ExtensionJALTERIA.UGModifier"
                itemDef.Group = False
            Case 3 : itemDef.ID = "Welvoto.Topoforms.ExtensionJALTERIA.UGFusionner"
                itemDef.Group = False
            Case 4 : itemDef.ID = "Welvoto.Topoforms.ExtensionJALTERIA.UGDecouper"
                itemDef.Group = False
            Case 5 : itemDef.ID = "Welvoto.Topoforms.ExtensionJALTERIA.UGConsulter"
                itemDef.Group = False
        End Select
    End Sub

    ''' <summary>
    ''' Must stay at 6 to match the cases in GetItemInfo. Adding a case without raising this count
    ''' hides the new button, and raising it without a case leaves a position unfilled.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer Implements IToolBarDef.ItemCount
        Get
            ItemCount = 6
        End Get
    End Property

    ''' <summary>
    ''' Unlike Caption, this property has no fallback, so a failed lookup raises an error to the
    ''' caller.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IToolBarDef.Name
        Get
            Name = ResMan.GetString("IDS_TOOLBARUG_NAME")
        End Get
    End Property
End Class
End Namespace
