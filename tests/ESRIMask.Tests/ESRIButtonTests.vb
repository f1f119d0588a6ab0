Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports Welvoto.Topoforms.Engine.Binding
Imports EData = Welvoto.Topoforms.Engine.Data

''' <summary>The map buttons of a parcel's record form: locate, add to the map selection, draw a
''' new well linked to the parcel, delete, pick a well on the map.</summary>
Public Class ESRIButtonTests
    ''' <summary>
    ''' Top comes from the fourth letter of the name in "LSADPF": btnLocate gives L at 0 and Top 40,
    ''' btnSelect 70, btnAdd 100, btnDelete 130, btnPick 160, btnFormLocate (F at 5) 190. The
    ''' arithmetic runs before the &amp; joins.
    ''' </summary>
    Private Shared Function Button(ByVal name As String, ByVal props As String) As String
        Return Element(name, "ESRIButton", "<Top value=""" & 40 + 30 * "LSADPF".IndexOf(name(3)) & """/><Text value=""" & name & """/>" & props, assembly:=EMask)
    End Function

    Private Shared Function Sent(ByVal control As String) As String
        ' A binder whose DataSender sends to the receiver "parcel", the form itself, so the button
        ' acts on the form's record.
        Return ControlBinder(control, "<control data_sender_node=""s""><s " & Bind & "class_name=""Welvoto.Topoforms.Engine.Binding.DataSender""><r receiver_identifier=""parcel""/></s></control>")
    End Function

    ''' <summary>The parcel form (bound to parcel 3) with its name, the buttons and the list of the wells selected on the map.</summary>
    Private Shared Function Open(Optional ByVal addObject As String = "WELL") As Form
        ' Rewrites the list made by RowList to add a filler manager that fills it from the map
        ' selection of WELL. Both Replace calls depend on the exact opening tags RowList emits; if
        ' those change, the list stays unfilled.
        Dim wells = RowList("lvwWells").Replace("<control column_headers_node=""cols""", "<control filler_manager_node=""fm"" column_headers_node=""cols""").Replace("<lic ",
            "<fm " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.Filler.Manager"" fillers_node=""f""><f assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.Hashtable"">" &
            "<sel assembly_name=""WelvotoTopoformsEngineESRIData"" class_name=""Welvoto.Topoforms.Engine.Tool.SelectionInterpretor"" selection_table=""WELL""/></f></fm><lic ")
        ' btnLocate and btnSelect get a plain binder; btnFormLocate, btnAdd, btnDelete and btnPick
        ' go through the form by a sender.
        Load(Form("parcel", Mask, "Welvoto.Topoforms.Engine.Mask.FormClass", "",
            Element("txtName", "TextBox", "<Top value=""10""/>") &
            Button("btnLocate", "<Behaviour value=""Locate""/>") & Button("btnFormLocate", "<Behaviour value=""Locate""/>") & Button("btnSelect", "<Behaviour value=""SelectOnMap""/>") &
            Button("btnAdd", "<Behaviour value=""AddGraphic""/><ObjectName value=""" & addObject & """/>") & Button("btnDelete", "<Behaviour value=""DeleteGraphic""/>") &
            Button("btnPick", "<Behaviour value=""SelectGraphic""/><ObjectName value=""WELL""/>") &
            Element("lvwWells", "ListView.ListView", "<Left value=""150""/><View value=""Details""/><Height value=""150""/><Width value=""200""/>"),
            FieldBinder("txtName", "NAME") & ControlBinder("btnLocate", "<control/>") & Sent("btnFormLocate") & ControlBinder("btnSelect", "<control/>") & Sent("btnAdd") & Sent("btnDelete") & Sent("btnPick") & wells))
        Dim parcel = CType(Receiver("parcel"), Form)
        ' The form is bound to parcel 3, Gamma Nord, whose polygon spans x 40 to 50.
        CType(parcel, IDataReceiver).BindData(Parcels("OBJECTID = 3"), "")
        Return parcel
    End Function

    Private Shared Sub Click(ByVal form As Form, ByVal name As String)
        CType(Find(form, name), System.Windows.Forms.Button).PerformClick()
    End Sub

    <Fact>
    Public Sub LocateZoomsToTheRecordAlsoThroughItsFormAndSelectOnMapSelectsIt()
        Dim parcel = Open()
        For Each name In {"btnLocate", "btnFormLocate"}
            ' The extent is reset before each click, so each button has to move the view on its
            ' own.
            CType(Map.Document, IMxDocument).ActiveView.Extent = New ESRI.ArcGIS.Geometry.EnvelopeClass() With {.XMin = 0, .YMin = 0, .XMax = 10, .YMax = 10}
            Click(parcel, name)
            Dim extent = CType(Map.Document, IMxDocument).ActiveView.Extent
            Assert.InRange(extent.XMin, 36, 40)
            Assert.InRange(extent.XMax, 50, 54)
        Next
        Click(parcel, "btnSelect")
        ' "3" is the parcel's OID on the parcel layer (index 0).
        Assert.Equal("3", Selected(0))
        Assert.Empty(User.Shown)
        parcel.Close()
    End Sub

    <Fact>
    Public Sub AddGraphicLinksTheFeatureDrawnToTheRecord()
        Dim parcel = Open()
        Dim editor = CType(Map.FindExtensionByCLSID(New UIDClass() With {.Value = "esriEditor.Editor"}), Editor)
        editor.StartEditing(CType(CType(Layer(1).FeatureClass, ESRI.ArcGIS.Geodatabase.IDataset).Workspace, ESRI.ArcGIS.Geodatabase.IWorkspace))
        editor.SetCurrentLayer(Layer(1), 0)
        Click(parcel, "btnAdd")
        ' (45, 6) lies inside parcel 3's polygon, 40 to 50 by 0 to 10.
        editor.AddPoint(New ESRI.ArcGIS.Geometry.PointClass() With {.X = 45, .Y = 6}, False)
        Dim linked = Ws.Dataset()("WELL").Select("PID = 3")
        Assert.Single(linked)
        Assert.Equal("3", Selected(0))                          ' the record is selected, the new well is not
        Assert.Equal("", Selected(1))
        Assert.Empty(User.Shown)
        parcel.Close()
    End Sub

    <Fact>
    Public Sub IsBehaviourMatchesOnlyTheButtonsBehaviour()
        Dim button As New Global.Welvoto.Topoforms.Engine.Control.ESRIButton() With {.Behaviour = Global.Welvoto.Topoforms.Engine.Control.ESRIButton.BehaviourType.SelectGraphic}
        Assert.True(button.IsBehaviour(Global.Welvoto.Topoforms.Engine.Control.ESRIButton.BehaviourType.SelectGraphic))
        Assert.False(button.IsBehaviour(Global.Welvoto.Topoforms.Engine.Control.ESRIButton.BehaviourType.Locate))
        Assert.False(button.IsBehaviour(Global.Welvoto.Topoforms.Engine.Control.ESRIButton.BehaviourType.DeleteGraphic))
    End Sub

    <Fact>
    Public Sub DeleteGraphicDeletesTheRecord()
        Dim parcel = Open()
        ' The confirmation the delete asks is answered Yes.
        User.Answer = DialogResult.Yes
        Click(parcel, "btnDelete")
        Assert.Empty(Ws.Dataset()("PARCEL").Select("OBJECTID = 3"))
        parcel.Close()
    End Sub

    <Fact>
    Public Sub SelectGraphicLetsTheUserPickAWellOnTheMap()
        Dim parcel = Open()
        Dim previous = Map.CurrentTool
        Click(parcel, "btnPick")
        Assert.False(Layer(0).Selectable)                        ' only the wells can be picked
        Assert.True(Layer(1).Selectable)
        Dim wells = CType(Layer(1), IFeatureSelection)
        wells.SelectFeatures(New ESRI.ArcGIS.Geodatabase.QueryFilterClass() With {.WhereClause = "NAME = 'W2'"}, esriSelectionResultEnum.esriSelectionResultNew, False)
        ' SelectionChanged is raised by hand, as the map does after a selection, to end the pick.
        wells.SelectionChanged()
        Assert.Equal("W2", Listed(Find(parcel, "lvwWells")))      ' the record is bound again with the pick
        Assert.True(Layer(0).Selectable)                         ' the layers are as they were
        Assert.Same(previous, Map.CurrentTool)
        Assert.Empty(User.Shown)
        parcel.Close()
    End Sub

    <Fact>
    Public Sub MapButtonsReportWhatIsMissingAndAPickWithoutSelectionEndsThePick()
        Dim parcel = Open(addObject:="")
        Click(parcel, "btnAdd")
        ' The message is compared with the resource text, so it follows the resource file.
        Assert.StartsWith(Welvoto.Topoforms.Engine.ESRI.Mask.modGlobal.ResMan.GetString("ERR_OBJECTNAME_EMPTY"), User.Shown.Last())
        ' With the wells hidden, the pick refuses to start.
        Layer(1).Visible = False
        Click(parcel, "btnPick")
        Assert.Contains("n'est pas visible", User.Shown.Last())
        Assert.True(Layer(0).Selectable)                         ' nothing changed
        Layer(1).Visible = True
        Click(parcel, "btnPick")
        CType(Layer(0), IFeatureSelection).SelectionChanged()    ' a change with no well selected
        Assert.StartsWith("Aucune entité n'est sélectionnée.", User.Shown.Last())
        Assert.True(Layer(0).Selectable)
        ' The count is kept to show that the next selection change adds no message.
        Dim count = User.Shown.Count
        CType(Layer(0), IFeatureSelection).SelectionChanged()    ' the pick has ended
        Assert.Equal(count, User.Shown.Count)
        parcel.Close()
    End Sub
End Class
