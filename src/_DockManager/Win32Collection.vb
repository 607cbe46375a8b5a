' Gathers numeric Win32 constants (window styles, messages, system commands, and GDI edge and
' raster codes), Declare bindings into user32, gdi32 and kernel32, and a few helpers in one class.
' Most declarations take handles and integers as Long, which is 64-bit in Visual Basic. RECT and
' POINTAPI are passed ByRef so the native call fills them in place. PtrFromObject and
' ObjectFromPtr carry an object across as a plain number through a weak GCHandle, HiWord and
' LoWord split a packed value, and CreateWindow builds a child window from the WsStyle bits.
Imports System.Runtime.InteropServices

Namespace _DockManager
''' <summary>
''' Win32 handle class for windows to give them some kind of object :)
''' </summary>
Public Class Win32Collection
    Public Persist As Boolean


    ''' <summary>
    ''' Same field order as the native POINT, so ScreenToClient, ClientToScreen and GetCursorPos can
    ''' write straight into it.
    ''' </summary>
    Public Structure POINTAPI
        Dim x As Integer
        Dim Y As Integer
    End Structure

    ''' <summary>
    ''' Edges are in the native order left, top, right, bottom. Right and bottom are exclusive, so
    ''' the width is Right - Left.
    ''' </summary>
    Public Structure RECT
        Dim Left As Integer
        Dim Top As Integer
        Dim Right As Integer
        Dim Bottom As Integer
    End Structure

    ''' <summary>
    ''' Lets CreateWindowEx type both of its style arguments as this enum. WS_EX_CLIENTEDGE is an
    ''' extended style, and CreateWindow passes it only as the first argument.
    ''' </summary>
    Enum WsStyle
        WS_CHILD = &H40000000
        WS_VISIBLE = &H10000000
        WS_EX_CLIENTEDGE = &H200 'EX STYLE
    End Enum

#Region "Win32 Constants"

    Public Const SM_CXSIZE = 30
    Public Const SM_CXFRAME = 32
    Public Const SM_CYFRAME = 33
    Public Const SM_CYSIZE = 31
    Public Const SM_CYCAPTION = 4
    Public Const SM_CXBORDER = 5
    Public Const SM_CYBORDER = 6
    Public Const SM_CYMENU = 15
    Public Const SM_CYSMCAPTION = 51
    ''' <summary>
    ''' BDR_RAISED is RAISEDINNER Or RAISEDOUTER (4 Or 1 = 5), and BDR_SUNKEN is 8 Or 2 = &amp;HA.
    ''' EDGE_RAISED and EDGE_SUNKEN repeat these values for DrawEdge.
    ''' </summary>
    Public Const BDR_RAISED = &H5
    Public Const BDR_RAISEDINNER = &H4
    Public Const BDR_RAISEDOUTER = &H1
    Public Const BDR_SUNKEN = &HA
    Public Const BDR_SUNKENINNER = &H8
    Public Const BDR_SUNKENOUTER = &H2
    Public Const BF_FLAT = &H4000
    Public Const BF_MONO = &H8000
    Public Const BF_SOFT = &H1000
    Public Const EDGE_BUMP = &H9
    Public Const EDGE_ETCHED = &H6
    Public Const EDGE_RAISED = &H5
    Public Const EDGE_SUNKEN = &HA
    Public Const BF_BOTTOM = &H8
    Public Const BF_LEFT = &H1
    Public Const BF_RIGHT = &H4
    Public Const BF_TOP = &H2
    ''' <summary>
    ''' 1 Or 2 Or 4 Or 8 gives &amp;HF, which tells DrawEdge to draw all four sides.
    ''' </summary>
    Public Const BF_RECT = (BF_LEFT Or BF_TOP Or BF_RIGHT Or BF_BOTTOM)

    ''' <summary>
    ''' SWP_NOOWNERZORDER and SWP_NOREPOSITION share &amp;H200, so either name sets the same bit.
    ''' </summary>
    Public Const SWP_NOOWNERZORDER = &H200
    Public Const SWP_FRAMECHANGED = &H20
    Public Const SWP_NOREPOSITION = &H200
    Public Const SWP_NOZORDER = &H4
    Public Const SWP_NOACTIVATE = &H10
    Public Const SWP_SHOWWINDOW = &H40
    Public Const SWP_NOSIZE = &H1
    Public Const SWP_NOMOVE = &H2
    ''' <summary>
    ''' 3 equals SWP_NOSIZE Or SWP_NOMOVE (1 Or 2), which keeps size and position while only the
    ''' z-order changes.
    ''' </summary>
    Public Const TOPMOST_FLAGS = 3

    ''' <summary>
    ''' These negative indexes select the style, extended style and parent slots for GetWindowLong
    ''' and SetWindowLong.
    ''' </summary>
    Public Const GWL_STYLE = (-16)
    Public Const GWL_EXSTYLE = (-20)
    Public Const GWL_HWNDPARENT = (-8)

    Public Const SW_SHOW = 5
    Public Const SW_HIDE = 0
    Public Const SW_SHOWNORMAL = 1
    Public Const WS_ACTIVECAPTION = &H1
    Public Const WS_BORDER = &H800000
    Public Const WS_CAPTION = &HC00000
    Public Const WS_CHILD = &H40000000
    Public Const WS_CHILDWINDOW = (WS_CHILD)
    Public Const WS_CLIPCHILDREN = &H2000000
    Public Const WS_CLIPSIBLINGS = &H4000000
    Public Const WS_DISABLED = &H8000000
    Public Const WS_DLGFRAME = &H400000
    Public Const WS_GROUP = &H20000
    Public Const WS_TABSTOP = &H10000
    Public Const WS_GT = &H30000
    Public Const WS_HSCROLL = &H100000
    Public Const WS_MAXIMIZE = &H1000000
    Public Const WS_MINIMIZE = &H20000000
    Public Const WS_ICONIC = WS_MINIMIZE
    Public Const WS_MAXIMIZEBOX = &H10000        ' WS_TABSTOP
    Public Const WS_MINIMIZEBOX = &H20000        '  WS_GROUP
    Public Const WS_OVERLAPPED = &H0&
    Public Const WS_SYSMENU = &H80000
    Public Const WS_THICKFRAME = &H40000
    ''' <summary>
    ''' The OR of these parts is &amp;HCF0000. WS_TILEDWINDOW below is built from the same parts, so
    ''' it has the same value.
    ''' </summary>
    Public Const WS_OVERLAPPEDWINDOW = (WS_OVERLAPPED Or WS_CAPTION _
        Or WS_SYSMENU Or WS_THICKFRAME Or WS_MINIMIZEBOX _
        Or WS_MAXIMIZEBOX)
    ''' <summary>
    ''' An unsuffixed &amp;H80000000 is read as the Integer -2147483648, so WS_POPUP and
    ''' WS_POPUPWINDOW are negative numbers that carry the top bit.
    ''' </summary>
    Public Const WS_POPUP = &H80000000
    Public Const WS_POPUPWINDOW = (WS_POPUP Or WS_BORDER Or WS_SYSMENU)
    Public Const WS_SIZEBOX = &H40000
    Public Const WS_TILED = WS_OVERLAPPED
    Public Const WS_TILEDWINDOW = (WS_OVERLAPPED Or WS_CAPTION _
        Or WS_SYSMENU Or WS_THICKFRAME Or WS_MINIMIZEBOX _
        Or WS_MAXIMIZEBOX)
    Public Const WS_VISIBLE = &H10000000
    Public Const WS_VSCROLL = &H200000

    Public Const WM_NCRBUTTONUP = &HA5
    Public Const WM_RBUTTONUP = &H205

    ''' <summary>
    ''' The &amp; suffix makes a literal a Long, while unsuffixed hex values are Integer, so these
    ''' constants do not all share one type.
    ''' </summary>
    Public Const WS_EX_ACCEPTFILES = &H10&
    Public Const WS_EX_APPWINDOW = &H40000
    Public Const WS_EX_CLIENTEDGE = &H200&
    Public Const WS_EX_CONTEXTHELP = &H400&
    Public Const WS_EX_CONTROLPARENT = &H10000
    Public Const WS_EX_DLGMODALFRAME = &H1&
    Public Const WS_EX_LAYERED = &H80000 ' Win2000 only
    Public Const WS_EX_LAYOUTRTL = &H400000 ' Win98
    Public Const WS_EX_LEFT = &H0&
    Public Const WS_EX_LEFTSCROLLBAR = &H4000&
    Public Const WS_EX_LTRREADING = &H0&
    Public Const WS_EX_MDICHILD = &H40&
    Public Const WS_EX_NOACTIVATE = &H8000000 'Win2000
    Public Const WS_EX_NOINHERITLAYOUT = &H100000 ' Win98
    Public Const WS_EX_NOPARENTNOTIFY = &H4&
    Public Const WS_EX_RIGHT = &H1000&
    Public Const WS_EX_RIGHTSCROLLBAR = &H0&
    Public Const WS_EX_RTLREADING = &H2000&
    Public Const WS_EX_STATICEDGE = &H20000
    Public Const WS_EX_TOOLWINDOW = &H80&
    Public Const WS_EX_TOPMOST = &H8&
    Public Const WS_EX_TRANSPARENT = &H20&
    Public Const WS_EX_WINDOWEDGE = &H100&
    ''' <summary>
    ''' WS_EX_OVERLAPPEDWINDOW is &amp;H100 Or &amp;H200 = &amp;H300, and WS_EX_PALETTEWINDOW is
    ''' &amp;H100 Or &amp;H80 Or &amp;H8 = &amp;H188.
    ''' </summary>
    Public Const WS_EX_OVERLAPPEDWINDOW = (WS_EX_WINDOWEDGE Or WS_EX_CLIENTEDGE)
    Public Const WS_EX_PALETTEWINDOW = (WS_EX_WINDOWEDGE Or WS_EX_TOOLWINDOW Or WS_EX_TOPMOST)

    Public Const SC_CLOSE = &HF060&
    Public Const SC_MOVE = &HF010&
    Public Const SC_SIZE = &HF000&

    Public Const OPAQUE = 2
    Public Const VK_LBUTTON = &H1
    Public Const PS_SOLID = 0
    Public Const BLACK_PEN = 7
    ''' <summary>
    ''' &amp;HF012 is SC_MOVE (&amp;HF010) Or HTCAPTION (2).
    ''' </summary>
    Public Const MOUSE_MOVE As Integer = &HF012

    Public Const TRANSPARENT = 1
    Public Const BITSPIXEL = 12
    Public Const WM_NCACTIVATE = &H86
    Public Const WM_ACTIVATEAPP = &H1C
    Public Const WM_NCLBUTTONDBLCLK = &HA3
    Public Const WM_NCLBUTTONDOWN = &HA1
    Public Const WM_NCRBUTTONDOWN = &HA4
    Public Const WM_MOVE As Integer = &H3
    Public Const WM_EXITSIZEMOVE As Integer = &H232


    Public Const WM_SIZE As Integer = &H5

    Public Const WM_USER = &H400
    Public Const WM_LBUTTONDOWN = &H201
    Public Const WM_LBUTTONUP = &H202
    Public Const WM_SYSCOMMAND = &H112
    Public Const WM_NULL = &H0
    Public Const WM_MOUSEACTIVATE = &H21
    Public Const WM_WINDOWPOSCHANGING = &H46
    Public Const WM_ACTIVATE As Long = &H6
    Public Const WM_KILLFOCUS As Integer = &H8
    Public Const WM_PAINT As Integer = &HF

    Public Const WM_DESTROY = &H2
    Public Const WM_NCHITTEST = &H84

    Public Const WM_MDIMAXIMIZE = &H225
    Public Const WM_COMMAND = &H111


    Public Const WM_CONTEXTMENU As Integer = &H7B
    Public Const WM_ENTERMENULOOP = &H211
    Public Const WM_EXITMENULOOP = &H212
    Public Const WM_STYLECHANGED As Long = &H7D

    Public Const WM_SIZING As Integer = &H214
    Public Const WM_MOVING As Long = &H216
    Public Const WM_ENTERSIZEMOVE As Long = &H231
    Public Const WM_CLOSE = &H10

    Public Const PS_INSIDEFRAME = 6

    ''' <summary>
    ''' Combine modes for the last argument of CombineRgn.
    ''' </summary>
    Public Const RGN_OR = 2
    Public Const RGN_DIFF = 4
    Public Const RGN_AND = 1
    Public Const RGN_XOR = 3

    Public Const HTCAPTION = 2
    Public Const HTCLOSE = 20

    Public Const R2_BLACK = 1        '   0

    Public Const R2_COPYPEN = 13    '   P

    Public Const R2_LAST = 16
    Public Const R2_MASKNOTPEN = 3    '   DPna
    Public Const R2_MASKPEN = 9    '   DPa
    Public Const R2_MASKPENNOT = 5    '   PDna
    Public Const R2_MERGENOTPEN = 12   '   DPno
    Public Const R2_MERGEPEN = 15   '   DPo
    Public Const R2_MERGEPENNOT = 14   '   PDno
    Public Const R2_NOP = 11   '   D
    Public Const R2_NOT = 6    '   Dn
    Public Const R2_NOTCOPYPEN = 4   '   PN
    Public Const R2_NOTMASKPEN = 8   '   DPan
    Public Const R2_NOTMERGEPEN = 2   '   DPon
    Public Const R2_NOTXORPEN = 10   '   DPxn
    Public Const R2_WHITE = 16   '   1
    Public Const R2_XORPEN = 7    '   DPx

#End Region

#Region "Win32 Functions"

    ''' <summary>
    ''' Without Auto or a CharSet, these Declares bind the ANSI forms, which is why the string and
    ''' window-long calls alias the A exports.
    ''' </summary>
    Public Declare Function DeleteDC Lib "gdi32" (ByVal hDC As Long) As Long

    ''' <summary>
    ''' lpInitData is an IntPtr so that IntPtr.Zero can be passed for it.
    ''' </summary>
    Public Declare Function CreateDCAsNull Lib "gdi32" Alias "CreateDCA" _
      (ByVal lpDriverName As String, ByVal lpDeviceName As String, _
       ByVal lpOutput As String, ByVal lpInitData As IntPtr) As Long

    Public Declare Function Putfocus Lib "user32" Alias "SetFocus" (ByVal hwnd As Long) As Long

    Public Declare Function GetWindowDC Lib "user32" (ByVal hwnd As Long) As Long

    Public Declare Function ScreenToClient Lib "user32" (ByVal hwnd As Long, ByRef lpPoint As POINTAPI) As Long

    Public Declare Function ClientToScreen Lib "user32" (ByVal hwnd As Long, ByRef lpPoint As POINTAPI) As Long

    Public Declare Function SetCursorPos Lib "user32" (ByVal x As Long, ByVal Y As Long) As Long
    Public Declare Function GetClientRect Lib "user32" (ByVal hwnd As Long, ByRef lpRect As RECT) As Long
    Public Declare Function SetCapture Lib "user32" (ByVal hwnd As Long) As Long
    ''' <summary>
    ''' Two names for ClipCursor: passing 0 to ClipCursorClear frees the cursor, and ClipCursorRect
    ''' confines it to a RECT in screen coordinates.
    ''' </summary>
    Public Declare Sub ClipCursorClear Lib "user32" Alias "ClipCursor" (ByVal lpRect As Long)
    Public Declare Sub ClipCursorRect Lib "user32" Alias "ClipCursor" (ByRef lpRect As RECT)

    Public Declare Function PtInRect Lib "user32" (ByRef lpRect As RECT, ByVal lLeft As Long, _
     ByVal lTop As Long) As Long

    ''' <summary>
    ''' Passing 0 unlocks the window that an earlier call locked.
    ''' </summary>
    Public Declare Function LockWindowUpdate Lib "user32" (ByVal hWndLock As Long) As Long

    Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Long, _
     ByVal wMsg As Long, ByVal wParam As Long, ByVal lParam As IntPtr) As Long

    Public Declare Function CreateRectRgn Lib "gdi32" (ByVal X1 As Long, _
       ByVal Y1 As Long, ByVal X2 As Long, ByVal Y2 As Long) As Long

    Public Declare Function CombineRgn Lib "gdi32" _
       (ByVal hDestRgn As Long, ByVal hSrcRgn1 As Long, _
       ByVal hSrcRgn2 As Long, ByVal nCombineMode As Long) As Long

    ''' <summary>
    ''' After a successful call the system owns the region passed in, so that region is not deleted
    ''' with DeleteObject afterward.
    ''' </summary>
    Public Declare Function SetWindowRgn Lib "user32" (ByVal hwnd As Long, _
      ByVal hRgn As Long, ByVal bRedraw As Boolean) As Long

    Public Declare Function DeleteObject Lib "gdi32" (ByVal hObject As Long) As Long

    Public Declare Function ReleaseCapture Lib "user32" () As Long

    Public Declare Function GetSystemMetrics Lib "user32" (ByVal nIndex As Long) As Long

    Public Declare Function Rectangle Lib "gdi32" (ByVal hDC As Long, _
       ByVal X1 As Long, ByVal Y1 As Long, ByVal X2 As Long, _
       ByVal Y2 As Long) As Long

    Public Declare Function SetROP2 Lib "gdi32" (ByVal hDC As Long, _
        ByVal nDrawMode As Long) As Long

    ''' <summary>
    ''' The return value is the previously selected object, which is needed to restore the DC.
    ''' </summary>
    Public Declare Function SelectObject Lib "gdi32" (ByVal hDC As Long, _
      ByVal hObject As Long) As Long
    Public Declare Function GetDC Lib "user32" (ByVal hwnd As Long) As Long
    Public Declare Function CreatePen Lib "gdi32" (ByVal nPenStyle As Long, _
                       ByVal nWidth As Long, ByVal crColor As Long) As Long

    ''' <summary>
    ''' The high bit of the Integer result is set while the key is down, so a negative value for
    ''' VK_LBUTTON means the left button is held.
    ''' </summary>
    Public Declare Function GetKeyState Lib "user32" (ByVal nVirtKey As Long) As Integer
    Public Declare Function MoveWindow Lib "user32" (ByVal hwnd As Long, ByVal x As Long, ByVal Y As Long, ByVal nWidth As Long, ByVal nHeight As Long, ByVal bRepaint As Long) As Long
    Public Declare Function ReleaseDC Lib "user32" (ByVal hwnd As Long, ByVal hDC As Long) As Long
    Public Declare Function GetStockObject Lib "gdi32" (ByVal nIndex As Long) As Long
    Public Declare Function GetCursorPos Lib "user32" (ByRef lpPoint As POINTAPI) As Long

    Public Declare Function GetWindowRect Lib "user32" (ByVal hwnd As Long, ByRef lpRect As RECT) As Long

    Public Declare Function SetParent Lib "user32" (ByVal hWndChild As Long, ByVal _
    hWndNewParent As Long) As Long

    Public Declare Function ShowWindow Lib "user32" (ByVal hwnd As Long, ByVal _
    nCmdShow As Long) As Long

    Public Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" _
    (ByVal hwnd As Long, ByVal nIndex As Long, ByVal dwNewLong As Long) _
    As Long

    Public Declare Function SetWindowPos Lib "user32" (ByVal hwnd As Long, _
    ByVal hWndInsertAfter As Long, ByVal x As Long, ByVal Y As Long, _
    ByVal cx As Long, ByVal cy As Long, ByVal wFlags As Long) As Long

    Public Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" _
    (ByVal hwnd As Long, ByVal nIndex As Long) As Long

    Public Declare Function UpdateWindow Lib "user32" (ByVal hwnd As Long) As Long

    ''' <summary>
    ''' RtlMoveMemory copies ByteLen bytes and handles overlapping ranges. All three arguments are
    ''' pointer-sized IntPtr values.
    ''' </summary>
    Public Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByVal pDest As IntPtr, ByVal pSrc As IntPtr, _
                                                ByVal ByteLen As IntPtr)
    Public Declare Function DrawEdge Lib "user32" (ByVal hDC As Long, ByRef qrc As RECT, _
    ByVal Edge As Long, ByVal grfFlags As Long) As Long
    Public Declare Function GetClassName Lib "user32" Alias "GetClassNameA" (ByVal hwnd As Long, ByVal lpClassName As String, ByVal nMaxCount As Long) As Long

    ''' <summary>
    ''' Both style arguments are typed as WsStyle, whose Integer base gives the 32-bit values the
    ''' native call takes.
    ''' </summary>
    Public Declare Function CreateWindowEx Lib "user32" Alias "CreateWindowExA" (ByVal dwExStyle As WsStyle, ByVal lpClassName As String, _
      ByVal lpWindowName As String, ByVal dwStyle As WsStyle, ByVal x As Long, ByVal Y As Long, _
      ByVal nWidth As Long, ByVal nHeight As Long, ByVal hWndParent As Long, ByVal hMenu As Long, _
      ByVal hInstance As Long, ByVal lpParam As IntPtr) As Long
#End Region

    ''' <summary>
    ''' GCHandle.FromIntPtr throws InvalidOperationException for a zero value, so 0 cannot serve as
    ''' a marker for no object.
    ''' </summary>
    Public Function ObjectFromPtr(ByVal lPtr As Long) As Object
        ' the pointer is the handle that PtrFromObject gave out; Nothing once the object is gone
        ObjectFromPtr = GCHandle.FromIntPtr(New IntPtr(lPtr)).Target
    End Function

    ''' <summary>
    ''' Each call allocates a new handle, so two calls on one object give two different numbers that
    ''' both resolve to it through ObjectFromPtr.
    ''' </summary>
    Public Function PtrFromObject(ByRef oThis As Object) As Long
        ' a weak handle of this instance, so the pointer doesn't keep it alive
        PtrFromObject = GCHandle.ToIntPtr(GCHandle.Alloc(oThis, GCHandleType.Weak)).ToInt64
    End Function

    ''' <summary>
    ''' The arithmetic shift keeps the sign of dw: HiWord(&amp;H320064) is 50 and HiWord(-1) is -1.
    ''' </summary>
    Public Function HiWord(ByVal dw As Long) As Integer
        HiWord = dw >> 16
    End Function

    ''' <summary>
    ''' Both branches give the low 16 bits unsigned, from 0 to 65535: the first rebuilds them from
    ''' bit 15 and the low 15 bits, and the second masks directly. So LoWord(&amp;H1FFFF) is 65535
    ''' and LoWord(&amp;H320064) is 100, whereas GetPointFromLParam reads a low word of &amp;HFFFF
    ''' as -1.
    ''' </summary>
    Public Function LoWord(ByVal dw As Long) As Integer
        ' A nonzero result from And counts as True here.
        If dw And &H8000& Then
            LoWord = &H8000& Or (dw And &H7FFF&)
        Else
            LoWord = dw And &HFFFF&
        End If
    End Function

    ''' <summary>
    ''' The Scintilla window class must already be registered in the process, or CreateWindowEx
    ''' returns 0. The window is a visible child of hwndParent at 0,0 of its client area, 200 by
    ''' 200, with a sunken client edge, menu or ID 0, and no creation data.
    ''' </summary>
    Public Function CreateWindow(ByVal hwndParent As Long, ByVal AppInstance As Long) As Long
        Return CreateWindowEx(WsStyle.WS_EX_CLIENTEDGE, "Scintilla", "SciMain", WsStyle.WS_VISIBLE Or _
                              WsStyle.WS_CHILD, 0, 0, 200, 200, hwndParent, 0, AppInstance, &H0)
    End Function

End Class
End Namespace
