Imports System.Configuration.Install
Imports System.Diagnostics
Imports System.Drawing.Text
Imports System.IO
Imports System.Xml

Imports Welvoto.tfEXEInstaller.XmlManagement
Imports System.Runtime.InteropServices

Public Class frmAutoGenerateLocalXml
    Private Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hwnd As Long, ByVal nIndex As Long, ByVal dwNewLong As Long) As Integer
    Private Const GWL_HWNDPARENT = (-8)
    Declare Function SetFocus Lib "user32" (ByVal Hwnd As Long) As Long
    'variables locales des propriétés:
    Private m_sSourceDir As String
    Private m_sTargetDir As String
    Private m_sThematicName As String
    ''' <summary>
    ''' This stays Unknown until Next succeeds or Cancel is pressed.
    ''' </summary>
    Private m_typFormStatus As enmFormStatus = enmFormStatus.Unknown
    Private m_nHWndParent As Long
    'constantes
    Private Const c_sMsgTitle As String = "Générateur d'identifiants"

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#Region " Enumérations Publiques "
    ''' <summary>
    '''     Liste des différents statuts possible du formulaire.
    ''' </summary>
    Public Enum enmFormStatus
        Unknown
        ButtonNext
        ButtonCancel
    End Enum
#End Region

#Region " Propriétés Publiques "
    ''' <summary>
    '''     Statut du formulaire à sa fermeture.
    ''' </summary>
    Public Property FormStatus() As enmFormStatus
        Get
            Return m_typFormStatus
        End Get
        Set(ByVal Value As enmFormStatus)
            m_typFormStatus = Value
        End Set
    End Property
    ''' <summary>
    '''     chemin d'accès absolu du répertoire dans lequel opérer les modifications.
    ''' </summary>
    Public Property TargetDir() As String
        Get
            Return m_sTargetDir
        End Get
        Set(ByVal Value As String)
            m_sTargetDir = Value
        End Set
    End Property
    ''' <summary>
    '''     Chemin d'accès du réertoire contenant les sources à installer.
    ''' </summary>
    Public Property SourceDir() As String
        Get
            Return m_sSourceDir
        End Get
        Set(ByVal Value As String)
            m_sSourceDir = Value
        End Set
    End Property
    ''' <summary>
    '''     Nom de la thématique installée.
    ''' </summary>
    Public Property ThematicName() As String
        Get
            Return m_sThematicName
        End Get
        Set(ByVal Value As String)
            m_sThematicName = Value
        End Set
    End Property
    ''' <summary>
    '''     Spécifie le handle de la fenêtre parent.
    ''' </summary>
    Public Property HwndParent() As Long
        Get
            Return m_nHWndParent
        End Get
        Set(ByVal Value As Long)
            m_nHWndParent = Value
        End Set
    End Property


#End Region

#Region " Méthodes Friend "
    Private Sub frmAutoGenerateLocalXml_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A) On active ou non le bouton d'aide selon que la doc existe ou non
        btnHelp.Visible = HelpExist()
        ' B) On ajuste le lib avec le nom de la thématique
        lblThematic.Text = "Application: " & m_sThematicName
        ' C) Si c'est un rafraichissement, on ajuste les labels sur les valeurs
        ' actuelles du fichier de paramètres.
        Try
            Dim oItem As ListViewItem
            ' The path is built by plain concatenation, so TargetDir must end with a backslash.
            Dim xmlBrowser As New clsXmlBrowser(m_sTargetDir & m_sThematicName & "\Autogenerate.xml")
            'on récupère les valeurs des clés de base (au sens clsError)
            txtPart1.Text = CStr(xmlBrowser.GetXmlDocProperty("AutoGenerate[@type='LocalXml']/Service", ""))
            txtPart2.Text = CStr(xmlBrowser.GetXmlDocProperty("AutoGenerate[@type='LocalXml']/User", ""))
            'puis on remplit la liste suite à tout ça:
            lvwIDs.Items.Clear()
            'les générateurs d'ID proprement dits:
            Dim xmlNodes As XmlNodeList = xmlBrowser.XmlDocument.GetElementsByTagName("Generator")
            Dim xmlCurrentNode As XmlNode
            Dim ix As Integer
            For ix = 0 To xmlNodes.Count - 1
                xmlCurrentNode = xmlNodes.Item(ix)
                Try
                    ' A missing Table or Column attribute gives Nothing, and .Value then throws,
                    ' which sends the node to the "NON VALIDE" branch. Because this uses And
                    ' rather than AndAlso, both attributes are always read. A generator whose
                    ' Table or Column is empty gets no row at all.
                    If (Not (xmlCurrentNode.Attributes("Table").Value = String.Empty)) And (Not (xmlCurrentNode.Attributes("Column").Value = String.Empty)) Then
                        Try
                            oItem = Me.lvwIDs.Items.Add(xmlCurrentNode.InnerText)
                            oItem.SubItems.Add(xmlCurrentNode.Attributes("Table").Value)
                            oItem.SubItems.Add(xmlCurrentNode.Attributes("Column").Value)
                        Catch ex As Exception
                            ' If filling the row from the node fails, the row is added again with
                            ' a start value of "1".
                            oItem = Me.lvwIDs.Items.Add("1")
                            oItem.SubItems.Add(xmlCurrentNode.Attributes("Table").Value)
                            oItem.SubItems.Add(xmlCurrentNode.Attributes("Column").Value)
                        End Try
                    End If
                Catch ex As Exception
                    ' "NON VALIDE" is not numeric, so btnNext refuses to continue until the user
                    ' edits that value.
                    oItem = Me.lvwIDs.Items.Add("NON VALIDE")
                    Try
                        oItem.SubItems.Add(xmlCurrentNode.Attributes("Table").Value)
                    Catch oE2 As Exception
                    End Try
                    Try
                        ' The item text counts as sub-item 0, so a count of 2 means Table was
                        ' added. Otherwise an empty cell is inserted so that Column still lands in
                        ' the third column.
                        If (oItem.SubItems.Count = 2) Then
                            oItem.SubItems.Add(xmlCurrentNode.Attributes("Column").Value)
                        Else
                            oItem.SubItems.Add("")
                            oItem.SubItems.Add(xmlCurrentNode.Attributes("Column").Value)
                        End If
                    Catch oE2 As Exception
                    End Try
                End Try
            Next ix
        Catch oEx As Exception
            ' Le paramétrage par défaut sera laissé par défaut.
        End Try
    End Sub
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        m_typFormStatus = enmFormStatus.ButtonCancel
        ' The form is hidden rather than closed, so the caller can still read FormStatus
        ' afterwards.
        Me.Hide()
    End Sub
    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click
        Dim oOldCursor As Cursor
        Dim lIX As Integer
        Try
            'on ajuste le pointeur de souris:
            oOldCursor = Cursor.Current
            Cursor.Current = Cursors.WaitCursor
            ' This lets the wait cursor show before the validation and file work begin.
            Application.DoEvents()
            'enfin on valide bien si aucun champ n'est vide et on avertit l'utilisateur le cas échéant
            'Pour la liste des identifiants vides:
            If (Me.lvwIDs.Items.Count = 0) Then
                Throw New clsError("La liste des identifiants est vide:" & vbCrLf & _
                "le générateur d'identifiants ne peut pas être installé correctement." & vbCrLf & vbCrLf & _
                "Contactez le responsable de l'application pour résoudre le problème")
            End If
            'Et pour les valeurs de départ entre autres...
            For lIX = 0 To Me.lvwIDs.Items.Count - 1
                With Me.lvwIDs.Items(lIX)
                    ' A start value passes only if it has 1 to 15 characters, is numeric, is above
                    ' 0 and reads back identically after rounding. So "12" passes, while "012",
                    ' "1.5", "+3" and " 7" all fail because CStr(Math.Round(Val(x), 0)) gives
                    ' "12", "2", "3" and "7". The 15-character cap keeps the number within the
                    ' digits a Double holds exactly, so the comparison stays meaningful.
                    If (.Text.Length = 0) Or (.Text.Length > 15) Or (Not IsNumeric(.Text)) _
                        Or (Not (Val(.Text) > 0)) _
                        Or (Not CStr(Math.Round(Val(.Text), 0)) = .Text) Then
                        Throw New clsError("Les valeurs de départ doivent être entières positives, " & vbCrLf & _
                        "plus grandes que 0 et composées de moins de 16 chiffres.")
                    End If
                End With
            Next lIX
            'autogenerate et toutes ses sous-clés:
            If ModifyAutoGenerateFile() Then
                'indique au formulaire encapsulant que l'on souhaite valider le formulaire
                'et qu'il peut passer à la page suivante.
                m_typFormStatus = enmFormStatus.ButtonNext
                Me.Hide()
            Else
                Throw New Exception("La configuration des fichiers de génération des identifiants uniques a échoué.")
            End If
        Catch oError As clsError
            oError.ShowMsg(c_sMsgTitle)
        Catch ex As Exception
            Dim oError As New clsError(ex)
            oError.ShowMsg(c_sMsgTitle)
        Finally
            'puis on redonne la main à la souris
            Cursor.Current = oOldCursor
        End Try
    End Sub
    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        Dim sTopoTableDoc As String
        Try
            ' Exec Help program
            sTopoTableDoc = m_sSourceDir & m_sThematicName & "\Autogenerate.pdf"
            Dim pProcess As New Process()
            ' Starting a file path opens the document with the program Windows associates with
            ' .pdf. Mono on Linux hands no document to the desktop's opener, so xdg-open is started
            ' with it there (a backslash read as a separator).
            If Environment.OSVersion.Platform <> PlatformID.Unix OrElse Not File.Exists(sTopoTableDoc) Then Process.Start(sTopoTableDoc) Else Process.Start("xdg-open", """" & sTopoTableDoc.Replace("\"c, "/"c) & """")
        Catch oEx As Exception
            'on affiche l'erreur
            Dim oError As New clsError(oEx, "Le document suivant n'a pas pu être ouvert:" & vbCrLf & "'" & _
                sTopoTableDoc & "'")
            oError.ShowMsg()
        End Try

    End Sub

#End Region
    Private Sub lvwIDs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lvwIDs.Click
        If (lvwIDs.SelectedItems.Count = 1) Then
            ' Label editing changes only the first column, so only the start value is editable.
            lvwIDs.SelectedItems.Item(0).BeginEdit()
        End If
    End Sub
    Private Sub lvwIDs_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles lvwIDs.KeyUp
        If (lvwIDs.SelectedItems.Count = 1) Then
            Select Case e.KeyCode
                Case Keys.F2
                    lvwIDs.SelectedItems.Item(0).BeginEdit()
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Returns True on success. A clsError or InstallException is rethrown as an InstallException,
    ''' which btnNext reports through its general handler.
    ''' </summary>
    Public Function ModifyAutoGenerateFile() As Boolean
        Try
            'on charge le fichier de configuration
            'et on le modifie avec les propriétés via l'élément frmAutoGenerateLocalXml
            Dim xmlBrowser As New clsXmlBrowser(m_sTargetDir & m_sThematicName & "\Autogenerate.xml")
            'on assigne les valeurs des clés de base (au sens clsError)
            xmlBrowser.SetXmlDocProperty("AutoGenerate[@type='LocalXml']/Service", txtPart1.Text)
            xmlBrowser.SetXmlDocProperty("AutoGenerate[@type='LocalXml']/User", txtPart2.Text)
            'puis toutes les clés relatives aux génrateurs d'IDs:
            Dim lIX As Integer
            ' XPath positions start at 1 and list rows at 0. Generators that the Load handler
            ' skipped (Table or Column empty) have no row, so each remaining Generator receives
            ' the text of the next row. This relies on the rows keeping the order in which the
            ' Load handler read them.
            Dim lRow As Integer = 0
            Dim xmlGen As XmlNode
            For lIX = 1 To CInt(xmlBrowser.XmlDocument.SelectNodes("AutoGenerate[@type='LocalXml']/Generator").Count)
                xmlGen = xmlBrowser.XmlDocument.SelectSingleNode("AutoGenerate[@type='LocalXml']/Generator[" & lIX & "]")
                If (xmlGen.Attributes("Table") Is Nothing) OrElse (xmlGen.Attributes("Column") Is Nothing) _
                    OrElse ((Not (xmlGen.Attributes("Table").Value = String.Empty)) And (Not (xmlGen.Attributes("Column").Value = String.Empty))) Then
                    xmlBrowser.SetXmlDocProperty("AutoGenerate[@type='LocalXml']/Generator[" & lIX & "]", Me.lvwIDs.Items(lRow).Text)
                    lRow += 1
                End If
            Next lIX
            Return True
        Catch oE As clsError
            Throw New InstallException(oE.Message)
        Catch oE2 As InstallException
            Throw New InstallException("Le fichier de configuration n'a pas pu être modifié avec les valeurs saisies:" & vbCrLf & "'" & oE2.Message & "'")
        End Try
    End Function
#Region " Méthodes Private "
    ''' <summary>
    '''     Indique si la doc correspondant au formulaire d'installation existe.
    ''' </summary>
    Private Function HelpExist() As Boolean
        Try
            ' The function returns False when the file is missing or the check throws, because
            ' False is the default return value.
            If File.Exists(m_sSourceDir & m_sThematicName & "\Autogenerate.pdf") Then
                Return True
            End If
        Catch oEx As Exception
        End Try
    End Function
#End Region

End Class
