' Loads, caches, saves and creates XML files kept in a Welvoto folder under either the current
' user's or the shared application-data directory. The ForCurrentUser and ForAllUsers overloads
' only build a full path and pass it to GetXmlDoc, Save or Create. Those three share one table of
' loaded documents keyed by path. GetXmlDoc fills the table, and Save writes back the stored
' instance a caller has edited, so Save has nothing to write unless the document was first fetched
' or created through the same object. Each method with a Try block wraps other exceptions in
' clsError and passes clsError through unchanged.
Option Strict On
Option Explicit On 

Namespace XmlManagement
Public Class clsXmlDocMng

#Region "Private members"

	''' <summary>
	''' Maps a full file path to the XmlDocument loaded from it. It stays Nothing until the first
	''' GetXmlDoc call, which is why Save and Create test for Nothing. Keys are compared as exact
	''' strings, so two spellings of one path give two entries.
	''' </summary>
	Private m_pXmlDocHashtable As Hashtable
	''' <summary>
	''' Decides only whether GetXmlDoc may return a stored document; documents are stored either
	''' way.
	''' </summary>
	Private m_bUseCache As Boolean

#End Region

#Region "Public methods"
	''' <summary>
	''' Caching is on by default.
	''' </summary>
	Public Sub New()
		Me.m_bUseCache = True
	End Sub

	Public Sub New(ByVal bUseCache As Boolean)
		Me.m_bUseCache = bUseCache
	End Sub

	Public Function GetXmlDocForCurrentUser(ByVal sFileName As String) As System.Xml.XmlDocument
		Try
			Return GetXmlDocForCurrentUser(sFileName, String.Empty)
		Catch Ex As clsError
			' An error already wrapped as clsError passes through so it is not wrapped a second
			' time.
			Throw Ex
		Catch Ex As Exception
			Throw New clsError(Ex)
		End Try
	End Function

	Public Function GetXmlDocForCurrentUser(ByVal sFileNameWithExtension As String, ByVal sSubDirectoryWithoutSlash As String) As System.Xml.XmlDocument
		Try
			' Nothing compares equal to String.Empty in Visual Basic, so a missing subdirectory
			' puts the file directly under the Welvoto folder.
			If (sSubDirectoryWithoutSlash = String.Empty) Then
				Return GetXmlDoc(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Welvoto\" & sFileNameWithExtension)
			Else
				' With subdirectory "Cfg" and file "a.xml" this gives
				' <ApplicationData>\Welvoto\Cfg\a.xml, while the branch above gives
				' <ApplicationData>\Welvoto\a.xml.
				Return GetXmlDoc(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Welvoto\" & sSubDirectoryWithoutSlash & "\" & sFileNameWithExtension)
			End If
		Catch Ex As clsError
			Throw Ex
		Catch Ex As Exception
			Throw New clsError(Ex)
		End Try
	End Function

	Public Function GetXmlDocForAllUsers(ByVal sFileNameWithExtension As String) As System.Xml.XmlDocument
		Try
			Return GetXmlDocForAllUsers(sFileNameWithExtension, String.Empty)
		Catch Ex As clsError
			Throw Ex
		Catch Ex As Exception
			Throw New clsError(Ex)
		End Try
	End Function

	Public Function GetXmlDocForAllUsers(ByVal sFileNameWithExtension As String, ByVal sSubDirectoryWithoutSlash As String) As System.Xml.XmlDocument
		Try
			' This tests the opposite way from the current-user overload but picks the same path
			' for each case.
			If (sSubDirectoryWithoutSlash <> String.Empty) Then
				Return GetXmlDoc(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Welvoto\" & sSubDirectoryWithoutSlash & "\" & sFileNameWithExtension)
			Else
				Return GetXmlDoc(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Welvoto\" & sFileNameWithExtension)
			End If
		Catch Ex As clsError
			Throw Ex
		Catch Ex As Exception
			Throw New clsError(Ex)
		End Try
	End Function

	''' <summary>
	''' With caching on and the path loaded before, returns the stored instance, so callers share
	''' and edit one object per path. Otherwise it reads the file anew and replaces the stored
	''' entry.
	''' </summary>
	Public Function GetXmlDoc(ByVal sFullFilePath As String) As System.Xml.XmlDocument
		Dim pXmlDoc As New System.Xml.XmlDocument
		Try
			' On the first call the table is only created, so the cache check is skipped and the
			' file is always read.
			If (m_pXmlDocHashtable Is Nothing) Then
				m_pXmlDocHashtable = New Hashtable
			Else
				If (m_pXmlDocHashtable.ContainsKey(sFullFilePath) AndAlso m_bUseCache = True) = True Then
					Return CType(m_pXmlDocHashtable(sFullFilePath), System.Xml.XmlDocument)
				End If
			End If

			' A missing or malformed file throws here and is rethrown wrapped in clsError, leaving
			' the table unchanged.
			pXmlDoc.Load(sFullFilePath)

			' An existing key reaches this point only when caching is off. Hashtable.Add throws on
			' a duplicate key, so the old entry is removed first.
			If (m_pXmlDocHashtable.ContainsKey(sFullFilePath) = True) Then
				m_pXmlDocHashtable.Remove(sFullFilePath)
			End If
			m_pXmlDocHashtable.Add(sFullFilePath, pXmlDoc)

			Return pXmlDoc

		Catch Ex As clsError
			Throw Ex
		Catch Ex As Exception
			Throw New clsError(Ex)
		End Try

	End Function

	''' <summary>
	''' Writes the document stored for this user path; it must have been loaded or created through
	''' this instance first.
	''' </summary>
	Public Sub SaveInCurrentUser(ByVal sFileName As String)
		Try
			SaveInCurrentUser(sFileName, String.Empty)
		Catch Ex As clsError
			Throw Ex
		Catch Ex As Exception
			Throw New clsError(Ex)
		End Try
	End Sub

	Public Sub SaveInCurrentUser(ByVal sFileNameWithExtension As String, ByVal sSubDirectoryWithoutSlash As String)
		Try
			If (sSubDirectoryWithoutSlash = String.Empty) Then
				Save(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Welvoto\" & sFileNameWithExtension)
			Else
				Save(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Welvoto\" & sSubDirectoryWithoutSlash & "\" & sFileNameWithExtension)
			End If
		Catch Ex As clsError
			Throw Ex
		Catch Ex As Exception
			Throw New clsError(Ex)
		End Try
	End Sub

	Public Sub SaveInAllUsers(ByVal sFileName As String)
		Try
			SaveInAllUsers(sFileName, String.Empty)
		Catch Ex As clsError
			Throw Ex
		Catch Ex As Exception
			Throw New clsError(Ex)
		End Try
	End Sub

	Public Sub SaveInAllUsers(ByVal sFileNameWithExtension As String, ByVal sSubDirectoryWithoutSlash As String)
		Try
			If (sSubDirectoryWithoutSlash = String.Empty) Then
				Save(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Welvoto\" & sFileNameWithExtension)
			Else
				Save(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Welvoto\" & sSubDirectoryWithoutSlash & "\" & sFileNameWithExtension)
			End If
		Catch Ex As clsError
			Throw Ex
		Catch Ex As Exception
			Throw New clsError(Ex)
		End Try
	End Sub

	''' <summary>
	''' Writes the stored instance over the file, so edits made to a document returned by GetXmlDoc
	''' are kept. Unlike Create, no directory is created here.
	''' </summary>
	Public Sub Save(ByVal sFullFilePath As String)
		Try
			If (m_pXmlDocHashtable IsNot Nothing) Then
				If (m_pXmlDocHashtable.ContainsKey(sFullFilePath) = True) Then
					Dim pXmlDoc As System.Xml.XmlDocument = CType(m_pXmlDocHashtable(sFullFilePath), System.Xml.XmlDocument)
					pXmlDoc.Save(sFullFilePath)
				End If
			End If
			' With caching on this returns the same instance untouched. With caching off, or when
			' the path was never stored, it loads the file from disk into the table and throws if
			' the file does not exist.
			GetXmlDoc(sFullFilePath)
		Catch Ex As clsError
			Throw Ex
		Catch Ex As Exception
			Throw New clsError(Ex)
		End Try
	End Sub

	''' <summary>
	''' Saves the given document in the current user's Welvoto folder, creating folders as needed,
	''' then stores a fresh load of it.
	''' </summary>
	Public Sub CreateInCurrentUser(ByVal pXmlDocument As System.Xml.XmlDocument, ByVal sFileNameWithExtension As String)
		Try
			CreateInCurrentUser(pXmlDocument, sFileNameWithExtension, String.Empty)
		Catch Ex As clsError
			Throw Ex
		Catch Ex As Exception
			Throw New clsError(Ex)
		End Try
	End Sub

	Public Sub CreateInCurrentUser(ByVal pXmlDocument As System.Xml.XmlDocument, ByVal sFileNameWithExtension As String, ByVal sSubDirectoryWithoutSlash As String)
		Try
			If (sSubDirectoryWithoutSlash = String.Empty) Then
				Create(pXmlDocument, Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Welvoto\" & sFileNameWithExtension)
			Else
				Create(pXmlDocument, Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Welvoto\" & sSubDirectoryWithoutSlash & "\" & sFileNameWithExtension)
			End If
		Catch Ex As clsError
			Throw Ex
		Catch Ex As Exception
			Throw New clsError(Ex)
		End Try
	End Sub

	Public Sub CreateInAllUsers(ByVal pXmlDocument As System.Xml.XmlDocument, ByVal sFileName As String)
		Try
			CreateInAllUsers(pXmlDocument, sFileName, String.Empty)
		Catch Ex As clsError
			Throw Ex
		Catch Ex As Exception
			Throw New clsError(Ex)
		End Try
	End Sub

	Public Sub CreateInAllUsers(ByVal pXmlDocument As System.Xml.XmlDocument, ByVal sFileNameWithExtension As String, ByVal sSubDirectoryWithoutSlash As String)
		Try
			If (sSubDirectoryWithoutSlash = String.Empty) Then
				Create(pXmlDocument, Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Welvoto\" & sFileNameWithExtension)
			Else
				Create(pXmlDocument, Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Welvoto\" & sSubDirectoryWithoutSlash & "\" & sFileNameWithExtension)
			End If
		Catch Ex As clsError
			Throw Ex
		Catch Ex As Exception
			Throw New clsError(Ex)
		End Try
	End Sub

	''' <summary>
	''' The entry is dropped first so that the GetXmlDoc call at the end reads the file just written
	''' instead of returning an older stored document. Afterwards the table holds that fresh load,
	''' not pXmlDocument itself.
	''' </summary>
	Public Sub Create(ByVal pXmlDocument As System.Xml.XmlDocument, ByVal sFullFilePath As String)
		Try
			If (m_pXmlDocHashtable IsNot Nothing) Then
				If (m_pXmlDocHashtable.ContainsKey(sFullFilePath) = True) Then
					m_pXmlDocHashtable.Remove(sFullFilePath)
				End If
			End If
			' The directory must exist before XmlDocument.Save can write the file.
			CreateDirectory(sFullFilePath)
			pXmlDocument.Save(sFullFilePath)
			GetXmlDoc(sFullFilePath)
		Catch Ex As clsError
			Throw Ex
		Catch Ex As Exception
			Throw New clsError(Ex)
		End Try
	End Sub

#End Region

#Region "Public properties"

	''' <summary>
	''' Changing this affects only later GetXmlDoc lookups; entries already stored are kept.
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

#Region "Private methods"

	Private Sub CreateDirectory(ByVal sFilePath As String)
		Dim sDirName As String = Nothing

		Try
			' For "C:\Data\Welvoto\Sub\a.xml" this gives "C:\Data\Welvoto\Sub". A path without a
			' backslash makes LastIndexOf return -1, Substring throws, and the error is reported
			' as ERR_CREATING_DIRECTORY.
			sDirName = sFilePath.Substring(0, sFilePath.LastIndexOf("\"))
			If (IO.Directory.Exists(sDirName) = False) Then
				' Directory.CreateDirectory also creates any missing parent folders, such as
				' Welvoto itself.
				IO.Directory.CreateDirectory(sDirName)
			End If
		Catch Ex As clsError
			Throw Ex
		Catch Ex As Exception
			' The %0 in the resource text is replaced by the directory that could not be created.
			Throw New clsError(modGlobal.ResMan.GetString("ERR_CREATING_DIRECTORY").Replace("%0", sDirName))
		End Try
	End Sub

#End Region

End Class
End Namespace
