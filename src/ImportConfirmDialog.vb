' Builds a borderless three-way prompt: keep, clear or cancel, returned as DialogResult.Yes, No
' and Cancel. The caller gives the title and message text. The three button captions are optional
' and fall back to built-in defaults stored as base64 UTF-8 and decoded by DecodeText. The form
' has a docked header with a close button, a painted one-pixel frame, and header presses that drag
' the window.
Imports System.Runtime.InteropServices
Imports System.Text

Public Class ImportConfirmDialog
    Inherits Form

    <DllImport("user32.dll")>
    Private Shared Function ReleaseCapture() As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function SendMessage(handle As IntPtr, message As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' A caption left as Nothing gets its default. An empty string is not Nothing and is used as
    ''' given, which produces a blank button.
    ''' </summary>
    Public Sub New(
        messageText As String,
        titleText As String,
        Optional keepText As String = Nothing,
        Optional clearText As String = Nothing,
        Optional cancelText As String = Nothing)

        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterParent
        ShowInTaskbar = False
        BackColor = Color.FromArgb(5, 11, 20)
        ForeColor = Color.FromArgb(210, 235, 246)
        ClientSize = New Size(520, 238)
        Font = New Font("Microsoft YaHei UI", 9.0F)

        Dim header As New Panel With {
            .BackColor = Color.FromArgb(11, 18, 29),
            .Dock = DockStyle.Top,
            .Height = 50
        }
        Dim accent As New Panel With {
            .BackColor = Color.FromArgb(0, 210, 255),
            .Dock = DockStyle.Left,
            .Width = 4
        }
        Dim titleLabel As New Label With {
            .Dock = DockStyle.Fill,
            .Font = New Font("Microsoft YaHei UI", 11.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(220, 243, 255),
            .Padding = New Padding(18, 0, 0, 0),
            .Text = titleText,
            .TextAlign = ContentAlignment.MiddleLeft
        }
        ' The header X returns Cancel, so to the caller, closing the form and pressing Cancel look
        ' the same.
        Dim closeButton = CreateButton("X", DialogResult.Cancel, Color.FromArgb(11, 18, 29), 48)
        closeButton.Dock = DockStyle.Right

        ' Docking runs in reverse order of adding: the accent claims the left edge first, then the
        ' X claims the right, and the title fills the space between.
        header.Controls.Add(titleLabel)
        header.Controls.Add(closeButton)
        header.Controls.Add(accent)

        Dim messageLabel As New Label With {
            .Font = New Font("Microsoft YaHei UI", 10.0F),
            .ForeColor = Color.FromArgb(170, 210, 230),
            .Location = New Point(32, 77),
            .Size = New Size(456, 72),
            .Text = messageText,
            .TextAlign = ContentAlignment.MiddleLeft
        }

        ' If(a, b) replaces only Nothing, so only missing captions are decoded here.
        keepText = If(keepText, DecodeText("5pivKOS/neeVmSk="))
        clearText = If(clearText, DecodeText("5ZCmKOa4heepuik="))
        cancelText = If(cancelText, DecodeText("5Y+W5raI"))

        ' The buttons sit at x = 78 to 188, 200 to 324 and 342 to 452 on the 520-pixel form, with
        ' gaps of 12 and 18. Keep maps to Yes and clear maps to No.
        Dim keepButton = CreateButton(keepText, DialogResult.Yes, Color.FromArgb(0, 151, 207), 110)
        keepButton.Location = New Point(78, 174)
        Dim clearButton = CreateButton(clearText, DialogResult.No, Color.FromArgb(0, 117, 155), 124)
        clearButton.Location = New Point(200, 174)
        Dim cancelDialogButton = CreateButton(cancelText, DialogResult.Cancel, Color.FromArgb(31, 49, 66), 110)
        cancelDialogButton.Location = New Point(342, 174)

        ' The header is added last and is the only docked control. Everything else is placed by
        ' absolute Location under its 50 pixels.
        Controls.AddRange({cancelDialogButton, clearButton, keepButton, messageLabel, header})
        ' Enter chooses keep (Yes) and Escape chooses cancel.
        AcceptButton = keepButton
        CancelButton = cancelDialogButton

        AddHandler header.MouseDown, AddressOf DragWindow
        AddHandler titleLabel.MouseDown, AddressOf DragWindow
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using pen As New Pen(Color.FromArgb(0, 155, 205))
            ' The frame is one pixel short on each side because DrawRectangle covers width + 1
            ' pixels, so for 520 x 238 it ends at (519,237).
            e.Graphics.DrawRectangle(pen, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
        End Using
    End Sub

    ''' <summary>
    ''' Produces the same flat button every time: height 36, white bold text, cyan border, brighter
    ''' background on hover.
    ''' </summary>
    Private Shared Function CreateButton(text As String, result As DialogResult, backColor As Color, width As Integer) As Button
        Dim createdButton As New Button With {
            .BackColor = backColor,
            .Cursor = Cursors.Hand,
            .DialogResult = result,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Microsoft YaHei UI", 9.0F, FontStyle.Bold),
            .ForeColor = Color.White,
            .Size = New Size(width, 36),
            .Text = text,
            .UseVisualStyleBackColor = False
        }
        createdButton.FlatAppearance.BorderColor = Color.FromArgb(0, 210, 255)
        createdButton.FlatAppearance.BorderSize = 1
        createdButton.FlatAppearance.MouseOverBackColor = Color.FromArgb(0, 190, 225)
        Return createdButton
    End Function

    Private Shared Function DecodeText(base64Text As String) As String
        ' Turns base64 into bytes and reads them as UTF-8. Input that is not valid base64 throws
        ' FormatException.
        Return Encoding.UTF8.GetString(Convert.FromBase64String(base64Text))
    End Function

    Private Sub DragWindow(sender As Object, e As MouseEventArgs)
        ' Only a left press releases capture and hands the press to the form's handle. Other
        ' buttons do nothing.
        If e.Button = MouseButtons.Left Then
            ReleaseCapture()
            SendMessage(Handle, &HA1, CType(2, IntPtr), IntPtr.Zero)
        End If
    End Sub
End Class
