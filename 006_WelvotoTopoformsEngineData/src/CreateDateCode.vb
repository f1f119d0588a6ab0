' Builds a text key in the target column from a date column and a code column of the same row, as
' yyyy_MM_dd followed by an underscore and the code. Create stores the configuration attributes
' and traces a missing date or code column name. SetValue checks both names again and throws
' AppException if either is missing or not found. The key is written only into an empty target,
' and only when the date passes the row's own validation and the code is not null.
Option Strict Off
Option Explicit On 

Imports Welvoto.Topoforms.Engine.API


Public Class CreateDateCode
	Implements IValueGenerator
	
	Protected m_pParent As IObject
	Protected m_pxmlElement As System.Xml.XmlElement
	''' <summary>
	''' Attribute values from the configuration element, keyed by attribute name and filled in
	''' Create.
	''' </summary>
	Protected m_pAttributes As New Hashtable
	
	Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IValueGenerator.Create
		m_pParent = Parent
		m_pxmlElement = XMLElement
		
		Dim xmlHelper As New XML(XMLElement)
		
		xmlHelper.SetAttribute(m_pAttributes, "on_update_only", False, "boolean")
		xmlHelper.SetAttribute(m_pAttributes, "update_on_load", False, "boolean")
           xmlHelper.SetAttribute(m_pAttributes, "date_column_name", String.empty, "empty")

           If m_pAttributes("date_column_name") = String.empty Then
               App.Trace(ResMan.GetString("ERR_DATE_COLUMNNAME"), App.logSeverity.Error, , XMLElement)
           End If

           ' Traced rather than thrown, so a bad configuration is reported without stopping
           ' Create.
           xmlHelper.SetAttribute(m_pAttributes, "code_column_name", String.empty, "empty")
		If m_pAttributes("code_column_name") = String.empty Then
               App.Trace(ResMan.GetString("ERR_CODE_COLUMNNAME"), App.logSeverity.Error, , XMLElement)
		End If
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
	''' Gives Default when the name is missing or the lookup fails.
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
	''' Nothing when there is no parent or the parent is not an IDataObject.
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
		
		' Skips generation during form loading unless update_on_load is true.
		If Attribute("update_on_load") = False And App.CurrentFormStatus = App.enumFormStatus.IsLoading Then
			'If these conditions are satisfied
			Exit Sub
		End If
		
		Try 
			' Works only on an empty target, meaning DBNull or text that trims to empty; an
			' existing key is never rebuilt.
			If TypeOf row.Item(column.ColumnName) Is DBNull OrElse String.Empty.Equals(Trim(row.Item(column.ColumnName))) Then
				Dim parentTable As ITable = row.Table
				Dim parentColumn As String
				
				parentColumn = m_pAttributes("date_column_name")
                   If parentColumn = String.empty Then
                       Throw New AppException(ResMan.GetString("ERR_DATE_COLUMNNAME"), m_pxmlElement)
                   End If
                   ' Both lookups on the row's table must return something, or generation stops
                   ' with ERR_COLUMNVALUE_NAME_.
                   If parentTable.Item(parentColumn) Is Nothing Then
                       Throw New AppException(ResMan.GetString("ERR_COLUMNVALUE_NAME_").Replace("%0", column.ColumnName), m_pxmlElement)
                   End If

                   Dim parentColumn_Code As String = m_pAttributes("code_column_name")
                   If parentColumn_Code = String.empty Then
                       Throw New AppException(ResMan.GetString("ERR_CODE_COLUMNNAME"), m_pxmlElement)
                   End If
                   If parentTable.Item(parentColumn_Code) Is Nothing Then
                       Throw New AppException(ResMan.GetString("ERR_COLUMNVALUE_NAME_").Replace("%0", column.ColumnName), m_pxmlElement)
                   End If
                   Dim sError As String = String.Empty

                   If Not TypeOf row.Item(parentColumn) Is DBNull Then
                       Dim sMessage As String
                       ' row.IsValid fills sMessage when the date value fails; that message is
                       ' shown to the user and the target stays empty.
                       If row.IsValid(parentColumn, row.Item(parentColumn), sMessage) Then
                           Dim row_val_date As Date
                           Dim row_val_date_format As String
                           row_val_date = CDate(row.Item(parentColumn))
                           ' Month and day are zero-padded, so month 3, day 7 and code AB give
                           ' text shaped like yyyy_03_07_AB.
                           row_val_date_format = row_val_date.ToString("yyyy_MM_dd")
                           Dim row_val_code As String
                           ' A null code leaves the target empty even when the date is valid.
                           If Not TypeOf row.Item(parentColumn_Code) Is DBNull Then
                               row_val_code = row.Item(parentColumn_Code)
                               row.Item(column.ColumnName) = row_val_date_format & "_" & row_val_code
                           End If
                       Else
                           App.InfoMsgBox.Show(sMessage, "Calcul du champ Date/Code", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Asterisk, System.Windows.Forms.MessageBoxDefaultButton.Button1)
                       End If

                   End If
               End If
           Catch ex As AppException
               Throw ex
           Catch ex As Exception
               Throw New AppException(ex, ResMan.GetString("ERR_PARENTVALUE_GENERATE_").Replace("%0", column.ColumnName), m_pxmlElement)
           End Try
       End Sub
End Class
