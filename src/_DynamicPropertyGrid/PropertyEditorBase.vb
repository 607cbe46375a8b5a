Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design
Imports System.Windows.Forms

Namespace _DynamicPropertyGrid
    ''' <summary>
    ''' A drop-down editor: the grid shows the control from GetEditControl under the property and,
    ''' once the drop-down closes, stores what GetEditedValue returns.
    ''' </summary>
    Public MustInherit Class PropertyEditorBase
        Inherits UITypeEditor

        ''' <summary>
        ''' Kept for the length of one edit, so CloseDropDownWindow can reach it.
        ''' </summary>
        Private editorService As IWindowsFormsEditorService
        Private oEditControl As Control

        Protected MustOverride Function GetEditControl(ByVal PropertyName As String, ByVal CurrentValue As Object) As Control

        Protected MustOverride Function GetEditedValue(ByVal EditControl As Control, _
          ByVal PropertyName As String, ByVal OldValue As Object) As Object

        Public Overrides Function EditValue( _
          ByVal context As ITypeDescriptorContext, _
          ByVal provider As System.IServiceProvider, _
          ByVal value As Object) As Object

            ' check for a valid context, instance and provider
            If Not context Is Nothing AndAlso Not context.Instance Is Nothing _
              AndAlso Not provider Is Nothing Then

                editorService = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)

                If editorService IsNot Nothing Then
                    Dim sName As String = context.PropertyDescriptor.Name
                    oEditControl = GetEditControl(sName, value)
                    ' This blocks until the drop-down closes.
                    editorService.DropDownControl(oEditControl)
                    value = GetEditedValue(oEditControl, sName, value)
                    editorService = Nothing
                    oEditControl = Nothing
                End If
            End If

            Return value
        End Function

        Public Overrides Function GetEditStyle( _
          ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
            Return UITypeEditorEditStyle.DropDown
        End Function

        ''' <summary>
        ''' Closes the drop-down of the edit in progress while it is on screen. Mono hides the edit
        ''' control as it places it in the hidden drop-down; closing then would leave an empty
        ''' drop-down open.
        ''' </summary>
        Protected Sub CloseDropDownWindow()
            If editorService Is Nothing OrElse oEditControl Is Nothing Then Exit Sub
            If oEditControl.Parent IsNot Nothing AndAlso oEditControl.Parent.Visible Then editorService.CloseDropDown()
        End Sub

    End Class
End Namespace
