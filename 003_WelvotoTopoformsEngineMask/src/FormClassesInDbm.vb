' Gathers the form classes declared in a configuration XML element and dispatches data-binding
' calls to them. Create follows reference tags to the dataset, its active subdatasets and their
' tables. It instantiates one binder per form instance under each table's forms node and files it
' in the inherited Hashtable under its row class name, each key holding an ArrayList of binders.
' It also fills m_pAttributes with configuration values and registers itself and each binder with
' DataReceiverCollection. Calls for specific rows go to binders filed under the rows' type name,
' while row-level commands are broadcast to every binder.
Imports Welvoto.Topoforms.Engine
Imports Welvoto.Topoforms.Engine.API

''' <summary>
''' Keys are row class names matched against the full type name of incoming rows; values are
''' ArrayLists in creation order, and that order decides which binder BindData picks.
''' </summary>
Public Class FormClassesInDbm
       Inherits Hashtable
       Implements Binding.IDataReceiver
       '------------------------------------------------------------------------------------------
	' VARIABILI
	'------------------------------------------------------------------------------------------
	Protected m_pParent As IObject
	Protected m_pXmlElement As System.Xml.XmlElement
	Protected m_pAttributes As Hashtable

	'------------------------------------------------------------------------------------------
	' Metodi
	'------------------------------------------------------------------------------------------
	Public Sub New()
		'INITIALIZE VARs
		m_pAttributes = New Hashtable()
	End Sub

	Overridable Sub Create(ByVal [Parent] As Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Engine.IObject.Create
		' m_pParent must be set before CreateCollection, since every created binder receives it as
		' parent.
		m_pParent = [Parent]
		m_pXmlElement = XMLElement

           Dim pXml As New Engine.API.XML(m_pXmlElement)
		CreateCollection(pXml.LoadReferenceTag("forms_node", True, False, True))

           ' Each call names a key in m_pAttributes, a fallback value and a type tag; Attribute
           ' and Identifier read these keys back, so they must be filled before the registration
           ' below.
           pXml.SetAttribute(Me.m_pAttributes, "identifier", Nothing, "empty")
		pXml.SetAttribute(Me.m_pAttributes, "always_validate_on_update", False, "boolean")
		pXml.SetAttribute(Me.m_pAttributes, "validate_on_node_change", True, "boolean")
		pXml.SetAttribute(Me.m_pAttributes, "back_enabled_color", System.Drawing.SystemColors.Window.ToString, "empty")
		pXml.SetAttribute(Me.m_pAttributes, "back_disabled_color", System.Drawing.SystemColors.InactiveBorder.ToString, "empty")
		pXml.SetAttribute(Me.m_pAttributes, "fore_disabled_color", System.Drawing.SystemColors.GrayText.ToString, "empty")
		pXml.SetAttribute(Me.m_pAttributes, "flash_repeat", 4, "empty") 'DEFAULT REPEAT FLASH
		pXml.SetAttribute(Me.m_pAttributes, "flash_interval", 300, "empty") 'DEFAULT INTERVAL FLASH
		pXml.SetAttribute(Me.m_pAttributes, "selectable_layer", False, "boolean")
		pXml.SetAttribute(Me.m_pAttributes, "synchronize_layer", False, "boolean")
           pXml.SetAttribute(Me.m_pAttributes, "application_name", "TopoForms", "empty")
           pXml.SetAttribute(Me.m_pAttributes, "document_path", String.Empty, "empty")
		pXml.SetAttribute(Me.m_pAttributes, "buffer_factor", 10, "empty")
           pXml.SetAttribute(Me.m_pAttributes, "minimum_zoom_scale", 0, "empty")
           pXml.SetAttribute(Me.m_pAttributes, "edit_mode", False, "empty")
           pXml.SetAttribute(Me.m_pAttributes, "open_form_on_create", False, "empty")
           pXml.SetAttribute(Me.m_pAttributes, "modal_form_on_create", False, "empty")
           pXml.SetAttribute(Me.m_pAttributes, "error_message_type", 0, "empty")
           pXml.SetAttribute(Me.m_pAttributes, "show_navigator_max_msg", True, "boolean")
           pXml.SetAttribute(Me.m_pAttributes, "search_in_domain", False, "empty")
           pXml.SetAttribute(Me.m_pAttributes, "log_debug", False, "empty")
           pXml.SetAttribute(Me.m_pAttributes, "can_change_thematic", False, "empty")

           ' Registration uses Identifier, which takes the identifier attribute filled above, then
           ' name, then the element's tag name.
           Binding.DataReceiverCollection.AddDataReceiver(Me.Identifier, Me)
	End Sub

	Sub Destroy() Implements Engine.IObject.Destroy
		Dim pFormClass As FormClass

		' Each entry is cast to FormClass, so every stored binder must be one; each is destroyed
		' before its list and then the table are cleared.
		For Each pEntry As DictionaryEntry In Me
			Dim pFormClasses As ArrayList = pEntry.Value
			For Each pObject As Object In pFormClasses
				pFormClass = pObject
				pFormClass.Destroy()
			Next
			pFormClasses.Clear()
		Next

		Clear()
	End Sub

	ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Engine.IObject.Attribute
		Get
			Try
                   ' A missing key or any lookup failure returns the caller's default instead of
                   ' throwing.
                   If Not (m_pAttributes.Contains(Name)) Then Return [default]
                   Return m_pAttributes(Name)
               Catch
                   Return [default]
               End Try

		End Get
	End Property

	Public ReadOnly Property Identifier() As String Implements Engine.IObject.Identifier
		Get
			If (m_pAttributes.Contains("identifier")) Then Return m_pAttributes("identifier")
			If (m_pAttributes.Contains("name")) Then Return m_pAttributes("name")
			' Before Create has run, m_pXmlElement is Nothing, so with neither key present this
			' line throws a NullReferenceException.
			Return m_pXmlElement.Name
		End Get
	End Property

	Function BindData(ByVal pRows() As Engine.Data.IRow, Optional ByVal Behaviour As String = "") As Object Implements Engine.Binding.IDataReceiver.BindData
		' Only the first row decides the target. Its runtime type's full name selects the list,
		' and the first binder whose IsClassName accepts that row receives all rows. Example: rows
		' of type A.Parcel go only to the earliest matching binder filed under "A.Parcel".
		If pRows Is Nothing OrElse pRows.Length = 0 OrElse pRows(0) Is Nothing Then Return Nothing

		Dim FormClasses As ArrayList = Me(pRows(0).GetType.FullName)
		If Not FormClasses Is Nothing Then
			For Each pFormClass As FormClass In FormClasses
				If pFormClass.IsClassName(pRows(0)) Then
                       Return pFormClass.BindData(pRows, Behaviour)
                   End If
			Next
		End If

		Return Nothing
	End Function

	Function BindNewData(ByVal pRows() As Engine.Data.IRow) As Object Implements Engine.Binding.IDataReceiver.BindNewData
		' Chooses the target exactly as BindData does and returns Nothing when no binder matches.
		If pRows Is Nothing OrElse pRows.Length = 0 OrElse pRows(0) Is Nothing Then Return Nothing

		Dim FormClasses As ArrayList = Me(pRows(0).GetType.FullName)
		If Not FormClasses Is Nothing Then
			For Each pFormClass As FormClass In FormClasses
				If pFormClass.IsClassName(pRows(0)) Then
                       Return pFormClass.BindNewData(pRows)
                   End If
			Next
		End If

		Return Nothing
	End Function

	Sub UnbindData(ByVal pRows() As Engine.Data.IRow, ByVal eTransaction As Engine.Binding.transactionAction) Implements Engine.Binding.IDataReceiver.UnbindData
		' Without rows, every binder is unbound with Nothing; with rows, unlike BindData, every
		' matching binder in the list is unbound, not only the first.
		If pRows Is Nothing Then
			For Each pEntry As DictionaryEntry In Me
				Dim pFormClasses As ArrayList = pEntry.Value
				For Each pFormClass As IFormClass In pFormClasses
					pFormClass.UnbindData(Nothing, eTransaction)
				Next
			Next
		Else
			If pRows.Length = 0 Then Return
			If pRows(0) Is Nothing Then Return

			Dim pFormClasses As ArrayList = Me(pRows(0).GetType.FullName)
			If Not pFormClasses Is Nothing Then
				For Each pFormClass As IFormClass In pFormClasses
					If pFormClass.IsClassName(pRows(0)) Then
						pFormClass.UnbindData(pRows, eTransaction)
					End If
				Next
			End If
		End If
	End Sub

	Sub UpdateRow(ByRef cancel As Boolean) Implements Binding.IDataReceiver.UpdateRow
		' cancel is passed by reference, so a binder that sets it stops the traversal. With three
		' binders where the second sets cancel, the third is skipped and the caller sees True. A
		' True value on entry skips all binders.
		For Each pEntry As DictionaryEntry In Me
			If cancel Then Exit For

			Dim pFormClasses As ArrayList = pEntry.Value
			For Each pFormClass As FormClass In pFormClasses
				If cancel Then Exit For

				pFormClass.UpdateRow(cancel)
			Next
		Next
	End Sub

	Sub UndoRow() Implements Binding.IDataReceiver.UndoRow
		' Undo, add and copy are broadcast to every binder with no way to stop early.
		For Each pEntry As DictionaryEntry In Me
			Dim pFormClasses As ArrayList = pEntry.Value
			For Each pFormClass As FormClass In pFormClasses
				pFormClass.UndoRow()
			Next
		Next
	End Sub

	Sub AddRow() Implements Binding.IDataReceiver.AddRow
		For Each pEntry As DictionaryEntry In Me
			Dim pFormClasses As ArrayList = pEntry.Value
			For Each pFormClass As FormClass In pFormClasses
				pFormClass.AddRow()
			Next
		Next
	End Sub

	Sub CopyRow(ByVal pRowToCopy As Engine.Data.IRow) Implements Binding.IDataReceiver.CopyRow
		For Each pEntry As DictionaryEntry In Me
			Dim pFormClasses As ArrayList = pEntry.Value
			For Each pFormClass As FormClass In pFormClasses
				pFormClass.CopyRow(pRowToCopy)
			Next
		Next
	End Sub

	Sub DeleteRow(ByRef cancel As Boolean) Implements Binding.IDataReceiver.DeleteRow
		' Stops at the first binder that sets cancel, as UpdateRow does.
		For Each pEntry As DictionaryEntry In Me
			If cancel Then Exit For

			Dim pFormClasses As ArrayList = pEntry.Value
			For Each pFormClass As FormClass In pFormClasses
				If cancel Then Exit For

				pFormClass.DeleteRow(cancel)
			Next
		Next
	End Sub

	Sub RefreshRow() Implements Binding.IDataReceiver.RefreshRow
		For Each pEntry As DictionaryEntry In Me
			Dim pFormClasses As ArrayList = pEntry.Value
			For Each pFormClass As FormClass In pFormClasses
				' Only visible binders are refreshed.
				If pFormClass.Visible Then
					pFormClass.RefreshRow()
				End If
			Next
		Next
	End Sub

	Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements Binding.IDataReceiver.GetInfoRow
		' The result comes from the last binder called: a binder that clears propagate ends the
		' search with its own answer. With no binders, or with propagate False on entry, Nothing
		' is returned.
		Dim Res As Object = Nothing
		For Each pEntry As DictionaryEntry In Me
			If propagate = False Then Exit For

			Dim pFormClasses As ArrayList = pEntry.Value
			For Each pFormClass As FormClass In pFormClasses
				If propagate = False Then Exit For

				Res = pFormClass.GetInfoRow(name, propagate, params)
			Next
		Next
		Return Res
	End Function

	Sub Locate() Implements Binding.IDataReceiver.Locate
	End Sub

	Sub AddToSelection() Implements Binding.IDataReceiver.AddToSelection
	End Sub

	Sub SetRelated(ByVal relatedRow As Data.IRow) Implements Binding.IDataReceiver.SetRelated
	End Sub

	Function GetBindedRows() As Data.IRow() Implements Binding.IDataReceiver.GetBindedRows
	End Function

	ReadOnly Property Workspace() As Data.IWorkspace Implements Data.IDataObject.Workspace
		Get
			' The workspace comes from the parent only when the parent is a data object; otherwise
			' Nothing is returned.
			If (m_pParent Is Nothing) OrElse (Not TypeOf m_pParent Is Engine.Data.IDataObject) Then Return Nothing

			Dim pDataObject As Engine.Data.IDataObject = m_pParent
			Return pDataObject.Workspace
		End Get
	End Property

       Protected Sub CreateCollection(ByVal pXmlElement As System.Xml.XmlElement)
           ' Reached from Create with the forms_node reference; a missing node at either step
           ' leaves the table empty.
           If (pXmlElement Is Nothing) Then Return

           Dim pXML As XML = New XML(Nothing)

           pXML.XMLElement = pXmlElement
           pXmlElement = pXML.LoadReferenceTag("dataset_node", True, False, True)
           If pXmlElement Is Nothing Then Return

           pXML.XMLElement = pXmlElement

           Dim subdatasets_node As System.Xml.XmlElement = pXML.LoadReferenceTag("subdatasets_node", False, False, True)
           ' Active subdatasets are processed before the main tables_node, so their binders come
           ' earlier in each list and win in BindData when several accept the same row.
           If Not subdatasets_node Is Nothing AndAlso subdatasets_node.HasChildNodes Then
               For i As Integer = 0 To subdatasets_node.ChildNodes.Count - 1
                   ' Comment children are skipped, and every other child is cast to XmlElement, so
                   ' the subdatasets node must hold only elements and comments.
                   If subdatasets_node.ChildNodes.Item(i).NodeType <> System.Xml.XmlNodeType.Comment Then
                       Dim subdataset_node = CType(subdatasets_node.ChildNodes.Item(i), System.Xml.XmlElement)
                       Dim subdataset_xml = New XML(subdataset_node)
                       Dim active = CBool(subdataset_xml.LoadTag("active", "boolean", False, False, True, True))
                       ' Only subdatasets whose active tag reads true contribute their tables.
                       If active Then
                           Dim tables_node = CType(subdataset_xml.LoadReferenceTag("tables_node", True, False, True), System.Xml.XmlElement)
                           If Not tables_node Is Nothing Then
                               CreateFormClass(tables_node)
                           End If
                       End If
                   End If
               Next
           End If
           pXmlElement = pXML.LoadReferenceTag("tables_node", True, False, True)
           If Not pXmlElement Is Nothing Then
               CreateFormClass(pXmlElement)
           End If
       End Sub

	Protected Sub CreateFormClass(ByVal pXmlElement As System.Xml.XmlElement)
           Dim pXML As XML = New XML(Nothing)

		' Each element child is a table; non-element children are skipped at both levels.
		For Each pChidNode As System.Xml.XmlNode In pXmlElement.ChildNodes
			If pChidNode.NodeType <> System.Xml.XmlNodeType.Element Then
				Continue For
			End If

			' One XML helper is reused, pointed first at the current table and then at each form
			' instance; the outer loop resets it on each pass.
			pXML.XMLElement = pChidNode
			Dim pFormsNode As System.Xml.XmlElement = pXML.LoadReferenceTag("forms_node", False, False, True)
			If Not pFormsNode Is Nothing Then
				For Each pFormInstance As System.Xml.XmlNode In pFormsNode.ChildNodes
					If pFormInstance.NodeType <> System.Xml.XmlNodeType.Element Then
						Continue For
					End If

                       pXML.XMLElement = pFormInstance
                       If Not pXML.XMLElement Is Nothing Then
                           'CREATE INSTANCE CONTROL
                           Dim pFormClass As Binding.Control.IBinder = pXML.CreateInstance("assembly_name", "class_name", Nothing)
                           If Not pFormClass Is Nothing Then
                               ' Create runs before RowClassName and Identifier are read, so the
                               ' key and the registration come from the initialized binder.
                               pFormClass.Create(m_pParent, pFormInstance)

                               Dim pFormClasses As ArrayList = Me(pFormClass.RowClassName)
                               ' A list is created on the first use of a row class name; later
                               ' binders for the same name are appended behind it.
                               If pFormClasses Is Nothing Then
                                   pFormClasses = New ArrayList()
                                   Me.Add(pFormClass.RowClassName, pFormClasses)
                               End If
                               ' Each binder is also registered as a data receiver under its own
                               ' identifier, besides being reachable through this collection.
                               Binding.DataReceiverCollection.AddDataReceiver(CType(pFormClass, IObject).Identifier, pFormClass)
                               pFormClasses.Add(pFormClass)
                           End If
                       End If
                   Next
			End If
		Next
	End Sub
End Class
