' Reads typed attribute values and referenced elements from a wrapped XmlElement, and follows
' indirections when an attribute is missing. The lookups go through load_tag and
' load_reference_tag. On a miss, they continue on the element named by a "default" attribute
' (GetReferencedChild) or on an element loaded from another file through xref_file_name/xref_node
' (GetXRef). Path strings found in attribute values are resolved by GetChildElement. The public
' LoadTag and LoadReferenceTag either throw AppException or only trace a failure, depending on
' App.ShowErrorMessage. m_pResolvingDefault is per-instance state that stops a "default" chain
' from resolving the same element again while it is already being resolved.
Option Explicit On

Imports System.Xml
Imports System.IO

Namespace API
	Public Class XML
		Private m_pXMLElement As XmlElement
		''' <summary>
		''' Holds the elements whose "default" attribute is being resolved right now.
		''' GetReferencedChild adds an element before resolving it and removes it in a Finally
		''' block, so a chain that loops back returns Nothing instead of recursing without end.
		''' </summary>
		Private m_pResolvingDefault As New System.Collections.Generic.List(Of XmlElement)
		Public Sub New(Optional ByVal pXMLElement As XmlElement = Nothing)
			m_pXMLElement = pXMLElement
		End Sub
		Public Property XMLElement() As XmlElement
			Get
				Return m_pXMLElement
			End Get
			Set(ByVal Value As XmlElement)
				m_pXMLElement = Value
			End Set
		End Property

		''' <summary>
		''' Resolves attribute sTagName to an element through load_reference_tag. When bLoadRef is
		''' set and that element carries xref attributes, the element from the referenced file is
		''' returned in its place.
		''' </summary>
		Public Function LoadReferenceTag( _
				ByVal sTagName As String, _
				Optional ByVal bMustExist As Boolean = True, _
				Optional ByVal bSearchInParent As Boolean = False, _
				Optional ByVal bLoadRef As Boolean = True _
				) As XmlNode
			Try
				Dim pNode As XmlNode = load_reference_tag(Me.XMLElement, sTagName, bMustExist, bSearchInParent)
				If bLoadRef AndAlso Me.IsXRef(pNode) Then pNode = Me.GetXRef(pNode)
				' A required node that is missing is either thrown as AppException or only traced.
				' In the traced case the method still returns Nothing.
				If bMustExist And pNode Is Nothing Then
					If App.ShowErrorMessage Then
						Throw New AppException(ResMan.GetString("ERR_LOAD_REFTAG").Replace("%0", sTagName), Me.XMLElement)
					Else
						App.Trace(ResMan.GetString("ERR_LOAD_REFTAG"), App.logSeverity.Error, Nothing, Me.XMLElement, sTagName)
					End If
				End If
				Return pNode
			Catch ex As AppException
				' An AppException is passed on if the tag is required or if it carries the Error
				' icon, which conversion failures in load_tag set. In every other case the Catch
				' block ends without a Return, so the function returns Nothing.
				If bMustExist Or ex.MsIcon = MessageBoxIcon.Error Then
					If App.ShowErrorMessage Then
						Throw ex
					Else
						App.Trace(ex.Message, App.logSeverity.Error, Nothing, Me.XMLElement)
						Return Nothing
					End If
				End If
			Catch ex As Exception
				' Any other exception is wrapped or traced only when the tag is required. For
				' optional tags the result is Nothing.
				If bMustExist Then
					If App.ShowErrorMessage Then
						Throw New AppException(ex, ResMan.GetString("ERR_LOAD_REFTAG").Replace("%0", sTagName), Me.XMLElement)
					Else
						App.Trace(ResMan.GetString("ERR_LOAD_REFTAG"), App.logSeverity.Error, ex, Me.XMLElement, sTagName)
						Return Nothing
					End If
				End If
			End Try
		End Function

		''' <summary>
		''' Applies the same error policy as LoadReferenceTag around load_tag. sType selects the
		''' conversion, and bUseDefault/defaultValue decide what an optional missing tag yields.
		''' </summary>
		Public Function LoadTag( _
				ByVal tagName As String, _
				ByVal sType As String, _
				Optional ByVal bMustExist As Boolean = True, _
				Optional ByVal bSearchInParent As Boolean = False, _
				Optional ByVal bUseDefault As Boolean = True, _
				Optional ByVal defaultValue As Object = Nothing _
				) As Object
			Try
				Dim Tag As Object = load_tag(Me.XMLElement, tagName, sType, bMustExist, bSearchInParent, bUseDefault, defaultValue)
				' load_tag catches its own must-exist exception and returns Nothing. This check is
				' therefore where a required tag that is missing actually gets reported.
				If bMustExist And Tag Is Nothing Then
					If App.ShowErrorMessage Then
						Throw New AppException(ResMan.GetString("ERR_LOAD_TAG").Replace("%0", tagName), Me.XMLElement)
					Else
						App.Trace(ResMan.GetString("ERR_LOAD_TAG"), App.logSeverity.Error, Nothing, Me.XMLElement, tagName)
					End If
				End If
				Return Tag
			Catch ex As AppException
				If bMustExist Or ex.MsIcon = MessageBoxIcon.Error Then
					If App.ShowErrorMessage Then
						Throw ex
					Else
						App.Trace(ex.Message, App.logSeverity.Error, Nothing, Me.XMLElement)
						Return Nothing
					End If
				End If
			Catch ex As Exception
				If bMustExist Then
					If App.ShowErrorMessage Then
						Throw New AppException(ex, ResMan.GetString("ERR_LOAD_TAG").Replace("%0", tagName), Me.XMLElement)
					Else
						App.Trace(ResMan.GetString("ERR_LOAD_TAG"), App.logSeverity.Error, ex, Me.XMLElement, tagName)
						Return Nothing
					End If
				End If
			End Try
		End Function

		Public Sub GetTagTypeAndValue( _
			ByVal tagName As String, _
			ByRef TagType As System.Type, _
			ByRef TagValue As String _
			)
			Try
				' The stored value has the form "TypeName:value". For example, "System.Int32:5"
				' gives TagType = Type.GetType("System.Int32") and TagValue "5". Only the first
				' two pieces are used, so "a:b:c" yields "b". Without a colon, TagType keeps
				' whatever the caller passed in.
				Dim sTagVal As String() = Split(Me.LoadTag(tagName, "string"), ":")
				If sTagVal.Length > 1 Then
					TagType = Type.GetType(sTagVal(0))
					TagValue = sTagVal(1)
				Else
					TagValue = sTagVal(0)
				End If
			Catch
				TagType = Nothing
				TagValue = String.Empty
			End Try
		End Sub

		''' <summary>
		''' Reads the class name as a required tag and the assembly name as an optional one, then
		''' asks Assembly.CreateInstance to build the object with args. The error message includes
		''' whichever names were read before the failure.
		''' </summary>
		Public Function CreateInstance( _
				Optional ByVal AssemblyNameTag As String = "assembly_name", _
				Optional ByVal ClassName As String = "class_name", _
				Optional ByVal args() As Object = Nothing _
				) As Object
			Dim sAssemblyName As String = String.Empty
			Dim sClassName As String = String.Empty
			Try
				sClassName = Me.LoadTag(ClassName, "string")

				' bMustExist is False while bUseDefault stays True, so a missing assembly name
				' becomes String.Empty rather than Nothing.
				sAssemblyName = Me.LoadTag(AssemblyNameTag, "string", False)

				Return Assembly.CreateInstance(sAssemblyName, sClassName, args)

			Catch ex As Exception
				Dim sMsg As String = ResMan.GetString("ERR_CREATE_INSTANCE").Replace("%0", sAssemblyName). _
					Replace("%1", sClassName)
				If App.ShowErrorMessage Then
					Throw New AppException(ex, sMsg, Me.XMLElement)
				Else
					App.Trace(sMsg, App.logSeverity.Error, Nothing, Me.XMLElement)
					Return Nothing
				End If
			End Try
		End Function

		''' <summary>
		''' Enum.Parse is case-sensitive here. Any failure, such as Type not being an enum or Value
		''' matching no member, returns Nothing.
		''' </summary>
		Public Function LoadType(ByVal Type As Type, ByVal Value As String) As Object
			Try
				Return [Enum].Parse(Type, Value)
			Catch
				Return Nothing
			End Try
		End Function

		''' <summary>
		''' Copies a converted attribute into pAttributes under Name. If the attribute is absent,
		''' default is stored instead, unless default is Nothing, in which case the table is left
		''' untouched. With the "empty" sType, the type name comes from the matching "dt:"
		''' attribute.
		''' </summary>
		Public Sub SetAttribute(ByRef pAttributes As Hashtable, ByVal Name As String, _
				Optional ByVal [default] As Object = Nothing, _
				Optional ByVal sType As String = "empty")
			If Not m_pXMLElement Is Nothing Then
				If pAttributes Is Nothing Then Exit Sub
				If Name = String.Empty Then Exit Sub

				Dim myApi As New API.XML(m_pXMLElement)
				' The probe passes bMustExist and bUseDefault as False, so a missing attribute
				' yields Nothing rather than a default value. Only a found attribute is then
				' loaded a second time with the normal settings.
				If Not myApi.LoadTag(Name, sType, False, False, False) Is Nothing Then
					pAttributes(Name) = myApi.LoadTag(Name, sType)
				Else
					If Not [default] Is Nothing Then pAttributes(Name) = [default]
				End If
			End If
		End Sub

		''' <summary>
		''' Returns the fallback element used when an attribute is missing. That is the element
		''' named by the "default" path if present, otherwise the xref target, otherwise Nothing. A
		''' "default" attribute is checked before xref, so an element that has both uses the
		''' default.
		''' </summary>
		Public Function GetReferencedChild(ByVal pXMLElement As XmlElement) As XmlElement
			If pXMLElement Is Nothing Then Return Nothing
			Try
				Dim pReferencedChild As XmlElement
				If pXMLElement.HasAttribute("default") Then
					' If this element is already being resolved further up the call stack, the
					' loop ends with Nothing here instead of raising ERR_INVALID_DEFAULT.
					If m_pResolvingDefault.Contains(pXMLElement) Then Return Nothing
					m_pResolvingDefault.Add(pXMLElement)
					Try
						' pXMLElement has a "default" attribute, so load_reference_tag goes
						' straight to GetChildElement. The path is therefore resolved relative to
						' this element.
						pReferencedChild = load_reference_tag(pXMLElement, "default")
					Finally
						m_pResolvingDefault.Remove(pXMLElement)
					End Try
					If pReferencedChild Is Nothing Then
						Throw New AppException( _
							ResMan.GetString("ERR_INVALID_DEFAULT").Replace("%0", pXMLElement.Attributes("default").Value), pXMLElement)
					End If
				ElseIf IsXRef(pXMLElement) Then
					pReferencedChild = GetXRef(pXMLElement)
				Else
					pReferencedChild = Nothing
				End If
				Return pReferencedChild
			Catch ex As AppException
				Throw ex
			Catch ex As Exception
				Throw New AppException(ex, ResMan.GetString("ERR_GET_REFERENCED_CHILD"), pXMLElement)
			End Try
		End Function

		''' <summary>
		''' If the element has the attribute, its string value is treated as a path and resolved
		''' from this element. Otherwise the same lookup repeats on the fallback element. The walk
		''' ends with Nothing once no fallback is left.
		''' </summary>
		Private Function load_reference_tag( _
			ByVal pXMLElement As XmlElement, _
			ByVal sTagName As String, _
			Optional ByVal bMustExist As Boolean = True, _
			Optional ByVal bSearchInParent As Boolean = False _
			) As XmlElement
			If pXMLElement Is Nothing Then Return Nothing
			If sTagName = String.Empty Then Return Nothing
			Try
				If Not pXMLElement.HasAttribute(sTagName) Then
					Dim pRef As XmlElement = Me.GetReferencedChild(pXMLElement)
					If IsXRef(pXMLElement) Then
						' Suppose the element has both xref attributes and a "default", but the
						' default-referenced element lacks sTagName. In that case the search
						' switches to the xref target instead.
						If pRef Is Nothing OrElse Not pRef.HasAttribute(sTagName) Then pRef = Me.GetXRef(pXMLElement)
					End If
					Return load_reference_tag(pRef, sTagName, bMustExist, bSearchInParent)
				Else
					Return GetChildElement(pXMLElement, load_tag(pXMLElement, sTagName, "string"))
				End If
			Catch ex As AppException
				Throw ex
			Catch ex As Exception
				Throw ex
			End Try
		End Function

		''' <summary>
		''' Resolves FileName relative to the owning document. It uses the DocName of an
		''' XmlLineInfoDocument when that is non-empty, and the element's BaseURI otherwise. Any
		''' failure, for example New Uri on an empty BaseURI, returns FileName unchanged.
		''' </summary>
		Private Function GetURI(ByVal pXMLElement As XmlElement, ByVal FileName As String) As String
			If pXMLElement Is Nothing Then Return FileName
			If FileName = String.Empty Then Return FileName

			Try
				If TypeOf pXMLElement.OwnerDocument Is XmlLineInfoDocument Then
					Dim pDoc As XmlLineInfoDocument = pXMLElement.OwnerDocument
					If pDoc.DocName <> String.Empty Then Return Assembly.GetFullPathByURI(New System.Uri(pDoc.DocName), FileName)
					Return Assembly.GetFullPathByURI(New System.Uri(pXMLElement.BaseURI), FileName)
				Else
					Return Assembly.GetFullPathByURI(New System.Uri(pXMLElement.BaseURI), FileName)
				End If
			Catch
				Return FileName
			End Try
		End Function

		Private Function IsXRef(ByVal pXMLElement As XmlElement) As Boolean
			If pXMLElement Is Nothing Then Return False
			' Both attributes are required; an element with only one of them is not treated as a
			' cross-reference.
			If Not pXMLElement.HasAttribute("xref_node") OrElse Not pXMLElement.HasAttribute("xref_file_name") Then
				Return False
			Else
				Return True
			End If
		End Function

		''' <summary>
		''' Each call loads and parses the referenced file into a new document. A missing file
		''' raises ERR_FILE_NOT_EXISTS with the resolved path, and any other load error is wrapped
		''' as ERR_INVALID_FILEFORMAT.
		''' </summary>
		Private Function GetXRef(ByVal pXMLElement As XmlElement) As XmlElement
			If Not IsXRef(pXMLElement) Then Return Nothing
			Dim pNode As XmlElement
			Dim pXML As New XmlLineInfoDocument
			Dim sRef As String = GetURI(pXMLElement, pXMLElement.GetAttribute("xref_file_name"))
			Try
				If Not IO.File.Exists(sRef) Then
					Throw New AppException(ResMan.GetString("ERR_FILE_NOT_EXISTS").Replace("%0", sRef))
				Else
					pXML.Load(sRef)
					' The xref_node path starts from the loaded document's root element.
					' GetChildElement matches the root's own name there, so a path such as
					' "root/item" works.
					pNode = GetChildElement(pXML.DocumentElement, pXMLElement.GetAttribute("xref_node"))
				End If
			Catch ex As AppException
				Throw ex
			Catch ex As Exception
				Throw New AppException(ex, ResMan.GetString("ERR_INVALID_FILEFORMAT").Replace("%0", sRef))
			End Try
			Return pNode
		End Function

		''' <summary>
		''' Walks a slash-separated path. "#/" restarts at the document element, "../" moves to the
		''' parent, and "./" stays on the current element. Plain names select the first child
		''' element with that name. For "a/b", nIndex is 1, sTagName is "a", and the remaining "b"
		''' is resolved from the found child.
		''' </summary>
		Private Function GetChildElement(ByVal pXMLElement As XmlElement, ByVal Path As String) As XmlElement
			If pXMLElement Is Nothing Then Return Nothing
			If Path = String.Empty Then Return Nothing

			If Path.StartsWith("#/") Then
				pXMLElement = GetChildElement(pXMLElement.OwnerDocument.DocumentElement, Path.Substring(2))
			ElseIf Path.StartsWith("../") Then
				If TypeOf pXMLElement.ParentNode Is XmlElement Then
					pXMLElement = GetChildElement(pXMLElement.ParentNode, Path.Substring(3))
				ElseIf TypeOf pXMLElement.ParentNode Is XmlDocument Then
					' When the parent is the document itself, "../" restarts the path at the
					' document element.
					pXMLElement = GetChildElement(pXMLElement.OwnerDocument.DocumentElement, Path.Substring(3))
				End If
				Path = Path.Substring(3)
			ElseIf Path.StartsWith("./") Then
				pXMLElement = GetChildElement(pXMLElement, Path.Substring(2))
			Else
				Dim pCurrentElement As XmlElement = Nothing, sTagName As String
				Dim nIndex As Integer = Path.IndexOf("/")
				If nIndex < 0 Then nIndex = Path.Length
				sTagName = Path.Substring(0, nIndex)
				' This special case lets a path that starts with the root element's own name
				' resolve to the root, rather than to a child of the root with that name.
				If pXMLElement.Name = sTagName AndAlso TypeOf pXMLElement.ParentNode Is XmlDocument Then
					pCurrentElement = pXMLElement
				Else
					pCurrentElement = pXMLElement(sTagName)
				End If

				' If no child has that name, the whole path is retried on the fallback element
				' (default or xref). Inherited children are therefore found at every level of the
				' path.
				If pCurrentElement Is Nothing Then pCurrentElement = GetChildElement(GetReferencedChild(pXMLElement), Path)
				If nIndex <> Path.Length Then
					pXMLElement = GetChildElement(pCurrentElement, Path.Substring(nIndex + 1))
				Else
					pXMLElement = pCurrentElement
				End If
			End If
			Return pXMLElement
		End Function

		''' <summary>
		''' Follows the same fallback walk as load_reference_tag to find the element that owns the
		''' attribute, then converts the value according to sType. If that yields nothing, it tries
		''' parent elements and then type defaults.
		''' </summary>
		Private Function load_tag( _
				ByVal pXMLElement As XmlElement, _
				ByVal tagName As String, _
				ByVal sType As String, _
				Optional ByVal bMustExist As Boolean = True, _
				Optional ByVal bSearchInParent As Boolean = False, _
				Optional ByVal bUseDefault As Boolean = True, _
				Optional ByVal defaultValue As Object = Nothing _
				) As Object
			Dim Tag As Object = Nothing
			Try
				If Not pXMLElement Is Nothing AndAlso tagName <> String.Empty Then
					If Not pXMLElement.HasAttribute(tagName) Then
						Dim pRef As XmlElement = Me.GetReferencedChild(pXMLElement)
						If IsXRef(pXMLElement) Then
							If pRef Is Nothing OrElse Not pRef.HasAttribute(tagName) Then pRef = Me.GetXRef(pXMLElement)
						End If
						Return load_tag(pRef, tagName, sType, bMustExist, bSearchInParent, bUseDefault, defaultValue)
					Else
						Dim sValue As String = pXMLElement.GetAttribute(tagName)
						If sValue <> "" OrElse pXMLElement.HasAttribute(tagName) Then
							' Lowercasing makes the conversion names case-insensitive, so
							' "Integer" and "integer" both match.
							sType = sType.ToLower
							Try
								Select Case sType
									Case "integer"
										' CInt and the other VB conversions parse the string using
										' the current culture. Text that cannot be parsed raises
										' InvalidCastException. Other failures, such as overflow,
										' fall to the plain Catch and leave Tag as Nothing.
										Tag = CInt(sValue)
										Exit Try
									Case "string"
										Tag = sValue
										Exit Try
									Case "double"
										Tag = CDbl(sValue)
										Exit Try
									Case "float"
										' "float" is converted with CDec, so the stored value is a
										' Decimal.
										Tag = CDec(sValue)
										Exit Try
									Case "date"
										Tag = CDate(sValue)
										Exit Try
									Case "boolean"
										Tag = CBool(sValue)
										Exit Try
									Case "long"
										Tag = CLng(sValue)
										Exit Try
									Case "empty"
										' The type name comes from the sibling attribute "dt:"
										' plus tagName. For example, value="5" with
										' dt:value="int32" gives the Integer 5. When that
										' attribute is absent, ConvertValue returns the raw
										' string.
										Tag = ConvertValue(sValue, pXMLElement.GetAttribute("dt:" & tagName), defaultValue)
										Exit Try
								End Select
							Catch ex As InvalidCastException
								' Marking the exception with the Error icon makes LoadTag and
								' LoadReferenceTag report it even for optional tags.
								Throw New AppException(ResMan.GetString("ERR_INVALID_CAST").Replace("%0", tagName). _
									Replace("%1", sType), pXMLElement, MessageBoxIcon.Error)
							Catch
								Tag = Nothing
							End Try
						End If
					End If
				End If
				If Tag Is Nothing Then
					' The parent lookup goes through the public LoadTag with the same bMustExist.
					' A required tag missing from every ancestor is therefore reported by that
					' ancestor's error handling.
					If bSearchInParent AndAlso Not pXMLElement.ParentNode Is Nothing Then
						Dim myApi As New XML(pXMLElement.ParentNode)
						Tag = myApi.LoadTag(tagName, sType, bMustExist, bSearchInParent)
					End If
				End If
				' A required tag that is still missing throws here. The outer Catch turns that
				' into Nothing. Defaults apply only when bMustExist is False and bUseDefault is
				' True.
				If Tag Is Nothing Then
					If bMustExist Then
						If Tag Is Nothing Then
							Throw New Exception("Api::LoadTag MustExist functionnality not yet implemented")
						End If
					Else
						If bUseDefault Then
							Try
								Select Case sType
									Case "integer"
										' defaultValue is stored as given, without conversion to
										' sType. Only when it is Nothing is the type's fixed
										' fallback used, such as 0 for "integer".
										Tag = IIf(defaultValue Is Nothing, 0, defaultValue)
										Exit Try
									Case "string"
										Tag = IIf(defaultValue Is Nothing, String.Empty, defaultValue)
										Exit Try
									Case "double"
										Tag = IIf(defaultValue Is Nothing, CDbl(0), defaultValue)
										Exit Try
									Case "float"
										Tag = IIf(defaultValue Is Nothing, CDbl(0), defaultValue)
										Exit Try
									Case "date"
										Tag = IIf(defaultValue Is Nothing, #1/1/2000#, defaultValue)
										Exit Try
									Case "boolean"
										Tag = IIf(defaultValue Is Nothing, False, defaultValue)
										Exit Try
									Case "long"
										Tag = IIf(defaultValue Is Nothing, 0, defaultValue)
										Exit Try
									Case "empty"
										Tag = IIf(defaultValue Is Nothing, String.Empty, defaultValue)
										Exit Try
								End Select
							Catch ex As InvalidCastException
								Throw New AppException(ResMan.GetString("ERR_INVALID_CAST_DEFAULT").Replace("%0", tagName). _
									Replace("%1", sType), pXMLElement, MessageBoxIcon.Error)
							Catch
								Tag = Nothing
							End Try
						End If
					End If
				End If
			Catch ex As AppException
				Throw ex
			Catch
				Tag = Nothing
			End Try
			Return Tag
		End Function

		''' <summary>
		''' Maps a lowercase type name to the matching XmlConvert parser. An empty value or type
		''' returns value unchanged. So do unknown type names and any parse failure, so this method
		''' gives back the original string rather than throwing. For example, ("abc", "int32")
		''' returns "abc", while ("12", "int32") returns 12.
		''' </summary>
		Shared Function ConvertValue( _
				ByVal value As String, _
				ByVal dataType As String, _
				Optional ByVal defaultValue As Object = Nothing _
				) As Object
			If value = string.empty OrElse dataType = string.empty Then Return value

			Try
				Select Case dataType.ToLower
					Case "boolean"
						If value Is Nothing Then
							If defaultValue Is Nothing Then
								Return String.Empty
							End If
							Return defaultValue
						End If
						' XmlConvert.ToBoolean accepts only lowercase "true"/"false" or "1"/"0".
						' Lowercasing lets "True" parse.
						Return XmlConvert.ToBoolean(value.ToLower())
					Case "byte"
						If value Is Nothing Then
							If defaultValue Is Nothing Then
								Return 0
							End If
							Return defaultValue
						End If
						Return XmlConvert.ToByte(value)
					Case "char"
						If value Is Nothing Then
							If defaultValue Is Nothing Then
								Return " "c
							End If
							Return defaultValue
						End If
						Return XmlConvert.ToChar(value)
					Case "datetime"
						If value Is Nothing Then
							If defaultValue Is Nothing Then
								Return #1/1/2000#
							End If
							Return defaultValue
						End If
						' Local mode converts the parsed time to the local time zone, so a value
						' with an offset comes back adjusted.
						Return XmlConvert.ToDateTime(value, XmlDateTimeSerializationMode.Local)
					Case "decimal"
						If value Is Nothing Then
							If defaultValue Is Nothing Then
								Return 0
							End If
							Return defaultValue
						End If
						Return XmlConvert.ToDecimal(value)
					Case "double"
						If value Is Nothing Then
							If defaultValue Is Nothing Then
								Return 0.0
							End If
							Return defaultValue
						End If
						Return XmlConvert.ToDouble(value)
					Case "guid"
						If value Is Nothing Then
							If defaultValue Is Nothing Then
								Return Guid.Empty
							End If
							Return defaultValue
						End If
						Return XmlConvert.ToGuid(value)
					Case "int16"
						If value Is Nothing Then
							If defaultValue Is Nothing Then
								Return 0
							End If
							Return defaultValue
						End If
						Return XmlConvert.ToInt16(value)
					Case "int32"
						If value Is Nothing Then
							If defaultValue Is Nothing Then
								Return 0
							End If
							Return defaultValue
						End If
						Return XmlConvert.ToInt32(value)
					Case "int64"
						If value Is Nothing Then
							If defaultValue Is Nothing Then
								Return 0
							End If
							Return defaultValue
						End If
						Return XmlConvert.ToInt64(value)
					Case "sbyte"
						If value Is Nothing Then
							If defaultValue Is Nothing Then
								Return 0
							End If
							Return defaultValue
						End If
						Return XmlConvert.ToSByte(value)
					Case "string"
						If value Is Nothing Then
							If defaultValue Is Nothing Then
								Return String.Empty
							End If
							Return defaultValue
						End If
						Return value
					Case "single"
						If value Is Nothing Then
							If defaultValue Is Nothing Then
								Return 0.0
							End If
							Return defaultValue
						End If
						Return XmlConvert.ToSingle(value)
					Case "timespan"
						If value Is Nothing Then
							If defaultValue Is Nothing Then
								Return TimeSpan.Zero
							End If
							Return defaultValue
						End If
						Return XmlConvert.ToTimeSpan(value)
					Case "uint16"
						If value Is Nothing Then
							If defaultValue Is Nothing Then
								Return 0
							End If
							Return defaultValue
						End If
						Return XmlConvert.ToUInt16(value)
					Case "uint32"
						If value Is Nothing Then
							If defaultValue Is Nothing Then
								Return 0
							End If
							Return defaultValue
						End If
						Return XmlConvert.ToUInt32(value)
					Case "uint64"
						If value Is Nothing Then
							If defaultValue Is Nothing Then
								Return 0
							End If
							Return defaultValue
						End If
						Return XmlConvert.ToUInt64(value)
				End Select
				' A type name that no case matches, such as "xml", leaves the string unconverted.
				Return value
			Catch ex As Exception
				Return value
			End Try
		End Function
	End Class
End Namespace
