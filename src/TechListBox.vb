' A ListBox that keeps Windows' own vertical scroll bar hidden and scrolls itself with the mouse
' wheel. It raises ViewportChanged whenever the visible rows may have moved, so that an external
' control can follow. The bar is removed from the creation style, hidden again once the handle
' exists, and hidden again after each message that can make Windows show it.
Imports System.Runtime.InteropServices

Public Class TechListBox
    Inherits ListBox

    Private Const SbVert As Integer = 1
    Private Const WmVScroll As Integer = &H115
    Private Const WmMouseWheel As Integer = &H20A
    Private Const WmKeyDown As Integer = &H100
    Private Const WmSize As Integer = &H5
    Private Const WmPaint As Integer = &HF
    Private Const WsVScroll As Integer = &H200000

    <DllImport("user32.dll")>
    Private Shared Function ShowScrollBar(handle As IntPtr, bar As Integer, show As Boolean) As Boolean
    End Function

    Public Event ViewportChanged As EventHandler

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim params = MyBase.CreateParams
            ' Clears WsVScroll so the native bar is not part of the window style at creation.
            params.Style = params.Style And Not WsVScroll
            Return params
        End Get
    End Property

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        HideSystemScrollBar()
    End Sub

    Protected Overrides Sub WndProc(ByRef message As Message)
        If message.Msg = WmMouseWheel Then
            ' The wheel delta is the signed high word of WParam. Bytes 2 and 3 of the
            ' little-endian value hold it, so 0x00780000 gives 120 and 0xFF880000 gives -120.
            Dim delta = BitConverter.ToInt16(BitConverter.GetBytes(message.WParam.ToInt64()), 2)
            ' For example, a height of 200 with ItemHeight 20 gives 10 visible rows. With 25
            ' items, maxTopIndex is 15, and each notch moves 3 rows whatever its size, clamped to
            ' 0 through 15.
            Dim visibleRows = Math.Max(1, ClientSize.Height \ Math.Max(1, ItemHeight))
            Dim maxTopIndex = Math.Max(0, Items.Count - visibleRows)
            If Items.Count > 0 Then
                TopIndex = Math.Max(0, Math.Min(maxTopIndex, TopIndex - Math.Sign(delta) * 3))
            End If
            HideSystemScrollBar()
            RaiseEvent ViewportChanged(Me, EventArgs.Empty)
            ' Returning without calling MyBase keeps the native list from also scrolling on the
            ' same message.
            Return
        End If

        MyBase.WndProc(message)

        ' The base handling of these messages can show the native bar again, so it is hidden after
        ' each one. WmPaint does not raise ViewportChanged, because painting moves no rows.
        If message.Msg = WmVScroll OrElse message.Msg = WmKeyDown OrElse message.Msg = WmSize OrElse message.Msg = WmPaint Then
            HideSystemScrollBar()
            If message.Msg <> WmPaint Then
                RaiseEvent ViewportChanged(Me, EventArgs.Empty)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Left empty so that no MouseWheel event is raised to handlers.
    ''' </summary>
    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
    End Sub

    ''' <summary>
    ''' A change of selection can scroll the selected item into view, so the viewport is reported as
    ''' changed.
    ''' </summary>
    Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
        MyBase.OnSelectedIndexChanged(e)
        HideSystemScrollBar()
        RaiseEvent ViewportChanged(Me, EventArgs.Empty)
    End Sub

    Public Sub HideSystemScrollBar()
        ' Does nothing until the window handle exists. OnHandleCreated calls it again once the
        ' handle is there.
        If IsHandleCreated Then
            ShowScrollBar(Handle, SbVert, False)
        End If
    End Sub
End Class
