' Opens a modal dialog over an array of S_Element entries and reports whether Save was pressed.
' Only in that case is the form asked to write its state back into the caller's array. The form is
' then disposed whatever happened.
Imports System.Windows.Forms

Namespace _Forms
Public Class ElementShowHideOrder

    Public Structure S_Element
        Public bEnabled As Boolean        'Se false elemento non viene gestito
        Public Title As String            'Titolo da visualizzare
        Public bVisible As Boolean        'Se false non compare nella lista degli elementi da far vedere
        Public ColumnNumber As Integer    'Numero della colonna associato...
        Public DisplayIndex As Integer    'Formato: DisplayIndex !!!
        Public ColumnName As String
    End Structure

    Public Function _Show(Title As String, CaptionSave As String, CaptionCancel As String, CaptionShow As String, CaptionHide As String, ByRef vElement() As S_Element) As Boolean
        ' Nothing is False here, so an exception before _SaveIsPressed is read returns False.
        Dim bRet As Boolean = Nothing
        Dim myFrm As frmElementShowHideOrder = Nothing

        Try
            myFrm = New frmElementShowHideOrder(Title, CaptionSave, CaptionCancel, CaptionShow, CaptionHide, vElement)
            myFrm.ShowDialog()
            bRet = myFrm._SaveIsPressed
            ' vElement is ByRef, so the call made only after Save reaches the caller's array.
            If bRet Then myFrm._FormToStructure(vElement)
        Catch ex As Exception

        End Try

        ' The check covers a constructor that threw and left myFrm as Nothing.
        If myFrm IsNot Nothing Then
            Try
                myFrm._Dispose()
                myFrm.Close()
                myFrm.Dispose()
            Catch ex As Exception

            End Try
            myFrm = Nothing
        End If

        Return bRet
    End Function

End Class
End Namespace
