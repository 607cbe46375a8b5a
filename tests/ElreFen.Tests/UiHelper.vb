' Helpers that host the library's controls on a form and answer its modal dialogs.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module UiHelper
    ''' <summary>
    ''' Shows a form holding the controls and lets it paint.
    ''' </summary>
    Public Function Host(ParamArray oControls As Control()) As Form
        Dim oForm As New Form With {.Width = 640, .Height = 480, .ShowInTaskbar = False}
        oForm.Controls.AddRange(oControls)
        oForm.Show()
        Pump()
        Return oForm
    End Function

    Public Sub Pump()
        For i As Integer = 1 To 5
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Next
    End Sub

    ''' <summary>
    ''' Runs oAction on the next modal form (or common dialog) that opens, from a timer of this thread.
    ''' </summary>
    Public Sub OnDialog(oAction As Action(Of Form))
        Dim oTmr As New Timer With {.Interval = 50}
        Dim oBefore = Application.OpenForms.Cast(Of Form).ToList()
        AddHandler oTmr.Tick, Sub()
                                  Dim oNew = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) Not oBefore.Contains(f) AndAlso f.Visible)
                                  If oNew Is Nothing Then Exit Sub
                                  oTmr.Stop()
                                  oTmr.Dispose()
                                  oAction(oNew)
                              End Sub
        oTmr.Start()
    End Sub

    ''' <summary>
    ''' The first control of the type under oParent, searched in depth.
    ''' </summary>
    Public Function Find(Of T As Control)(oParent As Control, Optional sText As String = Nothing) As T
        For Each oChild As Control In oParent.Controls
            If TypeOf oChild Is T AndAlso (sText Is Nothing OrElse oChild.Text = sText) Then Return DirectCast(oChild, T)
            Dim oFound = Find(Of T)(oChild, sText)
            If oFound IsNot Nothing Then Return oFound
        Next
        Return Nothing
    End Function
End Module
