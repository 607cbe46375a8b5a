' Provides a drop-down editor for property grids that edits a number with a NumericUpDown.
' EditValue reads the minimum, maximum and decimal places from a ListAttribute on the edited
' property, clamps the incoming value into that range and shows the control in the grid's
' drop-down. It returns the control's new value unless Escape was pressed. The nested control
' records Escape in IsCanceled, which EditValue clears before each drop-down. One control instance
' is reused for every edit, so bounds set by an earlier property stay in place when a later
' property has no ListAttribute.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design
Imports System.Windows.Forms

Namespace _DynamicPropertyGrid
    Public Class EditorNumericUpDown
        Inherits UITypeEditor
        Private Class ctrlNumericUpDown
            Inherits NumericUpDown
            Public IsCanceled As Boolean = False

            ''' <summary>
            ''' Escape only sets the flag; the key still goes on to the base handler, which closes
            ''' the drop-down.
            ''' </summary>
            Protected Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
                Try
                    Select Case keyData
                        Case Keys.Escape
                            Me.IsCanceled = True
                            Exit Select
                        Case Else
                            Exit Select
                    End Select

                    Return MyBase.ProcessDialogKey(keyData)
                Catch ex As Exception
                End Try
            End Function

        End Class

        ''' <summary>
        ''' One instance per editor, so its Minimum, Maximum and DecimalPlaces carry over between
        ''' edits.
        ''' </summary>
        Private WithEvents nrUD As New ctrlNumericUpDown

        Public Overrides Function EditValue( _
          ByVal context As ITypeDescriptorContext, _
          ByVal provider As System.IServiceProvider, _
          ByVal value As Object) As Object

            ' check for a valid context, instance and provider
            If Not context Is Nothing AndAlso Not context.Instance Is Nothing _
              AndAlso Not provider Is Nothing Then

                ' get the editor service
                Dim editorService As IWindowsFormsEditorService = _
                  CType(provider.GetService( _
                    GetType(IWindowsFormsEditorService)), _
                      IWindowsFormsEditorService)

                If editorService IsNot Nothing Then
                    Dim att As ListAttribute = _
                      CType(context.PropertyDescriptor. _
                        Attributes(GetType(ListAttribute)), ListAttribute)
                    If att IsNot Nothing Then
                        With nrUD
                            .Minimum = att.Min
                            .Maximum = att.Max
                            .DecimalPlaces = att.DecimalPlaces
                        End With
                    End If

                    nrUD.IsCanceled = False
                    ' Clamps before assignment so the control accepts the value, e.g. Min 0, Max
                    ' 10 and value 15 give Min(15, 10) = 10, then Max(0, 10) = 10.
                    nrUD.Value = Math.Max(nrUD.Minimum, Math.Min(value, nrUD.Maximum))
                    editorService.DropDownControl(nrUD)

                    ' On Escape the incoming value is returned unchanged, discarding whatever was
                    ' typed.
                    If nrUD.IsCanceled = False Then
                        value = nrUD.Value
                    End If
                Else
                    ' Without an editor service the property gets Nothing rather than its old
                    ' value.
                    value = Nothing
                End If
            End If

            Return value
        End Function

        Public Overrides Function GetEditStyle( _
          ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
            ' DropDown makes the grid show an arrow button that opens EditValue's control.
            Return UITypeEditorEditStyle.DropDown
        End Function

        <AttributeUsage(AttributeTargets.Property)> _
      Public Class ListAttribute
            Inherits Attribute
            ''' <summary>
            ''' Min and Max are stored as Single, so Decimal values with more digits than a Single
            ''' holds come back rounded.
            ''' </summary>
            Private _min As Single
            Public Property Min() As Decimal
                Get
                    Return CDec(_min)
                End Get
                Set(ByVal Value As Decimal)
                    _min = Convert.ToSingle(Value)
                End Set
            End Property

            Private _max As Single
            Public Property Max() As Decimal
                Get
                    Return CDec(_max)
                End Get
                Set(ByVal Value As Decimal)
                    _max = Convert.ToSingle(Value)
                End Set
            End Property

            Private _DecimalPlaces As Integer = 0
            Public Property DecimalPlaces() As Integer
                Get
                    Return _DecimalPlaces
                End Get
                Set(ByVal Value As Integer)
                    _DecimalPlaces = Value
                End Set
            End Property

            ''' <summary>
            ''' Takes Single because attribute arguments cannot be Decimal constants.
            ''' </summary>
            Public Sub New(ByVal min As Single, ByVal max As Single, ByVal DecimalPlaces As Integer)
                _min = min
                _max = max
                _DecimalPlaces = DecimalPlaces
            End Sub
        End Class

    End Class

End Namespace
