Imports System.IO
Imports Microsoft.Win32

''' <summary>Value generators run by Row.Update (on_update_only ones before saving, the others on commit).</summary>
Public Class GeneratorTests
    ''' <summary>
    ''' Closes a plain column element with the shared column defaults.
    ''' </summary>
    Private Const Col As String = " default=""#/root/d/col""/>"

    ''' <summary>
    ''' GEN holds the plain inputs ID, PID, D, QTY and CODE, followed by the generator columns
    ''' passed in.
    ''' </summary>
    Private Shared Function GenTable(ByVal cols As String) As String
        Return "<GEN name=""GEN"" columns_node=""columns"" default=""#/root/d/table""><columns>" &
            "<ID type=""System.Int32"" key=""true""" & Col & "<PID type=""System.Int32""" & Col &
            "<D type=""System.DateTime""" & Col & "<QTY type=""System.Int32""" & Col & "<CODE type=""System.String""" & Col &
            cols & "</columns></GEN>"
    End Function

    ''' <summary>
    ''' Links GEN.PID to PARENT.ID for the ParentValue generator, which refers to it as PG.
    ''' </summary>
    Private Const PG As String = "<PG name=""PG"" parent_table=""PARENT"" parent_columns=""ID"" child_table=""GEN"" child_columns=""PID"" default=""#/root/d/rel""/>"

    <Fact>
    Public Sub EachGeneratorFamilyFillsItsColumn()
        ' The registry generator reads K under this current-user key, so the value must exist
        ' before Update.
        Using k = Registry.CurrentUser.CreateSubKey("Software\DataTests")
            k.SetValue("K", "v1")
        End Using
        Dim cols = GenCol("GUID", "String", "UniqueIDByGUID", "format=""N""") &
            GenCol("TICKS", "String", "UniqueIDByTicks", "class_unique_id=""T""") &
            GenCol("CDATE", "DateTime", "CreationDate") & GenCol("CUSER", "String", "CreationUser") &
            GenCol("CYEAR", "Int32", "CreationYear") & GenCol("MUSER", "String", "CurrentUser") &
            GenCol("MDATE", "DateTime", "ModificationDate") &
            GenCol("PLUS", "DateTime", "AddToDate", "date_column_name=""D"" number_of_days=""1"" number_of_months=""1"" number_of_years=""1""") &
            GenCol("DCODE", "String", "CreateDateCode", "date_column_name=""D"" code_column_name=""CODE""") &
            GenCol("PVAL", "String", "ParentValue", "relation=""PG"" columns=""ID,NAME""") &
            GenCol("TVAL", "String", "TableValue", "table_name=""PARENT"" column_name=""NAME"" where_clause=""ID = [PID]""") &
            GenCol("REG", "String", "ValueFromRegistry", "registry_path=""Software\DataTests"" registry_key=""K""") &
            "<exp_TOTAL type=""System.Int32"" expression=""QTY * 2""" & Col & GenCol("TOTAL", "Int32", "ColumnExpression")
        ' LAST is a generator column on PARENT that looks across PC for the CODE of the child with
        ' the largest CID.
        Dim ds = Config.Open(Config.Xml(GenTable(cols), PG, parentCols:=GenCol("LAST", "String", "MaxFromRelation", "relation_name=""PC"" column_name=""CODE"" max_column_name=""CID"""))).Dataset()
        Config.Add(ds("PARENT"), "ID", 1, "NAME", "Bern")
        ' Child 11 is added before child 10, so the maximum is decided by CID and not by insertion
        ' order.
        Config.Add(ds("CHILD"), "CID", 11, "PID", 1, "CODE", "B")
        Config.Add(ds("CHILD"), "CID", 10, "PID", 1, "CODE", "A")
        ' D = 2020-01-31 feeds PLUS and DCODE, and PID = 1 points at Bern for PVAL and TVAL.
        Dim g = Config.Add(ds("GEN"), "ID", 1, "PID", 1, "D", #1/31/2020#, "QTY", 3, "CODE", "X")
        ' A single Update fills every generator column on the row.
        g.Update()

        ' Format N gives 32 hex digits with no hyphens.
        Assert.Equal(32, CStr(g("GUID")).Length)
        ' class_unique_id T is the prefix of the ticks value.
        Assert.StartsWith("T", CStr(g("TICKS")))
        Assert.Equal(Date.Today, g("CDATE"))
        Assert.Equal(Environment.UserName, g("CUSER"))
        Assert.Equal(Date.Today.Year, g("CYEAR"))
        Assert.Equal(Environment.UserName, g("MUSER"))
        Assert.Equal(Date.Today, g("MDATE"))
        ' Adding one day to 2020-01-31 gives 2020-02-01, one month more gives 2020-03-01, and one
        ' year more gives 2021-03-01.
        Assert.Equal(#3/1/2021#, g("PLUS"))            ' days, months and years add up
        ' The date as yyyy_MM_dd, an underscore, then CODE.
        Assert.Equal("2020_01_31_X", g("DCODE"))
        ' The PG parent's ID and NAME joined by a hyphen.
        Assert.Equal("1-Bern", g("PVAL"))
        ' [PID] takes the row's PID, 1, so the where clause finds Bern.
        Assert.Equal("Bern", g("TVAL"))
        Assert.Equal("v1", g("REG"))
        ' TOTAL takes its value from the expression column exp_TOTAL: QTY * 2 = 3 * 2.
        Assert.Equal(6, g("TOTAL"))
        Assert.Equal("B", ds("PARENT").Select()(0)("LAST"))   ' child with the largest CID
    End Sub
End Class

''' <summary>LocalXml reads service, user and counter from the local Autogenerate.xml and writes the counter back.</summary>
Public Class LocalXmlTests
    <Fact>
    Public Sub NumbersFromAutogenerateXmlAndCounterWrittenBack()
        ' Each test gets a fresh local folder with the thematic subfolder th, where the generator
        ' looks for Autogenerate.xml.
        Dim local As String = Path.Combine(Path.GetTempPath(), "data-tests-local-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(local, "th"))
        Dim file As String = Path.Combine(local, "th", "Autogenerate.xml")
        System.IO.File.WriteAllText(file, "<AutoGenerate type=""LocalXml""><Service>123</Service><User>45</User>" &
                                    "<Generator Table=""CHILD"" Column=""NUM"">41</Generator></AutoGenerate>")
        ' The machine-wide Local path for this TopoForms version points the generator at that
        ' folder.
        Using k = Registry.LocalMachine.CreateSubKey("Software\Welvoto\TopoForms\Version " & App.GetTopoFormsVersion() & "\Local")
            k.SetValue("Path", local)
        End Using
        ' The thematic name selects the th subfolder.
        App.ThematicName = "th"
        Dim ds = Config.Open(Config.Xml(childCols:=GenCol("NUM", "Int64", "LocalXml"))).Dataset()
        Config.Add(ds("PARENT"), "ID", 1, "NAME", "Bern")
        Dim row = Config.Add(ds("CHILD"), "CID", 10, "PID", 1)
        row.Update()
        ' Service 123, user 45 and the counter 41 advanced to 42, padded to seven digits: 123, 45,
        ' 0000042.
        Assert.Equal(123450000042L, row("NUM"))
        ' The advanced counter is saved back to the file.
        Assert.Contains(">42<", System.IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub CounterAtItsLengthIsNotIssued()
        ' 9999999 fills all seven counter digits, so the next value, 10000000, no longer fits.
        Dim local As String = Path.Combine(Path.GetTempPath(), "data-tests-local-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(local, "th"))
        Dim file As String = Path.Combine(local, "th", "Autogenerate.xml")
        System.IO.File.WriteAllText(file, "<AutoGenerate type=""LocalXml""><Service>123</Service><User>45</User>" &
                                    "<Generator Table=""CHILD"" Column=""NUM"">9999999</Generator></AutoGenerate>")
        Using k = Registry.LocalMachine.CreateSubKey("Software\Welvoto\TopoForms\Version " & App.GetTopoFormsVersion() & "\Local")
            k.SetValue("Path", local)
        End Using
        App.ThematicName = "th"
        Dim ds = Config.Open(Config.Xml(childCols:=GenCol("NUM", "Int64", "LocalXml"))).Dataset()
        Config.Add(ds("PARENT"), "ID", 1, "NAME", "Bern")
        Dim row = Config.Add(ds("CHILD"), "CID", 10, "PID", 1)
        ' No number is issued: Update throws, NUM stays null and the file keeps the old counter.
        Assert.Throws(Of API.AppException)(Sub() row.Update())
        Assert.Equal(DBNull.Value, row("NUM"))
        Assert.Contains(">9999999<", System.IO.File.ReadAllText(file))
    End Sub
End Class
