' Wraps user32 window calls in shared members that take IntPtr handles, Boolean flags and
' System.Drawing rectangles, so callers never build native structures themselves. Rectangles go
' through ConvertRectangleToRECT before InvalidateRectangle and ReDraw pass them on, and native
' RECT results come back through ConvertRECTtoRectangle. Boolean flags pass through CInt, which
' gives -1 for True, and Math.Abs turns that into 1 everywhere except the pointer overload of
' InvalidateRectangle. Native return values are dropped by every wrapper except DesktopWindow,
' GetDialogItem and the PropertyValue getter. Message decodes a packed mouse position from an
' lParam, and PAINTSTRUCT mirrors the structure that BeginPaint fills.
Imports System.Drawing
Imports System.Runtime.InteropServices

' Pakkt alle Win32 API zeugs in kleine objektchen :)))
' davor singen die englaender. daher kein "zu" sondern "to" ;)
Namespace _DockManager.Win32

    ''' <summary>
    ''' Field order and sizes follow the native PAINTSTRUCT, which BeginPaint fills. The field names
    ''' here differ from the native fErase, fRestore and fIncUpdate that ToString prints.
    ''' </summary>
    Public Structure PAINTSTRUCT
        Public hDC As IntPtr
        Public iErase As Integer
        Public rcPaint As RECT
        Public iRestore As Integer
        Public IncUpdate As Integer
        ''' <summary>
        ''' SizeConst 32 gives the fixed inline block of reserved bytes that the native structure
        ''' ends with.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)> _
        Public rgbReserved() As Byte
        ''' <summary>
        ''' Prints every field except the reserved bytes, labelled with the native field names.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("hdc = {0} , fErase = {1}, rcPaint = {2}, fRestore = {3}, fIncUpdate = {4}", _
                                                 hDC, iErase, rcPaint.ToString, iRestore, IncUpdate)
        End Function

    End Structure
    ''' <summary>
    ''' Holds only a shared helper and keeps no instance state.
    ''' </summary>
    Public Class Message
        ''' <summary>
        ''' The low 16 bits give x and the high part gives y, both signed, e.g. &amp;H320064 gives x = 100, y =
        ''' 50, and &amp;H1FFFF gives x = -1, y = 1. ToInt32 throws OverflowException when the pointer value does not fit 32 bits.
        ''' </summary>
        Public Shared Function GetPointFromLParam(ByVal LParam As IntPtr) As Point
            Dim x As Integer
            Dim y As Integer
            ' Shifting left 16 drops the high half, and the arithmetic right shift then copies bit
            ' 15 into the upper bits, so the low word comes out signed. For example, a low word of
            ' &HFF9C becomes -100.
            x = (LParam.ToInt32 << 16) >> 16
            ' Needs no masking, because the arithmetic shift of the whole 32-bit value leaves just
            ' the high half with its sign.
            y = LParam.ToInt32 >> 16
            Return New Point(x, y)
        End Function
    End Class
    ''' <summary>
    ''' Every member is Shared and the class has no fields, so it is used without an instance. The
    ''' public members other than the two converters forward to the private user32 declarations
    ''' below.
    ''' </summary>
    Public Class Window
        ''' <summary>
        ''' The declarations are private, so callers reach them only through the shared wrappers.
        ''' </summary>
        Private Declare Auto Function GetClientRect Lib "user32.dll" _
         (ByVal hWnd As IntPtr, ByRef Rect As RECT) As Integer

        Private Declare Auto Function GetDesktopWindow Lib "user32.dll" () As Integer

        Private Declare Auto Function GetDlgItem Lib "user32.dll" _
         (ByVal hDialog As IntPtr, ByVal ControlID As Integer) As IntPtr

        ''' <summary>
        ''' These bind the ANSI exports explicitly by alias and move a 32-bit Integer, so they read
        ''' and write 32-bit window data only.
        ''' </summary>
        Private Declare Function GetWindowLong Lib "user32.dll" Alias "GetWindowLongA" _
         (ByVal hWnd As IntPtr, ByVal Index As Integer) As Integer

        ''' <summary>
        ''' The same export is declared twice: once by reference for a RECT built from a Rectangle,
        ''' and once through a raw pointer so that IntPtr.Zero can stand for the whole client area.
        ''' </summary>
        Private Declare Auto Function InvalidateRect Lib "user32.dll" _
         (ByVal hWnd As IntPtr, ByRef pRect As RECT, ByVal [Erase] As Integer) As Integer
        Private Declare Auto Function InvalidateRectPointer Lib "user32.dll" Alias "InvalidateRect" _
         (ByVal hWnd As IntPtr, ByVal pRect As IntPtr, ByVal [Erase] As Integer) As Integer


        Private Declare Auto Function MoveWindow Lib "user32.dll" _
         (ByVal hWnd As IntPtr, ByVal x As Int32, ByVal y As Int32, ByVal Width As Int32, ByVal Height As Int32, ByVal bRepaint As Int32) As Int32

        ''' <summary>
        ''' As with InvalidateRect, this declaration takes the rectangle by reference and the next
        ''' one takes a pointer, which lets the first ReDraw pass IntPtr.Zero.
        ''' </summary>
        Private Declare Auto Function RedrawWindow Lib "user32.dll" _
         (ByVal Handle As IntPtr, ByRef UpdateRect As RECT, ByVal RgnUpdate As Integer, ByVal fuRedraw As Integer) As Integer
        ' if u find this function, tell me ;) you hide it from the online help :)
        Private Declare Auto Function RedrawWindow Lib "user32.dll" _
        (ByVal Handle As IntPtr, ByVal UpdateRect As IntPtr, ByVal RgnUpdate As Integer, ByVal fuRedraw As Integer) As Integer



        Private Declare Auto Function SetParentWindow Lib "user32.dll" Alias "SetParent" _
            (ByVal hWndChild As IntPtr, ByVal hWndParent As IntPtr) As Integer

        Private Declare Function SetWindowLong Lib "user32.dll" Alias "SetWindowLongA" _
         (ByVal hWnd As IntPtr, ByVal Index As Integer, ByVal NewValue As Integer) As Integer

        Private Declare Auto Function SetWindowPos Lib "user32.dll" _
         (ByVal hWnd As IntPtr, ByVal hWndInsertAfter As Integer, ByVal x As Integer, _
       ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) _
            As Integer

        Private Declare Auto Function ShowWindow Lib "user32.dll" _
         (ByVal hWnd As IntPtr, ByVal CmdShow As Integer) As Integer

        ''' <summary>
        ''' GetDesktopWindow is declared to return Integer, so the handle is widened into an IntPtr
        ''' here.
        ''' </summary>
        Public Shared ReadOnly Property DesktopWindow() As IntPtr
            Get
                Return New IntPtr(GetDesktopWindow)
            End Get
        End Property

        ''' <summary>
        ''' The WindowProperties value goes straight to the index argument of GetWindowLong or
        ''' SetWindowLong. The setter drops the previous value that SetWindowLong returns.
        ''' </summary>
        Public Shared Property PropertyValue(ByVal Handle As IntPtr, ByVal PropType As WindowProperties) As Integer
            Get
                Return GetWindowLong(Handle, PropType)
            End Get
            Set(ByVal Value As Integer)
                SetWindowLong(Handle, CInt(PropType), Value)
            End Set
        End Property

        ''' <summary>
        ''' A Rectangle stores its size, while a RECT stores its far edges. A Rectangle at 10,20
        ''' sized 30x40 gives Left 10, Top 20, Right 40 and Bottom 60, and ConvertRECTtoRectangle
        ''' turns that back into the same Rectangle.
        ''' </summary>
        Public Shared Function ConvertRectangleToRECT(ByVal Rect As System.Drawing.Rectangle) As RECT
            Dim result As RECT
            result.Left = Rect.Left
            result.Top = Rect.Top
            result.Right = Rect.Left + Rect.Width
            result.Bottom = Rect.Top + Rect.Height
            Return result
        End Function

        ''' <summary>
        ''' Width and height are edge differences, so a RECT with Right less than Left gives a
        ''' negative width and raises no error.
        ''' </summary>
        Public Shared Function ConvertRECTtoRectangle(ByVal Rect As RECT) As System.Drawing.Rectangle
            Return New System.Drawing.Rectangle(Rect.Left, Rect.Top, Rect.Right - Rect.Left, Rect.Bottom - Rect.Top)
        End Function

        ''' <summary>
        ''' The client rectangle from GetClientRect has its origin at 0,0, so only Width and Height
        ''' carry information. The return code is ignored, so if the call does not write the local,
        ''' the result is the default all-zero RECT, which becomes an empty rectangle.
        ''' </summary>
        Public Shared Function GetClientRectangle(ByVal Handle As IntPtr) As System.Drawing.Rectangle
            Dim win32Rect As RECT
            GetClientRect(Handle, win32Rect)
            Return ConvertRECTtoRectangle(win32Rect)
        End Function

        Public Shared Function GetDialogItem(ByVal Dialog As IntPtr, ByVal ControlID As Integer) As IntPtr
            Return GetDlgItem(Dialog, ControlID)
        End Function

        ''' <summary>
        ''' CInt(True) is -1 in Visual Basic, so Abs turns the flag into 1, and False stays 0. Rect
        ''' is ByRef but is only read.
        ''' </summary>
        Public Shared Sub InvalidateRectangle(ByVal Handle As IntPtr, ByRef Rect As System.Drawing.Rectangle, ByVal [Erase] As Boolean)
            Dim Win32Rect As RECT
            Win32Rect = ConvertRectangleToRECT(Rect)
            InvalidateRect(Handle, Win32Rect, System.Math.Abs(CInt([Erase])))
        End Sub

        ''' <summary>
        ''' Here the flag goes through CInt without Abs, so True arrives as -1, which the native
        ''' BOOL still counts as true because it is nonzero.
        ''' </summary>
        Public Shared Sub InvalidateRectangle(ByVal Handle As IntPtr, ByRef Rect As IntPtr, ByVal [Erase] As Boolean)
            InvalidateRectPointer(Handle, Rect, CInt([Erase]))
        End Sub
        ''' <summary>
        ''' Repaint gets the same Abs(CInt(...)) conversion to 0 or 1. For a child window the
        ''' coordinates are relative to the parent's client area, and otherwise they are screen
        ''' coordinates.
        ''' </summary>
        Public Shared Sub Move(ByVal Handle As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal Repaint As Boolean)
            MoveWindow(Handle, x, y, Width, Height, Math.Abs(CInt(Repaint)))
        End Sub

        ''' <summary>
        ''' PositionMode reaches the hWndInsertAfter argument and SizeMode the flags argument, both
        ''' converted from their enums to Integer.
        ''' </summary>
        Public Shared Sub Position(ByVal Handle As IntPtr, ByVal PositionMode As WindowPositionModes, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal SizeMode As WindowSizeModes)
            ' SetWindowPos returns an integer. I am interested only in the return codes of DefWindowProc.
            ' Please read the MSDN-Library for more informations.
            SetWindowPos(Handle, PositionMode, x, y, cx, cy, SizeMode)
        End Sub

        ''' <summary>
        ''' Passing IntPtr.Zero for the rectangle and 0 for the region makes RedrawWindow act on the
        ''' whole client area.
        ''' </summary>
        Public Shared Sub ReDraw(ByVal Handle As IntPtr, ByVal RedrawMode As RedrawWindowMessages)
            RedrawWindow(Handle, IntPtr.Zero, 0, RedrawMode)
        End Sub
        ''' <summary>
        ''' Only the rectangle limits the redraw here, since the region handle is still 0.
        ''' </summary>
        Public Shared Sub ReDraw(ByVal Handle As IntPtr, ByVal DrawRect As System.Drawing.Rectangle, ByVal RedrawMode As RedrawWindowMessages)
            Dim win32Rect As RECT
            win32Rect = ConvertRectangleToRECT(DrawRect)
            RedrawWindow(Handle, win32Rect, 0, RedrawMode)
        End Sub

        ''' <summary>
        ''' The previous parent handle that SetParent returns is dropped.
        ''' </summary>
        Public Shared Sub SetParent(ByVal Handle As IntPtr, ByVal ParentHandle As IntPtr)
            SetParentWindow(Handle, ParentHandle)
        End Sub

        ''' <summary>
        ''' ShowWindow returns whether the window was visible before, and that result is dropped.
        ''' </summary>
        Public Shared Sub Show(ByVal Handle As IntPtr, ByVal ShowMode As WindowShowModes)
            ShowWindow(Handle, ShowMode)
        End Sub

    End Class
End Namespace
