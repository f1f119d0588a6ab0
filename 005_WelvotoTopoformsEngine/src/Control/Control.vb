Imports Welvoto.Topoforms.Engine.Binding
Imports Welvoto.Topoforms.Engine.Data
Imports System.Collections.Generic
Imports Welvoto.Topoforms.Engine.Binding.[Class]
Imports Welvoto.Topoforms.Engine.Binding.Info
Imports Welvoto.Topoforms.Engine.Binding.Macro
Imports System.Xml
Imports System.Windows.Forms
Imports System.Drawing
Imports Welvoto.Topoforms.Engine.GUI
Imports Welvoto.Topoforms.Engine.API

Imports Welvoto.Topoforms.Engine.Tool
Imports System.Runtime.InteropServices
Imports Welvoto.Topoforms.Engine.Action

Namespace Control

    ''' <summary>
    ''' Class di controllo standard
    ''' </summary>
    ''' <remarks></remarks>
    <ToolboxBitmap(GetType(System.Windows.Forms.TabPage))> _
    Public Class TabPage
        Inherits System.Windows.Forms.TabPage
        Implements IContainer


#Region " ICanBeDisabled "
#End Region
#Region " IContainer "

#Region " Variables "
        ''' <param name="Parent">"00_IObject::Create"</param>
        ''' <param name="XMLElement">"00_IObject::Create"</param>
        ''' <summary>
        ''' Method called when the object is necessary
        ''' </summary>
        ''' <remarks>Once create</remarks>
        Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
            ' Only the parent and the XML are stored. Unlike the text box, the page creates no
            ' receiver or row request.
            m_pParent = Parent
            m_pXmlElement = XMLElement
        End Sub

        ''' <summary>
        ''' Method called when the object is unload
        ''' </summary>
        ''' <remarks>Once and time the file is opened in the application</remarks>
        Sub Destroy() Implements IObject.Destroy

        End Sub

        ''' <summary>
        ''' Return the name of the object, used to identify the object from others in the same container.
        ''' </summary>
        Public ReadOnly Property Identifier() As String Implements IObject.Identifier
            Get

                ' The identifier comes from the "identifier" attribute first, then "name", then
                ' the XML element name.
                If m_pAttributes.Contains("identifier") Then
                    Return CType(m_pAttributes("identifier"), String)

                ElseIf m_pAttributes.Contains("name") Then
                    Return CType(m_pAttributes("name"), String)

                End If

                ' This fallback needs Create to have run first, otherwise m_pXmlElement is
                ' Nothing.
                Return Me.m_pXmlElement.Name

            End Get
        End Property


        ''' <summary>
        ''' Return custom attributes
        ''' </summary>
        ''' <param name="Name">Custom attribute name</param>
        ''' <param name="default">Default value</param>
        Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
            Get
                ' A missing key or any error while reading returns the caller's default, so this
                ' getter never throws.
                Try
                    If Not Me.m_pAttributes.Contains(Name) Then
                        Return [default]
                    End If
                    Return Me.m_pAttributes(Name)
                Catch

                    Return [default]
                End Try
            End Get
        End Property


        ''' <summary>
        ''' Return the workspace
        ''' </summary>
        Public Overridable ReadOnly Property Workspace() As IWorkspace Implements Data.IDataObject.Workspace
            Get

                ' Only a parent that implements IDataObject supplies a workspace. Any other
                ' parent, or none, gives Nothing.
                If Me.m_pParent Is Nothing OrElse Not TypeOf (Me.m_pParent) Is Data.IDataObject Then Return Nothing

                Return CType(Me.m_pParent, Data.IDataObject).Workspace

            End Get
        End Property

#End Region
        ''' <param name="pRow">"01_IContainer::IsClassName"</param>
        ''' <summary>
        ''' Return True is the function "binddata" must be called
        ''' </summary>
        ''' <remarks></remarks>
        Public Overridable Function IsClassName(ByVal pRow As IRow) As Boolean Implements IContainer.IsClassName
            Return True
        End Function

        ''' <summary>
        ''' Return the name of the row class
        ''' </summary>
        Public ReadOnly Property RowClassName() As String Implements Welvoto.Topoforms.Engine.Control.IContainer.RowClassName
            Get
                Return String.Empty
            End Get
        End Property

        ''' <param name="pRows">"01_IContainer::BindData"</param>
        ''' <param name="Behaviour">"01_IContainer::BindData"</param>
        ''' <summary>
        ''' Return the row to commit (use NewRow to create it)
        ''' Assign a row to this
        ''' </summary>
        ''' <remarks></remarks>
        Public Overridable Function BindData(ByVal pRows() As IRow, Optional ByVal Behaviour As String = "") As Object Implements IContainer.BindData
            Throw New NotImplementedException
        End Function

        Public ReadOnly Property BindingObject() As Object Implements Welvoto.Topoforms.Engine.Control.IContainer.BindingObject
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property BindingClasses() As Object Implements Welvoto.Topoforms.Engine.Control.IContainer.BindingClasses
            Get
                Return Nothing
            End Get
        End Property

        ''' <param name="pRows">"01_IContainer::BindNewData"</param>
        ''' <summary>
        ''' Return the last row binded
        ''' Assign a row to this
        ''' </summary>
        ''' <remarks></remarks>
        Public Overridable Function BindNewData(ByVal pRows() As IRow) As Object Implements IContainer.BindNewData
            Throw New NotImplementedException
        End Function

        ''' <param name="pRows">"01_IContainer::UnbindData"</param>
        ''' <param name="eTransaction">"01_IContainer::UnbindData"</param>
        ''' <summary>
        ''' Unassign the row
        ''' </summary>
        ''' <remarks></remarks>
        Public Overridable Sub UnbindData(ByVal pRows() As IRow, ByVal eTransaction As Binding.transactionAction) Implements IContainer.UnbindData
            Throw New NotImplementedException
        End Sub

        ''' <summary>
        ''' Update row
        ''' </summary>
        ''' <remarks></remarks>
        Sub UpdateRow(ByRef cancel As Boolean) Implements IContainer.UpdateRow
            Throw New NotImplementedException
        End Sub

        ''' <summary>
        ''' Undo Row
        ''' </summary>
        ''' <remarks></remarks>
        Sub UndoRow() Implements IContainer.UndoRow
            Throw New NotImplementedException
        End Sub

        ''' <summary>
        ''' Add Row
        ''' </summary>
        ''' <remarks></remarks>
        Sub AddRow() Implements IContainer.AddRow
            Throw New NotImplementedException
        End Sub


        ''' <param name="pRowToCopy"></param>
        ''' <summary>
        ''' Copy row
        ''' </summary>
        ''' <remarks></remarks>
        Sub CopyRow(ByVal pRowToCopy As IRow) Implements IContainer.CopyRow
            Throw New NotImplementedException
        End Sub

        ''' <summary>
        ''' Delete row
        ''' </summary>
        ''' <remarks></remarks>
        Sub DeleteRow(ByRef cancel As Boolean) Implements IContainer.DeleteRow
            Throw New NotImplementedException
        End Sub

        ''' <summary>
        ''' Refresh row
        ''' </summary>
        ''' <remarks></remarks>
        Sub RefreshRow() Implements IContainer.RefreshRow
            Throw New NotImplementedException
        End Sub

        ''' <param name="name">"00_IObject::GetInfo"</param>
        ''' <summary>
        ''' Return information
        ''' </summary>
        ''' <param name="propagate">"00_IObject::GetInfo"</param>
        ''' <remarks></remarks>
        Public Overloads Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements IContainer.GetInfoRow
            Throw New NotImplementedException
        End Function


        ''' <summary>
        ''' Move to the row in bound
        ''' </summary>
        ''' <remarks></remarks>
        Sub Locate() Implements IContainer.Locate
            Throw New NotImplementedException
        End Sub


        ''' <summary>
        ''' Add all binded rows to selection
        ''' </summary>
        ''' <remarks></remarks>
        Sub AddToSelection() Implements IContainer.AddToSelection
            Throw New NotImplementedException
        End Sub


        ''' <param name="relatedRow"></param>
        ''' <summary>
        ''' Set related row
        ''' </summary>
        ''' <remarks></remarks>
        Sub SetRelated(ByVal relatedRow As IRow) Implements IContainer.SetRelated
            Throw New NotImplementedException
        End Sub


        ''' <summary>
        ''' Return all binded IRows
        ''' </summary>
        ''' <remarks></remarks>
        Public Function GetBindedRows() As Data.IRow() Implements IContainer.GetBindedRows
            ' This returns Nothing rather than an empty array, so callers must check for Nothing.
            Return Nothing
        End Function


#End Region

        ''' <summary>
        ''' Oggetto padre.
        ''' </summary>
        ''' <remarks></remarks>
        Protected m_pParent As IObject

        ''' <summary>
        ''' Xml del controllo.
        ''' </summary>
        ''' <remarks></remarks>
        Protected m_pXmlElement As XmlElement

        ''' <summary>
        ''' Hashtable Contenente tutti gli attributi e le relative coppie (nome,valore) presente nell’xml
        ''' </summary>
        ''' <remarks></remarks>
        Protected m_pAttributes As Hashtable


        ''' <summary>
        ''' Starts as True because a new page is shown until Visible is set to False.
        ''' </summary>
        Protected m_bVisible As Boolean = True

        Protected m_ParentTabControl As TabControl

        ''' <summary>
        ''' A value of -1 means the page has never been hidden through Visible.
        ''' </summary>
        Protected m_tabPageIndex As Integer = -1

        Protected m_bSelectedTab As Boolean = False

        ''' <summary>
        ''' The attribute table starts empty, so Identifier and Attribute fall back until entries
        ''' are added.
        ''' </summary>
        Public Sub New()
            m_pAttributes = New Hashtable
        End Sub


        Public Property Visible() As Boolean
            Get
                Return m_bVisible
            End Get
            Set(ByVal value As Boolean)
                If value = m_bVisible Then Exit Property
                ' Hiding removes the page from its tab control instead of using the base Visible
                ' flag, because a page left in TabPages keeps its tab header. The control and
                ' index are saved here for use when the page is shown again.
                If value = False Then
                    ' The page must be inside the engine's tab control when it is hidden. Parent
                    ' is converted to that type, and once the page is removed Parent becomes
                    ' Nothing.
                    m_ParentTabControl = Me.Parent

                    m_tabPageIndex = m_ParentTabControl.TabPages.IndexOf(Me)
                    ' This runs at most once for each tab control, because the flag is set
                    ' straight after the form is shown and hidden.
                    If Not m_ParentTabControl.tabControlShow Then
                        Me.FindForm.Show()
                        Me.FindForm.Hide()
                        m_ParentTabControl.tabControlShow = True
                    End If
                    m_ParentTabControl.TabPages.Remove(Me)
                Else
                    ' Showing again needs the earlier hide to have set m_ParentTabControl and
                    ' m_tabPageIndex. Every remaining page is stored in an array of this class, so
                    ' all sibling pages must be of this type.
                    Dim tp(m_ParentTabControl.TabPages.Count - 1) As TabPage
                    Dim i As Integer = 0
                    For i = 0 To m_ParentTabControl.TabPages.Count - 1
                        tp(i) = m_ParentTabControl.TabPages(i)
                    Next

                    ' The collection is cleared and rebuilt in order, so this page goes back at
                    ' its saved position.
                    m_ParentTabControl.TabPages.Clear()

                    ' The saved index is capped at the number of pages left. For example, with 3
                    ' pages left and a saved index of 5, the cap is 3 and the page goes last. With
                    ' 4 pages left and a saved index of 2, the order is pages 0 and 1, then this
                    ' page, then pages 2 and 3.
                    Dim tpIndex As Integer = CInt(IIf(m_tabPageIndex > tp.Length, tp.Length, m_tabPageIndex))

                    For i = 0 To tpIndex - 1
                        m_ParentTabControl.TabPages.Add(tp(i))
                    Next
                    m_ParentTabControl.TabPages.Add(Me)
                    For i = tpIndex To tp.Length - 1
                        m_ParentTabControl.TabPages.Add(tp(i))
                    Next

                    Refresh()
                End If
                ' Both hiding and showing move the selection back to the first tab.
                m_ParentTabControl.SelectedIndex = 0

                ' This is set last, so the getter only reports the new state after the tab
                ' collection has changed.
                m_bVisible = value
            End Set
        End Property

        Public Property TabSelected() As Boolean
            Get
                ' Parent is read again on every call while the page is shown. A hidden page uses
                ' the tab control saved when it was hidden.
                If m_bVisible Then m_ParentTabControl = Me.Parent

                If m_ParentTabControl.SelectedTab Is Me Then
                    Return True
                Else
                    Return False
                End If
            End Get
            Set(ByVal value As Boolean)
                If m_bVisible Then m_ParentTabControl = Me.Parent
                Dim i As Integer = 0
                ' This is a linear search by reference. If the page is not in the collection, the
                ' selection stays as it was.
                For i = 0 To m_ParentTabControl.TabPages.Count - 1
                    If m_ParentTabControl.TabPages.Item(i) Is Me Then
                        m_ParentTabControl.SelectedIndex = i
                        Exit For
                    End If
                Next
            End Set
        End Property

    End Class

    ''' <summary>
    ''' The text box keeps a set of bound rows and forwards them to an optional receiver each time
    ''' the field validates. An optional row request can replace incoming rows with rows of its own.
    ''' </summary>
    <ToolboxBitmap(GetType(System.Windows.Forms.TextBox))> _
    Public Class TextBox
        Inherits System.Windows.Forms.TextBox
        Implements ITextBox

#Region " ICanBeDisabled "

#End Region


        ''' <summary>
        ''' Oggetto Padre.
        ''' </summary>
        ''' <remarks></remarks>
        Protected m_pParent As IObject

        ''' <summary>
        ''' Xml del controllo.
        ''' </summary>
        ''' <remarks></remarks>
        Protected m_pXmlElement As XmlElement

        ''' <summary>
        ''' Hashtable Contenente tutti gli attributi e le relative coppie (nome,valore) presente nell’xml
        ''' </summary>
        ''' <remarks></remarks>
        Protected m_pAttributes As Hashtable

        Private m_bAlwaysDisabled As Boolean = False

        Protected m_pDataSender As IDataReceiver = Nothing

        Protected m_pRowRequest As IRowRequest

        Protected m_pRows() As IRow


        Public Sub New()
            m_pAttributes = New Hashtable
        End Sub


#Region " IObject "

#Region " Variables "


        ''' <param name="Parent">"00_IObject::Create"</param>
        ''' <param name="XMLElement">"00_IObject::Create"</param>
        ''' <summary>
        ''' Method called when the object is necessary
        ''' </summary>
        ''' <remarks>Once create</remarks>
        Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
            m_pParent = Parent
            m_pXmlElement = XMLElement
            Dim pXML As New API.XML(XMLElement)

            ' If the XML has no "data_sender_node" reference, CreateDataSender exits early and
            ' m_pDataSender stays Nothing.
            Me.CreateDataSender(pXML.LoadReferenceTag("data_sender_node", False, False, True))

            ' If the XML has no "request_row_node" reference, m_pRowRequest stays Nothing and
            ' bound rows are used as given.
            Me.CreateRequestRow(pXML.LoadReferenceTag("request_row_node", False, False, True))

            ' This starts with an empty array rather than Nothing, so GetBindedRows returns an
            ' empty set before any binding.
            ReDim m_pRows(-1)
        End Sub

        ''' <summary>
        ''' Method called when the object is unload
        ''' </summary>
        ''' <remarks>Once and time the file is opened in the application</remarks>
        Sub Destroy() Implements IObject.Destroy
            ' The arguments are ignored by UnbindData; this call only clears the bound rows.
            UnbindData(Nothing, Binding.transactionAction.None)
        End Sub

        ''' <summary>
        ''' Return the name of the object, used to identify the object from others in the same container.
        ''' </summary>
        Public ReadOnly Property Identifier() As String Implements IObject.Identifier
            Get
                If m_pAttributes.Contains("identifier") Then
                    Return CType(m_pAttributes("identifier"), String)
                ElseIf m_pAttributes.Contains("name") Then
                    Return CType(m_pAttributes("name"), String)
                End If
                Return Me.m_pXmlElement.Name
            End Get
        End Property


        ''' <summary>
        ''' Return custom attributes
        ''' </summary>
        ''' <param name="Name">Custom attribute name</param>
        ''' <param name="default">Default value</param>
        Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
            Get
                Try
                    If Not Me.m_pAttributes.Contains(Name) Then
                        Return [default]
                    End If
                    Return Me.m_pAttributes(Name)
                Catch

                    Return [default]
                End Try
            End Get
        End Property


        ''' <summary>
        ''' Return the workspace
        ''' </summary>
        Public Overridable ReadOnly Property Workspace() As IWorkspace Implements Data.IDataObject.Workspace
            Get
                If Me.m_pParent Is Nothing OrElse Not TypeOf (Me.m_pParent) Is Data.IDataObject Then Return Nothing
                Return CType(Me.m_pParent, Data.IDataObject).Workspace
            End Get
        End Property

#End Region

#End Region

#Region " IContainer "

        Public Function BindData(ByVal pRows() As IRow, Optional ByVal Behaviour As String = "") As Object Implements ITextBox.BindData
            ' An empty array leaves the current binding as it is. pRows must not be Nothing,
            ' because Length is read directly.
            If pRows.Length = 0 Then Return Nothing

            If Not Me.m_pRowRequest Is Nothing Then
                ' Only the first incoming row is passed to the row request, and its result
                ' replaces the whole binding.
                m_pRows = Me.m_pRowRequest.GetRows(pRows(0))
            Else
                m_pRows = pRows
            End If

            Return Nothing
        End Function


        Public Function BindNewData(ByVal pRows() As IRow) As Object Implements ITextBox.BindNewData
            ' This behaves the same as BindData: an empty input keeps the previous rows.
            If pRows.Length = 0 Then Return Nothing

            If Not Me.m_pRowRequest Is Nothing Then
                m_pRows = Me.m_pRowRequest.GetRows(pRows(0))
            Else
                m_pRows = pRows
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Unassign the row
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub UnbindData(ByVal pRows() As IRow, ByVal eTransaction As Binding.transactionAction) Implements ITextBox.UnbindData
            ' The arguments are not read, so any unbind drops every bound row.
            ReDim m_pRows(-1)
        End Sub


        ''' <summary>
        ''' Update row
        ''' </summary>
        ''' <remarks></remarks>
        Sub UpdateRow(ByRef cancel As Boolean) Implements ITextBox.UpdateRow

        End Sub

        ''' <summary>
        ''' Undo Row
        ''' </summary>
        ''' <remarks></remarks>
        Sub UndoRow() Implements ITextBox.UndoRow
        End Sub

        ''' <summary>
        ''' Add Row
        ''' </summary>
        ''' <remarks></remarks>
        Sub AddRow() Implements ITextBox.AddRow
        End Sub


        ''' <param name="pRowToCopy"></param>
        ''' <summary>
        ''' Copy row
        ''' </summary>
        ''' <remarks></remarks>
        Sub CopyRow(ByVal pRowToCopy As IRow) Implements ITextBox.CopyRow
        End Sub

        ''' <summary>
        ''' Delete row
        ''' </summary>
        ''' <remarks></remarks>
        Sub DeleteRow(ByRef cancel As Boolean) Implements ITextBox.DeleteRow
        End Sub

        ''' <summary>
        ''' Refresh row
        ''' </summary>
        ''' <remarks></remarks>
        Sub RefreshRow() Implements ITextBox.RefreshRow
        End Sub

        ''' <param name="name">"00_IObject::GetInfo"</param>
        ''' <param name="params">"00_IObject::GetInfo"</param>
        ''' <summary>
        ''' Return information
        ''' </summary>
        ''' <param name="propagate">"00_IObject::GetInfo"</param>
        ''' <remarks></remarks>
        Public Overloads Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements ITextBox.GetInfoRow
            Return Nothing
        End Function

        ''' <summary>
        ''' Move to the row in bound
        ''' </summary>
        ''' <remarks></remarks>
        Sub Locate() Implements ITextBox.Locate
            ' NOP
        End Sub


        ''' <summary>
        ''' Add all binded rows to selection
        ''' </summary>
        ''' <remarks></remarks>
        Sub AddToSelection() Implements ITextBox.AddToSelection
            ' NOP
        End Sub

        ''' <param name="relatedRow"></param>
        ''' <summary>
        ''' Set related row
        ''' </summary>
        ''' <remarks></remarks>
        Sub SetRelated(ByVal relatedRow As IRow) Implements ITextBox.SetRelated
            'NOP
        End Sub

        ''' <summary>
        ''' Return all binded IRows
        ''' </summary>
        ''' <remarks></remarks>
        Public Function GetBindedRows() As Data.IRow() Implements ITextBox.GetBindedRows
            ' This returns the live array, not a copy.
            Return m_pRows
        End Function

#End Region


#Region " Binding properties "

        Public Property AlwaysDisabled() As Boolean Implements ITextBox.AlwaysDisabled
            Get
                Return Me.m_bAlwaysDisabled
            End Get
            Set(ByVal Value As Boolean)
                Me.m_bAlwaysDisabled = Value
            End Set
        End Property

#End Region

#Region " Validated "

        Protected Overrides Sub OnValidated(ByVal e As System.EventArgs)
            ' The base call comes first, so Validated event handlers run before the rows are
            ' forwarded.
            MyBase.OnValidated(e)

            ' m_pRows can be Nothing if the row request returned Nothing.
            If Me.m_pRows Is Nothing Or Me.m_pDataSender Is Nothing Then Exit Sub

            ' An empty binding sends nothing, so leaving the field before any rows are bound has
            ' no effect.
            If Me.m_pRows.Length > 0 Then
                ' The full bound set is forwarded with an empty behaviour each time validation
                ' succeeds, not only when the text has changed.
                Me.m_pDataSender.BindData(Me.m_pRows, "")
            End If


        End Sub

#End Region

        ''' <summary>
        ''' Creazione del control sender 
        ''' </summary>
        ''' <param name="pXMLElement">Xml field</param>
        Protected Sub CreateDataSender(ByVal pXMLElement As XmlElement)

            ' A missing node means no receiver, and OnValidated then does nothing.
            If pXMLElement Is Nothing Then Exit Sub

            Dim pXML As New API.XML(pXMLElement)

            ' The assembly and class are read from the "assembly_name" and "class_name" attributes
            ' of this node. A class that does not implement IDataReceiver makes CType throw.
            Me.m_pDataSender = CType(pXML.CreateInstance("assembly_name", "class_name", Nothing), IDataReceiver)

            ' The receiver is given this text box as its parent and the same node as its XML.
            If Not Me.m_pDataSender Is Nothing Then Me.m_pDataSender.Create(Me, pXMLElement)

        End Sub

        ''' <summary>
        ''' Creazione del control sender 
        ''' </summary>
        ''' <param name="pXMLElement">Xml field</param>
        Protected Sub CreateRequestRow(ByVal pXMLElement As XmlElement)

            If pXMLElement Is Nothing Then Exit Sub

            Dim pXML As New API.XML(pXMLElement)

            ' A class that does not implement IRowRequest makes CType throw.
            Me.m_pRowRequest = CType(pXML.CreateInstance("assembly_name", "class_name", Nothing), IRowRequest)

            ' The row request is given this text box as its parent, so it can reach its bindings.
            If Not Me.m_pRowRequest Is Nothing Then Me.m_pRowRequest.Create(Me, pXMLElement)

        End Sub


        ''' <summary>
        ''' Return the IClass.
        ''' </summary>
        ''' <remarks></remarks>
        Protected ReadOnly Property BindingClass() As IClass
            Get
                ' The parent must implement IClass or the conversion throws; a parent of Nothing
                ' gives Nothing.
                Return CType(Me.m_pParent, IClass)
            End Get
        End Property


        ''' <summary>
        ''' Return the IField.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property BindingInfo() As IField
            Get
                ' This needs a parent of type IClass whose BindingInfo is an IField.
                Return CType(Me.BindingClass.BindingInfo, IField)
            End Get
        End Property

    End Class


End Namespace
