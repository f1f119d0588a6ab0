' Shows messages through the Win32 MessageBoxW dialog behind the same IInfoMsgBox interface as
' InfoMsgBox. Every Show overload ends in the one taking a handle, text and caption. The overloads
' without a handle use m_owner, and those without a caption use m_caption. GetMsgType sums the
' modality, button set, icon and default-button flags into one uType value, and GetReturnValue
' turns the ID code that MessageBox returns into a DialogResult. Modality is read on each call, so
' it must be set before Show to take effect.
Option Strict Off
Option Explicit On 

Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Class WinMsgBox
    Implements IInfoMsgBox

    ''' <summary>
    ''' Declare Unicode marshals strings as UTF-16 and binds to MessageBoxW.
    ''' </summary>
    Declare Unicode Function MessageBox Lib "user32.DLL" (ByVal hWnd As IntPtr, ByVal lpText As String, ByVal lpCaption As String, ByVal uType As Integer) As Integer

    ' Constantes de type d'icone
    Enum mbTypeIcon
        ''' <summary>
        ''' Several names share one Win32 value: 16 stands for hand, error and stop, 48 for
        ''' exclamation and warning, and 64 for asterisk and information. GetMsgType adds these
        ''' numbers as literals rather than through this enum.
        ''' </summary>
        MB_ICONHAND = 16
        MB_ICONQUESTION = 32
        MB_ICONEXCLAMATION = 48
        MB_ICONASTERISK = 64
        MB_USERICON = 128
        MB_ICONWARNING = 48
        MB_ICONERROR = 16
        MB_ICONINFORMATION = 64
        MB_ICONSTOP = 16
    End Enum

    ' Enumération des constantes
    Enum mbTypeButton
        ''' <summary>
        ''' With no explicit values the members number 0 to 6 in declaration order, matching the
        ''' Win32 button codes. GetMsgType adds the same numbers as literals for the six Windows
        ''' Forms button sets, while 6, cancel/try/continue, is never produced there.
        ''' </summary>
        MB_OK               ' OK
        MB_OKCANCEL         ' OK - Annuler
        MB_ABORTRETRYIGNORE ' Terminer - Réessayer - Ignorer
        MB_YESNOCANCEL      ' Oui - Non - Annuler
        MB_YESNO            ' Oui - Non
        MB_RETRYCANCEL      ' Réessayer - Annuler
        MB_CANCELTRYCONTINUE
    End Enum

    ' Enumération des constantes pour le bouton par defaut
    Enum mbTypeDefaultButton
        ''' <summary>
        ''' These values lie in bits of their own, apart from the button codes (0 to 6) and the
        ''' icons (16 to 64), so adding the flags in GetMsgType gives the same result as a bitwise
        ''' Or.
        ''' </summary>
        MB_DEFBUTTON1 = 0
        MB_DEFBUTTON2 = 256
        MB_DEFBUTTON3 = 512
        MB_DEFBUTTON4 = 768
    End Enum

    '' Enumération des constantes pour la modalité
    Enum mbTypeModality
        ''' <summary>
        ''' The starting value of uType in GetMsgType. MB_HELP adds a Help button instead of setting
        ''' a modality.
        ''' </summary>
        MB_APPLMODAL = 0
        MB_SYSTEMMODAL = 4096
        MB_TASKMODAL = 8192
        MB_HELP = 16384
    End Enum

    '' Enumération pour les valeur de retour
    Enum mbResult
        ''' <summary>
        ''' The Win32 ID codes MessageBox returns; GetReturnValue maps close, help, try-again and
        ''' continue to DialogResult.None.
        ''' </summary>
        IDOK = 1
        IDCANCEL = 2
        IDABORT = 3
        IDRETRY = 4
        IDIGNORE = 5
        IDYES = 6
        IDNO = 7
        IDCLOSE = 8
        IDHELP = 9
        IDTRYAGAIN = 10
        IDCONTINUE = 11
    End Enum

    Dim m_caption As String
    ''' <summary>
    ''' Used by the overloads without a handle; a zero handle gives MessageBox no owner window.
    ''' </summary>
    Dim m_owner As IntPtr = IntPtr.Zero
    Dim m_modality As mbTypeModality = mbTypeModality.MB_APPLMODAL

    Public Property Caption() As String Implements IInfoMsgBox.Caption
        Get
            Caption = m_caption
        End Get
        Set(ByVal Value As String)
            m_caption = Value
        End Set
    End Property

    Public Property Owner() As IntPtr Implements IInfoMsgBox.Owner
        Get
            Owner = m_owner
        End Get
        Set(ByVal Value As IntPtr)
            m_owner = Value
        End Set
    End Property

    Public Function Show(ByVal hWnd As IntPtr, ByVal text As String, ByVal caption As String, ByVal buttons As System.Windows.Forms.MessageBoxButtons, ByVal icon As System.Windows.Forms.MessageBoxIcon, Optional ByVal defaultButton As System.Windows.Forms.MessageBoxDefaultButton = System.Windows.Forms.MessageBoxDefaultButton.Button1) As System.Windows.Forms.DialogResult Implements IInfoMsgBox.Show
        ' A zero return from MessageBox, which it gives on failure, is not an enum member, so
        ' GetReturnValue maps it to DialogResult.None.
        Return GetReturnValue(MessageBox(hWnd, text, caption, GetMsgType(buttons, icon, defaultButton)))
    End Function

    Public Function Show(ByVal hWnd As IntPtr, ByVal text As String, ByVal buttons As System.Windows.Forms.MessageBoxButtons, ByVal icon As System.Windows.Forms.MessageBoxIcon, Optional ByVal defaultButton As System.Windows.Forms.MessageBoxDefaultButton = System.Windows.Forms.MessageBoxDefaultButton.Button1) As System.Windows.Forms.DialogResult Implements IInfoMsgBox.Show
        Return Show(hWnd, text, m_caption, buttons, icon, defaultButton)
    End Function

    Public Function Show(ByVal text As String, ByVal caption As String, ByVal buttons As System.Windows.Forms.MessageBoxButtons, ByVal icon As System.Windows.Forms.MessageBoxIcon, Optional ByVal defaultButton As System.Windows.Forms.MessageBoxDefaultButton = System.Windows.Forms.MessageBoxDefaultButton.Button1) As System.Windows.Forms.DialogResult Implements IInfoMsgBox.Show
        Return Show(m_owner, text, caption, buttons, icon, defaultButton)
    End Function

    Public Function Show(ByVal text As String, ByVal buttons As System.Windows.Forms.MessageBoxButtons, ByVal icon As System.Windows.Forms.MessageBoxIcon, Optional ByVal defaultButton As System.Windows.Forms.MessageBoxDefaultButton = System.Windows.Forms.MessageBoxDefaultButton.Button1) As System.Windows.Forms.DialogResult Implements IInfoMsgBox.Show
        Return Show(m_owner, text, m_caption, buttons, icon, defaultButton)
    End Function

    Public Property Modality() As mbTypeModality
        Get
            Modality = m_modality
        End Get
        Set(ByVal Value As mbTypeModality)
            m_modality = Value
        End Set
    End Property

    Private Function GetReturnValue(ByVal result As mbResult) As System.Windows.Forms.DialogResult
        Select Case result
            Case mbResult.IDABORT : Return System.Windows.Forms.DialogResult.Abort
            Case mbResult.IDCANCEL : Return System.Windows.Forms.DialogResult.Cancel
            Case mbResult.IDIGNORE : Return System.Windows.Forms.DialogResult.Ignore
            Case mbResult.IDNO : Return System.Windows.Forms.DialogResult.No
            Case mbResult.IDOK : Return System.Windows.Forms.DialogResult.OK
            Case mbResult.IDRETRY : Return System.Windows.Forms.DialogResult.Retry
            Case mbResult.IDYES : Return System.Windows.Forms.DialogResult.Yes
            Case Else : Return System.Windows.Forms.DialogResult.None
        End Select
    End Function

    Private Function GetMsgType(ByVal buttons As System.Windows.Forms.MessageBoxButtons, ByVal icon As System.Windows.Forms.MessageBoxIcon, ByVal defaultButton As System.Windows.Forms.MessageBoxDefaultButton) As Integer
        Dim retval As Integer

        ' Example: YesNo, Question and Button2 under the default application modality give 0 + 4 +
        ' 32 + 256 = 292. With MB_SYSTEMMODAL the same call gives 4388.
        retval = m_modality


        ' Ajoute "Boutons supplémentaires" à l'enveloppe
        Select Case buttons
            Case System.Windows.Forms.MessageBoxButtons.AbortRetryIgnore
                retval = retval + 2
            Case System.Windows.Forms.MessageBoxButtons.OK
                retval = retval + 0
            Case System.Windows.Forms.MessageBoxButtons.OKCancel
                retval = retval + 1
            Case System.Windows.Forms.MessageBoxButtons.RetryCancel
                retval = retval + 5
            Case System.Windows.Forms.MessageBoxButtons.YesNo
                retval = retval + 4
            Case System.Windows.Forms.MessageBoxButtons.YesNoCancel
                retval = retval + 3
        End Select

        ' Ajoute "icônes supplémentaires" à l'enveloppe
        Select Case icon
            ' Information, Error and Warning share their values with Asterisk, Hand/Stop and
            ' Exclamation, so each of these cases also covers its alias.
            Case System.Windows.Forms.MessageBoxIcon.Information
                retval = retval + 64
            Case System.Windows.Forms.MessageBoxIcon.Information
                retval = retval + 64
            Case System.Windows.Forms.MessageBoxIcon.Error
                retval = retval + 16
            Case System.Windows.Forms.MessageBoxIcon.Error
                retval = retval + 16
            Case System.Windows.Forms.MessageBoxIcon.Error
                retval = retval + 16
            Case System.Windows.Forms.MessageBoxIcon.Warning
                retval = retval + 48
            Case System.Windows.Forms.MessageBoxIcon.Warning
                retval = retval + 48
            Case System.Windows.Forms.MessageBoxIcon.None
                retval = retval + 0
            Case System.Windows.Forms.MessageBoxIcon.Question
                retval = retval + 32
        End Select

        ' Ajoute "Boutons par défaut supplémentaires" à l'enveloppe (anciennement paramètre bDefaultButton)
        Select Case defaultButton
            ' Any other default-button value adds nothing and so acts as Button1.
            Case System.Windows.Forms.MessageBoxDefaultButton.Button1
                retval = retval + 0
            Case System.Windows.Forms.MessageBoxDefaultButton.Button2
                retval = retval + 256
            Case System.Windows.Forms.MessageBoxDefaultButton.Button3
                retval = retval + 512
        End Select

        Return retval
    End Function

End Class
