' A check box that, when toggled, writes a configured value into one field of its first bound row
' and then into every row reached from it through the tables' child relations, wherever that row's
' table has the field. Create reads the field name, the checked and unchecked values, the
' update_on_uncheck flag and an optional row request. BindData stores the bound rows, narrowed by
' that request when one is present. OnCheckedChanged starts the cascade from the first bound row
' only while the form is idle, and UpdateChildren walks the relation tree recursively, saving each
' row it writes. Unlike the other check boxes it has no data sender.
Imports System.Xml
Imports Welvoto.Topoforms.Engine.Binding.Class
Imports Welvoto.Topoforms.Engine.Binding.Info
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Tool

Imports Welvoto.Topoforms.Engine.API

#Region "Windows Imports"
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Collections
Imports System.Windows.Forms
#End Region

Namespace Control
  <ToolboxBitmapAttribute(GetType(System.Windows.Forms.CheckBox))> _
  Public Class CheckBoxCascade
    Inherits System.Windows.Forms.CheckBox
    Implements Welvoto.Topoforms.Engine.Data.IDataObject
    Implements Welvoto.Topoforms.Engine.Binding.Class.ICheckBox

#Region "Protected Members"
    ''' <summary>
    ''' Owner from Create, read by Workspace and BindingClass.
    ''' </summary>
    Protected m_pParent As IObject
    Protected m_pXmlElement As XmlElement
    ''' <summary>
    ''' Backing store for Identifier and Attribute, created empty in the constructor.
    ''' </summary>
    Protected m_pAttributes As Hashtable
    Protected m_bAlwaysDisabled As Boolean = False
    ''' <summary>
    ''' State exposed by the shadowing Enabled property; the base control's Enabled stays True.
    ''' </summary>
    Protected m_bEnabled As Boolean = True

    ''' <summary>
    ''' Optional helper that replaces incoming rows with those it derives from the first one.
    ''' </summary>
    Protected m_pRowRequest As Welvoto.Topoforms.Engine.Tool.IRowRequest
    ''' <summary>
    ''' Bound rows; the cascade always starts from element 0.
    ''' </summary>
    Protected m_pRows As IRow()

    ''' <summary>
    ''' Name of the column written in each row of the cascade; rows whose table lacks it are passed
    ''' through unwritten.
    ''' </summary>
    Protected m_sFieldToUpdate As String
    ''' <summary>
    ''' When False, unchecking writes nothing at all.
    ''' </summary>
    Protected m_bUpdateOnUnCheck As Boolean
    ''' <summary>
    ''' Values written on check and on uncheck respectively.
    ''' </summary>
    Protected m_svalChecked As String
    Protected m_svalUnChecked As String
#End Region

#Region "Constructors"
    Public Sub New()
      MyBase.New()

      m_pAttributes = New Hashtable
    End Sub

#End Region

#Region "ICheckBox"

    Public Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Data.IDataObject.Create
      m_pParent = Parent
      m_pXmlElement = XMLElement

      Dim pApi As New Engine.API.XML(XMLElement)

      ' recupero campo sorgente
      m_sFieldToUpdate = pApi.LoadTag("binding_field_name", "string", True, False, True, Nothing)

      ' Read as a Boolean, unlike the string tags around it.
      m_bUpdateOnUnCheck = pApi.LoadTag("update_on_uncheck", "Boolean", False, False, True, Nothing)

      ' recupero val
      m_svalChecked = pApi.LoadTag("val_checked", "string", True, False, True, Nothing)
      m_svalUnChecked = pApi.LoadTag("val_unchecked", "string", True, False, True, Nothing)

      ' creo le listener relations
      Call Me.CreateRequestRow(pApi.LoadReferenceTag("request_row_node", False, False, True))

      ' Starts empty so the toggle handler's early return applies until rows are bound.
      ReDim m_pRows(-1)
    End Sub

    Public Sub Destroy() Implements Data.IDataObject.Destroy
      Call UnbindData(Nothing, Binding.transactionAction.None)
    End Sub

    Public ReadOnly Property Identifier() As String Implements Data.IDataObject.Identifier
      Get
        If m_pAttributes.Contains("identifier") = True Then
          ' An identifier entry comes first, then a name entry, then the XML element's tag name.
          Return m_pAttributes.Item("identifier")
        End If

        If m_pAttributes.Contains("name") = True Then
          Return m_pAttributes.Item("name")
        End If

        Return m_pXmlElement.Name
      End Get
    End Property


    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Data.IDataObject.Attribute
      Get
        Try
          ' Missing keys and lookup errors both return the given default.
          If m_pAttributes.Contains(Name) = False Then
            Return [default]
          End If

          Return m_pAttributes.Item(Name)
        Catch ex As Exception
          Return [default]
        End Try
      End Get
    End Property
    Public Overridable ReadOnly Property Workspace() As Engine.Data.IWorkspace Implements Data.IDataObject.Workspace
      Get
        If m_pParent Is Nothing Then Return Nothing
        ' Nothing when there is no parent or the parent is not a data object; otherwise the
        ' parent's workspace.
        If TypeOf (m_pParent) Is Engine.Data.IDataObject = False Then Return Nothing
        Return CType(m_pParent, Engine.Data.IDataObject).Workspace
      End Get
    End Property


    '---------------------------------------------------------
    'Proc:	BindData 
    'Scope:	public
    'Desc:	Bind data in a object.
    '---------------------------------------------------------
    Public Function BindData(ByVal pRows() As IRow, Optional ByVal Behaviour As String = "") As Object Implements Binding.IDataReceiver.BindData
      ' An empty batch leaves the bound rows as they were. A row request maps only pRows(0);
      ' without one, the whole array is stored.
      If pRows.Length = 0 Then
        Return Nothing
      End If

      If m_pRowRequest Is Nothing = False Then
        m_pRows = m_pRowRequest.GetRows(pRows(0))
      Else
        m_pRows = pRows
      End If

      Return Nothing
    End Function
    Public Function BindNewData(ByVal pRows() As IRow) As Object Implements Binding.IDataReceiver.BindNewData
      ' Binds new data the same way, with no behaviour string.
      Return BindData(pRows, "")
    End Function

    '---------------------------------------------------------
    'Proc:	UnbindData 
    'Scope:	public
    'Desc:	Unbind data from a object.
    '---------------------------------------------------------
    Public Sub UnbindData(ByVal pRows() As IRow, ByVal eTransaction As Binding.transactionAction) Implements Binding.IDataReceiver.UnbindData
    End Sub

    '---------------------------------------------------------
    'Proc:	UpdateRow 
    'Scope:	public
    'Desc:	Called by the engine to update a row.
    '---------------------------------------------------------
    Public Sub UpdateRow(ByRef cancel As Boolean) Implements Binding.IDataReceiver.UpdateRow
    End Sub
    Public Sub UndoRow() Implements Binding.IDataReceiver.UndoRow
    End Sub
    Public Sub AddRow() Implements Binding.IDataReceiver.AddRow
    End Sub
    Public Sub CopyRow(ByVal pRowToCopy As IRow) Implements Binding.IDataReceiver.CopyRow
    End Sub

    '---------------------------------------------------------
    'Proc:	DeleteRow 
    'Scope:	public
    'Desc:	Called by the engine to delete a row.
    '---------------------------------------------------------
    Public Sub DeleteRow(ByRef cancel As Boolean) Implements Binding.IDataReceiver.DeleteRow
    End Sub

    Public Sub RefreshRow() Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.RefreshRow
    End Sub

    Public Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.GetInfoRow
      Return Nothing
    End Function


    Public Sub Locate() Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.Locate
    End Sub
    Public Sub AddToSelection() Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.AddToSelection
    End Sub
    Public Sub SetRelated(ByVal relatedRow As IRow) Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.SetRelated
    End Sub
    Public Function GetBindedRows() As IRow() Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.GetBindedRows
      ' Returns the stored array that BindData last set.
      Return m_pRows
    End Function
#End Region

#Region "New Properties"

    Public Property AlwaysDisabled() As Boolean Implements Binding.Type.IObject.AlwaysDisabled
      Get
        Return m_bAlwaysDisabled
      End Get
      Set(ByVal Value As Boolean)
        m_bAlwaysDisabled = Value
      End Set
    End Property

    Shadows Property Enabled() As Boolean
      Get
        Return m_bEnabled
      End Get
      Set(ByVal Value As Boolean)
        ' Static locals belong to each instance, so every control keeps its own captured colours
        ' and guard flag.
        Static pBackColor As Color
        Static pForeColor As Color
        Static bChanged As Boolean

        If pBackColor.IsEmpty = True Then
          pBackColor = Me.BackColor
          pForeColor = Me.ForeColor
        End If


        ' Ignores an assignment made while an earlier one is still running.
        If bChanged = True Then Return

        bChanged = True

        m_bEnabled = Value

        ' The base control stays enabled. AutoCheck off keeps clicks from changing Checked, and
        ' the fore colour marks the disabled state.
        MyBase.Enabled = True

        If m_bEnabled = True Then
          Me.BackColor = pBackColor
          Me.ForeColor = pForeColor

          MyBase.AutoCheck = True
        Else
          Me.ForeColor = Engine.App.ForeDisabledColor

          ' Disabling changes only the text colour; the original back colour is reapplied on
          ' enable.
          MyBase.AutoCheck = False
        End If

        Me.Invalidate()

        bChanged = False
      End Set
    End Property
#End Region

#Region "Protected Class Variables"

    Protected ReadOnly Property BindingClass() As Binding.Class.IClass
      Get
        ' A direct cast, so a parent that does not implement IClass throws here and in
        ' BindingInfo.
        Return CType(Me.m_pParent, Binding.Class.IClass)
      End Get
    End Property

    Protected ReadOnly Property BindingInfo() As Binding.Info.IField
      Get
        Return BindingClass.BindingInfo
      End Get
    End Property
#End Region

#Region "Events and Handlers"

    Protected Overrides Sub OnCheckedChanged(ByVal e As EventArgs)

      ' With no bound rows there is nothing to cascade from, so the method returns before the
      ' status test and even the base CheckedChanged event is not raised.
      If m_pRows Is Nothing = False Then
        If m_pRows.Length = 0 Then Return
      Else
        Return
      End If

      ' Kept so the Finally block restores the previous status even if a row update throws.
      Dim l_enumOldStatus As Engine.App.enumFormStatus = Engine.App.CurrentFormStatus

      Try
        ' Acts only when the form status is Other (no form activity). The status reads IsLoading while the cascade
        ' runs.
        If l_enumOldStatus = Engine.App.enumFormStatus.Other Then
          Welvoto.Topoforms.Engine.App.CurrentFormStatus = Welvoto.Topoforms.Engine.App.enumFormStatus.IsLoading

          MyBase.OnCheckedChanged(e)

          ' Only the first bound row roots the cascade; its table supplies the child relations to
          ' follow.
          Dim pRow As IRow = m_pRows(0)
          Dim pTable As ITable = pRow.Table

          ' aggiorno i figli
          If Me.Checked = True Then
            ' The hosting form is published to the application before any row is written.
            App.ParentForm = Me.FindForm
            Call UpdateChildren(pRow, pTable, True)
          Else
            ' Without update_on_uncheck, unchecking leaves the values written by an earlier check
            ' in place.
            If m_bUpdateOnUnCheck = True Then
              ' aggiorno la riga
              Call UpdateChildren(pRow, pTable, False)
            End If

          End If
        End If
      Catch ex As Exception
        Throw ex
      Finally
        Welvoto.Topoforms.Engine.App.CurrentFormStatus = l_enumOldStatus
      End Try
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Writes the chosen value when this row's table has the configured column, saves the row with
    ''' Update(False), then recurses into each child row of each child relation. Example: root A
    ''' with child rows B1 and B2, and C1 under B1, with the column only in the tables of A and C: A
    ''' is written, B1 and B2 are passed through, and C1 is written when B1 is visited.
    ''' </summary>
    Protected Sub UpdateChildren(ByVal pRow As IRow, ByVal pTable As ITable, ByVal bChecked As Boolean)
      ' aggiorno il figlio
      If pTable.Column(m_sFieldToUpdate) Is Nothing = False Then

        ' bChecked selects between the two configured strings, so the same field gets one value on
        ' check and the other on uncheck.
        If bChecked = True Then
          pRow.Item(m_sFieldToUpdate) = m_svalChecked
        Else
          pRow.Item(m_sFieldToUpdate) = m_svalUnChecked
        End If

        ' Each row is saved before its children are visited, so every parent is written ahead of
        ' its descendants.
        pRow.Update(False)
      End If

      ' richiamo per tutte le figlie ricorsivamente
      For Each pRelation As IRelation In CType(pTable, DataTable).ChildRelations
        ' The table is cast to DataTable to read its ChildRelations, so a table that is not one
        ' fails the cast. Child rows are then fetched by relation name.
        Dim pRows() As IRow = pRow.GetChildRows(pRelation.Name)
        For Each pTRow As IRow In pRows
          ' Each child passes its own table, so the column test is made again for every row in the
          ' tree.
          Call UpdateChildren(pTRow, pTRow.Table, bChecked)
        Next
      Next

    End Sub

    Protected Sub CreateRequestRow(ByVal pXMLElement As XmlElement)
      If pXMLElement Is Nothing Then
        Return
      End If

      Dim pXmlApi As New Engine.API.XML(pXMLElement)

      ' Instantiated from the referenced element's assembly and class names, then initialised with
      ' this control as parent and the same element.
      m_pRowRequest = pXmlApi.CreateInstance("assembly_name", "class_name", Nothing)

      If m_pRowRequest Is Nothing = False Then
        CType(m_pRowRequest, Engine.Data.IDataObject).Create(Me, pXMLElement)
      End If
    End Sub

#End Region


  End Class
End Namespace
