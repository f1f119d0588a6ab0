' Stand-in for ArcMap/ArcObjects (ESRI.ArcGIS.ADF.BaseClasses and ESRI.ArcGIS.ADF.CATIDs): the
' base classes the project's commands and tools inherit, and the component category
' registration, which has nothing to register into here.
Imports ESRI.ArcGIS.SystemUI

Namespace ESRI.ArcGIS.ADF.BaseClasses

    ''' <summary>ICommand over the protected fields a derived command fills in its constructor.</summary>
    Public MustInherit Class BaseCommand
        Implements ICommand

        Protected m_bitmap As System.Drawing.Bitmap
        Protected m_caption As String
        Protected m_category As String
        Protected m_enabled As Boolean = True
        Protected m_message As String
        Protected m_name As String
        Protected m_toolTip As String

        Public ReadOnly Property Bitmap() As Integer Implements ICommand.Bitmap
            Get
                If m_bitmap Is Nothing Then Return 0
                Try
                    Return m_bitmap.GetHbitmap().ToInt32()
                Catch
                    Return 0
                End Try
            End Get
        End Property

        Public ReadOnly Property Caption() As String Implements ICommand.Caption
            Get
                Return m_caption
            End Get
        End Property

        Public ReadOnly Property Category() As String Implements ICommand.Category
            Get
                Return m_category
            End Get
        End Property

        ''' <summary>
        ''' Always False and not overridable, unlike ArcObjects' BaseCommand, where a derived
        ''' command can override Checked to show itself pressed.
        ''' </summary>
        Public ReadOnly Property Checked() As Boolean Implements ICommand.Checked
            Get
                Return False
            End Get
        End Property

        Public Overridable ReadOnly Property Enabled() As Boolean Implements ICommand.Enabled
            Get
                Return m_enabled
            End Get
        End Property

        Public ReadOnly Property HelpContextID() As Integer Implements ICommand.HelpContextID
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property HelpFile() As String Implements ICommand.HelpFile
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Message() As String Implements ICommand.Message
            Get
                Return m_message
            End Get
        End Property

        Public ReadOnly Property Name() As String Implements ICommand.Name
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property Tooltip() As String Implements ICommand.Tooltip
            Get
                Return m_toolTip
            End Get
        End Property

        Public MustOverride Sub OnClick() Implements ICommand.OnClick
        Public MustOverride Sub OnCreate(ByVal hook As Object) Implements ICommand.OnCreate
    End Class

    ''' <summary>A command that also takes the map's mouse and key events while it is the current tool.</summary>
    Public MustInherit Class BaseTool
        Inherits BaseCommand
        Implements ITool

        Public Overridable ReadOnly Property Cursor() As Integer Implements ITool.Cursor
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Deactivate and the key, double-click and refresh handlers are not overridable here, so a
        ''' derived tool can change only Cursor and the three mouse handlers. ArcObjects' BaseTool
        ''' lets it override these too.
        ''' </summary>
        Public Function Deactivate() As Boolean Implements ITool.Deactivate
            Return True
        End Function

        Public Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean Implements ITool.OnContextMenu
            Return False
        End Function

        Public Sub OnDblClick() Implements ITool.OnDblClick
        End Sub

        Public Sub OnKeyDown(ByVal keyCode As Integer, ByVal Shift As Integer) Implements ITool.OnKeyDown
        End Sub

        Public Sub OnKeyUp(ByVal keyCode As Integer, ByVal Shift As Integer) Implements ITool.OnKeyUp
        End Sub

        Public Overridable Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements ITool.OnMouseDown
        End Sub

        Public Overridable Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements ITool.OnMouseMove
        End Sub

        Public Overridable Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements ITool.OnMouseUp
        End Sub

        Public Sub Refresh(ByVal hDC As Integer) Implements ITool.Refresh
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.ADF.CATIDs

    ' Component category registration writes COM registry keys on Windows; here the host finds
    ' commands, toolbars and extensions among the loaded classes by GUID or ProgId, so these
    ' have nothing to do.

    Public NotInheritable Class MxCommands
        Public Shared Sub Register(ByVal regKey As String)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
        End Sub
    End Class

    Public NotInheritable Class MxCommandBars
        Public Shared Sub Register(ByVal regKey As String)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
        End Sub
    End Class

    Public NotInheritable Class MxExtension
        Public Shared Sub Register(ByVal regKey As String)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
        End Sub
    End Class

End Namespace
