Imports Mode = Welvoto.tfEXEInstaller.clsInstaller.enmInstallerMode
Imports Action = Welvoto.tfEXEInstaller.clsInstaller.enmInstallerAction

Public Class InstallerTests
    ' src/Arbres (Autogenerate.xml, sub/a.txt) and src/Voirie/config.xml in a new folder
    Private Shared Function NewSource() As String
        ' The trailing "/" lets callers append relative paths with "&" directly.
        Dim root As String = Path.Combine(Path.GetTempPath(), "installer-" & Guid.NewGuid().ToString("N")) & "/"
        Directory.CreateDirectory(root & "src/Arbres/sub")
        Directory.CreateDirectory(root & "src/Voirie")
        ' Empty Service and User, and two generators both starting at 1. The autogenerate tests
        ' fill these values and check them afterwards.
        File.WriteAllText(root & "src/Arbres/Autogenerate.xml", "<AutoGenerate type=""LocalXml""><Service></Service><User></User>" &
            "<Generator Table=""ARBRE"" Column=""ID_ARBRE"">1</Generator><Generator Table=""SOIN"" Column=""ID_SOIN"">1</Generator></AutoGenerate>")
        File.WriteAllText(root & "src/Arbres/sub/a.txt", "a")
        File.WriteAllText(root & "src/Voirie/config.xml", "<v/>")
        Return root
    End Function

    ' As Sub Main sets it up from "mode|root/src/|root/dst/|action"
    Private Shared Function NewInstaller(root As String, m As Mode, a As Action) As clsInstaller
        ' Copies from root/src/ to root/dst/, keeping each subfolder's name, so src/Arbres becomes
        ' dst/Arbres.
        Return New clsInstaller With {.InstallMode = m, .InstallAction = a, .SourceDir = root & "src/", .TargetDir = root & "dst/"}
    End Function

    ' Runs a timer that hands each visible form to onForm while body runs
    Private Shared Sub WithForms(onForm As Action(Of Form), body As System.Action)
        ' Ticks only while body pumps messages, for example inside a modal form's loop, so onForm
        ' runs on the UI thread while body waits. Using stops the timer once body returns.
        Using t As New Timer With {.Interval = 300}
            ' The visible forms are copied to an array first, because onForm may close them.
            AddHandler t.Tick, Sub() Array.ForEach(Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible).ToArray(), onForm)
            t.Start()
            body()
        End Using
    End Sub

    <Fact>
    Public Sub FilesInstallCopiesEverySubfolderAndFile()
        Dim root As String = NewSource()
        NewInstaller(root, Mode.CopyFiles, Action.Install).RunCopyFiles()
        Assert.Equal("a", File.ReadAllText(root & "dst/Arbres/sub/a.txt"))
        Assert.True(File.Exists(root & "dst/Arbres/Autogenerate.xml"))
        Assert.True(File.Exists(root & "dst/Voirie/config.xml"))
    End Sub

    <Fact>
    Public Sub FilesUninstallRemovesTheTarget()
        Dim root As String = NewSource()
        NewInstaller(root, Mode.CopyFiles, Action.Install).RunCopyFiles()
        ' The uninstall is checked to remove the whole target folder while leaving the source
        ' files in place.
        NewInstaller(root, Mode.CopyFiles, Action.Uninstall).RunCopyFiles()
        Assert.False(Directory.Exists(root & "dst"))
        Assert.True(File.Exists(root & "src/Arbres/sub/a.txt"))
    End Sub

    <Fact>
    Public Sub CopyWithoutSourceFolderReportsTheCause()
        ' Main leaves SourceDir unset for an empty field ("FILES||dst/")
        Dim inst As New clsInstaller With {.InstallMode = Mode.CopyFiles, .InstallAction = Action.Install, .TargetDir = "/tmp/"}
        ' Assert.Throws returns the exception, so its message can be checked to be non-empty.
        Assert.NotEmpty(Assert.Throws(Of Configuration.Install.InstallException)(Function() inst.RunCopyFiles()).Message)
    End Sub

    <Fact>
    Public Sub AutogenerateRefusesANonNumericStartThenWritesTheValues()
        Dim root As String = NewSource()
        Dim inst As clsInstaller = NewInstaller(root, Mode.Autogenerate, Action.Install)
        Dim boxes As New List(Of String), pending As Boolean
        ' The files are copied first, so dst/Arbres/Autogenerate.xml exists for RunAutogenerate
        ' and for the boxes to read.
        inst.RunCopyFiles()
        WithForms(Sub(f)
                      If TypeOf f IsNot frmAutoGenerateLocalXml Then
                          ' Records the box caption together with the target file as it is when
                          ' the box shows, to prove that nothing was saved at that moment.
                          boxes.Add(f.Text & ": " & File.ReadAllText(root & "dst/Arbres/Autogenerate.xml"))
                          f.Close()
                          Return
                      End If
                      ' The click is only posted, so later ticks can arrive before it runs. This
                      ' flag keeps the form from being filled and clicked twice.
                      If pending Then Return
                      pending = True
                      f.Controls("txtPart1").Text = "12"
                      f.Controls("txtPart2").Text = "34"
                      ' First pass, with no box yet: "abc" is refused and a box follows. The timer
                      ' records and closes it, so boxes.Count becomes 1, and the next pass enters
                      ' "500" and clicks Next again.
                      CType(f.Controls("lvwIDs"), ListView).Items(0).Text = If(boxes.Count = 0, "abc", "500")
                      ' Clicked after this tick, so a box can show while the timer runs on; a second box cancels.
                      Dim btn As Button = CType(f.Controls.Find(If(boxes.Count < 2, "btnNext", "btnCancel"), True)(0), Button)
                      f.BeginInvoke(New MethodInvoker(Sub()
                                                          btn.PerformClick()
                                                          pending = False
                                                      End Sub))
                  End Sub, AddressOf inst.RunAutogenerate)
        Assert.StartsWith("Générateur d'identifiants: ", Assert.Single(boxes))
        ' The file text recorded with the refusal box lacks "12", so the refused attempt wrote
        ' nothing.
        Assert.DoesNotContain("12", boxes(0))
        Dim doc As New Xml.XmlDocument
        doc.Load(root & "dst/Arbres/Autogenerate.xml")
        Assert.Equal("12", doc.SelectSingleNode("/AutoGenerate/Service").InnerText)
        Assert.Equal("34", doc.SelectSingleNode("/AutoGenerate/User").InnerText)
        ' XPath counts from 1, so this is the ARBRE generator, the first list item. The SOIN
        ' generator keeps its 1.
        Assert.Equal("500", doc.SelectSingleNode("/AutoGenerate/Generator[1]").InnerText)
        Assert.Equal("1", doc.SelectSingleNode("/AutoGenerate/Generator[2]").InnerText)
    End Sub

    <Fact>
    Public Sub AutogenerateLeavesAGeneratorWithoutTableAndWritesTheOthers()
        Dim root As String = NewSource()
        ' The first generator's Table attribute is empty.
        File.WriteAllText(root & "src/Arbres/Autogenerate.xml", "<AutoGenerate type=""LocalXml""><Service></Service><User></User><Generator Table="""" Column=""ID_X"">7</Generator>" &
            "<Generator Table=""ARBRE"" Column=""ID_ARBRE"">1</Generator><Generator Table=""SOIN"" Column=""ID_SOIN"">1</Generator></AutoGenerate>")
        Dim inst As clsInstaller = NewInstaller(root, Mode.Autogenerate, Action.Install)
        Dim boxes As New List(Of String), pending As Boolean
        inst.RunCopyFiles()
        WithForms(Sub(f)
                      If TypeOf f IsNot frmAutoGenerateLocalXml Then
                          boxes.Add(f.Text)
                          f.Close()
                      ElseIf Not pending Then
                          pending = True
                          f.Controls("txtPart1").Text = "12"
                          f.Controls("txtPart2").Text = "34"
                          ' The saved values 7, 500 and 1 show that item 0 of the list is the
                          ' ARBRE generator. The generator without a table keeps its 7.
                          CType(f.Controls("lvwIDs"), ListView).Items(0).Text = "500"
                          ' Next, or Annuler once saving failed with a box
                          Dim btn As Button = CType(f.Controls.Find(If(boxes.Count = 0, "btnNext", "btnCancel"), True)(0), Button)
                          f.BeginInvoke(New MethodInvoker(Sub()
                                                              btn.PerformClick()
                                                              pending = False
                                                          End Sub))
                      End If
                  End Sub, Sub() Record.Exception(Function() inst.RunAutogenerate()))
        ' No box means saving went through on the first Next.
        Assert.Empty(boxes)
        Dim doc As New Xml.XmlDocument
        doc.Load(root & "dst/Arbres/Autogenerate.xml")
        Assert.Equal({"7", "500", "1"}, doc.SelectNodes("/AutoGenerate/Generator").Cast(Of Xml.XmlNode)().Select(Function(n) n.InnerText).ToArray())
    End Sub

    <Fact>
    Public Sub AideOpensTheThematicsAutogeneratePdfWithXdgOpen()
        Dim root As String = NewSource()
        ' The PDF is placed beside the source thematic's Autogenerate.xml, and the source path is
        ' what the opener is expected to receive.
        File.WriteAllText(root & "src/Arbres/Autogenerate.pdf", "%PDF-1.4")
        ' xdg-open replaced on PATH by a script that notes the file it is asked to open
        Dim opened As String = root & "opened.txt"
        ' The script writes its first argument into opened.txt.
        File.WriteAllText(root & "xdg-open", "#!/bin/sh" & vbLf & "echo ""$1"" > """ & opened & """" & vbLf)
        Process.Start("chmod", "+x " & root & "xdg-open").WaitForExit()
        ' Putting root first on PATH makes this script found before any system xdg-open.
        Environment.SetEnvironmentVariable("PATH", root & ":" & Environment.GetEnvironmentVariable("PATH"))
        Dim inst As clsInstaller = NewInstaller(root, Mode.Autogenerate, Action.Install)
        Dim boxes As New List(Of String), ticks As Integer
        inst.RunCopyFiles()
        WithForms(Sub(f)
                      If TypeOf f IsNot frmAutoGenerateLocalXml Then
                          boxes.Add(f.Text)
                          f.Close()
                      ElseIf ticks = 0 OrElse File.Exists(opened) OrElse ticks = 20 Then
                          ' Aide first, then Annuler once xdg-open was started (or after 6 s)
                          Dim btn As Button = CType(f.Controls.Find(If(ticks = 0, "btnHelp", "btnCancel"), True)(0), Button)
                          f.BeginInvoke(New MethodInvoker(AddressOf btn.PerformClick))
                      End If
                      ticks += 1
                  End Sub, Sub() Assert.Throws(Of Configuration.Install.InstallException)(Function() inst.RunAutogenerate()))
        Assert.Empty(boxes)
        ' Trim drops the newline that echo adds.
        Assert.Equal(root & "src/Arbres/Autogenerate.pdf", File.ReadAllText(opened).Trim())
    End Sub

    <Fact>
    Public Sub WrongArgumentCountShowsTheUsageMessage()
        ' The test host's command line holds no "|", so Main sees a single field.
        Dim caption As String = Nothing
        WithForms(Sub(f)
                      caption = f.Text
                      f.Close()
                  End Sub, Sub() GetType(clsInstaller).Assembly.GetType("Welvoto.tfEXEInstaller.modGlobal").GetMethod("Main").Invoke(Nothing, Nothing))
        ' Only the caption of the last form handled is kept.
        Assert.Equal("Arguments", caption)
    End Sub

    <Fact>
    Public Sub InstallTakesModeAndFoldersFromTheContext()
        Dim root As String = NewSource()
        ' A context is built by hand. Install then reads Mode and the folders from its Parameters,
        ' not from the object's own properties.
        Dim inst As New clsInstaller With {.Context = New Configuration.Install.InstallContext()}
        ' Filled as .NET's installutil parses "/Mode=FILES /SourceDir=... /TargetDir=..."
        inst.Context.Parameters("Mode") = "FILES"
        ' These folders have no trailing "/", unlike NewInstaller's, and the copy is still
        ' expected to land under dst/Arbres.
        inst.Context.Parameters("SourceDir") = root & "src"
        inst.Context.Parameters("TargetDir") = root & "dst"
        ' An empty state dictionary is passed to Install.
        inst.Install(New Collections.Hashtable)
        Assert.Equal("a", File.ReadAllText(root & "dst/Arbres/sub/a.txt"))
    End Sub

    <Fact>
    Public Sub XmlBrowserReadsSetsAndRemovesNestedElements()
        Dim xmlFile As String = NewSource() & "src/Arbres/Autogenerate.xml"
        Dim browser As New XmlManagement.clsXmlBrowser(xmlFile)
        ' The first Generator's text, "1".
        Assert.Equal("1", browser.GetXmlDocProperty("Generator"))        ' below the root, found by tag name
        ' Returns True when the attribute was set; the first Generator's Column is changed.
        Assert.True(browser.SetXmlDocAttribute("Generator", "Column", "ID_TRONC"))
        ' The removal is written to the file, since a fresh load no longer finds Service.
        Assert.True(browser.RemoveXmlDocProperty("Service"))
        Dim doc As New Xml.XmlDocument
        doc.Load(xmlFile)
        Assert.Null(doc.SelectSingleNode("/AutoGenerate/Service"))
        Assert.Equal("ID_TRONC", doc.SelectSingleNode("/AutoGenerate/Generator[1]/@Column").Value)
    End Sub
End Class
