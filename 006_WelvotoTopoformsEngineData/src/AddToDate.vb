' Fills a target column with a date computed from another column of the same row, by adding
' configured numbers of days, months and years. Create reads the settings from the configuration
' XML element into the attribute table and only logs missing ones. SetValue reads them back,
' checks them again and throws on problems. Create must run before SetValue or Identifier, since
' both read the stored element and attributes. The target is written only when it is empty, unless
' update_if_not_null is set.
Option Strict Off
Option Explicit On 

Imports Welvoto.Topoforms.Engine.API


Public Class AddToDate
	Implements IValueGenerator
	
	Protected m_pParent As IObject
	Protected m_pxmlElement As System.Xml.XmlElement
	''' <summary>
	''' Attribute values keyed by attribute name, filled by the XML helper in Create and read by
	''' Attribute and SetValue.
	''' </summary>
	Protected m_pAttributes As New Hashtable
	
	Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IValueGenerator.Create
		m_pParent = Parent
		m_pxmlElement = XMLElement
		
		Dim xmlHelper As New XML(XMLElement)
		
		xmlHelper.SetAttribute(m_pAttributes, "on_update_only", False, "boolean")
           xmlHelper.SetAttribute(m_pAttributes, "update_if_not_null", False, "boolean")
           xmlHelper.SetAttribute(m_pAttributes, "update_on_load", False, "boolean")
           ' A missing setting is only traced here, so the form still loads; SetValue repeats the
           ' same check and throws AppException when the value is used.
           xmlHelper.SetAttribute(m_pAttributes, "date_column_name", String.empty, "empty")
           If m_pAttributes("date_column_name") = String.empty Then
               App.Trace(ResMan.GetString("ERR_DATE_COLUMNNAME"), App.logSeverity.Error, , XMLElement)
           End If
           xmlHelper.SetAttribute(m_pAttributes, "number_of_years", String.empty, "empty")
           xmlHelper.SetAttribute(m_pAttributes, "number_of_months", String.empty, "empty")
           xmlHelper.SetAttribute(m_pAttributes, "number_of_days", String.empty, "empty")

           ' At least one of the three offsets must be given, and any one alone is enough.
           If m_pAttributes("number_of_years") = String.empty And m_pAttributes("number_of_months") = String.empty And m_pAttributes("number_of_days") = String.empty Then
               App.Trace(ResMan.GetString("ERR_NUMBER_ADDDATE"), App.logSeverity.Error, , XMLElement)
           End If
       End Sub
	
	Public Sub Destroy() Implements IValueGenerator.Destroy
	End Sub
	
	''' <summary>
	''' Falls back from an identifier attribute to a name attribute, then to the element's tag name.
	''' </summary>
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
	''' Returns Default when the key is absent or the lookup throws, for example on a Nothing name.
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
	''' Nothing unless the parent is an IDataObject, whose workspace is passed through.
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

           ' While the form is loading, the value is left alone unless update_on_load is true.
           If Attribute("update_on_load") = False And App.CurrentFormStatus = App.enumFormStatus.IsLoading Then
               Exit Sub
           End If

           Try
               ' Permet de prendre uniquement lors des nleffes
               Dim bSetValue As Integer
               ' bSetValue is 1 when the target holds DBNull or text that trims to empty, and 0
               ' when it already has content.
               If (Not TypeOf (row.Item(column.ColumnName)) Is DBNull AndAlso Not String.Empty.Equals(Trim(row.Item(column.ColumnName)))) Then
                   bSetValue = 0
               Else
                   bSetValue = 1
               End If

               ' An existing target value is overwritten only when update_if_not_null is true.
               If CBool(bSetValue) OrElse Attribute("update_if_not_null") Then
                   Dim parentTable As ITable = row.Table

                   Dim parentColumn As String = m_pAttributes("date_column_name")

                   If parentColumn = String.empty Then
                       Throw New AppException(ResMan.GetString("ERR_DATE_COLUMNNAME"), m_pxmlElement)
                   End If

                   ' Stops with an error when looking up the source name on the row's table yields
                   ' Nothing.
                   If parentTable.Item(parentColumn) Is Nothing Then
                       Throw New AppException(ResMan.GetString("ERR_COLUMNVALUE_NAME_").Replace("%0", column.ColumnName), m_pxmlElement)
                   End If

                   'recuperer les valeurs des attributs number_of_days, number_of_months, number_of_years

                   Dim str_num_of_days As String = m_pAttributes("number_of_days")
                   Dim str_num_of_months As String = m_pAttributes("number_of_months")
                   Dim str_num_of_years As String = m_pAttributes("number_of_years")

                   If str_num_of_days = String.empty And str_num_of_months = String.empty And str_num_of_years = String.empty Then
                       Throw New AppException(ResMan.GetString("ERR_NUMBER_ADDDATE"), m_pxmlElement)
                   End If

                   Dim num_of_days As Double = 0
                   Dim num_of_months As Double = 0
                   Dim num_of_years As Double = 0
                   ' Any offset that does not convert to Double becomes the ERR_NUMBER_ADDDATE
                   ' error, so one bad setting fails the whole generation.
                   Try
                       If str_num_of_days <> String.empty Then
                           num_of_days = CDbl(str_num_of_days)
                       End If
                       If str_num_of_months <> String.empty Then
                           num_of_months = CDbl(str_num_of_months)
                       End If
                       If str_num_of_years <> String.empty Then
                           num_of_years = CDbl(str_num_of_years)
                       End If
                   Catch
                       Throw New AppException(ResMan.GetString("ERR_NUMBER_ADDDATE"), m_pxmlElement)
                   End Try
                   Dim sError As String = String.Empty

                   ' A null source date leaves the target unchanged rather than clearing it.
                   If Not TypeOf (row.Item(parentColumn)) Is DBNull Then
                       ' With Option Strict off, a non-date source value is converted here; a
                       ' failed conversion is caught below and wrapped as ERR_ADDDAYS_GENERATE_.
                       Dim row_val As Date = row.Item(parentColumn)
                       Dim result_date As Date = row_val

                       ' Offsets apply in the order days, months, years. Days may be fractional,
                       ' but months and years go through CInt, which rounds half to even, so 1.5
                       ' months adds 2 and 2.5 also adds 2.
                       If num_of_days <> 0 Then
                           result_date = result_date.AddDays(num_of_days)
                       End If
                       If num_of_months <> 0 Then
                           ' AddMonths clamps to the last day of the month, so day 31 plus one
                           ' month lands on the 28th, 29th or 30th of a shorter month.
                           result_date = result_date.AddMonths(CInt(num_of_months))
                       End If

                       If num_of_years <> 0 Then
                           result_date = result_date.AddYears(CInt(num_of_years))
                       End If

                       row.Item(column.ColumnName) = result_date
                   End If
               End If
           Catch ex As AppException
               Throw ex
           Catch ex As Exception
               Throw New AppException(ex, ResMan.GetString("ERR_ADDDAYS_GENERATE_").Replace("%0", column.ColumnName), m_pxmlElement)
           End Try
       End Sub
End Class
