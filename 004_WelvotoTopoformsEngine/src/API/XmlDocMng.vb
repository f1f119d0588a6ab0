' Loads, caches, saves and creates XML documents kept in a fixed folder under either the per-user
' roaming application-data directory or the machine-wide common application-data directory. Every
' path-building overload ends in one of three core methods, GetXmlDoc, Save or Create, which share
' a Hashtable keyed by the full path string. GetXmlDoc always records the document it loads in
' that table, and Save writes only documents already in it. A document must therefore pass through
' GetXmlDoc or Create on the same instance before Save can persist changes to it. Only Create
' makes missing directories.
Imports System.Xml

Namespace API

Public Class XmlDocMng

    ''' <summary>
    ''' Maps each full path string to its XmlDocument and is created on the first GetXmlDoc call.
    ''' Keys compare as exact strings, so one file reached through differently cased or differently
    ''' written paths gets separate entries.
    ''' </summary>
    Private m_pXmlDocHashtable As Hashtable
    ''' <summary>
    ''' Decides only whether GetXmlDoc may return an existing entry; documents are stored in the
    ''' table either way.
    ''' </summary>
    Private m_bUseCache As Boolean

#Region "Constructeur"

    Public Sub New()
        ' CacheActivé par défaut
        m_bUseCache = True
    End Sub

    Public Sub New(ByVal bUseCache As Boolean)
        m_bUseCache = bUseCache
    End Sub

#End Region

#Region "Public Méthodes"

#Region "Retourne une instance de XmlDocument Chargée"

    Public Function GetXmlDocForCurrentUser(ByVal sFileName As String) As XmlDocument
        Try
            Return GetXmlDocForCurrentUser(sFileName, String.Empty)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' A subdirectory of Nothing compares equal to String.Empty in Visual Basic, so it also selects
    ''' the file directly under the fixed folder. For example, file "a.xml" with subdirectory "cfg"
    ''' resolves to the ApplicationData path, then the fixed folder, then "cfg\a.xml". No directory
    ''' is created here, so a missing folder makes the load fail.
    ''' </summary>
    Public Function GetXmlDocForCurrentUser(ByVal sFileNameWithExtension As String, ByVal sSubDirectoryWithoutSlash As String) As XmlDocument
        Try
            If sSubDirectoryWithoutSlash = String.Empty Then
                Return GetXmlDoc(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Welvoto Technologies SA\" & sFileNameWithExtension)
            Else
                Return GetXmlDoc(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Welvoto Technologies SA\" & sSubDirectoryWithoutSlash & "\" & sFileNameWithExtension)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function GetXmlDocForAllUsers(ByVal sFileNameWithExtension As String) As XmlDocument
        Try
            Return GetXmlDocForAllUsers(sFileNameWithExtension, String.Empty)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same layout as the per-user overload but rooted in CommonApplicationData, which is shared by
    ''' all users of the machine. The test is written the other way round, yet each case picks the
    ''' same path shape.
    ''' </summary>
    Public Function GetXmlDocForAllUsers(ByVal sFileNameWithExtension As String, ByVal sSubDirectoryWithoutSlash As String) As XmlDocument
        Try
            If sSubDirectoryWithoutSlash <> String.Empty Then
                Return GetXmlDoc(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Welvoto Technologies SA\" & sSubDirectoryWithoutSlash & "\" & sFileNameWithExtension)
            Else
                Return GetXmlDoc(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Welvoto Technologies SA\" & sFileNameWithExtension)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function GetXmlDoc(ByVal sFullFilePath As String) As XmlDocument
        Dim pXmlDocument As New XmlDocument()
        ' A Nothing resolver stops the document from fetching external DTDs or entities that the
        ' file refers to.
        pXmlDocument.XmlResolver = Nothing
        Try
            ' On the first call the table is only created, so the cache check is skipped and the
            ' file is read from disk. A cache hit returns the very instance stored in the table,
            ' so edits a caller makes to it are what a later Save writes.
            If m_pXmlDocHashtable Is Nothing Then
                m_pXmlDocHashtable = New Hashtable
            ElseIf m_pXmlDocHashtable.ContainsKey(sFullFilePath) AndAlso m_bUseCache Then ' Use Cache
                ' Retour du cache
                Return CType(m_pXmlDocHashtable(sFullFilePath), XmlDocument)
            End If

            ' Reached on the first call, on a cache miss, or whenever UseCache is False. If Load
            ' throws, any old table entry is left in place because the removal comes after.
            pXmlDocument.Load(sFullFilePath)

            ' On enlève le XMLDoc si il existe
            If m_pXmlDocHashtable.ContainsKey(sFullFilePath) Then
                ' The entry is removed and then added again because Hashtable.Add throws on a
                ' duplicate key.
                m_pXmlDocHashtable.Remove(sFullFilePath)
            End If

            ' On le rajoute
            m_pXmlDocHashtable.Add(sFullFilePath, pXmlDocument)

            Return pXmlDocument
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region "Sauve une instance"

    Public Sub SaveInCurrentUser(ByVal sFileName As String)
        Try
            SaveInCurrentUser(sFileName, String.Empty)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Builds the same path as GetXmlDocForCurrentUser, so it saves the document that overload
    ''' loaded.
    ''' </summary>
    Public Sub SaveInCurrentUser(ByVal sFileNameWithExtension As String, ByVal sSubDirectoryWithoutSlash As String)
        Try
            If sSubDirectoryWithoutSlash = String.Empty Then
                Save(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Welvoto Technologies SA\" & sFileNameWithExtension)
            Else
                Save(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Welvoto Technologies SA\" & sSubDirectoryWithoutSlash & "\" & sFileNameWithExtension)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub SaveInAllUsers(ByVal sFileName As String)
        Try
            SaveInAllUsers(sFileName, String.Empty)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub SaveInAllUsers(ByVal sFileNameWithExtension As String, ByVal sSubDirectoryWithoutSlash As String)
        Try
            If sSubDirectoryWithoutSlash = String.Empty Then
                Save(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Welvoto Technologies SA\" & sFileNameWithExtension)
            Else
                Save(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Welvoto Technologies SA\" & sSubDirectoryWithoutSlash & "\" & sFileNameWithExtension)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub Save(ByVal sFullFilePath As String)
        Try
            ' A path never loaded or created through this instance is not written. The GetXmlDoc
            ' call below then just reads what is on disk, and it throws if the file is missing.
            If Not m_pXmlDocHashtable Is Nothing Then
                ' on sauve
                If m_pXmlDocHashtable.ContainsKey(sFullFilePath) Then
                    Dim pXmlDocument As XmlDocument = CType(m_pXmlDocHashtable(sFullFilePath), XmlDocument)
                    ' Writes the cached object itself, including in-memory edits made on the
                    ' instance GetXmlDoc returned. With UseCache True, the following GetXmlDoc
                    ' returns this same instance without rereading; with it False, the file is
                    ' reloaded and the entry is replaced by a new object.
                    pXmlDocument.Save(sFullFilePath)
                End If
            End If
            ' On recharge pour la mise en cache
            GetXmlDoc(sFullFilePath)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region

#Region "Création"

    Public Sub CreateInCurrentUser(ByVal pXmlDocument As XmlDocument, ByVal sFileNameWithExtension As String)
        Try
            CreateInCurrentUser(pXmlDocument, sFileNameWithExtension, String.Empty)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub CreateInCurrentUser(ByVal pXmlDocument As XmlDocument, ByVal sFileNameWithExtension As String, ByVal sSubDirectoryWithoutSlash As String)
        Try
            If sSubDirectoryWithoutSlash = String.Empty Then
                Create(pXmlDocument, Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Welvoto Technologies SA\" & sFileNameWithExtension)
            Else
                Create(pXmlDocument, Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Welvoto Technologies SA\" & sSubDirectoryWithoutSlash & "\" & sFileNameWithExtension)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub CreateInAllUsers(ByVal pXmlDocument As XmlDocument, ByVal sFileName As String)
        Try
            CreateInAllUsers(pXmlDocument, sFileName, String.Empty)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub CreateInAllUsers(ByVal pXmlDocument As XmlDocument, ByVal sFileNameWithExtension As String, ByVal sSubDirectoryWithoutSlash As String)
        Try
            If sSubDirectoryWithoutSlash = String.Empty Then
                Create(pXmlDocument, Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Welvoto Technologies SA\" & sFileNameWithExtension)
            Else
                Create(pXmlDocument, Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Welvoto Technologies SA\" & sSubDirectoryWithoutSlash & "\" & sFileNameWithExtension)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Writes a caller-built document to disk, then caches a freshly loaded copy rather than
    ''' pXmlDocument itself. Later edits to pXmlDocument are therefore not seen by Save; only edits
    ''' made on the instance that GetXmlDoc returns are.
    ''' </summary>
    Public Sub Create(ByVal pXmlDocument As XmlDocument, ByVal sFullFilePath As String)
        Try
            If Not m_pXmlDocHashtable Is Nothing Then
                ' on enlève si existe
                If m_pXmlDocHashtable.ContainsKey(sFullFilePath) Then
                    ' Dropping the entry forces the GetXmlDoc call below to reload the file even
                    ' when UseCache is True.
                    m_pXmlDocHashtable.Remove(sFullFilePath)
                End If
            End If
            ' On créer le répertoire si il n'existe pas
            CreateDirectory(sFullFilePath)
            ' Overwrites any existing file at that path.
            pXmlDocument.Save(sFullFilePath)
            ' On charge pour la mise en cache
            GetXmlDoc(sFullFilePath)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region

#End Region

#Region "Public Propriétés"

    ''' <summary>
    ''' Changing it affects only later GetXmlDoc calls; entries already in the table stay.
    ''' </summary>
    Public Property UseCache() As Boolean
        Get
            Return m_bUseCache
        End Get
        Set(ByVal Value As Boolean)
            m_bUseCache = Value
        End Set
    End Property

#End Region

#Region "Private Méthodes"

    Private Sub CreateDirectory(ByVal sFilePath As String)
        Try
            ' Cuts the path at the last backslash, so "C:\Data\Sub\f.xml" gives "C:\Data\Sub". A
            ' path without a backslash makes Substring throw, because LastIndexOf returns -1.
            Dim sFolder As String = sFilePath.Substring(0, sFilePath.LastIndexOf("\"))
            If Not System.IO.Directory.Exists(sFolder) Then
                ' Creates every missing level of the folder chain in one call.
                System.IO.Directory.CreateDirectory(sFolder)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region

End Class

End Namespace
