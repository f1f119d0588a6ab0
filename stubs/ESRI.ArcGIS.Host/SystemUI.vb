' Stand-in for ArcMap/ArcObjects (ESRI.ArcGIS.SystemUI): the command, tool and toolbar
' interfaces the project implements and the host calls. Only the members the callers use.

Namespace ESRI.ArcGIS.SystemUI

    Public Enum esriCmdBarType
        esriCmdBarTypeToolbar = 0
        esriCmdBarTypeMenu = 1
        esriCmdBarTypeShortcutMenu = 2
    End Enum

    Public Interface ICommand
        ReadOnly Property Bitmap() As Integer
        ReadOnly Property Caption() As String
        ReadOnly Property Category() As String
        ReadOnly Property Checked() As Boolean
        ReadOnly Property Enabled() As Boolean
        ReadOnly Property HelpContextID() As Integer
        ReadOnly Property HelpFile() As String
        ReadOnly Property Message() As String
        ReadOnly Property Name() As String
        ReadOnly Property Tooltip() As String
        Sub OnClick()
        Sub OnCreate(ByVal hook As Object)
    End Interface

    Public Interface ITool
        ReadOnly Property Cursor() As Integer
        Function Deactivate() As Boolean
        Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
        Sub OnDblClick()
        Sub OnKeyDown(ByVal keyCode As Integer, ByVal Shift As Integer)
        Sub OnKeyUp(ByVal keyCode As Integer, ByVal Shift As Integer)
        Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Sub Refresh(ByVal hDC As Integer)
    End Interface

    ''' <summary>Told by a tool control when the user has finished with it.</summary>
    Public Interface ICompletionNotify
        Sub SetComplete()
    End Interface

    ''' <summary>A command that shows its own window control on a toolbar.</summary>
    Public Interface IToolControl
        ReadOnly Property hWnd() As Integer
        Function OnDrop(ByVal barType As esriCmdBarType) As Boolean
        Sub OnFocus(ByVal complete As ICompletionNotify)
    End Interface

    ''' <summary>Filled by a toolbar definition: ID is the ProgId or GUID of the command.</summary>
    Public Interface IItemDef
        Property ID() As String
        Property Group() As Boolean
    End Interface

    Public Interface IToolBarDef
        ReadOnly Property Caption() As String
        ReadOnly Property ItemCount() As Integer
        ReadOnly Property Name() As String
        Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef)
    End Interface

End Namespace
