Imports System.IO
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports Welvoto.Topoforms.Engine.API

' One class at a time: RegistryTests sets an environment variable, which must not change while
' another test's native code reads the environment.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class XmlCreationTests
    ''' <summary>
    ''' LoadDoc writes the xml into a fresh temp folder under the given name and loads it with that
    ''' path. DocName then gives the folder where xref files are looked up, and error messages name
    ''' the file.
    ''' </summary>
    Private Shared Function LoadDoc(ByVal xml As String, Optional ByVal name As String = "cfg.xml") As XmlLineInfoDocument
        Dim dir As String = Path.Combine(Path.GetTempPath(), "engine-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim file As String = Path.Combine(dir, name)
        System.IO.File.WriteAllText(file, xml)
        Dim doc As New XmlLineInfoDocument(file)
        doc.Load(file)
        Return doc
    End Function

    <Fact>
    Public Sub LoadTag_FollowsDefaultAndXref()
        ' a gets its color through the default reference to d while keeping its own size. b gets
        ' its color from other.xml through xref_node. other.xml is written after the document is
        ' loaded but before LoadTag reads it.
        Dim doc = LoadDoc("<root><defaults><d color=""red""/></defaults>" &
                          "<a default=""#/root/defaults/d"" size=""4""/>" &
                          "<b xref_file_name=""other.xml"" xref_node=""#/other/x""/></root>")
        System.IO.File.WriteAllText(Path.Combine(Path.GetDirectoryName(doc.DocName), "other.xml"), "<other><x color=""blue""/></other>")
        Dim a As New XML(doc.DocumentElement("a"))
        Assert.Equal(4, a.LoadTag("size", "integer"))
        Assert.Equal("red", a.LoadTag("color", "string"))
        Assert.Equal("blue", New XML(doc.DocumentElement("b")).LoadTag("color", "string"))
        Assert.Equal("d", New XML(doc.DocumentElement("a")).LoadReferenceTag("default").Name)
    End Sub

    <Fact>
    Public Sub CollectionsCreateOneObjectPerChildElement()
        ' Each child element of list becomes one object. The Hashtable keys them by element name,
        ' so the key is "first" even though that element has name="one". The ArrayList keeps
        ' document order, so the second child, with Identifier "second", is at index 1.
        Dim doc = LoadDoc("<root><list assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.Hashtable"">" &
                          "<first assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.ArrayList"" name=""one""/>" &
                          "<second assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.ArrayList""/>" &
                          "</list></root>")
        Dim pXml As New XML(doc.DocumentElement("list"))
        Dim table As IObject = pXml.CreateInstance()
        table.Create(Nothing, doc.DocumentElement("list"))
        Dim hash = CType(table, Welvoto.Topoforms.Engine.Collection.Hashtable)
        Assert.Equal(2, hash.Count)
        Assert.True(hash.ContainsKey("first"))
        Assert.True(hash.ContainsKey("second"))

        Dim list As New Welvoto.Topoforms.Engine.Collection.ArrayList
        list.Create(Nothing, doc.DocumentElement("list"))
        Assert.Equal(2, list.Count)
        Assert.Equal("second", CType(list(1), IObject).Identifier)
    End Sub

    <Fact>
    Public Sub MissingRequiredAttributeNamesFileAndLine()
        Dim doc = LoadDoc("<root>" & vbLf & "<a/>" & vbLf & "</root>", "forms_cfg.xml")
        Dim ex = Assert.Throws(Of AppException)(Function() New XML(doc.DocumentElement("a")).LoadTag("name", "string"))
        Dim msg As String = ex.GetMsg()
        Assert.Contains("'name'", msg)
        Assert.Contains("forms_cfg.xml ( line : 2", msg)
    End Sub

    <Fact>
    Public Sub UnknownClassGivesCreateInstanceError()
        ' Neither the assembly nor the class exists, and the error must name both of them.
        Dim doc = LoadDoc("<root><a assembly_name=""NoSuchAssembly"" class_name=""X.Y""/></root>")
        Dim ex = Assert.Throws(Of AppException)(Function() New XML(doc.DocumentElement("a")).CreateInstance())
        Assert.Contains("X.Y", ex.Message)
        Assert.Contains("NoSuchAssembly", ex.Message)
    End Sub
End Class

Public Class TraceTests
    <Fact>
    Public Sub TraceWritesMessageAndXmlLocation()
        Dim log As String = Path.GetTempFileName()
        Dim doc As New XmlLineInfoDocument("t.xml")
        doc.LoadXml("<root>" & vbLf & "<a/></root>")
        App.Initialize("Run", log)
        App.Trace("first %0", App.logSeverity.Error, , doc.DocumentElement("a"))
        Dim lateBound As Object = "second"
        App.Trace(lateBound, App.logSeverity.Warning)
        App.Trace("hidden", App.logSeverity.Debug)
        App.Terminate()
        Dim text As String = System.IO.File.ReadAllText(log)
        Assert.StartsWith("** Run - ", text)
        Assert.Contains("second", text)
        Assert.Contains("t.xml ( line : 2", text)
        Assert.DoesNotContain("hidden", text)
    End Sub
End Class

''' <summary>Registry values of the engine, in a machine registry of the tests' own (Mono's file
''' registry), so that the machine's values, the licence's among them, are left alone.</summary>
Public Class RegistryTests
    ''' <summary>
    ''' AppKey uses the same version string that App reads, so App finds the values the tests write
    ''' under it.
    ''' </summary>
    Private Shared ReadOnly AppKey As String = "Software\Welvoto\TopoForms\Version " & App.GetTopoFormsVersion() & "\Application"
    Private Const LicenceKey As String = "SYSTEM\\CurrentControlSet\\Hardware Profiles\\Security\TPFRMS"

    ''' <summary>
    ''' Runs before the class's first registry access. It points the Mono file registry at a fresh
    ''' temp folder.
    ''' </summary>
    Shared Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "engine-tests-" & Guid.NewGuid().ToString("N"), "registry"))
    End Sub

    <Fact>
    Public Sub WorkspacePathComesFromRegistryAndMustExist()
        ' App returns the registry path with a trailing backslash. Once the folder is deleted, the
        ' same call throws an AppException naming the path.
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        Using k = Registry.LocalMachine.CreateSubKey(AppKey)
            k.SetValue("Path", dir)
        End Using
        Assert.Equal(dir & "\", App.GetTopoFormsWorkspacePath())
        Directory.Delete(dir)
        Dim ex = Assert.Throws(Of AppException)(Function() App.GetTopoFormsWorkspacePath())
        Assert.Contains(dir, ex.Message)
    End Sub

    ''' <summary>The encrypted text holds the password and its closing NUL (one byte more than
    ''' the password), the last byte the decryptor leaves out.</summary>
    <Fact>
    Public Sub AesDecryptPassUsesRegistryKeyAndIV()
        ' The key bytes are 1 to 16 and the IV bytes are 100 to 115. The encryption is CFB with
        ' zero padding, truncated to the plaintext length, so the cipher is exactly as long as the
        ' password plus its NUL.
        Dim key As Byte() = Enumerable.Range(1, 16).Select(Function(i) CByte(i)).ToArray()
        Dim iv As Byte() = Enumerable.Range(100, 16).Select(Function(i) CByte(i)).ToArray()
        Dim plain As Byte() = System.Text.Encoding.UTF8.GetBytes("s3cret-pass" & vbNullChar)
        Dim cipher As Byte()
        Using aes As New RijndaelManaged With {.Mode = CipherMode.CFB, .Padding = PaddingMode.Zeros, .KeySize = 128, .BlockSize = 128, .Key = key, .IV = iv}
            cipher = aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length).Take(plain.Length).ToArray()
        End Using
        Using k = Registry.LocalMachine.CreateSubKey(AppKey)
            ' The key and IV are stored as hex strings without dashes, and the cipher is passed to
            ' App in base64.
            k.SetValue("AesKey", BitConverter.ToString(key).Replace("-", ""))
            k.SetValue("AesIV", BitConverter.ToString(iv).Replace("-", ""))
        End Using
        Assert.Equal("s3cret-pass", App.AesDecryptPass(Convert.ToBase64String(cipher)))
    End Sub

    <Fact>
    Public Sub LicenceDelayRefusesOnceExpired()
        ' With no licence key, Delay is 999. With Delay 6 and a First date a year back, the delay
        ' must be zero or less. The finally block removes the key whether or not the assert fails.
        Registry.LocalMachine.DeleteSubKeyTree(LicenceKey, False)
        Assert.Equal(999, New App().Delay)
        Using k = Registry.LocalMachine.CreateSubKey(LicenceKey)
            k.SetValue("Delay", "6")
            k.SetValue("First", Date.Today.AddYears(-1).ToString("d"))
        End Using
        Try
            Assert.True(New App().Delay <= 0)
        Finally
            Registry.LocalMachine.DeleteSubKeyTree(LicenceKey, False)
        End Try
    End Sub
End Class

Public Class InfoMsgBoxTests
    ''' <summary>The one box shows a long message, then a short question: each time the label is as
    ''' tall as its wrapped text and the visible buttons lie inside the box.</summary>
    <Fact>
    Public Sub EachMessageFitsItsTextAndButtons()
        Dim box As New InfoMsgBox
        Dim faults As New List(Of String)
        ' The Tick handler runs while box.Show is open. It stops the timer, checks the layout, and
        ' closes the box. That is why the timer is started again before the second Show.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   timer.Stop()
                                   Dim text As Control = box.Controls("lblText")
                                   If text.Height < TextRenderer.MeasureText(text.Text, text.Font, New Drawing.Size(text.Width, 0), TextFormatFlags.WordBreak).Height Then faults.Add("text cut")
                                   For Each b In box.Controls.OfType(Of Button)().Where(Function(c) c.Visible AndAlso Not box.ClientRectangle.Contains(c.Bounds))
                                       faults.Add(b.Text & " outside")
                                   Next
                                   box.Close()
                               End Sub
        timer.Start()
        box.Show(String.Join(" ", Enumerable.Repeat("Une phrase assez longue pour remplir la boîte.", 12)), "Topoforms", MessageBoxButtons.OK, MessageBoxIcon.Information)
        timer.Start()
        ' Closing the Yes/No box from the timer, without a button press, must give No.
        Assert.Equal(DialogResult.No, box.Show("Supprimer cette ville ?", MessageBoxButtons.YesNo, MessageBoxIcon.Question))
        Assert.Empty(faults)
    End Sub
End Class
