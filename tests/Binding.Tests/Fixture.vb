Imports System.IO
Imports System.Windows.Forms
Imports Welvoto.Topoforms.Engine.API

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>An in-memory table whose changes go through the counting connection.</summary>
Public Class ConnectedTable
    Inherits Table
    ''' <summary>
    ''' Shared by every ConnectedTable the framework builds from class_name; each Fixture puts in a
    ''' new one, and the assembly attribute runs tests one at a time, so two fixtures never write to
    ''' it at once.
    ''' </summary>
    Public Shared Connection As New LoggingConnection
    Public Overrides ReadOnly Property TransactionConnection As IConnection
        Get
            Return Connection
        End Get
    End Property
End Class

''' <summary>One XML file: an in-memory CITY table (no adapter) and a binding manager whose binders
''' bind its columns to the form's controls txtName, chkActive and txtFounded.</summary>
Public Class Fixture
    ''' <summary>
    ''' Ends in a space so it can sit directly before the next attribute, as in "&lt;binder " &amp;
    ''' B &amp; "class_name=...".
    ''' </summary>
    Public Const B As String = "assembly_name=""WelvotoTopoformsEngineBinding"" "
    Public Form As New HostForm With {.Name = "form"}
    Public Table As ITable
    Public Manager As IManager
    Public Doc As XmlLineInfoDocument
    Public TxtName As New TextBox With {.Name = "txtName"}
    Public ChkActive As New CheckBox With {.Name = "chkActive"}
    Public TxtFounded As New TextBox With {.Name = "txtFounded"}

    ''' <summary>A binder of control ctl with one Class whose Info.Field has the given attributes.</summary>
    Public Shared Function Binder(ByVal ctl As String, ByVal field As String, Optional ByVal identifier As String = Nothing) As String
        ' Each default="#/root/d/..." points at a template under <d> that carries the
        ' assembly_name and class_name the element lacks; for example, Binder("lblEcho", f,
        ' "echo") gives <lblEcho name="lblEcho" identifier="echo" default="#/root/d/binder"
        ' binding_classes_node="c">, holding one c list with one cls, which holds an i field with
        ' the attributes f.
        Return "<" & ctl & " name=""" & ctl & """" & If(identifier Is Nothing, "", " identifier=""" & identifier & """") & " default=""#/root/d/binder"" binding_classes_node=""c""><c default=""#/root/d/list"">" &
            "<cls default=""#/root/d/cls"" binding_info_node=""i""><i default=""#/root/d/field"" " & field & "/></cls></c></" & ctl & ">"
    End Function

    ''' <summary>
    ''' managerInner goes in as extra attributes of &lt;manager&gt; and more as extra children after
    ''' &lt;binders&gt;; DataSenderRoutesRowsToReceiversByIdentifier uses both to add a sender and
    ''' its receivers.
    ''' </summary>
    Public Sub New(Optional ByVal managerInner As String = "", Optional ByVal more As String = "")
        Dim xmlText As String = "<root><d>" &
            "<table assembly_name=""Binding.Tests"" class_name=""Binding.Tests.ConnectedTable"" row_assembly_name=""WelvotoTopoformsEngineData"" row_class_name=""Welvoto.Topoforms.Engine.Data.Row"" commands_node=""#/root/d/commands""/>" &
            "<col assembly_name=""WelvotoTopoformsEngineData"" class_name=""Welvoto.Topoforms.Engine.Data.Column""/>" &
            "<commands assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.Hashtable""/>" &
            "<binder " & B & "class_name=""Welvoto.Topoforms.Engine.Binding.Control.Binder""/>" &
            "<list assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.ArrayList""/>" &
            "<cls " & B & "class_name=""Welvoto.Topoforms.Engine.Binding.Class.Class"" binding_type_assembly_name=""WelvotoTopoformsEngineBinding"" binding_type_class_name=""Welvoto.Topoforms.Engine.Binding.Type.Object""/>" &
            "<field " & B & "class_name=""Welvoto.Topoforms.Engine.Binding.Info.Field""/></d>" &
            "<workspace assembly_name=""WelvotoTopoformsEngineData"" class_name=""Welvoto.Topoforms.Engine.Data.Workspace"" dataset_node=""dataset"">" &
            "<dataset assembly_name=""WelvotoTopoformsEngineData"" class_name=""Welvoto.Topoforms.Engine.Data.Dataset"" tables_node=""tables"" relations_node=""relations""><tables>" &
            "<CITY name=""CITY"" columns_node=""columns"" default=""#/root/d/table""><columns>" &
            "<ID type=""System.Int32"" key=""true"" default=""#/root/d/col""/>" &
            "<NAME type=""System.String"" mandatory=""true"" default=""#/root/d/col""/>" &
            "<ACTIVE type=""System.Boolean"" default=""#/root/d/col""/>" &
            "<FOUNDED type=""System.DateTime"" default=""#/root/d/col""/>" &
            "</columns></CITY></tables><relations/></dataset></workspace>" &
            "<manager " & B & "class_name=""Welvoto.Topoforms.Engine.Binding.Manager"" control_binders_node=""binders"" " & managerInner & ">" &
            "<binders assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.Hashtable"">" &
            Binder("txtName", "binding_field_name=""NAME"" property_name=""Text"" validate=""true"" description=""Nom""") &
            Binder("chkActive", "binding_field_name=""ACTIVE"" property_name=""Checked""") &
            Binder("txtFounded", "binding_field_name=""FOUNDED"" property_name=""Text"" format=""#dd.MM.yyyy"" culture=""en-US"" null_value=""12/25/2000"" property_null_value=""25.12.2000""") &
            "</binders>" & more & "</manager></root>"
        ' A fresh folder for each Fixture keeps the forms.xml of different fixtures apart; the
        ' document is given the file path and then loads that file.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "binding-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim file As String = Path.Combine(dir, "forms.xml")
        System.IO.File.WriteAllText(file, xmlText)
        Doc = New XmlLineInfoDocument(file)
        Doc.Load(file)

        ' The culture applies to the whole test thread and each Fixture sets it again, so a test
        ' does not depend on which tests ran before it.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-CH")
        ' The workspace is the 006 test configuration: tables without adapter_node keep their rows in memory.
        Dim ws As New Workspace
        ' Error messages are turned off only around Create, and the Finally block turns them back
        ' on even when Create throws.
        App.ShowErrorMessage = False
        Try
            ws.Create(Nothing, Doc.DocumentElement("workspace"))
        Finally
            App.ShowErrorMessage = True
        End Try
        ' The new connection is installed after the workspace is built, so Log holds only what
        ' happens once construction is done.
        ConnectedTable.Connection = New LoggingConnection
        Table = ws.Dataset()("CITY")
        Form.Ws = ws
        ' The controls are on the form before the manager is created, because the binders in its
        ' XML are named after them.
        Form.Controls.AddRange(New Control() {TxtName, ChkActive, TxtFounded})

        Manager = CreateManager(Doc.DocumentElement("manager"))
    End Sub

    ''' <summary>Creates a manager from its element as a form does (assembly_name/class_name).</summary>
    Public Function CreateManager(ByVal element As XmlElement) As IManager
        ' There are two steps: CreateInstance builds the object named by assembly_name and
        ' class_name, then Create hands it the form and its own element.
        Dim m As IManager = CType(New XML(element).CreateInstance(), IManager)
        m.Create(Form, element)
        Return m
    End Function

    Public Function AddRow(ByVal id As Integer, ByVal name As Object, Optional ByVal active As Boolean = False) As IRow
        ' FOUNDED is always 1 August 1191, the date BindsRowToControlsAndBack expects to see as
        ' 01.08.1191, and the closing Update leaves the new row not dirty, which that test checks.
        Dim row As IRow = Table.AddNewRow()
        row("ID") = id : row("NAME") = name : row("ACTIVE") = active
        row("FOUNDED") = New Date(1191, 8, 1)
        row.Update()
        Return row
    End Function

    Public ReadOnly Property Log As String
        Get
            ' This reads the shared connection at the moment of the call, so it is the one the
            ' most recently built Fixture installed.
            Return ConnectedTable.Connection.Log
        End Get
    End Property
End Class
