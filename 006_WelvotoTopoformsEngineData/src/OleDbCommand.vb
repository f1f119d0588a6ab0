' Wraps an OLE DB command whose text, type, connection and parameters are read from an XML
' element, and exposes it through both the standard IDbCommand members and the engine's ICommand
' members. Create builds the inner command, takes the named connection from the parent's
' workspace, and adds parameter objects built from child elements. The ICommand execute overloads
' copy values from a row or hashtable into the parameters by source column, run the matching
' IDbCommand execute, then clear the values. Each execute opens the connection only when it is not
' already open, and it strips an added where clause afterwards when asked to.
Imports System.Data.OleDb
Imports System.Xml

Imports Welvoto.Topoforms.Engine
Imports Welvoto.Topoforms.Engine.API

'''<summary>
'''Summary description for OleDbCommand.
'''</summary>
Public Class OleDbCommand
	Implements IDbCommand
	Implements ICommand

	#Region "Declarations"
	''' <summary>
	''' Object handed to Create; it supplies the workspace and also becomes the parent of each
	''' parameter built from XML.
	''' </summary>
	Protected m_pParent As IObject
	Protected m_pXmlElement As System.Xml.XmlElement
	''' <summary>
	''' Attribute values filled by Create and read by Identifier and Attribute.
	''' </summary>
	Protected m_pAttributes As New Hashtable
	''' <summary>
	''' Wrapped command; each IDbCommand member forwards to it, so it must exist before any of them
	''' is used.
	''' </summary>
	Protected m_pCommand As System.Data.OleDb.OleDbCommand
	Protected m_connection As OleDbConnection

	''' <summary>
	''' Exact text last appended by AddWhereClause, including its leading WHERE or AND;
	''' RemoveWhereClause deletes this text from the command text.
	''' </summary>
	Protected m_sAddedWhereClause As String
	''' <summary>
	''' Set by the latest AddWhereClause call; when true, every execute removes the added clause in
	''' its Finally block, whether or not execution succeeded.
	''' </summary>
	Protected m_bAutoRemoveAfterExecute As Boolean
	#End Region

	#Region "IObject Members"
	Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
		m_pParent     = Parent
		m_pXmlElement = XMLElement

		Dim pXML As New XML(XMLElement)
		pXML.SetAttribute(m_pAttributes, "identifier", Nothing, "empty")
		pXML.SetAttribute(m_pAttributes, "name", Nothing, "empty")
		pXML.SetAttribute(m_pAttributes, "connection_name", "default", "empty")

		' The inner command must exist before the connection is assigned, because the ICommand
		' connection setter writes into it.
		m_pCommand = New System.Data.OleDb.OleDbCommand
		' Looks up the connection named by the connection_name attribute in the parent's
		' workspace; its DbConnection becomes the inner command's connection.
		ICommand_Connection = Workspace.Connection(Attribute("connection_name", Nothing))
		m_pCommand.CommandText = pXML.LoadTag("command_text", "string", True, False, True, Nothing)
		' The command_type tag is parsed as a CommandType name, with Text as the fallback.
		m_pCommand.CommandType = pXML.LoadType(GetType(System.Data.CommandType), pXML.LoadTag("command_type", "string", False, False, True, "Text"))

		' Parameters are built last, once the inner command exists to receive them.
		CreateParameters(pXML.LoadReferenceTag("parameters_node", False, False, True))
	End Sub

	Public Sub Destroy() Implements IObject.Destroy
		' Disposes and drops the inner command; members that forward to it cannot be used
		' afterwards.
		If m_pCommand Is Nothing = False Then
			m_pCommand.Dispose()
			m_pCommand = Nothing
		End If
	End Sub

	Public Overridable ReadOnly Property Identifier() As String Implements IObject.Identifier
		Get
			' Prefers the identifier attribute, then name, then the XML element's tag name.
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
			' Returns the default when the name is absent or when the lookup throws, as it does
			' for a null name.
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
			' Only a parent that is an IDataObject can supply a workspace; any other parent gives
			' Nothing.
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

	#Region "ICommand Members"
	Private Property ICommand_Connection() As IConnection Implements ICommand.Connection
		Get
			ICommand_Connection = m_connection
		End Get
		Set(ByVal Value As IConnection)
			m_connection = Value
			' The value must not be Nothing, because the setter reads its DbConnection.
			m_pCommand.Connection = m_connection.DbConnection
		End Set
	End Property

	Public Property NestedCommand() As System.Data.IDbCommand Implements ICommand.NestedCommand
		Get
			NestedCommand = m_pCommand
		End Get
		Set
			' Replacing the inner command leaves the stored connection and the added where clause
			' as they were.
			m_pCommand = Value
		End Set
	End Property

	''' <summary>
	''' Only Text commands with non-empty text are changed; stored procedures and empty text are
	''' left untouched.
	''' </summary>
	Public Sub AddWhereClause(ByVal WhereClause As String, Optional ByVal AutoRemoveAfterExecute As Boolean = True) Implements ICommand.AddWhereClause
		If m_pCommand.CommandType <> System.Data.CommandType.Text Then Return
		If m_pCommand.CommandText = String.Empty Then Return

		' For the text SELECT * FROM T, a first call with A=1 gives SELECT * FROM T WHERE A=1. A
		' second call with B=2 replaces the earlier added text, so the command ends in WHERE A=1
		' AND B=2. Text that already had its own WHERE gets AND A=1 appended instead. The test
		' ignores case but needs a space on each side of WHERE.
		If (InStr(m_pCommand.CommandText.ToUpper, " WHERE ") > 0) Then
			If m_sAddedWhereClause <> String.Empty Then
				WhereClause = m_sAddedWhereClause & " AND " & WhereClause
				m_pCommand.CommandText = m_pCommand.CommandText.Replace(m_sAddedWhereClause, WhereClause)
			Else
				WhereClause = " AND " & WhereClause
				m_pCommand.CommandText += WhereClause
			End If
		Else
			WhereClause = " WHERE " & WhereClause
			m_pCommand.CommandText += WhereClause
		End If

		m_sAddedWhereClause = WhereClause
		' One flag covers the whole added clause, so the last call decides whether the clause is
		' removed after executing.
		m_bAutoRemoveAfterExecute = AutoRemoveAfterExecute
	End Sub

	Public Sub RemoveWhereClause() Implements ICommand.RemoveWhereClause
		If m_sAddedWhereClause <> String.Empty Then
			' Removal works by text match, so every identical occurrence of the added text in the
			' command is removed.
			m_pCommand.CommandText = m_pCommand.CommandText.Replace(m_sAddedWhereClause, "")
		End If

		m_sAddedWhereClause = String.Empty
		m_bAutoRemoveAfterExecute = False
	End Sub

	Private Function ICommand_ExecuteNonQuery() As Integer Implements ICommand.ExecuteNonQuery
		' The private ICommand overloads without arguments just route to the public IDbCommand
		' methods.
		Return ExecuteNonQuery()
	End Function

	Public Function ExecuteNonQuery(ByVal pRow As IRow) As Integer Implements ICommand.ExecuteNonQuery
		' A Nothing row leaves the parameter values as they are. Afterwards every value is set to
		' Nothing, so values do not carry over to the next execution.
		SetParamaters(pRow)

		Dim res As Integer = ExecuteNonQuery()

		ResetParamaters()
		Return res
	End Function

	Public Function ExecuteNonQuery(ByVal pValues As Hashtable) As Integer Implements ICommand.ExecuteNonQuery
		SetParamaters(pValues)

		Dim res As Integer = ExecuteNonQuery()

		ResetParamaters()
		Return res
	End Function

	Private Function ICommand_ExecuteReader() As System.Data.IDataReader Implements ICommand.ExecuteReader
		Return ExecuteReader()
	End Function

	Public Function ExecuteReader(ByVal pRow As IRow) As System.Data.IDataReader Implements ICommand.ExecuteReader
		SetParamaters(pRow)

		' Parameter values are cleared as soon as the reader is returned, not when the reader is
		' closed.
		Dim reader As System.Data.IDataReader = ExecuteReader()

		ResetParamaters()
		Return reader
	End Function

	Public Function ExecuteReader(ByVal pValues As Hashtable) As System.Data.IDataReader Implements ICommand.ExecuteReader
		SetParamaters(pValues)

		Dim reader As System.Data.IDataReader = ExecuteReader()

		ResetParamaters()
		Return reader
	End Function

	Private Function ICommand_ExecuteReader(ByVal behavior As System.Data.CommandBehavior) As System.Data.IDataReader Implements ICommand.ExecuteReader
		Return ExecuteReader(behavior)
	End Function

	Public Function ExecuteReader(ByVal pRow As IRow, ByVal behavior As System.Data.CommandBehavior) As System.Data.IDataReader Implements ICommand.ExecuteReader
		SetParamaters(pRow)

		Dim reader As System.Data.IDataReader = ExecuteReader(behavior)

		ResetParamaters()
		Return reader
	End Function

	Public Function ExecuteReader(ByVal pValues As Hashtable, ByVal behavior As System.Data.CommandBehavior) As System.Data.IDataReader Implements ICommand.ExecuteReader
		SetParamaters(pValues)

		Dim reader As System.Data.IDataReader = ExecuteReader(behavior)

		ResetParamaters()
		Return reader
	End Function

	Private Function ICommand_ExecuteScalar() As Object Implements ICommand.ExecuteScalar
		Return ExecuteScalar()
	End Function

	Public Function ExecuteScalar(ByVal pRow As IRow) As Object Implements ICommand.ExecuteScalar
		SetParamaters(pRow)

		Dim obj As Object = ExecuteScalar()

		ResetParamaters()
		Return obj
	End Function

	Public Function ExecuteScalar(ByVal pValues As Hashtable) As Object Implements ICommand.ExecuteScalar
		SetParamaters(pValues)

		Dim obj As Object = ExecuteScalar()

		ResetParamaters()
		Return obj
	End Function

	Public Sub Cancel() Implements System.Data.IDbCommand.Cancel
		m_pCommand.Cancel()
	End Sub

	Public Property CommandText() As String Implements System.Data.IDbCommand.CommandText
		Get
			CommandText = m_pCommand.CommandText
		End Get
		Set
			m_pCommand.CommandText = Value
		End Set
	End Property

	Public Property CommandTimeout() As Integer Implements System.Data.IDbCommand.CommandTimeout
		Get
			CommandTimeout = m_pCommand.CommandTimeout
		End Get
		Set
			m_pCommand.CommandTimeout = Value
		End Set
	End Property

	Public Property CommandType() As System.Data.CommandType Implements System.Data.IDbCommand.CommandType
		Get
			CommandType = m_pCommand.CommandType
		End Get
		Set
			m_pCommand.CommandType = Value
		End Set
	End Property

	Public Property Connection() As IDbConnection Implements System.Data.IDbCommand.Connection
		Get
			Connection = m_pCommand.Connection
		End Get
		Set
			m_pCommand.Connection = Value
		End Set
	End Property

	Public Function CreateParameter() As IDbDataParameter Implements System.Data.IDbCommand.CreateParameter
		CreateParameter = m_pCommand.CreateParameter()
	End Function

	Public Sub Dispose() Implements System.Data.IDbCommand.Dispose
		m_pCommand.Dispose()
	End Sub

	''' <summary>
	''' Opens the connection only when it is not already open, and closes it in Finally only in that
	''' case, so a connection the caller opened stays open.
	''' </summary>
	Public Function ExecuteNonQuery() As Integer Implements System.Data.IDbCommand.ExecuteNonQuery
		Dim Reopen As Boolean = False

		Try
			If m_pCommand.Connection.State <> ConnectionState.Open Then
				Reopen = True
				m_pCommand.Connection.Open()
			End If

			ExecuteNonQuery = m_pCommand.ExecuteNonQuery()
		Finally
			If Reopen = True AndAlso _
				m_pCommand.Connection.State = ConnectionState.Open Then
				m_pCommand.Connection.Close()
			End If
			' This runs even when execution throws, so a clause added with auto-removal does not
			' outlive a failed call either.
			If m_bAutoRemoveAfterExecute Then RemoveWhereClause()
		End Try
	End Function

	Public Function ExecuteReader() As IDataReader Implements System.Data.IDbCommand.ExecuteReader
		Dim Reopen As Boolean = False

		Try
			If m_pCommand.Connection.State <> ConnectionState.Open Then
				Reopen = True
				m_pCommand.Connection.Open()
			End If

			' A connection opened here stays open for the reader and is closed when the caller
			' closes the reader; it is closed here only when the execution fails.
			ExecuteReader = m_pCommand.ExecuteReader(If(Reopen, CommandBehavior.CloseConnection, CommandBehavior.Default))
			Reopen = False
		Finally
			If Reopen = True AndAlso _
				m_pCommand.Connection.State = ConnectionState.Open Then
				m_pCommand.Connection.Close()
			End If
			If m_bAutoRemoveAfterExecute Then RemoveWhereClause()
		End Try
	End Function

	Public Function ExecuteReader(ByVal behavior As CommandBehavior) As IDataReader Implements IDbCommand.ExecuteReader
		Dim Reopen As Boolean = False

		Try
			If m_pCommand.Connection.State <> ConnectionState.Open Then
				Reopen = True
				m_pCommand.Connection.Open()
			End If

			' As above, the reader closes a connection opened here.
			ExecuteReader = m_pCommand.ExecuteReader(If(Reopen, behavior Or CommandBehavior.CloseConnection, behavior))
			Reopen = False
		Finally
			If Reopen = True AndAlso _
				m_pCommand.Connection.State = ConnectionState.Open Then
				m_pCommand.Connection.Close()
			End If
			If m_bAutoRemoveAfterExecute Then RemoveWhereClause()
		End Try
	End Function

	''' <summary>
	''' Follows the same open-and-close pattern as ExecuteNonQuery; the scalar is read before any
	''' connection opened here is closed.
	''' </summary>
	Public Function ExecuteScalar() As Object Implements System.Data.IDbCommand.ExecuteScalar
		Dim Reopen As Boolean = False

		Try
			If m_pCommand.Connection.State <> ConnectionState.Open Then
				Reopen = True
				m_pCommand.Connection.Open()
			End If

			ExecuteScalar = m_pCommand.ExecuteScalar()
		Finally
			If Reopen = True AndAlso _
				m_pCommand.Connection.State = ConnectionState.Open Then
				m_pCommand.Connection.Close()
			End If
			If m_bAutoRemoveAfterExecute Then RemoveWhereClause()
		End Try
	End Function

	Public ReadOnly Property Parameters() As System.Data.IDataParameterCollection Implements System.Data.IDbCommand.Parameters
		Get
			Parameters = m_pCommand.Parameters
		End Get
	End Property

	Public Sub Prepare() Implements System.Data.IDbCommand.Prepare
		m_pCommand.Prepare()
	End Sub

	Public Property Transaction() As System.Data.IDbTransaction Implements System.Data.IDbCommand.Transaction
		Get
			Transaction = m_pCommand.Transaction
		End Get
		Set
			m_pCommand.Transaction = Value
		End Set
	End Property

	Public Property UpdatedRowSource() As System.Data.UpdateRowSource Implements System.Data.IDbCommand.UpdatedRowSource
		Get
			UpdatedRowSource = m_pCommand.UpdatedRowSource
		End Get
		Set
			m_pCommand.UpdatedRowSource = Value
		End Set
	End Property
	#End Region

	#Region "Privates"
	Private Sub CreateParameters(ByVal pXMLElement As XmlElement)
		If pXMLElement Is Nothing = True Then Return

		Dim pTempXMLElement As XmlNode
		Dim pCParam As IParameter
		Dim pCXML As New XML(Nothing)
		' Each element child builds one parameter through XML.CreateInstance, which is passed the
		' assembly_name and class_name keys. Non-element nodes such as comments are skipped, as
		' are elements for which no instance is returned.
		For Each pTempXMLElement In pXMLElement.ChildNodes
			If pTempXMLElement.NodeType = XmlNodeType.Element Then
				pCXML.XMLElement = pTempXMLElement
				If pCXML.XMLElement Is Nothing = False Then
					pCParam = pCXML.CreateInstance("assembly_name", "class_name", Nothing)
					If pCParam Is Nothing = False Then
						' The parameter gets this command's parent rather than the command itself,
						' so its Workspace comes from the same parent. Only its inner OLE DB
						' parameter is added to the command.
						pCParam.Create(m_pParent, pTempXMLElement)
						Me.Parameters.Add(pCParam.NestedParameter)
					End If
				End If
			End If
		Next pTempXMLElement
	End Sub

	Private Sub SetParamaters(ByVal pRow As IRow)
		If pRow Is Nothing = True Then Return

		Dim pParam As System.Data.IDbDataParameter
		For Each pParam In m_pCommand.Parameters
			' Each parameter's SourceColumn names the row column that supplies its value.
			pParam.Value = pRow(pParam.SourceColumn)
		Next pParam
	End Sub

	Private Sub SetParamaters(ByVal pValues As Hashtable)
		If pValues Is Nothing = True Then Return

		Dim pParam As System.Data.IDbDataParameter
		For Each pParam In m_pCommand.Parameters
			' A key missing from the hashtable yields Nothing, so that parameter gets no value.
			pParam.Value = pValues(pParam.SourceColumn)
		Next pParam
	End Sub

	Private Sub ResetParamaters()
		Dim pParam As System.Data.IDbDataParameter
		For Each pParam In m_pCommand.Parameters
			' Clearing every value keeps the values from one call out of the next.
			pParam.Value = Nothing
		Next pParam
	End Sub
	#End Region
End Class
