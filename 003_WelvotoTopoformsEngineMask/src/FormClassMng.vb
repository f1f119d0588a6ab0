''' <summary>
''' Stores per-user settings for one form in an XML file with a root Forms element, one Form element
''' per form keyed by its name attribute, and each setting held as an attribute of that element.
''' InitializePosition and GetParam read through GetFormAttribute. SavePosition and SaveParam find
''' or create the form's element, set attributes, and save the whole document through the shared
''' XmlDocMng. Every access addresses the file by the resource string XML_FORM_FILENAME and the
''' application name, and the first access to a missing file creates it with an empty Forms root.
''' The key is fixed when a form is assigned, and restoring or saving a position needs a form.
''' </summary>
Public Class FormClassMng
	'VARIABILI
	Private m_pForm As Windows.Forms.Form
	Private m_sFormName As String
	Private m_sApplicationName As String
	Private m_bErrorEnabled As Boolean
	Private m_pXmlDocManager As New Engine.API.XmlDocMng

	Public Sub New()
		Me.New(Nothing, String.Empty, True)
	End Sub

	Public Sub New(ByVal bErrorEnabled As Boolean)
		Me.New(Nothing, String.Empty, bErrorEnabled)
	End Sub

	''' <summary>
	''' Unlike the FormClass constructors, the key here is only the form's Name with no identifier
	''' prefix, so settings saved through one overload are not found through the other; pForm must
	''' not be Nothing because Name is read at once.
	''' </summary>
	Public Sub New(ByVal pForm As Windows.Forms.Form, ByVal sApplicationName As String)
		m_pForm = pForm
		m_sFormName = pForm.Name
		m_sApplicationName = sApplicationName
		m_bErrorEnabled = True
	End Sub

	Public Sub New(ByVal pForm As FormClass)
		Me.New(pForm, String.Empty, True)
	End Sub

	Public Sub New(ByVal pForm As FormClass, ByVal sApplicationName As String)
		Me.New(pForm, sApplicationName, True)
	End Sub

	''' <summary>
	''' The key joins Identifier and Name. For example, identifier "orders" and name "frmMain"
	''' give "orders.frmMain", so instances with different identifiers keep separate entries.
	''' pForm may be Nothing; the form can then be assigned through the Form property.
	''' </summary>
	Public Sub New(ByVal pForm As Mask.FormClass, ByVal sApplicationName As String, ByVal bErrorEnabled As Boolean)
		m_pForm = pForm
		If pForm IsNot Nothing Then
			m_sFormName = pForm.Identifier & "." & pForm.Name
		End If
		m_sApplicationName = sApplicationName
		m_bErrorEnabled = bErrorEnabled
	End Sub

	Public Property Form() As FormClass
		Get
			Return m_pForm
		End Get
		Set(ByVal pForm As FormClass)
			' Assigning Nothing keeps the previous key, so settings still go to the last form's
			' entry.
			m_pForm = pForm
			If pForm IsNot Nothing Then
				m_sFormName = pForm.Identifier & "." & pForm.Name
			End If
		End Set
	End Property

	Public Property ErrorEnabled() As Boolean
		Get
			Return m_bErrorEnabled
		End Get
		Set(ByVal bEnable As Boolean)
			m_bErrorEnabled = bEnable
		End Set
	End Property

	Public Sub InitializePosition()
		Try
			Dim sValue As String

			' Stored values are strings; assigning them to the integer Left, Top, Height and Width
			' relies on implicit conversion, so a non-numeric value throws and the exception
			' reaches the caller.
			sValue = GetFormAttribute("left")
			If sValue IsNot Nothing Then
				' Only a manual start position keeps a restored place (Mono centres it on the owner)
				m_pForm.StartPosition = Windows.Forms.FormStartPosition.Manual
				m_pForm.Left = sValue
			End If

			' Top is restored whether or not left was found, but only a stored left switches the
			' form to manual placement.
			sValue = GetFormAttribute("top")
			If sValue IsNot Nothing Then
				m_pForm.Top = sValue
			End If

			'OTTIENI DIMENSIONI SOLO SE LA FINESTRA NON HA BORDI FISSI
			Select Case m_pForm.FormBorderStyle
				Case Windows.Forms.FormBorderStyle.Fixed3D
					Exit Sub

				Case Windows.Forms.FormBorderStyle.FixedDialog
					Exit Sub

				Case Windows.Forms.FormBorderStyle.FixedSingle
					Exit Sub

				Case Windows.Forms.FormBorderStyle.FixedToolWindow
					Exit Sub

				Case Windows.Forms.FormBorderStyle.None
					Exit Sub

			End Select

			sValue = GetFormAttribute("height")
			If sValue IsNot Nothing Then
				m_pForm.Height = sValue
			End If

			sValue = GetFormAttribute("width")
			If sValue IsNot Nothing Then
				m_pForm.Width = sValue
			End If
		Catch ex As Exception
			Throw ex
		End Try
	End Sub

	Public Function SavePosition() As Boolean
		Try
			' All four values are written on every call, and the file is saved once after all of
			' them are set.
			SetFormNode(m_pForm.Left, m_pForm.Top, m_pForm.Height, m_pForm.Width)
			Return True
		Catch ex As Exception
			Throw ex
		End Try
	End Function

	Public Function GetParam(ByVal sKey As String) As String
		Try
			Return GetParam(sKey, String.Empty)
		Catch ex As Exception
			Throw ex
		End Try
	End Function

	''' <summary>
	''' Only a missing attribute yields sDefault; an attribute stored with an empty value returns
	''' the empty string. Example: with no "zoom" attribute, GetParam("zoom", "100") returns "100".
	''' </summary>
	Public Function GetParam(ByVal sKey As String, ByVal sDefault As String) As String
		Try
			Dim sFormInstanceParamVal As String = GetFormAttribute(sKey)

			If sFormInstanceParamVal Is Nothing Then
				Return sDefault
			Else
				Return sFormInstanceParamVal
			End If

		Catch ex As Exception
			Throw ex
		End Try
	End Function

	Public Function SaveParam(ByVal sKey As String, ByVal sValue As String) As Boolean
		Try
			' An existing element is reused so each form keeps one entry; a new one is created
			' only when the lookup finds none.
			Dim pFormXmlNode As Xml.XmlNode = GetXmlFormNode()
			If pFormXmlNode Is Nothing Then
				pFormXmlNode = CreateFormNode(m_sFormName)
			End If

			SetFormAttribute(pFormXmlNode, sKey, sValue)

			m_pXmlDocManager.SaveInCurrentUser(ResMan.GetString("XML_FORM_FILENAME"), m_sApplicationName)
			Return True
		Catch ex As Exception
			Throw ex
		End Try
	End Function

	Private Function GetFormAttribute(ByVal sKey As String) As String
		Try
			Dim pFormXmlDoc As Xml.XmlDocument = GetXmlFormDocument()
			' The key sits inside single quotes in the XPath expression, so a form name containing
			' an apostrophe makes the expression invalid and the call throws; an unset key matches
			' name=''.
			Dim pFormXmlNode As Xml.XmlNode = pFormXmlDoc.SelectSingleNode("/Forms/Form[@name='" & m_sFormName & "']")
               If pFormXmlNode Is Nothing Then Return Nothing
               If pFormXmlNode.Attributes(sKey) Is Nothing Then Return Nothing

               Return pFormXmlNode.Attributes(sKey).Value
           Catch ex As Exception
			Throw ex
		End Try
	End Function

	Private Sub SetFormAttribute(ByVal pFormXmlNode As Xml.XmlNode, ByVal sKey As String, ByVal sValue As String)
		Try
			'Recupera attributo dell'istanza di form
			Dim FormAttribute As Xml.XmlAttribute = pFormXmlNode.Attributes(sKey)
			If FormAttribute Is Nothing Then 'Crea attributo dell'istanza di form se non esiste
				FormAttribute = pFormXmlNode.OwnerDocument.CreateAttribute(sKey)
				pFormXmlNode.Attributes.Append(FormAttribute)
			End If
			pFormXmlNode.Attributes(sKey).Value = sValue
		Catch ex As Exception
			Throw ex
		End Try
	End Sub

	Private Function GetXmlFormDocument() As Xml.XmlDocument
		Try
			Return m_pXmlDocManager.GetXmlDocForCurrentUser(ResMan.GetString("XML_FORM_FILENAME"), m_sApplicationName)
		Catch ex As Exception
			' A load failure is rethrown when the file exists, so an unreadable file is never
			' replaced; only when no file is found is a fresh document created.
			If XmlFormFileExist() Then
				Throw ex
			Else
				Return CreateXmlFormDoc()
			End If
		End Try
	End Function

	Private Function GetXmlFormNode() As Xml.XmlNode
		Try
			Dim pFormXmlDoc As Xml.XmlDocument = GetXmlFormDocument()
			Dim pFormXmlNode As Xml.XmlNode = pFormXmlDoc.SelectSingleNode("/Forms/Form[@name='" & m_sFormName & "']")
			Return pFormXmlNode
		Catch ex As Exception
			Throw ex
		End Try
	End Function

	Private Sub SetFormNode(ByVal sLeftPos As String, ByVal sTopPos As String, ByVal sHeight As String, ByVal sWidth As String)
		Try
			Dim pFormXmlNode As Xml.XmlNode = GetXmlFormNode()
			If pFormXmlNode Is Nothing Then
				pFormXmlNode = CreateFormNode(m_sFormName)
			End If

			SetFormAttribute(pFormXmlNode, "left", sLeftPos)
			SetFormAttribute(pFormXmlNode, "top", sTopPos)
			SetFormAttribute(pFormXmlNode, "height", sHeight)
			SetFormAttribute(pFormXmlNode, "width", sWidth)

			m_pXmlDocManager.SaveInCurrentUser(ResMan.GetString("XML_FORM_FILENAME"), m_sApplicationName)
		Catch ex As Exception
			Throw ex
		End Try
	End Sub

	Private Function XmlFormFileExist() As Boolean
           ' Dir returns an empty string when nothing matches, so a non-empty result means the
           ' settings file exists under the user's application data folder.
           Return Dir(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & m_sApplicationName & "\" & ResMan.GetString("XML_FORM_FILENAME")) <> String.Empty
	End Function

	Private Function CreateXmlFormDoc() As Xml.XmlDocument
		Try
			Dim pFormDoc As New Xml.XmlDocument
			Dim xmlFormDeclaration As Xml.XmlDeclaration = pFormDoc.CreateXmlDeclaration("1.0", "utf-8", Nothing)
			pFormDoc.AppendChild(xmlFormDeclaration)

			Dim pFormsElement As Xml.XmlElement = pFormDoc.CreateElement("Forms")
			pFormDoc.AppendChild(pFormsElement)

			m_pXmlDocManager.CreateInCurrentUser(pFormDoc, ResMan.GetString("XML_FORM_FILENAME"), m_sApplicationName)
			' The document is read back through the manager after creation, so callers get what
			' the manager returns for that file.
			Return m_pXmlDocManager.GetXmlDocForCurrentUser(ResMan.GetString("XML_FORM_FILENAME"), m_sApplicationName)
		Catch ex As Exception
			Throw ex
		End Try
	End Function

	Private Function CreateFormNode(ByVal sFormName As String) As Xml.XmlElement
		Try
			Dim pXmlDoc As Xml.XmlDocument = m_pXmlDocManager.GetXmlDocForCurrentUser(ResMan.GetString("XML_FORM_FILENAME"), m_sApplicationName)

			Dim pFroms As Xml.XmlNode = pXmlDoc.SelectSingleNode("/Forms")
			' The root is recreated if missing; if the document already has a different root
			' element, appending a second one throws because an XmlDocument holds one document
			' element.
			If pFroms Is Nothing Then
				Dim pFormsElement As Xml.XmlElement = pXmlDoc.CreateElement("Forms")
				pXmlDoc.AppendChild(pFormsElement)
			End If

			' Callers create an element only after a lookup found none, so each name gets a single
			' Form element.
			Dim pFormElement As Xml.XmlElement = pXmlDoc.CreateElement("Form")
			Dim pFormNameAttribute As Xml.XmlAttribute = pXmlDoc.CreateAttribute("name")
			pFormNameAttribute.Value = sFormName
			pFormElement.Attributes.Append(pFormNameAttribute)
			pXmlDoc.SelectSingleNode("/Forms").AppendChild(pFormElement)

			Return pFormElement
		Catch ex As Exception
			Throw ex
		End Try
	End Function
End Class
