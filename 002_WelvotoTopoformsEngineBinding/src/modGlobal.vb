' Holds process-wide state: a resource manager for the xmlBINDING resources, created on first
' access and used for error texts, and a settable ManagedTable slot.
Option Explicit On
Option Strict On
Imports System.Resources

Public Module modGlobal
#Region "Resource Manager"
    Private m_pResMan As ResourceManager
    Private m_bInitialized As Boolean

    Public ReadOnly Property ResMan() As ResourceManager
        Get
            ' ResMan builds the ResourceManager lazily on its first read, using this module's
            ' assembly.
            If Not m_bInitialized Then Call Initialize()
            ResMan = m_pResMan
        End Get
    End Property

    Private Sub Initialize()
        If m_bInitialized Then Exit Sub
        m_pResMan = New ResourceManager("Welvoto.Topoforms.Engine.xmlBINDING", GetType(modGlobal).Assembly)
        m_bInitialized = True
    End Sub
#End Region

    ' Tabella di controllo dei trigger
    Private m_pManagedTable As Data.ITable = Nothing
    Public Property ManagedTable() As Data.ITable
        Get
            ManagedTable = m_pManagedTable
        End Get
        Set(ByVal Value As Data.ITable)
            m_pManagedTable = Value
        End Set
    End Property
End Module
