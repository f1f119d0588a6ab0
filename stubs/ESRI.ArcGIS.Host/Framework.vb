' Stand-in for ArcMap/ArcObjects (ESRI.ArcGIS.Framework): the application, its document's
' command bars and status bar, as the project's code reaches them. ArcMap itself is not here;
' MxApplication (ArcMapUI) plays its part.
Imports System.Reflection
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI

Namespace ESRI.ArcGIS.Framework

    Public Interface IApplication
        ReadOnly Property Document() As IDocument
        Property CurrentTool() As ICommandItem
        ReadOnly Property StatusBar() As IStatusBar
        ReadOnly Property hWnd() As Integer
        Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As IExtension
    End Interface

    Public Interface IDocument
        ReadOnly Property CommandBars() As ICommandBars
        ReadOnly Property Parent() As IApplication
    End Interface

    Public Interface ICommandItem
        ReadOnly Property Command() As ICommand
        ReadOnly Property Name() As String
    End Interface

    Public Interface ICommandBar
    End Interface

    Public Interface ICommandBars
        ''' <summary>A UID (GUID or ProgId of the class) or the command's name; creates the item
        ''' from the loaded classes unless noCreate.</summary>
        Function Find(ByVal identifier As Object, Optional ByVal noRecurse As Boolean = False, Optional ByVal noCreate As Boolean = False) As ICommandItem
    End Interface

    Public Interface IAnimationProgressor
        Sub Show()
        Sub Hide()
    End Interface

    Public Interface IStatusBar
        Property Message(ByVal pane As Integer) As String
        ReadOnly Property ProgressAnimation() As IAnimationProgressor
    End Interface

    ''' <summary>Finds a loaded class by a UID's GUID or ProgId, as COM activation would.</summary>
    Friend Module ClassFinder
        ''' <summary>A UIDClass holding the identifier's value (a UID or a GUID/ProgId string).</summary>
        Friend Function Identifier(ByVal uid As Object) As UIDClass
            Dim u As New UIDClass
            u.Value = If(TypeOf uid Is IUID, CType(uid, IUID).Value, uid)
            Return u
        End Function

        Friend Function FindType(ByVal uid As Object) As Type
            Dim u As UIDClass = Identifier(uid)
            ' Classes are looked up among the assemblies already loaded in the process, not
            ' through COM registration as in ArcMap; the first concrete class with a parameterless
            ' constructor that matches the GUID or ProgId is used.
            For Each a As [Assembly] In AppDomain.CurrentDomain.GetAssemblies()
                Dim types() As Type
                Try
                    types = a.GetTypes()
                Catch ex As ReflectionTypeLoadException
                    types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
                End Try
                For Each t As Type In types
                    If t.IsClass AndAlso Not t.IsAbstract AndAlso t.GetConstructor(Type.EmptyTypes) IsNot Nothing AndAlso u.Matches(t) Then Return t
                Next
            Next
            Return Nothing
        End Function
    End Module

    ''' <summary>A command on a command bar: also the command itself, as the code casts it.</summary>
    Public Class CommandItem
        Implements ICommandItem, ICommand

        Private ReadOnly m_command As ICommand

        Public Sub New(ByVal command As ICommand)
            m_command = command
        End Sub

        Public ReadOnly Property Command() As ICommand Implements ICommandItem.Command
            Get
                Return m_command
            End Get
        End Property

        Public ReadOnly Property Name() As String Implements ICommandItem.Name, ICommand.Name
            Get
                Return m_command.Name
            End Get
        End Property

        Public ReadOnly Property Bitmap() As Integer Implements ICommand.Bitmap
            Get
                Return m_command.Bitmap
            End Get
        End Property

        Public ReadOnly Property Caption() As String Implements ICommand.Caption
            Get
                Return m_command.Caption
            End Get
        End Property

        Public ReadOnly Property Category() As String Implements ICommand.Category
            Get
                Return m_command.Category
            End Get
        End Property

        Public ReadOnly Property Checked() As Boolean Implements ICommand.Checked
            Get
                Return m_command.Checked
            End Get
        End Property

        Public ReadOnly Property Enabled() As Boolean Implements ICommand.Enabled
            Get
                Return m_command.Enabled
            End Get
        End Property

        Public ReadOnly Property HelpContextID() As Integer Implements ICommand.HelpContextID
            Get
                Return m_command.HelpContextID
            End Get
        End Property

        Public ReadOnly Property HelpFile() As String Implements ICommand.HelpFile
            Get
                Return m_command.HelpFile
            End Get
        End Property

        Public ReadOnly Property Message() As String Implements ICommand.Message
            Get
                Return m_command.Message
            End Get
        End Property

        Public ReadOnly Property Tooltip() As String Implements ICommand.Tooltip
            Get
                Return m_command.Tooltip
            End Get
        End Property

        Public Sub OnClick() Implements ICommand.OnClick
            m_command.OnClick()
        End Sub

        Public Sub OnCreate(ByVal hook As Object) Implements ICommand.OnCreate
            m_command.OnCreate(hook)
        End Sub
    End Class

    ''' <summary>A toolbar made from a toolbar definition; its items are found with Find.</summary>
    Public Class CommandBar
        Implements ICommandItem, ICommandBar

        Private ReadOnly m_definition As IToolBarDef

        Public Sub New(ByVal definition As IToolBarDef)
            m_definition = definition
        End Sub

        Public ReadOnly Property Definition() As IToolBarDef
            Get
                Return m_definition
            End Get
        End Property

        Public ReadOnly Property Command() As ICommand Implements ICommandItem.Command
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Name() As String Implements ICommandItem.Name
            Get
                Return m_definition.Name
            End Get
        End Property
    End Class

    ''' <summary>The document's commands and toolbars. An item is made the first time it is
    ''' found by its class (as ArcMap makes registered commands): the command's OnCreate gets the
    ''' application.</summary>
    Public Class CommandBars
        Implements ICommandBars

        Private ReadOnly m_application As IApplication
        Private ReadOnly m_items As New List(Of ICommandItem)
        Private ReadOnly m_types As New List(Of Type)

        Public Sub New(ByVal application As IApplication)
            m_application = application
        End Sub

        Public Function Find(ByVal identifier As Object, Optional ByVal noRecurse As Boolean = False, Optional ByVal noCreate As Boolean = False) As ICommandItem Implements ICommandBars.Find
            If TypeOf identifier Is String Then
                For Each item As ICommandItem In m_items
                    If item.Name = CStr(identifier) Then Return item
                Next
                Return Nothing
            End If
            Dim u As UIDClass = ClassFinder.Identifier(identifier)
            For i As Integer = 0 To m_types.Count - 1
                If u.Matches(m_types(i)) Then Return m_items(i)
            Next
            If noCreate Then Return Nothing
            Dim t As Type = FindType(identifier)
            If t Is Nothing Then Return Nothing
            Dim instance As Object = Activator.CreateInstance(t)
            Dim created As ICommandItem
            If TypeOf instance Is IToolBarDef Then
                created = New CommandBar(CType(instance, IToolBarDef))
            ElseIf TypeOf instance Is ICommand Then
                CType(instance, ICommand).OnCreate(m_application)
                created = New CommandItem(CType(instance, ICommand))
            Else
                Return Nothing
            End If
            m_types.Add(t)
            m_items.Add(created)
            Return created
        End Function
    End Class

    Public Class StatusBar
        Implements IStatusBar, IAnimationProgressor

        Private ReadOnly m_messages As New Dictionary(Of Integer, String)

        ''' <summary>
        ''' Messages are only kept per pane in a dictionary and nothing is displayed, unlike ArcMap,
        ''' which shows the text in the status bar; reading a pane that was never set gives Nothing.
        ''' </summary>
        Public Property Message(ByVal pane As Integer) As String Implements IStatusBar.Message
            Get
                Dim s As String = Nothing
                m_messages.TryGetValue(pane, s)
                Return s
            End Get
            Set(ByVal value As String)
                m_messages(pane) = value
            End Set
        End Property

        Public ReadOnly Property ProgressAnimation() As IAnimationProgressor Implements IStatusBar.ProgressAnimation
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' Show and Hide do nothing in this stub, unlike ArcMap, which shows and hides the status
        ''' bar's progress animation.
        ''' </summary>
        Public Sub Show() Implements IAnimationProgressor.Show
        End Sub

        Public Sub Hide() Implements IAnimationProgressor.Hide
        End Sub
    End Class

End Namespace
