' Builds a borderless confirmation form whose title, message and button captions all come from
' UiText for the chosen language. Confirm closes it with DialogResult.OK, while the header X and
' Cancel both close it with DialogResult.Cancel, so a caller shows it modally and reads that
' result. OnPaint draws a one-pixel frame in place of the missing system border. Mouse presses on
' the header or title go to DragWindow so the form can still be moved.
Imports System.Runtime.InteropServices
Imports System.Text

Public Class ExitConfirmDialog
    Inherits Form

    <DllImport("user32.dll")>
    Private Shared Function ReleaseCapture() As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function SendMessage(handle As IntPtr, message As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Omitting the argument selects UiLanguage.Chinese for every text looked up below.
    ''' </summary>
    Public Sub New(Optional language As UiLanguage = UiLanguage.Chinese)

        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterParent
        ShowInTaskbar = False
        BackColor = Color.FromArgb(5, 11, 20)
        ClientSize = New Size(440, 210)
        Font = New Font("Microsoft YaHei UI", 9.0F)

        ' The header's children are docked in reverse order of adding: the accent, added last,
        ' takes the left 4 pixels first, the close button then takes the right 48, and the title
        ' label fills the rest.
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
            .Text = UiText.GetText(language, "ExitTitle"),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        ' The X uses the header's own back color so it blends into the strip, and it returns
        ' Cancel, the same result as the Cancel button.
        Dim closeButton = CreateButton("X", DialogResult.Cancel, Color.FromArgb(11, 18, 29), 48)
        closeButton.Dock = DockStyle.Right

        header.Controls.Add(titleLabel)
        header.Controls.Add(closeButton)
        header.Controls.Add(accent)

        Dim messageLabel As New Label With {
            .Font = New Font("Microsoft YaHei UI", 10.5F),
            .ForeColor = Color.FromArgb(180, 220, 238),
            .Location = New Point(30, 72),
            .Size = New Size(380, 58),
            .Text = UiText.GetText(language, "ExitMessage"),
            .TextAlign = ContentAlignment.MiddleCenter
        }

        Dim confirmButton = CreateButton(UiText.GetText(language, "Confirm"), DialogResult.OK, Color.FromArgb(0, 151, 207), 120)
        confirmButton.Location = New Point(88, 150)
        Dim cancelDialogButton = CreateButton(UiText.GetText(language, "Cancel"), DialogResult.Cancel, Color.FromArgb(31, 49, 66), 120)
        cancelDialogButton.Location = New Point(232, 150)

        ' Only the header is docked (to the top, 50 pixels high), so the message and buttons use
        ' absolute positions placed below it.
        Controls.AddRange({cancelDialogButton, confirmButton, messageLabel, header})
        ' Enter clicks Confirm and Escape clicks Cancel.
        AcceptButton = confirmButton
        CancelButton = cancelDialogButton

        ' Only the header panel and title label start a move; presses on the X or the accent strip
        ' do not.
        AddHandler header.MouseDown, AddressOf DragWindow
        AddHandler titleLabel.MouseDown, AddressOf DragWindow
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using pen As New Pen(Color.FromArgb(0, 155, 205))
            ' DrawRectangle with a 1-pixel pen covers width + 1 pixels, so subtracting 1 keeps the
            ' frame on screen: for 440 x 210 it runs from (0,0) to (439,209).
            e.Graphics.DrawRectangle(pen, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
        End Using
    End Sub

    ''' <summary>
    ''' Gives each button the same flat look, 36 pixels high with a cyan border. Setting
    ''' DialogResult makes a click close the modal form with that value.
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
        Return Encoding.UTF8.GetString(Convert.FromBase64String(base64Text))
    End Function

    Private Sub DragWindow(sender As Object, e As MouseEventArgs)
        ' Only the left button starts a move.
        If e.Button = MouseButtons.Left Then
            ' Capture is released from the panel or label that got the press before the message is
            ' sent to the form's own handle, so that control does not keep the mouse input.
            ReleaseCapture()
            SendMessage(Handle, &HA1, CType(2, IntPtr), IntPtr.Zero)
        End If
    End Sub
End Class
