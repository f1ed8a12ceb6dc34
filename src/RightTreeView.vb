''' <summary>
''' A TreeView that is mirrored right to left at run time, while its child windows do not inherit
''' the mirrored layout; the designer shows it unmirrored.
''' </summary>
Public Class RightTreeView
    Inherits System.Windows.Forms.TreeView

    Private Const WS_EX_LAYOUTRTL As Integer = &H400000
    ''' <summary>
    ''' Stops child windows from inheriting the mirroring.
    ''' </summary>
    Private Const WS_EX_NOINHERITLAYOUT As Integer = &H100000

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim topOne As CreateParams = MyBase.CreateParams
            If Not Me.DesignMode Then
                topOne.ExStyle = topOne.ExStyle Or WS_EX_LAYOUTRTL _
                                Or WS_EX_NOINHERITLAYOUT
            End If
            Return topOne
        End Get
    End Property

End Class
