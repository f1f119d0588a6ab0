' Provides an ArcMap tool that, when the mouse is released over the map, finds a feature of the
' ARBRE table's layer under the pointer and loads it into a form of the extension. The constructor
' takes captions and the bitmap from resources, and OnCreate enables the tool only inside ArcMap.
' OnMouseUp does all the work: it builds a search box from the selection tolerance, switches the
' extension to the layer's form node, replaces the dataset's selection with the found feature and
' binds the filled rows to a fixed form. If no rows come back or an error occurs, the previous
' selection set is put back. The COM objects are then released and the mouse cursor is restored.
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SystemUI

Imports Welvoto.Topoforms.Engine

Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.App
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Mask
Imports Welvoto.Topoforms.Engine.ESRI.Mask
Imports Welvoto.Topoforms.Engine.ESRI.Data

Namespace ExtensionJALTERIA
<ComClass(UGConsulter.ClassId, UGConsulter.InterfaceId, UGConsulter.EventsId), _
ProgId("Welvoto.Topoforms.ExtensionJALTERIA.UGConsulter")> _
Public NotInheritable Class UGConsulter
    Inherits BaseTool

    ''' <summary>
    ''' These three GUIDs feed the ComClass attribute above, and the registry key built at
    ''' registration uses the class GUID, so changing them changes the tool's COM identity.
    ''' </summary>
    Public Const ClassId As String = "d76d6752-53e6-4433-9a04-2937bce0c601"
    Public Const InterfaceId As String = "d31fdbcd-1034-4500-9570-5cf20cc790f0"
    Public Const EventsId As String = "04a587ae-4939-48fc-8d7f-3325b1ee6792"
    ''' <summary>
    ''' Set from the hook in OnCreate.
    ''' </summary>
    Private m_application As IApplication

    Public Sub New()
        MyBase.m_category = modGlobalJALTERIA.ResMan.GetString("IDS_TLBUG_CATEGORY")
        MyBase.m_caption = modGlobalJALTERIA.ResMan.GetString("IDS_TLB_CONSULTERUG_CAPTION") '"I.Esp"
        MyBase.m_message = modGlobalJALTERIA.ResMan.GetString("IDS_TLB_CONSULTERUG_MESSAGE") '"Identifier un arbre"
        MyBase.m_toolTip = modGlobalJALTERIA.ResMan.GetString("IDS_TLB_CONSULTERUG_TOOLTYPE") '"Identifier un arbre"
        MyBase.m_name = modGlobalJALTERIA.ResMan.GetString("IDS_TLB_CONSULTERUG_NAME") '"UGIdentify"
        ' A missing or unreadable embedded bitmap is only traced, so the tool is still created,
        ' just without an image.
        Try
            MyBase.m_bitmap = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream("Welvoto.Topoforms.UGConsulter.bmp"))
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As System.Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As System.Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As System.Type)
        ' The doubled braces are escaped literal braces, so the GUID is wrapped in single braces
        ' inside the CLSID key path.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As System.Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    ''' <summary>
    ''' The cursor resource is loaded again on every read of this property; if loading fails, the
    ''' exception is swallowed and the getter returns the Integer default of 0.
    ''' </summary>
    Public Overrides ReadOnly Property Cursor() As Integer
        Get
            Dim newCur As System.Windows.Forms.Cursor
            Try
                newCur = New System.Windows.Forms.Cursor(MyBase.GetType().Assembly.GetManifestResourceStream("Welvoto.Topoforms.IdentifyExtended_select.cur"))
                Cursor = newCur.Handle.ToInt32
            Catch ex As Exception
            End Try
        End Get
    End Property


    ''' <summary>
    ''' A null hook returns early without storing anything; otherwise the tool is enabled only when
    ''' the hook is an ArcMap application.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' La commande n'est activee que pour une vue 2D
        If hook Is Nothing Then
            Return
        End If
        m_application = CType(hook, IApplication)
        If TypeOf hook Is IMxApplication Then
            MyBase.m_enabled = True
        Else
            MyBase.m_enabled = False
        End If

    End Sub

    Public Overrides Sub OnClick()

    End Sub


    ''' <summary>
    ''' Press and move do nothing; the identify runs only on release, in OnMouseUp.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub


    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub


    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim m_pSearchFeatureCursor As IFeatureCursor = Nothing
        Dim pLayer As IFeatureLayer = Nothing
        Dim OldCursor As System.Windows.Forms.Cursor = Nothing
        Dim pMxDoc As IMxDocument = Nothing
        Dim BackupSet As ISelectionSet = Nothing
        Dim ITabSel As ITableSelection = Nothing
        Try
            ' The current cursor is saved before the wait cursor is shown, and DoEvents lets the
            ' wait cursor paint before the search starts; Finally restores the saved cursor.
            OldCursor = System.Windows.Forms.Cursor.Current
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            Application.DoEvents()

            'Conf projet
            Dim pMxApp As IMxApplication = CType(modGlobalJALTERIA.ArcMAP, IMxApplication)
            pMxDoc = CType(modGlobalJALTERIA.ArcMAP.Document, IMxDocument)
            Dim pSelEnv As SelectionEnvironment = CType(pMxApp.SelectionEnvironment, SelectionEnvironment)

            'Récuperer l'entité la plus proche du pointeur
            Dim pClickPoint As IPoint = pMxDoc.ActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y) 'Point sur lequel l'utilisateur a cliqué
            ' A point's envelope has no area, so it is widened in x and y by the selection search
            ' tolerance, converted from pixels to map units, to give a search box around the
            ' click.
            Dim pEnv As IEnvelope = pClickPoint.Envelope
            pEnv.Expand(modGlobalJALTERIA.ConvertPixelsToMapUnits(pMxDoc.ActiveView, pSelEnv.SearchTolerance), modGlobalJALTERIA.ConvertPixelsToMapUnits(pMxDoc.ActiveView, pSelEnv.SearchTolerance), False)

            ' The table is always ARBRE from the dataset fetched with an empty name, whatever
            ' layer is active; its SourceName is used to find the map layer.
            Dim pTable As Welvoto.Topoforms.Engine.ESRI.Data.ITable = CType(modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("ARBRE"), Welvoto.Topoforms.Engine.ESRI.Data.ITable) 'On récupère toujours la table ARBRE
            Dim pFeatureLayer As IFeatureLayer = Engine.ESRI.Data.modGlobal.GetLayer(pTable.SourceName)
            ' The message replaces "%0" with the source name. The Catch below swallows this
            ' exception, and because ITabSel is still Nothing at this point, nothing is restored.
            If (pFeatureLayer Is Nothing) Then Throw New AppException(modGlobalJALTERIA.ResMan.GetString("ERR_LAYER_NOTLOADED_").Replace("%0", pTable.SourceName))

            Dim SpOperator As ISpatialFilter = New SpatialFilterClass
            With SpOperator
                .GeometryField = pFeatureLayer.FeatureClass.ShapeFieldName
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                .Geometry = pEnv
            End With
            Dim pGeoFeatureLayer As IGeoFeatureLayer = pFeatureLayer
            ' Passing True makes this a recycling cursor, which is enough because only one feature
            ' is read from it.
            m_pSearchFeatureCursor = pGeoFeatureLayer.Search(SpOperator, True)

            ' The cursor returns features in no distance order, so the first feature intersecting
            ' the box is taken. If there is none, Exit Sub still runs Finally.
            Dim pCurrentFeature As IFeature = m_pSearchFeatureCursor.NextFeature
            If pCurrentFeature Is Nothing Then Exit Sub
            ' The OID is kept as text through implicit conversion and turned back into an integer
            ' with Val and CInt when it is added to the selection.
            Dim OID As String = pCurrentFeature.OID

            'On récupère le formulaire et le dataset leur ayant été affecté
            Dim frm As FormClass = modGlobalJALTERIA.Extension.SelectedForm
            Dim ds As ESRI.ArcGIS.Geodatabase.IDataset = modGlobalJALTERIA.Extension.SelectedDataset

            'On met à jour le formulaire et le dataset avec les valeurs du node qui représente le livre à ouvrir
            Dim node As FormTreeNode = modGlobalJALTERIA.Extension.GetNodeByLayer(pFeatureLayer)
            modGlobalJALTERIA.Extension.SelectByNode(node)

            ' If selecting the layer's node switched to another form while the old form is still
            ' open, the user is warned and only the previous dataset is put back before stopping.
            If frm IsNot modGlobalJALTERIA.Extension.SelectedForm Then
                If frm.Visible Then
                    App.InfoMsgBox.Show(modGlobalJALTERIA.ResMan.GetString("ERR_OPEN_MASTER"), GetProductNameExtended(), MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)
                    modGlobalJALTERIA.Extension.SelectedDataset = ds
                    Exit Sub
                End If
            Else
                If frm.Visible Then
                    ' With the same form open, loading is refused when a master transaction holds
                    ' changed data. Otherwise UndoRow drops the pending row edits before new rows
                    ' are bound. VB's And evaluates both operands.
                    If frm.ManagedTable.Dataset.InMasterTransaction And CurrentDataChangedState Then
                        App.InfoMsgBox.Show(modGlobalJALTERIA.ResMan.GetString("ERR_OPEN_MASTER_EDITION"), GetProductNameExtended(), MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)
                        modGlobalJALTERIA.Extension.SelectedDataset = ds
                        Exit Sub
                    Else
                        frm.UndoRow()
                    End If
                End If
            End If

            ' When the managed table is not a LayerTable, the method does nothing more after the
            ' checks.
            If TypeOf modGlobalJALTERIA.Extension.SelectedForm.ManagedTable Is LayerTable Then
                Dim layerTbl As LayerTable = CType(modGlobalJALTERIA.Extension.SelectedForm.ManagedTable, LayerTable)
                layerTbl.SetLayerTable(CType(modGlobalJALTERIA.Extension.SelectedDataset, ESRI.ArcGIS.Geodatabase.ITable))

                ' The current selection set is kept as a backup so it can be restored when the
                ' fill finds no rows or anything later throws.
                ITabSel = CType(modGlobalJALTERIA.Extension.SelectedDataset, ITableSelection)
                BackupSet = ITabSel.SelectionSet

                'Mise à jour carte
                pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, Nothing, Nothing)
                ' Both the map's selection and the dataset's selection are cleared, so afterwards
                ' only the clicked feature is selected; SelectionChanged notifies listeners before
                ' the view and selection contents are refreshed.
                pMxDoc.FocusMap.ClearSelection()
                ITabSel.Clear()

                ITabSel.SelectionSet.Add(CInt(Val(OID)))
                ITabSel.SelectionChanged()

                pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, Nothing, Nothing)
                modGlobalJALTERIA.UpdateSelectionContentsView(pMxDoc)

                'Mise à jour table attributaire
                CurrentFormStatus = enumFormStatus.IsLoading
                ' Fill turns the new selection set into engine rows, while the form status is
                ' marked as loading.
                Dim rows As Welvoto.Topoforms.Engine.Data.IRow() = layerTbl.Fill(ITabSel.SelectionSet)

                If rows.Length > 0 Then
                    ' Rows are bound to the form looked up by this fixed GUID, not to the selected
                    ' form, and it is invalidated before and after binding so it repaints.
                    Dim frmPrincipale As FormClass = CType(modGlobalJALTERIA.Extension.FormByGuid("{e1dc6765-6eb6-43b1-856b-eddd6d4ee4d3}"), FormClass)
                    ParentForm = Nothing
                    frmPrincipale.Invalidate()
                    frmPrincipale.BindData(rows, "")
                    frmPrincipale.Invalidate()
                Else
                    ' With no rows, the backup selection is put back and the view and selection
                    ' contents are refreshed, so the map looks as it did before the click.
                    pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, pLayer, Nothing)
                    ITabSel.SelectionSet = BackupSet
                    pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, pLayer, Nothing)
                    modGlobalJALTERIA.UpdateSelectionContentsView(pMxDoc)
                    Application.DoEvents()
                End If

            End If

        Catch ex As Exception
            ' A non-null ITabSel means the failure came after the backup was taken, so only then
            ' is the earlier selection restored.
            If ITabSel IsNot Nothing Then
                pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, pLayer, Nothing)
                ITabSel.SelectionSet = BackupSet
                pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, pLayer, Nothing)
                modGlobalJALTERIA.UpdateSelectionContentsView(pMxDoc)
                Application.DoEvents()
            End If
        Finally
            ' Both the feature cursor and the document reference are released explicitly as COM
            ' objects. The cursor is set to Default and then back to the saved one, which may be
            ' Nothing if the failure came before it was read.
            If Not (m_pSearchFeatureCursor Is Nothing) AndAlso Marshal.IsComObject(m_pSearchFeatureCursor) Then Marshal.ReleaseComObject(m_pSearchFeatureCursor)
            System.Windows.Forms.Cursor.Current = Cursors.Default
            If Not (pMxDoc Is Nothing) AndAlso Marshal.IsComObject(pMxDoc) Then Marshal.ReleaseComObject(pMxDoc)
            System.Windows.Forms.Cursor.Current = OldCursor
        End Try

    End Sub
End Class
End Namespace
