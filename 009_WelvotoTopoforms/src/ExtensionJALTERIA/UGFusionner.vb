' An ArcMap command that merges the selected UG polygons into one new UG feature, inside the
' current edit session. It runs only when the extension is enabled and editing is active. OnClick
' collects the selection from every layer drawn from the UG table's source and requires at least
' two features. It also requires an edit template on one of those layers, and checks that each
' feature belongs to the active gestionnaire and that its type is not a tree type. It then unions
' the shapes and stores the new feature, with the source features' STATUT set to 301, as one edit
' operation. UgCreerType reads Fusion while the click runs and goes back to Autre whatever the
' outcome.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto

Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.ESRI.Data
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Topology

Namespace ExtensionJALTERIA
''' <summary>
''' The toolbar command exposed to COM, so that ArcMap can create it by ProgId and category.
''' </summary>
<ComClass(UGFusionner.ClassId, UGFusionner.InterfaceId, UGFusionner.EventsId)> _
<ProgId("Welvoto.Topoforms.ExtensionJALTERIA.UGFusionner")> _
Public NotInheritable Class UGFusionner
    Inherits BaseCommand

#Region "COM GUIDs"
	''' <summary>
	''' These three GUIDs fix the COM identity; changing them makes the registered command a
	''' different class to ArcMap.
	''' </summary>
	Public Const ClassId As String = "545986f8-dd48-40a9-a213-75db0266c474"
	Public Const InterfaceId As String = "d6821843-1b64-487d-8a78-8baf9b5d6145"
	Public Const EventsId As String = "6f1a20da-ac7a-446b-9d56-fdaf25a044b6"
#End Region

#Region "COM Registration Function(s)"
	''' <summary>
	''' Runs when the assembly is registered for COM, and places the class in the MxCommands
	''' category so ArcMap lists it.
	''' </summary>
	<ComRegisterFunction, ComVisibleAttribute(False)>
	Public Shared Sub RegisterFunction(ByVal registerType As Type)
		' Required for ArcGIS Component Category Registrar support
		ArcGISCategoryRegistration(registerType)
	End Sub

	<ComUnregisterFunction, ComVisibleAttribute(False)>
	Public Shared Sub UnregisterFunction(ByVal registerType As Type)
		' Required for ArcGIS Component Category Registrar support
		ArcGISCategoryUnregistration(registerType)
	End Sub

#Region "ArcGIS Component Category Registrar generated code"
	Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
		' The doubled braces are escapes that produce literal braces, so a GUID g gives the key
		' HKEY_CLASSES_ROOT\CLSID\{g}.
		Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
		MxCommands.Register(sKey)
	End Sub
	Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
		Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
		MxCommands.Unregister(sKey)
	End Sub

#End Region
#End Region

    ''' <summary>
    ''' Taken from the hook in OnCreate, and used after a merge to reach the map document; it stays
    ''' Nothing if the hook was Nothing.
    ''' </summary>
    Private m_application As IApplication

    ''' <summary>
    ''' Captions come from resources; a missing bitmap is only traced, so the command is still
    ''' created, without an icon.
    ''' </summary>
    Public Sub New()
        MyBase.m_category = ResMan.GetString("IDS_TLBUG_CATEGORY")
        MyBase.m_caption = ResMan.GetString("IDS_TLB_FUSIONNERUG_CAPTION")
        MyBase.m_message = ResMan.GetString("IDS_TLB_FUSIONNERUG_MESSAGE")
        MyBase.m_toolTip = ResMan.GetString("IDS_TLB_FUSIONNERUG_TOOLTYPE")
        MyBase.m_name = ResMan.GetString("IDS_TLB_FUSIONNERUG_NAME")

        Try
            MyBase.m_bitmap = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream("Welvoto.Topoforms.UGFusionner.bmp"))
        Catch ex As Exception
            Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

 
    ''' <summary>
    ''' Disabled unless the extension is enabled and an edit session is open, so OnClick can assume
    ''' editing is possible.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            If (modGlobalJALTERIA.Extension.State <> ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled) Then Return False
            If (Editor.EditState <> esriEditState.esriStateEditing) Then Return False
            Return True
        End Get
    End Property

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook Is Nothing Then Exit Sub
        m_application = hook
    End Sub

    Public Overrides Sub OnClick()
        Dim Cursor As ICursor = Nothing
        Dim CursorUG As IFeatureCursor = Nothing
        Try
            ' Set before any check, so the Finally block resets it on every path, including thrown
            ' AppExceptions.
            UgCreerType = enmUgCreerType.Fusion

            Dim hasEdit As Boolean
            With modGlobalJALTERIA.Extension.Workspace.Dataset(String.Empty)
                Dim iciFLUG As ESRI.ArcGIS.Geodatabase.IFeatureClass
                Dim tUg As Engine.ESRI.Data.ITable = .Tables("UG")

                ' Every layer on the UG source is considered for the selection, but the first
                ' layer's feature class supplies the field indexes and receives the new feature.
                Dim Layers() As ESRI.ArcGIS.Carto.IFeatureLayer = Engine.ESRI.Data.modGlobal.GetLayers(tUg.SourceName)
                If Layers Is Nothing OrElse Layers.Length = 0 Then _
                    Throw New AppException(ResMan.GetString("ERR_LAYER_NOTLOADED_").Replace("%0", tUg.SourceName))
                iciFLUG = Layers(0).FeatureClass

                ' Field indexes are resolved through the table's column mapping, so the logical
                ' names work whatever the physical column names are.
                Dim iFieldIndex_ValueGestionnaire As Integer = iciFLUG.FindField(tUg("CODE_GESTIONNAIRE").SourceColumnName)
                Dim iFieldIndex_CODE_TY_UG As Integer = iciFLUG.FindField(tUg("CODE_TY_UG").SourceColumnName)
                Dim iFieldIndex_ValueActeur As Integer = iciFLUG.FindField(tUg("ID_ACTEUR").SourceColumnName)
                Dim iFieldIndex_STATUT As Integer = iciFLUG.FindField(tUg("STATUT").SourceColumnName)


                Dim TableTypeUg As Engine.ESRI.Data.ITable = .Tables("TYPE_UG")

                Dim ciSelection As ISelectionSet = Nothing
                ' The first non-empty selection set becomes ciSelection, and each later one is
                ' unioned into it in place.
                For i As Integer = 0 To Layers.Length - 1
                    Dim iFS As IFeatureSelection = Layers(i)
                    If iFS.SelectionSet.Count > 0 Then
                        If ciSelection Is Nothing Then
                            ciSelection = iFS.SelectionSet
                        Else
                            ciSelection.Combine(iFS.SelectionSet, esriSetOperation.esriSetUnion, ciSelection)
                        End If
                    End If
                Next

                If ciSelection Is Nothing OrElse ciSelection.Count = 0 Then _
                    Throw New AppException("Aucune UG n'est sélectionnée.")

                If ciSelection.Count < 2 Then _
                    Throw New AppException("Vous devez sélectionner au moins 2 UG.")

                Dim sCodeGestionnaire As String = modGlobalJALTERIA.Extension.Gestionnaire.GetCode
                Dim sCodeActeur As String = modGlobalJALTERIA.Extension.Acteur.GetCode
                Dim sCodeTypeUg As String = String.Empty

                ' The type of the merged UG is taken from the current template's CODE_TY_UG
                ' default, but only when that template targets one of the UG layers; otherwise
                ' sCodeTypeUg stays empty and the merge is refused.
                Dim ue As IEditor3 = Editor
                Dim ciUetEditTemplate As IEditTemplate = ue.CurrentTemplate
                If Not ciUetEditTemplate Is Nothing Then
                    For i As Integer = 0 To Layers.Length - 1
                        If ciUetEditTemplate.Layer Is Layers(i) Then
                            sCodeTypeUg = ciUetEditTemplate.DefaultValue("CODE_TY_UG")
                            Exit For
                        End If
                    Next
                End If
                If sCodeTypeUg = String.Empty Then _
                    Throw New AppException("Un modèle de création d'UG doit être sélectionné.")

                Dim List As New List(Of IFeature)

                ' A non-recycling cursor returns a distinct IFeature each time, which is required
                ' because the features are kept in List and stored later.
                ciSelection.Search(Nothing, False, Cursor)
                CursorUG = Cursor

                Dim ciUG As IFeature = CursorUG.NextFeature
                Do While Not ciUG Is Nothing
                    ' Every check runs while reading, before any edit, so a single bad feature
                    ' cancels the whole merge with nothing written.
                    If ciUG.Value(iFieldIndex_ValueGestionnaire) <> sCodeGestionnaire Then _
                    Throw New AppException("Les UG sélectionnées doivent appartenir au gestionnaire actif.")

                    ' Single quotes are doubled for the SQL literals, so a code O'X becomes
                    ' 'O''X'. No matching row means either a tree type (UG_ARBRE = 1) or no type
                    ' row for this gestionnaire, and both are refused.
                    Dim tUTy() As Engine.Data.IRow = TableTypeUg.Select("CODE_TY_UG='" & Replace(Convert.ToString(ciUG.Value(iFieldIndex_CODE_TY_UG)), "'", "''") & "' AND CODE_GESTIONNAIRE='" & Replace(sCodeGestionnaire, "'", "''") & "' AND UG_ARBRE<>1", "", -1)
                    If tUTy Is Nothing OrElse tUTy.Length = 0 Then _
                    Throw New AppException("Les UG sélectionnées ne doivent pas être de type 'ARBRE'.")

                    List.Add(ciUG)

                    ciUG = CursorUG.NextFeature
                Loop

                ' The bag takes the feature class's spatial reference, so the union is built in
                ' that reference.
                Dim Bag As IGeometryBag = New GeometryBag
                Dim GeomColl As IGeometryCollection = Bag
                Dim gDs As IGeoDataset = iciFLUG
                Bag.SpatialReference = gDs.SpatialReference
                For Each ciUG In List
                    GeomColl.AddGeometry(ciUG.Shape)
                Next

                ' ConstructUnion replaces the empty polygon with the union of every shape in the
                ' bag.
                Dim tOprtr As ITopologicalOperator = New Polygon
                tOprtr.ConstructUnion(Bag)

                Dim polyUg As IPolygon = tOprtr

                Dim dataset As ESRI.ArcGIS.Geodatabase.IDataset = iciFLUG
                Dim ciWorkspaceEdit As IWorkspaceEdit = dataset.Workspace
                ' hasEdit is true only between Start and Stop, so the Catch aborts only an
                ' operation that was actually opened.
                hasEdit = False

                Try
                    ciWorkspaceEdit.StartEditOperation()
                    hasEdit = True

                    ' The new feature and the status changes belong to one edit operation, so an
                    ' undo or an abort reverts them together.
                    Dim pNewUGFeature As IFeature = iciFLUG.CreateFeature

                    pNewUGFeature.Shape = polyUg
                    pNewUGFeature.Value(iFieldIndex_ValueGestionnaire) = sCodeGestionnaire
                    pNewUGFeature.Value(iFieldIndex_ValueActeur) = sCodeActeur
                    pNewUGFeature.Value(iFieldIndex_CODE_TY_UG) = sCodeTypeUg

                    pNewUGFeature.Store()

                    For Each ciUG In List
                        ' Source features are not deleted; each one only gets STATUT set to 301.
                        ciUG.Value(iFieldIndex_STATUT) = 301
                        ciUG.Store()
                    Next

                    ciWorkspaceEdit.StopEditOperation()
                    hasEdit = False


                    ' The selection is cleared only after the operation is committed, so a failed
                    ' merge leaves the user's selection in place.
                    Dim ciMxDoc As IMxDocument = m_application.Document
                    ciMxDoc.FocusMap.ClearSelection()
                    ciMxDoc.ActiveView.Refresh()


                Catch ex As Exception
                    If hasEdit Then
                        ciWorkspaceEdit.AbortEditOperation()
                    End If
                    hasEdit = False
                    Throw ex
                End Try
            End With
        Catch ex As AppException
            ex.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
        Catch ex As Exception
            With New AppException(ex, "Une erreur s'est produite lors de la fusion des UG.")
                .ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
            End With
        Finally
            UgCreerType = enmUgCreerType.Autre
            ' Cursor and CursorUG hold the same cursor through two interfaces; it is released
            ' explicitly and a collection is forced so that the COM object is let go at once.
            If Not Cursor Is Nothing Then
                If System.Runtime.InteropServices.Marshal.IsComObject(Cursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(Cursor)
                Cursor = Nothing
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End If
            If Not CursorUG Is Nothing Then
                If System.Runtime.InteropServices.Marshal.IsComObject(CursorUG) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(CursorUG)
                CursorUG = Nothing
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End If
        End Try
    End Sub

 End Class
End Namespace
