' Builds one management-unit polygon in ArcMap from the selected tree points and records which
' trees it covers. OnClick finds the tree, UG and UG_ARBRE tables and their layers, reads the unit
' type from the current edit template, filters the selected trees by the active manager code and
' hands the cursor to CreerUgSelection. CreerUgSelection reads the buffer and next sequence number
' from the matching TYPE_UG row, draws one square per tree through CreerPart, merges the squares,
' stores the unit through CreerUg, links each tree and increments CODE_DEBUT, all within a single
' edit operation that is aborted on failure. The shared UgCreerType flag is Selection only while
' this runs.
Imports Welvoto.Topoforms.Engine.Log.LogMgr
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.ESRI.Data
Imports Welvoto.Topoforms.Engine.Data

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Location

Imports System.Drawing
Imports System.Runtime.InteropServices
Imports Welvoto.Topoforms.Engine.ESRI.Forms

Namespace ExtensionJALTERIA
''' <summary>
''' COM identifies the class by the three GUID constants and by the ProgId; changing any of them
''' means the command must be registered again before ArcMap can find it.
''' </summary>
<ComClass(UGSelectionCreer.ClassId, UGSelectionCreer.InterfaceId, UGSelectionCreer.EventsId), ProgId("Welvoto.Topoforms.ExtensionJALTERIA.UGSelectionCreer")> _
Public NotInheritable Class UGSelectionCreer
    Inherits BaseCommand
#Region "GUIDs"
    Public Const ClassId As String = "d3ccc312-b7d5-4fe3-9b79-69dcce4f33ed"
    Public Const InterfaceId As String = "da3dcff4-b578-4998-99b8-e6966a1e7e6c"
    Public Const EventsId As String = "38508ce4-c131-4700-a4ca-2f98c183e8aa"
#End Region

#Region " Variables "
    ''' <summary>
    ''' Set in OnCreate from the hook; OnClick reads the document through it, and it stays Nothing
    ''' when no hook is given.
    ''' </summary>
    Private m_application As IApplication
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM, so the command is added to the ArcMap commands
    ''' category as well as the class registry.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Shared Sub RegisterFunction(registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Shared Sub UnregisterFunction(registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(registerType As Type)
        ' The doubled braces in the format string become literal braces, so the key ends in the
        ' type GUID wrapped in braces, which is how CLSID subkeys are named.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Removes the same key from the commands category, so unregistering mirrors registration.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

    ''' <summary>
    ''' All visible text comes from the resource manager, so the caption, tooltip and category
    ''' follow the current language.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        m_category = ResMan.GetString("IDS_TLBUG_CATEGORY") ' localizable text 

        m_caption = ResMan.GetString("IDS_TLB_CREERUGSELECTION_CAPTION") ' localizable text 

        m_message = ResMan.GetString("IDS_TLB_CREERUGSELECTION_MESSAGE") ' localizable text 

        Me.m_toolTip = ResMan.GetString("IDS_TLB_CREERUGSELECTION_TOOLTYPE") ' localizable text 

        m_name = ResMan.GetString("IDS_TLB_CREERUGSELECTION_NAME")

        ' A missing or unreadable embedded bitmap is only traced; the command is still created and
        ' shows without an image.
        Try
            Me.m_bitmap = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream("Welvoto.Topoforms.UGSelectionCreer.bmp"))
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try

    End Sub

#Region "Properties"
    ''' <summary>
    ''' ArcMap polls this state often, so it only runs two cheap checks: the extension must be
    ''' enabled and an edit session must be open.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            If modGlobalJALTERIA.Extension.State <> esriExtensionState.esriESEnabled Then Return False
            If Editor.EditState <> esriEditState.esriStateEditing Then Return False
            Return True
        End Get
    End Property

#End Region

    ''' <summary>
    ''' In ArcMap the hook is the application object; DirectCast throws if some other host passes a
    ''' different type.
    ''' </summary>
    Public Overrides Sub OnCreate(hook As Object)
        If Not hook Is Nothing Then
            m_application = DirectCast(hook, IApplication)
        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim qfArbre As IQueryFilter
        Dim pMxDoc As IMxDocument
        Dim pFl As IFeatureLayer
        Dim pLayers() As IFeatureLayer
        Dim pCurArbre As ICursor
        Dim pFCArbre As IFeatureCursor
        Dim pTblDemo As Welvoto.Topoforms.Engine.ESRI.Data.ITable
        Dim pTblUGArbre As Welvoto.Topoforms.Engine.ESRI.Data.ITable
        Dim pTblUG As Welvoto.Topoforms.Engine.ESRI.Data.ITable
        Dim sCodeGestionnaire, sCodeActeur As String
        Dim sCodeTypeUG As String
        Dim iIndex As Integer
        Dim pEditTemplate As IEditTemplate
        Dim pEditor As IEditor3
        Dim pFSelection As IFeatureSelection
        Dim pNode As FormTreeNode
        Dim pFUG As IFeature
        Try
            ' Tables are fetched by logical name, and their SourceName then locates the matching
            ' layers in the map.
            pTblDemo = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("ARBRE")
            pTblUGArbre = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("UG_ARBRE")
            pTblUG = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("UG")
            pFl = Engine.ESRI.Data.modGlobal.GetLayer(pTblDemo.SourceName)
            If pFl Is Nothing Then
                Throw New AppException("La couche des arbres n'est pas présente dans le projet.")
            End If
            ' Several layers may show the UG table; the template may belong to any of them, but
            ' the new unit is always written to the first one.
            pLayers = Engine.ESRI.Data.modGlobal.GetLayers(pTblUG.SourceName)
            If pLayers Is Nothing OrElse pLayers.Length = 0 Then
                Throw New AppException("La couche des unités de gestion n'est pas présente dans le projet.")
            End If
            sCodeTypeUG = String.Empty
            pEditor = Editor
            pEditTemplate = pEditor.CurrentTemplate
            If Not pEditTemplate Is Nothing Then
                ' Only a template that targets one of the UG layers supplies a type; any other
                ' template leaves the code empty and the check below stops the command.
                For iIndex = 0 To pLayers.Length - 1
                    If pEditTemplate.Layer Is pLayers(iIndex) Then
                        sCodeTypeUG = CStr(pEditTemplate.DefaultValue("CODE_TY_UG"))

                        Exit For
                    End If
                Next
            End If
            If sCodeTypeUG = String.Empty Then
                Throw New AppException("Un modèle de création d'UG doit être sélectionné.")
            End If
            'recupérer le code du gestionnaire
            sCodeGestionnaire = modGlobalJALTERIA.Extension.Gestionnaire.GetCode()
            'recupérer le code de l'acteur
            sCodeActeur = modGlobalJALTERIA.Extension.Acteur.GetCode()
            qfArbre = New QueryFilter
            ' Column names are mapped to physical field names, and single quotes in the manager
            ' code are doubled, so a code A'B becomes 'A''B'. Trees with a null ID_ARBRE are left
            ' out because no link row could be made for them.
            qfArbre.WhereClause = pTblDemo.Column("CODE_GESTIONNAIRE").SourceColumnName & "='" & Replace(sCodeGestionnaire, "'", "''") & "' AND " & pTblDemo.Column("ID_ARBRE").SourceColumnName & " is not null"
            pMxDoc = DirectCast(m_application.Document, IMxDocument)
            ' When nothing is selected anywhere in the focus map the click does nothing and shows
            ' no message.
            If pMxDoc.FocusMap.SelectionCount > 0 Then
                'verifier si au moins 1 arbre selectionné
                pFSelection = DirectCast(pFl, IFeatureSelection)
                If pFSelection.SelectionSet.Count = 0 Then
                    Throw New AppException("La sélection doit comporter au moins un arbre.")
                End If
                ' Recycling is off, so each fetched feature is a separate object; this matters
                ' because CreerUgSelection keeps every feature in a list after the cursor has
                ' moved on.
                pFSelection.SelectionSet.Search(qfArbre, False, pCurArbre)
                pFCArbre = DirectCast(pCurArbre, IFeatureCursor)
                ' The flag is raised only around the creation and is reset here and again in
                ' Finally, so an exception cannot leave it set to Selection.
                UgCreerType = enmUgCreerType.Selection
                ' The form node tied to the first UG layer is selected before the feature is
                ' created.
                pNode = modGlobalJALTERIA.Extension.GetNodeByLayer(pLayers(0))
                modGlobalJALTERIA.Extension.SelectByNode(pNode)
                ' If no selected tree passes the filter, nothing is created and Nothing is
                ' returned, yet the map selection is still cleared below.
                pFUG = CreerUgSelection(pFCArbre, pFl, pTblDemo, pLayers(0), pTblUG, pTblUGArbre, sCodeTypeUG, sCodeGestionnaire, sCodeActeur)
                pMxDoc.FocusMap.ClearSelection()
                pMxDoc.ActiveView.Refresh()
                UgCreerType = enmUgCreerType.Autre
            End If
        Catch ex As AppException
            ex.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
        Catch ex As Exception
            Dim ex2 As New AppException(ex)
            ex2.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
        Finally
            UgCreerType = enmUgCreerType.Autre
            ' Cursors hold geodatabase resources, so they are released here and a collection is
            ' forced to finalize any other wrappers still pending.
            If pFCArbre IsNot Nothing Then
                If Marshal.IsComObject(pFCArbre) Then Marshal.ReleaseComObject(pFCArbre)
                pFCArbre = Nothing
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End If
            If pCurArbre IsNot Nothing Then
                If Marshal.IsComObject(pCurArbre) Then Marshal.ReleaseComObject(pCurArbre)
                pCurArbre = Nothing
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Runs the whole creation inside one workspace edit operation and returns the stored unit, or
    ''' Nothing when the cursor yields no tree.
    ''' </summary>
    Private Function CreerUgSelection(ByVal pFCArbre As IFeatureCursor, ByVal pFLArbre As IFeatureLayer, _
                                ByVal pTblArbre As Welvoto.Topoforms.Engine.ESRI.Data.ITable, ByVal pFLUG As IFeatureLayer, _
                                ByVal pTblUG As Welvoto.Topoforms.Engine.ESRI.Data.ITable, _
                                ByVal pTblUGArbre As Welvoto.Topoforms.Engine.ESRI.Data.ITable, _
                                ByVal sCodeTypeUG As String, _
                                ByVal sCodeGestionnaire As String, ByVal sCodeActeur As String) As IFeature
        Dim pITypeUG As Welvoto.Topoforms.Engine.ESRI.Data.ITable
        Dim iFldUG_NbPresent As Integer
        Dim iFldUG_NbCalcule As Integer
        Dim iFldUG_IDArbre As Integer
        Dim iFldUG_Nom As Integer
        Dim iFldUG_ID As Integer
        Dim lIDArbre As Long
        Dim pFArbre As IFeature
        Dim pFUG As IFeature
        Dim pPolygon As IGeometryCollection
        Dim pRing As Ring
        Dim lArbrePresent As Long
        Dim lTempo As Long
        Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
        Dim pWorkspaceEdit As IWorkspaceEdit
        Dim pRow As Welvoto.Topoforms.Engine.ESRI.Data.IRow
        Dim pRows() As Welvoto.Topoforms.Engine.Data.IRow
        Dim dBuffer As Double
        Dim lDebut As Long
        Dim sCodeTypeUG1 As String
        Dim bStartEdit As Boolean
        Dim iFldArbre_ID As Integer
        Dim lUG As Long
        Dim iArb As Integer
        Dim lCount As Integer
        Dim iFldUGArbre_ID_Arbre, iFldUGArbre_ID_UG, iFldUGArbre_Cree, iFldUGArbre_DtAttachement As Integer
        Dim iFldUG_Acteur As Integer
        Dim iFldUG_CodeTypeUG As Integer
        Dim iFldUG_CodeGest As Integer
        Dim pITableUgArbre As ESRI.ArcGIS.Geodatabase.ITable
        Dim colID_ARBRE As ArrayList
        Dim pFtrCol As ArrayList

        pITypeUG = DirectCast(modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("TYPE_UG"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
        With pITypeUG
            ' Exactly one TYPE_UG row must match the type and the manager; none or several stops
            ' the command before any edit starts.
            pRows = .Select("CODE_TY_UG='" & Replace(sCodeTypeUG, "'", "''") & "' AND CODE_GESTIONNAIRE='" & Replace(sCodeGestionnaire, "'", "''") & "'", "", -1)
            If pRows.Length = 0 Then
                Throw New AppException("Aucun type d'UG " & sCodeTypeUG & " n'est défini pour le gestionnaire " & sCodeGestionnaire)
            ElseIf pRows.Length > 1 Then
                Throw New AppException("Un seul type d'UG " & sCodeTypeUG & " doit être défini pour le gestionnaire " & sCodeGestionnaire)
            End If
            ' Types flagged with UG_ARBRE = 1 are refused here, as the message points to a
            ' separate creation function.
            If pRows(0).Item("UG_ARBRE") = 1 Then
                Throw New AppException("Les UG arbres doivent être créées avec la fonction prévue à cet effet.")
            End If
            ' BUFFER is the half-width of each square around a tree, and CODE_DEBUT is the
            ' sequence number used in the new unit name.
            dBuffer = CDbl(pRows(0).Item("BUFFER"))
            lDebut = CLng(pRows(0).Item("CODE_DEBUT"))
            sCodeTypeUG1 = CStr(pRows(0).Item("CODE_TY_UG"))
        End With
        ' The edit operation is opened on the workspace of the tree class, so the UG feature, the
        ' link rows and the TYPE_UG update are only grouped with it when they sit in that same
        ' workspace.
        pDataset = DirectCast(pFLArbre.FeatureClass, ESRI.ArcGIS.Geodatabase.IDataset)
        pWorkspaceEdit = DirectCast(pDataset.Workspace, IWorkspaceEdit)
        ' Marks whether an operation is open, so the handler aborts only what was actually
        ' started.
        bStartEdit = False

        Try
            pWorkspaceEdit.StartEditOperation()
            bStartEdit = True
            lTempo = 0
            lArbrePresent = 0
            ' FindField returns -1 for an unknown field; writing to that index later throws, and
            ' the handler then rolls the operation back.
            iFldArbre_ID = pFLArbre.FeatureClass.FindField(pTblArbre.Column("ID_ARBRE").SourceColumnName)

            iFldUG_ID = pFLUG.FeatureClass.FindField(pTblUG.Column("ID_UG").SourceColumnName)
            iFldUG_IDArbre = pFLUG.FeatureClass.FindField(pTblUG.Column("ID_ARBRE").SourceColumnName)
            iFldUG_CodeGest = pFLUG.FeatureClass.FindField(pTblUG.Column("CODE_GESTIONNAIRE").SourceColumnName)
            iFldUG_CodeTypeUG = pFLUG.FeatureClass.FindField(pTblUG.Column("CODE_TY_UG").SourceColumnName)
            iFldUG_Nom = pFLUG.FeatureClass.FindField(pTblUG.Column("NOM").SourceColumnName)
            iFldUG_Acteur = pFLUG.FeatureClass.FindField(pTblUG.Column("ID_ACTEUR").SourceColumnName)
            iFldUG_NbPresent = pFLUG.FeatureClass.FindField(pTblUG.Column("NB_ARBRE_PRESENT").SourceColumnName)
            iFldUG_NbCalcule = pFLUG.FeatureClass.FindField(pTblUG.Column("NB_CALCULE").SourceColumnName)

            'lien ID_UG et ID_ARBRE

            pITableUgArbre = pTblUGArbre.ESRITable

            iFldUGArbre_ID_UG = pITableUgArbre.FindField(pTblUGArbre.Column("ID_UG").SourceColumnName)
            iFldUGArbre_ID_Arbre = pITableUgArbre.FindField(pTblUGArbre.Column("ID_ARBRE").SourceColumnName)
            iFldUGArbre_DtAttachement = pITableUgArbre.FindField(pTblUGArbre.Column("DT_DEBUT_ATTACHEMENT").SourceColumnName)
            iFldUGArbre_Cree = pITableUgArbre.FindField(pTblUGArbre.Column("CREE").SourceColumnName)
            lCount = 0

            ' Starts as an empty polygon that gets one ring per tree before it is simplified.
            pPolygon = New PolygonClass()
            colID_ARBRE = New ArrayList
            pFtrCol = New ArrayList

            ' The tree ID and the feature itself are both kept: IDs feed the link rows, and the
            ' features are passed to CreerParamDendro.
            pFArbre = pFCArbre.NextFeature
            Do Until pFArbre Is Nothing
                colID_ARBRE.Add(pFArbre.Value(iFldArbre_ID))
                pFtrCol.Add(pFArbre)

                pRing = CreerPart(pFArbre, dBuffer)
                ' Each tree adds its own ring. Overlapping squares are merged once all rings are in.
                pPolygon.AddGeometry(pRing)
                pFArbre = pFCArbre.NextFeature
                lCount = lCount + 1
            Loop

            ' A tree ID is stored on the unit only when it covers exactly one tree; otherwise the
            ' value stays 0 and CreerUg does not write it.
            lIDArbre = 0
            If lCount = 1 Then
                lIDArbre = CType(colID_ARBRE(0), Long)
            End If

            ' With no trees the empty operation is aborted, so neither the unit nor the CODE_DEBUT
            ' increment is saved.
            If lCount > 0 Then
                ' Overlapping squares are merged into a single valid outline before the unit is stored.
                Dim pTopo As ITopologicalOperator2 = DirectCast(pPolygon, ITopologicalOperator2)
                ' Marking the shape as not known simple makes Simplify really run, which merges
                ' overlapping rings. Trees at x 0 and x 1 with buffer 2 give squares from -2 to 2
                ' and from -1 to 3, which merge into one 5 by 4 ring.
                pTopo.IsKnownSimple_2 = False
                pTopo.Simplify()
                pFUG = CreerUg(pFLUG.FeatureClass, iFldUG_CodeGest, iFldUG_Acteur, iFldUG_CodeTypeUG, iFldUG_Nom, iFldUG_IDArbre, iFldUG_NbPresent, iFldUG_NbCalcule, DirectCast(pPolygon, IGeometry), _
                               sCodeGestionnaire, sCodeActeur, sCodeTypeUG, lDebut, lIDArbre, lCount)

                'Créer les paramètres dendroscopiques «par défaut»
                CreerParamDendro(pFLUG.FeatureClass, pTblUG, pFUG, Nothing, pFtrCol, pTblArbre, pFLArbre.FeatureClass)
                ' Stored a second time so the values set by CreerParamDendro are saved; ID_UG is
                ' read only after this store.
                pFUG.Store()

                lUG = CType(pFUG.Value(iFldUG_ID), Long)

                'créer les liens dans UG_ARBRE
                For iArb = 0 To colID_ARBRE.Count - 1
                    lIDArbre = CType(colID_ARBRE(iArb), Long)
                    CreerLienUgArbre(pITableUgArbre, iFldUGArbre_ID_UG, iFldUGArbre_ID_Arbre, iFldUGArbre_DtAttachement, iFldUGArbre_Cree, lUG, lIDArbre)
                Next

                'incrémenter CODE_DEBUT dans TY_UG

                pRow = pRows(0)
                With pRow.ESRIRow
                    ' Raising the stored number by one gives the next unit of this type the next
                    ' name: with CODE_DEBUT 7 this unit ends in _0007 and the row now holds 8.
                    .Value(.Fields.FindField(pITypeUG.Column("CODE_DEBUT").SourceColumnName)) = lDebut + 1
                    .Store()
                End With
                ' Commits the unit, its links and the counter as one undoable edit step.
                pWorkspaceEdit.StopEditOperation()
                bStartEdit = False
                Return pFUG
            Else
                pWorkspaceEdit.AbortEditOperation()
                bStartEdit = False
                Return Nothing

            End If
        Catch ex As Exception
            ' The exception is passed on to OnClick, which shows it once the operation has been
            ' aborted.
            If bStartEdit = True Then pWorkspaceEdit.AbortEditOperation()
            Throw ex
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns a square ring of side 2 × dBuffer centred on the tree point; a point at (100, 200)
    ''' with buffer 5 gives corners 95,195 and 105,205. The shape must be a point, or DirectCast
    ''' throws.
    ''' </summary>
    Public Function CreerPart(ByVal pFArbre As IFeature, ByVal dBuffer As Double) As Ring
        Dim pEnv As IEnvelope
        Dim pPoint As IPoint
        Dim pRing As ISegmentCollection
        Dim pPart As ISegmentCollection
        pPoint = DirectCast(pFArbre.Shape, IPoint)
        pEnv = New EnvelopeClass
        pEnv.PutCoords(pPoint.X - dBuffer, pPoint.Y - dBuffer, pPoint.X + dBuffer, pPoint.Y + dBuffer)

        pRing = New RingClass
        pRing.SetRectangle(pEnv)
        pPart = New RingClass
        ' The rectangle's segments are copied into a fresh ring, and that ring is the one
        ' returned.
        pPart.AddSegmentCollection(pRing)
        Return DirectCast(pPart, Ring)
    End Function
    ''' <summary>
    ''' Creates the unit feature, fills in its geometry and attributes from the given field indexes,
    ''' and stores it once before returning it.
    ''' </summary>
    Private Function CreerUg(ByVal pFCUG As IFeatureClass, ByVal iFldUG_CodeGest As Integer, ByVal iFldUG_Acteur As Integer, _
                             ByVal iFldUG_CodeTypeUG As Integer, ByVal iFldUG_Nom As Integer, _
                             ByVal iFldUG_IDArbre As Integer, ByVal iFldUG_NbPresent As Integer, _
                             ByVal iFldUG_NbCalcule As Integer, ByVal pGeometry As IGeometry, ByVal codeGestionnaire As String, _
                             ByVal codeActeur As String, ByVal sCodeTypeUG As String, ByVal lNext As Long, _
                             ByVal idArbre As Long, ByVal iArbrePresent As Long) As IFeature
        Dim pFeatureUG As IFeature
        Try
            pFeatureUG = pFCUG.CreateFeature
            Try
                pFeatureUG.Shape = pGeometry
                pFeatureUG.Value(iFldUG_CodeGest) = codeGestionnaire
                pFeatureUG.Value(iFldUG_Acteur) = codeActeur
                pFeatureUG.Value(iFldUG_CodeTypeUG) = sCodeTypeUG
                ' Manager G1, type T2 and number 7 give UG_G1_T2_0007; the format pads to four
                ' digits, but numbers of five or more digits are kept whole.
                pFeatureUG.Value(iFldUG_Nom) = "UG_" & codeGestionnaire & "_" & sCodeTypeUG & "_" & Format(lNext, "0000")

                ' The tree ID field is written only for a unit that covers a single tree, which
                ' matches how the caller sets idArbre.
                If iArbrePresent = 1 Then
                    pFeatureUG.Value(iFldUG_IDArbre) = idArbre
                End If

                ' The present count and the calculated count both start out as the number of trees
                ' used to build the unit.
                pFeatureUG.Value(iFldUG_NbPresent) = iArbrePresent
                pFeatureUG.Value(iFldUG_NbCalcule) = iArbrePresent

            Catch ex As Exception
                Throw ex
            End Try
            ' This first store writes the new feature; the caller stores it again after adding the
            ' dendroscopic parameters.
            pFeatureUG.Store()
            Return pFeatureUG
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
End Namespace
