' Wraps an OLE DB parameter whose name, types, size, direction and source column are read from an
' XML element, and exposes it through IDbDataParameter and the engine's IParameter. Create keeps
' every XML attribute for Identifier and Attribute, then loads the child tags into the inner
' parameter. OleDbCommand builds these objects from its parameters node and adds the inner
' parameter returned by NestedParameter to its command. It then fills their values by matching
' SourceColumn against a row or hashtable.
Imports System.Data.OleDb
Imports System.Xml

Imports Welvoto.Topoforms.Engine.API

''' <summary>
''' Summary description for OleDbParameter.
''' </summary>
Public Class OleDbParameter
	Implements IDbDataParameter
	Implements IParameter

	#Region "Declarations"
	Protected m_pParent As IObject
	Protected m_pXmlElement As System.Xml.XmlElement
	''' <summary>
	''' Holds every attribute of the XML element, keyed by attribute name.
	''' </summary>
	Protected m_pAttributes As New Hashtable
	Protected m_pParameter As System.Data.OleDb.OleDbParameter
	#End Region

	#Region "IObject Members"
	Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
		m_pParent     = Parent
		m_pXmlElement = XMLElement

		' Unlike OleDbCommand, which reads a fixed set of names, this copies every attribute as it
		' stands.
		For Each pAttribute As System.Xml.XmlAttribute In XMLElement.Attributes
			m_pAttributes(pAttribute.Name) = pAttribute.Value
		Next

		Dim pXML As New XML(XMLElement)

		m_pParameter = New System.Data.OleDb.OleDbParameter
		m_pParameter.ParameterName  = pXML.LoadTag("name", "string", True, False, True, Nothing)
		' The dbtype tag is required and is parsed as a DbType name.
		m_pParameter.DbType         = pXML.LoadType(GetType(System.Data.DbType), pXML.LoadTag("dbtype", "string", True, False, True, Nothing))
		' The oledbtype tag is optional. When present it is applied after DbType, and because
		' setting OleDbType also changes DbType on an OLE DB parameter, the more specific type
		' wins.
		If pXML.LoadTag("oledbtype", "string", False, False, True, "") <> "" Then
			m_pParameter.OleDbType = pXML.LoadType(GetType(System.Data.OleDb.OleDbType), pXML.LoadTag("oledbtype", "string", True, False, True, Nothing))
		End If

		' Size and precision are read as numbers and converted on assignment to the Integer Size
		' and the Byte Precision.
		m_pParameter.Size           = pXML.LoadTag("size", "long", False, False, True, Nothing)
		m_pParameter.Precision      = pXML.LoadTag("precision", "long", False, False, True, Nothing)
		' Direction defaults to Input and SourceVersion to Current when their tags are absent.
		' Scale is not loaded and keeps the inner parameter's default.
		m_pParameter.Direction      = pXML.LoadType(GetType(ParameterDirection), pXML.LoadTag("direction", "string", False, False, True, "Input"))
		' OleDbCommand uses this column name to pick the value from a row or hashtable before each
		' execution.
		m_pParameter.SourceColumn   = pXML.LoadTag("source_column", "string", False, False, True, Nothing)
		m_pParameter.SourceVersion  = pXML.LoadType(GetType(DataRowVersion), pXML.LoadTag("source_version", "string", False, False, True, "Current"))
	End Sub

	Public Sub Destroy() Implements IObject.Destroy
		' Only drops the reference; members that forward to the inner parameter cannot be used
		' afterwards.
		m_pParameter = Nothing
	End Sub

	Public Overridable ReadOnly Property Identifier() As String Implements IObject.Identifier
		Get
			' Prefers the identifier attribute, then name, then the element's tag name.
			If m_pAttributes.Contains("identifier") = True Then
				Identifier = m_pAttributes("identifier")
			ElseIf m_pAttributes.Contains("name") = True Then
				Identifier = m_pAttributes("name")
			Else
				Identifier = m_pXmlElement.Name
			End If
		End Get
	End Property

	Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
		Get
			' Returns the default when the name is absent or when the lookup throws.
			Try
				If m_pAttributes.Contains(Name) = False Then
					Return [default]
				Else
					Return m_pAttributes(Name)
				End If
			Catch
				Return [default]
			End Try
		End Get
	End Property

	Public ReadOnly Property Workspace() As IWorkspace Implements IDataObject.Workspace
		Get
			' Only a parent that is an IDataObject can supply a workspace.
			If m_pParent Is Nothing = True Then
				Return Nothing
			ElseIf TypeOf m_pParent Is IDataObject = False Then
				Return Nothing
			Else
				Return CType(m_pParent, IDataObject).Workspace
			End If
		End Get
	End Property
	#End Region

	#Region "IParameter Members"
	Public Property ParameterName() As String Implements System.Data.IDbDataParameter.ParameterName, IParameter.ParameterName
		Get
			ParameterName = m_pParameter.ParameterName
		End Get
		Set
			m_pParameter.ParameterName = Value
		End Set
	End Property

	''' <summary>
	''' Serves both the standard Value and the engine's ParamaterValue, so both read and write the
	''' same inner value.
	''' </summary>
	Public Property Value() As Object Implements System.Data.IDbDataParameter.Value, IParameter.ParamaterValue
		Get
			Value = m_pParameter.Value
		End Get
		Set
			m_pParameter.Value = Value
		End Set
	End Property

	''' <summary>
	''' This is the object OleDbCommand adds to its command's Parameters collection, so values
	''' written through this wrapper and through that collection land in the same place.
	''' </summary>
	Public ReadOnly Property NestedParameter() As IDbDataParameter Implements IParameter.NestedParameter
		Get
			NestedParameter = m_pParameter
		End Get
	End Property

	Public Property DbType() As DbType Implements System.Data.IDbDataParameter.DbType
		Get
			DbType = m_pParameter.DbType
		End Get
		Set
			m_pParameter.DbType = Value
		End Set
	End Property

	Public Property Direction() As ParameterDirection Implements System.Data.IDbDataParameter.Direction
		Get
			Direction = m_pParameter.Direction
		End Get
		Set
			m_pParameter.Direction = Value
		End Set
	End Property

	Public ReadOnly Property IsNullable() As Boolean Implements System.Data.IDbDataParameter.IsNullable
		Get
			IsNullable = m_pParameter.IsNullable
		End Get
	End Property

	Public Property Precision() As Byte Implements System.Data.IDbDataParameter.Precision
		Get
			Precision = m_pParameter.Precision
		End Get
		Set
			m_pParameter.Precision = Value
		End Set
	End Property

	Public Property Scale() As Byte Implements System.Data.IDbDataParameter.Scale
		Get
			Scale = m_pParameter.Scale
		End Get
		Set
			m_pParameter.Scale = Value
		End Set
	End Property

	Public Property Size() As Integer Implements System.Data.IDbDataParameter.Size
		Get
			Size = m_pParameter.Size
		End Get
		Set
			m_pParameter.Size = Value
		End Set
	End Property

	Public Property SourceColumn() As String Implements System.Data.IDbDataParameter.SourceColumn
		Get
			SourceColumn = m_pParameter.SourceColumn
		End Get
		Set
			m_pParameter.SourceColumn = Value
		End Set
	End Property

	Public Property SourceVersion() As DataRowVersion Implements System.Data.IDbDataParameter.SourceVersion
		Get
			SourceVersion = m_pParameter.SourceVersion
		End Get
		Set
			m_pParameter.SourceVersion = Value
		End Set
	End Property
	#End Region
End Class
