' Stores the current year as a number in a target column when the row has no value there, without
' marking the row as changed by that write alone. Create keeps only the parent, the element and
' on_update_only. SetValue reads the row's Dirty flag and restores it around the write.
Option Strict Off
Option Explicit On 

Imports Welvoto.Topoforms.Engine.API


Public Class CreationYear
	Implements IValueGenerator
	
	Protected m_pParent As IObject
	Protected m_pxmlElement As System.Xml.XmlElement
	''' <summary>
	''' Attribute values from the configuration element, keyed by name.
	''' </summary>
	Protected m_pAttributes As New Hashtable
	
	Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IValueGenerator.Create
		m_pParent = Parent
		m_pxmlElement = XMLElement
		
		Dim xmlHelper As New XML(XMLElement)
		
		xmlHelper.SetAttribute(m_pAttributes, "on_update_only", False, "boolean")
	End Sub
	
	Public Sub Destroy() Implements IValueGenerator.Destroy
	End Sub
	
	ReadOnly Property Identifier() As String Implements IValueGenerator.Identifier
		Get
			If m_pAttributes.Contains("identifier") Then
                   Return CStr(m_pAttributes("identifier"))
               ElseIf m_pAttributes.Contains("name") Then
                   Return CStr(m_pAttributes("name"))
			End If
			Return m_pxmlElement.Name
		End Get
	End Property
	
	''' <summary>
	''' Default is returned when the name is absent or the lookup throws.
	''' </summary>
	ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [Default] As Object = Nothing) As Object Implements IValueGenerator.Attribute
		Get
			Try 
				If m_pAttributes.Contains(Name) Then
					Return m_pAttributes(Name)
				Else
					Return [Default]
				End If
			Catch 
				Return [Default]
			End Try
		End Get
	End Property
	
	''' <summary>
	''' Nothing unless the parent is an IDataObject.
	''' </summary>
	Public Overridable ReadOnly Property Workspace() As IWorkspace Implements IValueGenerator.Workspace
		Get
			If m_pParent Is Nothing Then
				Return Nothing
			Else
				If Not TypeOf m_pParent Is IDataObject Then
					Return Nothing
				Else
					Return CType(m_pParent, IDataObject).Workspace
				End If
			End If
		End Get
	End Property
	
	'Set a value for a column for a row given
	Public Sub SetValue(ByVal column As IColumn, ByVal row As IRow) Implements IValueGenerator.SetValue
		If column Is Nothing Then Exit Sub
		If row Is Nothing Then Exit Sub
		
		' Only DBNull triggers the write; any existing value, even an empty string, is left as it
		' is.
		If TypeOf row.Item(column.ColumnName) Is DBNull Then
               ' Captured before the assignment, since the write itself may set Dirty.
               Dim wasDirty As Boolean = row.Dirty
               ' Year is a four-digit Integer, stored as a number rather than as text.
               row.Item(column.ColumnName) = DateTime.Today.Year

               ' Restore after writing, so the generated year alone does not leave the row flagged
               ' as changed. Any unsaved change made to the row before this call keeps its flag.
               row.Dirty = wasDirty
		End If
	End Sub
End Class
