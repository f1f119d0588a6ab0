' Defines an ArcMap toolbar by implementing IToolBarDef. The host reads Name and Caption, takes
' ItemCount, then calls GetItemInfo once per position to learn which command sits there. The
' shared registration methods run when the assembly is registered for COM. They add the class to,
' or remove it from, the MxCommandBars category, which is how the host finds the toolbar.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI

Namespace ExtensionJALTERIA
<ComClass("099d3475-cb84-4e06-8fae-af5f60d6ba8b", "0fa1fa98-412f-4977-a097-2dd4d5cb6589", "b6ec02a2-8f71-4d9c-9bbb-f18f7228f1b3")> _
Public Class ToolbarINT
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
    ''' "%1" in the caption template is replaced by the extended version text. If the version call
    ''' or the resource lookup throws, the fixed caption "TopoForms" is used instead.
    ''' </summary>
    Public ReadOnly Property Caption() As String Implements IToolBarDef.Caption
        Get
            Try
                Dim lTtVersionEx As String = Welvoto.Topoforms.Engine.App.GetTopoFormsVersionExtended()
                Caption = ResMan.GetString("IDS_TOOLBARINT_CAPTION").Replace("%1", lTtVersionEx)
            Catch
                Caption = "TopoForms"
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The host asks for positions 0 to ItemCount - 1. Group False means no separator is drawn
    ''' before the item.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements IToolBarDef.GetItemInfo
        Select Case pos
            Case 0 : itemDef.ID = "Welvoto.Topoforms.ExtensionJALTERIA.Intervention"
                itemDef.Group = False
            Case 1 : itemDef.ID = "Welvoto.Topoforms.ExtensionJALTERIA.InterventionPlanifier"
                itemDef.Group = False
            Case 2 : itemDef.ID = "Welvoto.Topoforms.ExtensionJALTERIA.InterventionModifier"
                itemDef.Group = False
        End Select
    End Sub

    ''' <summary>
    ''' Must equal the number of cases in GetItemInfo; a larger value would leave itemDef unfilled
    ''' for the extra positions.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer Implements IToolBarDef.ItemCount
        Get
            ItemCount = 3
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IToolBarDef.Name
        Get
            Name = ResMan.GetString("IDS_TOOLBARINT_NAME")
        End Get
    End Property
End Class
End Namespace
