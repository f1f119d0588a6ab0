' Searches a tree of controls, depth first, for the first Button whose Behaviour is Add and for
' the first ListView. It also keeps two pieces of module-wide state: the last button clicked, and
' a ResourceManager. The ResourceManager is created the first time ResMan is read, so callers need
' no setup step before using it.
Imports System.Resources
Imports Welvoto.Topoforms.Engine.Control.ListView

Namespace Control
    Public Module modGlobal

        Private m_bInitialized As Boolean
        Private m_pResMan As ResourceManager
        Private m_pLastButtonClicked As Button = Nothing

        ''' <summary>
        ''' Searches each child and then that child's whole subtree before moving to the next
        ''' sibling, and returns the first match or Nothing. A Button that is not an Add button
        ''' still has its own children searched.
        ''' </summary>
        Public Function GetControlAdd(ByVal controlParent As System.Windows.Forms.Control) As Button
            For Each pControl As System.Windows.Forms.Control In controlParent.Controls
                If TypeOf pControl Is Button Then
                    If DirectCast(pControl, Button).Behaviour = Button.BehaviourType.Add Then
                        Return DirectCast(pControl, Button)
                    End If
                End If
                ' The recursive result comes back typed as Control, and the function's return
                ' converts it back to Button.
                Dim pCadd As System.Windows.Forms.Control = GetControlAdd(pControl)
                If pCadd IsNot Nothing Then
                    Return pCadd
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Uses the same depth-first order as GetControlAdd, but any ListView matches. A ListView
        ''' is returned as soon as it is found, so its children are never searched.
        ''' </summary>
        Public Function GetControlList(ByVal controlParent As System.Windows.Forms.Control) As ListView.ListView
            For Each pControl As System.Windows.Forms.Control In controlParent.Controls
                If TypeOf pControl Is ListView.ListView Then
                    Return DirectCast(pControl, ListView.ListView)
                End If
                Dim pCadd As System.Windows.Forms.Control = GetControlList(pControl)
                If pCadd IsNot Nothing Then
                    Return pCadd
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The flag makes every call after the first one do nothing, so only one ResourceManager is
        ''' ever created.
        ''' </summary>
        Private Sub Initialize()
            If m_bInitialized Then Exit Sub

            m_pResMan = New ResourceManager("Welvoto.Topoforms.Engine.xmlCONTROL", GetType(modGlobal).Assembly)

            m_bInitialized = True
        End Sub

        Property LastButtonClicked() As Button
            Set(ByVal Value As Button)
                m_pLastButtonClicked = Value
            End Set
            Get
                Return m_pLastButtonClicked
            End Get
        End Property

        ''' <summary>
        ''' The manager is created lazily here, so the value returned is never the unset field.
        ''' </summary>
        ReadOnly Property ResMan() As ResourceManager
            Get
                If m_bInitialized = False Then
                    Call Initialize()
                End If
                Return m_pResMan
            End Get
        End Property

    End Module
End Namespace
