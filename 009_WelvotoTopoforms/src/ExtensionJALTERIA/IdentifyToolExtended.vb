' Provides an ArcMap tool that, on a mouse click, finds the features under the pointer in layers
' linked to the extension's form tree and loads the chosen one into the extension's selected form.
' OnMouseDown turns the click and the selection tolerance into a search envelope. If the map has
' no group layer, it scans the Consultation and Edition tree nodes; otherwise it walks the map's
' layers, recursing into groups through QueryGroupLayer. Both paths fill two hashtables with the
' same "layer|label|OID" keys, one holding shapes and one holding tree nodes. One hit is used
' directly, several go to a picker dialog through GetSelectedObject, and GeKeyElement pulls the
' OID from the chosen key before the form is bound to that row.
Imports Welvoto.Topoforms.Engine.Topomodel
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.App
Imports Welvoto.Topoforms.Engine.Mask

Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Output

Imports System.Collections
Imports System.Windows.Forms
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace ExtensionJALTERIA
    <ComClass("cc1a7c85-0a1d-4a06-84b1-ebf0e76b1761", "93f47be0-11cb-4434-bff3-92ba1c0ba827", "57837ed3-527b-4be3-8061-8c5386443007")> _
    Partial Public Class IdentifyToolExtended
        Implements ESRI.ArcGIS.SystemUI.ICommand
        Implements ESRI.ArcGIS.SystemUI.ITool


#Region "COM Directives and registration routines"

        ''' <summary>
        ''' Runs during COM registration and adds this class to the ArcMap commands component
        ''' category (MxCommands), which lets ArcMap list the tool.
        ''' </summary>
        <ComRegisterFunction()> _
        <ComVisible(False)> _
        Public Shared Sub RegisterFunction(ByVal regKey As String)
            MxCommands.Register(regKey)
        End Sub


        ''' <summary>
        ''' Runs during COM unregistration and removes the class from the ArcMap commands category
        ''' that RegisterFunction added it to.
        ''' </summary>
        <ComUnregisterFunction()> _
        <ComVisible(False)> _
        Public Shared Sub UnregisterFunction(ByVal regKey As String)
            MxCommands.Unregister(regKey)
        End Sub

#End Region

#Region "Class members"

        ''' <summary>
        ''' Contains the handle of the bitmap shown on the tool's button.
        ''' </summary>
        Private m_hbitmap As IntPtr
        ''' <summary>
        ''' Contains a reference to the custom cursor used while the tool is active.
        ''' </summary>
        Private m_pCursor As System.Windows.Forms.Cursor
#End Region

        ''' <summary>
        ''' Loads the button bitmap and the tool cursor from resources embedded in this assembly. If
        ''' either load fails, the message is only traced, so m_hbitmap can stay zero and m_pCursor
        ''' can stay Nothing.
        ''' </summary>
        Public Sub New()

            Try
                Dim bmp As System.Drawing.Bitmap = New System.Drawing.Bitmap(Me.GetType().Assembly.GetManifestResourceStream("Welvoto.Topoforms.IdentifyToolExtended.bmp"))
                If Not bmp Is Nothing Then
                    ' The colour of pixel (1,1) is taken as the background colour and made
                    ' transparent before the GDI handle is created.
                    bmp.MakeTransparent(bmp.GetPixel(1, 1))
                    m_hbitmap = bmp.GetHbitmap()
                End If

                m_pCursor = New System.Windows.Forms.Cursor(Me.GetType().Assembly.GetManifestResourceStream("Welvoto.Topoforms.IdentifyExtended_select.cur"))

            Catch ex As Exception
                System.Diagnostics.Trace.WriteLine(ex.Message)
            End Try

        End Sub

#Region "Interface implementation"

        ''' <summary>
        ''' Returns the GDI bitmap handle made in the constructor, or zero if loading failed.
        ''' </summary>
        Public ReadOnly Property Bitmap() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.Bitmap
            Get
                Return m_hbitmap.ToInt32()
            End Get
        End Property

        Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Caption

            Get
                Return ResMan.GetString("IDS_TLB_IDENTIFYEXTENDED_TOOL_CAPTION")
            End Get
        End Property
        Public ReadOnly Property Category() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Category
            Get

                Return ResMan.GetString("IDS_TLB_CATEGORY")
            End Get
        End Property
        ''' <summary>
        ''' The tool never shows as checked.
        ''' </summary>
        Public ReadOnly Property Checked() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Checked
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The tool is usable only while the extension reports the esriESEnabled state; any other
        ''' state disables it.
        ''' </summary>
        Public ReadOnly Property Enabled() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Enabled
            Get
                If modGlobalJALTERIA.Extension.State <> ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled Then
                    Return False
                End If
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Returns the Integer default of zero, since the getter is empty.
        ''' </summary>
        Public ReadOnly Property HelpContextID() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.HelpContextID
            Get

            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing, since the getter is empty.
        ''' </summary>
        Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.SystemUI.ICommand.HelpFile
            Get

            End Get
        End Property

        Public ReadOnly Property Message() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Message
            Get
                Return ResMan.GetString("IDS_TLB_IDENTIFYEXTENDED_TOOLGESTION_MESSAGE")
            End Get
        End Property

        ''' <summary>
        ''' The version is added after an underscore, so the command name changes when the TopoForms
        ''' version changes.
        ''' </summary>
        Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Name
            Get
                Return ResMan.GetString("IDS_TLB_IDENTIFYEXTENDED_TOOL_NAME") & "_" & Engine.App.GetTopoFormsVersion()

            End Get
        End Property

        Public Sub OnClick() Implements ESRI.ArcGIS.SystemUI.ICommand.OnClick

        End Sub

        Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.SystemUI.ICommand.OnCreate

        End Sub

        Public ReadOnly Property Tooltip() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Tooltip
            Get
                Return ResMan.GetString("IDS_TLB_IDENTIFYEXTENDED_TOOL_TOOLTIP")
            End Get
        End Property

        ''' <summary>
        ''' m_pCursor is Nothing when the constructor failed to load it; the exception that follows
        ''' is caught, and 0 is returned in that case.
        ''' </summary>
        Public ReadOnly Property Cursor() As Integer Implements ESRI.ArcGIS.SystemUI.ITool.Cursor
            Get
                Try
                    Return m_pCursor.Handle.ToInt32()
                Catch
                    Return 0
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Always lets ArcMap switch to another tool.
        ''' </summary>
        Public Function Deactivate() As Boolean Implements ESRI.ArcGIS.SystemUI.ITool.Deactivate
            Return True
        End Function

        ''' <summary>
        ''' The empty body returns False, so the tool reports that it did not handle the context
        ''' menu.
        ''' </summary>
        Public Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean Implements ESRI.ArcGIS.SystemUI.ITool.OnContextMenu

        End Function

        Public Sub OnDblClick() Implements ESRI.ArcGIS.SystemUI.ITool.OnDblClick

        End Sub

        Public Sub OnKeyDown(ByVal keyCode As Integer, ByVal Shift As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnKeyDown

        End Sub

        Public Sub OnKeyUp(ByVal keyCode As Integer, ByVal Shift As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnKeyUp

        End Sub

        ''' <summary>
        ''' Identifies the features under the click and loads the chosen one into the selected form.
        ''' The whole body sits in one Try: errors restore the earlier selection, and Finally
        ''' releases COM objects and puts back the cursor.
        ''' </summary>
        Public Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnMouseDown
            Dim pCursor As IFeatureCursor = Nothing
            Dim pFeatureLayer As IFeatureLayer = Nothing
            Dim pCurrentCursor As System.Windows.Forms.Cursor = Nothing
            Dim pMxDoc As IMxDocument = Nothing
            Dim pSelSet As ISelectionSet = Nothing
            Dim pTableSelection As ITableSelection = Nothing
            Dim pSearchEnv As IEnvelope
            Dim sLastKey As String = Nothing

            Try
                ' Saves the cursor so Finally can restore it, shows the wait cursor, and calls
                ' DoEvents so the change is painted before the search starts.
                pCurrentCursor = System.Windows.Forms.Cursor.Current
                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                System.Windows.Forms.Application.DoEvents()

                ' Déclarations
                Dim pCol As New Hashtable
                ' pCol maps each key to a copy of the feature's shape; pHash maps the same key to
                ' the FormTreeNode that owns the layer. Both paths and QueryGroupLayer fill both
                ' tables.
                Dim pHash As New Hashtable
                Dim pApp As IMxApplication

                pApp = ArcMAP
                pMxDoc = ArcMAP.Document

                Dim pSelectionEnv As SelectionEnvironment = pApp.SelectionEnvironment

                ' Converts the screen pixel to map coordinates. The point's envelope has no size
                ' yet.
                Dim pSelectPoint As IPoint = pMxDoc.ActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
                ' Expand with asRatio False grows the envelope by the converted tolerance on each
                ' side. For example, a tolerance that converts to 2 map units turns a point at
                ' (100, 50) into the square 98–102 by 48–52.
                pSearchEnv = pSelectPoint.Envelope

                ' in map units
                pSearchEnv.Expand( _
                 ConvertPixelsToMapUnits( _
                 pMxDoc.ActiveView, pSelectionEnv.SearchTolerance), _
                 ConvertPixelsToMapUnits( _
                 pMxDoc.ActiveView, pSelectionEnv.SearchTolerance), False)

                ' On recherche s'il y a un groupe de couche
                If Not HaveGroupLayer(pMxDoc) Then
                    Dim tvnColl As TreeNode = Nothing
                    ' The loop runs from Consultation to Edition, so a feature reached through
                    ' both collections keeps the Consultation node in pHash, because only the
                    ' first key is stored.
                    For enmNodeType As enmNodesType = enmNodesType.Consultation To enmNodesType.Edition


                        Select Case enmNodeType
                            Case enmNodesType.Consultation
                                tvnColl = modGlobalJALTERIA.Extension.ConsultationNode
                            Case enmNodesType.Edition
                                tvnColl = modGlobalJALTERIA.Extension.EditionNode
                        End Select

                        For Each pNode As FormTreeNode In tvnColl.Nodes
                            ' Only nodes whose dataset is a feature layer are searched; other
                            ' datasets are skipped.
                            If TypeOf (pNode.Dataset) Is IFeatureLayer Then
                                pFeatureLayer = pNode.Dataset

                                ' Can't select from an invisible layer.
                                If pFeatureLayer.Visible And pFeatureLayer.Valid Then
                                    Dim pSpatFilter As ISpatialFilter = New SpatialFilter()

                                    pSpatFilter.GeometryField = pFeatureLayer.FeatureClass.ShapeFieldName
                                    pSpatFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                                    pSpatFilter.Geometry = pSearchEnv

                                    Dim pDisplayString As IDisplayString = pFeatureLayer
                                    Dim pDisplayExp As IDisplayExpressionProperties = pDisplayString.ExpressionProperties
                                    ' -1 marks that there is no usable display field. FindField
                                    ' also returns -1 for a field name that is not found.
                                    Dim lngDispFldIdx As Integer
                                    If pFeatureLayer.DisplayField = String.Empty Then
                                        lngDispFldIdx = -1
                                    Else : lngDispFldIdx = pFeatureLayer.FeatureClass.FindField(pFeatureLayer.DisplayField)
                                    End If
                                    Dim pGeoFeatureLayer As IGeoFeatureLayer = CType(pFeatureLayer, IGeoFeatureLayer)

                                    Dim strFeatures As String   'to hold all the names of the display field of selected features
                                    ' The cursor is a recycling one, so the same feature object is
                                    ' reused for each row; ShapeCopy is stored so each table entry
                                    ' keeps its own geometry.
                                    pCursor = pGeoFeatureLayer.Search(pSpatFilter, True)
                                    Dim pFeature As IFeature = pCursor.NextFeature
                                    Do Until pFeature Is Nothing
                                        'get the value of the display field
                                        strFeatures = pDisplayString.FindDisplayString(pFeature)
                                        'if it is a blank string
                                        If strFeatures = String.Empty Then
                                            ' When the layer's display expression gives an empty
                                            ' string, the raw display field value is used instead,
                                            ' or an empty label if there is no field or the value
                                            ' is DBNull.
                                            If lngDispFldIdx = -1 Or (lngDispFldIdx <> -1 AndAlso TypeOf pFeature.Value(lngDispFldIdx) Is DBNull) Then
                                                strFeatures = ""
                                            Else : strFeatures = CStr(pFeature.Value(lngDispFldIdx))
                                            End If
                                        End If
                                        ' Key layout is layer name, label and OID joined by "|".
                                        ' For example, feature 42 labelled North in layer Parcels
                                        ' gives "Parcels|North|42", and GeKeyElement(key, 2) later
                                        ' returns "42".
                                        sLastKey = pFeatureLayer.Name & "|" & strFeatures & "|" & pFeature.OID
                                        ' Duplicate keys keep their first entry. sLastKey still
                                        ' changes on every feature, and the single-hit case
                                        ' depends on that.
                                        If pCol.ContainsKey(sLastKey) = False Then
                                            pCol.Add(sLastKey, pFeature.ShapeCopy)
                                        End If
                                        If pHash.ContainsKey(sLastKey) = False Then
                                            pHash.Add(sLastKey, pNode)
                                        End If
                                        pFeature = pCursor.NextFeature
                                    Loop
                                    ' Each layer's cursor is released as soon as its loop ends.
                                    ' Finally releases whichever cursor pCursor refers to last.
                                    If Not pCursor Is Nothing Then
                                        If Marshal.IsComObject(pCursor) Then Marshal.ReleaseComObject(pCursor)
                                    End If
                                End If
                            End If
                        Next
                    Next

                Else
                    ' Group-layer path: only top-level map layers that are visible, valid and have
                    ' a form tree node are searched. Group layers are searched through
                    ' QueryGroupLayer.
                    Dim pMap As IMap = pMxDoc.FocusMap
                    Dim lngI As Integer
                    For lngI = 0 To pMap.LayerCount - 1

                        Dim pLayer As ILayer = pMap.Layer(lngI)

                        ' Can't select from an invisible layer.
                        If pLayer.Visible And pLayer.Valid Then
                            If TypeOf pLayer Is IFeatureLayer Then
                                ' Layers that the extension does not link to a tree node are left
                                ' out of the results.
                                Dim tvnNode As FormTreeNode = modGlobalJALTERIA.Extension.GetNodeByLayer(pLayer)
                                If Not IsNothing(tvnNode) Then
                                    pFeatureLayer = pLayer

                                    Dim pSpatFilter As ISpatialFilter = New SpatialFilter()
                                    pSpatFilter.GeometryField = pFeatureLayer.FeatureClass.ShapeFieldName
                                    pSpatFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                                    pSpatFilter.Geometry = pSearchEnv

                                    Dim pDisplayString As IDisplayString = pFeatureLayer
                                    Dim pDisplayExp As IDisplayExpressionProperties = pDisplayString.ExpressionProperties
                                    Dim lngDispFldIdx As Integer
                                    If pFeatureLayer.DisplayField = String.Empty Then
                                        lngDispFldIdx = -1
                                    Else : lngDispFldIdx = pFeatureLayer.FeatureClass.FindField(pFeatureLayer.DisplayField)
                                    End If
                                    Dim pGeoFeatureLayer As IGeoFeatureLayer = CType(pFeatureLayer, IGeoFeatureLayer)

                                    Dim strFeatures As String   'to hold all the names of the display field of selected features
                                    pCursor = pGeoFeatureLayer.Search(pSpatFilter, True)
                                    Dim pFeature As IFeature = pCursor.NextFeature
                                    Do Until pFeature Is Nothing
                                        'get the value of the display field
                                        strFeatures = pDisplayString.FindDisplayString(pFeature)
                                        'if it is a blank string
                                        If strFeatures = String.Empty Then
                                            If lngDispFldIdx = -1 Or (lngDispFldIdx <> -1 AndAlso TypeOf pFeature.Value(lngDispFldIdx) Is DBNull) Then
                                                strFeatures = ""
                                            Else : strFeatures = CStr(pFeature.Value(lngDispFldIdx))
                                            End If
                                        End If
                                        sLastKey = pFeatureLayer.Name & "|" & strFeatures & "|" & pFeature.OID
                                        If pCol.ContainsKey(sLastKey) = False Then
                                            pCol.Add(sLastKey, pFeature.ShapeCopy)
                                        End If
                                        If pHash.ContainsKey(sLastKey) = False Then
                                            pHash.Add(sLastKey, tvnNode)
                                        End If
                                        pFeature = pCursor.NextFeature
                                    Loop
                                    If Not pCursor Is Nothing Then
                                        If Marshal.IsComObject(pCursor) Then Marshal.ReleaseComObject(pCursor)
                                    End If
                                End If

                            ElseIf TypeOf pLayer Is IGroupLayer Then
                                ' Passes the same two tables and sLastKey, so features in nested
                                ' layers join the same result set.
                                QueryGroupLayer(pLayer, pSearchEnv, pCol, pHash, sLastKey)
                            End If
                        End If
                    Next
                End If

                Dim strGroupName As String

                ' The number of distinct keys decides the path. With 0, both strings are cleared
                ' and the check below exits. With 1, every feature seen had the same key, so
                ' sLastKey is that key. With more, the user chooses.
                Select Case pCol.Count
                    Case 0
                        strGroupName = ""
                        sLastKey = ""
                    Case 1
                        ' Index 2 is the OID part, so "Parcels|North|42" gives "42".
                        strGroupName = GeKeyElement(sLastKey, 2)
                    Case Else
                        'we have multiple picks, let the user choose one.

                        Dim objSelected As IDictionaryEnumerator = GetSelectedObject(pCol)
                        If objSelected Is Nothing Then
                            Exit Sub
                        Else
                            strGroupName = GeKeyElement(CStr(objSelected.Key), 2)
                            sLastKey = CStr(objSelected.Key)
                        End If
                End Select


                ' Stops when nothing was found or the key had no third part.
                If strGroupName.Length = 0 Then Exit Sub

                ' The form and dataset are captured before SelectByNode. The comparison below can
                ' then tell whether the click switched to another form, and the dataset can be put
                ' back if loading is refused.
                Dim frmForm As FormClass = modGlobalJALTERIA.Extension.SelectedForm
                Dim pCurrentDataset As ESRI.ArcGIS.Geodatabase.IDataset

                'Save the current dataset
                pCurrentDataset = modGlobalJALTERIA.Extension.SelectedDataset


                Dim tvnNodeToSelect As FormTreeNode = pHash.Item(sLastKey)
                ' -----------------------
                ' Sélectionne la classe
                ' -----------------------
                modGlobalJALTERIA.Extension.SelectByNode(pHash.Item(sLastKey))


                ' Same form: loading goes ahead unless a master transaction is open with unsaved
                ' changes, in which case a message is shown and the old dataset is restored.
                ' Otherwise the row being edited is undone.
                If frmForm Is modGlobalJALTERIA.Extension.SelectedForm Then

                    If frmForm.Visible Then

                        If frmForm.ManagedTable.Dataset.InMasterTransaction And CurrentDataChangedState Then
                            'já existe uma transação a decorrer na tabela mestre e foram efectuadas alterações 
                            InfoMsgBox.Show(ResMan.GetString("ERR_OPEN_MASTER_EDITION"), GetProductNameExtended(), MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                            modGlobalJALTERIA.Extension.SelectedDataset = pCurrentDataset
                            Exit Sub
                        Else
                            frmForm.UndoRow()
                        End If

                    End If

                Else

                    ' Another form was selected while the old one is still visible, so loading is
                    ' refused and the old dataset is restored.
                    If frmForm.Visible Then
                        InfoMsgBox.Show(ResMan.GetString("ERR_OPEN_MASTER"), GetProductNameExtended(), MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                        modGlobalJALTERIA.Extension.SelectedDataset = pCurrentDataset
                        Exit Sub
                    End If
                End If


                ' Only forms whose managed table is a LayerTable are refreshed; for any other
                ' table type nothing more happens after selecting the node.
                If TypeOf (modGlobalJALTERIA.Extension.SelectedForm.ManagedTable) Is Engine.ESRI.Data.LayerTable Then
                    Dim pManTable As Engine.ESRI.Data.LayerTable = CType(modGlobalJALTERIA.Extension.SelectedForm.ManagedTable, Engine.ESRI.Data.LayerTable)
                    'Changed to create LayerTables on the current layer table instance instead of a new on by form.
                    pManTable.SetLayerTable(modGlobalJALTERIA.Extension.SelectedDataset)

                    ' The selected dataset is used as a table selection. Its current selection set
                    ' is kept in pSelSet so it can be restored if no rows load or an error occurs.
                    pTableSelection = modGlobalJALTERIA.Extension.SelectedDataset 'Cast-to-interface
                    pSelSet = pTableSelection.SelectionSet

                    pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)


                    ' Clears the map selection and the table selection, so the new selection holds
                    ' only the picked OID.
                    pMxDoc.FocusMap.ClearSelection()
                    pTableSelection.Clear()

                    ' On sélectionne l'tem
                    pTableSelection.SelectionSet.Add(CInt(Val(strGroupName)))
                    ' Raises the selection-changed notification before the view is redrawn and the
                    ' selection contents are updated.
                    pTableSelection.SelectionChanged()

                    pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
                    UpdateSelectionContentsView(pMxDoc)

                    Dim Rows() As Engine.Data.IRow
                    ' Sets the form status to Other before the managed table is filled from the
                    ' new selection.
                    CurrentFormStatus = enumFormStatus.Other
                    ' Fill reads the rows of the one-OID selection set through the managed layer
                    ' table.
                    Rows = pManTable.Fill(pTableSelection.SelectionSet)

                    ' If rows came back, they are bound to the form and ParentForm is cleared. If
                    ' none did, the previous selection set is restored and redrawn.
                    If Rows.Length > 0 Then
                        ParentForm = Nothing
                        Dim ifrm As FormClass = modGlobalJALTERIA.Extension.SelectedForm
                        ifrm.Invalidate()
                        ifrm.BindData(Rows, "")
                        ifrm.Invalidate()
                    Else
                        ' pFeatureLayer is the last feature layer searched, which may not be the
                        ' layer that holds the picked feature.
                        pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, pFeatureLayer, Nothing)
                        pTableSelection.SelectionSet = pSelSet
                        pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, pFeatureLayer, Nothing)
                        UpdateSelectionContentsView(pMxDoc)
                        System.Windows.Forms.Application.DoEvents()
                    End If
                End If
            Catch ex As Exception
                ' On any error, the previous selection set is put back (once the table selection
                ' has been read) and the selection redrawn. The error itself is swallowed.
                pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, pFeatureLayer, Nothing)
                If Not pTableSelection Is Nothing Then pTableSelection.SelectionSet = pSelSet
                pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, pFeatureLayer, Nothing)
                UpdateSelectionContentsView(pMxDoc)
                System.Windows.Forms.Application.DoEvents()
            Finally
                ' Releases the last cursor and the document reference, sets the default cursor,
                ' then restores the cursor saved at the start.
                If Not pCursor Is Nothing Then
                    If Marshal.IsComObject(pCursor) Then Marshal.ReleaseComObject(pCursor)
                End If
                System.Windows.Forms.Cursor.Current = Cursors.Default
                If Not pMxDoc Is Nothing Then
                    If Marshal.IsComObject(pMxDoc) Then Marshal.ReleaseComObject(pMxDoc)
                End If
                System.Windows.Forms.Cursor.Current = pCurrentCursor
            End Try
        End Sub

        Public Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnMouseMove

        End Sub

        Public Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnMouseUp

        End Sub

        Public Sub Refresh(ByVal hDC As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.Refresh

        End Sub

#End Region

#Region "Non Interface Procedures"

        ''' <summary>
        ''' Searches every visible, valid child of a composite layer that has a form tree node,
        ''' recursing into nested group layers, and adds hits to the shared tables. The key uses the
        ''' feature class alias as the middle part instead of the display string, but the OID stays
        ''' at index 2. Errors are rethrown to OnMouseDown's handler.
        ''' </summary>
        Private Function QueryGroupLayer(ByVal pLayer As ILayer, ByVal pEnvelope As IEnvelope, ByRef pHashShapes As Hashtable, ByRef pHashNodes As Hashtable, ByRef sLastKey As String) As Boolean
            Try
                Dim pISearchFeature As IFeatureCursor = Nothing

                Dim pCompLayer As ICompositeLayer

                pCompLayer = pLayer
                For lngJ As Integer = 0 To pCompLayer.Count - 1

                    Dim pLayerTemp As ILayer = pCompLayer.Layer(lngJ)
                    If pLayerTemp.Visible And pLayerTemp.Valid Then

                        If TypeOf pLayerTemp Is IFeatureLayer Then
                            Dim tvnNode As FormTreeNode = modGlobalJALTERIA.Extension.GetNodeByLayer(pLayerTemp)
                            If Not IsNothing(tvnNode) Then
                                Dim pFeatureLayer As IFeatureLayer = pLayerTemp

                                Dim pSpatFilter2 As ISpatialFilter = New SpatialFilter()
                                pSpatFilter2.GeometryField = pFeatureLayer.FeatureClass.ShapeFieldName
                                pSpatFilter2.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                                pSpatFilter2.Geometry = pEnvelope

                                Dim pGeoFL As IGeoFeatureLayer = pFeatureLayer ' as GeoFeatureLayer
                                Dim pFeature2 As IFeature

                                pISearchFeature = pGeoFL.Search(pSpatFilter2, True)
                                pFeature2 = pISearchFeature.NextFeature

                                Do Until pFeature2 Is Nothing
                                    ' For example, feature 7 of class alias "Road segments" in
                                    ' layer Roads gives "Roads|Road segments|7".
                                    sLastKey = pFeatureLayer.Name & "|" & pFeature2.Class.AliasName & "|" & pFeature2.OID
                                    ' Same first-entry-wins rule as OnMouseDown, so a key already
                                    ' found is not overwritten.
                                    If pHashShapes.ContainsKey(sLastKey) = False Then
                                        pHashShapes.Add(sLastKey, pFeature2.ShapeCopy)
                                    End If
                                    If pHashNodes.ContainsKey(sLastKey) = False Then
                                        pHashNodes.Add(sLastKey, tvnNode)
                                    End If
                                    pFeature2 = pISearchFeature.NextFeature
                                Loop
                                If Not pISearchFeature Is Nothing Then
                                    If Marshal.IsComObject(pISearchFeature) Then Marshal.ReleaseComObject(pISearchFeature)
                                End If
                            End If

                        ElseIf TypeOf pLayerTemp Is IGroupLayer Then
                            QueryGroupLayer(pLayerTemp, pEnvelope, pHashShapes, pHashNodes, sLastKey)
                        End If
                    End If
                Next
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Returns True as soon as any top-level layer is a group or composite layer; nested layers
        ''' are not examined. Any error gives False, which sends OnMouseDown to the tree-node path.
        ''' </summary>
        Private Function HaveGroupLayer(ByVal pMxDoc As IMxDocument) As Boolean
            Try
                Dim pMap As IMap = pMxDoc.FocusMap
                For i As Integer = 0 To pMap.LayerCount - 1
                    If TypeOf pMap.Layer(i) Is IGroupLayer Or TypeOf pMap.Layer(i) Is ICompositeLayer Then Return True
                Next
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Splits the key on "|" and returns the part at iIndex. An index beyond the parts, for
        ''' example 2 on "abc", raises an error that is caught and returned as an empty string.
        ''' </summary>
        Private Function GeKeyElement(ByVal sKey As String, ByVal iIndex As Integer) As String
            Try
                Dim asValues() As String = Split(sKey, "|")
                Return asValues(iIndex)
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Shows the picker modally, listing the shapes table. Only the OK status returns the
        ''' dialog's selected entry, whose Key is the chosen "layer|label|OID" string; any other
        ''' close returns Nothing. Errors are rethrown.
        ''' </summary>
        Private Function GetSelectedObject(ByVal pHash As Hashtable) As IDictionaryEnumerator
            Try
                Dim frmIdentify As New FormIdentifyExtended
                frmIdentify.HashTable = pHash
                frmIdentify.InitializeList()
                frmIdentify.ShowDialog()
                If frmIdentify.FormStatus = FormIdentifyExtended.enmFormStatus.ButtonOK Then
                    Return frmIdentify.SelectedObject
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Function



#End Region

    End Class
End Namespace
