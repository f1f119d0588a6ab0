' Stand-in for ArcMap/ArcObjects (ESRI.ArcGIS.Catalog): a map document file opened for its page
' layout. A map document's content cannot be read here; its layout is taken to hold the title
' block the callers look for: one group with a scale text and a scale bar.
Imports ESRI.ArcGIS.Carto

Namespace ESRI.ArcGIS.Catalog

    Public Interface IGxFile
        Property Path() As String
    End Interface

    Public Interface IGxMapPageLayout
        ReadOnly Property PageLayout() As IPageLayout
    End Interface

    Public Class GxMapClass
        Implements IGxFile, IGxMapPageLayout

        Private m_path As String

        Public Property Path() As String Implements IGxFile.Path
            Get
                Return m_path
            End Get
            Set(ByVal value As String)
                m_path = value
            End Set
        End Property

        ''' <summary>Throws FileNotFoundException when the document file does not exist.</summary>
        Public ReadOnly Property PageLayout() As IPageLayout Implements IGxMapPageLayout.PageLayout
            Get
                If Not IO.File.Exists(m_path) Then Throw New IO.FileNotFoundException("Map document not found.", m_path)
                Dim titleBlock As New GroupElement(New MapSurroundFrame(New MapSurround), New MapSurroundFrame(New MapSurround))
                Return New Carto.PageLayout(titleBlock)
            End Get
        End Property
    End Class

End Namespace
