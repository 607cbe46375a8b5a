Namespace _Grid
    Partial Public Class DataGridView_List
        Inherits DataGridView
        Implements IDisposable

#Region "Events"
#End Region

    End Class
End Namespace
