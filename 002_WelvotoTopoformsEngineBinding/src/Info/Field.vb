' Binds one data-row column to one property of a control and validates it. Create loads the
' settings into m_pAttributes, and the read-only properties return them with fallbacks.
' BindingValue moves values between the row and the binding through FormatValue and DeformatValue.
' ItemValue reads and writes the control property by reflection, turning a configured null
' property value into DBNull and applying date formats. GetInfoRow answers the IsValid query and
' clears the ByRef propagate flag on failure, which DataSender uses to stop asking further
' receivers.
Imports Welvoto.Topoforms.Engine
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.API
Imports System.Xml
Imports System.Globalization
Imports System.Reflection
Imports System.Windows.Forms

Namespace Info

Public Class Field
	Inherits [Object]
	Implements IField

#Region " IObject"

	Public Overrides Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement)

		MyBase.Create(Parent, XMLElement)

		Dim pAPIXML As New API.XML(XMLElement)
		' Each call loads one setting from the element into m_pAttributes with the given fallback;
		' the getters below read these keys back.
		pAPIXML.SetAttribute(m_pAttributes, "binding_field_name", Nothing, "empty")
		pAPIXML.SetAttribute(m_pAttributes, "binding_field_change_event", Nothing, "empty")
		pAPIXML.SetAttribute(m_pAttributes, "property_name", Nothing, "empty")
		pAPIXML.SetAttribute(m_pAttributes, "property_change_event", Nothing, "empty")
		pAPIXML.SetAttribute(m_pAttributes, "property_null_value", Nothing, "empty")
		pAPIXML.SetAttribute(m_pAttributes, "on_delete", False, "boolean")
		pAPIXML.SetAttribute(m_pAttributes, "on_delete_method_name", "Destroy", "empty")

	End Sub

	Public Overrides Sub Destroy()

		MyBase.Destroy()

	End Sub

#End Region

#Region " IBindingField"

	Default Public Overloads Overrides Property BindingValue(ByVal pRow As IRow, Optional ByVal autoUpdate As Boolean = True) As Object
		Get

			Try

				' A missing row, a row without a table, or a Detached Row all read as the
				' formatted null_value instead of failing.
				If pRow Is Nothing Then Return FormatValue(Me.Attribute("null_value"))

				If pRow.Table Is Nothing Then Return FormatValue(Me.Attribute("null_value"))

				If TypeOf pRow Is Row Then
					If DirectCast(pRow, System.Data.DataRow).RowState = System.Data.DataRowState.Detached Then
						Return FormatValue(Me.Attribute("null_value"))
					End If
				End If

				If pRow.Table.Column(BindingPropertyParameter) Is Nothing Then
					' A missing column is tolerated only when null_value is exactly "Tous"; any
					' other configuration raises a warning naming the column and the table.
					If Me.Attribute("null_value") = "Tous" Then
						Return FormatValue(Me.Attribute("null_value"))
					Else
						Throw New AppException(ResMan.GetString("WAR_COLUMN_VALUE_DOES_NOT_EXIST_").Replace("%0", BindingPropertyParameter).Replace("%1", pRow.Table.Name), m_pXmlElement, MessageBoxIcon.Exclamation)
					End If
				End If

				Return FormatValue(pRow(BindingPropertyParameter)) 'Use the property parameter as the row column name

			Catch myException As AppException
				Throw myException
			Catch exc As Exception
				Throw New AppException(exc, ResMan.GetString("WAR_ROW_VALUE_CANNOT_BE_READ_").Replace("%0", BindingPropertyParameter).Replace("%1", pRow.Table.Name), m_pXmlElement, MessageBoxIcon.Exclamation)
			End Try

		End Get
		Set(ByVal Value As Object)

			' Writes to a Detached Row or to a row without a table are dropped silently, matching
			' the reader's tolerance.
			If TypeOf pRow Is Row Then
				If DirectCast(pRow, System.Data.DataRow).RowState = System.Data.DataRowState.Detached Then Exit Property
			End If

			If pRow.Table Is Nothing Then Exit Property 'sometimes it may happen in binding

			Try

				If pRow.Table.Column(BindingPropertyParameter) Is Nothing Then
					Throw New AppException(ResMan.GetString("WAR_COLUMN_VALUE_DOES_NOT_EXIST_").Replace("%0", BindingPropertyParameter).Replace("%1", pRow.Table.Name), m_pXmlElement, MessageBoxIcon.Exclamation)
				End If

				' Dirty is read before the write, so the check below can tell whether this write
				' alone made the row dirty.
				Dim bDirty As Boolean = pRow.Dirty
				pRow(BindingPropertyParameter) = DeformatValue(Value) 'Use the property parameter as the row column name

				'Optimisation : correction due à la perte de la propriété Dirty
				If bDirty = False And pRow.Dirty = True Then 'Eviter de marquer precipitamment de rang sale il s'agit
					' If the row was clean and this write dirtied it, Dirty is reset when
					' null_value is neither Nothing, DBNull nor empty; with null_value "0",
					' binding into a clean row leaves it clean, while an empty null_value leaves
					' it dirty.
					If Not Me.Attribute("null_value") Is Nothing Then
						If Not TypeOf Me.Attribute("null_value") Is DBNull Then
							If Me.Attribute("null_value") <> String.Empty Then 'Pour binding apres insertion erronées. Contre-indication : Il n'est plus possible de résestimer la valeur de binding_nul_value
								pRow.Dirty = False
							End If
						End If
					End If
				End If

				' The row is saved at once only when both the auto_update attribute and the
				' autoUpdate argument are true; autoUpdate defaults to True.
				If Me.Attribute("auto_update") AndAlso autoUpdate Then
					pRow.Update(False)
				End If

			Catch myException As AppException
				Throw myException
			Catch exc As Exception
				Throw New AppException(exc, ResMan.GetString("WAR_ROW_VALUE_CANNOT_BE_SET_").Replace("%0", DeformatValue(Value).ToString).Replace("%1", BindingPropertyParameter), m_pXmlElement, MessageBoxIcon.Exclamation)
			End Try

		End Set
	End Property

	Public Overrides ReadOnly Property BindingNullValue() As Object
		Get
			Return FormatValue(Me.Attribute("null_value"))
		End Get
	End Property

	Public Overrides Property ItemValue(ByVal bindingObject As Object) As Object
		Get

			' The property is looked up by ItemPropertyName on the object's runtime type, so any
			' object exposing that public property works; bindingObject.name is late-bound and
			' only feeds the message.
			Dim propertyInfo As PropertyInfo = bindingObject.GetType.GetProperty(ItemPropertyName)
			If propertyInfo Is Nothing Then
				Throw New AppException(ResMan.GetString("WAR_PROPERTY_NAME_DOES_NOT_EXIST_").Replace("%0", ItemPropertyName).Replace("%1", bindingObject.name), m_pXmlElement, MessageBoxIcon.Exclamation)
			End If
			Return FormatProperty(propertyInfo.GetValue(bindingObject, Nothing))

		End Get
		Set(ByVal Value As Object)

			' Nothing is rejected: the assertion reports it to the trace listeners, and the write
			' is then skipped.
			Trace.Assert(Value IsNot Nothing, "Value is nothing")
			If Value Is Nothing Then Exit Property

			Try
				Dim propertyInfo As PropertyInfo = bindingObject.GetType.GetProperty(ItemPropertyName)
				If propertyInfo Is Nothing Then
					Throw New AppException(ResMan.GetString("WAR_PROPERTY_NAME_DOES_NOT_EXIST_").Replace("%0", ItemPropertyName).Replace("%1", bindingObject.name), m_pXmlElement, MessageBoxIcon.Exclamation)
				End If
				propertyInfo.SetValue(bindingObject, Value, Nothing)
			Catch exc As Exception
				Throw New AppException(ResMan.GetString("WAR_PROPERTY_VALUE_CANNOT_BE_SET_").Replace("%0", ItemPropertyName).Replace("%1", bindingObject.name), m_pXmlElement, MessageBoxIcon.Exclamation)
			End Try
		End Set
	End Property

#Region " IField"

	Public Overloads Overrides ReadOnly Property Description(ByVal row As IRow) As String
		Get

			Try

				' Order of preference: the description attribute, then the bound column's own
				' description, then the column name in quotes, for example 'nom' when no row is
				' given.
				Dim pDescription As String = Me.Attribute("description", String.Empty)
				If pDescription = String.Empty Then
					If Not (row Is Nothing) Then
						If Not BindingPropertyParameter = String.Empty Then
							Dim Column As IColumn = row.Table.Column(BindingPropertyParameter)
							Return Column.Description
						Else
							Return "'" & BindingPropertyParameter & "'"
						End If
					Else
						Return "'" & BindingPropertyParameter & "'"
					End If
				Else
					Return pDescription
				End If

			Catch exc As Exception
				Return "Non défini"
			End Try

		End Get
	End Property

	Public Overrides Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object

		' Validation runs only when the validate attribute is true; otherwise the result is
		' Nothing.
		If Not Me.Attribute("validate") Then Return Nothing

		Try

			Dim pDataRow As IRow = CType(params(0), IRow)
			Dim pControl As Object = params(1)
			If pDataRow.Dirty = False And App.AlwaysValidateOnUpdate = False Then
				'J002: Ne pas embêter l'utilisateur en affichant des
				'messages d'erreurs alors qu'il n'a rien modifié
				Return Nothing
			End If

			Dim pControl2 As System.Windows.Forms.Control = CType(pControl, System.Windows.Forms.Control)
			' Validation is skipped while the form owns other forms, and when the control is
			' disabled or is a read-only text box; a control with no form throws here and ends in
			' the empty Catch, so the result is Nothing too.
			If pControl2.FindForm.OwnedForms.Length > 0 Then Return Nothing
			If pControl2.Enabled = False Then Return Nothing
			If CType(pControl, System.Windows.Forms.Control).FindForm Is Nothing Then Return Nothing
			If TypeOf pControl Is TextBoxBase Then
				If CType(pControl, TextBoxBase).ReadOnly Then
					Return Nothing
				End If
			End If

			Dim pMessage As String = String.Empty
			Dim pPropertyInfo As PropertyInfo
			Dim bValid As Boolean
			Select Case name

				Case "IsValid"

					' A control exposing a Boolean Valid property is checked first; if it reports
					' False, the row check is never reached.
					pPropertyInfo = pControl.GetType.GetProperty("Valid")
					If Not pPropertyInfo Is Nothing Then
						bValid = CType(pPropertyInfo.GetValue(pControl, Nothing), Boolean)
						If bValid = False Then
							propagate = False
							'Dans le manager formel veut isoler le control-liste des controls d'un groupe pour pouvoir rafraichir indépendaminent la liste
							'et éventuellement les boutons
							'Pour cela il faut isoler ce control-liste du test d'obligation
							If Me.BindingPropertyParameter.StartsWith("val_") Then Return Me.Description(pDataRow)
							If pMessage = String.Empty Then
								Return Me.Description(pDataRow) & " n'est pas valide"
							Else
								Return Me.Description(pDataRow) & " n'est pas valide (" & pMessage & ")"
							End If
						End If
					End If

					' The control's current value, read through ItemValue, is checked against the
					' row's rule for the bound column.
					If pDataRow.IsValid(BindingPropertyParameter, Me.ItemValue(pControl), pMessage) = False Then

						' Columns named warn_ only show a message box and keep propagate, so the
						' result stays Nothing and later receivers are still asked; val_ columns
						' return the bare description, and others append n'est pas valide plus the
						' message if there is one.
						If BindingPropertyParameter.StartsWith("warn_") Then
							Dim message As String
							message = Me.Description(pDataRow)
							App.InfoMsgBox.Show(message, ResMan.GetString("INF_NOTVALID_TITLE"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
						Else
							propagate = False
							If BindingPropertyParameter.StartsWith("val_") Then Return Me.Description(pDataRow)
							If pMessage = String.Empty Then
								Return Me.Description(pDataRow) & " n'est pas valide"
							Else
								Return Me.Description(pDataRow) & " n'est pas valide (" & pMessage & ")"
							End If
						End If

					End If

			End Select

		Catch
		End Try

	End Function

	Public ReadOnly Property BindingPropertyChangeEvent() As String
		Get
			' Falls back to OnRowUpdate only when the key is absent from m_pAttributes.
			If m_pAttributes.Contains("binding_field_change_event") Then
				Return m_pAttributes.Item("binding_field_change_event")
			Else
				Return "OnRowUpdate"
			End If
		End Get
	End Property

	Public ReadOnly Property BindingPropertyParameter() As String Implements IField.BindingPropertyParameter
		Get
			Return m_pAttributes.Item("binding_field_name")
		End Get
	End Property

	Public ReadOnly Property ItemPropertyChangeEvent() As String Implements IField.ItemPropertyChangeEvent
		Get
			' Without a configured event, the name follows the property: for example, property
			' Text gives TextChanged.
			If m_pAttributes.Contains("property_change_event") Then
				Return m_pAttributes.Item("property_change_event")
			Else
				Return ItemPropertyName & "Changed"
			End If
		End Get
	End Property

	Public ReadOnly Property ItemPropertyName() As String Implements IField.ItemPropertyName
		Get
			Try
				Return Me.Attribute("property_name", String.Empty)
			Catch
				Return String.Empty
			End Try
		End Get
	End Property

	''' <summary>
	''' A property value equal to property_null_value is stored as DBNull. Equals also compares
	''' type, so Integer 0 does not match the string "0"; Nothing (a combo without selection) matches
	''' no property_null_value.
	''' </summary>
	Protected Function FormatProperty(ByVal propertyValue As Object) As Object
		If Me.Attribute("property_null_value") Is Nothing Then
			Return FormatSpecificValue(propertyValue)
		Else
			If Object.Equals(propertyValue, Me.Attribute("property_null_value")) Then
				Return DBNull.Value
			Else
				Return FormatSpecificValue(propertyValue)
			End If
		End If
	End Function

	Protected Function FormatSpecificValue(ByVal Value As Object) As Object

		Dim result As Object = Value

		Try
			' Only a Format starting with # is treated as a date format; the rest is a .NET date
			' pattern, so "#dd/MM/yyyy" renders a date without its time, and a bare "#" returns
			' the value unformatted.
			If Left(Format, 1) = "#" Then 'Permet d'afficher des dates sans hh:mm:ss ou d'autres formats de date
				' DBNull stays DBNull, and the text @Now is replaced by the current local time.
				If TypeOf result Is DBNull Then Return DBNull.Value
				If result.ToString() = "@Now" Then
					result = Date.Now
				Else
					If TypeOf Value Is DBNull Then
						result = Date.Parse(CStr(result), New CultureInfo(Attribute("culture").ToString))
					End If
				End If
				If Format.Length > 1 Then
					Return CDate(result).ToString(Format.Substring(1))
				Else
					Return result
				End If
			End If
		Catch
			' Any failure, for example a value that CDate cannot convert, returns the value as it
			' stood.
			Return result
		End Try

		Return result

	End Function

#End Region

#End Region

End Class

End Namespace
