' Wraps the standard WinForms group box so it can sit in the engine's container tree. Create only
' records the parent and the XML element. Identifier and Workspace are answered from those and
' from the parent. Every binding and row-editing member either returns a fixed neutral value or
' throws NotImplementedException, so callers that walk controls must avoid the throwing members
' for this type.
Option Explicit On 
Option Strict On

Imports System.Xml
Imports Welvoto.Topoforms.Engine.Data
Namespace Control
	<System.Drawing.ToolboxBitmap(GetType(System.Windows.Forms.GroupBox))> Public Class GroupBox
		Inherits System.Windows.Forms.GroupBox
		Implements IContainer

		Protected m_pParent As IObject
		Protected m_pXmlElement As XmlElement
		Protected m_pAttributes As New Collections.Hashtable

		''' <summary>
		''' Needs Create to have run when neither key is present, because the fallback reads the
		''' stored XML element's name.
		''' </summary>
		Public ReadOnly Property Identifier() As String Implements IObject.Identifier
			Get
				If m_pAttributes.Contains("identifier") Then
					Return CStr(m_pAttributes("identifier"))
				ElseIf m_pAttributes.Contains("name") Then
					Return CStr(m_pAttributes("name"))
				Else
					Return m_pXmlElement.Name
				End If
			End Get
		End Property

		Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
			Get
				Try
					If m_pAttributes.Contains(Name) Then
						Return m_pAttributes(Name)
					Else
						Return [default]
					End If
				Catch
					Return [default]
				End Try
			End Get
		End Property

		Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement) Implements IObject.Create
			m_pParent = Parent
			m_pXmlElement = XMLElement
		End Sub

		Public Sub Destroy() Implements IObject.Destroy

		End Sub

		''' <summary>
		''' Returns Nothing unless the parent is an IDataObject; otherwise it delegates, so the
		''' workspace is whatever the nearest data parent reports.
		''' </summary>
		Public Overridable ReadOnly Property Workspace() As IWorkspace Implements Data.IDataObject.Workspace
			Get
				' S'assurer que le Parent est un Object de données.
				If m_pParent Is Nothing OrElse (Not TypeOf m_pParent Is IDataObject) Then Return Nothing

				Return CType(m_pParent, IDataObject).Workspace
			End Get
		End Property

		''' <summary>
		''' Accepts every row, including Nothing, so class-name filtering never excludes this
		''' control.
		''' </summary>
		Public Overridable Function IsClassName(ByVal pRow As IRow) As Boolean Implements IDataControl.IsClassName
			Return True
		End Function


		Public ReadOnly Property RowClassName() As String Implements IDataControl.RowClassName
			Get
				Return String.Empty
			End Get
		End Property


		Public ReadOnly Property BindingObject() As Object Implements IDataControl.BindingObject
			Get
				Return Nothing
			End Get
		End Property


		Public ReadOnly Property BindingClasses() As Object Implements IDataControl.BindingClasses
			Get
				Return Nothing
			End Get
		End Property

		''' <summary>
		''' Overridable so a derived group box can supply real binding; the base always throws.
		''' </summary>
		Public Overridable Function BindNewData(ByVal pRows() As IRow) As Object Implements IControl.BindNewData
			Throw New System.NotImplementedException
		End Function

		Public Overridable Function BindData(ByVal pRows() As IRow, Optional ByVal Behaviour As String = "") As Object Implements IControl.BindData
			Throw New System.NotImplementedException
		End Function

		Public Overridable Sub UnbindData(ByVal pRows() As IRow, ByVal eTransaction As Binding.transactionAction) Implements IControl.UnbindData
			Throw New System.NotImplementedException
		End Sub

		''' <summary>
		''' These row operations are not overridable, so they throw NotImplementedException for this
		''' type and any subclass.
		''' </summary>
		Public Sub UpdateRow(ByRef cancel As Boolean) Implements IDataControl.UpdateRow
			Throw New System.NotImplementedException
		End Sub

		Public Sub UndoRow() Implements IDataControl.UndoRow
			Throw New System.NotImplementedException
		End Sub


		Public Sub AddRow() Implements IDataControl.AddRow
			Throw New System.NotImplementedException
		End Sub

		Public Sub CopyRow(ByVal pRowToCopy As IRow) Implements IDataControl.CopyRow
			Throw New System.NotImplementedException
		End Sub

		Public Sub DeleteRow(ByRef cancel As Boolean) Implements IDataControl.DeleteRow
			Throw New System.NotImplementedException
		End Sub

		Public Sub RefreshRow() Implements IDataControl.RefreshRow
			Throw New System.NotImplementedException
		End Sub

		Public Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements IDataControl.GetInfoRow
			Throw New System.NotImplementedException
		End Function

		Public Sub Locate() Implements IDataControl.Locate
			Throw New System.NotImplementedException
		End Sub

		Public Sub AddToSelection() Implements IDataControl.AddToSelection
			Throw New System.NotImplementedException
		End Sub

		Public Sub SetRelated(ByVal relatedRow As IRow) Implements IDataControl.SetRelated
			Throw New System.NotImplementedException
		End Sub

		''' <summary>
		''' Returns Nothing rather than an empty array, so callers must null-check before reading
		''' Length.
		''' </summary>
		Public Function GetBindedRows() As IRow() Implements IDataControl.GetBindedRows
			Return Nothing
		End Function

	End Class
End Namespace
