Imports System.Reflection

''' <summary>
''' Closes the modal windows (MsgBox, print preview, dialogs) that a call under test opens, noting
''' each one's caption and text; given an action, hands each window to it instead, to answer or close.
''' </summary>
Public Class Dialogs
    Implements IDisposable
    Public Shown As New List(Of String)
    Private ReadOnly act As Action(Of Form)
    Private WithEvents ticker As New Timer With {.Interval = 300, .Enabled = True}

    Sub New(Optional ByVal onshow As Action(Of Form) = Nothing)
        act = onshow
    End Sub

    Private Sub ticker_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles ticker.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Not f.Modal Then Continue For
            Dim st As String = f.Text
            For Each fi As FieldInfo In f.GetType().GetFields(BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
                If fi.FieldType Is GetType(String) Then st &= "|" & fi.GetValue(f)
            Next
            Shown.Add(st)
            If act Is Nothing Then f.Close() Else act(f)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ticker.Dispose()
    End Sub
End Class
