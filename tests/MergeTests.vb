''' <summary>
''' Each test copies sample decks into a new folder, runs the built program there as its users do
''' (mono ValneRio.exe, MONO_IOMAP=all, with a registry of its own) and reads what it left with the
''' stand-in for PowerPoint. The order in which the decks are found is not known, so no test relies
''' on it.
''' </summary>
Public Class MergeTests
    Implements IDisposable

    ''' <summary>
    ''' Connections and AssertRenumbered cut this prefix plus a fixed word off tag names.
    ''' "DATACONNECTION " is 15 characters and "SLIDEDATACONNECTION " is 20, so "VALNERIO DATAPOINT
    ''' DATACONNECTION 7" yields 7.
    ''' </summary>
    Const Prefix As String = "VALNERIO DATAPOINT "
    ''' <summary>
    ''' xUnit makes a new instance for each test, so the GUID gives each test a folder of its own.
    ''' </summary>
    Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "valnerio-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Home sits beside Folder rather than inside it, so the decks the program finds never include
    ''' Mono's registry files.
    ''' </summary>
    Private ReadOnly Home As String = Folder & "-home"

    Public Sub New()
        IO.Directory.CreateDirectory(Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(Folder, True)
        ' Home exists only if the program wrote to its registry, so it is checked before deletion.
        If IO.Directory.Exists(Home) Then IO.Directory.Delete(Home, True)
    End Sub

    <Fact>
    Sub MergesEveryDeckOfTheFolder()
        AddDeck("Alpha.pptx")
        AddDeck("Beta.pptx")
        AddDeck("Gamma.ppsx")
        Run("-silent")
        Assert.Equal(SlideCount("Alpha.pptx") + SlideCount("Beta.pptx") + SlideCount("Gamma.ppsx"), Open(Consolidated).Slides.Count)
        ' The expected path joins Folder and the file name with a backslash, as the program writes
        ' it, not with Path.Combine.
        Assert.Contains(vbTab & "Presentations are merged into presentation " & Folder & "\consolidated.pptx", Log())
    End Sub

    <Fact>
    Sub LeavesOutOtherFilesAndReplacesTheOldTarget()
        AddDeck("Alpha.pptx")
        AddDeck("Gamma.ppsx", "GAMMA.PPSX")
        AddDeck("Beta.pptx", "~$Alpha.pptx")
        AddDeck("Beta.pptx", "Beta.pptm")
        AddDeck("Beta.pptx", "consolidated.pptx")
        Run("-silent")
        ' Beta's slides stand under three other names, yet none are counted; the upper-case .PPSX
        ' name still is.
        Assert.Equal(SlideCount("Alpha.pptx") + SlideCount("Gamma.ppsx"), Open(Consolidated).Slides.Count)
    End Sub

    <Fact>
    Sub SilentCountsAtAnEvenPositionInAnyCase()
        AddDeck("Alpha.pptx")
        AddDeck("Gamma.ppsx")
        ' Not silent: the message box, which has no display here, takes the result; the progress
        ' lines go to the log all the same.
        Run("-x", "-silent")
        Assert.Contains("Merge: ", Log())
        Assert.DoesNotContain("Presentations are merged", Log())
        ' The log is the same day's file as before, so this line must come from the second run.
        Run("-x", "1", "-SILENT")
        Assert.Contains(vbTab & "Presentations are merged into presentation ", Log())
    End Sub

    <Fact>
    Sub CarriesTheConnectionsOverUnderNewIds()
        AddDeck("Alpha.pptx", "a.pptx")
        AddDeck("Alpha.pptx", "b.pptx")
        Run("-silent")
        Dim source = Open(Sample("Alpha.pptx")), merged = Open(Consolidated)
        Dim before = Connections(source.Tags), after = Connections(merged.Tags)
        ' Both decks are the same file, so the unknown order does not matter. With source IDs 1 to
        ' 3 the second copy's IDs become 4 to 6.
        Dim shift = Math.Max(1, before.Keys.Max())
        For Each id In before.Keys
            ' A value is split on line feeds, and field 0 repeats the connection's own ID.
            Dim old = before(id).Split(vbLf(0)), renumbered = after(id + shift).Split(vbLf(0))
            Assert.Equal(CStr(id + shift), renumbered(0))
            Dim changed = Enumerable.Range(1, old.Length - 1).Where(Function(f) old(f) <> renumbered(f)).ToList()
            If old(2) = "1" Then
                ' The kinds in the sample: 0 (text) takes its GUID in field 32, 4 (colour) in 33.
                Assert.Equal({If(old(3) = "0", 32, 33)}, changed)
                ' The one changed field must hold a newly made GUID.
                Assert.True(Guid.TryParse(renumbered(changed(0)), Nothing))
            Else
                Assert.Empty(changed)
            End If
        Next

        ' The second copy's slides follow the first copy's, so source slide i sits at offset + i.
        Dim offset = source.Slides.Count
        For i = 1 To offset
            AssertRenumbered(source.Slides(i).Tags, merged.Slides(offset + i).Tags, shift)
            ' AllShapes walks both slides in the same order, so shapes pair up by index.
            Dim shapes = AllShapes(source.Slides(i)), pasted = AllShapes(merged.Slides(offset + i))
            For s = 0 To shapes.Count - 1
                AssertRenumbered(shapes(s).Tags, pasted(s).Tags, shift)
            Next
        Next
    End Sub

    <Fact>
    Sub AppendedSlidesKeepTheirBackgrounds()
        AddDeck("Beta.pptx", "a.pptx")
        AddDeck("Beta.pptx", "b.pptx")
        Run("-silent")
        Dim merged = Open(Consolidated)
        Dim looks = Enumerable.Range(1, merged.Slides.Count).Select(Function(i) Look(merged.Slides(i))).ToList()
        Dim count = looks.Count \ 2
        ' The sample Beta deck holds one slide for each kind of background, in this order.
        Assert.Equal({"solidFill", "gradFill", "pattFill", "blipFill", "master"}, looks.Take(count).Select(Function(l) l.Split(" "c)(0)))
        Assert.Equal(looks.Take(count), looks.Skip(count))
    End Sub

    <Fact>
    Sub PausesTheAddInWhileMerging()
        ' Slides whose background picture is missing from the package cannot be pasted, so the merge
        ' retries until it is stopped.
        For Each name In {"a.pptx", "b.pptx"}
            AddDeck("Beta.pptx", name)
            Using zip As New IO.Compression.ZipArchive(IO.File.Open(IO.Path.Combine(Folder, name), IO.FileMode.Open), IO.Compression.ZipArchiveMode.Update)
                zip.GetEntry("ppt/media/image1.png").Delete()
            End Using
        Next
        ' Start rather than Run, since this merge does not end by itself.
        Using merge = Start("-silent")
            Dim blocked = False
            ' The poll gives up after 60 checks at 500 ms, 30 seconds in all.
            For wait = 1 To 60
                blocked = Registry() = "1"
                If blocked Then Exit For
                Threading.Thread.Sleep(500)
            Next
            ' The process is killed before the assert, so a failure cannot leave it running.
            merge.Kill()
            Assert.True(blocked)
        End Using

        IO.File.Delete(IO.Path.Combine(Folder, "a.pptx"))
        IO.File.Delete(IO.Path.Combine(Folder, "b.pptx"))
        AddDeck("Alpha.pptx")
        Run("-silent")
        ' A merge that completes must set the flag back to "0".
        Assert.Equal("0", Registry())
    End Sub

    <Fact>
    Sub LogsTheMergeAndDeletesOldLogs()
        AddDeck("Alpha.pptx")
        AddDeck("Gamma.ppsx")
        Dim old = IO.Path.Combine(Folder, "Logfile " & Today.AddDays(-16).ToString("yyyyMMdd") & ".log")
        ' The deck's log from 16 days ago must go while the one from 15 days ago stays, which pins
        ' the age limit.
        Dim recent = IO.Path.Combine(Folder, "Logfile " & Today.AddDays(-15).ToString("yyyyMMdd") & ".log")
        IO.File.WriteAllText(old, "")
        IO.File.WriteAllText(recent, "")
        Run("-silent")
        Assert.Contains(vbTab & "Merge: ", Log())
        Assert.False(IO.File.Exists(old))
        Assert.True(IO.File.Exists(recent))
    End Sub

    <Fact>
    Sub ReportsADeckThatCannotBeOpened()
        AddDeck("Alpha.pptx")
        IO.File.WriteAllText(IO.Path.Combine(Folder, "Broken.pptx"), "not a presentation")
        Run("-silent")
        Assert.Matches(vbTab & "Error: .*Broken\.pptx", Log())
        Assert.Equal("0", Registry())
    End Sub

    Private Shared Function Sample(Name As String) As String
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "samples", Name)
    End Function

    Private Sub AddDeck(Name As String, Optional CopyName As String = Nothing)
        ' File.Copy does not overwrite, so each test gives its decks distinct names.
        IO.File.Copy(Sample(Name), IO.Path.Combine(Folder, If(CopyName, Name)))
    End Sub

    Private ReadOnly Property Consolidated As String
        Get
            Return IO.Path.Combine(Folder, "consolidated.pptx")
        End Get
    End Property

    Private Shared Function Open(FileName As String) As Presentation
        Return New Application().Presentations.Open(FileName)
    End Function

    Private Shared Function SlideCount(Name As String) As Integer
        Return Open(Sample(Name)).Slides.Count
    End Function

    Private Function Start(ParamArray Args As String()) As Process
        Dim program = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ValneRio.exe")
        ' Arguments are joined with spaces unquoted, so none may contain a space.
        Dim info As New ProcessStartInfo("mono", """" & program & """ " & String.Join(" ", Args)) With {
            .UseShellExecute = False, .WorkingDirectory = Folder}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("HOME") = Home
        ' With DISPLAY removed there is no screen for a message box.
        info.EnvironmentVariables.Remove("DISPLAY")
        Return Process.Start(info)
    End Function

    Private Sub Run(ParamArray Args As String())
        Using merge = Start(Args)
            ' The program has two minutes to finish. The assert fails if it is still running.
            Assert.True(merge.WaitForExit(120000))
        End Using
    End Sub

    Private Function Log() As String
        Dim file = IO.Path.Combine(Folder, "Logfile " & Today.ToString("yyyyMMdd") & ".log")
        ' Returning "" when the log is missing lets Contains asserts fail instead of throwing.
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function

    ''' <summary>
    ''' The value that the program left in its registry, which Mono keeps under HOME.
    ''' </summary>
    Private Function Registry() As String
        Dim file = IO.Path.Combine(Home, ".mono/registry/CurrentUser/software/valnerio/datapoint/values.xml")
        Try
            Return XDocument.Load(file)...<value>.First(Function(v) v.@name = "BlockDataPointProcessing").Value
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is Xml.XmlException
            Return Nothing
        End Try
    End Function

    Private Shared Function Connections(Tags As Tags) As Dictionary(Of Integer, String)
        Dim found As New Dictionary(Of Integer, String)
        For i = 1 To Tags.Count
            If Tags.Name(i).StartsWith(Prefix & "DATACONNECTION ") Then found(CInt(Tags.Name(i).Substring(Prefix.Length + 15))) = Tags.Value(i)
        Next
        Return found
    End Function

    Private Shared Function TagValue(Tags As Tags, Name As String) As String
        For i = 1 To Tags.Count
            ' Returns Nothing when the name is absent, so AssertRenumbered fails on a missing tag.
            If Tags.Name(i) = Name Then Return Tags.Value(i)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The tags of a pasted slide or shape must be those of its source, with connection IDs shifted.
    ''' </summary>
    Private Shared Sub AssertRenumbered(Before As Tags, After As Tags, Shift As Integer)
        Assert.Equal(Before.Count, After.Count)
        For i = 1 To Before.Count
            Dim name = Before.Name(i), value = Before.Value(i)
            If name.StartsWith(Prefix & "SLIDEDATACONNECTION ") Then
                ' With "… SLIDEDATACONNECTION 2" and Shift 3, the expected name ends in 5.
                name = Prefix & "SLIDEDATACONNECTION " & (CInt(name.Substring(Prefix.Length + 20)) + Shift)
            ElseIf name.Contains("CONNECTIONID") Then
                value = CStr(CInt(value) + Shift)
            End If
            ' Tags are matched by name, not position. The equal counts above rule out extra tags.
            Assert.Equal(value, TagValue(After, name))
        Next
    End Sub

    ''' <summary>
    ''' The shapes of a slide, followed by those inside its groups.
    ''' </summary>
    Private Shared Function AllShapes(Slide As Slide) As List(Of Shape)
        Dim all As New List(Of Shape)
        For i = 1 To Slide.Shapes.Count
            all.Add(Slide.Shapes(i))
        Next
        Dim n = 0
        ' The list grows while it is walked by index, so groups nested in groups are opened too. A
        ' For Each would throw on the changed list.
        While n < all.Count
            If all(n).Type = MsoShapeType.msoGroup Then all.AddRange(all(n).GroupItems)
            n += 1
        End While
        Return all
    End Function

    ''' <summary>
    ''' The slide's own background fill as text, its picture as the picture's bytes; "master" when
    ''' the slide follows the master.
    ''' </summary>
    Private Shared Function Look(Slide As Slide) As String
        ' Elements.First is the fill element inside p:bgPr. Without p:bgPr the slide follows the
        ' master.
        Dim fill = Slide.Xml.Descendants.FirstOrDefault(Function(e) e.Name.LocalName = "bgPr")?.Elements.First
        If fill Is Nothing Then Return "master"
        Dim text = ""
        For Each element In fill.DescendantsAndSelf
            text &= " " & element.Name.LocalName
            For Each attribute In element.Attributes.Where(Function(a) Not a.IsNamespaceDeclaration)
                ' Relationship IDs differ between decks, so an embed is compared by the picture's
                ' bytes, in Base64. Other attribute values are kept as they stand.
                text &= " " & If(attribute.Name.LocalName = "embed",
                    Convert.ToBase64String(Slide.Pres.Pkg.Bytes(Slide.Pres.Pkg.Target(Slide.Part, attribute.Value))), attribute.Value)
            Next
        Next
        ' The leading space is trimmed so that Split(" "c)(0) gives the fill's kind, e.g.
        ' "solidFill".
        Return text.Trim
    End Function
End Class
