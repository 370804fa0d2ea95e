' Shows a borderless summary window after a metric export, listing succeeded and failed file
' counts, total and average time, and the output path, with buttons to open the exported file or
' dismiss. The constructor builds every control in code. It takes captions from UiText.GetText and
' the summary text from FormatSummary, which picks the English or Chinese elapsed-time formatter.
' Because the form has no system frame, OnPaint draws its own one-pixel border, and DragWindow,
' hooked to the header and its title, lets the user move the window. The header close button and
' the confirm button both carry DialogResult.OK, so either one ends the dialog the same way.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Public Class ExportResultDialog

    ''' <summary>
    ''' Both user32 imports are used only by DragWindow to move the frameless window.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="ReleaseCapture")>
    Private Shared Function ReleaseCapture() As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Private Shared Function SendMessage(handle As IntPtr, message As Integer,
                                        wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' averageSeconds is shown exactly as passed and is not derived from elapsed or the counts. The
    ''' summary switches to English only when language is English; every other value gets the
    ''' Chinese text.
    ''' </summary>
    Public Sub New(outputPath As String, succeeded As Integer, failed As Integer,
                   elapsed As TimeSpan, averageSeconds As Double,
                   Optional language As UiLanguage = UiLanguage.Chinese)
        ' CenterParent takes effect when the dialog is shown with an owner, for example through
        ' ShowDialog(owner).
        FormBorderStyle = FormBorderStyle.None : StartPosition = FormStartPosition.CenterParent
        ShowInTaskbar = False : BackColor = Color.FromArgb(5, 11, 20)
        ForeColor = Color.FromArgb(210, 235, 246) : ClientSize = New Size(560, 310)
        Font = New Font("Microsoft YaHei UI", 9.0F)

        Dim header = New Panel With {.BackColor = Color.FromArgb(11, 18, 29), .Dock = DockStyle.Top, .Height = 50}
        Dim accent = New Panel With {.BackColor = Color.FromArgb(0, 210, 255), .Dock = DockStyle.Left, .Width = 4}
        Dim title = New Label With {.Dock = DockStyle.Fill, .Font = New Font("Microsoft YaHei UI", 11.0F, FontStyle.Bold),
                                    .ForeColor = Color.FromArgb(220, 243, 255), .Padding = New Padding(18, 0, 0, 0),
                                    .Text = UiText.GetText(language, "ExportResultTitle"), .TextAlign = ContentAlignment.MiddleLeft}
        ' The header "X" returns OK rather than Cancel, so callers cannot tell it apart from the
        ' confirm button.
        Dim closeButton = CreateButton("X", DialogResult.OK, Color.FromArgb(11, 18, 29), 48)
        closeButton.Dock = DockStyle.Right
        ' Docking is laid out in reverse order of addition. The title is added first, so it is
        ' docked last and fills only the space left between the accent strip and the close button.
        header.Controls.Add(title) : header.Controls.Add(closeButton) : header.Controls.Add(accent)

        Dim summaryLabel = New Label With {.Font = New Font("Microsoft YaHei UI", 10.0F),
                                           .ForeColor = Color.FromArgb(175, 218, 237), .Location = New Point(30, 72),
                                           .Size = New Size(500, 145),
                                           .Text = FormatSummary(language, succeeded, failed, elapsed, averageSeconds),
                                           .TextAlign = ContentAlignment.MiddleLeft}
        ' AutoEllipsis only shortens what is drawn. Text keeps the full path, which the open
        ' button also uses.
        Dim pathLabel = New Label With {
                .AutoEllipsis = True, .Font = New Font("Consolas", 8.5F),
                .ForeColor = Color.FromArgb(100, 178, 207), .Location = New Point(30, 218),
                .Size = New Size(500, 28), .Text = outputPath, .TextAlign = ContentAlignment.MiddleLeft
        }
        ' DialogResult.None keeps the dialog open after the user clicks the open button.
        Dim openButton = CreateButton(UiText.GetText(language, "OpenExportFile"), DialogResult.None, Color.FromArgb(0, 151, 207), 150)
        openButton.Location = New Point(125, 258)
        ' The path goes straight to Process.Start. Any exception, such as a missing file or no
        ' program able to open it, is caught and shown as a localized error box owned by this
        ' dialog, and the dialog stays open.
        AddHandler openButton.Click, Sub()
                                         Try
                                             Process.Start(outputPath)
                                         Catch ex As Exception
                                             MessageBox.Show(Me, UiText.GetText(language, "OpenExportFailedPrefix") & Environment.NewLine & ex.Message,
                                                             UiText.GetText(language, "OpenFailedTitle"), MessageBoxButtons.OK,
                                                             MessageBoxIcon.Error)
                                         End Try
                                     End Sub
        Dim okButton = CreateButton(UiText.GetText(language, "Confirm"), DialogResult.OK, Color.FromArgb(31, 49, 66), 120)
        okButton.Location = New Point(305, 258)
        ' Using okButton as both AcceptButton and CancelButton makes Enter and Esc close the
        ' dialog with OK.
        Controls.AddRange(New Control() {okButton, openButton, pathLabel, summaryLabel, header}) : AcceptButton = okButton : CancelButton = okButton
        ' The title label covers most of the header, so it needs the same handler. Without it,
        ' drags would only start on the header's uncovered edges.
        AddHandler header.MouseDown, AddressOf DragWindow : AddHandler title.MouseDown, AddressOf DragWindow
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' The rectangle is drawn one pixel smaller than the client size so its right and bottom
        ' edges stay visible. At 560x310 it spans x 0–559 and y 0–309.
        Using borderPen = New Pen(Color.FromArgb(0, 155, 205))
            e.Graphics.DrawRectangle(borderPen, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
        End Using
    End Sub

    ''' <summary>
    ''' Chooses the format by magnitude. For example, 75.5 s has TotalMinutes 1.26 and gives
    ''' "01:15.500", while 42.25 s gives "42.250 秒". The backslashes escape the separators in custom
    ''' TimeSpan formats.
    ''' </summary>
    Private Shared Function FormatElapsed(elapsed As TimeSpan) As String
        If elapsed.TotalHours >= 1.0 Then
            Return elapsed.ToString("hh\:mm\:ss\.fff")
        ElseIf elapsed.TotalMinutes >= 1.0 Then
            Return elapsed.ToString("mm\:ss\.fff")
        End If
        Return elapsed.TotalSeconds.ToString("0.000") & " 秒"
    End Function

    Private Shared Function FormatSummary(language As UiLanguage, succeeded As Integer, failed As Integer,
                                          elapsed As TimeSpan, averageSeconds As Double) As String
        ' Summary text for the dialog
        If language = UiLanguage.English Then
            ' Placeholder {4} is the newline, which splits the text into four lines. N0 groups
            ' thousands under the current culture, so 1234 becomes "1,234", and the average is
            ' rounded to three decimals.
            Return String.Format("Succeeded: {0:N0} files{4}Failed: {1:N0} files{4}Total time: {2}{4}Average per file: {3:0.000} seconds",
                                 succeeded, failed, FormatElapsedEnglish(elapsed), averageSeconds, Environment.NewLine)
        End If
        Return String.Format("成功导出：{0:N0} 个文件{4}失败：{1:N0} 个文件{4}总用时：{2}{4}平均每个文件：{3:0.000} 秒",
                             succeeded, failed, FormatElapsed(elapsed), averageSeconds, Environment.NewLine)
    End Function

    ''' <summary>
    ''' Uses the same thresholds and formats as FormatElapsed and differs only in the English
    ''' suffix.
    ''' </summary>
    Private Shared Function FormatElapsedEnglish(elapsed As TimeSpan) As String
        ' English elapsed time string
        If elapsed.TotalHours >= 1.0 Then
            Return elapsed.ToString("hh\:mm\:ss\.fff")
        ElseIf elapsed.TotalMinutes >= 1.0 Then
            Return elapsed.ToString("mm\:ss\.fff")
        End If
        Return elapsed.TotalSeconds.ToString("0.000") & " seconds"
    End Function

    ''' <summary>
    ''' FlatStyle.Flat together with UseVisualStyleBackColor = False is what lets the custom
    ''' BackColor and the cyan border and hover colors show. The height is fixed at 36, and the
    ''' caller sets the width.
    ''' </summary>
    Private Shared Function CreateButton(text As String, result As DialogResult, backColor As Color, width As Integer) As Button
        ' Dialog button style
        Dim button = New Button With {
            .BackColor = backColor, .Cursor = Cursors.Hand, .DialogResult = result, .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Microsoft YaHei UI", 9.0F, FontStyle.Bold), .ForeColor = Color.White,
            .Size = New Size(width, 36), .Text = text, .UseVisualStyleBackColor = False}
        With button.FlatAppearance
            .BorderColor = Color.FromArgb(0, 210, 255) : .BorderSize = 1
            .MouseOverBackColor = Color.FromArgb(0, 190, 225)
        End With
        Return button
    End Function

    Private Sub DragWindow(sender As Object, e As MouseEventArgs)
        ' Only left-button presses start a move. Other buttons leave the window where it is.
        If e.Button <> MouseButtons.Left Then Return
        ' Releases the mouse capture the pressed control took, then sends a message to the form's
        ' own handle so the system carries out the move while the button stays down.
        ReleaseCapture() : SendMessage(Me.Handle, &HA1, CType(2, IntPtr), IntPtr.Zero)
    End Sub
End Class
