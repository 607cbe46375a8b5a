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
    ''' <summary>
    ''' Calls a control's protected On... method, as the framework does for the matching window message.
    ''' </summary>
    Public Sub Fire(oControl As Control, sMethod As String, oArgs As EventArgs)
        oControl.GetType().GetMethod(sMethod, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public, Nothing, {oArgs.GetType()}, Nothing).Invoke(oControl, {oArgs})
    End Sub

    Public Sub ClickOn(oControl As Control)
        Fire(oControl, "OnClick", EventArgs.Empty)
        Pump()
    End Sub

    ''' <summary>
    ''' A non-public field or property of the library, such as a form's designer control.
    ''' </summary>
    Public Function Member(oObject As Object, sName As String) As Object
        Const F = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public
        Dim oProp = oObject.GetType().GetProperty(sName, F)
        If oProp IsNot Nothing Then Return oProp.GetValue(oObject)
        Return oObject.GetType().GetField(sName, F).GetValue(oObject)
    End Function

    Public Function Render(oControl As Control) As Bitmap
        Dim oBmp As New Bitmap(oControl.Width, oControl.Height)
        oControl.DrawToBitmap(oBmp, New Rectangle(0, 0, oControl.Width, oControl.Height))
        Return oBmp
    End Function

    Public Function Solid(oColor As Color, Optional iSize As Integer = 16) As Bitmap
        Dim oBmp As New Bitmap(iSize, iSize)
        Using g = Graphics.FromImage(oBmp)
            g.Clear(oColor)
        End Using
        Return oBmp
    End Function
End Module
