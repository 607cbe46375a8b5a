Imports System.Runtime.InteropServices

' Real pointer and key input through the X server's XTEST extension, so the controls see what a
' user's mouse and keyboard would give them.
Public Module XInput
    <DllImport("libX11.so.6")> Private Function XOpenDisplay(sName As IntPtr) As IntPtr
    End Function
    <DllImport("libX11.so.6")> Private Function XFlush(oDisplay As IntPtr) As Integer
    End Function
    <DllImport("libX11.so.6")> Private Function XStringToKeysym(sKey As String) As ULong
    End Function
    <DllImport("libX11.so.6")> Private Function XKeysymToKeycode(oDisplay As IntPtr, iKeysym As ULong) As Byte
    End Function
    <DllImport("libXtst.so.6")> Private Function XTestFakeMotionEvent(oDisplay As IntPtr, iScreen As Integer, x As Integer, y As Integer, iDelay As ULong) As Integer
    End Function
    <DllImport("libXtst.so.6")> Private Function XTestFakeButtonEvent(oDisplay As IntPtr, iButton As UInteger, bPress As Boolean, iDelay As ULong) As Integer
    End Function
    <DllImport("libXtst.so.6")> Private Function XTestFakeKeyEvent(oDisplay As IntPtr, iKeycode As UInteger, bPress As Boolean, iDelay As ULong) As Integer
    End Function

    ' Opened apart from the one of System.Windows.Forms, so input can also be sent from another thread.
    Private ReadOnly oDisplay As IntPtr = XOpenDisplay(IntPtr.Zero)

    Public Sub MoveTo(oCtl As Control, oPoint As Point)
        Dim p = oCtl.PointToScreen(oPoint)
        Send(Sub() XTestFakeMotionEvent(oDisplay, -1, p.X, p.Y, 0))
    End Sub

    Public Sub Click(oCtl As Control, oPoint As Point, Optional iTimes As Integer = 1)
        MoveTo(oCtl, oPoint)
        For i As Integer = 1 To iTimes
            Send(Sub() XTestFakeButtonEvent(oDisplay, 1, True, 0))
            Send(Sub() XTestFakeButtonEvent(oDisplay, 1, False, 0))
        Next
        Pump()
    End Sub

    Public Sub Type(sKeys As String)
        For Each c As Char In sKeys
            Dim iCode = XKeysymToKeycode(oDisplay, XStringToKeysym(c.ToString))
            Send(Sub() XTestFakeKeyEvent(oDisplay, iCode, True, 0))
            Send(Sub() XTestFakeKeyEvent(oDisplay, iCode, False, 0))
        Next
        Pump()
    End Sub

    ''' <summary>
    ''' Presses on oFrom at pFrom, moves to oTo at pTo and releases, from another thread, while this
    ''' one pumps: a drag runs its own message loop until the button is released.
    ''' </summary>
    Public Sub Drag(oFrom As Control, pFrom As Point, oTo As Control, pTo As Point)
        Dim a = oFrom.PointToScreen(pFrom), b = oTo.PointToScreen(pTo)
        Dim oThread As New Threading.Thread(
            Sub()
                XTestFakeMotionEvent(oDisplay, -1, a.X, a.Y, 0) : Wait()
                XTestFakeButtonEvent(oDisplay, 1, True, 0) : Wait()
                For i As Integer = 1 To 10
                    XTestFakeMotionEvent(oDisplay, -1, a.X + i * 3, a.Y + i * 3, 0) : Wait()
                Next
                XTestFakeMotionEvent(oDisplay, -1, b.X, b.Y, 0) : Wait()
                XTestFakeMotionEvent(oDisplay, -1, b.X + 5, b.Y, 0) : Wait()
                XTestFakeButtonEvent(oDisplay, 1, False, 0) : Wait()
            End Sub)
        oThread.Start()
        Do While oThread.IsAlive
            Pump()
        Loop
        Pump()
    End Sub

    Private Sub Wait()
        XFlush(oDisplay)
        Threading.Thread.Sleep(60)
    End Sub

    Private Sub Send(oAction As Action)
        oAction()
        XFlush(oDisplay)
        Pump()
    End Sub
End Module
