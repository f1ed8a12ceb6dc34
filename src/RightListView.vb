''' <summary>
''' A ListView that is always mirrored right to left at run time, but left unmirrored in the
''' designer.
''' </summary>
Public Class RightListView
    Inherits System.Windows.Forms.ListView

    Private Const WS_EX_LAYOUTRTL As Integer = &H400000

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim topOne As CreateParams = MyBase.CreateParams
            If Not Me.DesignMode Then
                topOne.ExStyle = topOne.ExStyle Or WS_EX_LAYOUTRTL
            End If
            Return topOne
        End Get
    End Property

End Class
