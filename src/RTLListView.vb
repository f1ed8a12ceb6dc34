''' <summary>
''' A ListView that adds the right-to-left layout extended style while Mirrored is True, its
''' default, so Windows mirrors the whole control.
''' </summary>
Public Class RTLListView
    Inherits System.Windows.Forms.ListView

    Private Const WS_EX_LAYOUTRTL As Integer = &H400000

    Private _RTL As Boolean

    Public Sub New()
        MyBase.New()
        _RTL = True
    End Sub

    Public Property Mirrored() As Boolean
        Get
            Return _RTL
        End Get
        Set(ByVal Value As Boolean)
            ' The new value takes effect through CreateParams, which is read when the handle is
            ' created.
            If _RTL <> Value Then
                _RTL = Value
                MyBase.OnRightToLeftChanged(EventArgs.Empty)
            End If
        End Set
    End Property

    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Dim topOne As CreateParams = MyBase.CreateParams
            If Mirrored Then
                topOne.ExStyle = topOne.ExStyle Or WS_EX_LAYOUTRTL
            End If
            Return topOne
        End Get
    End Property

End Class
