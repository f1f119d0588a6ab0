' A check box that adds or removes data rows as it is checked or unchecked, on top of the binding
' behaviour of the plain check box. Create may build three helpers from referenced XML elements: a
' data sender, a row request that narrows incoming rows, and a row creator that both makes rows
' and finds the rows to remove. BindData stores the bound rows. A toggle while the form is idle
' asks the row creator to create a row from the first bound row on check, or to delete the rows it
' finds for that row on uncheck, and then pushes the bound rows to the data sender. Create must
' run before binding or toggling.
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
  Public Class CheckBoxAddDelete
    Inherits System.Windows.Forms.CheckBox
    Implements Welvoto.Topoforms.Engine.Data.IDataObject
    Implements Welvoto.Topoforms.Engine.Binding.Class.ICheckBox

#Region "Protected Members"
    ''' <summary>
    ''' Owner passed to Create; Workspace and BindingClass both read through it.
    ''' </summary>
    Protected m_pParent As IObject
    Protected m_pXmlElement As XmlElement
    ''' <summary>
    ''' Backing store for Identifier and Attribute; the constructor creates it empty.
    ''' </summary>
    Protected m_pAttributes As Hashtable
    Protected m_bAlwaysDisabled As Boolean = False
    ''' <summary>
    ''' Enabled state reported by the shadowing Enabled property, kept apart from the base control's
    ''' Enabled, which stays True.
    ''' </summary>
    Protected m_bEnabled As Boolean = True

    ''' <summary>
    ''' Receives the bound rows at the end of each handled toggle; stays Nothing without a
    ''' data_sender_node reference.
    ''' </summary>
    Protected m_pDataSender As Welvoto.Topoforms.Engine.Binding.IDataReceiver = Nothing
    ''' <summary>
    ''' Optional helper that turns the first incoming row into the rows actually kept.
    ''' </summary>
    Protected m_pRowRequest As Welvoto.Topoforms.Engine.Tool.IRowRequest
    ''' <summary>
    ''' Used on check to create a row, and through GetRows on uncheck to find the rows to delete.
    ''' When it is not configured, a toggle only notifies the data sender.
    ''' </summary>
    Protected m_pRowCreate As Welvoto.Topoforms.Engine.Tool.IRowRequest

    ''' <summary>
    ''' Bound rows; Create sets them to an empty array so the Length tests in the toggle handler
    ''' never start from Nothing.
    ''' </summary>
    Protected m_pRows As IRow()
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

      ' Wraps this control's element; each builder below gets the referenced sub-element and
      ' returns early when it is Nothing.
      Dim pApi As New Engine.API.XML(XMLElement)

      ' recupero il data sender
      Call Me.CreateDataSender(pApi.LoadReferenceTag("data_sender_node", False, False, True))

      ' creo le listener relations
      Call Me.CreateRequestRow(pApi.LoadReferenceTag("request_row_node", False, False, True))

      ' creo la rowcreate
      Call Me.CreateCreateRow(pApi.LoadReferenceTag("create_row_node", False, False, True))

      ' The empty array is what makes a check before any binding call CreateRow(Nothing).
      ReDim m_pRows(-1)
    End Sub

    Public Sub Destroy() Implements Data.IDataObject.Destroy
      ' Teardown is routed through UnbindData with no rows and no transaction action.
      Call UnbindData(Nothing, Binding.transactionAction.None)
    End Sub

    Public ReadOnly Property Identifier() As String Implements Data.IDataObject.Identifier
      Get
        ' An identifier entry wins over a name entry; with neither, the XML element's tag name is
        ' used.
        If m_pAttributes.Contains("identifier") = True Then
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
        ' A missing key or an exception during lookup both fall back to the supplied default.
        Try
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
        ' Delegates to the parent, and gives Nothing when there is no parent or the parent is not
        ' a data object.
        If m_pParent Is Nothing Then Return Nothing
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
      ' Empty input keeps the old bound rows. With a row request, only pRows(0) is passed to
      ' GetRows and its result replaces the bound set; otherwise the incoming array is stored as
      ' is.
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
      ' New data follows the same path as BindData, with no behaviour string.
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
      ' Hands out the stored array, as last set by Create or BindData.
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
        ' Static locals here are per instance, so each control keeps its own original colours and
        ' guard flag.
        Static pBackColor As Color
        Static pForeColor As Color
        Static bChanged As Boolean

        ' Colours are captured once, on the first assignment, and used to restore the look when
        ' the control is enabled again.
        If pBackColor.IsEmpty = True Then
          pBackColor = Me.BackColor
          pForeColor = Me.ForeColor
        End If


        ' A nested assignment made while the setter is still running is ignored.
        If bChanged = True Then Return

        bChanged = True

        m_bEnabled = Value

        ' The base control is never disabled. Instead, AutoCheck off blocks user toggling, and the
        ' disabled fore colour signals the state.
        MyBase.Enabled = True

        If m_bEnabled = True Then
          Me.BackColor = pBackColor
          Me.ForeColor = pForeColor

          MyBase.AutoCheck = True
        Else
          ' Only the text colour changes on disable; the back colour keeps whatever it had.
          Me.ForeColor = Engine.App.ForeDisabledColor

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
        ' Casts the parent directly, so a parent that does not implement IClass throws here and in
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

    ''' <summary>
    ''' Acts only when the form status is Other (no form activity). Otherwise nothing runs, including the base
    ''' CheckedChanged event.
    ''' </summary>
    Protected Overrides Sub OnCheckedChanged(ByVal e As EventArgs)
      ' Saved so the Finally block restores it whatever happens inside, including the AppException
      ' thrown on a failed create.
      Dim l_enumOldStatus As Engine.App.enumFormStatus = Engine.App.CurrentFormStatus

      Try
        If l_enumOldStatus = Engine.App.enumFormStatus.Other Then
          ' The status reads IsLoading while the base event, the row creation or deletion, and the
          ' sender run.
          Welvoto.Topoforms.Engine.App.CurrentFormStatus = Welvoto.Topoforms.Engine.App.enumFormStatus.IsLoading

          MyBase.OnCheckedChanged(e)

          ' Without a row creator the create and delete step is skipped and only the data sender
          ' runs.
          If m_pRowCreate Is Nothing = False Then
            If Me.Checked = True Then
              ' The hosting form is published to the application before the row creator runs.
              App.ParentForm = Me.FindForm

              Dim pRow As IRow
              ' With no bound row, the new row is created without a source. Otherwise the first
              ' bound row is the source and is marked Dirty, so with bound rows R1 and R2 only R1
              ' is passed and flagged.
              If m_pRows.Length = 0 Then
                pRow = m_pRowCreate.CreateRow(Nothing)
              Else
                pRow = m_pRowCreate.CreateRow(m_pRows(0))
                m_pRows(0).Dirty = True
              End If

              ' A creator that returns Nothing stops the toggle with an informational AppException
              ' that carries this control's element. The box stays checked, the data sender is not
              ' called, and the created row is never added to the bound rows.
              If pRow Is Nothing Then Throw New AppException(ResMan.GetString("ERR_CREATE_ROW"), 
                                                             m_pXmlElement, MessageBoxIcon.Information)

            Else
              ' Unchecking reads the first bound row; with no bound rows it deletes nothing.
              Dim rows As IRow() = Nothing
              ' Example: with bound row R, if GetRows(R) returns two rows, both are deleted; a
              ' Nothing or empty result deletes nothing.
              If m_pRows.Length > 0 Then rows = m_pRowCreate.GetRows(m_pRows(0))
              If Not rows Is Nothing Then
                If rows.Length > 0 Then
                  For Each r As IRow In rows
                    r.Delete()
                  Next
                End If
              End If
            End If
          End If


          ' Runs after the create or delete step in both directions and passes the bound rows, not
          ' any newly created row.
          If m_pDataSender Is Nothing = False Then
            m_pDataSender.BindData(m_pRows, "")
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
    Protected Sub CreateDataSender(ByVal pXMLElement As XmlElement)
      If pXMLElement Is Nothing Then
        Return
      End If

      Dim pXmlApi As New Engine.API.XML(pXMLElement)

      ' The referenced element supplies the assembly and class names, and the new object is
      ' initialised with this control as parent and the same element.
      m_pDataSender = pXmlApi.CreateInstance("assembly_name", "class_name", Nothing)

      If m_pDataSender Is Nothing = False Then
        CType(m_pDataSender, Engine.Data.IDataObject).Create(Me, pXMLElement)
      End If
    End Sub

    Protected Sub CreateRequestRow(ByVal pXMLElement As XmlElement)
      If pXMLElement Is Nothing Then
        Return
      End If

      Dim pXmlApi As New Engine.API.XML(pXMLElement)

      ' Same construction pattern as the data sender, using its own referenced element.
      m_pRowRequest = pXmlApi.CreateInstance("assembly_name", "class_name", Nothing)

      If m_pRowRequest Is Nothing = False Then
        CType(m_pRowRequest, Engine.Data.IDataObject).Create(Me, pXMLElement)
      End If
    End Sub

    Protected Sub CreateCreateRow(ByVal pXMLElement As XmlElement)
      If pXMLElement Is Nothing Then
        Return
      End If

      Dim pXmlApi As New Engine.API.XML(pXMLElement)

      ' Built like the other helpers; the same instance serves both CreateRow and GetRows in the
      ' toggle handler.
      m_pRowCreate = pXmlApi.CreateInstance("assembly_name", "class_name", Nothing)

      If m_pRowCreate Is Nothing = False Then
        CType(m_pRowCreate, Engine.Data.IDataObject).Create(Me, pXMLElement)
      End If
    End Sub

#End Region


  End Class

End Namespace
