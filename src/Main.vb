' Merges every PowerPoint file in the current working directory into one file named
' consolidated.pptx in that same directory, driving PowerPoint through COM interop. Main reads the
' switches and calls MergeFolder. MergeFolder sets a per-user registry flag, saves the first
' matching presentation as the target and then calls Merge for each later one. Merge opens the
' target and the source in a fresh windowless PowerPoint instance, and CopyPresentationInfo
' appends the source slides, renumbering connection tags so they do not clash with the target's.
' Progress and errors go through WriteDebugInfo into a daily log file in the same directory, and
' old logs are pruned once per day.
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Win32

Friend Module Main

    ''' <summary>
    ''' Full hive-prefixed path used by Registry.GetValue and SetValue; BlockDataPointProcessing
    ''' repeats the part below CurrentUser in CreateSubKey, so both spellings must change together.
    ''' </summary>
    Const ccDataPointKey As String = "HKEY_CURRENT_USER\Software\ValneRio\DataPoint"
    Const ccBlockDataPointProcessing As String = "BlockDataPointProcessing"

    ''' <summary>
    ''' Set by the "-silent" switch; when true, results and errors go to the log file instead of
    ''' message boxes, so the program can run with no one at the screen.
    ''' </summary>
    Public parg_silent As Boolean = False

    Public Sub Main(ByVal cmdArgs() As String)

        Try

            '=======================================================================
            ' Read incoming parameters (from the commande line)
            '=======================================================================
            For i As Integer = 0 To cmdArgs.Length - 1 Step 2

                ' Arguments are read as name/value pairs two at a time, so a switch is only seen
                ' at an even position: for "x -silent" the loop reads only "x" at index 0 and
                ' stops at index 2, so silent mode stays off.
                Dim lstrArgument As String = cmdArgs(i)
                Dim lstrArgumentValue As String
                ' The guard keeps a trailing switch with no value, such as a lone "-silent", from
                ' indexing past the end of the array.
                If cmdArgs.Length > i + 1 Then
                    lstrArgumentValue = cmdArgs(i + 1)
                End If

                ' Matching is case-insensitive through ToLower, so "-SILENT" works too;
                ' unrecognised names fall through without any error.
                Select Case lstrArgument.ToLower

                    Case "-silent" : parg_silent = True

                End Select
            Next


            ' Define the merged presentation
            Dim targetFile As String = IO.Directory.GetCurrentDirectory() + "\consolidated.pptx"

            ' merge
            MergeFolder(IO.Directory.GetCurrentDirectory(), targetFile)

            If parg_silent Then
                WriteDebugInfo("Presentations are merged into presentation " & targetFile)
            Else
                MsgBox("Presentations are merged into presentation " & targetFile)
            End If

        Catch ex As Exception
            ' Any exception from parsing or merging ends up here; it is reported once, and Main
            ' then returns normally.
            If parg_silent Then
                WriteDebugInfo("Error: " & ex.Message)
            Else
                MsgBox("Error: " & ex.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Writes "1" into the flag value under the current user's key, and UnblockDataPointProcessing
    ''' writes "0"; MergeFolder brackets the whole merge with the two calls. On Error Resume Next
    ''' hides any registry failure, so merging goes ahead even if the flag could not be written.
    ''' </summary>
    Sub BlockDataPointProcessing()
        On Error Resume Next
        ' GetValue returns the supplied default Nothing when the key or value is absent, and in
        ' that case the key is created before the value is set.
        If My.Computer.Registry.GetValue(ccDataPointKey, ccBlockDataPointProcessing, Nothing) Is Nothing Then
            My.Computer.Registry.CurrentUser.CreateSubKey("Software\ValneRio\DataPoint").Close()
        End If
        My.Computer.Registry.SetValue(ccDataPointKey, ccBlockDataPointProcessing, "1")
    End Sub
    ''' <summary>
    ''' Resets the value to "0" instead of deleting it, so after the first run the value always
    ''' exists.
    ''' </summary>
    Sub UnblockDataPointProcessing()
        On Error Resume Next
        My.Computer.Registry.SetValue(ccDataPointKey, ccBlockDataPointProcessing, "0")
    End Sub

    ''' <summary>
    ''' Builds the target from the presentations found in the folder. The first match is opened and
    ''' saved under the target name, and each later match is appended to it through Merge. Each step
    ''' uses its own PowerPoint instance, and the target is saved to disk after every file. The
    ''' registry flag is set for the whole loop and reset in Finally.
    ''' </summary>
    Sub MergeFolder(folder As String, targetFile As String)
        Try
            BlockDataPointProcessing()
            ' A stale target is removed so the result holds only this run's inputs; if the folder
            ' contains no presentation, no target file exists afterwards.
            If System.IO.File.Exists(targetFile) Then
                IO.File.Delete(targetFile)
            End If

            Dim firstFile As Boolean = True
            ' Files are taken in the unspecified order Directory.GetFiles returns, and that order
            ' decides which file forms the base and the order of the slides in the result.
            For Each sourceFile As String In IO.Directory.GetFiles(folder)
                ' The target lives in the same folder, so it is skipped by a case-insensitive
                ' comparison of full paths.
                If sourceFile.ToLower <> targetFile.ToLower Then
                    ' Names starting with "~" are skipped, which excludes the owner and lock files
                    ' Office creates next to open documents.
                    If Not IO.Path.GetFileName(sourceFile).StartsWith("~") Then
                        ' The extension test is case-insensitive: "Deck.PPSX" is accepted, while
                        ' "deck.pptm" is skipped.
                        If sourceFile.ToLower.EndsWith(".ppt") Or sourceFile.ToLower.EndsWith(".pptx") Or sourceFile.ToLower.EndsWith(".pps") Or sourceFile.ToLower.EndsWith(".ppsx") Then
                            ' The first file is not merged. It is saved as the target, so the
                            ' target starts with that file's slides and design.
                            If firstFile Then
                                Dim tmpPowerPointApplication As PowerPoint.Application = New PowerPoint.Application()
                                ' The three msoFalse arguments are ReadOnly, Untitled and
                                ' WithWindow, so the file opens editable, keeps its own name and
                                ' has no visible window.
                                Dim firstPresentation As PowerPoint.Presentation = tmpPowerPointApplication.Presentations.Open(sourceFile, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse)
                                firstPresentation.SaveAs(targetFile)

                                firstPresentation.Close()
                                Try
                                    ' Release failures are ignored so that cleanup always
                                    ' continues to Quit and to the collections below.
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(firstPresentation)
                                Catch ex As System.Exception
                                End Try


                                tmpPowerPointApplication.Quit()
                                Try
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(tmpPowerPointApplication)
                                Catch ex As System.Exception
                                End Try
                                ' Two collect-and-wait rounds let finalizers of any remaining
                                ' runtime callable wrappers run, so wrappers left in this method
                                ' do not keep the PowerPoint process alive; Merge repeats the same
                                ' pattern.
                                GC.Collect()
                                GC.WaitForPendingFinalizers()
                                GC.Collect()
                                GC.WaitForPendingFinalizers()

                                Dim n As Integer
                                Try
                                    ' FinalReleaseComObject drives the wrapper's count to zero; it
                                    ' throws if the object is no longer a live wrapper, and that
                                    ' exception is ignored.
                                    n = System.Runtime.InteropServices.Marshal.FinalReleaseComObject(firstPresentation)
                                Catch ex As System.Exception
                                End Try
                                Try
                                    n = System.Runtime.InteropServices.Marshal.FinalReleaseComObject(tmpPowerPointApplication)
                                Catch ex As System.Exception
                                End Try

                                ' The flag is cleared only after the target was saved, so every
                                ' later match is routed to Merge.
                                firstFile = False
                            Else
                                ' The target is reopened from disk for every source file, so each
                                ' merge builds on the result saved by the previous one.
                                Merge(targetFile, sourceFile)
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ' Errors are rethrown for Main to report, so no merge is reported after one.
            UnblockDataPointProcessing()
            Throw
        Finally
            ' Finally runs on both success and failure, so the flag is reset to "0" before
            ' MergeFolder either returns or rethrows.
            UnblockDataPointProcessing()
        End Try
    End Sub

    ''' <summary>
    ''' Appends the second presentation to the first on disk. Both files open in one new windowless
    ''' PowerPoint instance, CopyPresentationInfo copies slides and tags, and only the first
    ''' presentation is saved. The instance is then shut down with the same release-and-collect
    ''' sequence MergeFolder uses.
    ''' </summary>
    Public Sub Merge(strfirstpresentation As String, strsecondpresentation As String)
        ' COnnect to PowerPoint application
        WriteDebugInfo("Merge: " & strfirstpresentation & " --- " & strsecondpresentation)
        Dim tmpPowerPointApplication As PowerPoint.Application = New PowerPoint.Application()
        WriteDebugInfo("Merge step 1a ")

        ' CopyPresentationInfo needs both presentations open at the same time in this instance.
        Dim firstPresentation As PowerPoint.Presentation = tmpPowerPointApplication.Presentations.Open(strfirstpresentation, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse)
        WriteDebugInfo("Merge step 1b ")
        WriteDebugInfo("Merge step 1c ")
        Dim secondPresentation As PowerPoint.Presentation = tmpPowerPointApplication.Presentations.Open(strsecondpresentation, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse)
        WriteDebugInfo("Merge step 1d ")

        CopyPresentationInfo(firstPresentation, secondPresentation)

        WriteDebugInfo("Merge step 2 ")
        ' Only the first presentation is saved. The second is closed without saving, so the
        ' temporary shape hiding done for picture backgrounds never reaches the source file.
        firstPresentation.Save()

        ' Close presentations
        firstPresentation.Close()
        secondPresentation.Close()


        WriteDebugInfo("Merge step 3 ")
        ' Release COM objects
        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(firstPresentation)
        Catch ex As System.Exception
        End Try
        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(secondPresentation)
        Catch ex As System.Exception
        End Try

        ' Quit comes only after both presentations are closed and their wrappers released.
        tmpPowerPointApplication.Quit()

        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(tmpPowerPointApplication)
        Catch ex As System.Exception
        End Try

        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()

        Dim n As Integer
        Try
            n = System.Runtime.InteropServices.Marshal.FinalReleaseComObject(secondPresentation)
        Catch ex As System.Exception
        End Try
        Try
            n = System.Runtime.InteropServices.Marshal.FinalReleaseComObject(secondPresentation)
        Catch ex As System.Exception
        End Try
        Try
            n = System.Runtime.InteropServices.Marshal.FinalReleaseComObject(tmpPowerPointApplication)
        Catch ex As System.Exception
        End Try

    End Sub

    ''' <summary>
    ''' Appends every slide of SecondPresentation to FirstPresentation and carries over its
    ''' connection tags under new ids. Each source connection id becomes highestConnectionIDseen
    ''' plus the old id, and ht keeps this old-to-new map. The map is then used to rewrite
    ''' slide-level tags and every shape tag whose name contains CONNECTIONID on the pasted slides.
    ''' </summary>
    Private Sub CopyPresentationInfo(ByRef FirstPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByRef SecondPresentation As Microsoft.Office.Interop.PowerPoint.Presentation)
        Dim lngSlideOffset As Integer

        Dim lstrname, lstrvalue As String

        Dim p As Integer
        Dim newValue As String
        Dim i As Integer
        Dim ht As Hashtable

        ' Slide count of the target before any paste; because pastes are appended, source slide k
        ' becomes target slide lngSlideOffset + k, e.g. with 5 target slides, source slide 2
        ' becomes slide 7.
        lngSlideOffset = FirstPresentation.Slides.Count
        ' ht maps the old id as a string to the new numeric id; the slide and shape rewrites look
        ' tags up by their text value.
        ht = New Hashtable

        ' Starts at 1, so with no connection tags in the target, source id 3 becomes 4.
        Dim highestConnectionIDseen As Integer = 1

        For i = 1 To FirstPresentation.Tags.Count
            lstrname = FirstPresentation.Tags.Name(i)
            lstrvalue = FirstPresentation.Tags.Value(i)
            ' Connection tags are named with a fixed prefix followed by a number; the text after
            ' the prefix is converted with CInt, and a non-numeric suffix throws and aborts the
            ' merge.
            If Left(lstrname, Len("VALNERIO DATAPOINT DATACONNECTION")) = "VALNERIO DATAPOINT DATACONNECTION" Then
                lstrname = lstrname.Remove(0, Len("VALNERIO DATAPOINT DATACONNECTION"))
                Dim conID As Double = CInt(lstrname)
                ' Example: target tags with suffixes 2 and 7 give 7, so source id 3 later becomes
                ' 10.
                If conID > highestConnectionIDseen Then
                    highestConnectionIDseen = conID
                End If
            End If
        Next
        WriteDebugInfo("HighestConnectionIDSeenOnFirstPres = " & highestConnectionIDseen)

        Dim slideRange As Microsoft.Office.Interop.PowerPoint.SlideRange
        For Each objSlide In SecondPresentation.Slides

            Dim bolCopyPaste As Boolean = True

            ' The loop ends only when both copy and paste succeed; each failure is logged and
            ' followed by a one-second wait before trying again.
            While bolCopyPaste
                Try
                    objSlide.Copy()
                    ' The index arithmetic with lngSlideOffset below assumes each paste lands
                    ' after the slides pasted before it.
                    slideRange = FirstPresentation.Slides.Paste(-1)
                    bolCopyPaste = False
                Catch exc As Exception
                    System.Threading.Thread.Sleep(1000)
                    WriteDebugInfo("Copy/paste error: " & exc.Message)
                End Try
            End While
            With slideRange
                ' Design and ColorScheme are copied so the pasted slide keeps the source look
                ' rather than taking on the target's.
                .Design = objSlide.Design
                .ColorScheme = objSlide.ColorScheme
                Dim bolDisplayMasterShapes As Boolean
                ' The background is copied only when the source slide overrides its master; other
                ' slides follow the design copied above.
                If objSlide.FollowMasterBackground = False Then
                    .FollowMasterBackground = Microsoft.Office.Core.MsoTriState.msoFalse
                    With .Background.Fill
                        .Visible = objSlide.Background.Fill.Visible
                        .ForeColor = objSlide.Background.Fill.ForeColor
                        .BackColor = objSlide.Background.Fill.BackColor
                    End With
                    ' User-defined textures and msoFillBackground get nothing beyond the
                    ' visibility and colours set above.
                    Select Case objSlide.Background.Fill.Type
                        Case Microsoft.Office.Core.MsoFillType.msoFillTextured
                            Select Case objSlide.Background.Fill.TextureType
                                Case Microsoft.Office.Core.MsoTextureType.msoTexturePreset
                                    .Background.Fill.PresetTextured(objSlide.Background.Fill.PresetTexture)
                                Case Microsoft.Office.Core.MsoTextureType.msoTextureUserDefined
                            End Select
                        Case Microsoft.Office.Core.MsoFillType.msoFillSolid
                            ' A solid fill takes its colour from ForeColor set above; transparency
                            ' is forced to 0.
                            .Background.Fill.Transparency = 0
                            .Background.Fill.Solid()
                        ' A picture background cannot be read back directly, so the source slide
                        ' is exported as a PNG with all shapes and master shapes hidden, leaving
                        ' only the background. That image becomes the target background and is
                        ' then deleted. The file name is built from the source Path and SlideID.
                        Case Microsoft.Office.Core.MsoFillType.msoFillPicture
                            With objSlide
                                If .Shapes.Count > 0 Then .Shapes.Range.Visible = False
                                bolDisplayMasterShapes = .DisplayMasterShapes
                                .DisplayMasterShapes = False
                                .Export(SecondPresentation.Path & .SlideID & ".png", "PNG")
                            End With
                            .Background.Fill.UserPicture(SecondPresentation.Path & objSlide.SlideID & ".png")
                            Kill(SecondPresentation.Path & objSlide.SlideID & ".png")
                            ' Restores master-shape display to its earlier value and sets all
                            ' shapes visible again, undoing the hiding done for the export.
                            With objSlide
                                .DisplayMasterShapes = bolDisplayMasterShapes
                                If .Shapes.Count > 0 Then .Shapes.Range.Visible = True
                            End With
                        Case Microsoft.Office.Core.MsoFillType.msoFillPatterned
                            .Background.Fill.Patterned(objSlide.Background.Fill.Pattern)
                        Case Microsoft.Office.Core.MsoFillType.msoFillGradient
                            ' Gradients are rebuilt from style and variant, plus preset type or
                            ' degree depending on the gradient colour type.
                            Select Case objSlide.Background.Fill.GradientColorType
                                Case Microsoft.Office.Core.MsoGradientColorType.msoGradientTwoColors
                                    .Background.Fill.TwoColorGradient(objSlide.Background.Fill.GradientStyle, objSlide.Background.Fill.GradientVariant)
                                Case Microsoft.Office.Core.MsoGradientColorType.msoGradientPresetColors
                                    .Background.Fill.PresetGradient(objSlide.Background.Fill.GradientStyle, objSlide.Background.Fill.GradientVariant, objSlide.Background.Fill.PresetGradientType)
                                Case Microsoft.Office.Core.MsoGradientColorType.msoGradientOneColor
                                    .Background.Fill.OneColorGradient(objSlide.Background.Fill.GradientStyle, objSlide.Background.Fill.GradientVariant, objSlide.Background.Fill.GradientDegree)
                            End Select
                        Case Microsoft.Office.Core.MsoFillType.msoFillBackground
                    End Select
                End If
            End With
        Next

        ' Filter old connections 
        For i = 1 To SecondPresentation.Tags.Count
            ' This pass only logs the source connection tags. Values are split on line feeds, and
            ' field 2 is "0" or "1"; a value with fewer than three fields throws here.
            lstrname = SecondPresentation.Tags.Name(i)
            lstrvalue = SecondPresentation.Tags.Value(i)
            If Left(lstrname, Len("VALNERIO DATAPOINT DATACONNECTION")) = "VALNERIO DATAPOINT DATACONNECTION" Then
                Dim oldValue As Double = CInt(lstrname.Remove(0, Len("VALNERIO DATAPOINT DATACONNECTION")))
                Dim tab() As String = lstrvalue.Split(vbLf)

                If tab(2) = "0" Then
                    WriteDebugInfo("Connectioninfo (1) = " & oldValue & " - " & lstrname & " - " & lstrvalue)

                ElseIf tab(2) = "1" Then
                    WriteDebugInfo("Connectioninfo (2) = " & oldValue & " - " & lstrname & " - " & lstrvalue)

                End If
            End If
        Next

        ' loop through the tags of object 
        For i = 1 To SecondPresentation.Tags.Count
            lstrname = SecondPresentation.Tags.Name(i)
            lstrvalue = SecondPresentation.Tags.Value(i)
            If Left(lstrname, Len("VALNERIO DATAPOINT DATACONNECTION")) = "VALNERIO DATAPOINT DATACONNECTION" Then
                Dim oldValue As Double = CInt(lstrname.Remove(0, Len("VALNERIO DATAPOINT DATACONNECTION")))
                ' Old id 3 with highest 7 stores key "3" and value 10; Hashtable.Add throws if two
                ' tags yield the same old id.
                ht.Add((oldValue).ToString, (highestConnectionIDseen + oldValue))
                newValue = ""

                Dim tab() As String = lstrvalue.Split(vbLf)

                If tab(2) = "0" Then
                    WriteDebugInfo("Connectioninfo (1) = " & tab(0) & " becomes " & (highestConnectionIDseen + oldValue))
                    ' Field 0 holds the connection id and is replaced by the new id, so tag name
                    ' and value agree.
                    tab(0) = highestConnectionIDseen + oldValue


                ElseIf tab(2) = "1" Then
                    WriteDebugInfo("Connectioninfo (2) = " & tab(0) & " becomes " & (highestConnectionIDseen + oldValue))

                    tab(0) = highestConnectionIDseen + oldValue
                    ' For kind "1", field 3 selects a subtype, and one field per subtype receives
                    ' a fresh GUID, so the copy does not share that value with the source. The
                    ' field position differs by subtype, e.g. subtype 0 writes field 32 and
                    ' subtype 19 writes field 44. Subtypes outside 0 to 23 keep all fields.
                    Select Case tab(3)
                        Case 0 '"Text"
                            tab(32) = System.Guid.NewGuid().ToString
                        Case 1 '"XAccess"
                            tab(35) = System.Guid.NewGuid().ToString
                        Case 2 ' Symbol
                            tab(36) = System.Guid.NewGuid().ToString
                        Case 3 ' Symbolboolean
                            tab(35) = System.Guid.NewGuid().ToString
                        Case 4 ' Color
                            tab(33) = System.Guid.NewGuid().ToString
                        Case 5 ' Folder
                            tab(33) = System.Guid.NewGuid().ToString
                        Case 6 ' HideShape
                            tab(31) = System.Guid.NewGuid().ToString
                        Case 7 ' Figure
                            tab(32) = System.Guid.NewGuid().ToString
                        Case 8 ' Animation
                            tab(35) = System.Guid.NewGuid().ToString
                        Case 9 ' Display
                            tab(34) = System.Guid.NewGuid().ToString
                        Case 10 ' Shape
                            tab(30) = System.Guid.NewGuid().ToString
                        Case 11 ' Bookmark
                            tab(35) = System.Guid.NewGuid().ToString
                        Case 12 ' ShapeRange
                            tab(38) = System.Guid.NewGuid().ToString
                        Case 13 ' HideShapeRange
                            tab(35) = System.Guid.NewGuid().ToString
                        Case 14 ' ShowShapeRange
                            tab(38) = System.Guid.NewGuid().ToString
                        Case 15 '"Logfile" 
                            tab(38) = System.Guid.NewGuid().ToString
                        Case 16 ' Show SlidePart
                            tab(31) = System.Guid.NewGuid().ToString
                        Case 17 ' HideslidePart
                            tab(32) = System.Guid.NewGuid().ToString
                        Case 18 ' SlidePartColor
                            tab(33) = System.Guid.NewGuid().ToString
                        Case 19 ' SortorderRange
                            tab(44) = System.Guid.NewGuid().ToString
                        Case 20 ' Resize
                            tab(34) = System.Guid.NewGuid().ToString
                        Case 21 ' ResizeSlidePart
                            tab(33) = System.Guid.NewGuid().ToString
                        Case 22 ' UpdateLinkedShapes
                            tab(38) = System.Guid.NewGuid().ToString
                        Case 23 ' SvgEffekt
                            tab(37) = System.Guid.NewGuid().ToString
                    End Select
                End If

                ' Fields are joined with a line feed after each one, including the last, so "a",
                ' "b", "c" becomes "a\nb\nc\n".
                For p = tab.GetLowerBound(0) To tab.GetUpperBound(0)

                    newValue = newValue + tab(p) & vbLf
                Next
                ' The tag is stored in the target under the prefix, a space and the new id.
                FirstPresentation.Tags.Add("VALNERIO DATAPOINT DATACONNECTION " & highestConnectionIDseen + oldValue, newValue)
            End If
        Next

        ' Slide and shape tags are rewritten only when at least one connection was renumbered.
        If ht.Count > 0 Then

            ' IIOA002 - Correction on slide tags 
            Dim tmpSlide As Microsoft.Office.Interop.PowerPoint.Slide
            ' Tags are read from each source slide, while changes go to the matching pasted target
            ' slide at lngSlideOffset plus the slide index.
            For Each tmpSlide In SecondPresentation.Slides

                Dim p1 As Integer
                For p1 = tmpSlide.Tags.Count To 1 Step -1
                    lstrname = tmpSlide.Tags.Name(p1)
                    lstrvalue = tmpSlide.Tags.Value(p1)

                    ' For this tag the old id is in the value; it is replaced by ht's new id under
                    ' the same name.
                    If Left(lstrname, Len("VALNERIO DATAPOINT HIDEWHENNODATACONNECTIONID")) = "VALNERIO DATAPOINT HIDEWHENNODATACONNECTIONID" Then

                        With FirstPresentation.Slides(lngSlideOffset + tmpSlide.SlideIndex).Tags
                            .Delete(lstrname)
                            .Add(lstrname, ht(lstrvalue))
                        End With

                    End If

                    ' For this tag the old id is in the name, and the length test requires text
                    ' after the prefix and a space. E.g. with 4 mapped to 11, the suffix " 4" is
                    ' renamed to " 11" and the value is kept.
                    If Left(lstrname, Len("VALNERIO DATAPOINT SLIDEDATACONNECTION")) = "VALNERIO DATAPOINT SLIDEDATACONNECTION" AndAlso lstrname.Length > "VALNERIO DATAPOINT SLIDEDATACONNECTION".Length + 1 Then
                        Dim conId As Double = CInt(lstrname.Remove(0, Len("VALNERIO DATAPOINT SLIDEDATACONNECTION")))
                        With FirstPresentation.Slides(lngSlideOffset + tmpSlide.SlideIndex)
                            .Tags.Delete(lstrname)
                            .Tags.Add("VALNERIO DATAPOINT SLIDEDATACONNECTION " & ht(conId.ToString), lstrvalue)
                        End With
                    End If

                Next
            Next

            ' Logs the target's connection tags after renumbering.
            For p = 1 To FirstPresentation.Tags.Count
                lstrname = FirstPresentation.Tags.Name(p)
                lstrvalue = FirstPresentation.Tags.Value(p)
                If Left(lstrname, Len("VALNERIO DATAPOINT DATACONNECTION")) = "VALNERIO DATAPOINT DATACONNECTION" Then
                    Dim oldValue As Double = CInt(lstrname.Remove(0, Len("VALNERIO DATAPOINT DATACONNECTION")))


                    Dim tab() As String = lstrvalue.Split(vbLf)

                    If tab(2) = "0" Then
                        WriteDebugInfo("Connectioninfo (1) = " & lstrname & " - " & lstrvalue)

                    ElseIf tab(2) = "1" Then
                        WriteDebugInfo("Connectioninfo (2) = " & lstrname & " - " & lstrvalue)


                    End If
                End If
            Next

            Dim slide As Microsoft.Office.Interop.PowerPoint.Slide
            ' Only slides past lngSlideOffset, which are the pasted ones, get their shape tags
            ' translated.
            For Each slide In FirstPresentation.Slides
                If slide.SlideIndex > lngSlideOffset Then
                    Dim pos As Integer
                    For pos = slide.Shapes.Count To 1 Step -1
                        Dim sh As Microsoft.Office.Interop.PowerPoint.Shape = slide.Shapes(pos)
                        WriteDebugInfo("Connectioninfo (3) = " & sh.Name & " - " & sh.Type.ToString & " - " & sh.Tags.Count)
                        UpdateShape(sh, ht)
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Recurses into group members first, then rewrites the shape's own tags. A tag whose name
    ''' contains "CONNECTIONID" and whose value is a key of translations is deleted and re-added
    ''' with the new id. Tags with unknown values are left as they are. Counting down means an
    ''' appended re-added tag sits beyond the positions still to be visited.
    ''' </summary>
    Private Sub UpdateShape(ByRef sh As Microsoft.Office.Interop.PowerPoint.Shape, ByRef translations As Hashtable)
        If sh.Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
            Dim sh1 As Microsoft.Office.Interop.PowerPoint.Shape
            For Each sh1 In sh.GroupItems
                UpdateShape(sh1, translations)
            Next
        End If

        For n As Integer = sh.Tags.Count To 1 Step -1
            Dim tagName As String = sh.Tags.Name(n)
            Dim TagValue As String = sh.Tags.Value(n)
            WriteDebugInfo("UpdateShape (0) = " & sh.Name & " - " & sh.Type.ToString & " - " & tagName & " - " & TagValue)
            If tagName.contains("CONNECTIONID") Then
                If translations.contains(TagValue.ToString) Then
                    WriteDebugInfo("UpdateShape (1) = " & tagName & " - " & TagValue)

                    sh.Tags.Delete(tagName)
                    WriteDebugInfo("UpdateShape (2) = " & translations(TagValue.ToString))
                    sh.Tags.Add(tagName, translations(TagValue.ToString))
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Retries every second until LogMessageToFile returns without throwing; LogMessageToFile
    ''' catches its own exceptions, so the loop normally ends on the first try.
    ''' </summary>
    Private Sub WriteDebugInfo(ByVal s As String)
        While True
            Try
                LogMessageToFile(s)
                Exit While
            Catch ex As Exception
                System.Threading.Thread.Sleep(1000)
            End Try
        End While

    End Sub

    ''' <summary>
    ''' The trailing space is part of the file name, giving names such as "Logfile " followed by the
    ''' zero-padded year, month and day and ".log".
    ''' </summary>
    Private Const LogfileName As String = "Logfile "
    Private Function LogFolder() As String
        Return IO.Directory.GetCurrentDirectory.ToString & "\"
    End Function

    ''' <summary>
    ''' The name is built from the current date, so logging switches to a new file each day; month 3
    ''' and day 5 appear as "03" and "05".
    ''' </summary>
    Public Function LogFile() As String
        Dim s1 As String = LogFolder()
        Dim s2 As String = LogfileName +
            CStr(Now.Year) + Format(Now.Month, "00") + Format(Now.Day, "00")
        Dim s3 As String = ".log"
        Return s1 & s2 & s3
    End Function

    ''' <summary>
    ''' Number of days a log file is kept before the cleanup in LogMessageToFile deletes it.
    ''' </summary>
    Const _logdeletethreshold As Integer = 15
    Public Sub LogMessageToFile(ByRef LogMsg As String)
        Try
            Dim LogFolder As String = IO.Directory.GetCurrentDirectory.ToString()
            ' Static locals live for the whole process. dtTomorrow starts at the time of the first
            ' call, so cleanup runs on the first logged line and then at most once every 24 hours.
            Static dtTomorrow As Date = Now
            Dim intfn As Integer

            If Not IO.Directory.Exists(LogFolder) Then IO.Directory.CreateDirectory(LogFolder)

            Static bolFirstLogInThisSession As Boolean = True
            Static datdate As Date = #1/1/2000#

            ' FreeFile returns an unused VB file number. The file is opened for append with shared
            ' access, and each call opens and closes it again.
            intfn = FreeFile()
            FileOpen(intfn, LogFile(), OpenMode.Append, OpenAccess.Default, OpenShare.Shared)

            ' append line to log file
            If datdate <> Today Then
                bolFirstLogInThisSession = True
                datdate = Today
            End If

            PrintLine(intfn, Now() & vbTab & LogMsg)
            FileClose(intfn)


            ' once a day delete log files older than the threshold
            If dtTomorrow < Now() Then
                dtTomorrow = Now.AddDays(1)
                Dim dtThreshold As Date = Now.AddDays(-_logdeletethreshold),
                    stroldestfile As String

                ' The cutoff name has the same fixed-width date, so plain string comparison
                ' matches date order.
                stroldestfile = LogfileName & CStr(dtThreshold.Year) & Format(dtThreshold.Month, "00") & Format(dtThreshold.Day, "00")
                stroldestfile = stroldestfile.ToLower
                ' Files in the working directory whose lower-case name starts with "logfile " and
                ' sorts before the cutoff are deleted, so the file dated exactly at the cutoff is
                ' kept.
                For Each strFile As String In IO.Directory.GetFiles(LogFolder)
                    Dim strLogFileCheck As String = IO.Path.GetFileNameWithoutExtension(strFile.ToLower)
                    If strLogFileCheck.StartsWith(LogfileName.ToLower) _
                        AndAlso strLogFileCheck < stroldestfile Then
                        IO.File.Delete(strFile)
                    End If
                Next
            End If

        Catch ex As Exception
        End Try
    End Sub

End Module
