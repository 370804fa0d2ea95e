Imports System.Globalization
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Drives Form1 through its real controls on a UI thread. Helpers show the form, click buttons,
''' answer dialogs as they open and pump messages until loads finish. They then read status text,
''' list entries and metric cards through private members found by name. WithMainForm and
''' WithLoadedBeam wrap each test, so the form is closed with exitConfirmed set whether the body
''' passes or fails. Shared helpers such as CsvField, ExportMetricsCsv and GetImportedCompanionPath
''' are invoked directly, and the tests that expect Chinese texts rely on the form starting in
''' Chinese.
''' </summary>
Public Class Form1Tests

    ''' <summary>
    ''' DoEvents lets the shown form process its queued messages, such as layout, before a test
    ''' reads or clicks its controls.
    ''' </summary>
    Private Shared Function ShowMainForm() As Form1
        Dim form As New Form1()
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    Private Shared Sub CloseQuietly(form As Form1)
        ' Setting the private exitConfirmed flag first makes Close skip ExitConfirmDialog, which
        ' would otherwise wait for an answer.
        SetMember(form, "exitConfirmed", True)
        form.Close()
        form.Dispose()
    End Sub

    ''' <summary>Shows Form1, runs the body on it and closes it without the exit prompt.</summary>
    Private Shared Sub WithMainForm(body As Action(Of Form1))
        UiThread.Run(Sub()
                         Dim form = ShowMainForm()
                         ' The form is closed in Finally, so a failed assertion still leaves no
                         ' window open.
                         Try
                             body(form)
                         Finally
                             CloseQuietly(form)
                         End Try
                     End Sub)
    End Sub

    ''' <summary>Clicks + Import and answers the file dialog, and the keep/clear prompt if a choice is given.</summary>
    Private Shared Sub Import(form As Form1, choice As DialogResult?, ParamArray paths As String())
        ' Both answers are armed before the click, because the file dialog and the keep/clear
        ' prompt open modally and PerformClick does not return until they close. Pass Nothing as
        ' choice when the list is empty and no prompt is expected.
        Dim fileAnswered = AnswerFileDialog(paths)
        Dim confirmAnswered = If(choice.HasValue, WhenShown(Function(shown) TypeOf shown Is ImportConfirmDialog, Sub(shown) Click(shown, choice.Value)), Nothing)
        ControlNamed(Of Button)(form, "btnSelectFolder").PerformClick()
        ' Checking Value proves that the file dialog really appeared and was answered.
        Assert.True(fileAnswered.Value)
        If confirmAnswered IsNot Nothing Then Assert.True(confirmAnswered.Value)
    End Sub

    Private Shared Function ControlNamed(Of T)(form As Object, name As String) As T
        ' Controls are private designer fields, so they are fetched by name through Member and
        ' cast.
        Return CType(Member(form, name), T)
    End Function

    Private Shared Function ListTexts(form As Form1) As String()
        ' Entries come back as display text, including the folder header lines.
        Return ControlNamed(Of ListBox)(form, "lstFiles").Items.Cast(Of Object)().Select(Function(item) item.ToString()).ToArray()
    End Function

    Private Shared Function Status(form As Form1) As String
        Return ControlNamed(Of ToolStripItem)(form, "lblStatus").Text
    End Function

    Private Shared Function CardTexts(form As Form1) As Dictionary(Of String, String)
        ' Takes a snapshot of every metric card's value text, keyed like the form's
        ' metricValueLabels map. The typed cards keep their ".typeA" keys whatever type is shown.
        Return CType(Member(form, "metricValueLabels"), Dictionary(Of String, Label)).ToDictionary(Function(card) card.Key, Function(card) card.Value.Text)
    End Function

    ''' <summary>Clicks the list entry with this text and waits for its load to finish.</summary>
    Private Shared Sub Open(form As Form1, fileName As String)
        Dim list = ControlNamed(Of ListBox)(form, "lstFiles")
        ' Selecting the entry starts its load, and the form shows the wait cursor until the load
        ' ends. A name that is not in the list gives index -1, which clears the selection.
        list.SelectedIndex = Array.IndexOf(ListTexts(form), fileName)
        PumpUntil(Function() Not form.UseWaitCursor)
    End Sub

    ''' <summary>Imports and opens a legacy beam.txt pattern in Form1, then runs the body.</summary>
    Private Shared Sub WithLoadedBeam(body As Action(Of Form1))
        Dim filePath = WriteLegacy(Path.Combine(TempFolder(), "beam.txt"))
        WithMainForm(Sub(form)
                         ' No keep/clear answer is given because the list starts empty.
                         Import(form, Nothing, filePath)
                         Open(form, "beam.txt")
                         body(form)
                     End Sub)
    End Sub

    <Fact>
    Public Sub StartShowsTheEmptyMainWindow()
        UiThread.Run(Sub()
                         ' The application object is created through its non-public constructor
                         ' and asked to create its main form, so the form under test is the one
                         ' startup would show.
                         Dim application = Activator.CreateInstance(GetType(Form1).Assembly.GetType("_3D_viewer.My.MyApplication"), True)
                         CallPrivate(application, "OnCreateMainForm")
                         Dim form = CType(Member(application, "MainForm"), Form1)
                         form.Show()
                         Try
                             ' Before any toggle the texts are Chinese, every one of the 14 metric
                             ' cards shows "--" and the nominal sector box holds 120.
                             Assert.Equal(FormBorderStyle.None, form.FormBorderStyle)
                             Assert.Equal("3D 辐射方向图查看器", form.Text)
                             Assert.Equal({"EN", "+ 导入文件", "导出指标", "确认"},
                                          {"btnLanguageToggle", "btnSelectFolder", "btnExportMetrics", "btnApplyNominalSectorPhi"}.Select(Function(name) ControlNamed(Of Button)(form, name).Text))
                             Assert.Empty(ListTexts(form))
                             Assert.Equal("请选择数据文件以显示 3D 图形", ControlNamed(Of RadiationPattern3DControl)(form, "pattern3D").EmptyPromptText)
                             Assert.Equal({"TypeA", "TypeB", "TypeC", "TypeD", "TypeE"}, AllControls(form).OfType(Of RadioButton)().Select(Function(radio) radio.Text))
                             Assert.Equal("120", ControlNamed(Of TextBox)(form, "txtNominalSectorPhi").Text)
                             Assert.Equal(14, CardTexts(form).Count)
                             Assert.All(CardTexts(form).Values, Sub(text) Assert.Equal("--", text))
                             Assert.Equal("●  就绪", Status(form))
                         Finally
                             CloseQuietly(form)
                         End Try
                     End Sub)
    End Sub

    <Fact>
    Public Sub ImportGroupsFilesUnderFolderHeadersAndSkipsRepeats()
        Dim first = TempFolder(), second = TempFolder()
        Dim a = Path.Combine(first, "a.txt"), b = Path.Combine(second, "b.3drp"), c = Path.Combine(first, "c.json")
        For Each name In {a, b, c}
            ' The files are only listed, never opened, so their content does not matter.
            File.WriteAllText(name, "x")
        Next
        WithMainForm(Sub(form)
                         Import(form, Nothing, a, b)
                         ' Yes keeps the list. c joins a under the first folder's header even
                         ' though b was imported before it, and the repeated a is not added twice.
                         Import(form, DialogResult.Yes, c, a)
                         Assert.Equal({first, "a.txt", "c.json", second, "b.3drp"}, ListTexts(form))
                         Assert.Equal("●  文件已选择，点击列表中的文件开始读取", Status(form))
                     End Sub)
    End Sub

    <Fact>
    Public Sub SecondImportKeepsClearsOrCancels()
        Dim folder = TempFolder()
        Dim a = Path.Combine(folder, "a.txt"), b = Path.Combine(folder, "b.txt")
        File.WriteAllText(a, "x")
        File.WriteAllText(b, "x")
        WithMainForm(Sub(form)
                         Import(form, Nothing, a)
                         ' Cancel leaves the list as it was, while No clears it before adding the
                         ' new file.
                         Import(form, DialogResult.Cancel, b)
                         Assert.Equal({folder, "a.txt"}, ListTexts(form))
                         Import(form, DialogResult.No, b)
                         Assert.Equal({folder, "b.txt"}, ListTexts(form))
                     End Sub)
    End Sub

    <Fact>
    Public Sub ClickingAFileLoadsAndShowsIt()
        WithLoadedBeam(Sub(form)
                         Assert.Equal("●  读取完成：2,664 条数据，0 条无法解析", Status(form))
                         Assert.Equal("17.00 dBi", ControlNamed(Of Label)(form, "lblGainValue").Text)
                         Assert.Equal("60.00 °", CardTexts(form)("Azimuth Beamwidth"))
                         ' Every card except the Cross ones is filled. beam.txt has no imported
                         ' _CR companion, so the cross-polar cards may stay at "--".
                         Assert.DoesNotContain("--", CardTexts(form).Where(Function(card) Not card.Key.StartsWith("Cross")).Select(Function(card) card.Value))
                         ' The view keeps the opened file's name in its private patternName field.
                         Assert.Equal("beam.txt", Member(ControlNamed(Of RadiationPattern3DControl)(form, "pattern3D"), "patternName"))
                     End Sub)
    End Sub

    <Fact>
    Public Sub AFileThatFailsShowsLoadFailedAndTheProgramGoesOn()
        Dim folder = TempFolder()
        Dim broken = Path.Combine(folder, "broken.json")
        WriteBrokenJson(broken)
        Dim good = WriteLegacy(Path.Combine(folder, "good.txt"))
        WithMainForm(Sub(form)
                         Import(form, Nothing, broken, good)
                         Dim message As String = Nothing
                         ' The watch for the failure message is armed before Open, because the
                         ' message shows while the load runs. Any window other than the main form
                         ' counts.
                         Dim answered = WhenShown(Function(shown) shown IsNot form, Sub(shown)
                                                                                      ' The texts of every child control and the caption
                                                                                      ' are joined, so the check does not depend on which
                                                                                      ' label carries the message.
                                                                                      message = String.Join(" ", AllControls(shown).Select(Function(child) child.Text)) & shown.Text
                                                                                      shown.Close()
                                                                                  End Sub)
                         Open(form, "broken.json")
                         ' Open only waits for the wait cursor to clear, so the test also waits
                         ' until the message has been closed.
                         PumpUntil(Function() answered.Value)
                         Assert.Contains("读取失败", message)
                         Assert.Equal("●  读取失败", Status(form))
                         Open(form, "good.txt")
                         ' After a failure, the next file still loads normally.
                         Assert.StartsWith("●  读取完成", Status(form))
                     End Sub)
    End Sub

    <Fact>
    Public Sub MetricTypeSwitchRetitlesAndRefillsTheTypedCards()
        WithLoadedBeam(Sub(form)
                         ' Choosing TypeC retitles the typed cards with a ".typeC" suffix, while
                         ' their keys in metricValueLabels keep the ".typeA" names.
                         AllControls(form).OfType(Of RadioButton)().Single(Function(radio) radio.Text = "TypeC").PerformClick()
                         ' The expected values come from the typeC region metrics of the DataFile
                         ' held by the selected list item.
                         Dim region = CType(Member(ControlNamed(Of ListBox)(form, "lstFiles").SelectedItem, "Data"), DataFile).AngularRegionMetricsByType("typeC")
                         Dim titles = CType(Member(form, "typeMetricTitleLabels"), Dictionary(Of String, Label))
                         Assert.Equal("Sector Efficiency.typeC", titles("Sector Efficiency").Text)
                         Assert.Equal("Lower AR Ratio.typeC", titles("Lower AR Ratio").Text)
                         Assert.Equal(region.SectorEfficiency.Value.ToString("0.00") & " %", CardTexts(form)("Sector Efficiency.typeA"))
                         Assert.Equal(region.LowerRatio.Value.ToString("0.00") & " %", CardTexts(form)("Lower AR Ratio.typeA"))
                     End Sub)
    End Sub

    <Fact>
    Public Sub NominalSectorParsesClampsAndReverts()
        WithLoadedBeam(Sub(form)
                         Dim box = ControlNamed(Of TextBox)(form, "txtNominalSectorPhi")
                         Dim before = CardTexts(form)("Sector Efficiency.typeA")

                         box.Text = "90"
                         ' Applying 90 recalculates the shown file's region metrics, so the typeA
                         ' sector efficiency card changes.
                         ControlNamed(Of Button)(form, "btnApplyNominalSectorPhi").PerformClick()
                         Assert.Equal("● Nominal Sector φ 已更新为 90°，区域指标已重新计算", Status(form))
                         Assert.NotEqual(before, CardTexts(form)("Sector Efficiency.typeA"))

                         ' An export at 120 that reaches the shown file after the change leaves its cards at 90.
                         Dim shown = ControlNamed(Of ListBox)(form, "lstFiles").SelectedItem
                         ' Array.CreateInstance builds an array whose element type is the list
                         ' item's own type, holding the shown item.
                         Dim items = Array.CreateInstance(shown.GetType(), 1)
                         items.SetValue(shown, 0)
                         Dim at90 = CardTexts(form)("Sector Efficiency.typeA")
                         CallPrivate(GetType(Form1), "ExportMetricsCsv", Path.Combine(TempFolder(), "m.csv"), items, New HashSet(Of String), "typeA", 120.0, Nothing)
                         ' Switching to TypeB and back to TypeA refills the typed cards from the
                         ' file's stored metrics, which must still be the ones for 90.
                         For Each type In {"TypeB", "TypeA"}
                             AllControls(form).OfType(Of RadioButton)().Single(Function(radio) radio.Text = type).PerformClick()
                         Next
                         Assert.Equal(at90, CardTexts(form)("Sector Efficiency.typeA"))

                         box.Text = "400"
                         ' Enter in the box applies the value like the button does. 400 is clamped
                         ' to 360, and the box then shows the clamped value.
                         CallPrivate(form, "NominalSectorPhi_KeyDown", box, New KeyEventArgs(Keys.Enter))
                         Assert.Equal("360", box.Text)

                         box.Text = "abc"
                         ' Text that does not parse leaves the last applied value, 360, in the
                         ' box.
                         CallPrivate(form, "NominalSectorPhi_KeyDown", box, New KeyEventArgs(Keys.Enter))
                         Assert.Equal("360", box.Text)

                         Dim culture = Thread.CurrentThread.CurrentCulture
                         Try
                             ' Under de-DE the decimal mark is ',', so "120,5" parses as 120.5 and
                             ' is written back with '.'. The value -5 clamps to 0.
                             Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
                             box.Text = "-5"
                             ControlNamed(Of Button)(form, "btnApplyNominalSectorPhi").PerformClick()
                             Assert.Equal("0", box.Text)
                             box.Text = "120,5"
                             ControlNamed(Of Button)(form, "btnApplyNominalSectorPhi").PerformClick()
                             Assert.Equal("120.5", box.Text)
                         Finally
                             ' The thread's culture is restored so that later code on this thread
                             ' parses numbers as before.
                             Thread.CurrentThread.CurrentCulture = culture
                         End Try
                     End Sub)
    End Sub

    <Fact>
    Public Sub ExportWritesARowPerFileAndAnErrorRowForAFailure()
        Dim folder = TempFolder()
        Dim opened = WriteLegacy(Path.Combine(folder, "Ant_CO.txt"))
        Dim companion = WriteLegacy(Path.Combine(folder, "Ant_CR.txt"), shiftDb:=-20)
        Dim broken = Path.Combine(folder, "broken, too.json")
        WriteBrokenJson(broken)
        Dim output = Path.Combine(folder, "metrics.csv")
        WithMainForm(Sub(form)
                         ' With nothing imported, Export shows a window of its own, which is
                         ' closed here without an answer.
                         Dim noFiles = WhenShown(Function(shown) shown IsNot form, Sub(shown) shown.Close())
                         ControlNamed(Of Button)(form, "btnExportMetrics").PerformClick()
                         Assert.True(noFiles.Value)

                         ' The opened _CO file, its _CR companion and a broken JSON file are all
                         ' exported, although only one of them is opened.
                         Import(form, Nothing, opened, companion, broken)
                         Open(form, "Ant_CO.txt")
                         ' The save dialog receives the output path and the result dialog is
                         ' confirmed. Both are armed before the click.
                         Dim saveAnswered = AnswerFileDialog(output)
                         Dim resultAnswered = WhenShown(Function(shown) TypeOf shown Is ExportResultDialog, Sub(shown) Click(shown, DialogResult.OK))
                         ControlNamed(Of Button)(form, "btnExportMetrics").PerformClick()
                         ' Messages are pumped until the result dialog has been answered, and only
                         ' then is the status read.
                         PumpUntil(Function() resultAnswered.Value)
                         Assert.True(saveAnswered.Value)
                         ' The count of 3 files includes the one that failed.
                         Assert.Equal("● 指标导出完成：3 个文件，失败 1 个", Status(form))
                     End Sub)

        Dim lines = File.ReadAllLines(output)
        Assert.StartsWith("文件名,Gain(dBi),", lines(0))
        ' The output is one header line plus one row per file.
        Assert.Equal(4, lines.Length)
        ' The unopened _CR file is loaded with its imported companion, so both rows have the cross-polar figure.
        For Each name In {"Ant_CO.txt", "Ant_CR.txt"}
            ' Splitting on commas is enough here, because neither of these names contains one.
            Dim fields = lines.Single(Function(line) line.StartsWith(name)).Split(","c)
            ' Fields 1, 4 and 8 hold the gain 17.04 (17 + 10·log10(1.01) ≈ 17.043), 60.00 and
            ' 20.00. These are the values DataFileTests finds for this pair, rounded to two
            ' decimals.
            Assert.Equal({"17.04", "60.00", "20.00"}, {fields(1), fields(4), fields(8)})
        Next
        ' The comma in the file name forces quotes. The failed file has its error text in place of
        ' the gain, followed by empty fields.
        Assert.Contains("""broken, too.json"",ERROR: JSON 数值格式无效。,,,,,,,,,,,,,", lines)
    End Sub

    <Fact>
    Public Sub CsvFieldsAreQuotedAndNumbersInvariant()
        ' A field holding a comma, quote or line break is wrapped in quotes with its inner quotes
        ' doubled. Other text passes through unchanged, and Nothing becomes an empty field.
        Assert.Equal("""a,""""b""", CallPrivate(GetType(Form1), "CsvField", "a,""b"))
        Assert.Equal("""two" & vbLf & "lines""", CallPrivate(GetType(Form1), "CsvField", "two" & vbLf & "lines"))
        Assert.Equal("plain", CallPrivate(GetType(Form1), "CsvField", "plain"))
        Assert.Equal("", CallPrivate(GetType(Form1), "CsvField", CType(Nothing, String)))
        Dim culture = Thread.CurrentThread.CurrentCulture
        Try
            Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
            ' CsvNumber writes two decimals with '.' even when the thread culture uses ',', and it
            ' leaves Nothing empty.
            Assert.Equal("17.20", CallPrivate(GetType(Form1), "CsvNumber", CType(17.2, Double?)))
            Assert.Equal("", CallPrivate(GetType(Form1), "CsvNumber", CType(Nothing, Double?)))
        Finally
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub CompanionIsTheImportedOppositeTextFile()
        Dim folder = TempFolder()
        ' The set ignores case and holds one _cr text file, one _CO text file and a .3drp file.
        Dim imported As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {Path.Combine(folder, "ANT_cr.txt"), Path.Combine(folder, "Ant_CO.txt"), Path.Combine(folder, "Ant_CO.3drp")}
        Dim companion = Function(name As String) CallPrivate(GetType(Form1), "GetImportedCompanionPath", Path.Combine(folder, name), imported)
        ' The companion of Ant_CO.txt is the imported ANT_cr.txt, so the returned path is compared
        ' without regard to case.
        Assert.Equal(Path.Combine(folder, "Ant_CR.txt"), companion("Ant_CO.txt"), StringComparer.OrdinalIgnoreCase)
        Assert.Equal(Path.Combine(folder, "ANT_CO.txt"), companion("ANT_cr.txt"), StringComparer.OrdinalIgnoreCase)
        ' Only .txt files pair. A name without _CO or _CR has no companion, and Other_CO.txt has
        ' none because no Other_CR.txt was imported.
        Assert.Null(companion("Ant_CR.3drp"))
        Assert.Null(companion("Ant.txt"))
        Assert.Null(companion("Other_CO.txt"))
    End Sub

    <Fact>
    Public Sub DragRotatesWheelZoomsAndEachFileResetsTheView()
        WithLoadedBeam(Sub(form)
                         Dim view = ControlNamed(Of RadiationPattern3DControl)(form, "pattern3D")
                         CallPrivate(view, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 100, 100, 0))
                         ' A drag of 50 px right and 10 px down from the reset view (yaw 0, pitch
                         ' 0.35) moves yaw by 0.6 and pitch by 0.12, which is 0.012 per pixel on
                         ' both axes. interactionMode is set while the button is held.
                         CallPrivate(view, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 150, 110, 0))
                         Assert.True(CBool(Member(view, "interactionMode")))
                         CallPrivate(view, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 150, 110, 0))
                         ' One wheel notch forward (delta 120) raises zoom from 1 to 1.12.
                         CallPrivate(view, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 150, 110, 120))
                         Assert.Equal(0.6, CDbl(Member(view, "yaw")), 6)
                         Assert.Equal(0.47, CDbl(Member(view, "pitch")), 6)
                         Assert.Equal(1.12, CDbl(Member(view, "zoom")), 6)

                         ' Clearing the selection first makes choosing the same entry a real
                         ' change, so the file loads again and the view resets.
                         ControlNamed(Of ListBox)(form, "lstFiles").ClearSelected()
                         Open(form, "beam.txt")
                         Assert.Equal({0.0, 0.35, 1.0}, {"yaw", "pitch", "zoom"}.Select(Function(name) CDbl(Member(view, name))))
                     End Sub)
    End Sub

    <Fact>
    Public Sub LanguageToggleSwitchesEveryText()
        WithMainForm(Sub(form)
                         Dim toggle = ControlNamed(Of Button)(form, "btnLanguageToggle")
                         ' One click switches every text to English, including the view's prompts
                         ' and the status.
                         toggle.PerformClick()
                         Assert.Equal("3D Radiation Viewer", form.Text)
                         Assert.Equal({"中文", "+ Import", "Export", "Apply"},
                                      {"btnLanguageToggle", "btnSelectFolder", "btnExportMetrics", "btnApplyNominalSectorPhi"}.Select(Function(name) ControlNamed(Of Button)(form, name).Text))
                         Assert.Equal({"3D radiation pattern analysis and data visualization", "DATA FILES"}, {"lblSubtitle", "lblFiles"}.Select(Function(name) ControlNamed(Of Label)(form, name).Text))
                         Dim view = ControlNamed(Of RadiationPattern3DControl)(form, "pattern3D")
                         Assert.Equal({"Select a data file to display the 3D view", "Drag: Rotate   Wheel: Zoom"}, {view.EmptyPromptText, view.InteractionHintText})
                         Assert.Equal("●  Ready", Status(form))
                         ' A new ExitConfirmDialog takes its language from the form's
                         ' currentLanguage field.
                         Using prompt As New ExitConfirmDialog(CType(Member(form, "currentLanguage"), UiLanguage))
                             Assert.Contains("Are you sure you want to exit?", AllControls(prompt).Select(Function(child) child.Text))
                         End Using
                         ' A second click returns the texts to Chinese.
                         toggle.PerformClick()
                         Assert.Equal("3D 辐射方向图查看器", form.Text)
                         Assert.Equal("+ 导入文件", ControlNamed(Of Button)(form, "btnSelectFolder").Text)
                     End Sub)
    End Sub

    <Fact>
    Public Sub WindowButtonsHeaderAndCloseWithItsPrompt()
        UiThread.Run(Sub()
                         ' Before the form is shown its window state is its own, not a window manager's.
                         Dim form As New Form1()
                         Try
                             ' The protected On* handlers are invoked by reflection, because
                             ' PerformClick does nothing on a button whose form is not yet shown.
                             Dim raise = Sub(target As Control, handler As String, argument As EventArgs) CallPrivate(target, handler, argument)
                             ' Maximize switches the window state and shows the restore glyph. A
                             ' double click on the title then restores Normal and the other glyph.
                             raise(ControlNamed(Of Button)(form, "btnWindowMaximize"), "OnClick", EventArgs.Empty)
                             Assert.Equal(FormWindowState.Maximized, form.WindowState)
                             Assert.Equal("❐", ControlNamed(Of Button)(form, "btnWindowMaximize").Text)
                             raise(ControlNamed(Of Label)(form, "lblTitle"), "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 2, 50, 20, 0))
                             Assert.Equal(FormWindowState.Normal, form.WindowState)
                             Assert.Equal("□", ControlNamed(Of Button)(form, "Button2").Text)
                             ' A single press hands the drag to user32.
                             raise(ControlNamed(Of Panel)(form, "headerPanel"), "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 50, 20, 0))
                             raise(ControlNamed(Of Button)(form, "Button1"), "OnClick", EventArgs.Empty)
                             ' A click on Button1 is expected to minimise the form.
                             Assert.Equal(FormWindowState.Minimized, form.WindowState)

                             form.WindowState = FormWindowState.Normal
                             form.Show()
                             ' Cancel on the exit prompt keeps the form open. OK then closes it,
                             ' which may either dispose the form or only hide it.
                             Dim stay = WhenShown(Function(shown) TypeOf shown Is ExitConfirmDialog, Sub(shown) Click(shown, DialogResult.Cancel))
                             ControlNamed(Of Button)(form, "btnWindowClose").PerformClick()
                             Assert.True(stay.Value)
                             Assert.True(form.Visible)
                             Dim leave = WhenShown(Function(shown) TypeOf shown Is ExitConfirmDialog, Sub(shown) Click(shown, DialogResult.OK))
                             ControlNamed(Of Button)(form, "btnWindowClose").PerformClick()
                             Assert.True(leave.Value)
                             Assert.True(form.IsDisposed OrElse Not form.Visible)
                         Finally
                             ' Only a form that the prompt did not already dispose is closed here.
                             If Not form.IsDisposed Then CloseQuietly(form)
                         End Try
                     End Sub)
    End Sub

    <Fact>
    Public Sub ScrollBarAndListStayInStep()
        Dim folder = TempFolder()
        ' The 40 files f10 to f49 share one folder, so the list holds 41 entries counting the
        ' folder header.
        Dim paths = Enumerable.Range(10, 40).Select(Function(index) Path.Combine(folder, $"f{index}.txt")).ToArray()
        For Each name In paths
            File.WriteAllText(name, "x")
        Next
        WithMainForm(Sub(form)
                         Import(form, Nothing, paths)
                         Dim list = ControlNamed(Of ListBox)(form, "lstFiles")
                         Dim bar = ControlNamed(Of TechScrollBar)(form, "filesScrollBar")
                         ' The bar appears once the entries overflow the list, and neither control
                         ' reaches into the export button panel below.
                         Assert.True(bar.Visible)
                         Assert.InRange(Math.Max(list.Bottom, bar.Bottom), 0, ControlNamed(Of Panel)(form, "exportButtonPanel").Top)
                         ' Maximum is the highest possible TopIndex, that is, 41 entries minus the
                         ' rows that fit.
                         Assert.Equal(41 - list.ClientSize.Height \ list.ItemHeight, bar.Maximum)

                         ' WM_MOUSEWHEEL (&H20A) carries its delta in the high word of wParam, so
                         ' -120 << 16 is one notch down. Calling WndProc directly needs no real
                         ' mouse input.
                         Dim wheel = Message.Create(list.Handle, &H20A, New IntPtr(-120 << 16), IntPtr.Zero)
                         Dim arguments As Object() = {wheel}
                         GetType(TechListBox).GetMethod("WndProc", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(list, arguments)
                         ' One notch scrolls three rows, and the bar follows the list.
                         Assert.Equal({3, 3}, {list.TopIndex, bar.Value})

                         ' A wheel notch on the bar scrolls the list by the same three rows.
                         CallPrivate(bar, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 5, 5, -120))
                         Assert.Equal({6, 6}, {list.TopIndex, bar.Value})

                         ' A press at y 2, at the very top of the bar, sends both the list and the
                         ' bar back to 0.
                         CallPrivate(bar, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 2, 0))
                         Assert.Equal({0, 0}, {list.TopIndex, bar.Value})

                         CallPrivate(bar, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
                         ' Dragging from y 5 down to the bar's full height moves both to Maximum.
                         CallPrivate(bar, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 5, bar.Height, 0))
                         CallPrivate(bar, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 5, bar.Height, 0))
                         Assert.Equal({bar.Maximum, bar.Maximum}, {list.TopIndex, bar.Value})
                     End Sub)
    End Sub

    <Fact>
    Public Sub MetricCardsFollowTheSplitterBothWays()
        WithMainForm(Sub(form)
                         Dim split = ControlNamed(Of SplitContainer)(form, "splitContainer")
                         Dim metrics = ControlNamed(Of Panel)(form, "metricsPanel")
                         ' At both a wide and a narrow splitter distance, the metrics panel's
                         ' right edge stays 14 px inside Panel2's client width.
                         For Each distance In {700, 200}
                             split.SplitterDistance = distance
                             Assert.Equal(split.Panel2.ClientSize.Width - 14, metrics.Right)
                         Next
                     End Sub)
    End Sub

End Class
