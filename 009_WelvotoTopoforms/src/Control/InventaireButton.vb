' Runs one of several workflows from a form button, chosen by its Behaviour value: linking trees
' to UG rows, linking UG rows to an intervention, and building or updating the
' PLANNING_INTERVENTION rows of each link. SetValueFromMap, AttachArbre and AttachUG start a
' two-step map pick. The first step saves the current tool and each feature layer's selectability
' and selection, then arms m_bReceiveEvents. The active view's SelectionChanged handler does the
' second step and restores that saved state, while Reset and RefreshRow cancel a pick still
' pending. Every other behaviour works at once on the form's list views or on m_pRows(0). The
' validating behaviours build planning rows, then call the base OnClick with Behaviour switched
' for the duration of the call.
Option Strict Off
Option Explicit On
Imports Welvoto.Topoforms.Engine
Imports Welvoto.Topoforms.Engine.Mask
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.ESRI.Mask
Imports Welvoto.Topoforms.Engine.ESRI.Data
Imports ESRI.ArcGIS.esriSystem
Imports Welvoto.Topoforms.Engine.Binding
Imports Welvoto.Topoforms.Engine.Data
Imports ESRI.ArcGIS.Geometry
Imports System.Windows.Forms
Imports Welvoto.Topoforms.Engine.Control
Imports Welvoto.Topoforms.Engine.Control.ListView
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Namespace Control
''' <summary>
''' One instance holds one pick at a time: m_bReceiveEvents, m_pFeatureLayers, m_pPreviousCommand
''' and the two Hashtables are shared by SetValueFromMap, SelectionChanged, Reset and RefreshRow,
''' and are overwritten by the next pick.
''' </summary>
Public Class InventaireButton
    Inherits Welvoto.Topoforms.Engine.Control.Button

    ''' <summary>
    ''' Members take consecutive values from 0 to 14, not single bits, so a combined value built
    ''' with Or, as SuiviIntervention does, matches no member of the Select Case blocks in this
    ''' class.
    ''' </summary>
    Public Enum BehaviourType
        None = 0
        SetValueFromMap
        DetachArbre
        AttachArbre
        AttachUG
        DetachUG
        SelectUGFromSelection
        ValiderIntervention
        SuiviIntervention
        RealiserSelection
        AbandonnerSelection
        RealiserTout
        AbandonnerTout
        ValiderSuivi
        ValiderArbre
    End Enum

    ''' <summary>
    ''' Holds the editor extension found in SetValueFromMap; the same object is then cast to
    ''' IEditLayers, and the pick is abandoned silently when that cast yields Nothing.
    ''' </summary>
    Private WithEvents m_EditorEvents As ESRI.ArcGIS.Editor.IEditEvents_Event
    ''' <summary>
    ''' Set in SetValueFromMap to the focus map's active view events, so that SelectionChanged fires
    ''' for every selection change on that map; the handler itself filters on m_bReceiveEvents.
    ''' </summary>
    Private WithEvents m_pActiveEvents As IActiveViewEvents_Event

    ''' <summary>
    ''' Name of the configured table to pick from; it is looked up in Workspace.Dataset(""), and
    ''' that table's SourceName is used to find the map layers.
    ''' </summary>
    Private m_sObjectName As String = String.Empty
    Private m_sCommandName As String = String.Empty
    Private m_sColumn_ToUpdate As String = String.Empty
    Private m_sExpression As String = String.Empty

    ''' <summary>
    ''' The layers found for m_sObjectName in the last SetValueFromMap; SelectionChanged scans them
    ''' in order and takes the first one that has a non-empty selection.
    ''' </summary>
    Private m_pFeatureLayers() As IFeatureLayer
    ''' <summary>
    ''' True only while a map pick is pending, from the end of a successful SetValueFromMap until
    ''' SelectionChanged, Reset or RefreshRow clears it. OnClick also copies it into
    ''' App.CancelEvents when it ends.
    ''' </summary>
    Private m_bReceiveEvents As Boolean = False
    ''' <summary>
    ''' The tool that was active before the pick; it is put back as ArcMap.CurrentTool when the pick
    ''' ends or is cancelled.
    ''' </summary>
    Private m_pPreviousCommand As ESRI.ArcGIS.SystemUI.ICommand = Nothing

    'Variables to set selectable layer to default
    Private m_bPreviousSelectable As New Hashtable

    ''' <summary>
    ''' Both Hashtables are keyed by layer name, filled by SetSelectableLayers and read back by
    ''' ReSetSelectableLayers. Two layers sharing one name share one entry, and the last layer
    ''' enumerated wins.
    ''' </summary>
    Private m_pPreviousSelection As New Hashtable

    ''' <summary>
    ''' Shadows the base property with this class's enum; OnClick, Reset and SelectionChanged all
    ''' dispatch on it, and the validating behaviours change it for the length of one base OnClick
    ''' call.
    ''' </summary>
    <System.ComponentModel.Description("Behaviour"), System.ComponentModel.Category("TopoForms")> Shadows Property Behaviour() As BehaviourType
        Get
            Return m_behaviour
        End Get
        Set(ByVal Value As BehaviourType)
            m_behaviour = Value
        End Set
    End Property

    ''' <summary>
    ''' Table name used by the map-pick behaviours; SetValueFromMap stops with a message when it is
    ''' empty or when the table or its layer cannot be found.
    ''' </summary>
    <System.ComponentModel.Description("ObjectName"), System.ComponentModel.Category("TopoForms")> Property ObjectName() As String
        Get
            Return m_sObjectName
        End Get
        Set(ByVal Value As String)
            m_sObjectName = Value
        End Set
    End Property

    ''' <summary>
    ''' Optional text shown in the ArcMap status bar while a pick is pending; when empty, a default
    ''' prompt built from ObjectName is shown instead.
    ''' </summary>
    <System.ComponentModel.Description("CommandName"), System.ComponentModel.Category("TopoForms")> Property CommandName() As String
        Get
            Return m_sCommandName
        End Get
        Set(ByVal Value As String)
            m_sCommandName = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed with the picked row to UpdateExpression once a SetValueFromMap pick completes; the
    ''' result is written into Column_ToUpdate of m_pRows(0).
    ''' </summary>
    <System.ComponentModel.Description("Expression"), System.ComponentModel.Category("TopoForms")> Property Expression() As String
        Get
            Return m_sExpression
        End Get
        Set(ByVal Value As String)
            m_sExpression = Value
        End Set
    End Property

    ''' <summary>
    ''' Column of m_pRows(0) that receives the value computed from Expression at the end of a
    ''' SetValueFromMap pick.
    ''' </summary>
    <System.ComponentModel.Description("Column_ToUpdate"), System.ComponentModel.Category("TopoForms")> Property Column_ToUpdate() As String
        Get
            Return m_sColumn_ToUpdate
        End Get
        Set(ByVal Value As String)
            m_sColumn_ToUpdate = Value
        End Set
    End Property

    ''' <summary>
    ''' None only matches None. Any other value passes when all its bits are set in Behaviour: with
    ''' Behaviour at 15, testing DetachUG (5) gives 15 And 5 = 5, so the result is True.
    ''' </summary>
    Function IsBehaviour(ByVal behaviourToTest As BehaviourType) As Boolean
        If behaviourToTest = BehaviourType.None Then
            Return (Behaviour = BehaviourType.None)
        Else
            Return ((Behaviour And behaviourToTest) = behaviourToTest)
        End If
    End Function

    ''' <summary>
    ''' Cancels a pending pick only for the three behaviours that can start one; it puts back the
    ''' previous tool, turns the editor events back on and restores layer selectability and
    ''' selections.
    ''' </summary>
    Public Overrides Sub Reset()
        Select Case Behaviour
            Case BehaviourType.SetValueFromMap, BehaviourType.AttachArbre, BehaviourType.AttachUG
                If m_bReceiveEvents Then
                    m_bReceiveEvents = False
                    ArcMap.CurrentTool = m_pPreviousCommand
                    App.CancelEvents = False
                    ReSetSelectableLayers()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Does the same cancellation as Reset, but whatever the Behaviour, whenever a pick is pending.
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
    ''' Entry point for every behaviour; each private routine either does its work here or, for the
    ''' pick behaviours, only arms the map so that the work ends in SelectionChanged.
    ''' </summary>
    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        Dim ok As Boolean = False

        ' Resets the previously clicked button first; for a button of this class, that cancels a
        ' map pick it still has pending, so only one pick is active across the form.
        If LastButtonClicked IsNot Nothing Then LastButtonClicked.Reset()
        LastButtonClicked = Me

        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        ' Every error from the behaviours ends here as a message box, with unexpected ones wrapped
        ' in ERR_UNEXPECTED_ERROR. Nothing reaches the caller. As in the base Button, the editor
        ' events are off while the behaviour stores its rows; a map pick keeps them off until it ends.
        App.CancelEvents = True
        Try
            ' Behaviour values outside the listed cases, None among them, do nothing beyond the
            ' cursor and App.CancelEvents handling.
            Select Case Behaviour
                Case BehaviourType.SetValueFromMap : SetValueFromMap()
                Case BehaviourType.DetachArbre : DetachArbre()
                Case BehaviourType.AttachArbre : AttachArbre()
                Case BehaviourType.AttachUG : AttachUG()
                Case BehaviourType.DetachUG : DetachUG()
                Case BehaviourType.SelectUGFromSelection : SelectUGFromSelection()
                Case BehaviourType.ValiderIntervention : ValiderIntervention()
                Case BehaviourType.SuiviIntervention : SuiviIntervention()
                Case BehaviourType.ValiderSuivi : ValiderSuivi()
                Case BehaviourType.ValiderArbre : ValiderArbre()
                Case BehaviourType.RealiserSelection : RealiserSelection()
                Case BehaviourType.AbandonnerSelection : AbandonnerSelection()
                Case BehaviourType.RealiserTout : RealiserTout()
                Case BehaviourType.AbandonnerTout : AbandonnerTout()
            End Select
        Catch ex As AppException
            ' AppException messages raised by the behaviours are already user-facing, so they are
            ' shown as they are, under the common title.
            ex.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
        Catch ex As Exception
            ' Any other exception is wrapped with the generic unexpected-error text taken from the
            ' resources before it is shown.
            With New AppException(ex, Welvoto.Topoforms.Engine.ESRI.Mask.modGlobal.ResMan.GetString("ERR_UNEXPECTED_ERROR"))
                .ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
            End With
        Finally
            ' Leaves the editor events off only when the behaviour has armed a pick, since its
            ' edits come later in SelectionChanged; in every other case they are turned back on.
            App.CancelEvents = m_bReceiveEvents
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Completes a pick armed by SetValueFromMap. The first layer in m_pFeatureLayers with a
    ''' selection supplies the feature, the action is chosen by Behaviour, and the pick ends
    ''' whatever the outcome.
    ''' </summary>
    Private Sub m_pActiveEvents_SelectionChanged() Handles m_pActiveEvents.SelectionChanged
        Dim pFeatureSelection As IFeatureSelection

        ' Without this check, any selection change on the map, including those raised while the
        ' selection is restored, would run the pick logic.
        If Not m_bReceiveEvents Then Exit Sub
        ' Without m_pDataSender the handler returns at once, before the Try, so the pick stays
        ' armed and the next selection change tries again.
        If m_pDataSender Is Nothing Then Exit Sub

        Dim pMxDoc As IMxDocument
        pMxDoc = ArcMap.Document

        Try
            ' Stays -1 when no scanned layer has a selected feature; otherwise the loop leaves
            ' pFeatureSelection pointing at the selection of the first layer that has one.
            Dim iSelectedLayer As Integer = -1
            For i As Integer = 0 To m_pFeatureLayers.Length - 1
                pFeatureSelection = CType(m_pFeatureLayers(i), IFeatureSelection)
                If pFeatureSelection.SelectionSet.Count > 0 Then
                    iSelectedLayer = i
                    Exit For
                End If
            Next
            ' A change that left nothing selected still ends the pick, because the Finally below
            ' runs after this message.
            If iSelectedLayer = -1 Then Throw New AppException("Aucune entité n'a été sélectionnée.")

            Select Case Behaviour
                Case BehaviourType.SetValueFromMap
                    ' The table is looked up again by name. If it is missing, the handler exits
                    ' without writing anything, and the Finally still ends the pick.
                    Dim pTable As Welvoto.Topoforms.Engine.ESRI.Data.ITable = Workspace.Dataset("").Table(m_sObjectName)
                    If pTable Is Nothing Then Exit Sub
                    pTable.Open()
                    ' Fill turns the layer selection into engine rows; only the first row is used,
                    ' so when several features are selected the others are ignored.
                    Dim rows() As Welvoto.Topoforms.Engine.Data.IRow = CType(pTable, Welvoto.Topoforms.Engine.ESRI.Data.LayerTable).Fill(pFeatureSelection.SelectionSet)
                    If rows Is Nothing OrElse rows.Length < 1 Then Exit Sub
                    Dim row As Welvoto.Topoforms.Engine.Data.IRow = rows(0)
                    ' ValueUpdated is called after the column is written, so whatever listens to
                    ' the row sees the new value.
                    m_pRows(0).Item(m_sColumn_ToUpdate) = UpdateExpression(m_sExpression, row)
                    m_pRows(0).ValueUpdated()

                ' The tree link and the UG link checks both live in their Finish routines and
                ' throw AppException; the Catch blocks below turn those into messages.
                Case BehaviourType.AttachArbre
                    FinishAttachArbre(pFeatureSelection)

                ' FinishAttachUG writes the UG_INTERVENTION link and its planning rows for the UG
                ' picked here.
                Case BehaviourType.AttachUG
                    FinishAttachUG(pFeatureSelection)
            End Select
        Catch ex As AppException
            If Behaviour = BehaviourType.AttachArbre Then
                ex.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
            Else
                ex.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
            End If
        Catch ex As Exception
            ' Unexpected errors get a message that depends on the pick behaviour, so the user can
            ' tell which step failed.
            Dim exApp As AppException
            If Behaviour = BehaviourType.AttachArbre Then
                exApp = New AppException(ex, "Une erreur s'est produite lors du rattachement de l'arbre à l'UG.")
            ElseIf Behaviour = BehaviourType.AttachUG Then
                exApp = New AppException(ex, "Une erreur s'est produite lors du rattachement de l'UG à l'intervention.")
            Else
                exApp = New AppException(ex, "Une erreur s'est produite lors de de la mise à jour des attributs selon une sélection.")
            End If
            exApp.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
        Finally
            ' Runs on success and on error alike, so one selection ends the pick. A failed pick
            ' needs a new click. The flag is cleared first, as in Reset, so the SelectionChanged
            ' raised by the restore exits at its check; the editor events come back on, as in Reset.
            m_bReceiveEvents = False
            App.CancelEvents = False
            ReSetSelectableLayers()
            ArcMap.CurrentTool = m_pPreviousCommand
            pMxDoc.UpdateContents()
            If pMxDoc IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(pMxDoc) Then Runtime.InteropServices.Marshal.ReleaseComObject(pMxDoc)
        End Try
    End Sub

    ''' <summary>
    ''' First step of a map pick, shared by AttachArbre and AttachUG. It checks the table, layers
    ''' and visibility, makes only the target layers selectable, switches to the select features
    ''' tool, then arms m_bReceiveEvents. It exits silently when the editor extension cannot be cast
    ''' to IEditLayers.
    ''' </summary>
    Private Sub SetValueFromMap()
        If m_sObjectName Is String.Empty Then
            Throw New AppException("Le type d'entité à sélectionner n'est pas défini.")
        End If

        Dim pMxDoc As IMxDocument
        pMxDoc = ArcMap.Document

        Try
            Dim pUID As UID
            pUID = New UIDClass
            pUID.Value = "esriEditor.Editor"

            ' The editor extension is found by its ProgID "esriEditor.Editor" and kept in
            ' m_EditorEvents.
            m_EditorEvents = ArcMap.FindExtensionByCLSID(pUID)
            Dim pEditLayers As ESRI.ArcGIS.Editor.IEditLayers
            pEditLayers = CType(m_EditorEvents, ESRI.ArcGIS.Editor.IEditLayers)
            ' This exit happens before the layers and the tool are changed, so nothing has to be
            ' restored.
            If pEditLayers Is Nothing Then Exit Sub

            Dim pTable As Welvoto.Topoforms.Engine.ESRI.Data.ITable
            pTable = CType(Workspace.Dataset("").Tables(m_sObjectName), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            If pTable Is Nothing Then
                Throw New AppException("La table " & m_sObjectName & " n'est pas définie dans les fichiers de configuration.")
            End If

            ' More than one layer may come from the same source table; all of them are collected,
            ' and they are made selectable together.
            m_pFeatureLayers = GetLayers(pTable.SourceName)
            If m_pFeatureLayers Is Nothing OrElse m_pFeatureLayers.Length() = 0 Then
                Throw New AppException("La couche " & m_sObjectName & " n'est pas chargée dans le projet.")
            End If

            ' At least one of the layers must be visible, so the user can click on something;
            ' visibility itself is left unchanged.
            Dim bFound As Boolean = False
            For i As Integer = 0 To m_pFeatureLayers.Length - 1
                If m_pFeatureLayers(i).Visible Then
                    bFound = True
                End If
            Next
            If Not bFound Then
                Throw New AppException("La couche " & m_sObjectName & " n'est pas visible dans le projet.")
            End If

            ' Saves each feature layer's selectability and current selection, and makes every
            ' layer unselectable, before the target layers are turned back on below.
            Me.SetSelectableLayers(False)

            ' Only the target layers are selectable, so the first selection reported in
            ' SelectionChanged comes from them.
            For i As Integer = 0 To m_pFeatureLayers.Length - 1
                m_pFeatureLayers(i).Selectable = True
            Next

            ' Subscribing here, and not at construction, means the handler only sees changes made
            ' while a pick can be armed.
            m_pActiveEvents = CType(CType(ArcMap.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap, ESRI.ArcGIS.Carto.IActiveViewEvents_Event)

            ' The previous tool is saved before it is replaced, and Reset, RefreshRow and
            ' SelectionChanged all put it back.
            m_pPreviousCommand = ArcMap.CurrentTool
            ArcMap.CurrentTool = Nothing

            Dim uidSelectTool As UID
            uidSelectTool = New UIDClass
            uidSelectTool.Value = "esriCore.SelectFeaturesTool"
            ' The select features tool is found by its ProgID in the command bars and made the
            ' current tool, so the user's next click selects features.
            ArcMap.CurrentTool = ArcMap.Document.CommandBars.Find(uidSelectTool, False, False)

            ' The editor events stay off while the pick waits. OnClick's Finally keeps them off
            ' because m_bReceiveEvents is True when it runs.
            App.CancelEvents = True
            pMxDoc.UpdateContents()

            ' The status bar message is the prompt the user sees while the pick is pending.
            If m_sCommandName = String.Empty Then
                ArcMap.StatusBar.Message(0) = "Sélectionner un " & m_sObjectName
            Else
                ArcMap.StatusBar.Message(0) = m_sCommandName
            End If
            ' Set only after every step above has succeeded; if anything throws first, the flag
            ' stays False and OnClick's Finally turns the editor events back on.
            m_bReceiveEvents = True
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur s'est produite lors de la mise à jour de la valeur par sélection sur la carte.")
        Finally
            If pMxDoc IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(pMxDoc) Then Runtime.InteropServices.Marshal.ReleaseComObject(pMxDoc)
        End Try
    End Sub

    ' Set selectable a partir des preferences dans ArcMap
    Private Sub SetSelectableLayers(ByVal bSelectable As Boolean)
        ' Saves, for each feature layer enumerated from the focus map under the UID filter below,
        ' its Selectable flag and its SelectionSet, then sets Selectable to bSelectable. The only
        ' caller passes False.
        Dim pMxDoc As IMxDocument
        pMxDoc = ArcMap.Document

        Try
            ' On an empty map nothing is saved, and ReSetSelectableLayers later finds no layers to
            ' restore.
            If pMxDoc.FocusMap.LayerCount > 0 Then
                Dim pEnumLayer As IEnumLayer
                Dim iLayer As Integer = 0
                Dim pFeatureLayer As IFeatureLayer

                Dim pUID As New UID
                ' Passing this UID and True to Layers limits the enumeration to layers of that
                ' kind, searched recursively inside group layers.
                pUID.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}"
                pEnumLayer = pMxDoc.FocusMap.Layers(pUID, True)
                pEnumLayer.Reset()
                pFeatureLayer = CType(pEnumLayer.Next, IFeatureLayer)
                While Not pFeatureLayer Is Nothing
                    ' Keyed by layer name; the value is read back by ReSetSelectableLayers.
                    m_bPreviousSelectable.Item(pFeatureLayer.Name) = pFeatureLayer.Selectable

                    Dim pFeatureSelection As IFeatureSelection
                    pFeatureSelection = CType(pFeatureLayer, IFeatureSelection)
                    ' The selection set is stored so that the selection the user had before the
                    ' pick can be put back when the pick ends.
                    m_pPreviousSelection.Item(pFeatureLayer.Name) = pFeatureSelection.SelectionSet

                    ' Changed only after the state has been saved, so the restore brings back the
                    ' value the layer had before this call.
                    pFeatureLayer.Selectable = bSelectable
                    pFeatureLayer = CType(pEnumLayer.Next, IFeatureLayer)
                End While
            End If
            ' Refreshes the table of contents so the change in selectability shows at once.
            pMxDoc.UpdateContents()
        Catch ex As Exception
            Throw New AppException(ex, Welvoto.Topoforms.Engine.ESRI.Mask.modGlobal.ResMan.GetString("ERR_SET_SELECTABLE"))
        Finally
            If pMxDoc IsNot Nothing Then
                If Runtime.InteropServices.Marshal.IsComObject(pMxDoc) Then Runtime.InteropServices.Marshal.ReleaseComObject(pMxDoc)
            End If
        End Try
    End Sub

    ' Set selectable a partir des preferences dans ArcMap
    Private Sub ReSetSelectableLayers()
        ' Undoes SetSelectableLayers for each enumerated feature layer: it restores Selectable,
        ' puts the saved selection back or clears it, and signals SelectionChanged. Both redraws
        ' of the selection phase come before and after the loop.
        Dim pMxDoc As IMxDocument
        pMxDoc = ArcMap.Document

        Try
            ' Nothing is restored when the map has no layers.
            If pMxDoc.FocusMap.LayerCount > 0 Then
                Dim pActiveView As IActiveView
                pActiveView = pMxDoc.ActiveView
                ' Redraws only the selection drawing phase, so the pick's selection is repainted
                ' without a full map refresh.
                pActiveView.PartialRefresh(CType(esriViewDrawPhase.esriViewGeoSelection, Int16), Nothing, Nothing)

                Dim pEnumLayer As IEnumLayer
                Dim iLayer As Integer = 0
                Dim pFeatureLayer As IFeatureLayer

                Dim pUID As New UID
                pUID.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}"
                pEnumLayer = pMxDoc.FocusMap.Layers(pUID, True)
                pEnumLayer.Reset()
                pFeatureLayer = CType(pEnumLayer.Next, IFeatureLayer)
                While Not pFeatureLayer Is Nothing
                    ' A layer whose name has no entry gets Nothing, which Option Strict Off
                    ' converts to False, so such a layer ends up unselectable.
                    pFeatureLayer.Selectable = m_bPreviousSelectable.Item(pFeatureLayer.Name)

                    Dim pFeatureSelection As IFeatureSelection
                    pFeatureSelection = CType(pFeatureLayer, IFeatureSelection)
                    ' Nothing is returned for layers not seen by SetSelectableLayers, and the
                    ' layer's selection is then cleared.
                    Dim pSelectionSet As ISelectionSet = m_pPreviousSelection.Item(pFeatureLayer.Name)
                    ' An empty saved set is handled like a missing one: the selection is cleared,
                    ' so the features picked on the map do not stay selected.
                    If pSelectionSet IsNot Nothing AndAlso pSelectionSet.Count > 0 Then
                        pFeatureSelection.SelectionSet = pSelectionSet
                    Else
                        pFeatureSelection.Clear()
                    End If
                    ' Raises the layer's selection event; SelectionChanged ignores it because the
                    ' callers clear m_bReceiveEvents first.
                    pFeatureSelection.SelectionChanged()

                    pFeatureLayer = CType(pEnumLayer.Next, IFeatureLayer)
                End While

                ' The second redraw shows the restored selections after every layer has been
                ' processed.
                pActiveView.PartialRefresh(CType(esriViewDrawPhase.esriViewGeoSelection, Int16), Nothing, Nothing)
                pMxDoc.UpdateContents()
            End If
        Catch ex As Exception
            Throw New AppException(ex, Welvoto.Topoforms.Engine.ESRI.Mask.modGlobal.ResMan.GetString("ERR_SET_SELECTABLE"))
        Finally
            If pMxDoc IsNot Nothing Then
                If Runtime.InteropServices.Marshal.IsComObject(pMxDoc) Then Runtime.InteropServices.Marshal.ReleaseComObject(pMxDoc)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the end-of-attachment date on each tree row selected in the lsvArbre list. With no
    ''' selection it does nothing; without the list it throws.
    ''' </summary>
    Private Sub DetachArbre()
        Dim frm As FormClass
        Dim lsvArbre As Welvoto.Topoforms.Engine.Control.ListView.ListView
        Try
            frm = CType(Me.FindForm, FormClass)
            lsvArbre = CType(frm.GetControlByName(Me.FindForm, "lsvArbre"), Welvoto.Topoforms.Engine.Control.ListView.ListView)
            ' lsvArbre must exist on the form; its absence is reported, and nothing is updated.
            If lsvArbre IsNot Nothing Then
                ' With one selected item, its type is checked before the cast; with several, each
                ' item is cast to ListItem inside the For Each.
                If lsvArbre.SelectedItems.Count = 1 AndAlso TypeOf (lsvArbre.SelectedItems(0)) Is Welvoto.Topoforms.Engine.Control.ListView.ListItem Then
                    Dim i As Welvoto.Topoforms.Engine.Control.ListView.ListItem
                    i = CType(lsvArbre.SelectedItems(0), Welvoto.Topoforms.Engine.Control.ListView.ListItem)
                    UpdateDateFin(i.Data)
                ElseIf lsvArbre.SelectedItems.Count > 1 Then
                    For Each item As Welvoto.Topoforms.Engine.Control.ListView.ListItem In lsvArbre.SelectedItems
                        UpdateDateFin(item.Data)
                    Next
                End If
            Else
                Throw New AppException("Impossible de retrouver la liste contenant les arbres (lsvArbre). La mise à jour est annulée.")
            End If
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur s'est produite lors du détachement de l'arbre.")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Toggles DT_FIN_ATTACHEMENT on one row: empty becomes today's date, and a date becomes empty
    ''' again, so a second click on the same row undoes the first.
    ''' </summary>
    Private Sub UpdateDateFin(ByVal pRow As Welvoto.Topoforms.Engine.Data.IRow)
        Try
            Dim tbl As Welvoto.Topoforms.Engine.Data.ITable
            tbl = pRow.Table
            ' The logical column name is mapped to its source column through the row's table, so
            ' configured renames are followed.
            If TypeOf (pRow.Item(tbl.Column("DT_FIN_ATTACHEMENT").SourceColumnName)) Is DBNull Then
                pRow.Item(tbl.Column("DT_FIN_ATTACHEMENT").SourceColumnName) = Today
            Else
                pRow.Item(tbl.Column("DT_FIN_ATTACHEMENT").SourceColumnName) = DBNull.Value
            End If
            pRow.ValueUpdated()
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur s'est produite lors de la mise à jour de la date de fin.")
        End Try
    End Sub

    ''' <summary>
    ''' Checks that the UG in m_pRows(0) is not a tree-type UG, by looking up its TYPE_UG row for
    ''' the same type and manager code, then starts the map pick; FinishAttachArbre completes it.
    ''' </summary>
    Private Sub AttachArbre()
        Dim pTblUg, pTblTypeUG As Welvoto.Topoforms.Engine.ESRI.Data.ITable
        Dim rows() As Welvoto.Topoforms.Engine.Data.IRow
        Dim pUGRow As Welvoto.Topoforms.Engine.ESRI.Data.IRow
        Dim sCodegestionnaire, sCodeTy_Ug As String

        Try
            ' m_pRows(0) is read here as a UG row; its type code and manager code select the
            ' matching TYPE_UG row.
            pUGRow = CType(m_pRows(0), Welvoto.Topoforms.Engine.ESRI.Data.IRow)
            pTblUg = CType(Extension.Workspace.Dataset("").Tables("UG"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            pTblTypeUG = CType(Extension.Workspace.Dataset("").Tables("TYPE_UG"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            sCodeTy_Ug = pUGRow.Item(pTblUg.Column("CODE_TY_UG").SourceColumnName)
            sCodegestionnaire = pUGRow.Item(pTblUg.Column("CODE_GESTIONNAIRE").SourceColumnName)
            ' Single quotes are doubled before being put in the filter, so a code such as O'A
            ' becomes O''A. UG_ARBRE<>1 keeps only types that are not tree types.
            rows = pTblTypeUG.Select("CODE_TY_UG='" & Replace(sCodeTy_Ug, "'", "''") & "' AND CODE_GESTIONNAIRE='" & Replace(sCodegestionnaire, "'", "''") & "' AND UG_ARBRE<>1", "", -1)
            ' No row means either no TYPE_UG entry for this type and manager, or a tree-type UG;
            ' both give the same message.
            If rows Is Nothing OrElse rows.Length = 0 Then
                Throw New AppException("L'UG sélectionnée ne doit pas être de type 'ARBRE'.")
            Else
                ' Only arms the pick; the row is written later in SelectionChanged through
                ' FinishAttachArbre.
                Me.SetValueFromMap()
            End If

        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur s'est produite lors du rattachement de l'arbre.")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Adds a UG_ARBRE row linking the single picked tree to the UG in m_pRows(0). It first checks,
    ''' in order: the rows are valid, the tree is not already linked, the tree shape lies within the
    ''' UG shape, and the tree is current and belongs to the active manager.
    ''' </summary>
    Private Sub FinishAttachArbre(ByVal featureSelection As IFeatureSelection)
        Try
            Dim pTable As Welvoto.Topoforms.Engine.ESRI.Data.ITable
            pTable = CType(Workspace.Dataset("").Table(m_sObjectName), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            If pTable Is Nothing Then Exit Sub

            pTable.Open()

            ' Exactly one tree must come out of the selection; zero or several rows end in the
            ' message of the outer Else.
            Dim rows() As Welvoto.Topoforms.Engine.Data.IRow = CType(pTable, Welvoto.Topoforms.Engine.ESRI.Data.LayerTable).Fill(featureSelection.SelectionSet)
            ' Both rows must have underlying features, because their shapes are needed for the
            ' spatial test.
            If rows IsNot Nothing AndAlso rows.Length = 1 Then
                Dim ArbreRow As Welvoto.Topoforms.Engine.ESRI.Data.IRow
                ArbreRow = CType(rows(0), Welvoto.Topoforms.Engine.ESRI.Data.IRow)

                Dim pFeatureArbre As IFeature, pFeatureUG As IFeature
                pFeatureArbre = CType(ArbreRow.ESRIRow, IFeature)

                If pFeatureArbre Is Nothing Then
                    Throw New AppException("L'arbre sélectionné n'est pas valide.")
                End If

                Dim pUGRow As Welvoto.Topoforms.Engine.ESRI.Data.IRow
                pUGRow = CType(m_pRows(0), Welvoto.Topoforms.Engine.ESRI.Data.IRow)
                pFeatureUG = CType(pUGRow.ESRIRow, IFeature)

                If pFeatureUG Is Nothing Then
                    Throw New AppException("L'UG active n'est pas valide.")
                End If

                Dim pGeoUG As IGeometry
                pGeoUG = pFeatureUG.Shape
                Dim pTblArbreUG As Welvoto.Topoforms.Engine.ESRI.Data.ITable
                pTblArbreUG = CType(Extension.Workspace.Dataset("").Tables("UG_ARBRE"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
                Dim arbreUGrows() As Welvoto.Topoforms.Engine.Data.IRow
                ' The UG's existing tree links come through the relation REL_UG_UGARBRE, and the
                ' duplicate test below compares ID_ARBRE against each of them.
                arbreUGrows = pUGRow.GetChildRows("REL_UG_UGARBRE")

                ' The first match stops the attach, so the same tree cannot be linked twice to
                ' this UG.
                For Each a As Welvoto.Topoforms.Engine.Data.IRow In arbreUGrows
                    If a.Item(pTblArbreUG.Column("ID_ARBRE").SourceColumnName) = ArbreRow.Item(pTable.Column("ID_ARBRE").SourceColumnName) Then
                        Throw New AppException("L'arbre sélectionné est déjà présent dans l'UG.")
                    End If
                Next

                Dim pGeo As IGeometry
                pGeo = pFeatureArbre.Shape
                ' Within needs the whole tree shape inside the UG shape; a tree lying on the UG
                ' boundary or outside it is refused.
                Dim oRelOper As IRelationalOperator = CType(pGeo, IRelationalOperator)
                If oRelOper.Within(pGeoUG) = True Then

                    Dim sCodegestionnaire As String = Extension.Gestionnaire.GetCode()
                    ' Both tests are evaluated, since And does not short-circuit. The tree must
                    ' carry the active manager code and have ACTUEL equal to 1.
                    If ArbreRow.Item(pTable.Column("CODE_GESTIONNAIRE").SourceColumnName) = sCodegestionnaire And ArbreRow.Item(pTable.Column("ACTUEL").SourceColumnName) = 1 Then
                        Dim pRow As Welvoto.Topoforms.Engine.Data.IRow
                        ' The new link row starts dated today and flagged CREE = 1; ID_UG is read
                        ' from m_pRows(0) by logical name, not through its source column.
                        pRow = pTblArbreUG.AddNewRow()
                        pRow.Item(pTblArbreUG.Column("ID_UG").SourceColumnName) = m_pRows(0).Item("ID_UG")
                        pRow.Item(pTblArbreUG.Column("ID_ARBRE").SourceColumnName) = ArbreRow.Item(pTable.Column("ID_ARBRE").SourceColumnName)
                        pRow.Item(pTblArbreUG.Column("DT_DEBUT_ATTACHEMENT").SourceColumnName) = Today
                        pRow.Item(pTblArbreUG.Column("CREE").SourceColumnName) = 1

                        'Appeler la fonction de rafraichissement
                        If Not m_pDataSender Is Nothing Then
                            ' Rebinding m_pRows refreshes the lists that show the links, so the
                            ' new tree appears at once.
                            m_pDataSender.BindData(m_pRows, "")
                        End If

                    Else
                        Throw New AppException("L'arbre sélectionné n'est pas actuel ou n'appartient pas au gestionnaire sélectionné.")
                    End If
                Else
                    Throw New AppException("L'arbre sélectionné n'est pas contenu dans le périmètre de l'UG.")
                End If
            Else
                Throw New AppException("Un seul arbre doit être sélectionné.")
            End If

        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur s'est produite lors du rattachement de l'arbre.")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Only arms the pick for a UG; FinishAttachUG writes the link once the user selects a feature.
    ''' </summary>
    Private Sub AttachUG()
        Try
            ' A modal form is refused here, so no UG is attached during an intervention's
            ' creation.
            If Me.FindForm().Modal Then
                Throw New AppException("Impossible de d'attacher de nouvelles UG pendant la création de l'intervention.")
            End If
            Me.SetValueFromMap()

        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur s'est produite lors de la sélection de l'UG.")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Links the first picked UG to the intervention in m_pRows(0) through a new UG_INTERVENTION
    ''' row, then adds its planning rows. The UG must carry the active manager code, have STATUT
    ''' 300, and not already be linked. An empty selection does nothing.
    ''' </summary>
    Private Sub FinishAttachUG(ByVal featureSelection As IFeatureSelection)
        Try
            Dim pTable As Welvoto.Topoforms.Engine.ESRI.Data.ITable
            pTable = CType(Workspace.Dataset("").Table(m_sObjectName), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            If pTable Is Nothing Then Exit Sub

            pTable.Open()

            Dim rows() As Welvoto.Topoforms.Engine.Data.IRow = CType(pTable, Welvoto.Topoforms.Engine.ESRI.Data.LayerTable).Fill(featureSelection.SelectionSet)
            ' When several UG features are selected, only the first row is used.
            If rows IsNot Nothing AndAlso rows.Length() >= 1 Then
                Dim pFeatureUG As IFeature
                Dim pUGRow As Welvoto.Topoforms.Engine.ESRI.Data.IRow = CType(rows(0), Welvoto.Topoforms.Engine.ESRI.Data.IRow)
                pFeatureUG = CType(pUGRow.ESRIRow, IFeature)

                If pFeatureUG Is Nothing Then
                    Throw New AppException("L'UG sélectionnée n'est pas valide.")
                End If

                Dim pIntervention As Welvoto.Topoforms.Engine.ESRI.Data.IRow
                pIntervention = CType(m_pRows(0), Welvoto.Topoforms.Engine.ESRI.Data.IRow)
                Dim rowInt As ESRI.ArcGIS.Geodatabase.IRow = pIntervention.ESRIRow
                If rowInt Is Nothing Then
                    Throw New AppException("L'intervention active n'est pas valide.")
                End If

                Dim sCodegestionnaire As String = Extension.Gestionnaire.GetCode()
                ' Comparison is on the source column of the UG table; a different manager code
                ' stops the attach before anything is written.
                If pUGRow.Item(pTable.Column("CODE_GESTIONNAIRE").SourceColumnName) <> sCodegestionnaire Then
                    Throw New AppException("L'UG sélectionnée n'appartient pas au gestionnaire sélectionné.")
                End If

                ' Only a UG with STATUT 300 can be attached; any other value gives the not-active
                ' message.
                If pUGRow.Item(pTable.Column("STATUT").SourceColumnName) <> 300 Then
                    Throw New AppException("L'UG sélectionnée n'est pas active.")
                End If

                Dim pTblUG_Int As Welvoto.Topoforms.Engine.ESRI.Data.ITable
                Dim pTblInt As Welvoto.Topoforms.Engine.ESRI.Data.ITable
                pTblUG_Int = CType(Extension.Workspace.Dataset("").Tables("UG_INTERVENTION"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
                pTblInt = CType(Extension.Workspace.Dataset("").Tables("INTERVENTION"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)

                ' IDs go into the filter unquoted, so this works for numeric ID_UG and
                ' ID_INTERVENTION values.
                Dim pArray() As Welvoto.Topoforms.Engine.Data.IRow = pTblUG_Int.Select("ID_UG=" & pUGRow.Item(pTable.Column("ID_UG").SourceColumnName) & " AND ID_INTERVENTION=" & m_pRows(0).Item("ID_INTERVENTION"), "", -1)
                ' An existing link for the same UG and intervention goes to the Else branch and is
                ' reported instead of being duplicated.
                If pArray Is Nothing OrElse pArray.Length = 0 Then
                    Dim pRow As Welvoto.Topoforms.Engine.Data.IRow = pTblUG_Int.AddNewRow()
                    pRow.Item(pTblUG_Int.Column("ID_INTERVENTION").SourceColumnName) = m_pRows(0).Item("ID_INTERVENTION")
                    pRow.Item(pTblUG_Int.Column("ID_UG").SourceColumnName) = pUGRow.Item(pTable.Column("ID_UG").SourceColumnName)
                    pRow.Item(pTblUG_Int.Column("CREE").SourceColumnName) = 1
                    ' The link row is stored before the planning rows are built from it; those
                    ' rows take its ID_UG_INTERVENTION.
                    pRow.Update(False)

                    ' The DBNull test comes first with OrElse, so the comparison with 359 never
                    ' sees DBNull. Either case gives a single planning row on DT_DEBUT.
                    If pIntervention.Item(pTblInt.Column("FREQUENCE").SourceColumnName) Is DBNull.Value OrElse pIntervention.Item(pTblInt.Column("FREQUENCE").SourceColumnName) = 359 Then  'Si pas renouvelable
                        AddPlanningUnique(pIntervention, pRow, pIntervention.Item(pTblInt.Column("DT_DEBUT").SourceColumnName))
                    Else 'si renouvelable
                        AddPlanningMultiple(pTblInt, pIntervention, pRow)
                    End If

                    ' Rebinding makes the new UG and its planning show in the form's lists.
                    If Not Me.m_pDataSender Is Nothing Then
                        m_pDataSender.BindData(m_pRows, "")
                    End If
                Else
                    Throw New AppException("L'UG sélectionnée est déjà associée à cette intervention.")
                End If

            End If

        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur s'est produite lors du rattachement de l'UG.")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the UG_INTERVENTION rows linking the UG rows selected in lsvUG to the intervention
    ''' in m_pRows(0). Each UG must carry the active manager code and have exactly one link row, and
    ''' the form is rebound at the end.
    ''' </summary>
    Private Sub DetachUG()
        Dim frm As FormClass
        Dim lsvUG As Welvoto.Topoforms.Engine.Control.ListView.ListView
        Try
            Dim pTable As Welvoto.Topoforms.Engine.ESRI.Data.ITable
            pTable = CType(Extension.Workspace.Dataset("").Tables("UG"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            Dim sCodegestionnaire As String = Extension.Gestionnaire.GetCode()

            Dim pTblUG_Int As Welvoto.Topoforms.Engine.ESRI.Data.ITable
            pTblUG_Int = CType(Extension.Workspace.Dataset("").Tables("UG_INTERVENTION"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)

            frm = CType(Me.FindForm, FormClass)
            lsvUG = CType(frm.GetControlByName(Me.FindForm, "lsvUG"), Welvoto.Topoforms.Engine.Control.ListView.ListView)
            If lsvUG IsNot Nothing Then
                ' The test counts every list item, not the selection, so once a single UG remains
                ' nothing can be detached, whatever is selected.
                If lsvUG.Items.Count = 1 Then
                    Throw New AppException("Il est impossible de supprimer la seule UG liée à cette intervention.")
                End If
                If lsvUG.SelectedItems.Count = 1 AndAlso TypeOf (lsvUG.SelectedItems(0)) Is Welvoto.Topoforms.Engine.Control.ListView.ListItem Then
                    Dim i As Welvoto.Topoforms.Engine.Control.ListView.ListItem
                    i = CType(lsvUG.SelectedItems(0), Welvoto.Topoforms.Engine.Control.ListView.ListItem)
                    Dim row As Welvoto.Topoforms.Engine.Data.IRow = i.Data  '--> utiliser ceci pour obtenir les données de la row!!!

                    ' A UG carrying another manager's code stops the detach with a message.
                    If row.Item(pTable.Column("CODE_GESTIONNAIRE").SourceColumnName) <> sCodegestionnaire Then
                        Throw New AppException("L'UG sélectionnée n'appartient pas au gestionnaire sélectionné.")
                    End If

                    ' Exactly one link row must match; zero or several matches are both reported
                    ' as not found.
                    Dim pArray() As Welvoto.Topoforms.Engine.Data.IRow = pTblUG_Int.Select("ID_UG=" & row.Item(pTable.Column("ID_UG").SourceColumnName) & " AND ID_INTERVENTION=" & m_pRows(0).Item("ID_INTERVENTION"), "", -1)
                    If Not pArray Is Nothing AndAlso pArray.Length = 1 Then
                        Dim pUGIRow As Welvoto.Topoforms.Engine.Data.IRow = pArray(0)
                        pUGIRow.Delete()
                    Else
                        Throw New AppException("Impossible de retrouver la ligne dans UG_INTERVENTION pour cette liaison.")
                    End If
                ElseIf lsvUG.SelectedItems.Count > 1 Then
                    ' Deletes happen item by item, so an error on a later item leaves Delete
                    ' already called on the earlier ones.
                    For Each item As Welvoto.Topoforms.Engine.Control.ListView.ListItem In lsvUG.SelectedItems

                        Dim row As Welvoto.Topoforms.Engine.Data.IRow = item.Data

                        If row.Item(pTable.Column("CODE_GESTIONNAIRE").SourceColumnName) <> sCodegestionnaire Then
                            Throw New AppException("L'UG sélectionnée n'appartient pas au gestionnaire sélectionné.")
                        End If

                        Dim pArray() As Welvoto.Topoforms.Engine.Data.IRow = pTblUG_Int.Select("ID_UG=" & row.Item(pTable.Column("ID_UG").SourceColumnName) & " AND ID_INTERVENTION=" & m_pRows(0).Item("ID_INTERVENTION"), "", -1)
                        If Not pArray Is Nothing AndAlso pArray.Length = 1 Then
                            Dim pUGIRow As Welvoto.Topoforms.Engine.Data.IRow = pArray(0)
                            pUGIRow.Delete()
                        Else
                            Throw New AppException("Impossible de retrouver la ligne dans UG_INTERVENTION pour cette liaison.")
                        End If
                    Next
                End If
                ' The rebind also runs when no item was selected, since it sits outside both
                ' selection branches.
                If Not Me.m_pDataSender Is Nothing Then
                    m_pDataSender.BindData(m_pRows, "")
                End If
            Else
                Throw New AppException("Impossible de retrouver la liste contenant les UG (lsvUG). La mise à jour est annulée.")
            End If
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur s'est produite lors du détachement de l'UG.")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Validates every UG selected in lvwItemFound before linking any: manager code, STATUT 300,
    ''' and no existing link. Only then does it add one UG_INTERVENTION row per UG, rebind, and
    ''' close its form.
    ''' </summary>
    Private Sub SelectUGFromSelection()
        Dim frm As FormClass
        Dim lvw As Welvoto.Topoforms.Engine.Control.ListView.ListView
        Try
            Dim pTable As Welvoto.Topoforms.Engine.ESRI.Data.ITable
            pTable = CType(Extension.Workspace.Dataset("").Tables("UG"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            Dim sCodegestionnaire As String = Extension.Gestionnaire.GetCode()

            Dim pTblUG_Int As Welvoto.Topoforms.Engine.ESRI.Data.ITable
            pTblUG_Int = CType(Extension.Workspace.Dataset("").Tables("UG_INTERVENTION"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)

            ' UG rows are collected here and linked only after every check has passed, so one bad
            ' item in a multiple selection means no rows are created.
            Dim pUG_listToAdd As New List(Of Welvoto.Topoforms.Engine.Data.IRow)

            frm = CType(Me.FindForm, FormClass)
            lvw = CType(frm.GetControlByName(Me.FindForm, "lvwItemFound"), Welvoto.Topoforms.Engine.Control.ListView.ListView)
            If lvw IsNot Nothing Then
                ' The single and multiple selection branches apply the same checks, with messages
                ' worded for one UG or for one of several.
                If lvw.SelectedItems.Count = 1 AndAlso TypeOf (lvw.SelectedItems(0)) Is Welvoto.Topoforms.Engine.Control.ListView.ListItem Then
                    Dim i As Welvoto.Topoforms.Engine.Control.ListView.ListItem
                    i = CType(lvw.SelectedItems(0), Welvoto.Topoforms.Engine.Control.ListView.ListItem)
                    Dim row As Welvoto.Topoforms.Engine.Data.IRow = i.Data  '--> utiliser ceci pour obtenir les données de la row!!!

                    If row.Item(pTable.Column("CODE_GESTIONNAIRE").SourceColumnName) <> sCodegestionnaire Then
                        Throw New AppException("L'UG sélectionnée n'appartient pas au gestionnaire sélectionné.")
                    End If

                    If row.Item(pTable.Column("STATUT").SourceColumnName) <> 300 Then
                        Throw New AppException("L'UG sélectionnée n'est pas active.")
                    End If

                    Dim pArray() As Welvoto.Topoforms.Engine.Data.IRow = pTblUG_Int.Select("ID_UG=" & row.Item(pTable.Column("ID_UG").SourceColumnName) & " AND ID_INTERVENTION=" & m_pRows(0).Item("ID_INTERVENTION"), "", -1)
                    ' A UG already linked to this intervention stops the whole batch.
                    If pArray Is Nothing OrElse pArray.Length = 0 Then
                        pUG_listToAdd.Add(row)
                    Else
                        Throw New AppException("L'UG sélectionnée est déjà associée à cette intervention.")
                    End If

                ElseIf lvw.SelectedItems.Count > 1 Then
                    ' Each selected item is cast to ListItem; with no selection the list stays
                    ' empty, and the rebind below still runs.
                    For Each item As Welvoto.Topoforms.Engine.Control.ListView.ListItem In lvw.SelectedItems
                        Dim row As Welvoto.Topoforms.Engine.Data.IRow = item.Data

                        If row.Item(pTable.Column("CODE_GESTIONNAIRE").SourceColumnName) <> sCodegestionnaire Then
                            Throw New AppException("Une des UG sélectionnée n'appartient pas au gestionnaire sélectionné.")
                        End If

                        If row.Item(pTable.Column("STATUT").SourceColumnName) <> 300 Then
                            Throw New AppException("Une des UG sélectionnée n'est pas active.")
                        End If

                        Dim pArray() As Welvoto.Topoforms.Engine.Data.IRow = pTblUG_Int.Select("ID_UG=" & row.Item(pTable.Column("ID_UG").SourceColumnName) & " AND ID_INTERVENTION=" & m_pRows(0).Item("ID_INTERVENTION"), "", -1)
                        If pArray Is Nothing OrElse pArray.Length = 0 Then
                            pUG_listToAdd.Add(row)
                        Else
                            Throw New AppException("Une des UG sélectionnée est déjà associée à cette intervention.")
                        End If
                    Next
                End If

                'on cré les relations ici 
                For Each ugRow As Welvoto.Topoforms.Engine.Data.IRow In pUG_listToAdd
                    ' New link rows are flagged CREE = 1; no planning rows are built here, unlike
                    ' in FinishAttachUG.
                    Dim pRow As Welvoto.Topoforms.Engine.Data.IRow = pTblUG_Int.AddNewRow()
                    pRow.Item(pTblUG_Int.Column("ID_INTERVENTION").SourceColumnName) = m_pRows(0).Item("ID_INTERVENTION")
                    pRow.Item(pTblUG_Int.Column("ID_UG").SourceColumnName) = ugRow.Item(pTable.Column("ID_UG").SourceColumnName)
                    pRow.Item(pTblUG_Int.Column("CREE").SourceColumnName) = 1
                Next

                ' Rebinding m_pRows shows the new links in the calling form.
                If Not Me.m_pDataSender Is Nothing Then
                    m_pDataSender.BindData(m_pRows, "")
                End If

            End If


            ' The form is detached from its owner only when it is that owner's single owned form.
            If Me.FindForm.Owner IsNot Nothing AndAlso Me.FindForm.Owner.OwnedForms.Length() = 1 AndAlso Me.FindForm.Owner.OwnedForms(0) Is Me.FindForm Then
                Me.FindForm.Owner.RemoveOwnedForm(Me.FindForm)
            End If
            ' The form is hidden even when lvwItemFound was not found, since this code sits
            ' outside the list check.
            If Me.Parent IsNot Nothing Then
                Me.FindForm.Hide()
            End If
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur s'est produite lors de l'association de l'UG à l'intervention.")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Checks the required intervention fields, rebuilds the planning of every linked UG, marks the
    ''' intervention row as created and dirty, then runs the base OnClick with Behaviour set to
    ''' DetachUG.
    ''' </summary>
    Private Sub ValiderIntervention()
        ' The editor events stay off for the whole validation, and the Finally turns them back on.
        App.CancelEvents = True
        Try

            ' m_pRows(0) is read here as the intervention row; its UG links come through
            ' REL_INTERVENTION_UG.
            Dim pRowIntervention As Welvoto.Topoforms.Engine.ESRI.Data.IRow = m_pRows(0)
            Dim tblIntervention As Welvoto.Topoforms.Engine.ESRI.Data.ITable = CType(pRowIntervention.Table, Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            Dim tblUGIntervention As Welvoto.Topoforms.Engine.ESRI.Data.ITable
            tblUGIntervention = CType(Extension.Workspace.Dataset("").Tables("UG_INTERVENTION"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)

            ' The links are read before the planning step, which iterates over them.
            Dim pUGIRows() As Welvoto.Topoforms.Engine.Data.IRow = pRowIntervention.GetChildRows("REL_INTERVENTION_UG")

            'Intervention ponctuelle ou suivi intervention une fois
            If pRowIntervention.Item(tblIntervention.Column("DT_DEBUT").SourceColumnName) Is DBNull.Value Or pRowIntervention.Item(tblIntervention.Column("ID_INTERVENANT_PREVU").SourceColumnName) Is DBNull.Value _
                      Or pRowIntervention.Item(tblIntervention.Column("NOM").SourceColumnName) Is DBNull.Value _
                      Or pRowIntervention.Item(tblIntervention.Column("TY_INTERVENTION").SourceColumnName) Is DBNull.Value Then
                Throw New AppException("Les paramètres obligatoires doivent être saisis avant de valider le formulaire.")
            End If

            ' No frequency or 359 means one planning row per link on DT_DEBUT. Any other value
            ' goes to UpdatePlanningMultiple, which needs both DT_DEBUT and DT_FIN.
            If pRowIntervention.Item(tblIntervention.Column("FREQUENCE").SourceColumnName) Is DBNull.Value OrElse pRowIntervention.Item(tblIntervention.Column("FREQUENCE").SourceColumnName) = 359 Then  'Si pas renouvelable
                UpdatePlanningUnique(pRowIntervention, pUGIRows, pRowIntervention.Item(tblIntervention.Column("DT_DEBUT").SourceColumnName))
            Else 'si renouvelable
                UpdatePlanningMultiple(tblIntervention, pRowIntervention, pUGIRows)
            End If

            ' Behaviour is switched only for the base OnClick call and then set back.
            Me.Behaviour = BehaviourType.DetachUG
            ' Dirty is forced only after the planning step, so UpdatePlanningMultiple has already
            ' compared the values using the row's own dirty state.
            pRowIntervention.Item(tblIntervention.Column("CREE").SourceColumnName) = 1
            pRowIntervention.Dirty = True
            MyBase.OnClick(Nothing)
            Me.Behaviour = BehaviourType.ValiderIntervention


        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur inattendue s'est produite lors de la validation de l'intervention.", MessageBoxIcon.Error)

        Finally
            App.CancelEvents = False
        End Try
    End Sub

    ''' <summary>
    ''' Does the same checks and planning rebuild as ValiderIntervention, without setting CREE or
    ''' Dirty, then runs the base OnClick with a combined Behaviour value.
    ''' </summary>
    Private Sub SuiviIntervention()
        App.CancelEvents = True
        Try

            Dim pRowIntervention As Welvoto.Topoforms.Engine.ESRI.Data.IRow = m_pRows(0)
            Dim tblIntervention As Welvoto.Topoforms.Engine.ESRI.Data.ITable = CType(pRowIntervention.Table, Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            Dim tblUGIntervention As Welvoto.Topoforms.Engine.ESRI.Data.ITable
            tblUGIntervention = CType(Extension.Workspace.Dataset("").Tables("UG_INTERVENTION"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)

            Dim pUGIRows() As Welvoto.Topoforms.Engine.Data.IRow = pRowIntervention.GetChildRows("REL_INTERVENTION_UG")

            'Intervention ponctuelle ou suivi intervention une fois
            If pRowIntervention.Item(tblIntervention.Column("DT_DEBUT").SourceColumnName) Is DBNull.Value Or pRowIntervention.Item(tblIntervention.Column("ID_INTERVENANT_PREVU").SourceColumnName) Is DBNull.Value _
                      Or pRowIntervention.Item(tblIntervention.Column("NOM").SourceColumnName) Is DBNull.Value _
                      Or pRowIntervention.Item(tblIntervention.Column("TY_INTERVENTION").SourceColumnName) Is DBNull.Value Then
                Throw New AppException("Les paramètres obligatoires doivent être saisis avant d'afficher la fenêtre de suivi.")
            End If

            If pRowIntervention.Item(tblIntervention.Column("FREQUENCE").SourceColumnName) Is DBNull.Value OrElse pRowIntervention.Item(tblIntervention.Column("FREQUENCE").SourceColumnName) = 359 Then  'Si pas renouvelable
                UpdatePlanningUnique(pRowIntervention, pUGIRows, pRowIntervention.Item(tblIntervention.Column("DT_DEBUT").SourceColumnName))
            Else 'si renouvelable
                UpdatePlanningMultiple(tblIntervention, pRowIntervention, pUGIRows)
            End If

            ' The combined value is 5 Or 9 Or 10 = 15. IsBehaviour reports True for each of the
            ' three parts, because all their bits are set in 15.
            Me.Behaviour = BehaviourType.DetachUG Or BehaviourType.RealiserSelection Or BehaviourType.AbandonnerSelection
            MyBase.OnClick(Nothing)
            Me.Behaviour = BehaviourType.SuiviIntervention

        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur inattendue s'est produite lors du suivi de l'intervention.", MessageBoxIcon.Error)

        Finally
            App.CancelEvents = False
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the recurring planning of each UG link. Links with no planning get new rows. On a
    ''' dirty intervention, a change of frequency or dates replaces every planning row. A change of
    ''' planned worker alone is copied into the existing rows.
    ''' </summary>
    Private Sub UpdatePlanningMultiple(ByVal pTblIntervention As Welvoto.Topoforms.Engine.ESRI.Data.ITable, ByVal rowInt As Welvoto.Topoforms.Engine.ESRI.Data.Row, ByVal rowsUGInt() As Welvoto.Topoforms.Engine.Data.IRow)
        Dim tblPLanningInt As Welvoto.Topoforms.Engine.ESRI.Data.ITable
        Dim tblUgInt As Welvoto.Topoforms.Engine.ESRI.Data.ITable
        Dim pItable As ESRI.ArcGIS.Geodatabase.ITable
        Dim fld_dt_prev, fld_dt_real, fld_freq, fld_nomIntervenant As Int32
        Dim newFreq As Int64
        Dim dateDebut, dateFin As Date
        Dim isNewDate, isNewNominterprev As Boolean

        Try
            tblPLanningInt = CType(Extension.Workspace.Dataset("").Tables("PLANNING_INTERVENTION"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            tblUgInt = CType(Extension.Workspace.Dataset("").Tables("UG_INTERVENTION"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            ' Field indexes from the underlying ESRI table are used to read the stored values of
            ' ESRIRow, which are compared with the values now held in rowInt.
            pItable = pTblIntervention.ESRITable

            fld_freq = pItable.FindField(pTblIntervention.Column("FREQUENCE").SourceColumnName)
            fld_dt_prev = pItable.FindField(pTblIntervention.Column("DT_DEBUT").SourceColumnName)
            fld_dt_real = pItable.FindField(pTblIntervention.Column("DT_FIN").SourceColumnName)
            fld_nomIntervenant = pItable.FindField(pTblIntervention.Column("ID_INTERVENANT_PREVU").SourceColumnName)

            ' Read before the date checks; the callers only come here when FREQUENCE is neither
            ' DBNull nor 359.
            newFreq = rowInt.Item(pTblIntervention.Column("FREQUENCE").SourceColumnName)
            If rowInt.Item(pTblIntervention.Column("DT_DEBUT").SourceColumnName) Is DBNull.Value Then
                Throw New AppException("Impossible de créer le planning, la date de début n'est pas définie.")
            End If
            If rowInt.Item(pTblIntervention.Column("DT_FIN").SourceColumnName) Is DBNull.Value Then
                Throw New AppException("Impossible de créer le planning, la date de fin n'est pas définie.")
            End If
            dateDebut = rowInt.Item(pTblIntervention.Column("DT_DEBUT").SourceColumnName)
            dateFin = rowInt.Item(pTblIntervention.Column("DT_FIN").SourceColumnName)
            ' The start date must not come after the end date; equal dates are allowed and give a
            ' single planning row.
            If dateDebut > dateFin Then
                Throw New AppException("Impossible de créer le planning, la date de début est supérieure à la date de fin.")
            End If

            isNewDate = False
            isNewNominterprev = False
            ' A row that is not dirty leaves both flags False, so links that already have planning
            ' rows are left unchanged.
            If rowInt.Dirty Then
                ' If the stored start or end date is empty, isNewDate stays False and existing
                ' planning rows are kept, whatever the new frequency or dates. A one-off
                ' intervention stored without a frequency that becomes recurring is replanned.
                If TypeOf (rowInt.ESRIRow.Value(fld_dt_prev)) Is DBNull Or TypeOf (rowInt.ESRIRow.Value(fld_dt_real)) Is DBNull Then
                    isNewDate = False
                ElseIf TypeOf (rowInt.ESRIRow.Value(fld_freq)) Is DBNull OrElse rowInt.Item(pTblIntervention.Column("FREQUENCE").SourceColumnName) <> rowInt.ESRIRow.Value(fld_freq) _
                    Or rowInt.Item(pTblIntervention.Column("DT_DEBUT").SourceColumnName) <> rowInt.ESRIRow.Value(fld_dt_prev) _
                    Or rowInt.Item(pTblIntervention.Column("DT_FIN").SourceColumnName) <> rowInt.ESRIRow.Value(fld_dt_real) Then
                    isNewDate = True
                End If
                ' The worker change is detected only when a stored value exists, so a first
                ' assignment of the worker is not copied into the existing rows.
                If Not TypeOf (rowInt.ESRIRow.Value(fld_nomIntervenant)) Is DBNull AndAlso rowInt.Item(pTblIntervention.Column("ID_INTERVENANT_PREVU").SourceColumnName) <> rowInt.ESRIRow.Value(fld_nomIntervenant) Then  'le nom de l'intervenant a changé
                    isNewNominterprev = True
                End If
            End If

            ' Each link is handled on its own, so links added since the last validation get
            ' planning rows even when nothing else changed.
            For Each rowUgInt As Welvoto.Topoforms.Engine.Data.IRow In rowsUGInt

                Dim pArray() As Welvoto.Topoforms.Engine.Data.IRow = rowUgInt.GetChildRows("REL_UGINTERVENTION_PLANNING")
                ' Step and unit come from the frequency code: 360 gives every 7 days, 361 every
                ' 14, 362 every 21, and 363 monthly. Any other code creates no rows.
                If pArray Is Nothing OrElse pArray.Length = 0 Then 'nouvelle UG
                    'créer planning pour nouvelles UG
                    'rajouté un charactère pour les jours 
                    Select Case newFreq
                        Case 360 'Hebdo, jour 1
                            CreerPlanningMultiple(rowInt, rowUgInt, dateDebut, dateFin, 7, "J")
                        Case 361 'Bi hebdo, jour 1 et 15
                            CreerPlanningMultiple(rowInt, rowUgInt, dateDebut, dateFin, 14, "J")
                        Case 362 'tri-hebdo
                            CreerPlanningMultiple(rowInt, rowUgInt, dateDebut, dateFin, 21, "J")
                        Case 363 'Mensuel, jour 1
                            CreerPlanningMultiple(rowInt, rowUgInt, dateDebut, dateFin, 1, "M")
                    End Select
                ElseIf Not isNewDate And isNewNominterprev Then
                    'update nom intervenant seulement
                    For Each rowPlanning As Welvoto.Topoforms.Engine.Data.IRow In pArray
                        ' Only the planned worker is changed; dates and statuses of the existing
                        ' rows are kept.
                        rowPlanning.Item(tblPLanningInt.Column("ID_INTERVENANT_PLANIFIE").SourceColumnName) = rowInt.Item(pTblIntervention.Column("ID_INTERVENANT_PREVU").SourceColumnName)
                        rowPlanning.Update(False)
                    Next

                ElseIf isNewDate Then
                    'supprime tous les plannings associés
                    For Each rowPlanning As Welvoto.Topoforms.Engine.Data.IRow In pArray
                        ' All planning rows of the link are deleted before the new series is
                        ' built, so rows already realised or abandoned are also replaced.
                        rowPlanning.Delete()
                    Next

                    'créer le planning pour UG existantes
                    Select Case newFreq
                        Case 360 'Hebdo, jour 1
                            CreerPlanningMultiple(rowInt, rowUgInt, dateDebut, dateFin, 7, "J")
                        Case 361 'Bi hebdo, jour 1 et 15
                            CreerPlanningMultiple(rowInt, rowUgInt, dateDebut, dateFin, 14, "J")
                        Case 362 'tri-hebdo
                            CreerPlanningMultiple(rowInt, rowUgInt, dateDebut, dateFin, 21, "J")
                        Case 363 'Mensuel, jour 1
                            CreerPlanningMultiple(rowInt, rowUgInt, dateDebut, dateFin, 1, "M")
                    End Select

                End If

            Next

        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur inattendue s'est produite lors de la création du planning.", MessageBoxIcon.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Builds the recurring planning for one new UG link, with the same date checks and frequency
    ''' codes as UpdatePlanningMultiple, but without comparing against stored values.
    ''' </summary>
    Private Sub AddPlanningMultiple(ByVal pTblIntervention As Welvoto.Topoforms.Engine.ESRI.Data.ITable, ByVal rowInt As Welvoto.Topoforms.Engine.ESRI.Data.Row, ByVal rowUGInt As Welvoto.Topoforms.Engine.Data.IRow)
        Dim dateDebut, dateFin As Date
        Dim fld_dt_prev, fld_dt_real, fld_freq, fld_nomIntervenant As Int32
        Dim newFreq As Int64
        Dim tblPLanningInt As Welvoto.Topoforms.Engine.ESRI.Data.ITable
        Dim tblUgInt As Welvoto.Topoforms.Engine.ESRI.Data.ITable
        Dim pItable As ESRI.ArcGIS.Geodatabase.ITable

        Try
            tblPLanningInt = CType(Extension.Workspace.Dataset("").Tables("PLANNING_INTERVENTION"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            tblUgInt = CType(Extension.Workspace.Dataset("").Tables("UG_INTERVENTION"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            pItable = pTblIntervention.ESRITable

            fld_freq = pItable.FindField(pTblIntervention.Column("FREQUENCE").SourceColumnName)
            fld_dt_prev = pItable.FindField(pTblIntervention.Column("DT_DEBUT").SourceColumnName)
            fld_dt_real = pItable.FindField(pTblIntervention.Column("DT_FIN").SourceColumnName)
            fld_nomIntervenant = pItable.FindField(pTblIntervention.Column("ID_INTERVENANT_PREVU").SourceColumnName)

            newFreq = rowInt.Item(pTblIntervention.Column("FREQUENCE").SourceColumnName)
            If rowInt.Item(pTblIntervention.Column("DT_DEBUT").SourceColumnName) Is DBNull.Value Then
                Throw New AppException("Impossible de créer le planning, la date de début n'est pas définie.")
            End If
            If rowInt.Item(pTblIntervention.Column("DT_FIN").SourceColumnName) Is DBNull.Value Then
                Throw New AppException("Impossible de créer le planning, la date de fin n'est pas définie.")
            End If
            dateDebut = rowInt.Item(pTblIntervention.Column("DT_DEBUT").SourceColumnName)
            dateFin = rowInt.Item(pTblIntervention.Column("DT_FIN").SourceColumnName)
            If dateDebut > dateFin Then
                Throw New AppException("Impossible de créer le planning, la date de début est supérieure à la date de fin.")
            End If
            ' A frequency code outside 360 to 363 adds no planning row for the new link.
            Select Case newFreq
                Case 360 'Hebdo, jour 1
                    CreerPlanningMultiple(rowInt, rowUGInt, dateDebut, dateFin, 7, "J")
                Case 361 'Bi hebdo, jour 1 et 15
                    CreerPlanningMultiple(rowInt, rowUGInt, dateDebut, dateFin, 14, "J")
                Case 362 'tri-hebdo
                    CreerPlanningMultiple(rowInt, rowUGInt, dateDebut, dateFin, 21, "J")
                Case 363 'Mensuel, jour 1
                    CreerPlanningMultiple(rowInt, rowUGInt, dateDebut, dateFin, 1, "M")
            End Select

        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur inattendue s'est produite lors de la mise à jour du planning pour la nouvelle UG.", MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' For each UG link, updates the first existing planning row, or creates one when there is
    ''' none, on the given date with the intervention's planned worker. Only new rows take the
    ''' intervention's STATUT.
    ''' </summary>
    Private Sub UpdatePlanningUnique(ByVal rowInt As Welvoto.Topoforms.Engine.Data.IRow, ByVal rowsUGInt() As Welvoto.Topoforms.Engine.Data.IRow, ByVal dtPlanifie As DateTime)
        Dim pRowPlanning As Welvoto.Topoforms.Engine.Data.IRow
        Dim tblPlnInt As Welvoto.Topoforms.Engine.ESRI.Data.ITable
        Dim tblItv As Welvoto.Topoforms.Engine.ESRI.Data.ITable
        Dim tblUGItv As Welvoto.Topoforms.Engine.ESRI.Data.ITable

        Try
            tblPlnInt = CType(Extension.Workspace.Dataset("").Tables("PLANNING_INTERVENTION"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            tblItv = CType(Extension.Workspace.Dataset("").Tables("INTERVENTION"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            tblUGItv = CType(Extension.Workspace.Dataset("").Tables("UG_INTERVENTION"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)

            For Each rowUgInt As Welvoto.Topoforms.Engine.Data.IRow In rowsUGInt
                ' The planning rows of a link come through REL_UGINTERVENTION_PLANNING.
                Dim pArray() As Welvoto.Topoforms.Engine.Data.IRow = rowUgInt.GetChildRows("REL_UGINTERVENTION_PLANNING")
                pRowPlanning = Nothing

                ' A new row gets the link ID and the intervention's STATUT; an existing row keeps
                ' its status.
                If pArray Is Nothing OrElse pArray.Length = 0 Then
                    pRowPlanning = tblPlnInt.AddNewRow()
                    pRowPlanning.Item(tblPlnInt.Column("ID_UG_INTERVENTION").SourceColumnName) = rowUgInt.Item(tblUGItv.Column("ID_UG_INTERVENTION").SourceColumnName)
                    pRowPlanning.Item(tblPlnInt.Column("STATUT").SourceColumnName) = rowInt.Item(tblItv.Column("STATUT").SourceColumnName)
                Else
                    ' Only the first planning row is updated; any further rows of the link keep
                    ' their earlier date and worker.
                    pRowPlanning = pArray(0)
                End If
                ' Date, planned worker and CREE are written to both new and existing rows before
                ' the update.
                pRowPlanning.Item(tblPlnInt.Column("DT_PLANIFIE").SourceColumnName) = dtPlanifie
                pRowPlanning.Item(tblPlnInt.Column("ID_INTERVENANT_PLANIFIE").SourceColumnName) = rowInt.Item(tblItv.Column("ID_INTERVENANT_PREVU").SourceColumnName)
                pRowPlanning.Item(tblPlnInt.Column("CREE").SourceColumnName) = 1
                pRowPlanning.Update(False)
            Next
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur inattendue s'est produite lors de la création du planning.", MessageBoxIcon.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Adds one planning row for a single new UG link, dated dtPlanifie, with the intervention's
    ''' STATUT and planned worker.
    ''' </summary>
    Private Sub AddPlanningUnique(ByVal rowInt As Welvoto.Topoforms.Engine.Data.IRow, ByVal rowUGInt As Welvoto.Topoforms.Engine.Data.IRow, ByVal dtPlanifie As DateTime)
        Dim pRowPlanning As Welvoto.Topoforms.Engine.Data.IRow
        Dim tblPlnInt As Welvoto.Topoforms.Engine.ESRI.Data.ITable
        Dim tblItv As Welvoto.Topoforms.Engine.ESRI.Data.ITable
        Dim tblUGItv As Welvoto.Topoforms.Engine.ESRI.Data.ITable

        Try
            tblPlnInt = CType(Extension.Workspace.Dataset("").Tables("PLANNING_INTERVENTION"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            tblItv = CType(Extension.Workspace.Dataset("").Tables("INTERVENTION"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            tblUGItv = CType(Extension.Workspace.Dataset("").Tables("UG_INTERVENTION"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)

            pRowPlanning = tblPlnInt.AddNewRow()
            pRowPlanning.Item(tblPlnInt.Column("ID_UG_INTERVENTION").SourceColumnName) = rowUGInt.Item(tblUGItv.Column("ID_UG_INTERVENTION").SourceColumnName)
            pRowPlanning.Item(tblPlnInt.Column("STATUT").SourceColumnName) = rowInt.Item(tblItv.Column("STATUT").SourceColumnName)
            pRowPlanning.Item(tblPlnInt.Column("DT_PLANIFIE").SourceColumnName) = dtPlanifie
            pRowPlanning.Item(tblPlnInt.Column("ID_INTERVENANT_PLANIFIE").SourceColumnName) = rowInt.Item(tblItv.Column("ID_INTERVENANT_PREVU").SourceColumnName)
            pRowPlanning.Item(tblPlnInt.Column("CREE").SourceColumnName) = 1
            pRowPlanning.Update(False)
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur inattendue s'est produite lors de la mise à jour du planning pour la nouvelle UG.", MessageBoxIcon.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Adds a planning row on every date from dtDebut up to and including dtFin, stepping by
    ''' nbToAdd days for "J" or nbToAdd months for "M". For example, a 14-day step over a 28-day
    ''' span gives rows on days 0, 14 and 28.
    ''' </summary>
    Private Sub CreerPlanningMultiple(ByVal rowInt As Welvoto.Topoforms.Engine.Data.IRow, ByVal rowUGInt As Welvoto.Topoforms.Engine.Data.IRow, ByVal dtDebut As Date, ByVal dtFin As Date, ByVal nbToAdd As Int64, ByVal sType As String) 'sType = J pour jour ou M pour mois
        Try
            Dim tblPlnInt As Welvoto.Topoforms.Engine.ESRI.Data.ITable = CType(Extension.Workspace.Dataset("").Tables("PLANNING_INTERVENTION"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            Dim dateCourante As Date = dtDebut

            ' The bound is inclusive, so an end date that falls exactly on a step still gets its
            ' row.
            While dateCourante <= dtFin
                CreerPlanningUnique(rowInt, rowUGInt, dateCourante)

                If sType = "J" Then
                    dateCourante = dateCourante.AddDays(nbToAdd)
                ElseIf sType = "M" Then
                    ' AddMonths clamps the day to the month's length, so a series starting on day
                    ' 31 moves to day 30 after a 30-day month and stays there.
                    dateCourante = dateCourante.AddMonths(nbToAdd)
                End If
            End While

        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur inattendue s'est produite lors de la création du planning.", MessageBoxIcon.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Writes one PLANNING_INTERVENTION row for a link on the given date, with the intervention's
    ''' STATUT and planned worker, flagged CREE = 1.
    ''' </summary>
    Private Sub CreerPlanningUnique(ByVal rowInt As Welvoto.Topoforms.Engine.Data.IRow, ByVal rowUGInt As Welvoto.Topoforms.Engine.Data.IRow, ByVal dtPlanifie As DateTime)
        Dim pRowPlanning As Welvoto.Topoforms.Engine.ESRI.Data.IRow
        Dim tblPlnInt As Welvoto.Topoforms.Engine.ESRI.Data.ITable
        Dim tblItv As Welvoto.Topoforms.Engine.ESRI.Data.ITable
        Dim tblUGItv As Welvoto.Topoforms.Engine.ESRI.Data.ITable

        Try
            tblPlnInt = CType(Extension.Workspace.Dataset("").Tables("PLANNING_INTERVENTION"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            tblItv = CType(Extension.Workspace.Dataset("").Tables("INTERVENTION"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            tblUGItv = CType(Extension.Workspace.Dataset("").Tables("UG_INTERVENTION"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)

            pRowPlanning = tblPlnInt.AddNewRow()
            pRowPlanning.Item(tblPlnInt.Column("ID_UG_INTERVENTION").SourceColumnName) = rowUGInt.Item(tblUGItv.Column("ID_UG_INTERVENTION").SourceColumnName)
            pRowPlanning.Item(tblPlnInt.Column("STATUT").SourceColumnName) = rowInt.Item(tblItv.Column("STATUT").SourceColumnName)
            pRowPlanning.Item(tblPlnInt.Column("DT_PLANIFIE").SourceColumnName) = dtPlanifie
            pRowPlanning.Item(tblPlnInt.Column("ID_INTERVENANT_PLANIFIE").SourceColumnName) = rowInt.Item(tblItv.Column("ID_INTERVENANT_PREVU").SourceColumnName)
            pRowPlanning.Item(tblPlnInt.Column("CREE").SourceColumnName) = 1
            pRowPlanning.Update(False)
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur inattendue s'est produite lors de la création du planning.", MessageBoxIcon.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Derives the intervention STATUT from the statuses of all its planning rows. When every row
    ''' has the status Realiser writes, category 318 or 319 also updates the UG and tree rows. The
    ''' method then runs the base OnClick with Behaviour set to DetachUG.
    ''' </summary>
    Private Sub ValiderSuivi()
        Dim sFldStatutUgInterv, sFldStatutPlanning As String
        Dim tblInt, tblPlanning, tblUG As Welvoto.Topoforms.Engine.ESRI.Data.ITable
        Dim rowInt As Welvoto.Topoforms.Engine.ESRI.Data.IRow
        Dim arrUG_Int(), arrPlanning_Int() As Welvoto.Topoforms.Engine.Data.IRow
        Dim rowUG_Int, rowPlanning_Int, xmlRowArbre As Welvoto.Topoforms.Engine.Data.IRow
        Dim arbreUGRows() As Welvoto.Topoforms.Engine.Data.IRow
        Dim cpt, cpt_ex, cpt_ab, cpt_pa As Int32

        Try
            ' m_pRows(0) is read as the intervention row; the status column name is taken from its
            ' own table.
            rowInt = CType(m_pRows(0), Welvoto.Topoforms.Engine.ESRI.Data.IRow)
            tblInt = CType(rowInt.Table(), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            tblPlanning = CType(Extension.Workspace.Dataset("").Tables("PLANNING_INTERVENTION"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            tblUG = CType(Extension.Workspace.Dataset("").Tables("UG"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)

            sFldStatutUgInterv = tblInt.Column("STATUT").SourceColumnName
            sFldStatutPlanning = tblPlanning.Column("STATUT").SourceColumnName
            cpt = 0
            cpt_ex = 0
            cpt_ab = 0
            cpt_pa = 0
            ' Planning rows are reached through each UG link, and every one is counted whatever
            ' its status.
            arrUG_Int = rowInt.GetChildRows("REL_INTERVENTION_UG")

            If arrUG_Int IsNot Nothing AndAlso arrUG_Int.Length > 0 Then
                For Each rowUG_Int In arrUG_Int
                    arrPlanning_Int = rowUG_Int.GetChildRows("REL_UGINTERVENTION_PLANNING")
                    For Each rowPlanning_Int In arrPlanning_Int
                        cpt += 1
                        ' cpt_ab counts 425, which Realiser writes; cpt_pa counts 426, which
                        ' Abandonner writes; cpt_ex counts 424. Any other status is only counted
                        ' in cpt.
                        Select Case rowPlanning_Int.Item(sFldStatutPlanning)
                            Case 424
                                cpt_ex += 1
                            Case 425
                                cpt_ab += 1
                            Case 426
                                cpt_pa += 1
                        End Select
                    Next

                Next
            End If
            'Si intervention à 100 % réalisé, compter lignes intervention vs réalisé
            If cpt > 0 AndAlso cpt_ab = cpt Then
                ' With three rows all at 425, cpt = cpt_ab = 3 and the status becomes 422; an
                ' intervention with no planning rows falls through to 420.
                rowInt.Item(sFldStatutUgInterv) = 422
                ' CATEGORIE is read by logical name; 318 deactivates tree UG rows and marks their
                ' trees as stumps with an "Abattage" cause.
                If rowInt.Item("CATEGORIE") = 318 Then
                    For Each rowUG_Int In arrUG_Int
                        Dim rowUg As Welvoto.Topoforms.Engine.Data.IRow = rowUG_Int.GetParentRow("REL_UG_UGINTERVENTION")
                        If rowUg IsNot Nothing Then
                            ' Only UG rows that carry an ID_ARBRE are deactivated, with STATUT 301
                            ' and the current date; every UG still has its tree links processed.
                            If Not TypeOf (rowUg.Item("ID_ARBRE")) Is DBNull Then
                                rowUg.Item(tblUG.Column("DT_DESACTIVATION").SourceColumnName) = DateTime.Now
                                rowUg.Item(tblUG.Column("STATUT").SourceColumnName) = 301
                                rowUg.Update(False)
                            End If
                            ' Each tree linked to the UG is reached through REL_UG_UGARBRE, then
                            ' its parent through REL_ARBRE_UGARBRE.
                            arbreUGRows = rowUg.GetChildRows("REL_UG_UGARBRE")
                            If arbreUGRows IsNot Nothing AndAlso arbreUGRows.Length > 0 Then
                                For Each rowArbreUG As Welvoto.Topoforms.Engine.Data.IRow In arbreUGRows
                                    xmlRowArbre = rowArbreUG.GetParentRow("REL_ARBRE_UGARBRE")
                                    ' SOUCHE is set to 1 here; category 319 below sets it to 0.
                                    xmlRowArbre.Item("SOUCHE") = 1
                                    If TypeOf xmlRowArbre.Item("DT_DISPARITION") Is DBNull Then
                                        xmlRowArbre.Item("DT_DISPARITION") = DateTime.Now
                                    End If
                                    If TypeOf xmlRowArbre.Item("CAUSE_DISPARITION") Is DBNull Then
                                        ' The cause text names the intervention; an existing cause
                                        ' is kept, and the new line is appended after a carriage
                                        ' return.
                                        xmlRowArbre.Item("CAUSE_DISPARITION") = "Abattage - Intervention " & rowInt.Item("NOM")
                                    Else
                                        ' Running the validation again appends the same cause line
                                        ' once more.
                                        xmlRowArbre.Item("CAUSE_DISPARITION") = xmlRowArbre.Item("CAUSE_DISPARITION") & vbCr & "Abattage - Intervention " & rowInt.Item("NOM")
                                    End If
                                    xmlRowArbre.Update(False)
                                Next
                            End If
                        End If
                    Next
                ElseIf rowInt.Item("CATEGORIE") = 319 Then
                    ' Category 319 changes only the trees, with a "Dessouchage" cause; the UG rows
                    ' keep their status.
                    For Each rowUG_Int In arrUG_Int
                        Dim rowUg As Welvoto.Topoforms.Engine.Data.IRow = rowUG_Int.GetParentRow("REL_UG_UGINTERVENTION")
                        If rowUg IsNot Nothing Then
                            arbreUGRows = rowUg.GetChildRows("REL_UG_UGARBRE")
                            If arbreUGRows IsNot Nothing AndAlso arbreUGRows.Length > 0 Then
                                For Each rowArbreUG As Welvoto.Topoforms.Engine.Data.IRow In arbreUGRows
                                    xmlRowArbre = rowArbreUG.GetParentRow("REL_ARBRE_UGARBRE")
                                    ' SOUCHE is set to 0, and the disappearance date is filled
                                    ' only when empty, as in the 318 branch.
                                    xmlRowArbre.Item("SOUCHE") = 0
                                    If TypeOf xmlRowArbre.Item("DT_DISPARITION") Is DBNull Then
                                        xmlRowArbre.Item("DT_DISPARITION") = DateTime.Now
                                    End If
                                    If TypeOf xmlRowArbre.Item("CAUSE_DISPARITION") Is DBNull Then
                                        xmlRowArbre.Item("CAUSE_DISPARITION") = "Dessouchage - Intervention " & rowInt.Item("NOM")
                                    Else
                                        xmlRowArbre.Item("CAUSE_DISPARITION") = xmlRowArbre.Item("CAUSE_DISPARITION") & vbCr & "Dessouchage - Intervention " & rowInt.Item("NOM")
                                    End If
                                    xmlRowArbre.Update(False)
                                Next
                            End If
                        End If
                    Next
                End If
            ElseIf cpt_pa > 0 Then
                ' With no row at 426, cpt_pa is 0 and this branch is skipped. For statuses 425,
                ' 425, 426, cpt = 3, cpt_ab = 2, cpt_pa = 1, which gives 423.
                rowInt.Item(sFldStatutUgInterv) = 423
            ElseIf cpt_ab > 0 Then
                ' Reached when some, but not all, rows are at 425 and none is at 426.
                rowInt.Item(sFldStatutUgInterv) = 421
            Else
                ' No row at 425 or 426, for example only new or 424 rows, gives 420.
                rowInt.Item(sFldStatutUgInterv) = 420
            End If

            'Detach UG
            Me.Behaviour = BehaviourType.DetachUG
            ' The base OnClick runs with DetachUG after the status has been set, and Behaviour is
            ' put back afterwards.
            MyBase.OnClick(Nothing)
            Me.Behaviour = BehaviourType.ValiderSuivi
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur inattendue s'est produite lors de la validation du suivi.", MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Sets each UG row that carries an ID_ARBRE and is linked to the tree in m_pRows(0) as active
    ''' or deactivated, according to the tree's DT_DISPARITION. It then runs the base OnClick with
    ''' Behaviour set to DetachUG.
    ''' </summary>
    Private Sub ValiderArbre()
        Dim tblUG, tblArbre As Welvoto.Topoforms.Engine.ESRI.Data.ITable
        Dim rowArbre As Welvoto.Topoforms.Engine.ESRI.Data.IRow
        Dim arrArbre_UG() As Welvoto.Topoforms.Engine.Data.IRow
        Dim ugRow As Welvoto.Topoforms.Engine.Data.IRow
        Dim statutFieldName, dtDesactivationFieldName As String

        Try
            rowArbre = CType(m_pRows(0), Welvoto.Topoforms.Engine.ESRI.Data.IRow)
            tblArbre = CType(rowArbre.Table(), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            tblUG = CType(Extension.Workspace.Dataset("").Tables("UG"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            statutFieldName = tblUG.Column("STATUT").SourceColumnName
            dtDesactivationFieldName = tblUG.Column("DT_DESACTIVATION").SourceColumnName

            ' UG rows of the tree come through REL_ARBRE_UG; without any, only the base OnClick
            ' runs.
            arrArbre_UG = rowArbre.GetChildRows("REL_ARBRE_UG")
            If arrArbre_UG IsNot Nothing AndAlso arrArbre_UG.Length > 0 Then
                For Each ugRow In arrArbre_UG
                    ' UG rows without an ID_ARBRE are skipped.
                    If Not TypeOf ugRow.Item("ID_ARBRE") Is DBNull Then
                        ' An empty disappearance date reactivates the UG: STATUT becomes 300 and
                        ' DT_DESACTIVATION is cleared. Otherwise STATUT becomes 301, dated now.
                        If TypeOf rowArbre.Item("DT_DISPARITION") Is DBNull Then 'Arbre réactivé
                            ugRow.Item(tblUG.Column("DT_DESACTIVATION").SourceColumnName) = DBNull.Value
                            ugRow.Item(tblUG.Column("STATUT").SourceColumnName) = 300
                        Else
                            ugRow.Item(tblUG.Column("DT_DESACTIVATION").SourceColumnName) = DateTime.Now
                            ugRow.Item(tblUG.Column("STATUT").SourceColumnName) = 301
                        End If
                        ugRow.Update(False)

                    End If
                Next
            End If

            ' Behaviour is switched for the base OnClick call only, as in the other validations.
            Me.Behaviour = BehaviourType.DetachUG
            MyBase.OnClick(Nothing)
            Me.Behaviour = BehaviourType.ValiderArbre
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur inattendue s'est produite lors de la validation de l'arbre.", MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Marks every planning row selected in lsvPlanning as abandoned through Abandonner; without
    ''' the list, or with no selection, nothing changes.
    ''' </summary>
    Private Sub AbandonnerSelection()
        Dim lvwPlanning As Welvoto.Topoforms.Engine.Control.ListView.ListView
        Dim tblPlanning As Welvoto.Topoforms.Engine.ESRI.Data.ITable
        Dim sFieldNameCreated, sFldStatut, sFldDtRealise, sFldInterRealise As String

        Try
            tblPlanning = CType(Extension.Workspace.Dataset("").Tables("PLANNING_INTERVENTION"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            sFldStatut = tblPlanning.Column("STATUT").SourceColumnName
            sFldDtRealise = tblPlanning.Column("DT_REALISE").SourceColumnName
            sFldInterRealise = tblPlanning.Column("ID_INTERVENANT_REALISE").SourceColumnName
            sFieldNameCreated = tblPlanning.Column("CREE").SourceColumnName

            ' Column names are resolved once from the planning table and passed to Abandonner for
            ' each row.
            lvwPlanning = CType(CType(Me.FindForm, FormClass).GetControlByName(Me.FindForm, "lsvPlanning"), Welvoto.Topoforms.Engine.Control.ListView.ListView)
            If Not lvwPlanning Is Nothing Then
                ' Each selected item is cast to ListItem, and its Data is taken as a planning row.
                For Each item As Welvoto.Topoforms.Engine.Control.ListView.ListItem In lvwPlanning.SelectedItems
                    Dim pRow As Welvoto.Topoforms.Engine.Data.IRow = item.Data
                    Abandonner(pRow, sFieldNameCreated, sFldStatut, sFldDtRealise, sFldInterRealise)
                Next
            End If
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur inattendue s'est produite lors de l'abandon de la sélection.", MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Marks every planning row listed in lsvPlanning as abandoned, selected or not.
    ''' </summary>
    Private Sub AbandonnerTout()
        Dim lvwPlanning As Welvoto.Topoforms.Engine.Control.ListView.ListView
        Dim tblPlanning As Welvoto.Topoforms.Engine.ESRI.Data.ITable
        Dim sFieldNameCreated, sFldStatut, sFldDtRealise, sFldInterRealise As String

        Try
            tblPlanning = CType(Extension.Workspace.Dataset("").Tables("PLANNING_INTERVENTION"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            sFldStatut = tblPlanning.Column("STATUT").SourceColumnName
            sFldDtRealise = tblPlanning.Column("DT_REALISE").SourceColumnName
            sFldInterRealise = tblPlanning.Column("ID_INTERVENANT_REALISE").SourceColumnName
            sFieldNameCreated = tblPlanning.Column("CREE").SourceColumnName

            lvwPlanning = CType(CType(Me.FindForm, FormClass).GetControlByName(Me.FindForm, "lsvPlanning"), Welvoto.Topoforms.Engine.Control.ListView.ListView)
            If Not lvwPlanning Is Nothing Then
                ' Iterates Items, not SelectedItems, so every listed row is changed.
                For Each item As Welvoto.Topoforms.Engine.Control.ListView.ListItem In lvwPlanning.Items
                    Dim pRow As Welvoto.Topoforms.Engine.Data.IRow = item.Data
                    Abandonner(pRow, sFieldNameCreated, sFldStatut, sFldDtRealise, sFldInterRealise)
                Next
            End If
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur inattendue s'est produite lors de l'abandon de tout.", MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Sets one planning row to status 426, clears its realised date and worker, and flags it and
    ''' its parent UG_INTERVENTION row with CREE = 1.
    ''' </summary>
    Private Sub Abandonner(ByVal rowPlanning As Welvoto.Topoforms.Engine.Data.IRow, ByVal sFldCree As String, ByVal sFldStatut As String, ByVal sFldDtRealise As String, ByVal sFldIntRealise As String)
        ' Realised date and worker are cleared, so a row realised earlier loses them when it is
        ' abandoned.
        rowPlanning.Item(sFldStatut) = 426
        rowPlanning.Item(sFldDtRealise) = DBNull.Value
        rowPlanning.Item(sFldIntRealise) = DBNull.Value
        rowPlanning.Item(sFldCree) = 1
        rowPlanning.Update(False)

        Dim rowUG_Int As Welvoto.Topoforms.Engine.Data.IRow
        ' The parent link is written under the CREE column name taken from the planning table, so
        ' both tables must use the same source name.
        rowUG_Int = rowPlanning.GetParentRow("REL_UGINTERVENTION_PLANNING")
        If rowUG_Int IsNot Nothing Then
            rowUG_Int.Item(sFldCree) = 1
            rowUG_Int.Update(False)
        End If
    End Sub

    ''' <summary>
    ''' Marks every planning row selected in lsvPlanning as realised through Realiser.
    ''' </summary>
    Private Sub RealiserSelection()
        Dim lvwPlanning As Welvoto.Topoforms.Engine.Control.ListView.ListView
        Dim tblPlanning As Welvoto.Topoforms.Engine.ESRI.Data.ITable
        Dim sFieldNameCreated, sFldStatut, sFldDtRealise, sFldDtPrevu, sFldInterPrevu, sFldInterRealise As String

        Try
            tblPlanning = CType(Extension.Workspace.Dataset("").Tables("PLANNING_INTERVENTION"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            sFldDtRealise = tblPlanning.Column("DT_REALISE").SourceColumnName
            sFldDtPrevu = tblPlanning.Column("DT_PLANIFIE").SourceColumnName
            sFldInterRealise = tblPlanning.Column("ID_INTERVENANT_REALISE").SourceColumnName
            sFldInterPrevu = tblPlanning.Column("ID_INTERVENANT_PLANIFIE").SourceColumnName
            sFldStatut = tblPlanning.Column("STATUT").SourceColumnName
            sFieldNameCreated = tblPlanning.Column("CREE").SourceColumnName

            lvwPlanning = CType(CType(Me.FindForm, FormClass).GetControlByName(Me.FindForm, "lsvPlanning"), Welvoto.Topoforms.Engine.Control.ListView.ListView)
            If Not lvwPlanning Is Nothing Then
                For Each item As Welvoto.Topoforms.Engine.Control.ListView.ListItem In lvwPlanning.SelectedItems
                    Dim pRow As Welvoto.Topoforms.Engine.Data.IRow = item.Data
                    Realiser(pRow, sFieldNameCreated, sFldStatut, sFldDtRealise, sFldInterRealise, sFldDtPrevu, sFldInterPrevu)
                Next
            End If
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur inattendue s'est produite lors de la réalisation de la sélection.", MessageBoxIcon.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Marks every planning row listed in lsvPlanning as realised, selected or not; the error text
    ''' is the same as for the selection.
    ''' </summary>
    Private Sub RealiserTout()
        Dim lvwPlanning As Welvoto.Topoforms.Engine.Control.ListView.ListView
        Dim tblPlanning As Welvoto.Topoforms.Engine.ESRI.Data.ITable
        Dim sFieldNameCreated, sFldStatut, sFldDtRealise, sFldDtPrevu, sFldInterPrevu, sFldInterRealise As String

        Try
            tblPlanning = CType(Extension.Workspace.Dataset("").Tables("PLANNING_INTERVENTION"), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
            sFldDtRealise = tblPlanning.Column("DT_REALISE").SourceColumnName
            sFldDtPrevu = tblPlanning.Column("DT_PLANIFIE").SourceColumnName
            sFldInterRealise = tblPlanning.Column("ID_INTERVENANT_REALISE").SourceColumnName
            sFldInterPrevu = tblPlanning.Column("ID_INTERVENANT_PLANIFIE").SourceColumnName
            sFldStatut = tblPlanning.Column("STATUT").SourceColumnName
            sFieldNameCreated = tblPlanning.Column("CREE").SourceColumnName

            lvwPlanning = CType(CType(Me.FindForm, FormClass).GetControlByName(Me.FindForm, "lsvPlanning"), Welvoto.Topoforms.Engine.Control.ListView.ListView)
            If Not lvwPlanning Is Nothing Then
                For Each item As Welvoto.Topoforms.Engine.Control.ListView.ListItem In lvwPlanning.Items
                    Dim pRow As Welvoto.Topoforms.Engine.Data.IRow = item.Data
                    Realiser(pRow, sFieldNameCreated, sFldStatut, sFldDtRealise, sFldInterRealise, sFldDtPrevu, sFldInterPrevu)
                Next
            End If
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur inattendue s'est produite lors de la réalisation de la sélection.", MessageBoxIcon.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Sets one planning row to status 425, fills any empty realised date or worker from the
    ''' planned values, and flags it and its parent UG_INTERVENTION row with CREE = 1.
    ''' </summary>
    Private Sub Realiser(ByVal rowPlanning As Welvoto.Topoforms.Engine.Data.IRow, ByVal sFldCree As String, ByVal sFldStatut As String, ByVal sFldDtRealise As String, ByVal sFldIntRealise As String, ByVal sFldDtPlanifie As String, ByVal sFldIntPlanifie As String)
        ' Realised values already entered are kept; only empty ones copy the planned date and
        ' worker.
        If rowPlanning.Item(sFldDtRealise) Is DBNull.Value Then
            rowPlanning.Item(sFldDtRealise) = rowPlanning.Item(sFldDtPlanifie)
        End If
        If rowPlanning.Item(sFldIntRealise) Is DBNull.Value Then
            rowPlanning.Item(sFldIntRealise) = rowPlanning.Item(sFldIntPlanifie)
        End If
        ' 425 is the status ValiderSuivi counts in cpt_ab; when every planning row has it, the
        ' intervention moves to 422.
        rowPlanning.Item(sFldStatut) = 425
        rowPlanning.Item(sFldCree) = 1
        rowPlanning.Update(False)

        Dim rowUG_Int As Welvoto.Topoforms.Engine.Data.IRow
        ' The parent link is flagged as well, so its change is written together with its planning
        ' rows.
        rowUG_Int = rowPlanning.GetParentRow("REL_UGINTERVENTION_PLANNING")
        If rowUG_Int IsNot Nothing Then
            rowUG_Int.Item(sFldCree) = 1
            rowUG_Int.Update(False)
        End If
    End Sub


End Class
End Namespace
