' Module-wide state for the mask code: a lazily loaded resource manager for localized strings,
' plus the ArcMap application and the selected dataset, which other code sets and reads through
' the properties.
Option Strict On
Option Explicit On 
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.geodatabase
Imports System.Resources
Imports System.drawing

Namespace ESRI.Mask
Public Module modGlobal

    ''' <summary>
    ''' Set once the resource manager is loaded; it keeps Initialize from running twice.
    ''' </summary>
    Private m_bInitialized As Boolean
    Private m_pResMan As ResourceManager
    Private m_pArcMap As Global.ESRI.ArcGIS.Framework.IApplication
    Private m_pSelectedDataset As Global.ESRI.ArcGIS.Geodatabase.IDataset

    Public ReadOnly Property ResMan() As ResourceManager
        Get
            ' The first access loads the resources, so ResMan works without any explicit setup
            ' call.
            If Not m_bInitialized Then Initialize()
            ResMan = m_pResMan
        End Get
    End Property

    Public Property ArcMap() As Global.ESRI.ArcGIS.Framework.IApplication
        Get
            ArcMap = m_pArcMap
        End Get
        Set(ByVal Value As Global.ESRI.ArcGIS.Framework.IApplication)
            m_pArcMap = Value
        End Set
    End Property

    Public Property SelectedDataset() As Global.ESRI.ArcGIS.Geodatabase.IDataset
        Get
            SelectedDataset = m_pSelectedDataset
        End Get
        Set(ByVal Value As Global.ESRI.ArcGIS.Geodatabase.IDataset)
            m_pSelectedDataset = Value
        End Set
    End Property

    Private Sub Initialize()
        If m_bInitialized Then Exit Sub
        ' Loads the resource set by its embedded name from this module's own assembly.
        m_pResMan = New ResourceManager("Welvoto.Topoforms.Engine.xmlESRIMASK", GetType(modGlobal).Assembly)
        m_bInitialized = True
    End Sub
End Module
End Namespace
