' Shows messages in a reusable Windows Forms dialog, standing in for the standard message box,
' with French button labels and embedded icons. Every Show overload ends in the one taking text
' and caption; the hWnd overloads first set m_parentHandle and restore it afterwards. That
' overload sets the button slots and default focus with ShowButtons, loads the icon with ShowIcon,
' and sizes the form with AutoSizeDialog. It then resets m_buttonClicked and shows the form
' modally. The click handlers record slot 1 to 3, and GetDialogResult turns that slot and the
' button set into a DialogResult.
Option Strict Off
Option Explicit On 

Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Class InfoMsgBox
    Implements IInfoMsgBox

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private m_caption As String

    ''' <summary>
    ''' Besides storing the caption, the setter copies it to the form's Text, so it also becomes the
    ''' title bar text.
    ''' </summary>
    Public Property Caption() As String Implements IInfoMsgBox.Caption
        Get
            Caption = m_caption
        End Get
        Set(ByVal Value As String)
            m_caption = Value
            Me.Text = Value
        End Set
    End Property

    Private m_owner As IntPtr = IntPtr.Zero

    Public Property Owner() As IntPtr Implements IInfoMsgBox.Owner
        Get
            Owner = m_owner
        End Get
        Set(ByVal Value As IntPtr)
            m_owner = Value
        End Set
    End Property

    Public Function Show(ByVal hWnd As IntPtr, ByVal text As String, ByVal caption As String, ByVal buttons As System.Windows.Forms.MessageBoxButtons, ByVal icon As System.Windows.Forms.MessageBoxIcon, Optional ByVal defaultButton As System.Windows.Forms.MessageBoxDefaultButton = System.Windows.Forms.MessageBoxDefaultButton.Button1) As System.Windows.Forms.DialogResult Implements IInfoMsgBox.Show
        ' The previous handle is saved and put back in Finally, so the handle only serves this
        ' call even if ShowDialog throws, and a nested call cannot leave its own handle behind.
        Dim previousHandle As IntPtr = m_parentHandle
        m_parentHandle = hWnd
        Try
            Return Show(text, caption, buttons, icon, defaultButton)
        Finally
            m_parentHandle = previousHandle
        End Try
    End Function

    ''' <summary>
    ''' Same as the overload above, but the caption comes from the stored m_caption through the
    ''' four-argument Show.
    ''' </summary>
    Public Function Show(ByVal hWnd As IntPtr, ByVal text As String, ByVal buttons As System.Windows.Forms.MessageBoxButtons, ByVal icon As System.Windows.Forms.MessageBoxIcon, Optional ByVal defaultButton As System.Windows.Forms.MessageBoxDefaultButton = System.Windows.Forms.MessageBoxDefaultButton.Button1) As System.Windows.Forms.DialogResult Implements IInfoMsgBox.Show
        Dim previousHandle As IntPtr = m_parentHandle
        m_parentHandle = hWnd
        Try
            Return Show(text, buttons, icon, defaultButton)
        Finally
            m_parentHandle = previousHandle
        End Try
    End Function

    Public Function Show(ByVal text As String, ByVal caption As String, ByVal buttons As System.Windows.Forms.MessageBoxButtons, ByVal icon As System.Windows.Forms.MessageBoxIcon, Optional ByVal defaultButton As System.Windows.Forms.MessageBoxDefaultButton = System.Windows.Forms.MessageBoxDefaultButton.Button1) As System.Windows.Forms.DialogResult Implements IInfoMsgBox.Show

        ' The button slots are filled before AutoSizeDialog because the layout reads the button
        ' sizes, and the label text is set before it because its height is measured from that
        ' text.
        ShowButtons(buttons, defaultButton)
        ShowIcon(icon)
        lblText.Text = text
        AutoSizeDialog()
        Me.Caption = caption
        ' Réinitialise la valeur de retour
        m_buttonClicked = 0
        ' Gestion de la modalité
        If IntPtr.Zero.Equals(m_parentHandle) Then
            ' With no handle given, MyBase reaches the Form's own Owner form, because this class's
            ' IntPtr Owner property hides it.
            Me.ShowDialog(MyBase.Owner)
        Else
            ' A raw window handle is not a Form, so it is wrapped in an IWin32Window that
            ' ShowDialog accepts as owner.
            Me.ShowDialog(New OwnerWindow(m_parentHandle))
        End If

        ' ShowDialog blocks until the form closes, so m_buttonClicked now holds the slot that was
        ' clicked, or 0 if the box was closed some other way.
        Return GetDialogResult(buttons)

    End Function

    ''' <summary>
    ''' Uses the stored m_caption, which is Nothing until the Caption property is set.
    ''' </summary>
    Public Function Show(ByVal text As String, ByVal buttons As System.Windows.Forms.MessageBoxButtons, ByVal icon As System.Windows.Forms.MessageBoxIcon, Optional ByVal defaultButton As System.Windows.Forms.MessageBoxDefaultButton = System.Windows.Forms.MessageBoxDefaultButton.Button1) As System.Windows.Forms.DialogResult Implements IInfoMsgBox.Show
        Return Show(text, m_caption, buttons, icon, defaultButton)
    End Function

    Const c_minWidth As Long = 248
    Private m_minWidth As Long = c_minWidth

    Public Property MinWidth() As Long
        Get
            MinWidth = m_minWidth
        End Get
        Set(ByVal value As Long)
            ' Values below 248 are raised to 248, so the minimum can only be made wider than the
            ' default.
            If value < c_minWidth Then value = c_minWidth
            m_minWidth = value
        End Set
    End Property

    Const c_maxWidth As Long = 648
    Private m_maxWidth As Long = c_maxWidth

    Public Property MaxWidth() As Long
        Get
            MaxWidth = m_maxWidth
        End Get
        Set(ByVal value As Long)
            ' Values above 648 are lowered to 648; a smaller value is kept and narrows the label
            ' in AutoSizeDialog, where a text preferring 900 px gets 648 by default.
            If value > c_maxWidth Then value = c_maxWidth
            m_maxWidth = value
        End Set
    End Property

    ''' <summary>
    ''' Slot of the button that closed the dialog: 0 after the reset in Show, then 1, 2 or 3 from
    ''' the click handlers, read by GetDialogResult.
    ''' </summary>
    Private m_buttonClicked As Byte

    ''' <summary>
    ''' The slot number is recorded in the handler and read by GetDialogResult once ShowDialog has
    ''' returned.
    ''' </summary>
    Private Sub btnButton1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnButton1.Click
        Me.Close()
        m_buttonClicked = 1
    End Sub

    Private Sub btnButton2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnButton2.Click
        Me.Close()
        m_buttonClicked = 2
    End Sub

    Private Sub btnButton3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnButton3.Click
        Me.Close()
        m_buttonClicked = 3
    End Sub

    ''' <summary>
    ''' The label takes the text's preferred width, at most MaxWidth, and the height its wrapped
    ''' lines need in its font (at least the icon's). The box fits around the label and the three
    ''' button places, and the buttons are placed, centred at its foot, for each message: the one
    ''' box serves every message, and Mono moves no hidden button by its anchor, so a button shown
    ''' again would keep a stale place.
    ''' </summary>
    Private Sub AutoSizeDialog()
        ' Redimensionne automatiquement le message suivant son contenu
        Dim textWidth As Integer = Math.Min(lblText.PreferredWidth, m_maxWidth)
        ' The zero height in the proposed size leaves the height open, so the measurement gives
        ' the height of the text wrapped at textWidth; taking the icon height as a floor keeps
        ' one-line messages as tall as the icon.
        Dim textHeight As Integer = Math.Max(TextRenderer.MeasureText(lblText.Text, lblText.Font, New Size(textWidth, 0), TextFormatFlags.WordBreak).Height, pctIcon.Height)

        ' Fixe les dimensions de la boîte de message, puis des objets
        Me.ClientSize = New Size(Math.Max(lblText.Left + textWidth + 16, 3 * btnButton2.Width + 26), lblText.Top + textHeight + btnButton2.Height + 16)
        ' The label is widened to fill the client width minus its left offset and a 16 px margin,
        ' so when the button row sets the width the text gets that extra room. For example, with a
        ' label at Left 50, textWidth 300 and 75 px buttons, the width is Max(366, 251) = 366;
        ' Button2 goes to (366 - 75) \ 2 = 145, Button1 to 145 - 75 - 4 = 66, and Button3 to 220 +
        ' 4 = 224.
        lblText.Size = New Size(Me.ClientSize.Width - lblText.Left - 16, textHeight)
        btnButton2.Location = New Point((Me.ClientSize.Width - btnButton2.Width) \ 2, Me.ClientSize.Height - btnButton2.Height - 8)
        btnButton1.Location = New Point(btnButton2.Left - btnButton1.Width - 4, btnButton2.Top)
        btnButton3.Location = New Point(btnButton2.Right + 4, btnButton2.Top)
    End Sub

    '*******************************************************************************
    ' Nom ................ : ShowIcon
    '
    ' But ................ : Déterminer quelle icone afficher, si nécessaire
    '
    ' Paramètres en entrée : inputIcon : valeur passée par l'utilisateur
    '*******************************************************************************
    Private Sub ShowIcon(ByVal inputIcon As System.Windows.Forms.MessageBoxIcon)
        ' The old image is kept so it can be disposed once a new bitmap has replaced it on the
        ' reused form.
        Dim previousImage As System.Drawing.Image = pctIcon.Image
        Select Case inputIcon
            Case System.Windows.Forms.MessageBoxIcon.Information, System.Windows.Forms.MessageBoxIcon.Information
                ' Each icon is read from a stream embedded in this assembly under the given
                ' manifest name and converted to a Bitmap.
                pctIcon.Image = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream( _
                    "Welvoto.Topoforms.Engine.Information.ico"))
                pctIcon.Visible = True
            Case System.Windows.Forms.MessageBoxIcon.Error, System.Windows.Forms.MessageBoxIcon.Error, _
                    System.Windows.Forms.MessageBoxIcon.Error
                pctIcon.Image = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream( _
                    "Welvoto.Topoforms.Engine.Error.ico"))
                pctIcon.Visible = True
            Case System.Windows.Forms.MessageBoxIcon.Warning, System.Windows.Forms.MessageBoxIcon.Warning
                pctIcon.Image = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream( _
                    "Welvoto.Topoforms.Engine.Exclamation.ico"))
                pctIcon.Visible = True
            Case System.Windows.Forms.MessageBoxIcon.None
                ' For None the old image stays in place, only hidden, and the check below leaves
                ' it undisposed because it is still the current image.
                pctIcon.Visible = False
            Case System.Windows.Forms.MessageBoxIcon.Question
                pctIcon.Image = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream( _
                    "Welvoto.Topoforms.Engine.Question.ico"))
                pctIcon.Visible = True
        End Select
        ' The old image is disposed only when a different one has replaced it, so a hidden image
        ' that is still assigned is never disposed while in use.
        If Not previousImage Is Nothing AndAlso Not previousImage Is pctIcon.Image Then
            previousImage.Dispose()
        End If
    End Sub

    '*******************************************************************************
    ' Nom ................ : ShowButtons
    '
    ' But ................ : Afficher les boutons du message
    '
    ' Paramètres en entrée : inputButtons : valeur passée par l'utilisateur
    '*******************************************************************************
    Private Sub ShowButtons(ByVal inputButtons As System.Windows.Forms.MessageBoxButtons, ByVal defaultButton As System.Windows.Forms.MessageBoxDefaultButton)
        ' Three fixed slots hold the buttons: three-button sets use all of them, two-button sets
        ' use slots 1 and 3 with the middle hidden, and OK uses only the middle slot. Only the
        ' labels of visible buttons are set.
        Select Case inputButtons
            Case System.Windows.Forms.MessageBoxButtons.AbortRetryIgnore
                btnButton1.Text = "Terminer"
                btnButton2.Text = "Réessayer"
                btnButton3.Text = "Ignorer"
                btnButton1.Visible = True
                btnButton2.Visible = True
                btnButton3.Visible = True
            Case System.Windows.Forms.MessageBoxButtons.OK
                btnButton2.Text = "OK"
                btnButton1.Visible = False
                btnButton2.Visible = True
                btnButton3.Visible = False
            Case System.Windows.Forms.MessageBoxButtons.OKCancel
                btnButton1.Text = "OK"
                btnButton3.Text = "Annuler"
                btnButton1.Visible = True
                btnButton2.Visible = False
                btnButton3.Visible = True
            Case System.Windows.Forms.MessageBoxButtons.RetryCancel
                btnButton1.Text = "Réessayer"
                btnButton3.Text = "Annuler"
                btnButton1.Visible = True
                btnButton2.Visible = False
                btnButton3.Visible = True
            Case System.Windows.Forms.MessageBoxButtons.YesNo
                btnButton1.Text = "Oui"
                btnButton3.Text = "Non"
                btnButton1.Visible = True
                btnButton2.Visible = False
                btnButton3.Visible = True
            Case System.Windows.Forms.MessageBoxButtons.YesNoCancel
                btnButton1.Text = "Oui"
                btnButton2.Text = "Non"
                btnButton3.Text = "Annuler"
                btnButton1.Visible = True
                btnButton2.Visible = True
                btnButton3.Visible = True
        End Select

        ' The default button is the focused control. Button1 means slot 1, except for OK, whose
        ' only button sits in slot 2.
        If defaultButton = System.Windows.Forms.MessageBoxDefaultButton.Button1 Then
            If inputButtons = System.Windows.Forms.MessageBoxButtons.OK Then
                Me.ActiveControl = btnButton2
            Else
                Me.ActiveControl = btnButton1
            End If
        End If

        ' Button2 means the second visible button: slot 3 for the two-button sets, where slot 2 is
        ' hidden, and slot 2 otherwise, so YesNo with Button2 focuses Non while AbortRetryIgnore
        ' focuses Réessayer. OK falls to Case Else and keeps its single slot 2.
        If defaultButton = System.Windows.Forms.MessageBoxDefaultButton.Button2 Then
            Select Case inputButtons
                Case System.Windows.Forms.MessageBoxButtons.OKCancel, System.Windows.Forms.MessageBoxButtons.RetryCancel, _
                        System.Windows.Forms.MessageBoxButtons.YesNo
                    Me.ActiveControl = btnButton3
                Case Else
                    Me.ActiveControl = btnButton2
            End Select
        End If

        ' Button3 means slot 3, except for OK. For a two-button set this focuses the second button
        ' as well. Any other value leaves ActiveControl unchanged.
        If defaultButton = System.Windows.Forms.MessageBoxDefaultButton.Button3 Then
            If inputButtons = System.Windows.Forms.MessageBoxButtons.OK Then
                Me.ActiveControl = btnButton2
            Else
                Me.ActiveControl = btnButton3
            End If
        End If
    End Sub

    '*******************************************************************************
    ' Nom ................ : GetDialogResult
    '
    ' But ................ : Déterminer quel bouton a été cliqué, et retourner la 
    '                        valeur idoine
    '
    ' Paramètres en entrée : inputButtons : valeur passée par l'utilisateur
    '*******************************************************************************
    Private Function GetDialogResult(ByVal inputButtons As System.Windows.Forms.MessageBoxButtons) As System.Windows.Forms.DialogResult
        ' Slot 0 (closed without a button) maps to the set's negative answer: Cancel where there
        ' is one, Abort for AbortRetryIgnore, No for YesNo, OK for OK. Slot 2 is hidden in the
        ' two-button sets and maps there to the same negative answer. A button set not listed ends
        ' the function without a Return, so it yields DialogResult.None.
        Select Case inputButtons
            Case System.Windows.Forms.MessageBoxButtons.AbortRetryIgnore
                Select Case m_buttonClicked
                    Case 0
                        Return System.Windows.Forms.DialogResult.Abort
                    Case 1
                        Return System.Windows.Forms.DialogResult.Abort ' Terminer
                    Case 2
                        Return System.Windows.Forms.DialogResult.Retry ' Réessayer
                    Case 3
                        Return System.Windows.Forms.DialogResult.Ignore ' Ignorer
                End Select
            Case System.Windows.Forms.MessageBoxButtons.OK
                Select Case m_buttonClicked
                    Case 0
                        Return System.Windows.Forms.DialogResult.OK
                    Case 1
                        Return System.Windows.Forms.DialogResult.OK
                    Case 2
                        Return System.Windows.Forms.DialogResult.OK
                    Case 3
                        Return System.Windows.Forms.DialogResult.OK
                End Select
            Case System.Windows.Forms.MessageBoxButtons.OKCancel
                Select Case m_buttonClicked
                    Case 0
                        Return System.Windows.Forms.DialogResult.Cancel
                    Case 1
                        Return System.Windows.Forms.DialogResult.OK
                    Case 2
                        Return System.Windows.Forms.DialogResult.Cancel
                    Case 3
                        Return System.Windows.Forms.DialogResult.Cancel
                End Select
            Case System.Windows.Forms.MessageBoxButtons.RetryCancel
                Select Case m_buttonClicked
                    Case 0
                        Return System.Windows.Forms.DialogResult.Cancel
                    Case 1
                        Return System.Windows.Forms.DialogResult.Retry
                    Case 2
                        Return System.Windows.Forms.DialogResult.Cancel
                    Case 3
                        Return System.Windows.Forms.DialogResult.Cancel
                End Select
            Case System.Windows.Forms.MessageBoxButtons.YesNo
                Select Case m_buttonClicked
                    Case 0
                        Return System.Windows.Forms.DialogResult.No
                    Case 1
                        Return System.Windows.Forms.DialogResult.Yes
                    Case 2
                        Return System.Windows.Forms.DialogResult.No
                    Case 3
                        Return System.Windows.Forms.DialogResult.No
                End Select
            Case System.Windows.Forms.MessageBoxButtons.YesNoCancel
                Select Case m_buttonClicked
                    Case 0
                        Return System.Windows.Forms.DialogResult.Cancel
                    Case 1
                        Return System.Windows.Forms.DialogResult.Yes
                    Case 2
                        Return System.Windows.Forms.DialogResult.No
                    Case 3
                        Return System.Windows.Forms.DialogResult.Cancel
                End Select
        End Select
    End Function

    ' Window handle given to the hWnd overloads, used as the dialog owner while it is shown.
    Private m_parentHandle As IntPtr = IntPtr.Zero

    ''' <summary>
    ''' Wraps a window handle so that ShowDialog can take a native window, not just a Form, as its
    ''' owner.
    ''' </summary>
    Private Class OwnerWindow
        Implements IWin32Window

        Private ReadOnly m_handle As IntPtr

        Public Sub New(ByVal handle As IntPtr)
            m_handle = handle
        End Sub

        Public ReadOnly Property Handle() As IntPtr Implements IWin32Window.Handle
            Get
                Return m_handle
            End Get
        End Property
    End Class

End Class
