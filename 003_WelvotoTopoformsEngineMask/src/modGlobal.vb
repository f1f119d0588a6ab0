' Holds one lazily built ResourceManager for the assembly's xmlMASK string resources, read through
' ResMan.
Option Strict On
Option Explicit On 

Imports System.Resources
Imports System.Reflection

Module modGlobal
	'=============================
	'Resource manager for strings
	'=============================
	
	Private m_bInitialized As Boolean
	Private m_pResMan As ResourceManager

    Public ReadOnly Property ResMan() As ResourceManager
        Get
		' The first read builds the manager; each later read returns that same instance.
		If Not m_bInitialized Then Initialize()

		Return m_pResMan
	End Get
    End Property

    Private Sub Initialize()
        If m_bInitialized Then Exit Sub

        m_pResMan = New ResourceManager("Welvoto.Topoforms.Engine.xmlMASK", GetType(modGlobal).Assembly)

        m_bInitialized = True
    End Sub

End Module
