Imports System.Resources

''' <summary>
''' Holds the shared resource manager for the engine's messages.
''' </summary>
Public Module modGlobal
    Private m_pResMan As ResourceManager

    Public ReadOnly Property ResMan() As ResourceManager
        Get
            If m_pResMan Is Nothing Then
                m_pResMan = New ResourceManager("Welvoto.Topoforms.Engine.xmlENGINE", GetType(modGlobal).Assembly)
            End If
            Return m_pResMan
        End Get
    End Property
End Module

''' <summary>
''' Product variants, read from the registry value VRT by App.GetTopoFormsType.
''' </summary>
Public Enum TopoForms_Type
    I8 = 8
End Enum

''' <summary>
''' Gravity of an error raised through AppException.
''' </summary>
Public Enum ErrorLevel
    ECRITICAL = 1
End Enum
