' Declares what a form wrapper offers beyond IContainer: showing an array of rows, exposing the
' table it manages and its parent form, modal and visibility control, and loading, resizing and
' looking up its child controls.
Option Strict Off
Option Explicit On

Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Control
Public Interface IFormClass
	Inherits IContainer
	
	Sub Show(ByVal pRows() As Welvoto.Topoforms.Engine.Data.IRow)
	ReadOnly Property FormType() As String
	Property OpenModal() As Boolean
	Property WasOpenOnCreate() As Boolean
	Property FormName() As String
	Property CancelEvents() As Boolean
	Property ParentFormClass() As System.Windows.Forms.Form
	ReadOnly Property ManagedTable() As Welvoto.Topoforms.Engine.Data.ITable
	Sub Activate()
    Sub Close()
    Sub Hide()
	
	Sub LoadControls()
	Sub ResizeFormClass(ByVal windowState As System.Windows.Forms.FormWindowState)
	
	''' <summary>
	''' Each lookup takes the control to search from, so callers choose the subtree; a match comes
	''' back as a single Control.
	''' </summary>
	Function GetControlByName(ByVal formParent As System.Windows.Forms.Control, ByVal controlName As String) As System.Windows.Forms.Control
	Function GetControlByBehaviour(ByVal formParent As System.Windows.Forms.Control, ByVal eBehaviour As Welvoto.Topoforms.Engine.Control.Button.BehaviourType) As System.Windows.Forms.Control
	Function GetControlByType(ByVal formParent As System.Windows.Forms.Control, ByVal controlType As Type) As System.Windows.Forms.Control
	
End Interface
