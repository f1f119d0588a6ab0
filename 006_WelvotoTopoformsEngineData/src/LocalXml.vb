' Generates a column value from a counter kept in a local Autogenerate.xml file under the thematic
' folder, joining a fixed-width service code, a fixed-width user code and the incremented counter
' into one number. Create records the width settings. SetValue acts only when the target cell is
' empty, null, blank or "0". It has GetParams read and check the three parts, then writes the new
' counter back through SetXmlProperty, which saves the file at once, and finally stores the
' numeric concatenation in the row. Failures reach the caller as an AppException tied to the
' configuring XML element.
Imports Welvoto.Topoforms.Engine.API

''' <summary>
''' Value generator for LocalXml values
''' </summary>
Public Class LocalXml
    Implements IValueGenerator
    Protected m_pParent As IObject
    Protected m_pxmlElement As System.Xml.XmlElement
    ''' <summary>
    ''' Settings read in Create, keyed by attribute name; Identifier, Attribute and the width checks
    ''' in SetValue and GetParams all read from here.
    ''' </summary>
    Protected m_pAttributes As Hashtable = New Hashtable

    ''' <summary>
    ''' Init value genrator with parent data object and an xml element
    ''' </summary>
    Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
        m_pParent = Parent
        m_pxmlElement = XMLElement
        ' Fills m_pAttributes from the element, using the values passed here as defaults: service
        ' code width 3, user code width 2, counter width 7; a width of 0 drops that code, or for
        ' the counter removes padding.
        With New XML(XMLElement)
            .SetAttribute(m_pAttributes, "on_update_only", False, "boolean")
            .SetAttribute(m_pAttributes, "part1_length", 3, "empty")
            .SetAttribute(m_pAttributes, "part2_length", 2, "empty")
            .SetAttribute(m_pAttributes, "partID_length", 7, "empty")
        End With
    End Sub

    ''' <summary>
    ''' Free value generator resources
    ''' </summary>
    Public Sub Destroy() Implements IObject.Destroy
    End Sub

    ''' <summary>
    ''' Returns value generator identifier
    ''' </summary>
    Public ReadOnly Property Identifier() As String Implements IValueGenerator.Identifier
        Get
            ' Falls back from identifier to name to the XML element's own tag name.
            If m_pAttributes.Contains("identifier") Then
                Return m_pAttributes("identifier")
            Else
                If m_pAttributes.Contains("name") Then
                    Return m_pAttributes("name")
                Else
                    Return m_pxmlElement.Name
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns enumerator attribute value
    ''' </summary>
    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IValueGenerator.Attribute
        Get
            ' Any lookup failure, such as a Nothing key that Hashtable rejects, yields the
            ' caller's default instead of an exception.
            Try
                If Not m_pAttributes.Contains(Name) Then
                    Return [default]
                Else
                    Return m_pAttributes(Name)
                End If
            Catch ex As Exception
                Return [default]
            End Try
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns current value generator object workspace
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overridable ReadOnly Property Workspace() As IWorkspace Implements IValueGenerator.Workspace
        Get
            ' Only a parent implementing IDataObject can supply a workspace; anything else yields
            ' Nothing.
            If m_pParent Is Nothing Then Return Nothing
            If Not TypeOf m_pParent Is IDataObject Then Return Nothing
            Return DirectCast(m_pParent, IDataObject).Workspace
        End Get
    End Property

    ''' <summary>
    ''' Compute and affect value of the specified column
    ''' </summary>
    Public Sub SetValue(ByVal column As IColumn, ByVal row As IRow) Implements IValueGenerator.SetValue
        Try
            If column Is Nothing OrElse row Is Nothing Then Exit Sub
            ' Generation happens only when the cell is DBNull, "0" or whitespace; any other value
            ' is kept, so calling again on a filled row does not consume another counter value.
            If Not TypeOf row(column.ColumnName) Is System.DBNull AndAlso _
                 row(column.ColumnName) <> "0" AndAlso _
                 String.Empty.Equals(Trim(row(column.ColumnName))) = False Then Exit Sub ' Si la valeur existe, ne pas modifier.

            Dim sService, sUser, sLastNum As String
            sService = String.Empty : sUser = String.Empty : sLastNum = String.Empty
            Dim pXmlMng As New XmlDocMng()
            ' Check if the target file is valid.
            Dim sRefFile As String = App.GetTopoFormsLocalPath & App.ThematicName & "\" & "Autogenerate.xml"
            Dim pFileInfo As New IO.FileInfo(sRefFile)
            ' Missing and read-only files are rejected before reading, because the new counter
            ' must be saved back into this same file.
            If Not pFileInfo.Exists Then
                Throw New AppException(Engine.modGlobal.ResMan.GetString("ERR_AUTOGEN_LOCALXML_INVALID_FILE").Replace("%0", column.ColumnName).Replace("%1", column.Table.Name), m_pxmlElement)
            End If
            If pFileInfo.IsReadOnly Then
                Throw New AppException(Engine.modGlobal.ResMan.GetString("ERR_AUTOGEN_LOCALXML_READONLY_FILE").Replace("%0", column.ColumnName).Replace("%1", column.Table.Name), m_pxmlElement)
            End If
            ' Load XML configuraiton file.
            Dim pXmlDoc As System.Xml.XmlDocument = pXmlMng.GetXmlDoc(sRefFile)
            If IsNothing(pXmlDoc) Then
                Throw New AppException(Engine.modGlobal.ResMan.GetString("ERR_AUTOGEN_LOCALXML_INVALID_FILE").Replace("%0", column.ColumnName).Replace("%1", column.Table.Name), m_pxmlElement)
            End If
            ' GetParams either returns True or throws; its plain exceptions are turned into
            ' ERR_GETTING_XML_VALUE by the outer handler.
            If GetParams(pXmlDoc, column.Table.Name, column.ColumnName, sService, sUser, sLastNum) = True Then

                ' New part ID.
                If Val(Me.Attribute("partID_length")) = 0 Then
                    ' If no format, just increment ID without padding.
                    sLastNum = Val(sLastNum) + 1
                    ' The Generator node is looked up first with the table and column names as
                    ' given, then in upper case, as GetParams does; the file receives the bare
                    ' number, without padding.
                    Try
                        Me.SetXmlProperty(pXmlDoc, "AutoGenerate[@type='LocalXml']/Generator[@Table='" & column.Table.Name & "' and @Column='" & column.ColumnName & "']", Val(sLastNum))
                    Catch ex As Exception
                        Try
                            Me.SetXmlProperty(pXmlDoc, "AutoGenerate[@type='LocalXml']/Generator[@Table='" & column.Table.Name.ToUpper & "' and @Column='" & column.ColumnName.ToUpper & "']", Val(sLastNum))
                        Catch ex2 As Exception
                            Throw New AppException(Engine.modGlobal.ResMan.GetString("ERR_AUTOGEN_LOCALXML_ERROR_FILE").Replace("%0", column.ColumnName).Replace("%1", column.Table.Name).Replace("%2", pXmlDoc.BaseURI), m_pxmlElement)
                        End Try
                    End Try
                    ' With service "123", user "45" and last counter "41", sLastNum becomes 42 and
                    ' the row gets Val("1234542") = 1234542.
                    row(column.ColumnName) = Val(sService & sUser & sLastNum)
                ElseIf Val(Me.Attribute("partID_length")) > 0 Then
                    ' Builds a mask of zeros as wide as partID_length, e.g. "0000000" for 7.
                    Dim sFormat As String = "" : Dim i As Integer
                    For i = 0 To Val(Me.Attribute("partID_length")) - 1
                        sFormat &= "0"
                    Next
                    ' With a last value of "41", this gives "0000042". A number wider than the
                    ' mask never gets here, since GetParams refuses it.
                    sLastNum = Format((Val(sLastNum) + 1), sFormat)
                    ' Here an AppException from the upper-case retry, such as
                    ' ERR_LOCAL_CANNOT_WRITE, passes through unchanged, whereas the unpadded
                    ' branch replaces any retry failure with ERR_AUTOGEN_LOCALXML_ERROR_FILE.
                    Try
                        Me.SetXmlProperty(pXmlDoc, "AutoGenerate[@type='LocalXml']/Generator[@Table='" & column.Table.Name & "' and @Column='" & column.ColumnName & "']", Val(sLastNum))
                    Catch ex As Exception
                        Try
                            Me.SetXmlProperty(pXmlDoc, "AutoGenerate[@type='LocalXml']/Generator[@Table='" & column.Table.Name.ToUpper & "' and @Column='" & column.ColumnName.ToUpper & "']", Val(sLastNum))
                        Catch ex2 As AppException
                            Throw ex2
                        Catch ex3 As Exception
                            Throw New AppException(Engine.modGlobal.ResMan.GetString("ERR_AUTOGEN_LOCALXML_ERROR_FILE").Replace("%0", column.ColumnName).Replace("%1", column.Table.Name).Replace("%2", pXmlDoc.BaseURI), m_pxmlElement)
                        End Try
                    End Try
                    ' With service "123", user "45" and counter "0000042", Val("123450000042")
                    ' gives 123450000042; leading zeros of the counter survive only when a prefix
                    ' precedes them.
                    row(column.ColumnName) = Val(sService & sUser & sLastNum)
                Else
                    ' Abnormal case did not reach this point. 
                    Throw New AppException(Engine.modGlobal.ResMan.GetString("ERR_AUTOGEN_LOCALXML_INVALID_FILE").Replace("%0", column.ColumnName).Replace("%1", column.Table.Name), m_pxmlElement)
                End If

            Else
                Throw New AppException(Engine.modGlobal.ResMan.GetString("ERR_GETTING_XML_VALUE"), m_pxmlElement)
            End If
        Catch ex As AppException
            ' AppExceptions keep their specific message; anything else, including GetParams' plain
            ' exceptions and null-reference failures from missing nodes, becomes
            ' ERR_GETTING_XML_VALUE.
            Throw ex
        Catch ex As Exception
            Throw New AppException(Engine.modGlobal.ResMan.GetString("ERR_GETTING_XML_VALUE"), m_pxmlElement)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the service code, user code and last counter from the root AutoGenerate element of
    ''' type LocalXml and validates them against the configured widths, passing them back through
    ''' the ByRef arguments.
    ''' </summary>
    Private Function GetParams(ByVal pXmlDocument As System.Xml.XmlDocument, ByVal sTableName As String, ByVal sFieldName As String, ByRef sService As String, ByRef sUser As String, ByRef sLastID As String) As Boolean
        ' Get current service's ID.
        sService = Me.GetXmlProperty(pXmlDocument, "AutoGenerate[@type='LocalXml']/Service", "")

        ' A non-zero width demands an exact length: with part1_length 3, "12" or "1234" is
        ' refused; a missing node gives Nothing, whose Length access also throws.
        If Val(Me.Attribute("part1_length")) <> 0 Then
            If sService.Length <> Val(Me.Attribute("part1_length")) Then Throw New Exception(Engine.modGlobal.ResMan.GetString("ERR_GETTING_XML_VALUE"))
        Else
            ' Width 0 leaves the service code out of the result even if the file holds one.
            sService = ""
        End If


        ' Get current user's ID.
        sUser = Me.GetXmlProperty(pXmlDocument, "AutoGenerate[@type='LocalXml']/User", "")

        ' Same exact-length rule for the user code, e.g. part2_length 2 accepts "45" only.
        If Val(Me.Attribute("part2_length")) <> 0 Then
            If sUser.Length <> Val(Me.Attribute("part2_length")) Then Throw New Exception(Engine.modGlobal.ResMan.GetString("ERR_GETTING_XML_VALUE"))
        Else
            sUser = ""
        End If

        ' Get LastNum on XML (Construct 'AutoGenerate[@type='LocalXml']/Generator[@Table='hlocal' and @Column='idhlocal']')
        sLastID = Me.GetXmlProperty(pXmlDocument, "AutoGenerate[@type='LocalXml']/Generator[@Table='" & sTableName & "' and @Column='" & sFieldName & "']", "")
        ' A missing Generator node makes GetXmlProperty return Nothing, so the upper-case names
        ' are tried next.
        If sLastID Is Nothing Then sLastID = Me.GetXmlProperty(pXmlDocument, "AutoGenerate[@type='LocalXml']/Generator[@Table='" & sTableName.ToUpper & "' and @Column='" & sFieldName.ToUpper & "']", "")

        ' An empty or negative counter is refused; a non-numeric one reads as 0 through Val.
        If sLastID.Length < 1 Then Throw New Exception(Engine.modGlobal.ResMan.GetString("ERR_GETTING_XML_VALUE"))
        ' Check LastID. 
        If Val(sLastID) < 0 Then Throw New Exception(Engine.modGlobal.ResMan.GetString("ERR_GETTING_XML_VALUE"))

        ' Check format.
        If Val(Me.Attribute("partID_length")) = 0 Then
            ' If no format, just increment ID without padding.
        Else
            ' Check if after increment ID does not excess the format length.
            If Format((Val(sLastID) + 1), "0").Length > Val(Me.Attribute("partID_length")) Then Throw New Exception(Engine.modGlobal.ResMan.GetString("ERR_GETTING_XML_VALUE"))
        End If
        ' Reaching here means the next counter fits its width: with partID_length 7, a last value
        ' of 9999999 would need 8 digits and was refused above.
        GetParams = True
    End Function

    ''' <summary>
    ''' Returns the value of the selected node's first child, normally its text; a missing node or
    ''' child is swallowed and yields Nothing.
    ''' </summary>
    Private Function GetXmlProperty(ByVal pXmlDocument As System.Xml.XmlDocument, ByVal sElement As String, Optional ByVal sDefaultValue As String = "") As String
        Try
            Return pXmlDocument.SelectSingleNode(sElement).ChildNodes(0).Value
        Catch ex As Exception
            ' Generates error when reading a non existing value.
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the named attribute's value of the selected node, or Nothing when the node or
    ''' attribute is missing.
    ''' </summary>
    Private Function GetXmlAttribute(ByVal pXmlDocument As System.Xml.XmlDocument, ByVal sElement As String, ByVal sAttribute As String, Optional ByVal sDefaultValue As String = "") As String
        Try
            Return pXmlDocument.SelectSingleNode(sElement).Attributes(sAttribute).Value
        Catch ex As Exception
            ' Generates error when reading a non existing value.
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Replaces the selected node's first child value and saves the whole document at once to the
    ''' local path decoded from its BaseURI, so the counter is persisted before the row receives its
    ''' value; any failure, including a missing node, surfaces as ERR_LOCAL_CANNOT_WRITE.
    ''' </summary>
    Private Function SetXmlProperty(ByVal pXmlDocument As System.Xml.XmlDocument, ByVal sElement As String, ByVal sValue As String) As Boolean
        Try
            Dim pXmlNode As System.Xml.XmlNode = pXmlDocument.SelectSingleNode(sElement)
            If pXmlNode Is Nothing Then Throw New Exception(Engine.modGlobal.ResMan.GetString("ERR_SETTING_XML_VALUE"))
            pXmlNode.ChildNodes(0).Value = sValue
            pXmlDocument.Save(New Uri(pXmlDocument.BaseURI).LocalPath)
        Catch ex As Exception
            Throw New AppException(Engine.modGlobal.ResMan.GetString("ERR_LOCAL_CANNOT_WRITE").Replace("%0", pXmlDocument.BaseURI), m_pxmlElement)
        End Try
    End Function
    Private Function SetXmlAttribute(ByVal pXmlDocument As System.Xml.XmlDocument, ByVal sElement As String, ByVal sAttribute As String, ByVal sValue As String) As Boolean
        Try
            Dim pXmlNode As System.Xml.XmlNode = pXmlDocument.SelectSingleNode(sElement)
            If pXmlNode Is Nothing Then Throw New Exception(Engine.modGlobal.ResMan.GetString("ERR_SETTING_XML_VALUE"))
            pXmlNode.Attributes(sAttribute).Value = sValue
            Dim iCharIndex As Short = pXmlDocument.BaseURI.IndexOf("///") + 3
            pXmlDocument.Save(pXmlDocument.BaseURI.Remove(0, iCharIndex))
        Catch ex As Exception
            Throw New AppException(Engine.modGlobal.ResMan.GetString("ERR_LOCAL_CANNOT_WRITE").Replace("%0", pXmlDocument.BaseURI), m_pxmlElement)
        End Try
    End Function
End Class
