Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.esriSystem
Imports Welvoto.Topoforms.Engine.ESRI.Data
Imports Welvoto.Topoforms.Engine.Data




Namespace ExtensionJALTERIA
<ComClass(InterventionPlanifier.ClassId, InterventionPlanifier.InterfaceId, InterventionPlanifier.EventsId), _
ProgId("Welvoto.Topoforms.ExtensionJALTERIA.InterventionPlanifier")> _
Public NotInheritable Class InterventionPlanifier
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs identify the registered command. Changing them makes saved toolbars lose the
    ''' command.
    ''' </summary>
    Public Const ClassId As String = "d8c0db99-4dca-4c99-beed-e73838c834c7"
    Public Const InterfaceId As String = "8067fb58-9b4e-4f78-b2a2-734534376149"
    Public Const EventsId As String = "adc891d8-8484-4d63-a553-65123817022f"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces give literal braces, e.g.
        ' HKEY_CLASSES_ROOT\CLSID\{d8c0db99-4dca-4c99-beed-e73838c834c7}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    Private m_application As IApplication
    'class constructor
    Public Sub New()
        MyBase.New()

        m_category = modGlobalJALTERIA.ResMan.GetString("IDS_TLBINT_CATEGORY")  'localizable text
        m_caption = modGlobalJALTERIA.ResMan.GetString("IDS_TLB_PLANIFIERINT_CAPTION")  'localizable text 
        m_message = modGlobalJALTERIA.ResMan.GetString("IDS_TLB_PLANIFIERINT_MESSAGE") 'localizable text
        m_toolTip = modGlobalJALTERIA.ResMan.GetString("IDS_TLB_PLANIFIERINT_TOOLTYPE") 'localizable text 
        m_name = modGlobalJALTERIA.ResMan.GetString("IDS_TLB_PLANIFIERINT_NAME") 'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")

        Try
            ' The resource name must match the embedded bitmap. On failure the error is only
            ' traced and the command has no icon.
            m_bitmap = New System.Drawing.Bitmap(Me.GetType().Assembly().GetManifestResourceStream("Welvoto.Topoforms.InterventionPlanifier.bmp"))
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' The command is available only when the extension is enabled, an intervention
            ' category is chosen and an edit session is active. OnClick relies on all three.
            Return modGlobalJALTERIA.Extension.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled And modGlobalJALTERIA.Extension.Intervention.GetCount > 0 And Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing
        End Get
    End Property

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' If no hook is given, m_application stays Nothing and OnClick fails when reading the
            ' document. That error is shown as a message.
            m_application = hook
        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor
        Dim pFCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pUGList As System.Collections.Generic.List(Of ESRI.ArcGIS.Geodatabase.IFeature)

        pCursor = Nothing
        pFCursor = Nothing
        Try
            Dim pFeatLayerUG As ESRI.ArcGIS.Carto.IFeatureLayer

            Dim pFeatClassUG As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Dim lstFeatureLayerUG As ESRI.ArcGIS.Carto.IFeatureLayer()

            Dim iFldUG_ID As Integer
            Dim iFldStatut As Integer
            Dim iFldCodeGest As Integer
            Dim sCodeGestionnaire As String
            Dim sCodeActeur As String

            Dim pTableUG As Engine.ESRI.Data.ITable
            Dim pTableUGI As Engine.ESRI.Data.ITable
            Dim pTableIntervention As Engine.ESRI.Data.ITable

            Dim sCodeIntervention As String
            Dim sNomIntervention As String

            Dim pRowInter As ESRI.ArcGIS.Geodatabase.IRow
            Dim lstTableWindow As ITableWindow3
            Dim lstTableWindows As ESRI.ArcGIS.esriSystem.ISet
            Dim pTableWin As ITableWindow

            Dim sCatInter As String
            Dim pIMxDocument As ESRI.ArcGIS.ArcMapUI.IMxDocument
            Dim pSet As ESRI.ArcGIS.esriSystem.IEnumIDs
            Dim pSelUniqueID As Integer
            Dim pFSel As ESRI.ArcGIS.Carto.IFeatureSelection
            Dim pFeat As ESRI.ArcGIS.Geodatabase.IFeature
            Dim pQueryf As ESRI.ArcGIS.Geodatabase.IQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter

            sCodeIntervention = modGlobalJALTERIA.Extension.Intervention.GetCode()

            pTableIntervention = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("INTERVENTION")


            pTableUGI = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("UG_INTERVENTION")
            pTableUG = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("UG")


            lstFeatureLayerUG = GetLayers(pTableUG.SourceName)
            If lstFeatureLayerUG Is Nothing OrElse lstFeatureLayerUG.Length = 0 Then Throw New Engine.API.AppException("La couche des UG n'est pas présente dans le projet.")
            ' Field indexes come from the first layer's feature class and are applied to features
            ' from every layer, so all UG layers must share that schema.
            pFeatClassUG = lstFeatureLayerUG(0).FeatureClass

            iFldUG_ID = pFeatClassUG.FindField(pTableUG.Column("ID_UG").SourceColumnName)
            iFldStatut = pFeatClassUG.FindField(pTableUG.Column("STATUT").SourceColumnName)
            iFldCodeGest = pFeatClassUG.FindField(pTableUG.Column("CODE_GESTIONNAIRE").SourceColumnName)


            sCodeGestionnaire = modGlobalJALTERIA.Extension.Gestionnaire.GetCode
            sCodeActeur = modGlobalJALTERIA.Extension.Acteur.GetCode()

            pIMxDocument = CType(m_application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
            ' This counts selections on all layers of the focus map. A selection only on other
            ' layers passes here and is rejected after the loop.
            If pIMxDocument.FocusMap.SelectionCount <= 0 Then Throw New Engine.API.AppException("Aucune UG n'est sélectionnée.")
            pUGList = New System.Collections.Generic.List(Of ESRI.ArcGIS.Geodatabase.IFeature)
            Dim lstCles As New System.Collections.Generic.List(Of String)
            Dim sCle As String

            ' Every UG layer is scanned. A feature selected in two layers over the same
            ' feature class is kept once.
            For i As Integer = 0 To lstFeatureLayerUG.Length - 1
                pFSel = CType(lstFeatureLayerUG(i), ESRI.ArcGIS.Carto.IFeatureSelection)
                If pFSel.SelectionSet.Count > 0 Then
                    ' The cursor is non-recycling because the features are kept in pUGList after
                    ' the cursor moves on. A recycling cursor would reuse one feature object for
                    ' every row.
                    pFSel.SelectionSet.Search(pQueryf, False, pCursor)
                    pFCursor = CType(pCursor, ESRI.ArcGIS.Geodatabase.IFeatureCursor)
                    pFeat = pFCursor.NextFeature

                    While Not pFeat Is Nothing
                        ' Only units whose STATUT is 300 and whose manager code matches the
                        ' current manager are kept. The check below calls these active.
                        sCle = CType(pFeat.Class, ESRI.ArcGIS.Geodatabase.IDataset).Name & ":" & pFeat.OID
                        If pFeat.Value(iFldStatut) = 300 And pFeat.Value(iFldCodeGest) = sCodeGestionnaire And Not lstCles.Contains(sCle) Then
                            pUGList.Add(pFeat)
                            lstCles.Add(sCle)
                        End If
                        pFeat = pFCursor.NextFeature
                    End While
                    If Marshal.IsComObject(pFCursor) Then Marshal.ReleaseComObject(pFCursor)
                    pFCursor = Nothing
                    pCursor = Nothing
                End If
            Next

            ' The selection may exist yet hold no active unit of the current manager.
            If pUGList.Count = 0 Then Throw New Engine.API.AppException("La sélection doit comporter au moins une UG active.")


            sNomIntervention = modGlobalJALTERIA.Extension.Intervention.GetText()

            ' bStart True makes this call open and close its own edit operation.
            pRowInter = CreerIntervention(True, pUGList, pFeatClassUG, pTableUG, pTableIntervention, pTableUGI, sNomIntervention, sCodeGestionnaire, sCodeActeur, sCodeIntervention)

            lstTableWindows = Nothing
            ' The instance serves only to list every open table window, so each one can be
            ' refreshed to show the new rows.
            lstTableWindow = New TableWindowClass

            If lstTableWindow IsNot Nothing Then
                lstTableWindow.FindOpenTableWindows(lstTableWindows)
                If lstTableWindows IsNot Nothing Then
                    lstTableWindows.Reset()

                    pTableWin = lstTableWindows.Next
                    While Not pTableWin Is Nothing
                        pTableWin.Refresh()
                        pTableWin = lstTableWindows.Next()
                    End While


                End If
            End If
            pIMxDocument.ActiveView.Refresh()
        Catch ex As Engine.API.AppException
            ex.ShowMsg(modGlobalJALTERIA.ResMan.GetString("IDS_MSG_TITLE"))
        Catch ex As Exception
            ' Unexpected errors are wrapped so they reach the user through the same message box.
            Dim AppEx As New Engine.API.AppException(ex)
            AppEx.ShowMsg(modGlobalJALTERIA.ResMan.GetString("IDS_MSG_TITLE"))
        Finally
            ' Releasing the cursor frees the geodatabase cursor now instead of at garbage
            ' collection. Only a cursor left open by an error is still referenced here.
            If pFCursor IsNot Nothing Then
                If Marshal.IsComObject(pFCursor) Then Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
                GC.Collect()
                GC.WaitForPendingFinalizers()

            End If
            If Not pCursor Is Nothing Then
                If Marshal.IsComObject(pCursor) Then Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
                GC.Collect()
                GC.WaitForPendingFinalizers()

            End If
        End Try
    End Sub

    ''' <summary>
    ''' Valide si un arbre mort (influencé) est attaché à l'UG sur le réseau
    ''' </summary>
    ''' <param name="pUGList">Les UG à valider</param>
    ''' <param name="iFldUG_ID">Champs ID_UG du Layer des UG</param>
    Private Function ArbreMortInUG(ByVal pUGList As System.Collections.Generic.List(Of ESRI.ArcGIS.Geodatabase.IFeature), ByVal iFldUG_ID As Integer) As Boolean
        Dim iFldAttachement As Integer
        Dim iFldUGA As Integer
        Dim iFldUGAID As Integer
        Dim pTblUGArbre As Welvoto.Topoforms.Engine.ESRI.Data.ITable
        Dim pTblArbre As Welvoto.Topoforms.Engine.ESRI.Data.ITable
        Dim pTbl As ESRI.ArcGIS.Geodatabase.ITable

        Dim pFeat As ESRI.ArcGIS.Geodatabase.IFeature

        pTblArbre = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("ARBRE")
        pTblUGArbre = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("UG_ARBRE")

        pTbl = pTblUGArbre.ESRITable
        iFldUGA = pTbl.FindField(pTblUGArbre.Column("ID_UG").SourceColumnName)
        iFldUGAID = pTbl.FindField(pTblUGArbre.Column("ID_ARBRE").SourceColumnName)

        iFldAttachement = pTbl.FindField(pTblUGArbre.Column("DT_FIN_ATTACHEMENT").SourceColumnName)

        Try
            Dim lstUGId As New System.Collections.Generic.List(Of String)
            Dim pUGArbre As Welvoto.Topoforms.Engine.Data.IRow
            Dim pUGArbreA As Welvoto.Topoforms.Engine.ESRI.Data.IRow

            Dim pResults As Welvoto.Topoforms.Engine.Data.IRow()

            For Each pFeat In pUGList
                lstUGId.Add(pFeat.Value(iFldUG_ID))
            Next

            ' IDs are joined without quotes, so ID_UG is assumed numeric. An empty list produces
            ' "IN ()".
            pResults = pTblUGArbre.Select(pTblUGArbre.Column("ID_UG").SourceColumnName & " IN (" & _
                String.Join(",", lstUGId.ToArray) & ")", "", -1)

            If pResults Is Nothing OrElse pResults.Length = 0 Then Return False


            ' The function returns True as soon as one linked row's parent through
            ' REL_ARBRE_UGARBRE has ACTUEL = 0, and False when there is none.
            For Each pUGArbreA In pResults
                ' C'est un arbre influencé

                pUGArbre = pUGArbreA.GetParentRow("REL_ARBRE_UGARBRE")

                If pUGArbre IsNot Nothing Then
                    If Not TypeOf pUGArbre.Item("ACTUEL") Is DBNull AndAlso pUGArbre.Item("ACTUEL") = 0 Then
                        Return True
                    End If
                End If

            Next


            Return False
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#Region "Création intervention"

    '+++++ Création de l'intervention +++++++++++++++++++++++++++++++
    ''' <summary>
    ''' Crée une intervention et la retourne
    ''' </summary>
    ''' <param name="bStart">Va indiquer si on doit commencer une opération d'édition ou non</param>
    ''' <param name="sNomIntervention">Le nom de l'intervention</param>
    ''' <param name="sCategorieIntervention">Code catégorie de l'intervention</param>
    ''' <param name="pUGList">La liste des UG sélectionnées</param>
    ''' <param name="pFeatClassUG">La FeatureClass des UG</param>
    ''' <param name="pTblUG">La table UG</param>
    ''' <param name="pTblIntervention">La table Intervention</param>
    ''' <param name="pTblUGIntervention">La table UG-Intervention</param>
    ''' <param name="sCodeGestionnaire">Code du gestionnaire</param>
    ''' <returns>La ligne d'intervention créée</returns>
    ''' <remarks>Cette fonction peut être appelée de façon récursive si l'utilisateur coche la création d'une intervention de Dessouchage</remarks>
    Private Function CreerIntervention(ByVal bStart As Boolean, ByVal pUGList As System.Collections.Generic.List(Of ESRI.ArcGIS.Geodatabase.IFeature), ByVal pFeatClassUG As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal pTblUG As Engine.ESRI.Data.ITable, ByVal pTblIntervention As Engine.ESRI.Data.ITable, ByVal pTblUGIntervention As Engine.ESRI.Data.ITable, ByVal sNomIntervention As String, ByVal sCodeGestionnaire As String, ByVal sCodeActeur As String, ByVal sCategorieIntervention As String) As ESRI.ArcGIS.Geodatabase.IRow
        Dim pDs As ESRI.ArcGIS.Geodatabase.IDataset
        Dim pWorkspaceEdit As ESRI.ArcGIS.Geodatabase.IWorkspaceEdit
        Dim bEditStart As Boolean
        Dim iFldCodeGest As Integer
        Dim iFldIDIntervention As Integer
        Dim iFldNomIntervention As Integer
        Dim iFldCodeActeur As Integer
        Dim iFldCategorieIntervention As Integer
        Dim iFldAnneeDebut As Integer
        Dim iFldAnneeFin As Integer
        Dim iFldIDInterventionA As Integer
        Dim iFldUGA As Integer
        Dim iFldUGAID As Integer
        Dim iFldCreez As Integer
        Dim iFldCreezA As Integer
        Dim pRowIntervention As ESRI.ArcGIS.Geodatabase.IRow
        Dim iFldTypeIntervention As Integer

        pDs = pFeatClassUG

        pWorkspaceEdit = pDs.Workspace
        bEditStart = False

        Try


            ' Only a call with bStart True opens an edit operation. The stump-removal call runs
            ' after the caller's operation is committed and opens its own, so cancelling it
            ' discards only the stump-removal intervention.
            If bStart Then
                pWorkspaceEdit.StartEditOperation()

                bEditStart = True

            End If

            Dim lTypeIntervention As Long

            Dim pTblIQ As ESRI.ArcGIS.Geodatabase.ITable
            Dim pTblUIQ As ESRI.ArcGIS.Geodatabase.ITable
            Dim pRowI As ESRI.ArcGIS.Geodatabase.IRow
            Dim pRow As Engine.Data.IRow
            Dim pRowUGI As ESRI.ArcGIS.Geodatabase.IRow
            Dim lID As Long
            Dim pForm As Engine.Mask.FormClass

            Dim pResult As Engine.Data.IRow()
            Dim pTblParam As Engine.ESRI.Data.ITable
            Dim pTypeI As String

            Dim lstRowIntervention As System.Collections.Generic.List(Of ESRI.ArcGIS.Geodatabase.IRow)
            Dim oRow As Engine.Data.IRow()

            lID = 0
            lTypeIntervention = 0

            iFldUGA = pFeatClassUG.FindField(pTblUG.Column("ID_UG").SourceColumnName)

            pTblIQ = pTblIntervention.ESRITable

            iFldIDIntervention = pTblIQ.FindField(pTblIntervention.Column("ID_INTERVENTION").SourceColumnName)
            iFldNomIntervention = pTblIQ.FindField(pTblIntervention.Column("NOM").SourceColumnName)
            iFldCodeActeur = pTblIQ.FindField(pTblIntervention.Column("ID_ACTEUR").SourceColumnName)
            iFldCategorieIntervention = pTblIQ.FindField(pTblIntervention.Column("CATEGORIE").SourceColumnName)
            iFldTypeIntervention = pTblIQ.FindField(pTblIntervention.Column("TY_INTERVENTION").SourceColumnName)

            iFldCodeGest = pTblIQ.FindField(pTblIntervention.Column("CODE_GESTIONNAIRE").SourceColumnName)
            iFldCreez = pTblIQ.FindField(pTblIntervention.Column("CREE").SourceColumnName)

            iFldAnneeDebut = pTblIQ.FindField(pTblIntervention.Column("ANNEE_DEBUT").SourceColumnName)
            iFldAnneeFin = pTblIQ.FindField(pTblIntervention.Column("ANNEE_FIN").SourceColumnName)

            pTblUIQ = pTblUGIntervention.ESRITable

            iFldUGAID = pTblUIQ.FindField(pTblUGIntervention.Column("ID_UG").SourceColumnName)
            iFldIDInterventionA = pTblUIQ.FindField(pTblUGIntervention.Column("ID_INTERVENTION").SourceColumnName)
            iFldCreezA = pTblUIQ.FindField(pTblUGIntervention.Column("CREE").SourceColumnName)

            pTblParam = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("PARAMETRE")

            ' On crée l'intervention
            pRowI = pTblIQ.CreateRow()

            Try


                pRowI.Value(iFldCodeGest) = sCodeGestionnaire
                pRowI.Value(iFldNomIntervention) = sNomIntervention
                pRowI.Value(iFldCodeActeur) = sCodeActeur
                pRowI.Value(iFldCategorieIntervention) = sCategorieIntervention
                ' Start and end year both default to the current year.
                pRowI.Value(iFldAnneeDebut) = Now.Year
                pRowI.Value(iFldAnneeFin) = Now.Year

                ' FindField returns -1 when CREE is absent, so the flag is set only where the
                ' column exists. The link table below uses the same rule.
                If iFldCreez <> -1 Then
                    pRowI.Value(iFldCreez) = 1
                End If

            Catch ex As Exception
                Throw ex
            End Try

            pRowI.Store()

            ' ID_INTERVENTION is expected to be filled in when the row is stored. Without it no
            ' link row can reference the intervention, so creation stops here.
            If TypeOf (pRowI.Value(iFldIDIntervention)) Is System.DBNull Then
                Throw New Engine.API.AppException("Une erreur s'est produite lors de la génération du numéro unique de l'intervention. Veuillez vérifier que toutes les tables sont bien chargées dans le projet.")
            End If

            lID = pRowI.Value(iFldIDIntervention)

            lstRowIntervention = New System.Collections.Generic.List(Of ESRI.ArcGIS.Geodatabase.IRow)

            ' La partie est analogue
            For Each pFeatUG As ESRI.ArcGIS.Geodatabase.IFeature In pUGList
                pRowUGI = pTblUIQ.CreateRow
                ' Links store the unit's ID_UG value, not its ObjectID.
                pRowUGI.Value(iFldUGAID) = pFeatUG.Value(iFldUGA)
                pRowUGI.Value(iFldIDInterventionA) = lID
                If iFldCreezA <> -1 Then pRowUGI.Value(iFldCreezA) = 1

                pRowUGI.Store()

                lstRowIntervention.Add(pRowUGI)

            Next

            Engine.App.CurrentFormStatus = Engine.App.enumFormStatus.Other

            ReDim oRow(0)
            ' The form binds an array of engine rows, so the stored row is wrapped in a
            ' one-element array.
            oRow(0) = pTblIntervention.LoadData(pRowI, True, False)

            ' NOUVEAU code par ID_PARAM

            pRow = oRow(0)
            ' The lookup key is built from the category, e.g. category 318 gives colonne =
            ' 'INTERVENTION_TY_INTERVENTION_318', sorted by ORDRE. The first row's ID_PARAM
            ' becomes the initial type. If no row matches, the type stays empty for the user to
            ' fill in the form.
            pResult = pTblParam.Select("colonne = 'INTERVENTION_TY_INTERVENTION_" & oRow(0).Item("CATEGORIE") & "'", "ORDRE", -1)

            If pResult.Length > 0 Then oRow(0).Item("TY_INTERVENTION") = pResult(0).Item("ID_PARAM")

            pForm = CType(modGlobalJALTERIA.Extension.FormByGuid("{fcf2b0a9-43e2-4d69-8bf1-a94482b19e0c}"), Engine.Mask.FormClass)

            Engine.App.ParentForm = Nothing
            pForm.Invalidate()
            ' With OpenModal True, BindData blocks until the user closes the form. It is reset so
            ' later forms open normally.
            pForm.OpenModal = True
            pForm.BindData(oRow, "")
            pForm.OpenModal = False


            ' Si on est en création mode non séquentiel
            If bStart Then

                ' On vérifie si l'utilisateur a confirmé la création de l'intervention (l'ID_INTERVENTION va être NULL)
                If TypeOf (oRow(0).Item("ID_INTERVENTION")) Is System.DBNull Or TypeOf (oRow(0).Item("TY_INTERVENTION")) Is System.DBNull Then

                    pTblUGIntervention.ClearRows()

                    oRow(0).Table.ClearRows()

                    pWorkspaceEdit.AbortEditOperation()
                    bEditStart = False
                Else

                    ' This commits the intervention and its links as one undoable operation.
                    pWorkspaceEdit.StopEditOperation()
                    bEditStart = False

                    ' On appelle récursivement la création dans le cas d'un pré-commercial ou d'un dépressage
                    If (sCategorieIntervention = 318 And (oRow(0).Item("TY_INTERVENTION") = 354 Or oRow(0).Item("TY_INTERVENTION") = 356)) Then

                        ' Recursion happens for category 318 with type 354 or 356. It adds a
                        ' category "319" intervention named after the confirmed one, e.g. "Lot A"
                        ' becomes "Lot A-Dessouchage". With bStart True it opens its own
                        ' operation, so a cancel there aborts only that intervention.
                        CreerIntervention(True, pUGList, pFeatClassUG, pTblUG, pTblIntervention, pTblUGIntervention, oRow(0).Item("NOM") & "-Dessouchage", sCodeGestionnaire, sCodeActeur, "319")
                    End If
                End If

            End If


        Catch ex As Exception
            ' The abort runs only when this call opened the operation. An error in the nested call
            ' aborts its own operation and propagates to the caller.
            If bEditStart Then
                pWorkspaceEdit.AbortEditOperation()
            End If
            bEditStart = False


            Throw ex
        Finally
        End Try

    End Function
#End Region

End Class
End Namespace
