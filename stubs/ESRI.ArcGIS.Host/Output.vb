' Stand-in for ArcMap/ArcObjects (ESRI.ArcGIS.Output): the JPEG export. No renderer is rebuilt
' here: the file written is a blank page of the requested size and resolution, so the callers'
' files exist and have the right dimensions.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Output

    Public Interface IExport
        Property ExportFileName() As String
        ''' <summary>Dots per inch of the image.</summary>
        Property Resolution() As Double
        ''' <summary>Image size in pixels (right, bottom).</summary>
        Property PixelBounds() As tagRECT
        Function StartExporting() As Integer
        Sub FinishExporting()
        Sub Cleanup()
    End Interface

    Public Class ExportJPEG
        Implements IExport

        Private m_fileName As String
        Private m_resolution As Double = 96
        Private m_bounds As tagRECT

        Public Property ExportFileName() As String Implements IExport.ExportFileName
            Get
                Return m_fileName
            End Get
            Set(ByVal value As String)
                m_fileName = value
            End Set
        End Property

        Public Property Resolution() As Double Implements IExport.Resolution
            Get
                Return m_resolution
            End Get
            Set(ByVal value As Double)
                m_resolution = value
            End Set
        End Property

        Public Property PixelBounds() As tagRECT Implements IExport.PixelBounds
            Get
                Return m_bounds
            End Get
            Set(ByVal value As tagRECT)
                m_bounds = value
            End Set
        End Property

        Public Function StartExporting() As Integer Implements IExport.StartExporting
            Return 0
        End Function

        ''' <summary>Writes the page, white, as a JPEG file.</summary>
        Public Sub FinishExporting() Implements IExport.FinishExporting
            Using image As New Bitmap(Math.Max(m_bounds.right - m_bounds.left, 1), Math.Max(m_bounds.bottom - m_bounds.top, 1))
                image.SetResolution(CSng(m_resolution), CSng(m_resolution))
                Using g As Graphics = Graphics.FromImage(image)
                    g.Clear(Color.White)
                End Using
                Using file As New IO.FileStream(m_fileName, IO.FileMode.Create)   ' a managed path (MONO_IOMAP maps "\")
                    image.Save(file, ImageFormat.Jpeg)
                End Using
            End Using
            WriteDensity()
        End Sub

        ''' <summary>Puts the resolution in the file's JFIF header (the encoder here leaves it at
        ''' 1:1 without unit).</summary>
        Private Sub WriteDensity()
            Using file As New IO.FileStream(m_fileName, IO.FileMode.Open, IO.FileAccess.ReadWrite)
                Dim header(17) As Byte
                If file.Read(header, 0, 18) < 18 OrElse Global.System.Text.Encoding.ASCII.GetString(header, 6, 4) <> "JFIF" Then Return
                Dim dpi As Integer = CInt(Math.Round(m_resolution))
                header(13) = 1
                header(14) = CByte(dpi >> 8) : header(15) = CByte(dpi And 255)
                header(16) = header(14) : header(17) = header(15)
                file.Position = 0
                file.Write(header, 0, 18)
            End Using
        End Sub

        Public Sub Cleanup() Implements IExport.Cleanup
        End Sub
    End Class

    Public Class ExportJPEGClass
        Inherits ExportJPEG
    End Class

End Namespace
