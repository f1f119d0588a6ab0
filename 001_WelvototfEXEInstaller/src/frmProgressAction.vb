''' <summary>
''' Performs one directory job when Start is called: it either copies the SourceDir tree into
''' TargetDir, or deletes the TargetDir tree. The caller sets FormAction, SourceDir and TargetDir
''' first, then calls Start, which picks the recursive helper and records the outcome in FormStatus.
''' Both helpers turn every failure into an InstallException that carries the paths involved, so
''' Start only has to catch that one type. While the work runs on the calling thread, the labels
''' show the folder being processed, and Application.DoEvents lets the form repaint.
''' </summary>
Public Class frmProgressAction

    '---------------------------------------------------------------------
    'Déclaration des énumérations
    '-----------------------------
    Public Enum enmFormStatus
        ''' <summary>
        ''' Unknown stays the status until Start either finishes or catches an InstallException.
        ''' </summary>
        Unknown = 0
        ProcessOK = 1
        ''' <summary>
        ''' Set only in Start's catch, just before the exception is rethrown.
        ''' </summary>
        ProcessFailed = 2
    End Enum
    Public Enum enmFormAction
        ''' <summary>
        ''' Copy is the default action, so Start copies unless the caller sets Remove.
        ''' </summary>
        Copy = 0
        Remove = 1
    End Enum

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    '---------------------------------------------------------------------
    'Déclaration des variables locales
    '----------------------------------
    Private m_typFormStatus As enmFormStatus = enmFormStatus.Unknown
    ''' <summary>
    ''' Read only by Start to choose between DirectoryCopy and DirectoryRemove.
    ''' </summary>
    Private m_typFormAction As enmFormAction = enmFormAction.Copy
    ''' <summary>
    ''' Used only by the Copy action, as the tree to read from.
    ''' </summary>
    Private m_sSourceDir As String
    ''' <summary>
    ''' Serves as the copy destination for Copy, and as the folder that Remove deletes, root
    ''' included.
    ''' </summary>
    Private m_sTargetDir As String

    '---------------------------------------------------------------------
    'Déclaration des propriétés
    '---------------------------
    Public Property FormStatus() As enmFormStatus
        Get
            Return m_typFormStatus
        End Get
        Set(ByVal Value As enmFormStatus)
            m_typFormStatus = Value
        End Set
    End Property

    ''' <summary>
    ''' Must be set before Start; changing it afterwards has no effect on a finished run.
    ''' </summary>
    Public Property FormAction() As enmFormAction
        Get
            Return m_typFormAction
        End Get
        Set(ByVal Value As enmFormAction)
            m_typFormAction = Value
        End Set
    End Property


    Public Property TargetDir() As String
        Get
            Return m_sTargetDir
        End Get
        Set(ByVal Value As String)
            m_sTargetDir = Value
        End Set
    End Property

    Public Property SourceDir() As String
        Get
            Return m_sSourceDir
        End Get
        Set(ByVal Value As String)
            m_sSourceDir = Value
        End Set
    End Property

    '---------------------------------------------------------------------
    'Déclaration des Evenements
    '---------------------------
    Private Sub frmProgressCopy_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

    Private Sub frmProgressCopy_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
    End Sub

    '---------------------------------------------------------------------
    'Déclaration des procédures et fonctions
    '----------------------------------------
    Public Function Start() As Boolean

        ' Holds the cursor in place before the wait cursor, so Finally can put it back.
        Dim oCursor As System.Windows.Forms.Cursor

        '-------------------
        Application.DoEvents()

        ' The wait cursor is set inside the Try, so the Finally restores the saved cursor whether
        ' the job succeeds or throws.
        Try
            'Changement pour un curseur de type attendre
            oCursor = System.Windows.Forms.Cursor.Current
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            Application.DoEvents()

            '----------------------------
            ' EXECUTER LES FONCTIONS ICI
            '‘Exécute la fonction appropriée suivantkle type de transfert
            Select Case m_typFormAction
                'Copier le dossier
                Case enmFormAction.Copy
                    ' Overwrite is always True here, so files already in the target are replaced
                    ' by the source versions.
                    DirectoryCopy(m_sSourceDir, m_sTargetDir, True)

                    'Supprimer le dossier
                Case enmFormAction.Remove
                    ' Only TargetDir is used, and the directory itself is removed along with its
                    ' contents.
                    DirectoryRemove(m_sTargetDir)
            End Select

            ' Reached only when the chosen helper returned without throwing, so ProcessOK means
            ' the whole tree was handled.
            m_typFormStatus = enmFormStatus.ProcessOK
            Return True


        Catch ioe As Configuration.Install.InstallException
            ' The status is recorded before rethrowing, so a caller that catches the exception can
            ' still read ProcessFailed from FormStatus. Start therefore returns True or throws; it
            ' never returns False.
            m_typFormStatus = enmFormStatus.ProcessFailed
            Throw ioe

        Finally
            'Remettre le curseur comme il devrait l‘être
            System.Windows.Forms.Cursor.Current = oCursor
        End Try

    End Function

    ''' <summary>
    ''' Récursivement Copie chaque fichier du dossier sOldPath vers sNewPath. Créera le nouveau dossier
    ''' si besoin. Remplacera les fichiers au besoin...
    ''' </summary>
    ''' <param name="sOldPath">Chemin du répertoire à copier.</param>
    ''' <param name="sNewPath">Chemin du répertoire destination.</param>
    ''' <param name="bOverwrite">Optionel. (True par defaut). A True pour écraser un fichier existant.</param>
    Private Function DirectoryCopy(ByVal sOldPath As String, ByVal sNewPath As String, Optional ByVal bOverwrite As Boolean = True) As Boolean
        Dim oFileInfo As System.IO.FileInfo
        Dim oNewFile As System.IO.FileInfo
        Dim oOldRoot As System.IO.DirectoryInfo
        Dim oNewRoot As System.IO.DirectoryInfo
        Dim oDirectoryInfo As System.IO.DirectoryInfo

        Try

            Application.DoEvents()
            ' The DirectoryInfo objects only wrap the paths; existence is checked next. A missing
            ' source raises the InstallException below, which the first catch rethrows unchanged
            ' rather than wrapping it a second time.
            oOldRoot = New System.IO.DirectoryInfo(sOldPath)
            oNewRoot = New System.IO.DirectoryInfo(sNewPath)

            'Si le répertoire de base existe ...
            If oOldRoot.Exists Then

                'Créer le répertoire s'il n'existe pas...
                If Not oNewRoot.Exists Then oNewRoot.Create()

                'Copier tous les fichiers vers le nouveau répertoire...
                lblTitle.Text = "Copie en cours:"
                ' Shows the destination folder of the current recursion level; DoEvents lets the
                ' label paint before the file copies block the thread.
                lblMessage.Text = "-> " & sNewPath & " ..."
                Application.DoEvents()

                Application.DoEvents()

                For Each oFileInfo In oOldRoot.GetFiles
                    If bOverwrite = True Then
                        ' With overwrite, each file is copied over any existing one. The
                        ' attributes are then reset to Normal, so a read-only or hidden source
                        ' file does not produce a read-only or hidden copy.
                        oNewFile = oFileInfo.CopyTo(System.IO.Path.Combine(oNewRoot.FullName, oFileInfo.Name), True)
                        oNewFile.Attributes = System.IO.FileAttributes.Normal
                    Else
                        'Ne pas remplacer les fichiers existants
                        If Not System.IO.File.Exists(System.IO.Path.Combine(oNewRoot.FullName, oFileInfo.Name)) Then
                            ' Without overwrite, a target file that already exists is skipped
                            ' entirely and keeps its own attributes.
                            oNewFile = oFileInfo.CopyTo(System.IO.Path.Combine(oNewRoot.FullName, oFileInfo.Name), False)
                            oNewFile.Attributes = System.IO.FileAttributes.Normal
                        End If
                    End If
                Next

                'Copier récursivement tous les dossiers et leur contenu...
                For Each oDirectoryInfo In oOldRoot.GetDirectories
                    ' Recursion passes the same overwrite flag down. A failure deep in the tree
                    ' comes back as an InstallException naming the deepest source and destination,
                    ' and each level rethrows it as is.
                    DirectoryCopy(oDirectoryInfo.FullName, System.IO.Path.Combine(oNewRoot.FullName, oDirectoryInfo.Name), bOverwrite)
                Next
                Return True
            Else
                Throw New Configuration.Install.InstallException("Le répertoire suivant n'a pas été trouvé:" & vbCrLf & "Répertoire = '" & sOldPath & "'")
            End If

        Catch ioe As Configuration.Install.InstallException
            Throw ioe

        Catch exc As Exception
            ' Any other error is wrapped with both paths. The original message is appended after a
            ' blank line only when it is non-empty, e.g. an access error yields the header,
            ' Source, Destination, then its text.
            If exc.Message.Length > 0 Then
                Throw New Configuration.Install.InstallException("Le répertoire suivant n'a pas pu être copié:" & vbCrLf & vbCrLf & _
                                                          "Source = '" & sOldPath & "'" & vbCrLf & _
                                                          "Destination = '" & sNewPath & "'" & vbCrLf & _
                                                          vbCrLf & exc.Message)
            Else
                Throw New Configuration.Install.InstallException("Le répertoire suivant n'a pas pu être copié:" & vbCrLf & vbCrLf & _
                                                          "Source = '" & sOldPath & "'" & vbCrLf & _
                                                          "Destination = '" & sNewPath & "'")
            End If
        End Try
    End Function

    ''' <remarks>
    ''' Récursivement supprime chaque fichier du répertoire spécifié.
    ''' </remarks>
    Public Function DirectoryRemove(ByVal sDirectoryPath As String) As Boolean
        Dim i As Integer
        Dim vCollDir As Microsoft.VisualBasic.Collection
        Dim sEle As String

        Try
            'Si le répertoire existe...
            If System.IO.Directory.Exists(sDirectoryPath) Then

                lblTitle.Text = "Suppression en cours:"
                lblMessage.Text = "-> " & sDirectoryPath & " ..."
                Application.DoEvents()

                'Collecter tous les sous-répertoires et fichiers...
                vCollDir = New Microsoft.VisualBasic.Collection

                ' The Dir attribute mask adds read-only, hidden, system and directory entries to
                ' normal files, so nothing in the folder is missed. All entries are collected
                ' before any deletion, because Dir keeps a single shared enumeration state and the
                ' recursive call below would restart it.
                sEle = Microsoft.VisualBasic.FileSystem.Dir(sDirectoryPath & "\*.*", _
                                                            Microsoft.VisualBasic.FileAttribute.ReadOnly Or _
                                                            Microsoft.VisualBasic.FileAttribute.Hidden Or _
                                                            Microsoft.VisualBasic.FileAttribute.System Or _
                                                            Microsoft.VisualBasic.FileAttribute.Directory)

                Do While Microsoft.VisualBasic.Len(sEle) > 0

                    ' The "." and ".." pseudo-entries are skipped; recursing into them would
                    ' revisit the same folder or climb to its parent.
                    If (sEle <> "..") And (sEle <> ".") Then _
                        vCollDir.Add(sDirectoryPath & "\" & sEle)

                    'Retourne le fichier suivant
                    sEle = Microsoft.VisualBasic.FileSystem.Dir()
                Loop

                'Effacer tous les fichiers...

                For i = 1 To vCollDir.Count
                    'Retourner le nom de l'élément
                    sEle = CStr(vCollDir.Item(i))

                    'Si c'est un répertoire ...
                    If (Microsoft.VisualBasic.FileSystem.GetAttr(sEle) And Microsoft.VisualBasic.FileAttribute.Directory) <> 0 Then
                        'Supprimer le sous-répertoire
                        DirectoryRemove(sEle)
                    Else
                        'Effacer le fichier
                        Microsoft.VisualBasic.FileSystem.SetAttr(sEle, _
                                                     Microsoft.VisualBasic.FileAttribute.Normal)
                        ' Attributes are cleared just before Kill so that read-only, hidden or
                        ' system files can be deleted. Directories instead go through the
                        ' recursive call.
                        Microsoft.VisualBasic.FileSystem.Kill(sEle)
                    End If
                Next
                'Supprimer le répertoire
                Microsoft.VisualBasic.FileSystem.RmDir(sDirectoryPath)
                ' RmDir runs last because it needs the folder to be empty, which the loop above
                ' has ensured.
                Return True
            Else
                ' A directory that does not exist counts as a failure rather than a no-op, so
                ' Remove on an absent TargetDir makes Start report ProcessFailed.
                Throw New Configuration.Install.InstallException("Le répertoire suivant n'a pas pu être supprimé:" & vbCrLf & "Répertoire = '" & sDirectoryPath & "'")

            End If
        Catch ioe As Configuration.Install.InstallException
            Throw ioe
        Catch exc As Exception
            ' Other errors are wrapped with the directory path. Here the original message follows
            ' on the next line without a blank line, and it is omitted when empty.
            If exc.Message.Length > 0 Then
                Throw New Configuration.Install.InstallException("Le répertoire suivant n'a pas pu être supprimé:" & vbCrLf & vbCrLf & _
                                                         "Répertoire = '" & sDirectoryPath & "'" & vbCrLf & _
                                                         exc.Message)
            Else
                Throw New Configuration.Install.InstallException("Le répertoire suivant n'a pas pu être supprimé:" & vbCrLf & vbCrLf & _
                                                          "Répertoire = '" & sDirectoryPath & "'")
            End If
        End Try
    End Function

End Class
