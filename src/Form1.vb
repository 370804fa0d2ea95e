' Hosts the main window of a 3D radiation-pattern viewer with custom window chrome. It imports
' data files into a dictionary keyed by path, lists them grouped by folder, loads the chosen file
' in the background and shows its metrics in a grid of cards beside the 3D view. A shared nominal
' sector phi and a selected metric type (typeA to typeE) decide which angular-region metrics are
' shown and exported, and each file is recalculated lazily when its stored phi differs. Selection
' loads carry a version token so only the newest result is displayed. Export copies the imported
' files and form settings on the UI thread, then parallel workers write one CSV row per file while
' progress flows back through IProgress.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text
Imports System.Threading

Public Class Form1
    ''' <summary>
    ''' Win32 hit-test message and result codes used by WndProc to let the window be resized from a
    ''' band along its client edges; ResizeBorder is that band's width in pixels.
    ''' </summary>
    Private Const WM_NCHITTEST As Integer = &H84
    Private Const HTCLIENT As Integer = 1
    Private Const HTLEFT As Integer = 10
    Private Const HTRIGHT As Integer = 11
    Private Const HTTOP As Integer = 12
    Private Const HTTOPLEFT As Integer = 13
    Private Const HTTOPRIGHT As Integer = 14
    Private Const HTBOTTOM As Integer = 15
    Private Const HTBOTTOMLEFT As Integer = 16
    Private Const HTBOTTOMRIGHT As Integer = 17
    Private Const ResizeBorder As Integer = 7
    ''' <summary>
    ''' Incremented by every import and every list selection; an async load compares the value it
    ''' captured against this to tell whether a newer selection has replaced it.
    ''' </summary>
    Private selectionVersion As Integer
    ''' <summary>
    ''' Set once the user confirms exit, so the closing handler does not ask again.
    ''' </summary>
    Private exitConfirmed As Boolean
    ''' <summary>
    ''' True while RebuildGroupedFileList repopulates the list, so the SelectedIndexChanged events
    ''' that raises are ignored.
    ''' </summary>
    Private rebuildingFileList As Boolean
    ''' <summary>
    ''' True only while a folder-header selection is being cleared, so the re-entrant
    ''' SelectedIndexChanged returns at once.
    ''' </summary>
    Private suppressFolderHeaderSelection As Boolean
    ''' <summary>
    ''' Imported files keyed by full path and compared case-insensitively, so importing the same
    ''' file twice, in any letter case, keeps one entry.
    ''' </summary>
    Private ReadOnly importedFiles As New Dictionary(Of String, SelectedDataFile)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Next import order to hand out. It only grows while files are kept, returns to zero when the
    ''' list is cleared, and drives folder and file ordering in RebuildGroupedFileList.
    ''' </summary>
    Private importOrderCounter As Integer
    ''' <summary>
    ''' Value labels keyed by the metric names given in InitializeMetrics. The five type metrics
    ''' keep their ".typeA" keys even after the type changes, which is why they are looked up by
    ''' prefix.
    ''' </summary>
    Private ReadOnly metricValueLabels As Dictionary(Of String, Label) = New Dictionary(Of String, Label)()
    ''' <summary>
    ''' Title labels of the type metrics, keyed by the name before the dot (e.g. "Sector
    ''' Efficiency") so MetricType_CheckedChanged can rename them.
    ''' </summary>
    Private ReadOnly typeMetricTitleLabels As Dictionary(Of String, Label) = New Dictionary(Of String, Label)()
    ''' <summary>
    ''' Matches the Tag of the first type button, which starts checked.
    ''' </summary>
    Private selectedMetricType As String = "typeA"
    Private btnExportMetrics As Button
    Private exportButtonPanel As Panel
    Private exportInProgress As Boolean
    Private txtNominalSectorPhi As TextBox
    Private btnApplyNominalSectorPhi As Button
    ''' <summary>
    ''' Sector angle in degrees used for angular-region metrics; ApplyNominalSectorPhiInput keeps it
    ''' between 0 and 360.
    ''' </summary>
    Private nominalSectorPhi As Double = 120.0R
    Private currentLanguage As UiLanguage = UiLanguage.Chinese
    Private btnLanguageToggle As Button

    <DllImport("user32.dll")>
    Private Shared Function ReleaseCapture() As Boolean

    End Function

    <DllImport("user32.dll")>
    Private Shared Function SendMessage(
            ByVal handle As IntPtr,
            ByVal message As Integer,
            ByVal wParam As IntPtr,
            ByVal lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Each window command is wired to two buttons, so both sets behave the same.
    ''' </summary>
    Private Sub btnWindowMinimize_Click(sender As Object, e As EventArgs) Handles btnWindowMinimize.Click, Button1.Click
        WindowState = FormWindowState.Minimized
    End Sub

    Private Sub btnWindowMaximize_Click(sender As Object, e As EventArgs) Handles btnWindowMaximize.Click, Button2.Click
        ToggleMaximize()
    End Sub

    Private Sub btnWindowClose_Click(sender As Object, e As EventArgs) Handles btnWindowClose.Click, Button3.Click
        Close()
    End Sub

    ''' <summary>
    ''' Shutdown and Task Manager closes skip the prompt, as do closes after a confirmed exit.
    ''' Otherwise only OK from the dialog lets the close go ahead; any other result cancels it.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If exitConfirmed OrElse
                 e.CloseReason = CloseReason.WindowsShutDown OrElse
                 e.CloseReason = CloseReason.TaskManagerClosing Then
            Return
        End If

        Using confirmDialog As New ExitConfirmDialog(currentLanguage)
            If confirmDialog.ShowDialog(Me) = DialogResult.OK Then
                exitConfirmed = True
                Return
            End If

            e.Cancel = True
        End Using
    End Sub

    ''' <summary>
    ''' A left press on the header or any of its labels either toggles maximize (double click) or
    ''' runs the native calls below; other mouse buttons are ignored.
    ''' </summary>
    Private Sub headerPanel_MouseDown(sender As Object, e As MouseEventArgs) Handles headerPanel.MouseDown, lblTitle.MouseDown, lblSubtitle.MouseDown, Label2.MouseDown, Panel1.MouseDown, Label1.MouseDown
        If e.Button = MouseButtons.Left Then
            If e.Clicks = 2 Then
                ToggleMaximize()
            Else
                ReleaseCapture()
                SendMessage(Me.Handle, 161, New IntPtr(2), IntPtr.Zero)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Switches between Maximized and Normal. The button glyph is refreshed afterwards because it
    ''' reflects WindowState.
    ''' </summary>
    Private Sub ToggleMaximize()
        WindowState = If(WindowState = FormWindowState.Maximized, FormWindowState.Normal, FormWindowState.Maximized)
        UpdateMaximizeButton()
    End Sub

    ''' <summary>
    ''' Every resize reruns the code-driven layouts, because the import, export and language buttons
    ''' and the metrics panel are positioned from current client sizes.
    ''' </summary>
    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        UpdateMaximizeButton()
        UpdateImportButtonLayout()
        UpdateExportButtonLayout()
        UpdateLanguageButtonLayout()
        UpdateFloatingMetricsLayout()
    End Sub

    ''' <summary>
    ''' Limits the maximized size to the working area of the screen the form is on at load, so a
    ''' maximized window leaves the taskbar visible. Buttons and metric cards are created before the
    ''' layout passes and ApplyLanguage, which set their positions and text.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles Me.Load
        MaximizedBounds = Screen.FromHandle(Me.Handle).WorkingArea
        ApplyApplicationIcon()
        InitializeLanguageButton()
        InitializeExportButton()
        InitializeMetrics()
        ' The list and scroll bar are wired once their controls exist. The splitter hook keeps the
        ' floating metrics panel pinned to Panel2's right edge.
        AddHandler lstFiles.ViewportChanged, AddressOf lstFiles_ViewportChanged
        AddHandler filesScrollBar.ValueChanged, AddressOf filesScrollBar_ValueChanged
        AddHandler splitContainer.SplitterMoved, Sub() UpdateFloatingMetricsLayout()

        UpdateFileScrollBar()
        UpdateImportButtonLayout()
        UpdateExportButtonLayout()
        UpdateLanguageButtonLayout()
        UpdateFloatingMetricsLayout()
        ApplyLanguage()
    End Sub

    ''' <summary>
    ''' Any failure to extract the executable's icon is ignored, and the form keeps its current
    ''' icon.
    ''' </summary>
    Private Sub ApplyApplicationIcon()
        Try
            Dim appIcon As Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
            If appIcon IsNot Nothing Then
                Me.Icon = appIcon
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Builds the language toggle in code and adds it to the header. Its position comes from
    ''' UpdateLanguageButtonLayout and its caption from ApplyLanguage.
    ''' </summary>
    Private Sub InitializeLanguageButton()
        btnLanguageToggle = New Button() With {
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right,
            .BackColor = Color.FromArgb(10, 30, 46),
            .Cursor = Cursors.Hand,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Microsoft YaHei UI", 8.5F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(185, 235, 255),
            .Size = New Size(74, 28),
            .UseVisualStyleBackColor = False
        }
        btnLanguageToggle.FlatAppearance.BorderColor = Color.FromArgb(0, 185, 225)
        btnLanguageToggle.FlatAppearance.BorderSize = 1
        AddHandler btnLanguageToggle.Click, AddressOf btnLanguageToggle_Click
        headerPanel.Controls.Add(btnLanguageToggle)
        btnLanguageToggle.BringToFront()
    End Sub

    Private Sub btnLanguageToggle_Click(sender As Object, e As EventArgs)
        currentLanguage = If(currentLanguage = UiLanguage.Chinese, UiLanguage.English, UiLanguage.Chinese)
        ApplyLanguage()
    End Sub

    ''' <summary>
    ''' Keeps the toggle 230 px from the header's right edge but never left of x = 360: a 1200 px
    ''' header puts it at 970, a 500 px header at 360. The guard covers Resize events raised before
    ''' Load creates the button.
    ''' </summary>
    Private Sub UpdateLanguageButtonLayout()
        If btnLanguageToggle Is Nothing OrElse headerPanel Is Nothing Then
            Return
        End If

        btnLanguageToggle.Location = New Point(Math.Max(360, headerPanel.ClientSize.Width - 230), 20)
        btnLanguageToggle.BringToFront()
    End Sub

    ''' <summary>
    ''' Reapplies every translatable caption from UiText for the current language, skipping controls
    ''' not yet created. The 3D view is invalidated so its prompt and hint texts are repainted.
    ''' </summary>
    Private Sub ApplyLanguage()
        Text = UiText.GetText(currentLanguage, "WindowTitle")

        If btnLanguageToggle IsNot Nothing Then
            btnLanguageToggle.Text = UiText.GetText(currentLanguage, "LanguageButton")
        End If

        If lblSubtitle IsNot Nothing Then lblSubtitle.Text = UiText.GetText(currentLanguage, "Subtitle")
        If Label1 IsNot Nothing Then Label1.Text = UiText.GetText(currentLanguage, "Subtitle")
        If btnSelectFolder IsNot Nothing Then btnSelectFolder.Text = UiText.GetText(currentLanguage, "ImportFiles")
        If btnExportMetrics IsNot Nothing Then btnExportMetrics.Text = UiText.GetText(currentLanguage, "ExportMetrics")
        If btnApplyNominalSectorPhi IsNot Nothing Then btnApplyNominalSectorPhi.Text = UiText.GetText(currentLanguage, "Apply")
        If lblFiles IsNot Nothing Then lblFiles.Text = UiText.GetText(currentLanguage, "DataFilesHeader")

        If pattern3D IsNot Nothing Then
            pattern3D.EmptyPromptText = UiText.GetText(currentLanguage, "Empty3DPrompt")
            pattern3D.InteractionHintText = UiText.GetText(currentLanguage, "InteractionHint")
            pattern3D.Invalidate()
        End If

        ' The status is reset to the ready text only when nothing is imported, so a load or export
        ' status stays visible after a language switch.
        If importedFiles.Count = 0 AndAlso lblStatus IsNot Nothing Then
            lblStatus.Text = UiText.GetText(currentLanguage, "Ready")
        End If

        UpdateImportButtonLayout()
        UpdateExportButtonLayout()
        UpdateLanguageButtonLayout()
    End Sub

    ''' <summary>
    ''' Pins the import button to the top right of Panel1: a 300 px wide panel puts the 100 px
    ''' button at x = 190, and it never goes left of x = 8.
    ''' </summary>
    Private Sub UpdateImportButtonLayout()
        If splitContainer Is Nothing OrElse btnSelectFolder Is Nothing Then
            Return
        End If

        btnSelectFolder.SetBounds(
            Math.Max(8, splitContainer.Panel1.ClientSize.Width - 110),
            8,
            100,
            30)
        btnSelectFolder.BringToFront()
    End Sub

    ''' <summary>
    ''' Creates a 54 px footer docked to the bottom of Panel1, holding the export button and a 1 px
    ''' line along its top.
    ''' </summary>
    Private Sub InitializeExportButton()
        exportButtonPanel = New Panel() With {
            .BackColor = Color.FromArgb(10, 19, 32),
            .Dock = DockStyle.Bottom,
            .Height = 54
        }

        Dim splitter As New Panel() With {
            .BackColor = Color.FromArgb(0, 95, 130),
            .Dock = DockStyle.Top,
            .Height = 1
        }

        ' The initial caption is replaced by ApplyLanguage, which Load calls after this.
        btnExportMetrics = New Button() With {
            .BackColor = Color.FromArgb(18, 61, 84),
            .Cursor = Cursors.Hand,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Microsoft YaHei UI", 9.5F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(180, 232, 250),
            .Size = New Size(128, 32),
            .Text = "导出指标",
            .UseVisualStyleBackColor = False
        }
        btnExportMetrics.FlatAppearance.BorderColor = Color.FromArgb(0, 185, 225)
        btnExportMetrics.FlatAppearance.BorderSize = 1
        AddHandler btnExportMetrics.Click, AddressOf btnExportMetrics_Click
        AddHandler btnExportMetrics.MouseEnter, Sub() btnExportMetrics.BackColor = Color.FromArgb(0, 125, 165)
        AddHandler btnExportMetrics.MouseLeave, Sub() btnExportMetrics.BackColor = Color.FromArgb(18, 61, 84)

        exportButtonPanel.Controls.Add(btnExportMetrics)
        exportButtonPanel.Controls.Add(splitter)
        splitContainer.Panel1.Controls.Add(exportButtonPanel)
        ' Sending the footer to the back makes it dock before Panel1's other docked controls, so
        ' it keeps the bottom strip instead of being covered by a fill control.
        exportButtonPanel.SendToBack()
        ' Recenters the button whenever the footer changes size.
        AddHandler exportButtonPanel.Resize, Sub() UpdateExportButtonLayout()
    End Sub

    ''' <summary>
    ''' Centers the button in the footer with minimum offsets of 8 and 4; a 250 x 54 footer puts the
    ''' 128 x 32 button at (61, 11).
    ''' </summary>
    Private Sub UpdateExportButtonLayout()
        If exportButtonPanel Is Nothing OrElse btnExportMetrics Is Nothing Then
            Return
        End If

        btnExportMetrics.Location = New Point(
            Math.Max(8, (exportButtonPanel.ClientSize.Width - btnExportMetrics.Width) \ 2),
            Math.Max(4, (exportButtonPanel.ClientSize.Height - btnExportMetrics.Height) \ 2))
    End Sub

    ''' <summary>
    ''' Rebuilds the metric grid. Row 0 holds the type and phi selector across both columns, then 14
    ''' cards fill rows 1 to 7, two per row. Both lookup dictionaries are cleared first so a rebuild
    ''' keeps no labels from removed cards.
    ''' </summary>
    Private Sub InitializeMetrics()
        ' The last five names end in ".typeA". That suffix becomes part of their dictionary key
        ' and their first title; only the title is renamed later.
        Dim metricNames() As String = {
            "Gain",
            "RF Efficiency",
            "Loss",
            "Azimuth Beamwidth",
            "Elevation Beamwith",
            "Electrical Downtilt Angle",
            "First Upper Sidelobe Suppression",
            "Cross-Polar Discrimination at Mechanical boresight",
            "Front-to-Back Ratio, Total Power, ±30°",
            "Sector Efficiency.typeA",
            "Spatial Efficiency.typeA",
            "Upper AR Ratio.typeA",
            "Interference AR Ratio.typeA",
            "Lower AR Ratio.typeA"
        }

        Dim metricValues() As String = {
            "--",
            "--",
            "--",
            "--",
            "--",
            "--",
            "--",
            "--",
            "--",
            "--",
            "--",
            "--",
            "--",
            "--"
        }

        metricsTable.SuspendLayout()
        metricsTable.Controls.Clear()
        metricsTable.RowStyles.Clear()
        metricValueLabels.Clear()
        typeMetricTitleLabels.Clear()
        ' One 88 px selector row plus the seven 82 px card rows added in the loop make up the
        ' eight rows.
        metricsTable.RowCount = 8
        metricsTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 88.0F))

        Dim selector As Panel = CreateMetricTypeSelector()
        metricsTable.Controls.Add(selector, 0, 0)
        metricsTable.SetColumnSpan(selector, 2)

        For index = 0 To metricNames.Length - 1
            ' Only the first seven passes add a row style, because 14 cards at two per row need
            ' exactly seven rows.
            If index < 7 Then
                metricsTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 82.0F))
            End If

            ' The Gain card reuses the designer labels lblGainTitle and lblGainValue, which
            ' ShowDataFile and ResetCalculatedMetrics write directly. Every other card gets new
            ' labels.
            Dim titleLabel As Label = If(index = 0, lblGainTitle, CreateMetricLabel(metricNames(index), False))
            Dim valueLabel As Label = If(index = 0, lblGainValue, CreateMetricLabel(metricValues(index), True))
            titleLabel.Text = metricNames(index)
            ' Fonts and colors are set here for all cards so the designer Gain labels match the
            ' created ones.
            titleLabel.Font = New Font("Microsoft YaHei UI", 8.0F, FontStyle.Regular)
            titleLabel.ForeColor = Color.FromArgb(128, 181, 204)
            valueLabel.Font = New Font("Consolas", 14.0F, FontStyle.Bold)
            valueLabel.ForeColor = Color.FromArgb(0, 220, 255)

            Dim metricCard As Panel = CreateMetricCard(titleLabel, valueLabel)
            ' The column is index Mod 2 and the row is 1 + index \ 2; index 13 lands in column 1,
            ' row 7.
            metricsTable.Controls.Add(metricCard, index Mod 2, 1 + (index \ 2))
            metricValueLabels(metricNames(index)) = valueLabel

            ' Indexes 9 to 13 are the type metrics. Their title labels are stored under the name
            ' before the dot, e.g. "Lower AR Ratio".
            If index >= 9 Then
                typeMetricTitleLabels(metricNames(index).Substring(0, metricNames(index).IndexOf("."c))) = titleLabel
            End If
        Next
        metricsTable.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Builds the selector panel: five type buttons in a row, then the phi text box, degree sign
    ''' and apply button on a second line. It also assigns the txtNominalSectorPhi and
    ''' btnApplyNominalSectorPhi fields.
    ''' </summary>
    Private Function CreateMetricTypeSelector() As Panel
        Dim selectorPanel As New Panel() With {
            .BackColor = Color.FromArgb(17, 31, 49),
            .Dock = DockStyle.Fill,
            .Margin = New Padding(3)
        }

        Dim typeNames() As String = {"TypeA", "TypeB", "TypeC", "TypeD", "TypeE"}
        For index = 0 To typeNames.Length - 1
            ' Radio buttons drawn as toggle buttons; sharing one panel, they check exclusively.
            ' Each starts 60 px right of the previous (the fifth at x = 248). The Tag is "type"
            ' plus the last letter, so "TypeC" gives "typeC", the key into
            ' AngularRegionMetricsByType.
            Dim typeButton As New RadioButton() With {
                .Appearance = Appearance.Button,
                .BackColor = Color.FromArgb(11, 25, 40),
                .Checked = (index = 0),
                .Cursor = Cursors.Hand,
                .FlatStyle = FlatStyle.Flat,
                .Font = New Font("Consolas", 8.0F, FontStyle.Bold),
                .ForeColor = Color.FromArgb(130, 205, 230),
                .Location = New Point(8 + index * 60, 7),
                .Size = New Size(58, 30),
                .Tag = "type" & typeNames(index).Substring(typeNames(index).Length - 1),
                .Text = typeNames(index),
                .TextAlign = ContentAlignment.MiddleCenter
            }
            typeButton.FlatAppearance.BorderColor = Color.FromArgb(0, 150, 195)
            typeButton.FlatAppearance.CheckedBackColor = Color.FromArgb(0, 135, 180)
            AddHandler typeButton.CheckedChanged, AddressOf MetricType_CheckedChanged
            selectorPanel.Controls.Add(typeButton)
        Next

        selectorPanel.Controls.Add(New Label() With {
            .Font = New Font("Microsoft YaHei UI", 8.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(128, 181, 204),
            .Location = New Point(10, 49),
            .Size = New Size(116, 24),
            .Text = "Nominal Sector φ",
            .TextAlign = ContentAlignment.MiddleLeft
        })

        ' Starts with the current phi in invariant format with up to two decimals, so 120 shows as
        ' "120".
        txtNominalSectorPhi = New TextBox() With {
            .BackColor = Color.FromArgb(7, 14, 24),
            .BorderStyle = BorderStyle.FixedSingle,
            .Font = New Font("Consolas", 9.5F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(0, 220, 255),
            .Location = New Point(128, 50),
            .Size = New Size(58, 24),
            .Text = nominalSectorPhi.ToString("0.##", Globalization.CultureInfo.InvariantCulture),
            .TextAlign = HorizontalAlignment.Right
        }
        selectorPanel.Controls.Add(New Label() With {
            .Font = New Font("Microsoft YaHei UI", 8.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(128, 181, 204),
            .Location = New Point(191, 50),
            .Size = New Size(20, 24),
            .Text = "°",
            .TextAlign = ContentAlignment.MiddleLeft
        })

        btnApplyNominalSectorPhi = New Button() With {
            .BackColor = Color.FromArgb(0, 117, 155),
            .Cursor = Cursors.Hand,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Microsoft YaHei UI", 8.0F, FontStyle.Bold),
            .ForeColor = Color.White,
            .Location = New Point(216, 48),
            .Size = New Size(66, 28),
            .Text = "确认",
            .UseVisualStyleBackColor = False
        }
        btnApplyNominalSectorPhi.FlatAppearance.BorderColor = Color.FromArgb(0, 210, 255)
        btnApplyNominalSectorPhi.FlatAppearance.BorderSize = 1
        btnApplyNominalSectorPhi.FlatAppearance.MouseOverBackColor = Color.FromArgb(0, 190, 225)
        ' Clicking the button and pressing Enter in the box both commit through
        ' ApplyNominalSectorPhiInput.
        AddHandler btnApplyNominalSectorPhi.Click, AddressOf NominalSectorPhi_Commit
        AddHandler txtNominalSectorPhi.KeyDown, AddressOf NominalSectorPhi_KeyDown
        selectorPanel.Controls.Add(txtNominalSectorPhi)
        selectorPanel.Controls.Add(btnApplyNominalSectorPhi)

        Return selectorPanel
    End Function

    ''' <summary>
    ''' CheckedChanged also fires for the button being unchecked, so only the newly checked one
    ''' acts. Title labels are renamed (e.g. "Sector Efficiency.typeC"), while the value labels keep
    ''' their original keys.
    ''' </summary>
    Private Sub MetricType_CheckedChanged(sender As Object, e As EventArgs)
        Dim radio = TryCast(sender, RadioButton)
        If radio Is Nothing OrElse Not radio.Checked Then
            Return
        End If

        selectedMetricType = CStr(radio.Tag)
        For Each title In typeMetricTitleLabels
            title.Value.Text = title.Key & "." & selectedMetricType
        Next
        ' Refreshes the five values for the new type from the selected file, or clears them when
        ' none is loaded.
        UpdateAngularRegionMetricValues(CurrentSelectedDataFile)
    End Sub

    ''' <summary>
    ''' Only Enter commits. Suppressing the key press keeps Enter from reaching the text box.
    ''' </summary>
    Private Sub NominalSectorPhi_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter Then
            Return
        End If

        e.SuppressKeyPress = True
        ApplyNominalSectorPhiInput()
    End Sub

    Private Sub NominalSectorPhi_Commit(sender As Object, e As EventArgs)
        ApplyNominalSectorPhiInput()
    End Sub

    ''' <summary>
    ''' Parses with the invariant culture first and the current culture second, so "90.5" always
    ''' works and "90,5" works where the comma is the decimal separator. Text that cannot be parsed
    ''' is replaced by the last accepted value.
    ''' </summary>
    Private Sub ApplyNominalSectorPhiInput()
        If txtNominalSectorPhi Is Nothing Then
            Return
        End If

        Dim value As Double
        If Not Double.TryParse(txtNominalSectorPhi.Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value) AndAlso
           Not Double.TryParse(txtNominalSectorPhi.Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, value) Then
            txtNominalSectorPhi.Text = nominalSectorPhi.ToString("0.##", Globalization.CultureInfo.InvariantCulture)
            Return
        End If

        ' Clamps to 0..360 and shows the clamped value, so 400 becomes "360" and 12.345 is
        ' displayed with two decimals.
        value = Math.Max(0.0R, Math.Min(360.0R, value))
        txtNominalSectorPhi.Text = value.ToString("0.##", Globalization.CultureInfo.InvariantCulture)
        ' A change under 1e-6 degrees counts as no change, matching the tolerance in
        ' EnsureAngularRegionMetrics.
        If Math.Abs(value - nominalSectorPhi) < 0.000001R Then
            Return
        End If

        nominalSectorPhi = value
        ' Only the selected, already loaded file is recalculated now. Every other file is brought
        ' to the new phi when it is next shown or exported.
        Dim selected = CurrentSelectedDataFile()
        If selected Is Nothing Then
            Return
        End If
        selected.RecalculateAngularRegionMetrics(nominalSectorPhi)
        UpdateAngularRegionMetricValues(selected)
        lblStatus.Text = FormatNominalSectorUpdated()
    End Sub

    Private Function FormatNominalSectorUpdated() As String
        If currentLanguage = UiLanguage.English Then
            Return String.Format("● Nominal Sector φ updated to {0:0.##}°. Region metrics recalculated.", nominalSectorPhi)
        End If

        Return String.Format("● Nominal Sector φ 已更新为 {0:0.##}°，区域指标已重新计算", nominalSectorPhi)
    End Function

    ''' <summary>
    ''' Assembles a card from a title and a value label under a 2 px accent strip. The Add order
    ''' matters: controls added last are docked first, so the accent takes the top edge, the 48 px
    ''' title sits below it and the value fills the rest.
    ''' </summary>
    Private Shared Function CreateMetricCard(title As Label, value As Label) As Panel
        Dim card As New Panel() With {
            .BackColor = Color.FromArgb(17, 35, 54),
            .Dock = DockStyle.Fill,
            .Margin = New Padding(3)
        }

        Dim accent As New Panel() With {
            .BackColor = Color.FromArgb(0, 195, 235),
            .Dock = DockStyle.Top,
            .Height = 2
        }

        title.Dock = DockStyle.Top
        title.Height = 48
        title.Padding = New Padding(7, 4, 4, 0)
        title.Margin = New Padding(0)
        title.TextAlign = ContentAlignment.MiddleLeft

        value.Dock = DockStyle.Fill
        value.Padding = New Padding(5, 0, 6, 3)
        value.Margin = New Padding(0)
        value.TextAlign = ContentAlignment.MiddleRight

        card.Controls.Add(value)
        card.Controls.Add(title)
        card.Controls.Add(accent)

        Return card
    End Function

    ''' <summary>
    ''' Builds a label styled either as a value (Consolas 14 bold, right aligned) or as a title (8.5
    ''' regular, left aligned); CreateMetricCard then overrides its docking.
    ''' </summary>
    Private Shared Function CreateMetricLabel(text As String, isValue As Boolean) As Label
        Return New Label() With {
            .Dock = DockStyle.Fill,
            .Font = New Font(If(isValue, "Consolas", "Microsoft YaHei UI"), If(isValue, 14.0F, 8.5F), If(isValue, FontStyle.Bold, FontStyle.Regular)),
            .ForeColor = If(isValue, Color.FromArgb(0, 220, 255), Color.FromArgb(128, 181, 204)),
            .Margin = New Padding(0),
            .Text = text,
            .TextAlign = If(isValue, ContentAlignment.MiddleRight, ContentAlignment.MiddleLeft)
        }
    End Function

    ''' <summary>
    ''' Floats the 330 px metrics panel 14 px from Panel2's top-right corner. Panel2 at 1000 x 600
    ''' gives x = 656 and height 572, and the height never exceeds 680. The 3D view reserves 358 px
    ''' on the right (the panel width plus both 14 px margins) and shifts its center 45 px left.
    ''' </summary>
    Private Sub UpdateFloatingMetricsLayout()
        If splitContainer Is Nothing OrElse metricsPanel Is Nothing OrElse pattern3D Is Nothing Then
            Return
        End If

        metricsPanel.SetBounds(
            Math.Max(14, splitContainer.Panel2.ClientSize.Width - 330 - 14),
            14,
            330,
            Math.Min(680, Math.Max(1, splitContainer.Panel2.ClientSize.Height - 28)))
        metricsPanel.BringToFront()
        pattern3D.RightReservedWidth = 358
        pattern3D.HorizontalCenterOffset = -45
    End Sub

    ''' <summary>
    ''' Both maximize buttons show the restore glyph while maximized and the square otherwise.
    ''' </summary>
    Private Sub UpdateMaximizeButton()
        Dim buttonText = If(WindowState = FormWindowState.Maximized, "❐", "□")
        btnWindowMaximize.Text = buttonText
        Button2.Text = buttonText
    End Sub

    ''' <summary>
    ''' Custom hit testing for resizing, in the Normal state only. The base result is taken first;
    ''' when it is the client area, a point within ResizeBorder pixels of an edge is reported as
    ''' that edge or corner instead. Maximized or minimized windows fall through to default
    ''' handling.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef message As Message)
        If message.Msg = WM_NCHITTEST AndAlso WindowState = FormWindowState.Normal Then
            MyBase.WndProc(message)

            If CInt(message.Result) = HTCLIENT Then
                ' LParam packs the screen point as two signed 16-bit words. A low word of &HFFF6
                ' is 65526, above &H7FFF, so it becomes -10, as happens on a monitor left of the
                ' primary one.
                Dim lParamValue = message.LParam.ToInt64()
                Dim pointX = CInt(lParamValue And &HFFFFL)
                Dim pointY = CInt((lParamValue >> 16) And &HFFFFL)
                If pointX > &H7FFF Then pointX -= &H10000
                If pointY > &H7FFF Then pointY -= &H10000
                Dim screenPoint As New Point(pointX, pointY)
                Dim clientPoint = PointToClient(screenPoint)
                ' The bands are tested in client coordinates; with a client width of 800, onRight
                ' holds for any X from 793 up.
                Dim onLeft = clientPoint.X <= ResizeBorder
                Dim onRight = clientPoint.X >= ClientSize.Width - ResizeBorder
                Dim onTop = clientPoint.Y <= ResizeBorder
                Dim onBottom = clientPoint.Y >= ClientSize.Height - ResizeBorder

                ' Corners are tested before edges, so a point inside two bands resizes diagonally.
                If onLeft AndAlso onTop Then
                    message.Result = CType(HTTOPLEFT, IntPtr)
                    Return
                End If

                If onRight AndAlso onTop Then
                    message.Result = CType(HTTOPRIGHT, IntPtr)
                    Return
                End If

                If onLeft AndAlso onBottom Then
                    message.Result = CType(HTBOTTOMLEFT, IntPtr)
                    Return
                End If

                If onRight AndAlso onBottom Then
                    message.Result = CType(HTBOTTOMRIGHT, IntPtr)
                    Return
                End If

                If onLeft Then
                    message.Result = CType(HTLEFT, IntPtr)
                    Return
                End If

                If onRight Then
                    message.Result = CType(HTRIGHT, IntPtr)
                    Return
                End If

                If onTop Then
                    message.Result = CType(HTTOP, IntPtr)
                    Return
                End If

                If onBottom Then
                    message.Result = CType(HTBOTTOM, IntPtr)
                    Return
                End If
            End If

            ' Other client points keep the result the base WndProc already set; returning here
            ' avoids calling it a second time.
            Return
        End If

        MyBase.WndProc(message)
    End Sub

    ''' <summary>
    ''' Draws a 1 px border inside the client area. Width and height are reduced by one because
    ''' DrawRectangle covers one extra pixel on the right and bottom.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        Using borderPen As New Pen(Color.FromArgb(0, 125, 170))
            e.Graphics.DrawRectangle(borderPen, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
        End Using
    End Sub

    Private Sub btnSelectFolder_MouseEnter(sender As Object, e As EventArgs) Handles btnSelectFolder.MouseEnter
        btnSelectFolder.BackColor = Color.FromArgb(0, 190, 235)
    End Sub

    Private Sub btnSelectFolder_MouseLeave(sender As Object, e As EventArgs) Handles btnSelectFolder.MouseLeave
        btnSelectFolder.BackColor = Color.FromArgb(0, 151, 207)
    End Sub

    ''' <summary>
    ''' Owner-draws the file list. Folder headers get a fixed dark band, a cyan bar and the folder
    ''' path; file rows change color and gain an accent bar when selected. Text is cut with an
    ''' ellipsis to fit.
    ''' </summary>
    Private Sub lstFiles_DrawItem(sender As Object, e As DrawItemEventArgs) Handles lstFiles.DrawItem
        ' A negative index is raised when the list has no items to draw.
        If e.Index < 0 Then
            Return
        End If

        Dim folderHeader = TryCast(lstFiles.Items(e.Index), FolderListHeader)
        If folderHeader IsNot Nothing Then
            Using backBrush As New SolidBrush(Color.FromArgb(17, 31, 49))
                e.Graphics.FillRectangle(backBrush, e.Bounds)
            End Using

            Using fileColorBrush As New SolidBrush(Color.FromArgb(0, 205, 240))
                e.Graphics.FillRectangle(fileColorBrush, e.Bounds.X, e.Bounds.Y, 4, e.Bounds.Height)
            End Using

            Dim folderBounds As New Rectangle(e.Bounds.X + 14, e.Bounds.Y, e.Bounds.Width - 18, e.Bounds.Height)
            Using folderFont As New Font("Microsoft YaHei UI", 8.5F, FontStyle.Bold)
                TextRenderer.DrawText(
                    e.Graphics,
                    folderHeader.FolderPath,
                    folderFont,
                    folderBounds,
                    Color.FromArgb(0, 210, 255),
                    TextFormatFlags.EndEllipsis Or TextFormatFlags.VerticalCenter)
            End Using
            Return
        End If

        Dim isSelected = (e.State And DrawItemState.Selected) = DrawItemState.Selected
        Dim backColor = If(isSelected, Color.FromArgb(0, 91, 128), Color.FromArgb(10, 19, 32))
        Dim foreColor = If(isSelected, Color.White, Color.FromArgb(177, 207, 225))

        Using backBrush As New SolidBrush(backColor)
            e.Graphics.FillRectangle(backBrush, e.Bounds)
        End Using

        If isSelected Then
            Using accentBrush As New SolidBrush(Color.FromArgb(0, 220, 255))
                e.Graphics.FillRectangle(accentBrush, e.Bounds.X, e.Bounds.Y, 4, e.Bounds.Height)
            End Using
        End If

        Dim textBounds As New Rectangle(e.Bounds.X + 15, e.Bounds.Y, e.Bounds.Width - 18, e.Bounds.Height)
        TextRenderer.DrawText(
            e.Graphics,
            lstFiles.Items(e.Index).ToString(),
            lstFiles.Font,
            textBounds,
            foreColor,
            TextFormatFlags.EndEllipsis Or TextFormatFlags.VerticalCenter)
    End Sub

    Private Sub lstFiles_ViewportChanged(sender As Object, e As EventArgs)
        UpdateFileScrollBar()
    End Sub

    ''' <summary>
    ''' Scrolls the list to the bar's value, capped at the last item.
    ''' </summary>
    Private Sub filesScrollBar_ValueChanged(sender As Object, e As EventArgs)
        If lstFiles.Items.Count = 0 Then
            Return
        End If

        lstFiles.TopIndex = Math.Min(filesScrollBar.Value, lstFiles.Items.Count - 1)
        lstFiles.HideSystemScrollBar()
    End Sub

    ''' <summary>
    ''' Sizes the custom bar from the list. A 400 px client with 24 px items shows 16 rows, so 40
    ''' items give Maximum 24 and LargeChange 16. The bar hides when everything fits (Maximum 0),
    ''' and its value follows TopIndex only when the list has items.
    ''' </summary>
    Private Sub UpdateFileScrollBar()
        Dim visibleCount = Math.Max(1, lstFiles.ClientSize.Height \ Math.Max(1, lstFiles.ItemHeight))
        filesScrollBar.LargeChange = visibleCount
        filesScrollBar.Maximum = Math.Max(0, lstFiles.Items.Count - visibleCount)
        If lstFiles.Items.Count > 0 Then
            filesScrollBar.Value = Math.Min(filesScrollBar.Maximum, lstFiles.TopIndex)
        End If
        filesScrollBar.Visible = filesScrollBar.Maximum > 0
        lstFiles.HideSystemScrollBar()
    End Sub

    ''' <summary>
    ''' Imports files chosen in a multi-select dialog. If files are already imported, the user picks
    ''' keep, clear or cancel: Yes keeps them, Cancel aborts, and any other result clears. New paths
    ''' are normalized to full paths and duplicates skipped before the grouped list is rebuilt.
    ''' </summary>
    Private Sub btnSelectFolder_Click(sender As Object, e As EventArgs) Handles btnSelectFolder.Click
        Using dialog As New OpenFileDialog()
            dialog.Title = UiText.GetText(currentLanguage, "SelectDataFilesTitle")
            dialog.Filter = UiText.GetText(currentLanguage, "SelectDataFilesFilter")
            dialog.Multiselect = True
            dialog.CheckFileExists = True

            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            Dim keepExistingFiles = importedFiles.Count > 0
            If importedFiles.Count > 0 Then
                Using confirmDialog As New ImportConfirmDialog(
                    UiText.GetText(currentLanguage, "ImportConfirmMessage"),
                    UiText.GetText(currentLanguage, "ImportConfirmTitle"),
                    UiText.GetText(currentLanguage, "Keep"),
                    UiText.GetText(currentLanguage, "Clear"),
                    UiText.GetText(currentLanguage, "Cancel"))
                    Dim choice = confirmDialog.ShowDialog(Me)
                    If choice = DialogResult.Cancel Then
                        Return
                    End If

                    keepExistingFiles = (choice = DialogResult.Yes)
                End Using
            End If

            ' Bumping the version makes any load still running for an earlier selection discard
            ' its result, since the list is about to change.
            selectionVersion += 1

            ' Clearing empties the dictionary, restarts the import order and blanks the 3D view
            ' and metric cards.
            If Not keepExistingFiles Then
                importedFiles.Clear()
                importOrderCounter = 0
                pattern3D.SetData(Nothing)
                ResetCalculatedMetrics()
            End If

            For Each selectedFilePath In dialog.FileNames
                Dim fullPath = System.IO.Path.GetFullPath(selectedFilePath)
                ' ContainsKey compares case-insensitively, so re-selecting an imported file leaves
                ' its entry, loaded data and order unchanged.
                If Not importedFiles.ContainsKey(fullPath) Then
                    importedFiles.Add(fullPath, New SelectedDataFile(fullPath, importOrderCounter))
                    importOrderCounter += 1
                End If
            Next

            ' A kept file that was selected is selected again, so the view, phi and type keep
            ' following it.
            Dim previousSelection = lstFiles.SelectedItem
            RebuildGroupedFileList()
            ' Setting the selection raises SelectedIndexChanged outside the rebuild, which shows
            ' the file again from its cached data.
            If keepExistingFiles Then lstFiles.SelectedItem = previousSelection
            lblStatus.Text = UiText.GetText(currentLanguage, "FilesSelected")
        End Using
    End Sub

    Private Function FormatExportProgress(value As ExportProgress) As String
        If currentLanguage = UiLanguage.English Then
            Return String.Format("● Exporting metrics: {0:N0}/{1:N0}, failed {2:N0}", value.Completed, value.Total, value.Failed)
        End If

        Return String.Format("● 正在导出指标：{0:N0}/{1:N0}，失败 {2:N0}", value.Completed, value.Total, value.Failed)
    End Function

    Private Function FormatExportComplete(completed As Integer, failed As Integer) As String
        If currentLanguage = UiLanguage.English Then
            Return String.Format("● Metric export complete: {0:N0} files, failed {1:N0}", completed, failed)
        End If

        Return String.Format("● 指标导出完成：{0:N0} 个文件，失败 {1:N0} 个", completed, failed)
    End Function

    ''' <summary>
    ''' Runs on a worker thread and writes the CSV: a header, then one row per item in the order the
    ''' workers finish, which need not match the list. It reads only its arguments, never form
    ''' fields, and returns the final totals; an exception while opening the file propagates to the
    ''' caller.
    ''' </summary>
    Private Shared Function ExportMetricsCsv(outputPath As String,
                                             exportItems As SelectedDataFile(),
                                             importedPaths As HashSet(Of String),
                                             metricType As String,
                                             nominalSectorPhi As Double,
                                             progress As IProgress(Of ExportProgress)) As ExportProgress
        Dim resultProgress As New ExportProgress() With {.Total = exportItems.Length}
        Dim failedCount As Integer
        Dim completedCount As Integer
        Dim writerLock As New Object()
        Dim reportLock As New Object()
        Dim lastReportedCount As Integer

        ' Overwrites any existing file, writes UTF-8 with a byte-order mark and uses a 64 KB
        ' buffer.
        Using writer As New StreamWriter(outputPath, False, New UTF8Encoding(True), 65536)
            writer.WriteLine(BuildCsvHeader(metricType))

            ' Uses at most three workers and leaves a processor free: 8 processors give 3, 2 give
            ' 1, and 1 still gives 1.
            Dim parallelOptions As New ParallelOptions With {
                .MaxDegreeOfParallelism = Math.Max(1, Math.Min(3, Environment.ProcessorCount - 1))
            }
            Parallel.ForEach(exportItems, parallelOptions, Sub(item)
                                                             Dim rowText As String
                                                             Dim completed As Integer
                                                             Dim shouldReport As Boolean
                                                             Try
                                                                 ' Data is read once, so a file the UI finishes
                                                                 ' loading during the export is either seen fully
                                                                 ' loaded or loaded again by this worker.
                                                                 Dim data = item.Data
                                                                 ' The UI locks a loaded file to recalculate and read
                                                                 ' it, so it stays locked here until its row holds
                                                                 ' the export's phi. A file loaded here is the
                                                                 ' worker's own, and its item is locked instead.
                                                                 SyncLock If(data, item)
                                                                     ' A file never shown is loaded here with the
                                                                     ' snapshot's companion path and phi. The result is
                                                                     ' not stored on the item, so it is dropped after its
                                                                     ' row is built.
                                                                     If data Is Nothing Then
                                                                         data = DataFile.Load(
                                                                             item.FilePath,
                                                                             GetImportedCompanionPath(item.FilePath, importedPaths),
                                                                             False,
                                                                             nominalSectorPhi)
                                                                     Else
                                                                         ' A file the UI has already loaded is recalculated
                                                                         ' only if its phi differs from the export's.
                                                                         EnsureAngularRegionMetrics(data, nominalSectorPhi)
                                                                     End If

                                                                     rowText = BuildCsvRow(item.FileName, data, metricType)
                                                                 End SyncLock
                                                             Catch ex As Exception
                                                                 ' A failing file is counted and gets an error row
                                                                 ' instead, so one bad file does not stop the export.
                                                                 Interlocked.Increment(failedCount)
                                                                 rowText = BuildCsvErrorRow(item.FileName, ex.Message)
                                                             End Try

                                                             ' StreamWriter is not thread-safe, so each WriteLine
                                                             ' is serialized.
                                                             SyncLock writerLock
                                                                 writer.WriteLine(rowText)
                                                             End SyncLock

                                                             completed = Interlocked.Increment(completedCount)
                                                             SyncLock reportLock
                                                                 ' Reports about every 1% of items and at the last
                                                                 ' one: 250 items report every 2 completions, 50
                                                                 ' items every one. The lock stops two workers from
                                                                 ' both reporting the same step.
                                                                 shouldReport = completed = exportItems.Length OrElse
                                                                     completed - lastReportedCount >= Math.Max(1, exportItems.Length \ 100)
                                                                 If shouldReport Then
                                                                     lastReportedCount = completed
                                                                 End If
                                                             End SyncLock
                                                             ' Report is called outside the lock; Progress(Of T)
                                                             ' posts the snapshot to the UI thread that created
                                                             ' it.
                                                             If shouldReport AndAlso progress IsNot Nothing Then
                                                                 progress.Report(New ExportProgress() With {
                                                                     .Completed = completed,
                                                                     .Total = exportItems.Length,
                                                                     .Failed = failedCount
                                                                 })
                                                             End If
                                                         End Sub)
        End Using

        ' Completed also counts failures; the caller subtracts Failed to get the number of
        ' successes.
        resultProgress.Completed = completedCount
        resultProgress.Failed = failedCount
        Return resultProgress
    End Function

    ''' <summary>
    ''' Header columns match BuildCsvRow field by field. The type metrics name the exported type,
    ''' e.g. "Sector Efficiency.typeB(%)", and every name goes through CsvField, so names containing
    ''' commas are quoted.
    ''' </summary>
    Private Shared Function BuildCsvHeader(metricType As String) As String
        Dim columns() As String = {
            "文件名",
            "Gain(dBi)",
            "RF Efficiency(%)",
            "Loss(dB)",
            "Azimuth Beamwidth(°)",
            "Elevation Beamwith(°)",
            "Electrical Downtilt Angle(°)",
            "First Upper Sidelobe Suppression(dB)",
            "Cross-Polar Discrimination at Mechanical boresight(dB)",
            "Front-to-Back Ratio, Total Power, ±30°(dB)",
            "Sector Efficiency." & metricType & "(%)",
            "Spatial Efficiency." & metricType & "(%)",
            "Upper AR Ratio." & metricType & "(%)",
            "Interference AR Ratio." & metricType & "(%)",
            "Lower AR Ratio." & metricType & "(%)"
        }
        Return String.Join(",", columns.Select(Function(value) CsvField(value)))
    End Function

    ''' <summary>
    ''' Builds the 15 fields of a data row. The five type fields stay empty when the file has no
    ''' region metrics for the chosen type.
    ''' </summary>
    Private Shared Function BuildCsvRow(fileName As String, data As DataFile, metricType As String) As String
        Dim region As AngularRegionMetrics = Nothing
        data.AngularRegionMetricsByType.TryGetValue(metricType, region)

        Dim fields(14) As String
        fields(0) = CsvField(fileName)
        fields(1) = CsvNumber(data.CalculatedGain)
        fields(2) = CsvNumber(data.CalculatedRfEfficiency)
        fields(3) = CsvNumber(data.CalculatedLoss)
        fields(4) = CsvNumber(data.CalculatedHbw)
        fields(5) = CsvNumber(data.CalculatedVbw)
        fields(6) = CsvNumber(data.CalculatedEd)
        fields(7) = CsvNumber(data.CalculatedFsu)
        fields(8) = CsvNumber(data.CalculatedCpd0)
        fields(9) = CsvNumber(data.CalculatedFbr)
        fields(10) = CsvNumber(If(region IsNot Nothing, region.SectorEfficiency, Nothing))
        fields(11) = CsvNumber(If(region IsNot Nothing, region.SpatialEfficiency, Nothing))
        fields(12) = CsvNumber(If(region IsNot Nothing, region.UpperRatio, Nothing))
        fields(13) = CsvNumber(If(region IsNot Nothing, region.InterferenceRatio, Nothing))
        fields(14) = CsvNumber(If(region IsNot Nothing, region.LowerRatio, Nothing))
        Return String.Join(",", fields)
    End Function

    ''' <summary>
    ''' Puts the message in the Gain column and leaves the other 13 fields as Nothing, which
    ''' String.Join writes as empty, so the row still has 15 columns.
    ''' </summary>
    Private Shared Function BuildCsvErrorRow(fileName As String, message As String) As String
        Dim fields(14) As String
        fields(0) = CsvField(fileName)
        fields(1) = CsvField("ERROR: " & message)
        Return String.Join(",", fields)
    End Function

    ''' <summary>
    ''' Missing values become empty fields. Others use two decimals and the invariant culture, so
    ''' 3.14159 becomes "3.14" and no culture can introduce a decimal comma.
    ''' </summary>
    Private Shared Function CsvNumber(value As Double?) As String
        If Not value.HasValue Then
            Return String.Empty
        End If

        Return value.Value.ToString("0.00", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Quotes a field only when it contains a comma, quote or line break, doubling inner quotes, so
    ''' a"b becomes "a""b".
    ''' </summary>
    Private Shared Function CsvField(value As String) As String
        If value Is Nothing Then
            Return String.Empty
        End If

        If value.IndexOfAny(New Char() {","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
            Return """" & value.Replace("""", """""") & """"
        End If

        Return value
    End Function

    ''' <summary>
    ''' Pairs "_CO" and "_CR" .txt files: for ant_CO.txt it returns ant_CR.txt in the same folder,
    ''' and the reverse, but only if that path is in the import snapshot. Any other name or
    ''' extension gives Nothing.
    ''' </summary>
    Private Shared Function GetImportedCompanionPath(filePath As String, importedPaths As HashSet(Of String)) As String
        If Not String.Equals(Path.GetExtension(filePath), ".txt", StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If

        Dim nameWithoutExtension = Path.GetFileNameWithoutExtension(filePath)
        Dim companionName As String = Nothing
        If nameWithoutExtension.EndsWith("_CO", StringComparison.OrdinalIgnoreCase) Then
            companionName = nameWithoutExtension.Substring(0, nameWithoutExtension.Length - 3) & "_CR"
        ElseIf nameWithoutExtension.EndsWith("_CR", StringComparison.OrdinalIgnoreCase) Then
            companionName = nameWithoutExtension.Substring(0, nameWithoutExtension.Length - 3) & "_CO"
        End If
        If companionName Is Nothing Then
            Return Nothing
        End If

        Dim companionPath = Path.Combine(Path.GetDirectoryName(filePath), companionName & Path.GetExtension(filePath))
        Return If(importedPaths.Contains(companionPath), companionPath, Nothing)
    End Function

    ''' <summary>
    ''' Pushes a loaded file into the 3D view and every card. Gain falls back to
    ''' OriginalMaximumValue when there is no calculated gain; other metrics show "--" when missing.
    ''' The type metrics go through UpdateAngularRegionMetricValues, which also brings the file to
    ''' the current phi.
    ''' </summary>
    Private Sub ShowDataFile(selectedFile As DataFile)
        pattern3D.SetData(selectedFile)
        lblGainValue.Text = If(selectedFile.CalculatedGain.HasValue,
            FormatMetricValue(selectedFile.CalculatedGain.Value, "0.00", "dBi"),
            FormatMetricValue(selectedFile.OriginalMaximumValue, "0.00", "dBi"))
        UpdateMetricValue("RF Efficiency", selectedFile.CalculatedRfEfficiency, "0.00", "%")
        UpdateMetricValue("Loss", selectedFile.CalculatedLoss, "0.00", "dB")
        UpdateMetricValueByPrefix("Azimuth Beamwidth", selectedFile.CalculatedHbw, "0.00", "°")
        UpdateMetricValueByPrefix("Elevation Beamwith", selectedFile.CalculatedVbw, "0.00", "°")
        UpdateMetricValueByPrefix("Electrical Downtilt Angle", selectedFile.CalculatedEd, "0.00", "°")
        UpdateMetricValueByPrefix("First Upper Sidelobe Suppression", selectedFile.CalculatedFsu, "0.00", "dB")
        UpdateMetricValueByPrefix("Cross-Polar Discrimination", selectedFile.CalculatedCpd0, "0.00", "dB")
        UpdateMetricValueByPrefix("Front-to-Back Ratio", selectedFile.CalculatedFbr, "0.00", "dB")
        UpdateAngularRegionMetricValues(selectedFile)
    End Sub

    Private Function FormatReadComplete(pointCount As Integer, invalidCount As Integer) As String
        If currentLanguage = UiLanguage.English Then
            Return String.Format("●  Loaded: {0:N0} data rows, {1:N0} invalid rows", pointCount, invalidCount)
        End If

        Return String.Format("●  读取完成：{0:N0} 条数据，{1:N0} 条无法解析", pointCount, invalidCount)
    End Function

    ''' <summary>
    ''' Returns Nothing when nothing is selected, when a folder header is selected, or when the
    ''' selected file has not finished loading.
    ''' </summary>
    Private Function CurrentSelectedDataFile() As DataFile
        Dim selectedEntry = TryCast(lstFiles.SelectedItem, SelectedDataFile)
        Return If(selectedEntry IsNot Nothing, selectedEntry.Data, Nothing)
    End Function

    ''' <summary>
    ''' Shows the five region metrics of the selected type, or "--" for all five when there is no
    ''' file or no entry for that type.
    ''' </summary>
    Private Sub UpdateAngularRegionMetricValues(selectedFile As DataFile)
        Dim region As AngularRegionMetrics = Nothing
        If selectedFile IsNot Nothing Then
            ' An export may have brought the file to its own phi since it was shown.
            SyncLock selectedFile
                EnsureAngularRegionMetrics(selectedFile, nominalSectorPhi)
                selectedFile.AngularRegionMetricsByType.TryGetValue(selectedMetricType, region)
            End SyncLock
        End If

        UpdateTypeMetricValue("Sector Efficiency", If(region IsNot Nothing, region.SectorEfficiency, Nothing))
        UpdateTypeMetricValue("Spatial Efficiency", If(region IsNot Nothing, region.SpatialEfficiency, Nothing))
        UpdateTypeMetricValue("Upper AR Ratio", If(region IsNot Nothing, region.UpperRatio, Nothing))
        UpdateTypeMetricValue("Interference AR Ratio", If(region IsNot Nothing, region.InterferenceRatio, Nothing))
        UpdateTypeMetricValue("Lower AR Ratio", If(region IsNot Nothing, region.LowerRatio, Nothing))
    End Sub

    ''' <summary>
    ''' Recalculates only when the stored phi differs by at least 1e-6: stored 120 and requested 90
    ''' recalculates, stored 120 and requested 120 does nothing. A Nothing file is ignored.
    ''' </summary>
    Private Shared Sub EnsureAngularRegionMetrics(data As DataFile, nominalSectorPhi As Double)
        If data IsNot Nothing AndAlso Math.Abs(data.AngularRegionNominalSectorPhi - nominalSectorPhi) >= 0.000001R Then
            data.RecalculateAngularRegionMetrics(nominalSectorPhi)
        End If
    End Sub

    ''' <summary>
    ''' Finds the card by prefix plus the dot because the keys keep their ".typeA" suffix. When no
    ''' key matches, FirstOrDefault returns an empty pair with a Nothing value, which the check
    ''' skips.
    ''' </summary>
    Private Sub UpdateTypeMetricValue(metricPrefix As String, value As Double?)
        Dim existing = metricValueLabels.FirstOrDefault(Function(item) item.Key.StartsWith(metricPrefix & ".", StringComparison.OrdinalIgnoreCase))
        If existing.Value IsNot Nothing Then
            existing.Value.Text = If(value.HasValue, FormatMetricValue(value.Value, "0.00", "%"), "--")
        End If
    End Sub

    Private Sub UpdateMetricValue(metricName As String, value As Double?, format As String, Optional unitText As String = Nothing)
        Dim label As Label = Nothing
        If metricValueLabels.TryGetValue(metricName, label) Then
            label.Text = If(value.HasValue, FormatMetricValue(value.Value, format, unitText), "--")
        End If
    End Sub

    ''' <summary>
    ''' Matches the first key starting with the prefix, so short prefixes such as "Cross-Polar
    ''' Discrimination" reach the full metric names.
    ''' </summary>
    Private Sub UpdateMetricValueByPrefix(metricPrefix As String, value As Double?, format As String, Optional unitText As String = Nothing)
        Dim existing = metricValueLabels.FirstOrDefault(Function(item) item.Key.StartsWith(metricPrefix, StringComparison.OrdinalIgnoreCase))
        If existing.Value IsNot Nothing Then
            existing.Value.Text = If(value.HasValue, FormatMetricValue(value.Value, format, unitText), "--")
        End If
    End Sub

    ''' <summary>
    ''' Formats with the current culture, unlike the CSV: 2.5 with "0.00" and "dB" gives "2.50 dB"
    ''' where the decimal separator is a period.
    ''' </summary>
    Private Shared Function FormatMetricValue(value As Double, format As String, unitText As String) As String
        Dim formatted = value.ToString(format)
        Return If(String.IsNullOrEmpty(unitText), formatted, formatted & " " & unitText)
    End Function

    ''' <summary>
    ''' Sets every card back to "--"; units are left out because the values are Nothing.
    ''' </summary>
    Private Sub ResetCalculatedMetrics()
        lblGainValue.Text = "--"
        UpdateMetricValue("RF Efficiency", Nothing, "0.00", "%")
        UpdateMetricValue("Loss", Nothing, "0.00", "dB")
        UpdateMetricValueByPrefix("Azimuth Beamwidth", Nothing, "0.00")
        UpdateMetricValueByPrefix("Elevation Beamwith", Nothing, "0.00")
        UpdateMetricValueByPrefix("Electrical Downtilt Angle", Nothing, "0.00")
        UpdateMetricValueByPrefix("First Upper Sidelobe Suppression", Nothing, "0.00")
        UpdateMetricValueByPrefix("Cross-Polar Discrimination", Nothing, "0.00")
        UpdateMetricValueByPrefix("Front-to-Back Ratio", Nothing, "0.00")
        UpdateAngularRegionMetricValues(Nothing)
    End Sub

    ''' <summary>
    ''' UI-thread counterpart of GetImportedCompanionPath; it checks the live importedFiles
    ''' dictionary instead of a snapshot.
    ''' </summary>
    Private Function GetLegacyCompanionPath(filePath As String) As String
        If Not String.Equals(IO.Path.GetExtension(filePath), ".txt", StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If

        Dim nameWithoutExtension = IO.Path.GetFileNameWithoutExtension(filePath)
        Dim companionName As String = Nothing
        If nameWithoutExtension.EndsWith("_CO", StringComparison.OrdinalIgnoreCase) Then
            companionName = nameWithoutExtension.Substring(0, nameWithoutExtension.Length - 3) & "_CR"
        ElseIf nameWithoutExtension.EndsWith("_CR", StringComparison.OrdinalIgnoreCase) Then
            companionName = nameWithoutExtension.Substring(0, nameWithoutExtension.Length - 3) & "_CO"
        End If

        If companionName Is Nothing Then
            Return Nothing
        End If

        Dim companionPath = IO.Path.Combine(IO.Path.GetDirectoryName(filePath), companionName & IO.Path.GetExtension(filePath))
        Return If(importedFiles.ContainsKey(companionPath), companionPath, Nothing)
    End Function

    ''' <summary>
    ''' Disables importing and shows the wait cursor while a load runs; a Nothing status leaves the
    ''' current text.
    ''' </summary>
    Private Sub SetLoadingState(isLoading As Boolean, statusText As String)
        btnSelectFolder.Enabled = Not isLoading
        UseWaitCursor = isLoading

        If statusText IsNot Nothing Then
            lblStatus.Text = statusText
        End If
    End Sub

    ''' <summary>
    ''' Returns the folder's path when all files share one folder, otherwise a summary with the file
    ''' and folder counts. Folders are compared case-insensitively.
    ''' </summary>
    Private Shared Function GetSelectedFolderDisplay(filePaths() As String) As String
        Dim folderDescription As String
        Dim folders = filePaths.Select(Function(filePath) Path.GetDirectoryName(filePath)).Distinct(StringComparer.OrdinalIgnoreCase).ToArray()

        If folders.Length = 1 Then
            folderDescription = folders(0)
        Else
            folderDescription = $"已选择 {filePaths.Length} 个文件，来自 {folders.Length} 个文件夹"
        End If

        Return folderDescription
    End Function

    ''' <summary>
    ''' Decodes Base64 into UTF-8 text; input that is not valid Base64 throws FormatException.
    ''' </summary>
    Private Shared Function DecodeUiText(base64Text As String) As String
        Return Encoding.UTF8.GetString(Convert.FromBase64String(base64Text))
    End Function

    ''' <summary>
    ''' List entry marking the start of a folder group. It is drawn differently and cannot stay
    ''' selected.
    ''' </summary>
    Private Class FolderListHeader
        Public ReadOnly Property FolderPath() As String

        Public Sub New(folderPath As String)
            Me.FolderPath = folderPath
        End Sub

        Public Overrides Function ToString() As String
            Return FolderPath
        End Function
    End Class

    ''' <summary>
    ''' List entry for one imported file. Data is Nothing until the file is first shown, then caches
    ''' the loaded file for later selections and exports; ImportOrder sorts the list.
    ''' </summary>
    Private Class SelectedDataFile
        Public ReadOnly Property FilePath() As String
        Public ReadOnly Property ImportOrder() As Integer
        Public Property Data() As DataFile

        Public ReadOnly Property FileName() As String
            Get
                Return IO.Path.GetFileName(FilePath)
            End Get
        End Property

        Public Sub New(filePath As String, importOrder As Integer)
            Me.FilePath = filePath
            Me.ImportOrder = importOrder
        End Sub

        Public Overrides Function ToString() As String
            Return FileName
        End Function
    End Class

    ''' <summary>
    ''' Progress snapshot passed from the export worker; Completed includes failed files.
    ''' </summary>
    Private Class ExportProgress
        Public Property Completed() As Integer
        Public Property Total() As Integer
        Public Property Failed() As Integer
    End Class

    ''' <summary>
    ''' Exports every imported file to a CSV chosen by the user. The items, paths, metric type and
    ''' phi are copied on the UI thread before Task.Run, so changes made during the export do not
    ''' reach it. The flag and the disabled button block a second export until Finally resets them.
    ''' </summary>
    Private Async Sub btnExportMetrics_Click(sender As Object, e As EventArgs)
        If exportInProgress Then
            Return
        End If

        If importedFiles.Count = 0 Then
            MessageBox.Show(
                Me,
                UiText.GetText(currentLanguage, "ExportNoFilesMessage"),
                UiText.GetText(currentLanguage, "ExportMetricsTitle"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
            Return
        End If

        Using saveDialog As New SaveFileDialog()
            saveDialog.Title = UiText.GetText(currentLanguage, "ExportSaveTitle")
            saveDialog.Filter = UiText.GetText(currentLanguage, "ExportCsvFilter")
            saveDialog.DefaultExt = "csv"
            saveDialog.AddExtension = True
            ' Suggests a file name stamped with the current local time, to the second.
            saveDialog.FileName = "3D_Radiation_Metrics_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".csv"
            If saveDialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            Dim exportItems = importedFiles.Values.ToArray()
            Dim importedPaths = New HashSet(Of String)(importedFiles.Keys, StringComparer.OrdinalIgnoreCase)
            Dim metricType = selectedMetricType
            Dim currentNominalSectorPhi = nominalSectorPhi
            Dim exportStopwatch = Stopwatch.StartNew()
            ' Created on the UI thread so its callback updates lblStatus there.
            Dim progress As New Progress(Of ExportProgress)(AddressOf ReportExportProgress)
            exportInProgress = True
            lblStatus.Text = UiText.GetText(currentLanguage, "ExportPreparing")
            If btnExportMetrics IsNot Nothing Then
                btnExportMetrics.Enabled = False
            End If

            Try
                Dim exportResult = Await Task.Run(Function()
                                                      Return ExportMetricsCsv(
                                                          saveDialog.FileName,
                                                          exportItems,
                                                          importedPaths,
                                                          metricType,
                                                          currentNominalSectorPhi,
                                                          progress)
                                                  End Function)
                exportStopwatch.Stop()
                lblStatus.Text = FormatExportComplete(exportResult.Completed, exportResult.Failed)
                ' Average seconds per processed file, failed ones included; zero processed files
                ' gives 0 instead of a division by zero.
                Dim averageSeconds = If(exportResult.Completed > 0, exportStopwatch.Elapsed.TotalSeconds / exportResult.Completed, 0.0R)
                Using resultDialog As New ExportResultDialog(
                    saveDialog.FileName,
                    exportResult.Completed - exportResult.Failed,
                    exportResult.Failed,
                    exportStopwatch.Elapsed,
                    averageSeconds,
                    currentLanguage)
                    resultDialog.ShowDialog(Me)
                End Using
            Catch ex As Exception
                exportStopwatch.Stop()
                lblStatus.Text = UiText.GetText(currentLanguage, "ExportFailedStatus")
                MessageBox.Show(
                    Me,
                    UiText.GetText(currentLanguage, "ExportErrorPrefix") & Environment.NewLine & ex.Message,
                    UiText.GetText(currentLanguage, "ExportFailedTitle"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error)
            Finally
                exportInProgress = False
                If btnExportMetrics IsNot Nothing Then
                    btnExportMetrics.Enabled = True
                End If
            End Try
        End Using
    End Sub

    Private Sub ReportExportProgress(value As ExportProgress)
        lblStatus.Text = FormatExportProgress(value)
    End Sub

    ''' <summary>
    ''' Loads and shows the selected file. Events during a rebuild or while a folder header is
    ''' cleared are ignored, and a selected folder header is deselected rather than shown, leaving
    ''' the view as it was. Each selection takes a new version token; after the await, only the
    ''' newest selection updates the display, shows errors or ends the loading state.
    ''' </summary>
    Private Async Sub lstFiles_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstFiles.SelectedIndexChanged
        ' Keeps the custom scroll bar in step when a selection scrolls the list.
        UpdateFileScrollBar()

        If rebuildingFileList OrElse suppressFolderHeaderSelection Then
            Return
        End If

        If TypeOf lstFiles.SelectedItem Is FolderListHeader Then
            suppressFolderHeaderSelection = True
            lstFiles.ClearSelected()
            suppressFolderHeaderSelection = False
            Return
        End If

        Dim selectedEntry = TryCast(lstFiles.SelectedItem, SelectedDataFile)
        selectionVersion += 1
        Dim selectionToken = selectionVersion

        ' Clearing the selection clears the 3D view and the cards.
        If selectedEntry Is Nothing Then
            pattern3D.SetData(Nothing)
            ResetCalculatedMetrics()
            Return
        End If

        SetLoadingState(True, $"{UiText.GetText(currentLanguage, "LoadingPrefix")}{selectedEntry.FileName}")

        Try
            ' The first selection loads on a worker, using the companion path and phi taken now.
            ' Later selections reuse the cached Data and recalculate only if phi has changed.
            If selectedEntry.Data Is Nothing Then
                Dim legacyCompanionPath = GetLegacyCompanionPath(selectedEntry.FilePath)
                Dim selectedSectorPhi = nominalSectorPhi
                ' The result is stored even if the selection has since moved, so the load is not
                ' repeated next time.
                selectedEntry.Data = Await Task.Run(Function()
                                                        Return DataFile.Load(selectedEntry.FilePath, legacyCompanionPath, True, selectedSectorPhi)
                                                    End Function)
            Else
                EnsureAngularRegionMetrics(selectedEntry.Data, nominalSectorPhi)
            End If

            ' A newer selection or an import ran in the meantime, so this result is not shown.
            If selectionToken <> selectionVersion Then
                Return
            End If

            ' ShowDataFile reapplies the current phi, covering a change made while the load was
            ' running.
            ShowDataFile(selectedEntry.Data)
            lblStatus.Text = FormatReadComplete(selectedEntry.Data.Points.Count, selectedEntry.Data.InvalidLineCount)
        Catch ex As Exception
            If selectionToken = selectionVersion Then
                lblStatus.Text = UiText.GetText(currentLanguage, "ReadFailedStatus")
                MessageBox.Show(
                    Me,
                    UiText.GetText(currentLanguage, "ReadErrorPrefix") & Environment.NewLine & ex.Message,
                    UiText.GetText(currentLanguage, "ReadFailedTitle"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error)
            End If
        Finally
            If selectionToken = selectionVersion Then
                SetLoadingState(False, Nothing)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Repopulates the list as folder headers, each followed by its files. Folders, compared
    ''' case-insensitively, are ordered by their earliest import and files by import order:
    ''' importing a\1, b\2, a\3 gives a: 1, 3 then b: 2. The flag and Finally suppress selection
    ''' events only during the rebuild.
    ''' </summary>
    Private Sub RebuildGroupedFileList()
        rebuildingFileList = True

        Try
            lstFiles.BeginUpdate()
            lstFiles.Items.Clear()

            For Each folderGroup In importedFiles.Values.
                    GroupBy(Function(file) IO.Path.GetDirectoryName(file.FilePath), StringComparer.OrdinalIgnoreCase).
                    OrderBy(Function(group) group.Min(Function(file) file.ImportOrder))
                lstFiles.Items.Add(New FolderListHeader(folderGroup.Key))
                For Each entry In folderGroup.OrderBy(Function(item) item.ImportOrder)
                    lstFiles.Items.Add(entry)
                Next
            Next

        Finally
            lstFiles.EndUpdate()
            rebuildingFileList = False
            UpdateFileScrollBar()
        End Try
    End Sub
End Class
