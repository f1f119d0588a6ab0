' A tree node that ties a list of forms to a dataset and a feature class and supplies the form to
' open for that node. The constructor takes its text from the layer name or from the last
' dot-separated part of a standalone table's name. Form returns the single form when there is only
' one. When there are several, it skips the finder, map selection, navigator and selection kinds
' and returns the first remaining form. The dataset and feature class are kept only to be handed
' back through their properties.
Imports System.ComponentModel
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports Welvoto.Topoforms.Engine.Control.TreeView
Imports Welvoto.Topoforms.Engine.Mask

Public Class FormTreeNode
    Inherits TreeNode

    Private m_pForms As ArrayList ' IFormClass
    Private m_pDataset As IDataset
    Private m_pFeatureClass As IFeatureClass

    Public Sub New(ByVal forms As ArrayList, ByVal dataset As IDataset, ByVal featureClass As IFeatureClass)
        Call MyBase.New()

        m_pForms = forms
        m_pDataset = dataset
        m_pFeatureClass = featureClass
        ' A dataset that is neither a feature layer nor a standalone table leaves Text at its
        ' default.
        If TypeOf (m_pDataset) Is IFeatureLayer Then
            Dim pFeatureLayer As IFeatureLayer = m_pDataset
            Me.Text = pFeatureLayer.Name
        ElseIf TypeOf (m_pDataset) Is IStandaloneTable Then
            Dim pStandaloneTable As IStandaloneTable = m_pDataset
            Dim aNoms() As String
            Dim strNom As String = pStandaloneTable.Name()

            ' A name such as OWNER.INTERV gives INTERV, while a name with no dot is used whole.
            aNoms = strNom.Split("."c)
            If aNoms.Length > 1 Then
                Me.Text = aNoms(aNoms.Length - 1)
            Else
                Me.Text = pStandaloneTable.Name
            End If


        End If
    End Sub

    ''' <summary>
    ''' Retourne la fclas
    ''' </summary>
    Public ReadOnly Property featureClass() As IFeatureClass
        Get
            Return m_pFeatureClass
        End Get

    End Property
    ''' <summary>
    ''' Retourne le dataset
    ''' </summary>
    Public ReadOnly Property Dataset() As IDataset
        Get
            Return m_pDataset
        End Get

    End Property


    Public ReadOnly Property Form() As IFormClass

        Get
            ' A missing or empty list yields no form.
            If m_pForms Is Nothing OrElse m_pForms.Count = 0 Then
                Return Nothing
            End If

            ' A lone form is returned even if it is one of the kinds skipped below.
            If m_pForms.Count = 1 Then
                Return m_pForms.Item(0)
            Else
                ' On ignore certaines formes particulières de la liste
                For I As Integer = 0 To m_pForms.Count - 1
                    If TypeOf (m_pForms(I)) Is Engine.ESRI.Mask.FinderFormClass Then
                        Continue For
                    End If
                    If TypeOf (m_pForms(I)) Is Engine.ESRI.Mask.MapSelectionFormClass Then
                        Continue For
                    End If
                    If TypeOf (m_pForms(I)) Is Engine.ESRI.Mask.NavigatorFormClass Then
                        Continue For
                    End If
                    If TypeOf (m_pForms(I)) Is Engine.ESRI.Mask.SelectionFormClass Then
                        Continue For
                    End If
                    Return m_pForms.Item(I)
                Next
            End If
            ' Reached when every form in the list is of a skipped kind.
            Return Nothing
        End Get

    End Property
    ''' <summary>
    ''' Lets lists and combo boxes that call ToString display the node's name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.Text
    End Function

   
End Class
