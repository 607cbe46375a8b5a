Imports System.Runtime.InteropServices

Namespace _DockManager.Win32

    ''' <summary>
    ''' The Win32 RECT: Right and Bottom are edges, not sizes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
        Public Overrides Function ToString() As String
            Return String.Format("Left = {0}, Top = {1}, Right = {2}, Bottom = {3}", Left, Top, Right, Bottom)
        End Function
    End Structure

    ''' <summary>
    ''' GWL_ indexes for GetWindowLong and SetWindowLong.
    ''' </summary>
    Public Enum WindowProperties As Integer
        WindowProcedure = -4
        InstanceHandle = -6
        ParentHandle = -8
        ID = -12
        Style = -16
        ExtendedStyle = -20
        UserData = -21
    End Enum

    ''' <summary>
    ''' The hWndInsertAfter values of SetWindowPos.
    ''' </summary>
    Public Enum WindowPositionModes As Integer
        Top = 0
        Bottom = 1
        TopMost = -1
        NoTopMost = -2
    End Enum

    ''' <summary>
    ''' SWP_ flags of SetWindowPos.
    ''' </summary>
    <Flags()> _
    Public Enum WindowSizeModes As Integer
        NoSize = &H1
        NoMove = &H2
        NoZOrder = &H4
        NoRedraw = &H8
        NoActivate = &H10
        FrameChanged = &H20
        ShowWindow = &H40
        HideWindow = &H80
        NoCopyBits = &H100
        NoOwnerZOrder = &H200
        NoSendChanging = &H400
        DeferErase = &H2000
        AsyncWindowPos = &H4000
    End Enum

    ''' <summary>
    ''' RDW_ flags of RedrawWindow.
    ''' </summary>
    <Flags()> _
    Public Enum RedrawWindowMessages As Integer
        Invalidate = &H1
        InternalPaint = &H2
        [Erase] = &H4
        Validate = &H8
        NoInternalPaint = &H10
        NoErase = &H20
        NoChildren = &H40
        AllChildren = &H80
        UpdateNow = &H100
        EraseNow = &H200
        Frame = &H400
        NoFrame = &H800
    End Enum

    ''' <summary>
    ''' SW_ commands of ShowWindow.
    ''' </summary>
    Public Enum WindowShowModes As Integer
        Hide = 0
        ShowNormal = 1
        ShowMinimized = 2
        ShowMaximized = 3
        ShowNoActivate = 4
        Show = 5
        Minimize = 6
        ShowMinNoActive = 7
        ShowNA = 8
        Restore = 9
        ShowDefault = 10
        ForceMinimize = 11
    End Enum

End Namespace
