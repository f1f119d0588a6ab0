' Provides a form button that acts on the bound rows and the ArcMap map according to its
' Behaviour. It can locate the rows, add them to the map selection, delete through the data
' sender, or start an interactive map step: sketching a new feature or picking an existing one. An
' interactive step arms a flag, hooks editor or active-view events, swaps the current ArcMap tool
' and sets App.CancelEvents. The matching event handler then links or rebinds the rows and
' restores the tool. Before a pick, SetSelectableLayers saves every feature layer's selectability
' and selection by name so ReSetSelectableLayers can put them back; OnClick first resets the last
' clicked button, disarming any pending step.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Data
Imports System.Runtime.InteropServices

Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Binding
Imports Welvoto.Topoforms.Engine.ESRI.Data
Imports RowEnum = Welvoto.Topoforms.Engine.Data.RowEnum

Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Location

Namespace Control
    ''' <summary>
    ''' Behaviour chooses the action. ObjectName names a table in Workspace.Dataset("") whose map
    ''' layers are used, and CommandName optionally names the ArcMap command used for sketching.
    ''' </summary>
    Public Class ESRIButton
        Inherits Button

#Region "Enumerations"

        ''' <summary>
        ''' The values are consecutive and drive the Select Case in OnClick and Reset. With None, a
        ''' click only resets the last clicked button and records this one.
        ''' </summary>
        Public Enum BehaviourType
            None = 0
            Locate = 1
            SelectOnMap = 2
            AddGraphic = 3
            DeleteGraphic = 4
            SelectGraphic = 5
        End Enum

#End Region

#Region "Member Variable Declarations"

        ''' <summary>
        ''' Filled from the ArcMap editor extension in AddGraphic and SelectGraphic. Because it is
        ''' WithEvents, assigning it hooks OnCreateFeature, which acts only while m_bCreateRelated
        ''' is set.
        ''' </summary>
        Private WithEvents m_EditorEvents As IEditEvents_Event
        ''' <summary>
        ''' Focus map view events for a pick started by SelectGraphic. Its handler acts only while
        ''' m_bReceiveEvents is True.
        ''' </summary>
        Private WithEvents m_pActiveEvents As IActiveViewEvents_Event
        ''' <summary>
        ''' A second hook on the focus map for the AddGraphic flow, so each selection handler can be
        ''' gated by its own flag.
        ''' </summary>
        Private WithEvents m_pActiveEventsOnCreate As IActiveViewEvents_Event
        ''' <summary>
        ''' Set as the last step of a successful AddGraphic and cleared in OnCreateFeature's
        ''' Finally, so only the first feature created after the click is linked to the bound row.
        ''' </summary>
        Private m_bCreateRelated As Boolean = False
        ''' <summary>
        ''' Kept apart from the base Button's behaviour, whose values mean other actions (3 =
        ''' Cancel, 5 = OK), so the form never takes this button for its OK or Cancel button.
        ''' </summary>
        Private m_esriBehaviour As BehaviourType = BehaviourType.None

        ''' <summary>
        ''' Table name looked up in Workspace.Dataset("").Tables. OnClick rejects an empty name for
        ''' AddGraphic, and SelectGraphic reports it in an information box.
        ''' </summary>
        Private m_sObjectName As String = String.Empty
        ''' <summary>
        ''' When empty, AddGraphic uses the editor's sketch tool. Otherwise it is the UID value of
        ''' the command to activate, and a name that CommandBars.Find cannot resolve raises
        ''' ERR_COMMANDNAME_NOTVALID.
        ''' </summary>
        Private m_sCommandName As String = String.Empty
        ''' <summary>
        ''' Chooses what OnCreateFeature binds after a feature is created: True binds only the new
        ''' row, False rebinds the current rows.
        ''' </summary>
        Private m_bindnewrow As Boolean = False
        ''' <summary>
        ''' Layers for ObjectName's source, filled by SelectGraphic and scanned by the selection
        ''' handler for the first one with a selection.
        ''' </summary>
        Private m_pFeatureLayers() As IFeatureLayer

        ''' <summary>
        ''' Armed as the last step of SelectGraphic and disarmed by the selection handler, Reset and
        ''' RefreshRow. It also tells Reset and RefreshRow whether a tool and layer state need
        ''' restoring.
        ''' </summary>
        Private m_bReceiveEvents As Boolean = False
        ''' <summary>
        ''' Armed by AddGraphic and cleared by the create-time selection handler and by Reset.
        ''' </summary>
        Private m_bReceiveEventsOnCreate As Boolean = False

        ''' <summary>
        ''' The tool that was active before SelectGraphic took over. The pick handler, Reset and
        ''' RefreshRow put it back; AddGraphic never saves it.
        ''' </summary>
        Private m_pPreviousCommand As Global.ESRI.ArcGIS.SystemUI.ICommand = Nothing
        ''' <summary>
        ''' Maps a layer name to its previous Selectable flag. SetSelectableLayers writes it and
        ''' ReSetSelectableLayers reads it, so layers sharing a name share one entry.
        ''' </summary>
        Private m_bPreviousSelectable As New Hashtable
        ''' <summary>
        ''' Maps a layer name to the ISelectionSet saved before the pick. The set is restored when
        ''' it is non-empty; otherwise the layer's selection is cleared.
        ''' </summary>
        Private m_pPreviousSelection As New Hashtable

#End Region

#Region "Properties"

        ''' <summary>The ESRI forms' string table (xmlESRIMASK), not the controls' one.</summary>
        Private Shared ReadOnly Property ResMan() As System.Resources.ResourceManager
            Get
                Return Global.Welvoto.Topoforms.Engine.ESRI.Mask.modGlobal.ResMan
            End Get
        End Property

        <Description("Behaviour"), Category("TopoForms")> _
        Public Property Behaviour() As BehaviourType
            Get
                Return m_esriBehaviour
            End Get
            Set(ByVal Value As BehaviourType)
                m_esriBehaviour = Value
            End Set
        End Property

        <Category("TopoForms"), Description("ObjectName")> _
        Public Property ObjectName() As String
            Get
                Return m_sObjectName
            End Get
            Set(ByVal Value As String)
                m_sObjectName = Value
            End Set
        End Property

        <Category("TopoForms"), Description("CommandName")> _
        Public Property CommandName() As String
            Get
                Return m_sCommandName
            End Get
            Set(ByVal Value As String)
                m_sCommandName = Value
            End Set
        End Property

        <Category("TopoForms"), Description("BindNewRow")> _
        Public Property BindNewRow() As Boolean
            Get
                Return m_bindnewrow
            End Get
            Set(ByVal Value As Boolean)
                m_bindnewrow = Value
            End Set
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Disarms a pending map step. For AddGraphic it drops both flags and clears the current
        ''' tool without restoring an earlier one. For SelectGraphic it acts only while a pick is
        ''' still pending, restoring the saved tool and layer states. Other behaviours have nothing
        ''' to undo.
        ''' </summary>
        Public Overrides Sub Reset()

            Select Case Behaviour
                Case BehaviourType.AddGraphic
                    m_bReceiveEventsOnCreate = False
                    m_bCreateRelated = False
                    ArcMap.CurrentTool = Nothing
                    ' Undoes the App.CancelEvents = True set when the step was armed.
                    App.CancelEvents = False
                Case BehaviourType.SelectGraphic
                    If m_bReceiveEvents Then
                        m_bReceiveEvents = False
                        ArcMap.CurrentTool = m_pPreviousCommand
                        App.CancelEvents = False
                        ReSetSelectableLayers()
                    End If
            End Select


        End Sub

        ''' <summary>
        ''' Performs the same undo as Reset's SelectGraphic branch, but whatever the Behaviour. An
        ''' armed AddGraphic step is left as it is, because only m_bReceiveEvents is checked.
        ''' </summary>
        Public Overrides Sub RefreshRow()

            If m_bReceiveEvents Then
                m_bReceiveEvents = False
                ArcMap.CurrentTool = m_pPreviousCommand
                App.CancelEvents = False
                ReSetSelectableLayers()
            End If

        End Sub

        ''' <summary>
        ''' Resets the previously clicked button first, so only one map step is armed at a time,
        ''' then dispatches on Behaviour. An AppException is shown with the button text as caption,
        ''' and any other exception is wrapped as an unexpected error. Finally restores the default
        ''' cursor on every path, including the early exit for None.
        ''' </summary>
        Protected Overrides Sub OnClick(ByVal e As EventArgs)
            ' Starts False and is passed to DeleteRow; it is not read afterwards.
            Dim bDelete As Boolean = False
            'reset last clicked button
            If Not LastButtonClicked Is Nothing Then
                LastButtonClicked.Reset()
            End If

            ' Recorded even for None, so the next click on a button still resets this one.
            LastButtonClicked = Me


            Cursor.Current = Cursors.WaitCursor
            Try
                Select Case Behaviour
                    Case BehaviourType.None
                        Exit Sub
                    Case BehaviourType.Locate
                        ' A data sender takes precedence. Otherwise the first bound row is used,
                        ' and its runtime type decides which Locate runs. With no rows nothing
                        ' happens, unlike SelectOnMap, which reports INF_NOTHING_TO_LOCATE.
                        If Not m_pDataSender Is Nothing Then
                            Call m_pDataSender.Locate()
                        Else
                            If m_pRows.Length > 0 Then
                                ' RowEnum is tested first. A first element that matches none of
                                ' the three types is skipped without a message.
                                If TypeOf m_pRows.GetValue(0) Is RowEnum Then
                                    CType(m_pRows.GetValue(0), RowEnum).Locate()
                                ElseIf TypeOf m_pRows.GetValue(0) Is ESRI.Data.IRow Then
                                    CType(m_pRows.GetValue(0), ESRI.Data.IRow).Locate()
                                ElseIf TypeOf m_pRows.GetValue(0) Is Engine.Data.IRow Then
                                    m_pRows(0).Locate()
                                End If
                            End If
                        End If
                    Case BehaviourType.SelectOnMap
                        If Not m_pDataSender Is Nothing Then
                            m_pDataSender.AddToSelection()
                        Else
                            If m_pRows.Length > 0 Then
                                ' Anything that is not a RowEnum is cast to ESRI.Data.IRow. Any
                                ' other type raises InvalidCastException, which the general catch
                                ' reports as an unexpected error.
                                If TypeOf m_pRows.GetValue(0) Is RowEnum Then
                                    CType(m_pRows.GetValue(0), RowEnum).AddToSelection()
                                Else
                                    CType(m_pRows.GetValue(0), ESRI.Data.IRow).AddToSelection()
                                End If
                            Else
                                Throw New AppException(ResMan.GetString("INF_NOTHING_TO_LOCATE"))
                            End If
                        End If
                    Case BehaviourType.AddGraphic
                        ' The name is checked here rather than in AddGraphic, so an empty name
                        ' never hooks editor events.
                        If m_sObjectName = String.Empty Then
                            Throw New AppException(ResMan.GetString("ERR_OBJECTNAME_EMPTY"))
                        Else
                            Call AddGraphic()
                        End If
                    Case BehaviourType.DeleteGraphic
                        Call m_pDataSender.DeleteRow(bDelete)
                    Case BehaviourType.SelectGraphic
                        ' SelectGraphic reports an empty object name itself through an information
                        ' box instead of throwing.
                        Call SelectGraphic()
                End Select
            Catch ex As AppException
                ex.ShowMsg(Text)
            Catch ex As Exception
                Dim appex As New AppException(ex, ResMan.GetString("ERR_UNEXPECTED_ERROR"))
                appex.ShowMsg(Text)
            Finally
                Cursor.Current = Cursors.Default
            End Try

        End Sub

        ''' <summary>
        ''' Every behaviour is tested by equality: the values are consecutive, not bit flags, so a
        ''' mask would match others (5 And 1 = 1), and any value And 0 equals 0.
        ''' </summary>
        Public Function IsBehaviour(ByVal behaviourToTest As BehaviourType) As Boolean
            ' Both branches compare for equality, so the result equals Behaviour = behaviourToTest
            ' in every case.
            If behaviourToTest = BehaviourType.None Then
                Return Behaviour = BehaviourType.None
            Else
                Return Behaviour = behaviourToTest
            End If
        End Function

        ''' <summary>
        ''' Runs once for each pick armed by SelectGraphic. It finds the first layer in
        ''' m_pFeatureLayers that has a selected feature and reports ERR_NOTHING_SELECTED if there
        ''' is none. Otherwise it makes this button's form App.ParentForm and asks the data sender
        ''' to rebind m_pRows. The selected features are only checked for existence, not passed on.
        ''' </summary>
        Private Sub m_pActiveEvents_SelectionChanged() Handles m_pActiveEvents.SelectionChanged
            'Permet de sélectionner depuis la carte
            If Not m_bReceiveEvents Then Exit Sub

            If m_pDataSender Is Nothing Then Exit Sub
            ' Cleared before the rebind and the restore, so the selection changes they raise
            ' return at the gate instead of running this again.
            m_bReceiveEvents = False

            Dim pMxDocument As IMxDocument

            pMxDocument = CType(ArcMap.Document, IMxDocument)

            Try
                Dim pFeatureSelection As Global.ESRI.ArcGIS.Carto.IFeatureSelection
                Dim i As Integer
                ' -1 means no layer had a selection. j records the first index that did, but is
                ' only compared with -1.
                Dim j As Integer = -1
                For i = 0 To m_pFeatureLayers.Length - 1
                    pFeatureSelection = m_pFeatureLayers(i)
                    If pFeatureSelection.SelectionSet.Count > 0 Then
                        j = i
                        Exit For
                    End If
                Next
                If j = -1 Then Throw New AppException(ResMan.GetString("ERR_NOTHING_SELECTED"))
                App.ParentForm = Me.FindForm
                m_pDataSender.BindData(m_pRows, "")
            Catch ex As AppException
                ex.ShowMsg(ResMan.GetString("INF_OBJECTNAME_SELECTION"))
            Catch ex As Exception
                Dim Appex As New AppException(ex, ResMan.GetString("ERR_OBJECTNAME_SELECTION"))
                Appex.ShowMsg(ResMan.GetString("INF_OBJECTNAME_SELECTION"))
            Finally
                ' Runs even after an error, so a failed pick still gives back layer selectability,
                ' the saved selections and the previous tool.
                ReSetSelectableLayers()
                ArcMap.CurrentTool = m_pPreviousCommand
                pMxDocument.UpdateContents()
                ' Releases the COM wrapper for the document fetched at the start. The same release
                ' ends every method here that fetches ArcMap.Document.
                If Not pMxDocument Is Nothing AndAlso Marshal.IsComObject(pMxDocument) Then
                    Call Marshal.ReleaseComObject(pMxDocument)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Handles the first focus-map selection change after AddGraphic armed it. It adds the
        ''' first bound row to the map selection, then clears the selection of the ObjectName layer
        ''' found by GetLayer. Errors are shown, not thrown. The flag is cleared again in Finally,
        ''' so a failure cannot leave it armed.
        ''' </summary>
        Private Sub m_pActiveEventsOnCreate_SelectionChanged() Handles m_pActiveEventsOnCreate.SelectionChanged

            If Not m_bReceiveEventsOnCreate Then Exit Sub

            Dim pMxDocument As IMxDocument

            pMxDocument = CType(ArcMap.Document, IMxDocument)

            Try

                ' Cleared before AddToSelection and Clear, which can change the map selection and
                ' raise this event again.
                m_bReceiveEventsOnCreate = False

                ' An empty m_pRows makes GetValue(0) throw here, and the general catch shows the
                ' error.
                If TypeOf m_pRows.GetValue(0) Is RowEnum Then
                    CType(m_pRows.GetValue(0), RowEnum).AddToSelection()
                Else
                    CType(m_pRows.GetValue(0), ESRI.Data.IRow).AddToSelection()
                End If

                Dim pTable As ESRI.Data.ITable
                pTable = Workspace.Dataset("").Tables(m_sObjectName)

                Dim pFeatureLayer As Global.ESRI.ArcGIS.Carto.IFeatureLayer
                pFeatureLayer = GetLayer(pTable.SourceName)

                Dim pFeatureSelection As Global.ESRI.ArcGIS.Carto.IFeatureSelection
                pFeatureSelection = pFeatureLayer

                pFeatureSelection.Clear()
            Catch ex As AppException
                ex.ShowMsg(ResMan.GetString("INF_OBJECTNAME_SELECTION"))
            Catch ex As Exception
                Dim Appex As New AppException(ex, ResMan.GetString("ERR_OBJECTNAME_SELECTION"))
                Appex.ShowMsg(ResMan.GetString("INF_OBJECTNAME_SELECTION"))
            Finally

                pMxDocument.UpdateContents()

                m_bReceiveEventsOnCreate = False
                If Not pMxDocument Is Nothing AndAlso Marshal.IsComObject(pMxDocument) Then
                    Call Marshal.ReleaseComObject(pMxDocument)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Links the first feature created after AddGraphic to the bound rows. It is ignored unless
        ''' armed and given a geodatabase row. The feature is loaded into the ObjectName table with
        ''' its unique columns filled, then marked as added in the transaction and related to
        ''' m_pRows(0). Afterwards either the new row or the current rows are rebound, according to
        ''' BindNewRow. Finally always disarms, clears the current tool and leaves App.CancelEvents
        ''' True.
        ''' </summary>
        Private Sub m_EditorEvents_OnCreateFeature(ByVal obj As Global.ESRI.ArcGIS.Geodatabase.IObject) Handles m_EditorEvents.OnCreateFeature
            If Not m_bCreateRelated Then Exit Sub
            If Not obj Is Nothing Then
                If Not TypeOf obj Is Global.ESRI.ArcGIS.Geodatabase.IRow Then Exit Sub 'Considérer cet événement seulement pour les géométries
                Cursor.Current = Cursors.WaitCursor
                Dim pRow As Global.ESRI.ArcGIS.Geodatabase.IRow
                Try
                    pRow = obj

                    Dim pTable As ESRI.Data.ITable
                    pTable = Workspace.Dataset("").Tables(m_sObjectName)

                    ' The %0 placeholder in the message text is replaced with the object name.
                    If pTable Is Nothing Then Throw New AppException(ResMan.GetString("ERR_OBJECTNAME_NOTVALID").Replace("%0", m_sObjectName))

                    Dim pNewRow As ESRI.Data.IRow

                    ' pTable is passed where a LayerTable is expected, so the conversion happens
                    ' at run time. A table of another type fails into the general catch.
                    pNewRow = UpdateUniqueNumbers(pTable, obj)

                    If pNewRow Is Nothing Then Throw New AppException(ResMan.GetString("ERR_LOAD_NEWROW").Replace("%0", m_sObjectName))

                    pNewRow.AddedInTransaction = True

                    ' A row-create handler, when present, decides the relation itself. Otherwise
                    ' the new row is linked through the bound table's relations whose other table
                    ' has the new row's table name.
                    If Not m_pRowCreate Is Nothing Then
                        m_pRowCreate.UpdateRelation(m_pRows(0), pNewRow)
                    Else
                        Dim pDataTable As DataTable = m_pRows(0).Table

                        ' Parent case: the bound row takes the new row as its parent, through the
                        ' first relation that matches by table name only.
                        For Each relparent As Engine.Data.Relation In pDataTable.ParentRelations
                            If relparent.ParentTable.TableName = DirectCast(pNewRow, ESRI.Data.IRow).Table.Name Then
                                m_pRows(0).SetParent(pNewRow, relparent.Name)
                                Exit For
                            End If
                        Next
                        ' Child case: one child per relation is assumed. Any previous child is
                        ' detached and saved with Update(False) before the new row becomes the
                        ' child, and the bound row is marked dirty. Both loops run, so a table
                        ' related both ways gets both links.
                        For Each relchild As Engine.Data.Relation In pDataTable.ChildRelations
                            If relchild.ChildTable.TableName = DirectCast(pNewRow, ESRI.Data.IRow).Table.Name Then
                                Dim previousChild As Engine.Data.IRow = m_pRows(0).GetChildRow(relchild.Name)
                                If Not previousChild Is Nothing Then
                                    previousChild.SetParent(Nothing, relchild.Name)
                                    previousChild.Update(False)
                                End If
                                DirectCast(pNewRow, ESRI.Data.IRow).SetParent(m_pRows(0), relchild.Name)
                                m_pRows(0).Dirty = True
                                Exit For
                            End If
                        Next
                    End If

                    If m_bindnewrow Then
                        m_pDataSender.BindNewData(New Engine.Data.IRow() {pNewRow})
                    Else
                        m_pDataSender.BindData(m_pRows, "")
                    End If
                Catch ex As AppException
                    ex.ShowMsg(ResMan.GetString("INF_OBJECTNAME_CREATE"))
                Catch ex As Exception
                    Dim Appex As New AppException(ex, ResMan.GetString("ERR_OBJECTNAME_CREATE"))
                    Appex.ShowMsg(ResMan.GetString("INF_OBJECTNAME_SELECTION"))
                Finally
                    m_bCreateRelated = False
                    ArcMap.CurrentTool = Nothing
                    ' Leaves App.CancelEvents True, whereas Reset sets it back to False.
                    App.CancelEvents = True
                    Cursor.Current = Cursors.Default
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Loads the new geodatabase row into pLayerTable and makes its unique columns agree with
        ''' the loaded row. If any unique column is null in the feature, the loaded values are
        ''' copied into the feature; otherwise each unique column is regenerated and written back.
        ''' Returns the loaded row, or Nothing when LoadData yields none; non-AppException errors
        ''' are wrapped.
        ''' </summary>
        Private Function UpdateUniqueNumbers(ByVal pLayerTable As LayerTable, ByVal pOID As Global.ESRI.ArcGIS.Geodatabase.IObject) As Engine.ESRI.Data.Row
            Try
                Dim pNewrow As Global.ESRI.ArcGIS.Geodatabase.IRow
                Dim pColumn As Engine.Data.IColumn
                Dim bNullCol As Boolean

                pNewrow = pOID
                bNullCol = False

                For Each pColumn In pLayerTable.Columns
                    ' Stops at the first unique column that the new feature left null. FindField
                    ' returns -1 for a name it cannot find.
                    If pColumn.IsUnique AndAlso TypeOf pNewrow.Value(pNewrow.Fields.FindField(pColumn.ColumnName)) Is DBNull Then
                        bNullCol = True
                        Exit For
                    End If
                Next pColumn

                Dim pRow As Engine.ESRI.Data.Row
                Dim i As Integer
                Dim oCol As Object

                pRow = CType(pLayerTable.LoadData(pNewrow, False, False), Engine.ESRI.Data.Row)
                If pRow Is Nothing Then Return Nothing

                ' Example: with unique columns A and B and A null in the feature, bNullCol is
                ' True. Both A and B then take whatever LoadData put in the loaded row, and
                ' GenerateValue is never called.
                If bNullCol Then
                    For Each pColumn In pLayerTable.Columns
                        If pColumn.IsUnique Then
                            i = pNewrow.Table.Fields.FindField(pColumn.ColumnName)
                            pNewrow.Value(i) = pRow.Item(pColumn.ColumnName)
                        End If
                    Next pColumn
                Else
                    For Each pColumn In pLayerTable.Columns
                        If pColumn.IsUnique Then
                            oCol = pRow.Item(pColumn.ColumnName)
                            ' Nulled before GenerateValue so it produces a fresh value. Example:
                            ' if the loaded value is 12 and GenerateValue sets 15, then 15 goes to
                            ' both rows; if it leaves DBNull, 12 is put back and written.
                            pRow.Item(pColumn.ColumnName) = DBNull.Value
                            pColumn.GenerateValue(pRow)
                            If TypeOf pRow.Item(pColumn.ColumnName) Is DBNull Then pRow.Item(pColumn.ColumnName) = oCol
                            ' The field index is looked up on the feature's table, so column names
                            ' must match geodatabase field names.
                            i = pNewrow.Table.Fields.FindField(pColumn.ColumnName)
                            pNewrow.Value(i) = pRow.Item(pColumn.ColumnName)
                        End If
                    Next pColumn
                End If

                Return pRow

            Catch ex As AppException
                Throw ex
            Catch ex As Exception
                Throw New AppException(ex)
            End Try

        End Function
        ''' <summary>
        ''' Arms a feature sketch for ObjectName. It hooks editor events, arms the create-time
        ''' selection handler and resolves the table and its map layer. Then it activates
        ''' CommandName or the default sketch tool, selects the first edit template whose layer name
        ''' matches, and finally sets m_bCreateRelated so OnCreateFeature acts. Errors are rethrown
        ''' as AppException for OnClick to show.
        ''' </summary>
        Private Sub AddGraphic()
            Dim pMxDocument As IMxDocument
            pMxDocument = CType(ArcMap.Document, IMxDocument)
            Try
                Dim pFeatureClass As Global.ESRI.ArcGIS.Geodatabase.IDataset
                Dim pEditLayers2 As IEditLayers
                Dim pUID As Global.ESRI.ArcGIS.esriSystem.UID
                Dim pTable As ESRI.Data.ITable
                Dim pFeatureLayer As Global.ESRI.ArcGIS.Carto.IFeatureLayer
                Dim pCommand As Global.ESRI.ArcGIS.SystemUI.ICommand
                Dim pEditor3 As IEditor3
                Dim pUid2 As Global.ESRI.ArcGIS.esriSystem.UID
                Dim i As Integer

                pUID = New Global.ESRI.ArcGIS.esriSystem.UIDClass
                pUID.Value = "esriEditor.Editor"
                pEditor3 = ArcMap.FindExtensionByCLSID(pUID)

                ' Assigning the WithEvents field subscribes to editor events. The conversion to
                ' IEditLayers gives Nothing when no editor extension was found, and the method
                ' then returns quietly.
                m_EditorEvents = pEditor3
                pEditLayers2 = m_EditorEvents
                If pEditLayers2 Is Nothing Then Exit Sub


                'instead of Monitor OnSelectionChanged
                m_pActiveEventsOnCreate = CType(CType(ArcMap.Document, IMxDocument).FocusMap, IActiveViewEvents_Event)
                ' Armed before the checks below, so it stays set if a later check exits or throws,
                ' until Reset or the handler clears it.
                m_bReceiveEventsOnCreate = True

                pTable = Workspace.Dataset("").Tables(m_sObjectName)
                If pTable Is Nothing Then Throw New AppException(ResMan.GetString("ERR_OBJECTNAME_NOTVALID").Replace("%0", m_sObjectName))

                pFeatureLayer = GetLayer(pTable.SourceName)
                If pFeatureLayer Is Nothing Then Throw New AppException(ResMan.GetString("ERR_OBJECTNAME_NOTLOADED").Replace("%0", m_sObjectName))

                If pFeatureLayer.FeatureClass Is Nothing Then Throw New AppException(ResMan.GetString("ERR_OBJECTNAME_NOTVALID").Replace("%0", m_sObjectName))

                pFeatureClass = pFeatureLayer.FeatureClass
                ' Route event sources end the method before the tool changes, leaving
                ' m_bCreateRelated False.
                If TypeOf pFeatureClass Is IRouteEventSource Then Exit Sub

                pUid2 = New Global.ESRI.ArcGIS.esriSystem.UIDClass

                If m_sCommandName = String.Empty Then
                    pUid2.Value = "esriEditor.SketchTool" 'IEditSketchTool
                    ' default ArcMap "Sketch Tool" for EditFeature
                    pCommand = ArcMap.Document.CommandBars.Find(pUid2, False, False)
                Else
                    pUid2.Value = m_sCommandName
                    pCommand = ArcMap.Document.CommandBars.Find(pUid2, False, False)
                    If pCommand Is Nothing Then Throw New AppException(ResMan.GetString("ERR_COMMANDNAME_NOTVALID").Replace("%0", m_sCommandName))
                End If

                ' The tool in use before is not saved, so a later Reset leaves no tool active.
                ArcMap.CurrentTool = Nothing
                ArcMap.CurrentTool = pCommand
                App.CancelEvents = True

                ' With no template on a layer of the same name, the editor's current template
                ' stays as it was.
                For i = 0 To pEditor3.TemplateCount - 1
                    Dim pEditTemplate As Global.ESRI.ArcGIS.Carto.IEditTemplate
                    pEditTemplate = pEditor3.Template(i)

                    If pEditTemplate.Layer.Name = pFeatureLayer.Name Then
                        pEditor3.CurrentTemplate = pEditTemplate
                        Exit For
                    End If
                Next i

                ' Set last, so OnCreateFeature acts only when every step above has succeeded.
                m_bCreateRelated = True
            Catch ex As AppException
                Throw (ex)
            Catch ex As Exception
                Throw New AppException(ex, ResMan.GetString("ERR_ADD_GRAPHIC").Replace("%0", m_sObjectName))
            Finally
                If Not pMxDocument Is Nothing AndAlso Marshal.IsComObject(pMxDocument) Then
                    Call Marshal.ReleaseComObject(pMxDocument)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Arms a pick of an existing ObjectName feature on the map. An empty name, no matching
        ''' layers, or only hidden layers are reported in information boxes and end the method
        ''' without arming; a missing table throws. Otherwise every feature layer is saved and made
        ''' unselectable, and the ObjectName layers are made selectable. View events are hooked, the
        ''' current tool is saved and swapped for the select-features tool, and m_bReceiveEvents is
        ''' set last.
        ''' </summary>
        Private Sub SelectGraphic()
            If m_sObjectName = String.Empty Then
                App.InfoMsgBox.Show(ResMan.GetString("ERR_OBJECTNAME_EMPTY"), ResMan.GetString("INF_OBJECTNAME_CREATE"), MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                Exit Sub
            End If

            Dim pMxDocument As IMxDocument

            pMxDocument = CType(ArcMap.Document, IMxDocument)

            Try

                Dim pUID As Global.ESRI.ArcGIS.esriSystem.UID
                pUID = New Global.ESRI.ArcGIS.esriSystem.UIDClass
                pUID.Value = "esriEditor.Editor"

                m_EditorEvents = ArcMap.FindExtensionByCLSID(pUID)
                Dim pEditLayers2 As IEditLayers
                pEditLayers2 = m_EditorEvents
                If pEditLayers2 Is Nothing Then Exit Sub

                Dim pTable As ESRI.Data.ITable
                pTable = Workspace.Dataset("").Tables(m_sObjectName)

                If pTable Is Nothing Then Throw New AppException(ResMan.GetString("ERR_OBJECTNAME_NOTVALID").Replace("%0", m_sObjectName))

                m_pFeatureLayers = GetLayers(pTable.SourceName)

                If m_pFeatureLayers.Length = 0 Then
                    App.InfoMsgBox.Show(ResMan.GetString("ERR_OBJECTNAME_NOTLOADED").Replace("%0", m_sObjectName), ResMan.GetString("INF_OBJECTNAME_SELECTION"), MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                    Exit Sub
                End If

                Dim bFound As Boolean = False
                Dim i As Integer

                ' One visible layer is enough; the loop runs to the end, but only the flag
                ' matters.
                For i = 0 To m_pFeatureLayers.Length - 1
                    If m_pFeatureLayers(i).Visible = True Then
                        bFound = True
                    End If
                Next

                If Not bFound Then
                    App.InfoMsgBox.Show(ResMan.GetString("ERR_LAYER_NOTVISIBLE").Replace("%0", m_sObjectName), ResMan.GetString("INF_OBJECTNAME_SELECTION"), MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                    Exit Sub
                End If

                'Make all the loaded layers not selectable
                SetSelectableLayers(False)

                ' Runs after SetSelectableLayers(False) has saved and disabled every feature
                ' layer, so only the ObjectName layers accept the pick. Hidden ones among them
                ' become selectable too.
                For i = 0 To m_pFeatureLayers.Length - 1
                    'Make the subject layer selectable
                    m_pFeatureLayers(i).Selectable = True
                Next i

                'instead of Monitor OnSelectionChanged
                m_pActiveEvents = CType(CType(ArcMap.Document, IMxDocument).FocusMap, IActiveViewEvents_Event)

                ' set Selection tool as current 
                m_pPreviousCommand = ArcMap.CurrentTool
                ' m_pPreviousCommand, saved just before, is what the handler, Reset and RefreshRow
                ' put back.
                ArcMap.CurrentTool = Nothing

                Dim pUID2 As Global.ESRI.ArcGIS.esriSystem.UID
                pUID2 = New Global.ESRI.ArcGIS.esriSystem.UIDClass
                ' The select-features tool is found by its ProgID. If Find returns Nothing, no
                ' tool is active.
                pUID2.Value = "esriCore.SelectFeaturesTool"
                ArcMap.CurrentTool = ArcMap.Document.CommandBars.Find(pUID2, False, False)

                App.CancelEvents = True

                pMxDocument.UpdateContents()

                ' Shows the prompt in the first status-bar pane, with the object name appended.
                ArcMap.StatusBar.Message(0) = "Sélectionner un " & m_sObjectName
                ' Armed last, so selection changes caused by the steps above do not reach the
                ' handler.
                m_bReceiveEvents = True
            Catch ex As AppException
                Throw (ex)
            Catch ex As Exception
                Throw New AppException(ex, ResMan.GetString("ERR_ADD_GRAPHIC").Replace("%0", m_sObjectName))
            Finally

                If Not pMxDocument Is Nothing AndAlso Marshal.IsComObject(pMxDocument) Then
                    Call Marshal.ReleaseComObject(pMxDocument)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Walks the focus map's feature layers. For each one it records the Selectable flag and
        ''' the current selection set under the layer name, then sets Selectable to bSelectable.
        ''' Nothing is recorded when the map has no layers, and errors are wrapped as
        ''' ERR_SET_SELECTABLE.
        ''' </summary>
        Private Sub SetSelectableLayers(ByVal bSelectable As Boolean)
            Dim pMxDocument As IMxDocument
            pMxDocument = CType(ArcMap.Document, IMxDocument)
            Try
                If pMxDocument.FocusMap.LayerCount > 0 Then
                    Dim pEnumLayer As IEnumLayer
                    Dim pFeatureLayer As IFeatureLayer
                    Dim pFeatureSelection As IFeatureSelection
                    Dim pUID As Global.ESRI.ArcGIS.esriSystem.UID
                    Dim i As Integer
                    i = 0

                    pUID = New UID
                    ' The UID limits Layers to the layer type it identifies, and True includes
                    ' layers nested in group layers. ReSetSelectableLayers uses the same filter,
                    ' so both walk the same layers.
                    pUID.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}"
                    pEnumLayer = pMxDocument.FocusMap.Layers(pUID, True)
                    pEnumLayer.Reset()
                    pFeatureLayer = pEnumLayer.Next
                    While Not pFeatureLayer Is Nothing
                        m_bPreviousSelectable.Item(pFeatureLayer.Name) = pFeatureLayer.Selectable
                        pFeatureSelection = pFeatureLayer
                        m_pPreviousSelection.Item(pFeatureLayer.Name) = pFeatureSelection.SelectionSet
                        pFeatureLayer.Selectable = bSelectable
                        pFeatureLayer = pEnumLayer.Next
                    End While
                End If

                pMxDocument.UpdateContents()

            Catch ex As Exception
                Throw New AppException(ex, ResMan.GetString("ERR_SET_SELECTABLE"))
            Finally
                If Not pMxDocument Is Nothing AndAlso Marshal.IsComObject(pMxDocument) Then
                    Call Marshal.ReleaseComObject(pMxDocument)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Reverses SetSelectableLayers. For each feature layer it restores the recorded Selectable
        ''' flag, restores the recorded selection set when that set has at least one feature or
        ''' otherwise clears the selection, and then signals SelectionChanged. The selection drawing
        ''' phase is refreshed before and after, and the table of contents is updated.
        ''' </summary>
        Private Sub ReSetSelectableLayers()
            Dim pMxDocument As IMxDocument
            pMxDocument = CType(ArcMap.Document, IMxDocument)
            Try
                If pMxDocument.FocusMap.LayerCount > 0 Then

                    Dim pActiveView As IActiveView
                    pActiveView = pMxDocument.ActiveView
                    pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)


                    Dim pEnumLayer As IEnumLayer
                    Dim pFeatureLayer As IFeatureLayer
                    Dim pFeatureSelection As IFeatureSelection
                    Dim pUID As Global.ESRI.ArcGIS.esriSystem.UID
                    Dim i As Integer
                    i = 0

                    pUID = New UID
                    pUID.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}"
                    pEnumLayer = pMxDocument.FocusMap.Layers(pUID, True)
                    pEnumLayer.Reset()
                    pFeatureLayer = pEnumLayer.Next
                    While Not pFeatureLayer Is Nothing
                        ' A layer with no recorded entry gives Nothing, which CBool turns into
                        ' False, so a layer added since the save becomes unselectable.
                        pFeatureLayer.Selectable = CBool(m_bPreviousSelectable.Item(pFeatureLayer.Name))
                        pFeatureSelection = pFeatureLayer
                        Dim pSelectionSet As ISelectionSet
                        pSelectionSet = CType(m_pPreviousSelection.Item(pFeatureLayer.Name), ISelectionSet)
                        If Not pSelectionSet Is Nothing AndAlso pSelectionSet.Count > 0 Then
                            pFeatureSelection.SelectionSet = pSelectionSet
                        Else
                            pFeatureSelection.Clear()
                        End If
                        ' All three callers clear m_bReceiveEvents before calling this, so these
                        ' notifications do not restart the pick handler.
                        pFeatureSelection.SelectionChanged()
                        pFeatureLayer = pEnumLayer.Next
                    End While

                    pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
                    pMxDocument.UpdateContents()
                End If

            Catch ex As Exception
                Throw New AppException(ex, ResMan.GetString("ERR_SET_SELECTABLE"))
            Finally
                If Not pMxDocument Is Nothing AndAlso Marshal.IsComObject(pMxDocument) Then
                    Call Marshal.ReleaseComObject(pMxDocument)
                End If
            End Try
        End Sub

#End Region

    End Class

End Namespace
