' Splits one selected management-unit polygon in two along a line the user sketches in ArcMap.
' OnClick checks the selection, stores the unit and the current tool, puts the editor into a
' polyline sketch with no edit task, and subscribes to editor events. When the sketch ends, the
' handler cuts the stored unit's shape and creates two new features in one edit operation. It then
' sets the original's status field, selects the two pieces, restores the earlier tool and
' unsubscribes. The shared UgCreerType flag is set to Decoupage in OnClick and set back to Autre
' by the handler.
Option Explicit On

Imports System
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Windows.Forms

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs

Imports Welvoto.Topoforms.SagaApi
Imports Welvoto.Topoforms.SagaBinding
Imports Welvoto.Topoforms.Engine
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Windows.Forms
Imports Welvoto.Topoforms.Engine.ESRI.Data
Imports Welvoto.Topoforms.Engine.ESRI.Mask


Namespace ExtensionJALTERIA


    <ComClass(UGDecouper.ClassId, UGDecouper.InterfaceId, UGDecouper.EventsId), _
     ProgId("Welvoto.Topoforms.ExtensionJALTERIA.UGDecouper")> _
    Public NotInheritable Class UGDecouper
        Inherits BaseCommand

#Region "COM GUIDs"
        ''' <summary>
        ''' Registration uses the type's GUID, which the ComClass attribute takes from ClassId, so
        ''' changing ClassId writes and removes a different registry key.
        ''' </summary>
        Public Const ClassId As String = "7262dcd3-931d-418f-8170-38999f70f600"
        Public Const InterfaceId As String = "de9b1f79-8b91-42fb-9b60-0fc9382230c6"
        Public Const EventsId As String = "9b2553fb-67b5-4f70-b470-1c3ed3ec9b2e"
#End Region

        ''' <summary>
        ''' Set in OnCreate. OnClick uses it to find the editor and switch tools, and the sketch
        ''' handler uses it to restore the tool and refresh the view.
        ''' </summary>
        Private m_application As IApplication
        ''' <summary>
        ''' The tool that was active before OnClick switched to the sketch tool. The sketch handler
        ''' puts it back.
        ''' </summary>
        Private m_pPreviousCommand As ICommandItem = Nothing
        ''' <summary>
        ''' Assigning the editor here subscribes OnSketchFinished, and setting it to Nothing
        ''' unsubscribes. While it is set, every sketch finished without an edit task runs the cut.
        ''' </summary>
        Private WithEvents m_EditorEvents As IEditEvents_Event
        ''' <summary>
        ''' The editor object seen through its sketch interface. The handler reads the finished line
        ''' from it and casts it back to IEditor to check the current task.
        ''' </summary>
        Private m_pEditSketch As IEditSketch
        ''' <summary>
        ''' The single unit validated in OnClick. It must stay set until the sketch finishes,
        ''' because the handler takes its type and shape from it and marks its status.
        ''' </summary>
        Private m_pFUG As IFeature

#Region "COM-register"
        'Registration and unregistration function required to register component into ArcGIS Desktop
        '
        '*** functions can not be private, ***
        '*** they must be public          ***

        <System.Runtime.InteropServices.ComRegisterFunctionAttribute(), _
         System.Runtime.InteropServices.ComVisibleAttribute(False)> _
        Public Shared Sub RegisterFunction(ByVal registerType As Type)
            ArcGISCategoryRegistration(registerType)

        End Sub

        <System.Runtime.InteropServices.ComUnregisterFunctionAttribute(), _
         System.Runtime.InteropServices.ComVisibleAttribute(False)> _
        Public Shared Sub UnregisterFunction(ByVal registerType As Type)
            ArcGISCategoryUnregistration(registerType)

        End Sub
#End Region

        Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
            ' The doubled braces in the format string are literal braces, so a GUID 7262dcd3-…
            ' gives HKEY_CLASSES_ROOT\CLSID\{7262dcd3-…}.
            Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
            MxCommands.Register(regKey)
        End Sub

        Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
            Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
            MxCommands.Unregister(regKey)
        End Sub

        Public Sub New()
            MyBase.New()

            m_category = modGlobalJALTERIA.ResMan.GetString("IDS_TLBUG_CATEGORY")
            m_caption = modGlobalJALTERIA.ResMan.GetString("IDS_TLB_DECOUPERUG_CAPTION")
            m_message = modGlobalJALTERIA.ResMan.GetString("IDS_TLB_DECOUPERUG_MESSAGE")
            m_toolTip = modGlobalJALTERIA.ResMan.GetString("IDS_TLB_DECOUPERUG_TOOLTYPE")
            m_name = modGlobalJALTERIA.ResMan.GetString("IDS_TLB_DECOUPERUG_NAME")

            ' If the embedded bitmap cannot be loaded, the failure is only traced and the command
            ' is still created without an image.
            Try
                m_bitmap = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream("Welvoto.Topoforms.UGDecouper.bmp"))
            Catch ex As Exception
                Trace.WriteLine(ex.Message, "Invalid Bitmap")
            End Try
        End Sub


        Public Overrides ReadOnly Property Enabled() As Boolean
            Get
                ' The command is enabled only while the extension is enabled and the editor is in
                ' an edit session.
                If modGlobalJALTERIA.Extension.State <> esriExtensionState.esriESEnabled Then
                    Return False
                End If

                If modGlobalJALTERIA.Editor.EditState = esriEditState.esriStateEditing Then
                    Return True
                End If

                Return False
            End Get
        End Property

        Public Overrides Sub OnCreate(ByVal hook As Object)
            ' A Nothing hook leaves m_application unset, and OnClick and the handler both
            ' dereference it.
            If Not hook Is Nothing Then m_application = CType(hook, IApplication)
        End Sub

        Public Overrides Sub OnClick()
            Dim pFeatCursor As ICursor = Nothing
            Dim pCursorUG As IFeatureCursor = Nothing

            Try
                ' The flag is set before any check. Only the sketch handler sets it back to Autre.
                modGlobalJALTERIA.UgCreerType = enmUgCreerType.Decoupage

                Dim tUg As Welvoto.Topoforms.Engine.ESRI.Data.ITable = CType(modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("UG"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
                ' Every layer on the UG source is gathered so that a selection made in any of them
                ' counts.
                Dim pFeatLayers() As IFeatureLayer = Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.GetLayers(tUg.SourceName)
                If pFeatLayers Is Nothing OrElse pFeatLayers.Length = 0 Then Throw New AppException(modGlobalJALTERIA.ResMan.GetString("ERR_LAYER_NOTLOADED_").Replace("%0", tUg.SourceName))

                Dim pClassUG As IFeatureClass = pFeatLayers(0).FeatureClass
                Dim lCodeGestionnaireID As Integer = pClassUG.FindField(tUg.Column("CODE_GESTIONNAIRE").SourceColumnName)
                Dim lCodeTyUgID As Integer = pClassUG.FindField(tUg.Column("CODE_TY_UG").SourceColumnName)
                Dim lActeurCodeID As Integer = pClassUG.FindField(tUg.Column("ID_ACTEUR").SourceColumnName)
                Dim lStatutID As Integer = pClassUG.FindField(tUg.Column("STATUT").SourceColumnName)

                Dim pSelectionSet As ISelectionSet = Nothing
                Dim pFeatSel As IFeatureSelection
                ' The first non-empty selection is taken as the base and the others are unioned
                ' into it. If layers A and B both select OID 12, the union holds one row and
                ' passes. If B selects OID 15 instead, the count is 2 and the command refuses.
                For i As Integer = 0 To pFeatLayers.Length - 1
                    pFeatSel = CType(pFeatLayers(i), IFeatureSelection)
                    If pFeatSel.SelectionSet.Count > 0 Then
                        If pSelectionSet Is Nothing Then
                            pSelectionSet = pFeatSel.SelectionSet
                        Else
                            pSelectionSet.Combine(pFeatSel.SelectionSet, esriSetOperation.esriSetUnion, pSelectionSet)
                        End If
                    End If
                Next

                If pSelectionSet Is Nothing OrElse pSelectionSet.Count = 0 Then Throw New AppException("Aucune UG n'est sélectionnée.")

                If pSelectionSet.Count <> 1 Then Throw New AppException("Vous devez sélectionner une seule UG.")

                Dim gestCode As String = modGlobalJALTERIA.Extension.Gestionnaire.GetCode
                ' The set is searched without a filter to fetch its single row. Recycling is off
                ' so that m_pFUG stays a distinct, valid feature after the cursor is released in
                ' Finally.
                pSelectionSet.Search(Nothing, False, pFeatCursor)
                pCursorUG = CType(pFeatCursor, IFeatureCursor)
                m_pFUG = pCursorUG.NextFeature
                If Not m_pFUG Is Nothing Then
                    ' The unit must belong to the manager that is active now.
                    If m_pFUG.Value(lCodeGestionnaireID) <> gestCode Then Throw New AppException("L'UG sélectionnée doit appartenir au gestionnaire actif.")

                    Dim tTypeUg As Welvoto.Topoforms.Engine.ESRI.Data.ITable = CType(modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("TYPE_UG"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
                    ' The query for type PEL and manager G1 reads CODE_TY_UG='PEL' AND
                    ' CODE_GESTIONNAIRE='G1' AND UG_ARBRE<>1. No row means either a tree type or a
                    ' type not defined for this manager, and both are rejected.
                    Dim rowsTypeUg As Welvoto.Topoforms.Engine.Data.IRow() = tTypeUg.Select("CODE_TY_UG='" & m_pFUG.Value(lCodeTyUgID) & "' AND CODE_GESTIONNAIRE='" & gestCode & "' AND UG_ARBRE<>1", "", -1)
                    If rowsTypeUg Is Nothing OrElse rowsTypeUg.Length = 0 Then Throw New AppException("L'UG sélectionnée ne doit pas être de type 'ARBRE'.")
                Else
                    Throw New AppException("Aucune UG n'est sélectionnée.")
                End If

                ' The current tool is captured before the sketch tool replaces it.
                m_pPreviousCommand = Welvoto.Topoforms.Engine.ESRI.Mask.modGlobal.ArcMap.CurrentTool

                Dim pEditorExtension As UID = New UIDClass()
                pEditorExtension.Value = "esriEditor.Editor"

                Dim pEditor As IEditor = CType(m_application.FindExtensionByCLSID(pEditorExtension), IEditor)
                ' The editor extension object also implements IEditSketch. The polyline geometry
                ' type makes the sketch a cutting line.
                m_pEditSketch = pEditor 'cast to IEditSketch
                m_pEditSketch.GeometryType = esriGeometryType.esriGeometryPolyline
                ' With no task, the finished sketch is not consumed by a create-feature task. The
                ' handler relies on this to recognise its own sketch.
                pEditor.CurrentTask = Nothing

                Dim pSketchUID As UID = New UIDClass()
                pSketchUID.Value = "esriEditor.SketchTool"
                ' Activating the editor's sketch tool lets the user draw the line immediately.
                Dim pCommand As ICommandItem = m_application.Document.CommandBars.Find(pSketchUID, False, False)
                m_application.CurrentTool = pCommand

                'setup listening to editor events
                m_EditorEvents = pEditor
            Catch ex As AppException
                ' AppException messages are shown as they are. Any other error is wrapped with a
                ' generic message.
                ex.ShowMsg(modGlobalJALTERIA.ResMan.GetString("IDS_MSG_TITLE"))
            Catch ex As Exception
                Dim appEx As New AppException(ex, "Une erreur s'est produite lors de l'initialisation du processus de découpage des UG")
                appEx.ShowMsg(modGlobalJALTERIA.ResMan.GetString("IDS_MSG_TITLE"))
            Finally
                ' Releasing the cursor COM object and forcing a collection frees the geodatabase
                ' cursor now rather than at a later finalization.
                If Not pFeatCursor Is Nothing Then
                    If Marshal.IsComObject(pFeatCursor) Then Marshal.ReleaseComObject(pFeatCursor)
                    pFeatCursor = Nothing
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                End If
                If Not pCursorUG Is Nothing Then
                    If Marshal.IsComObject(pCursorUG) Then Marshal.ReleaseComObject(pCursorUG)
                    pCursorUG = Nothing
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                End If
            End Try
        End Sub

        'When the sketch on the map is completed the OnSketchFinished event fires.
        Private Sub m_EditorEvents_OnSketchFinished() Handles m_EditorEvents.OnSketchFinished
            Dim pFeatCursor As ICursor = Nothing
            Dim pCursorUG As IFeatureCursor = Nothing

            ' OnClick left the editor without a task. A sketch finished under a task belongs to
            ' the task the user switched to: the abandoned cut is dropped and the unit left as it
            ' is.
            If Not CType(m_pEditSketch, IEditor).CurrentTask Is Nothing Then
                ' Unsubscribing here stops later sketches from reaching this handler. The previous
                ' tool is not restored on this path.
                modGlobalJALTERIA.UgCreerType = enmUgCreerType.Autre
                m_EditorEvents = Nothing
                Exit Sub
            End If

            Try
                Dim tUg As Welvoto.Topoforms.Engine.ESRI.Data.ITable = CType(modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("UG"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
                ' The new features are created in this layer's feature class.
                Dim pFeatLayer As IFeatureLayer = Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.GetLayer(tUg.SourceName)
                If pFeatLayer Is Nothing Then Throw New AppException(modGlobalJALTERIA.ResMan.GetString("ERR_LAYER_NOTLOADED_").Replace("%0", tUg.SourceName))

                Dim lCodeGestionnaireID As Integer = pFeatLayer.FeatureClass.FindField(tUg.Column("CODE_GESTIONNAIRE").SourceColumnName)
                Dim lCodeTyUgID As Integer = pFeatLayer.FeatureClass.FindField(tUg.Column("CODE_TY_UG").SourceColumnName)
                Dim lActeurCodeID As Integer = pFeatLayer.FeatureClass.FindField(tUg.Column("ID_ACTEUR").SourceColumnName)
                Dim lStatutID As Integer = pFeatLayer.FeatureClass.FindField(tUg.Column("STATUT").SourceColumnName)

                Dim gestCode As String = modGlobalJALTERIA.Extension.Gestionnaire.GetCode
                Dim acteurCode As String = modGlobalJALTERIA.Extension.Acteur.GetCode
                ' CStr on a null field value raises a cast error, which the general handler
                ' reports.
                Dim ugTypeCode As String = CStr(m_pFUG.Value(lCodeTyUgID))
                If ugTypeCode = String.Empty Then Throw New AppException("L'UG sélectionnée n'a pas de type défini.")

                'cast the edit sketch to polyline
                Dim pPolyline As IPolyline
                ' The sketch was configured as a polyline in OnClick, so this cast expects that
                ' geometry.
                pPolyline = CType(m_pEditSketch.Geometry, IPolyline)

                Dim pTopoOp As ITopologicalOperator4
                pTopoOp = New Polygon
                ' The unit's polygon acts as the topological operator. Cut returns the two pieces
                ' on either side of the line through its ByRef arguments.
                pTopoOp = CType(m_pFUG.Shape, ITopologicalOperator4)

                'Call cut
                Dim pleftGeom As IGeometry
                Dim prightGeom As IGeometry
                pTopoOp.Cut(pPolyline, pleftGeom, prightGeom)

                Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset = CType(pFeatLayer.FeatureClass, ESRI.ArcGIS.Geodatabase.IDataset)
                ' All three writes go through one edit operation, so they can be undone together
                ' or aborted together.
                Dim pWS As IWorkspaceEdit = CType(pDataset.Workspace, IWorkspaceEdit)

                Dim bEditionStarted As Boolean = False
                Try
                    pWS.StartEditOperation()
                    ' This marks that an operation is open, so the catch block aborts only what it
                    ' started.
                    bEditionStarted = True

                    'create the feature with the cut geometry
                    Dim pFeature1 As IFeature = pFeatLayer.FeatureClass.CreateFeature
                    ' Each piece gets the active manager (equal to the unit's, checked in
                    ' OnClick), the active actor and the original's type. Other fields keep their
                    ' defaults.
                    pFeature1.Shape = pleftGeom
                    pFeature1.Value(lCodeGestionnaireID) = gestCode
                    pFeature1.Value(lActeurCodeID) = acteurCode
                    pFeature1.Value(lCodeTyUgID) = ugTypeCode
                    pFeature1.Store()

                    'create the feature with the cut geometry
                    Dim pFeature2 As IFeature = pFeatLayer.FeatureClass.CreateFeature
                    pFeature2.Shape = prightGeom
                    pFeature2.Value(lCodeGestionnaireID) = gestCode
                    pFeature2.Value(lActeurCodeID) = acteurCode
                    pFeature2.Value(lCodeTyUgID) = ugTypeCode
                    pFeature2.Store()

                    'supprimer l'UG découpée
                    m_pFUG.Value(lStatutID) = 301
                    m_pFUG.Store()

                    pWS.StopEditOperation()
                    ' The flag is cleared after the commit so a later failure, such as during the
                    ' selection update, does not abort an operation that has already ended.
                    bEditionStarted = False

                    Dim pActiveView As IMxDocument = CType(m_application.Document, IMxDocument)
                    Dim pSelection As IFeatureSelection = CType(pFeatLayer, IFeatureSelection)
                    ' The selection is replaced by the two new OIDs. SelectionChanged notifies
                    ' listeners, and the refresh redraws the map.
                    pSelection.Clear()
                    pSelection.SelectionSet.Add(pFeature1.OID)
                    pSelection.SelectionSet.Add(pFeature2.OID)
                    pSelection.SelectionChanged()
                    pActiveView.ActiveView.Refresh()

                Catch ex As Exception
                    ' An open operation is aborted before the error is rethrown to the outer
                    ' handlers, which show the message.
                    If bEditionStarted = True Then pWS.AbortEditOperation()
                    bEditionStarted = False
                    Throw ex
                End Try

            Catch ex As AppException
                ex.ShowMsg(modGlobalJALTERIA.ResMan.GetString("IDS_MSG_TITLE"))
            Catch ex As Exception
                Dim appEx As New AppException(ex, "Une erreur s'est produite lors de l'initialisation du processus de découpage des UG")
                appEx.ShowMsg(modGlobalJALTERIA.ResMan.GetString("IDS_MSG_TITLE"))
            Finally
                ' Whether the cut succeeded or failed, the flag is reset, the tool restored and
                ' events unsubscribed, so each OnClick leads to at most one cut.
                modGlobalJALTERIA.UgCreerType = enmUgCreerType.Autre

                If Not pFeatCursor Is Nothing Then
                    If Marshal.IsComObject(pFeatCursor) Then Marshal.ReleaseComObject(pFeatCursor)
                    pFeatCursor = Nothing
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                End If
                If Not pCursorUG Is Nothing Then
                    If Marshal.IsComObject(pCursorUG) Then Marshal.ReleaseComObject(pCursorUG)
                    pCursorUG = Nothing
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                End If

                ' This restores the tool captured in OnClick before the sketch tool was activated.
                m_application.CurrentTool = m_pPreviousCommand

                m_EditorEvents = Nothing
            End Try
        End Sub

    End Class

End Namespace
