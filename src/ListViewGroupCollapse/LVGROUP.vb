Imports System.Runtime.InteropServices

Namespace ListViewGroupCollapse

    ''' <summary>
    ''' The Win32 LVGROUP structure (Vista layout) that LVM_SETGROUPINFO takes. Mask says which
    ''' fields the list view reads; strings go as Unicode pointers.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure LVGROUP
        Public CbSize As Integer
        Public Mask As ListViewGroupMask
        <MarshalAs(UnmanagedType.LPWStr)> Public PszHeader As String
        Public CchHeader As Integer
        <MarshalAs(UnmanagedType.LPWStr)> Public PszFooter As String
        Public CchFooter As Integer
        Public IGroupId As Integer
        Public StateMask As ListViewGroupState
        Public State As ListViewGroupState
        Public UAlign As Integer
        <MarshalAs(UnmanagedType.LPWStr)> Public PszSubtitle As String
        Public CchSubtitle As Integer
        <MarshalAs(UnmanagedType.LPWStr)> Public PszTask As String
        Public CchTask As Integer
        <MarshalAs(UnmanagedType.LPWStr)> Public PszDescriptionTop As String
        Public CchDescriptionTop As Integer
        <MarshalAs(UnmanagedType.LPWStr)> Public PszDescriptionBottom As String
        Public CchDescriptionBottom As Integer
        Public ITitleImage As Integer
        Public IExtendedImage As Integer
        Public IFirstItem As Integer
        Public CItems As Integer
        <MarshalAs(UnmanagedType.LPWStr)> Public PszSubsetTitle As String
        Public CchSubsetTitle As Integer
    End Structure

    ''' <summary>
    ''' LVGS_ values: the state of a group.
    ''' </summary>
    <Flags()>
    Public Enum ListViewGroupState As Integer
        Normal = &H0
        Collapsed = &H1
        Hidden = &H2
        NoHeader = &H4
        Collapsible = &H8
        Focused = &H10
        Selected = &H20
        Subseted = &H40
        SubsetLinkFocused = &H80
    End Enum

    ''' <summary>
    ''' LVGF_ values: the LVGROUP fields a message reads or fills.
    ''' </summary>
    <Flags()>
    Public Enum ListViewGroupMask As Integer
        None = &H0
        Header = &H1
        Footer = &H2
        State = &H4
        Align = &H8
        GroupId = &H10
        SubTitle = &H100
        Task = &H200
        DescriptionTop = &H400
        DescriptionBottom = &H800
        TitleImage = &H1000
        ExtendedImage = &H2000
        Items = &H4000
        Subset = &H8000
        SubsetItems = &H10000
    End Enum

End Namespace
