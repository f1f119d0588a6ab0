''' <summary>
''' A message box: the Win32 one (WinMsgBox) or the engine's own form (InfoMsgBox).
''' </summary>
Public Interface IInfoMsgBox
    ''' <summary>
    ''' Caption and Owner are read-write on the box itself, apart from the per-call hWnd and caption
    ''' arguments that the Show overloads take.
    ''' </summary>
    Property Caption() As String
    Property Owner() As IntPtr
    ''' <summary>
    ''' The four Show overloads differ only in whether they take a leading window handle and a
    ''' caption. Each defaults to Button1 as the default button and returns the box's DialogResult.
    ''' </summary>
    Function Show(ByVal hWnd As IntPtr, ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon, Optional ByVal defaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1) As DialogResult
    Function Show(ByVal hWnd As IntPtr, ByVal text As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon, Optional ByVal defaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1) As DialogResult
    Function Show(ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon, Optional ByVal defaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1) As DialogResult
    Function Show(ByVal text As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon, Optional ByVal defaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1) As DialogResult
End Interface
