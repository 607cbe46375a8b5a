' Shows a modal message dialog that is either information, error or a question with up to five
' buttons, and turns the pressed button into a DialogResult. _Question, _Error and _Message each
' default an empty title to Application.ProductName and hand captions to the private _Show. _Show
' builds the form, applies the shared colours that are not Color.Empty, and then disposes the
' form. Every public entry point catches and discards exceptions, so the caller never sees a
' failure.
Imports System.Drawing
Imports System.Windows.Forms

Namespace _Forms
Public Class MsgBox
    Public Enum EnumMsgBox
        Information = 0
        [Error] = 1
        Question = 2
    End Enum

    ''' <summary>
    ''' Color.Empty means "not set": _Show leaves the form's own colours unless one of these shared
    ''' values is changed, and the values apply to every later dialog.
    ''' </summary>
    Public Shared Property _BackcolorForm As Color = Color.Empty
    Public Shared Property _BackcolorButton1 As Color = Color.Empty
    Public Shared Property _BackcolorButton2 As Color = Color.Empty
    Public Shared Property _ForecolorForm As Color = Color.Empty
    Public Shared Property _ForecolorButton As Color = Color.Empty

    Public Shared Function _Question(ByVal Message As String, _
                                      Optional ByVal DefaultButton As Integer = 1, _
                                      Optional ByVal ButtonCaption1 As String = "Yes", _
                                      Optional ByVal ButtonCaption2 As String = "No", _
                                      Optional ByVal ButtonCaption3 As String = "", _
                                      Optional ByVal ButtonCaption4 As String = "", _
                                      Optional ByVal ButtonCaption5 As String = "", _
                                      Optional ByVal Title As String = "", _
                                      Optional ByVal Exit_Timeout As Long = 0L) As DialogResult
        Dim i As Integer = Nothing
        Dim vCaptionButton() As String = {}
        Dim vButton As New List(Of String)

        If String.IsNullOrEmpty(Title) Then Title = Application.ProductName
        vButton.Add(ButtonCaption1)
        vButton.Add(ButtonCaption2)
        vButton.Add(ButtonCaption3)
        vButton.Add(ButtonCaption4)
        vButton.Add(ButtonCaption5)

        ' Removes trailing empty captions from the end back to index 1, stopping at the first
        ' non-empty one, so caption 1 always stays; e.g. "Yes","","Maybe","","" removes indexes 4
        ' and 3 and keeps three buttons, the middle one blank.
        For i = vButton.Count - 1 To 1 Step -1
            If Not String.IsNullOrEmpty(vButton(i)) Then
                Exit For
            Else
                vButton.RemoveAt(i)
            End If
        Next

        vCaptionButton = vButton.ToArray

        ' Nothing is DialogResult.None, so None is returned if _Show throws.
        Dim bRet As DialogResult = Nothing

        Try
            bRet = _Show(EnumMsgBox.Question, Title, Message, DefaultButton, Exit_Timeout, vCaptionButton)
        Catch ex As Exception

        End Try
        vButton.Clear()
        vButton = Nothing
        vCaptionButton = Nothing
        Return bRet
    End Function

    Public Shared Sub _Error(Message As String, Optional ButtonCaption As String = "OK", _
                             Optional Title As String = "", Optional Exit_Timeout As Long = 0L)

        If String.IsNullOrEmpty(Title) Then Title = Application.ProductName
        Try
            ' The single caption goes through the ParamArray as a one-element array, with button 1
            ' as the default.
            _Show(EnumMsgBox.Error, Title, Message, 1, Exit_Timeout, ButtonCaption)
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Sub _Message(Message As String, Optional ButtonCaption As String = "OK", _
                               Optional Title As String = "", Optional Exit_Timeout As Long = 0L)

        If String.IsNullOrEmpty(Title) Then Title = Application.ProductName
        Try
            _Show(EnumMsgBox.Information, Title, Message, 1, Exit_Timeout, ButtonCaption)
        Catch ex As Exception

        End Try
    End Sub
    
    Private Shared Function _Show(ByVal FormType As EnumMsgBox, ByVal Title As String, ByVal Message As String, ByVal DefaultButton As Integer, ByVal Exit_Timeout As Long, ByVal ParamArray vCaptionButton() As String) As DialogResult
        ' OK is the fallback result whenever _ButtonPressed is not 1 to 5 or an exception occurs
        ' before the mapping.
        Dim bRet As DialogResult = DialogResult.OK
        Dim FrmMsgBox As ElreFen.frmMsgBox = Nothing

        Try
            FrmMsgBox = New ElreFen.frmMsgBox(FormType, Title, Message, DefaultButton, Exit_Timeout, vCaptionButton)
            Try
                If _BackcolorForm <> Color.Empty Then
                    FrmMsgBox.BackColor = _BackcolorForm
                    FrmMsgBox.txtMsgBox.BackColor = _BackcolorForm

                End If
                If _ForecolorForm <> Color.Empty Then
                    FrmMsgBox.ForeColor = _ForecolorForm
                    FrmMsgBox.txtMsgBox.ForeColor = _ForecolorForm

                End If
                ' Button colours are passed even when Empty, leaving it to the form to decide what
                ' Empty means there.
                FrmMsgBox._ButtonColor(_BackcolorButton1, _BackcolorButton2, _ForecolorButton)
            Catch ex As Exception

            End Try

            FrmMsgBox.ShowDialog()

            ' Button 1 maps to Yes for a question and to OK otherwise; 2 to 5 map to No, Cancel,
            ' Retry and Ignore.
            Select Case FrmMsgBox._ButtonPressed
                Case 1
                    Select Case FormType
                        Case EnumMsgBox.Question
                            bRet = DialogResult.Yes
                        Case Else
                            bRet = DialogResult.OK
                    End Select
                Case 2
                    bRet = DialogResult.No

                Case 3
                    bRet = DialogResult.Cancel

                Case 4
                    bRet = DialogResult.Retry

                Case 5
                    bRet = DialogResult.Ignore

            End Select
        Catch ex As Exception

        End Try
        _Show = bRet
        ' Cleanup runs after the result is assigned, so an error while disposing cannot change
        ' what is returned.
        Try
            FrmMsgBox._Dispose()
            FrmMsgBox.Close()
            FrmMsgBox.Dispose()
        Catch ex As Exception

        End Try
        FrmMsgBox = Nothing
    End Function
End Class
End Namespace
