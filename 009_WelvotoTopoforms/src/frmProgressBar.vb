' Shows a progress dialog for a long task, with a Cancel button whose flag the caller polls
' through Canceled. When given a calling form, it is borderless, centred over that form and made
' owned by it through the Win32 parent handle, so it stays above that form. The cursor becomes an
' arrow while over Cancel and goes back when the mouse leaves.
Option Strict On
Option Explicit On
Public Class frmProgressBar
	Private Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
	Private Declare Function SetWindowLongPtr Lib "user32" Alias "SetWindowLongPtrA" (ByVal hwnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As IntPtr) As IntPtr
	''' <summary>
	''' Index of the owner window handle for SetWindowLong.
	''' </summary>
	Private Const GWL_HWNDPARENT As Integer = (-8)
	Public Declare Function SetFocus Lib "user32" (ByVal Hwnd As IntPtr) As IntPtr
	Private m_bCanceled As Boolean = False
	Private m_pCallingForm As System.Windows.Forms.Form
	Private m_pCursor As System.Windows.Forms.Cursor
	Private m_bMouseOnButton As Boolean = False
	Public Sub New()
		MyBase.New()
		InitializeComponent()
		' Without a calling form there is no owner or centring; Load's owner call then fails and
		' is ignored.
		Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
	End Sub
	Public Sub New(ByVal pCallingForm As System.Windows.Forms.Form)
		MyBase.New()
		InitializeComponent()
		Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
		m_pCallingForm = pCallingForm
		SetLocation()
	End Sub
	Public Property Title() As String
		Get
			Return lblTitle.Text
		End Get
		Set(ByVal Value As String)
			lblTitle.Text = Value
		End Set
	End Property
	Public Property Maximum() As Integer
		Get
			Return prbProgress.Maximum
		End Get
		Set(ByVal Value As Integer)
			prbProgress.Maximum = Value
		End Set
	End Property
	Public ReadOnly Property Canceled() As Boolean
		Get
			Return m_bCanceled
		End Get
	End Property
	Public ReadOnly Property MouseOnButton() As Boolean
		Get
			Return m_bMouseOnButton
		End Get
	End Property
	Private Sub frmProgressBar_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Try
			' A 64-bit process has 8-byte handles and needs the pointer-sized call; otherwise
			' handles fit in Int32.
			Select Case IntPtr.Size
				Case 8
					SetWindowLongPtr(Me.Handle, GWL_HWNDPARENT, m_pCallingForm.Handle)
				Case Else
					SetWindowLong(Me.Handle.ToInt32, GWL_HWNDPARENT, m_pCallingForm.Handle.ToInt32)
			End Select
		Catch ex As Exception

		End Try
	End Sub
	Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
		' Nothing resets the flag, so a dialog stays cancelled once clicked.
		m_bCanceled = True
	End Sub
	Private Sub btnCancel_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.MouseEnter
		m_bMouseOnButton = True
		' The cursor in use, often a wait cursor during the task, is saved and restored on leave.
		m_pCursor = System.Windows.Forms.Cursor.Current
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
	End Sub
	Private Sub btnCancel_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.MouseLeave
		System.Windows.Forms.Cursor.Current = m_pCursor
		m_bMouseOnButton = False
	End Sub
	Public Sub Increment(ByVal iValue As Integer)
		' ProgressBar.Increment clamps the value to Maximum.
		prbProgress.Increment(iValue)
	End Sub
	Public Sub Reset()
		prbProgress.Value = 0
	End Sub
	Private Sub SetLocation()
		Me.StartPosition = Windows.Forms.FormStartPosition.Manual
		Dim pPoint As Point
		' Centres over the calling form: X 100, width 800 and a 300-wide dialog give 100 + 250 =
		' 350. CInt rounds halves to even, so 150.5 becomes 150.
		pPoint.X = CInt(m_pCallingForm.Location.X + ((m_pCallingForm.Width - Me.Width) / 2))
		pPoint.Y = CInt(m_pCallingForm.Location.Y + ((m_pCallingForm.Height - Me.Height) / 2))
		Me.Location = pPoint
	End Sub
End Class
