' Replaces the outside library WelsaLio_GP (can't be had): only the members ElreFen calls.
Namespace _Menu
    ''' <summary>
    ''' A popup menu of keyed items; _Show waits until it closes and tells whether an item was picked.
    ''' </summary>
    Public Class CMenu
        Implements IDisposable

        Private oMenu As New ContextMenuStrip()
        Private sSelectedItem As String = ""

        Public Sub _Add(ByVal sKey As String, ByVal sText As String, Optional ByVal bChecked As Boolean = False)
            Dim oItem As New ToolStripMenuItem(sText) With {.Tag = sKey, .Checked = bChecked}
            AddHandler oItem.Click, Sub(sender, e) sSelectedItem = CStr(DirectCast(sender, ToolStripItem).Tag)
            oMenu.Items.Add(oItem)
        End Sub

        Public Sub _AddSeparator()
            oMenu.Items.Add(New ToolStripSeparator())
        End Sub

        ''' <summary>
        ''' The number of items, separators not counted.
        ''' </summary>
        Public ReadOnly Property _MaxElement() As Integer
            Get
                Return oMenu.Items.OfType(Of ToolStripMenuItem)().Count()
            End Get
        End Property

        ''' <summary>
        ''' The key of the item picked at the last _Show, "" when none.
        ''' </summary>
        Public ReadOnly Property _SelectedItem() As String
            Get
                Return sSelectedItem
            End Get
        End Property

        ''' <summary>
        ''' Shows the menu at x, y of oOwner (of the screen when oOwner is Nothing) and waits until it
        ''' closes; True when an item was picked.
        ''' </summary>
        Public Function _Show(ByVal oOwner As Object, ByVal x As Integer, ByVal y As Integer) As Boolean
            sSelectedItem = ""
            Dim bClosed As Boolean = False
            Dim oClosed As ToolStripDropDownClosedEventHandler = Sub(sender, e) bClosed = True
            AddHandler oMenu.Closed, oClosed
            If TypeOf oOwner Is Control Then
                oMenu.Show(DirectCast(oOwner, Control), New Point(x, y))
            Else
                oMenu.Show(New Point(x, y))
            End If
            While Not bClosed AndAlso oMenu.Visible
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While
            RemoveHandler oMenu.Closed, oClosed
            ' The click of an item comes after the menu closed: let it arrive.
            Application.DoEvents()
            Return sSelectedItem.Length > 0
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            oMenu.Dispose()
        End Sub
    End Class
End Namespace
