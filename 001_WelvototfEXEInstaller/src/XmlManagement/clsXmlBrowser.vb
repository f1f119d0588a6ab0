Imports System.Xml
Imports System.IO

Namespace XmlManagement
''' <summary>
''' Gestisce la corrente elemento del documento XML. Tutte le informazioni riguardano l'elelemento corrente.
''' </summary>
''' <remarks></remarks>
Public Class clsXmlBrowser

    ''' <summary>
    ''' When True, failures are raised as clsError. When False, they are only logged in Errors and
    ''' the method returns its type's default.
    ''' </summary>
    Private m_bErrorEnabled As Boolean
    Private m_pXmlDocument As XmlDocument
    Private m_pXmlElement As XmlElement
    Private m_colErrors As Collection
    Private m_bHasError As Boolean = False
    ''' <summary>
    ''' This splits the fields of one error entry. Change it before errors are logged, since
    ''' existing entries keep the old separator.
    ''' </summary>
    Private m_sErrorSeparator As String = "¢"
    Private Const c_sErrorTab As String = "    "

#Region "Initialize"
    ''' <summary>
    ''' New XML browser object. At the file XML is not set.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' Without arguments errors are raised, as with every overload that omits bErrorEnabled.
        Me.New(True)
    End Sub
    ''' <summary>
    ''' New XML browser object. At the file XML is not set.
    ''' </summary>
    ''' <param name="bErrorEnabled">If true the errors throw exceptions otherwise are taken in memory and not throw</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal bErrorEnabled As Boolean)
        'Abilita l'errore
        Me.ErrorEnabled = bErrorEnabled

        'Creazione degli errori in memoria
        m_colErrors = New Collection
        ' The Errors collection starts with header lines, so it is never empty. Check HaveErrors,
        ' not Count, to detect failures.
        With m_colErrors
            .Add("Xml file error manager")
            .Add("Date: " & Now.ToShortDateString & " " & Now.ToShortTimeString)
            .Add("----------------------------------------------------------------------")
            .Add("")
        End With
    End Sub

    ''' <summary>
    ''' New XML browser object from a XML element
    ''' </summary>
    ''' <param name="pXmlElement"></param><remarks>The errors throw Welvoto.tfEXEInstaller.Helper.clsError</remarks>
    ''' <remarks></remarks>
    Public Sub New(ByVal pXmlElement As XmlElement)
        Me.New(pXmlElement, True)
    End Sub
    ''' <summary>
    ''' New XML browser object from a XML element
    ''' </summary>
    ''' <param name="pXmlElement">Xml element value</param>
    ''' <param name="bErrorEnabled">If true the errors throw exceptions otherwise are taken in memory and not throw</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal pXmlElement As XmlElement, ByVal bErrorEnabled As Boolean)
        'Abilita l'errore
        Me.ErrorEnabled = bErrorEnabled

        'Creazione degli errori in memoria
        m_colErrors = New Collection
        With m_colErrors
            .Add("Xml file error manager")
            .Add("Date: " & Now.ToShortDateString & " " & Now.ToShortTimeString)
            ' pXmlElement must not be Nothing, since OwnerDocument is read here before the element
            ' is stored.
            .Add("File: " & pXmlElement.OwnerDocument.BaseURI)
            .Add("----------------------------------------------------------------------")
            .Add("")
        End With

        'Setta l'elemento su cui lavorare
        Me.XmlElement = pXmlElement
    End Sub

    ''' <summary>
    ''' New XML browser object from a XML full file name
    ''' </summary>
    ''' <param name="sXmlFullFileName">Xml file name value</param>
    ''' <remarks>The errors throw Welvoto.tfEXEInstaller.Helper.clsError</remarks>
    Public Sub New(ByVal sXmlFullFileName As String)
        Me.New(sXmlFullFileName, True)
    End Sub
    ''' <summary>
    ''' New XML browser object from a XML full file name
    ''' </summary>
    ''' <param name="sXmlFullFileName">Xml file name value</param>
    ''' <param name="bErrorEnabled">If true the errors throw exceptions otherwise are taken in memory and not throw</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal sXmlFullFileName As String, ByVal bErrorEnabled As Boolean)
        Try
            'Verifica del documento XML
            Dim foDocumentXml As New clsXmlDocMng(False)
            ' The document is loaded before ErrorEnabled is set, so a load failure always throws,
            ' whatever bErrorEnabled says.
            Dim pXmlDocument As XmlDocument = foDocumentXml.GetXmlDoc(sXmlFullFileName)

            'Abilita l'errore
            Me.ErrorEnabled = bErrorEnabled

            'Creazione degli errori in memoria
            m_colErrors = New Collection
            With m_colErrors
                .Add("Xml file error manager")
                .Add("Date: " & Now.ToShortDateString & " " & Now.ToShortTimeString)
                .Add("File: " & sXmlFullFileName)
                .Add("----------------------------------------------------------------------")
                .Add("")
            End With

            'Setta l'elemento su cui lavorare
            Me.XmlDocument = pXmlDocument

        Catch ex As clsError
            ' A clsError passes through as is; any other exception is wrapped, so callers only
            ' need to catch clsError.
            Throw ex
        Catch ex As Exception
            Throw New clsError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' New XML browser object from a XML document
    ''' </summary>
    ''' <param name="pXmlDocument"></param><remarks>The errors throw Welvoto.tfEXEInstaller.Helper.clsError</remarks>
    ''' <remarks></remarks>
    Public Sub New(ByVal pXmlDocument As XmlDocument)
        Me.New(pXmlDocument, True)
    End Sub
    ''' <summary>
    ''' New XML browser object from a XML document
    ''' </summary>
    ''' <param name="pXmlDocument">Xml Document value</param>
    ''' <param name="bErrorEnabled">If true the errors throw exceptions otherwise are taken in memory and not throw</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal pXmlDocument As XmlDocument, ByVal bErrorEnabled As Boolean)
        'Abilita l'errore
        Me.ErrorEnabled = bErrorEnabled

        'Creazione degli errori in memoria
        m_colErrors = New Collection
        With m_colErrors
            .Add("Xml file error manager")
            .Add("Date: " & Now.ToShortDateString & " " & Now.ToShortTimeString)
            .Add("File: " & pXmlDocument.BaseURI)
            .Add("----------------------------------------------------------------------")
            .Add("")
        End With

        'Setta il documento su cui lavorare
        Me.XmlDocument = pXmlDocument
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' If true the errors throw exceptions otherwise are taken in memory and not throw
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ErrorEnabled() As Boolean
        Get
            Return m_bErrorEnabled
        End Get
        Set(ByVal value As Boolean)
            m_bErrorEnabled = value
        End Set
    End Property
    Public Property XmlDocument() As XmlDocument
        Get
            Return m_pXmlDocument
        End Get
        Set(ByVal value As XmlDocument)
            ' The current element is dropped so element methods never act on a node from the
            ' previous document.
            m_pXmlElement = Nothing
            m_pXmlDocument = value
        End Set
    End Property
    Public Property XmlElement() As XmlElement
        Get
            Return m_pXmlElement
        End Get
        Set(ByVal value As XmlElement)
            m_pXmlElement = value
            ' The document always follows the element. Passing Nothing throws on the OwnerDocument
            ' read.
            m_pXmlDocument = m_pXmlElement.OwnerDocument
        End Set
    End Property
    ''' <summary>
    ''' Collection of errors
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Errors() As Collection
        Get
            Return m_colErrors
        End Get
        Set(ByVal value As Collection)
            m_colErrors = value
        End Set
    End Property
    ''' <summary>
    ''' If true at least one error
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property HaveErrors() As Boolean
        Get
            Return m_bHasError
        End Get
        Set(ByVal value As Boolean)
            ' The flag is set by every logged failure and cleared only here or by Clear; a
            ' successful call never resets it.
            m_bHasError = value
        End Set
    End Property
    ''' <summary>
    ''' Segnatore della separazione fra gli elementi degli errori [default = ¢]
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ErrorSeparator() As String
        Get
            Return m_sErrorSeparator
        End Get
        Set(ByVal value As String)
            m_sErrorSeparator = value
        End Set
    End Property

#End Region

#Region "Public methods"
    ''' <summary>
    ''' Clear XmlElement and XmlDocument
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Clear()
        'Creazione degli errori in memoria
        m_colErrors = New Collection
        ' Clear rebuilds the header without a file line and resets HaveErrors. ErrorEnabled and
        ' ErrorSeparator keep their values.
        With m_colErrors
            .Add("Xml file error manager")
            .Add("Date: " & Now.ToShortDateString & " " & Now.ToShortTimeString)
            .Add("----------------------------------------------------------------------")
            .Add("")
        End With

        m_pXmlDocument = Nothing
        m_pXmlElement = Nothing
        m_bHasError = False

    End Sub
    ''' <summary>
    ''' Restituisce il valore della proprietà associata all'Element della classe XML. Può sollevare delle exceptions se la proprietà non viene trovata.
    ''' </summary>
    ''' <param name="pDefaultValue">Valore di default nel caso in cui la proprietà non esista. Se viene passato NULLO la funzione ritorna un'eccezione</param>
    ''' <returns>Ritorna il valore della proprietà</returns><remarks>The errors throw Welvoto.tfEXEInstaller.Helper.clsError</remarks>
    ''' <remarks></remarks>
    Public Function GetXmlElementProperty(Optional ByVal pDefaultValue As Object = Nothing) As Object
        Try
            ' ChildNodes(0) is the first child, normally the text node. An element with no
            ' children makes the Value access throw into the catch. A first child that is an
            ' element gives Nothing, and an empty string also returns the default.
            Dim foValore As Object = m_pXmlElement.ChildNodes(0).Value
            If foValore Is Nothing Then Return pDefaultValue
            If CStr(foValore).Length > 0 Then Return foValore Else Return pDefaultValue
        Catch ex As Exception
            ' A default other than Nothing turns every failure into a normal return, and nothing
            ' is logged. With Nothing and ErrorEnabled False, the function logs the error and
            ' returns Nothing.
            If Not IsNothing(pDefaultValue) Then
                Return pDefaultValue
            Else
                m_bHasError = True
                ' Each entry is the tab, the message, the element XML and the exception text
                ' joined by ErrorSeparator, for example "    Property empty¢<Path />¢" followed by
                ' the exception message.
                m_colErrors.Add(c_sErrorTab & "Property empty" & m_sErrorSeparator & m_pXmlElement.OuterXml & m_sErrorSeparator & ex.Message)
                If m_bErrorEnabled Then Throw New clsError(ex)
            End If
        End Try
    End Function
    ''' <summary>
    ''' Restituisce il valore dell'attributo associato all'Element della classe XML. Può sollevare delle exceptions se l'attributo non viene trovato.
    ''' </summary>
    ''' <param name="sAttribute">Attributo di cui estrarre il valore</param>
    ''' <param name="pDefaultValue">Valore di default nel caso in cui l'attributo non esista. Se viene passato NULLO la funzione ritorna un'eccezione</param>
    ''' <returns>Ritorna il valore dell'Attributo</returns><remarks>The errors throw Welvoto.tfEXEInstaller.Helper.clsError</remarks>
    ''' <remarks></remarks>
    Public Function GetXmlElementAttribute(ByVal sAttribute As String, Optional ByVal pDefaultValue As Object = Nothing) As Object
        Try
            Dim foValore As Object = m_pXmlElement.Attributes(sAttribute).Value
            If foValore Is Nothing Then Return pDefaultValue
            If CStr(foValore).Length > 0 Then Return foValore Else Return pDefaultValue
        Catch ex As Exception
            If Not IsNothing(pDefaultValue) Then
                Return pDefaultValue
            Else
                m_bHasError = True
                m_colErrors.Add(c_sErrorTab & "Attribute not found (attribute='" & sAttribute & "')" & m_sErrorSeparator & m_pXmlElement.OuterXml & m_sErrorSeparator & ex.Message)
                If m_bErrorEnabled Then Throw New clsError(ex)
            End If
        End Try
    End Function
    ''' <summary>
    ''' Restituisce True se esiste la proprietà dell'Element XML. Non solleva un'exceptions
    ''' </summary>
    ''' <returns></returns><remarks>No exception thrown</remarks>
    ''' <remarks></remarks>
    Public Function ExistXmlElementProperty() As Boolean
        Try
            Dim foValore As Object = m_pXmlElement.ChildNodes(0).Value
            ' Every other path falls through to the default False, including an element with no
            ' child nodes.
            If Not foValore Is Nothing Then Return True
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Restituisce True se esiste l'attributo dell'Element XML. Non solleva un'exceptions
    ''' </summary>
    ''' <param name="sAttribute">Attributo da verificare</param>
    ''' <returns></returns><remarks>No exception thrown</remarks>
    ''' <remarks></remarks>
    Public Function ExistXmlElementAttribute(ByVal sAttribute As String) As Boolean
        Try
            Dim foValore As Object = m_pXmlElement.Attributes(sAttribute).Value
            If Not foValore Is Nothing Then Return True Else Return False
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Restituisce il valore della proprietà associata al Document XML. Può sollevare delle exceptions se la proprietà non viene trovata.
    ''' </summary>
    ''' <param name="sElement">Element della classe</param>
    ''' <param name="pDefaultValue">Valore di default nel caso in cui la proprietà non esista. Se viene passato NULLO la funzione ritorna un'eccezione</param>
    ''' <returns>Ritorna il valore della proprietà</returns><remarks>The errors throw Welvoto.tfEXEInstaller.Helper.clsError</remarks>
    ''' <remarks></remarks>
    Public Function GetXmlDocProperty(ByVal sElement As String, Optional ByVal pDefaultValue As Object = Nothing) As Object
        Try
            Dim foValore As Object

            'Tentativo nel caso fosse un nodo radice
            Try
                ' SelectSingleNode reads sElement as XPath, so a bare name matches only the root
                ' element. No match, or an invalid expression, throws here and the tag-name search
                ' below runs instead.
                foValore = m_pXmlDocument.SelectSingleNode(sElement).ChildNodes(0).Value
            Catch ex As Exception
                'Tentativo nel caso fosse un nodo interno
                foValore = m_pXmlDocument.GetElementsByTagName(sElement).Item(0).ChildNodes(0).Value
            End Try

            If foValore Is Nothing Then Return pDefaultValue
            If CStr(foValore).Length > 0 Then Return foValore Else Return pDefaultValue

        Catch ex As Exception
            If Not IsNothing(pDefaultValue) Then
                Return pDefaultValue
            Else
                m_bHasError = True
                m_colErrors.Add(c_sErrorTab & "Property not found (element='" & sElement & "')" & m_sErrorSeparator & "Document" & m_sErrorSeparator & ex.Message)
                If m_bErrorEnabled Then Throw New clsError(ex)
            End If
        End Try
    End Function
    ''' <summary>
    ''' Restituisce il valore dell'Attributo associato al Document XML. Può sollevare delle exceptions se l'attributo non viene trovato.
    ''' </summary>
    ''' <param name="sElement">Element della classe</param>
    ''' <param name="sAttribute">Attributo di cui estrarre il valore</param>
    ''' <param name="pDefaultValue">Valore di default nel caso in cui la proprietà non esista. Se viene passato NULLO la funzione ritorna un'eccezione</param>
    ''' <returns>Ritorna il valore dell'Attributo</returns><remarks>The errors throw Welvoto.tfEXEInstaller.Helper.clsError</remarks>
    ''' <remarks></remarks>
    Public Function GetXmlDocAttribute(ByVal sElement As String, ByVal sAttribute As String, Optional ByVal pDefaultValue As Object = Nothing) As Object
        Try
            Dim foValore As Object

            'Tentativo nel caso fosse un nodo radice
            Try
                ' With no root match, the attribute is read from the first element with that tag
                ' anywhere in the document. If neither exists, the outer catch handles it.
                foValore = m_pXmlDocument.SelectSingleNode(sElement).Attributes(sAttribute).Value
            Catch ex As Exception
                'Tentativo nel caso fosse un nodo interno
                foValore = m_pXmlDocument.GetElementsByTagName(sElement).Item(0).Attributes(sAttribute).Value
            End Try

            If foValore Is Nothing Then Return pDefaultValue
            If CStr(foValore).Length > 0 Then Return foValore Else Return pDefaultValue
        Catch ex As Exception
            If Not IsNothing(pDefaultValue) Then
                Return pDefaultValue
            Else
                m_bHasError = True
                m_colErrors.Add(c_sErrorTab & "Attribute not found (element='" & sElement & "'; attribute='" & sAttribute & "')" & m_sErrorSeparator & "Document" & m_sErrorSeparator & ex.Message)
                If m_bErrorEnabled Then Throw New clsError(ex)
            End If
        End Try
    End Function
    ''' <summary>
    ''' Restituisce l'Elemento associato al Document XML. Non solleva un'eccezione in caso di errore.
    ''' </summary>
    ''' <param name="sElement">Element della classe</param>
    ''' <returns>Ritorna Null se l'Elemento non esiste o non solleva mail un'eccezione</returns>
    ''' <remarks></remarks>
    Public Function ExistXmlDocProperty(ByVal sElement As String) As Object
        Try
            Dim foElement As XmlNode
            Try
                ' SelectSingleNode returns Nothing on no match instead of throwing, hence the
                ' explicit check. The outer Catch covers an expression that is not valid XPath.
                foElement = m_pXmlDocument.SelectSingleNode(sElement)
                If foElement Is Nothing Then
                    Try
                        foElement = m_pXmlDocument.GetElementsByTagName(sElement).Item(0)
                    Catch ex As Exception
                    End Try
                End If
            Catch ex As Exception
                foElement = m_pXmlDocument.GetElementsByTagName(sElement).Item(0)
            End Try

            ' A Function with no Return yields its type's default, so a missing element returns
            ' Nothing rather than False.
            If Not foElement Is Nothing Then Return True
        Catch ex As Exception
            'Non restituisce nessun errore
        End Try
    End Function
    ''' <summary>
    ''' Restituisce l'attributo associato al Document XML. Non solleva un'eccezione in caso di errore.
    ''' </summary>
    ''' <param name="sElement">Element della classe</param>
    ''' <param name="sAttribute">Nome dell'Attributo</param>
    ''' <returns>Ritorna Null se l'Elemento non esiste o non solleva mail un'eccezione</returns>
    ''' <remarks></remarks>
    Public Function ExistXmlDocAttribute(ByVal sElement As String, ByVal sAttribute As String) As Boolean
        Try
            Dim foElement As XmlElement
            Try
                foElement = m_pXmlDocument.SelectSingleNode(sElement)
                ' A matched node that cannot be cast to XmlElement, or a missing match, lands in
                ' the catch, which retries by tag name.
                If Not foElement.Attributes(sAttribute) Is Nothing Then Return True
            Catch ex As Exception
                'Tenta su nodo interno
                foElement = m_pXmlDocument.GetElementsByTagName(sElement).Item(0)
                If Not foElement.Attributes(sAttribute) Is Nothing Then Return True
            End Try
        Catch ex As Exception
            'Non restituisce nessun errore
        End Try
    End Function

    ''' <summary>
    ''' Setta il valore della proprietà nell'elemento
    ''' </summary>
    ''' <param name="sElement">Element della classe</param>
    ''' <param name="sValue">Valore della proprietà</param><remarks>The errors throw Welvoto.tfEXEInstaller.Helper.clsError</remarks>
    ''' <remarks></remarks>
    Public Function SetXmlDocProperty(ByVal sElement As String, ByVal sValue As String) As Boolean
        Try

            'Cerca il valore della proprietà
            Dim forElement As XmlNode
            Try
                forElement = m_pXmlDocument.SelectSingleNode(sElement)
                If forElement Is Nothing Then
                    Try
                        forElement = m_pXmlDocument.GetElementsByTagName(sElement).Item(0)
                    Catch
                    End Try
                End If
            Catch
                forElement = m_pXmlDocument.GetElementsByTagName(sElement).Item(0)
            End Try
            If forElement Is Nothing Then
                ' The error is logged before throwing because the clsError catch below only
                ' rethrows and does not log again.
                m_bHasError = True
                m_colErrors.Add(c_sErrorTab & "Property not found (element='" & sElement & "')" & m_sErrorSeparator & "Document")
                ' This is thrown even with ErrorEnabled False; the catch below then swallows it
                ' and the function returns False.
                Throw New clsError(modGlobal.ResMan.GetString("ERR_SETTING_XML_VALUE"))
            End If

            'Forza il valore e salva il file
            forElement.InnerText = sValue
            Me.m_pXmlDocument.Save(New Uri(Me.m_pXmlDocument.BaseURI).LocalPath)
            Return True

        Catch ex As clsError
            If m_bErrorEnabled Then Throw ex

        Catch ex As Exception
            m_bHasError = True
            m_colErrors.Add(c_sErrorTab & "Property not saved (element='" & sElement & "'; value='" & sValue & "')" & m_sErrorSeparator & "Document" & m_sErrorSeparator & ex.Message)
            If m_bErrorEnabled Then Throw New clsError(ex)

        End Try
    End Function
    ''' <summary>
    ''' Setta il valore della proprietà nell'elemento
    ''' </summary>
    ''' <param name="sElement">Element della classe</param>
    ''' <param name="sAttribute">Nome dell'attributo</param>
    ''' <param name="sValue">Valore della proprietà</param><remarks>The errors throw Welvoto.tfEXEInstaller.Helper.clsError</remarks>
    ''' <remarks></remarks>
    Public Function SetXmlDocAttribute(ByVal sElement As String, ByVal sAttribute As String, ByVal sValue As String) As Boolean
        Try

            'Cerca il valore della proprietà
            Dim forElement As XmlNode
            Try
                forElement = m_pXmlDocument.SelectSingleNode(sElement)
                If forElement Is Nothing Then
                    Try
                        forElement = m_pXmlDocument.GetElementsByTagName(sElement).Item(0)
                    Catch
                    End Try
                End If
            Catch
                forElement = m_pXmlDocument.GetElementsByTagName(sElement).Item(0)
            End Try
            If forElement Is Nothing Then
                m_bHasError = True
                m_colErrors.Add(c_sErrorTab & "Property not found (element='" & sElement & "')" & m_sErrorSeparator & "Document")
                Throw New clsError(modGlobal.ResMan.GetString("ERR_SETTING_XML_VALUE"))
            Else
                Try
                    ' A missing attribute is created and appended, so new attribute names can be
                    ' set too. A matched node without an attribute collection fails into the catch
                    ' below.
                    If forElement.Attributes(sAttribute) Is Nothing Then
                        Dim foNewAttribute As XmlAttribute = Me.m_pXmlDocument.CreateAttribute(sAttribute)
                        foNewAttribute.Value = sValue
                        forElement.Attributes.Append(foNewAttribute)
                    Else
                        forElement.Attributes(sAttribute).Value = sValue
                    End If
                Catch ex As Exception
                    m_bHasError = True
                    m_colErrors.Add(c_sErrorTab & "Attribute not found (element='" & sElement & "'; attribute='" & sAttribute & "')" & m_sErrorSeparator & "Document" & m_sErrorSeparator & ex.Message)
                    Throw New clsError(modGlobal.ResMan.GetString("ERR_SETTING_XML_VALUE"))
                End Try

            End If

            'salva il file
            ' The file is rewritten after every single change, so three Set calls mean three
            ' saves.
            Me.m_pXmlDocument.Save(New Uri(Me.m_pXmlDocument.BaseURI).LocalPath)
            Return True

        Catch ex As clsError
            If m_bErrorEnabled Then Throw ex

        Catch ex As Exception
            m_bHasError = True
            m_colErrors.Add(c_sErrorTab & "Attribute not saved (element='" & sElement & "'; attribute='" & sAttribute & "'; value='" & sValue & "')" & m_sErrorSeparator & "Document" & m_sErrorSeparator & ex.Message)
            If m_bErrorEnabled Then Throw New clsError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Remove property in xml document
    ''' </summary>
    ''' <param name="sElement">Element to remove</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RemoveXmlDocProperty(ByVal sElement As String) As Boolean
        Try
            ' GetElementsByTagName searches the whole document and the first match in document
            ' order is used. With no match this holds Nothing and the next line fails into the
            ' catch.
            Dim forElement As XmlElement = m_pXmlDocument.GetElementsByTagName(sElement).Item(0)
            ' The match is removed from its own parent, wherever it lies in the document.
            forElement.ParentNode.RemoveChild(forElement)
            Me.m_pXmlDocument.Save(New Uri(Me.m_pXmlDocument.BaseURI).LocalPath)
            Return True
        Catch ex As Exception
            m_bHasError = True
            m_colErrors.Add(c_sErrorTab & "Cannot remove property (element='" & sElement & "')" & m_sErrorSeparator & "Document" & m_sErrorSeparator & ex.Message)
            If m_bErrorEnabled Then Throw New clsError(ex)
        End Try
    End Function
    ''' <summary>
    ''' Remove attribute in xml document
    ''' </summary>
    ''' <param name="sElement">Element to remove</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RemoveXmlDocAttribute(ByVal sElement As String, ByVal sAttribute As String) As Boolean
        Try
            Dim forElement As XmlElement = m_pXmlDocument.GetElementsByTagName(sElement).Item(0)
            ' RemoveAttribute does nothing when the attribute is absent, so the file is still
            ' saved and True is returned.
            forElement.RemoveAttribute(sAttribute)
            Me.m_pXmlDocument.Save(New Uri(Me.m_pXmlDocument.BaseURI).LocalPath)
            Return True
        Catch ex As Exception
            m_bHasError = True
            m_colErrors.Add(c_sErrorTab & "Cannot remove attribute (element='" & sElement & "'; attribute='" & sAttribute & "')" & m_sErrorSeparator & "Document" & m_sErrorSeparator & ex.Message)
            If m_bErrorEnabled Then Throw New clsError(ex)
        End Try
    End Function

#End Region

End Class
End Namespace
