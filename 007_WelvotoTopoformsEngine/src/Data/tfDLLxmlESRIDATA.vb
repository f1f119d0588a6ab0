' Supplies column values by running a database stored procedure and then reading the next value it
' leaves in a table. It also declares the ESRI-backed table, connection, row, domain and subtype
' contracts that the generator casts to. Create reads the procedure and table names from the XML
' element into an attribute table. SetValue later uses those names on the ESRI workspace that owns
' the row's table, so Create must run first. Missing names are only traced during setup and raise
' an error only when a value is actually needed.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices.Marshal
Namespace Data

Public Class UniqueIDByStoredProc
    Implements IValueGenerator

    Protected m_pParent As IObject
    Protected m_pxmlElement As System.Xml.XmlElement
    ''' <summary>
    ''' Attribute values read from the XML element, keyed by attribute name; Create fills it, and
    ''' Identifier, Attribute and SetValue read it.
    ''' </summary>
    Protected m_pAttributes As Hashtable

    Public Sub New()
        MyBase.New()
        m_pAttributes = New Hashtable
    End Sub

    ''' <summary>
    ''' An empty procedure or table name is logged as an error but does not stop creation, so a
    ''' misconfigured generator fails only when SetValue runs.
    ''' </summary>
    Public Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IValueGenerator.Create
        m_pParent = Parent
        m_pxmlElement = XMLElement
        With New API.XML(XMLElement)
            .SetAttribute(m_pAttributes, "on_update_only", False, "boolean")
            .SetAttribute(m_pAttributes, "stored_procedure_name", String.Empty, "empty")
            If m_pAttributes("stored_procedure_name") = String.Empty Then
                App.Trace(ESRI.Data.modGlobal.ResMan.GetString("ERR_STORED_PROCEDURE_NAME"), App.logSeverity.Error, , XMLElement)
            End If

            .SetAttribute(m_pAttributes, "stored_table_name", String.Empty, "empty")
            If m_pAttributes("stored_table_name") = String.Empty Then
                App.Trace(ESRI.Data.modGlobal.ResMan.GetString("ERR_STORED_TABLE_NAME"), App.logSeverity.Error, , XMLElement)
            End If

        End With
    End Sub

    Public Sub Destroy() Implements IValueGenerator.Destroy
    End Sub

    ''' <summary>
    ''' Falls back from the "identifier" attribute to "name", and then to the XML element's tag
    ''' name.
    ''' </summary>
    Public ReadOnly Property Identifier() As String Implements IValueGenerator.Identifier
        Get
            If m_pAttributes.Contains("identifier") Then
                Return m_pAttributes("identifier")
            ElseIf m_pAttributes.Contains("name") Then
                Return m_pAttributes("name")
            Else
                Return m_pxmlElement.Name
            End If
        End Get
    End Property

	''' <summary>
	''' Any lookup failure, including a missing key, gives the caller's default instead of an
	''' exception.
	''' </summary>
	Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IValueGenerator.Attribute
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

    ''' <summary>
    ''' Only a parent that is an IDataObject supplies a workspace; with no parent, or any other kind
    ''' of parent, the result is Nothing.
    ''' </summary>
    Public Overridable ReadOnly Property Workspace() As IWorkspace Implements IValueGenerator.Workspace
        Get
            If m_pParent IsNot Nothing AndAlso TypeOf m_pParent Is IDataObject Then
                Return DirectCast(m_pParent, IDataObject).Workspace
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Fills the column only when its current value is DBNull, the string "0", or blank after
    ''' trimming; any other existing value is kept. For example, "  " gets a new value, while "12"
    ''' returns untouched.
    ''' </summary>
    Public Sub SetValue(ByVal [column] As IColumn, ByVal row As IRow) Implements IValueGenerator.SetValue
        If [column] Is Nothing Then Return
        If row Is Nothing Then Return
        Dim pCursor As Global.ESRI.ArcGIS.Geodatabase.ICursor = Nothing
        Try
            If TypeOf row.Item([column].ColumnName) IsNot System.DBNull Then
                ' "0" counts as unset, so it jumps past the non-empty check that would otherwise
                ' return.
                If row.Item([column].ColumnName) = "0" Then
                    GoTo setValue
                End If
                If Not String.Empty.Equals(Trim(row.Item([column].ColumnName))) Then
                    Return
                End If
            End If

setValue:
            If m_pAttributes("stored_procedure_name") = String.Empty Then
                Throw New API.AppException(ESRI.Data.modGlobal.ResMan.GetString("ERR_STORED_PROCEDURE_NAME_").Replace("%0", [column].ColumnName), m_pxmlElement)
            End If
            Dim strEXEC As String = "EXEC " & m_pAttributes("stored_procedure_name")
            ' The row's table must be an ESRI.Data.ITable so that its geodatabase dataset, and
            ' through it the workspace, can be reached; any other table type makes the cast throw,
            ' and the error is wrapped below.
            Dim esriDataset As Global.ESRI.ArcGIS.Geodatabase.IDataset = CType(CType(row.Table, ESRI.Data.ITable).ESRITable, Global.ESRI.ArcGIS.Geodatabase.IDataset)
            Dim featureWorkspace As Global.ESRI.ArcGIS.Geodatabase.IFeatureWorkspace = CType(esriDataset.Workspace, Global.ESRI.ArcGIS.Geodatabase.IFeatureWorkspace)
            Dim esriWorkspace As Global.ESRI.ArcGIS.Geodatabase.IWorkspace = CType(featureWorkspace, Global.ESRI.ArcGIS.Geodatabase.IWorkspace)
            ' The procedure must run before the query so that the NEXTVALUE column read next holds
            ' the value it produced.
            esriWorkspace.ExecuteSQL(strEXEC)
            Dim pQueryDef As Global.ESRI.ArcGIS.Geodatabase.IQueryDef = featureWorkspace.CreateQueryDef
            pQueryDef.SubFields = "NEXTVALUE"
            pQueryDef.Tables = m_pAttributes("stored_table_name")
            pCursor = pQueryDef.Evaluate
            ' Only the first field of the first returned row is written to the column.
            Dim pRow As Global.ESRI.ArcGIS.Geodatabase.IRow = pCursor.NextRow
            row.Item([column].ColumnName) = pRow.Value(0)

		Catch appEx As API.AppException
			Throw appEx
        Catch ex As Exception
            Throw New API.AppException(ex, ESRI.Data.modGlobal.ResMan.GetString("ERR_SEQUENCE_GENERATE_").Replace("%0", m_pAttributes("stored_procedure_name")), m_pxmlElement)
        Finally
            ' The cursor is a COM object and is released here whether or not the read succeeded.
            If pCursor IsNot Nothing Then
                If IsComObject(pCursor) Then ReleaseComObject(pCursor)
            End If
        End Try
    End Sub
End Class
End Namespace
#Region "Interfaces"
Namespace ESRI.Data

''' <summary>
''' NotSet means no editability was fixed when the data was loaded.
''' </summary>
Public Enum enumEditableFromLoad
    NotSet = 0
    Editable = 1
    NoEditable = 2
End Enum

Public Interface ITable
    Inherits Welvoto.Topoforms.Engine.Data.ITable

    Shadows Function GetRow(ByVal id As Integer) As IRow
    Function Find(ByVal search As String, ByVal contains As Boolean, ByVal fields As Object, Optional ByVal maxRow As Integer = -1) As IRow()

    Function GetRowsFromCursor(ByVal cursor As Global.ESRI.ArcGIS.Geodatabase.ICursor, Optional ByVal maxRow As Integer = -1) As IRow()

    ReadOnly Property ESRITable() As Global.ESRI.ArcGIS.Geodatabase.ITable
    ReadOnly Property SubTypes() As Global.ESRI.ArcGIS.Geodatabase.ISubtypes
    Shadows Function LoadData(ByVal esriRow As Global.ESRI.ArcGIS.Geodatabase.IRow, Optional ByVal acceptChanges As Boolean = True, Optional ByVal fromCreateFeature As Boolean = False) As IRow

    ' Permet de changer le nom de la source liee au row.
    Sub SetSourceName(ByVal sourceName As String)

    Shadows Sub ReLoadData(ByVal row As System.Data.DataRow, ByVal esriRow As Global.ESRI.ArcGIS.Geodatabase.IRow, Optional ByVal acceptChanges As Boolean = True)
    Sub DeleteChildRows()

    Property EditableFromLoad() As enumEditableFromLoad
End Interface

Public Interface IConnection
    Inherits Welvoto.Topoforms.Engine.Data.IConnection

    Function OpenTable(ByVal tableName As String) As Global.ESRI.ArcGIS.Geodatabase.ITable
    Function OpenFeatureClass(ByVal featureClassName As String) As Global.ESRI.ArcGIS.Geodatabase.IFeatureClass
    Function OpenDomain(ByVal domainName As String) As Global.ESRI.ArcGIS.Geodatabase.IDomain

    Function StartEdit() As Boolean
    ReadOnly Property ESRIWorkspace() As Global.ESRI.ArcGIS.Geodatabase.IWorkspace
    Property AutoStartEdit() As Boolean
End Interface

Public Interface IRow
    Inherits Welvoto.Topoforms.Engine.Data.IRow

    ReadOnly Property ESRIRow() As Global.ESRI.ArcGIS.Geodatabase.IRow
End Interface

Public Interface IDomain
    Inherits Welvoto.Topoforms.Engine.Data.ITable

    ReadOnly Property ESRIDomain() As Global.ESRI.ArcGIS.Geodatabase.IDomain
End Interface

Public Interface ISubTypes
    Inherits Welvoto.Topoforms.Engine.Data.ITable
    ReadOnly Property ESRISubTypes() As Global.ESRI.ArcGIS.Geodatabase.ISubtypes
End Interface

End Namespace
#End Region
