Imports System.Threading
''' <summary>
''' MyThread runs one worker thread from a single toggle button: a click while the thread is
''' unstarted or stopped starts it, a click while it runs or waits aborts it, and closing the form
''' aborts it too.
''' </summary>
Class MyThread
    Private th1 As System.Threading.Thread
    Private oldbst As String
    ''' <summary>
    ''' Kept so a fresh Thread can be built, because a stopped Thread object cannot be started
    ''' again.
    ''' </summary>
    Private tproc As ThreadStart

    ''' <summary>
    ''' Every call attaches another pair of handlers, so the Closing and Click handlers run once per
    ''' call made with the same form and button.
    ''' </summary>
    Public Sub MakeThread(ByVal myform As Form, ByVal proc As ThreadStart, ByVal ThreadButton As Button)
        th1 = New System.Threading.Thread(proc)
        tproc = proc
        AddHandler myform.Closing, AddressOf ThreadForm_Closing
        AddHandler ThreadButton.Click, AddressOf ThreadButton_Click
        oldbst = ThreadButton.Text
    End Sub

    Private Sub ThreadButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' States other than the four listed, such as AbortRequested, match no case, so clicks then
        ' do nothing.
        Select Case th1.ThreadState
            Case ThreadState.Unstarted, ThreadState.Stopped
                If th1.ThreadState = ThreadState.Stopped Then th1 = New System.Threading.Thread(tproc)
                th1.Start()
                ' sender is typed Object, so text and enabled are late-bound and need Option
                ' Strict Off.
                sender.text = "انصراف"
            Case ThreadState.Running, ThreadState.WaitSleepJoin
                th1.Abort()
                ' Nothing in this class enables the button again after an abort.
                sender.enabled = False
                sender.text = oldbst
        End Select
    End Sub

    Private Sub ThreadForm_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        th1.Abort()
    End Sub
End Class

''' <summary>
''' MyThread2 uses separate start and cancel buttons: the cancel button is shown only while a run
''' was started, and an optional message asks for confirmation before starting.
''' </summary>
Class MyThread2
    Public th1 As System.Threading.Thread
    Private StartButton As Button
    Private CancelButton As Button
    Private tproc As System.Threading.ThreadStart
    Private MsgSt As String
    ''' <summary>
    ''' An empty or whitespace-only ConfirmMessage means no prompt is shown.
    ''' </summary>
    Public Sub MakeThread(ByVal myform As Form, ByVal proc As ThreadStart, ByVal Start_Button As Button, ByVal Cancel_Button As Button, Optional ByVal ConfirmMessage As String = "")
        th1 = New System.Threading.Thread(proc)
        tproc = proc
        MsgSt = ConfirmMessage
        StartButton = Start_Button
        CancelButton = Cancel_Button
        AddHandler myform.Closing, AddressOf ThreadForm_Closing
        AddHandler StartButton.Click, AddressOf StartButton_Click
        AddHandler CancelButton.Click, AddressOf CancelButton_Click
        CancelButton.Visible = False
    End Sub

    Private Sub ThreadForm_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        th1.Abort()
    End Sub

    Private Sub StartButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Trim(MsgSt) <> "" Then
            ' No is the default button, and any answer but Yes, including closing the box, leaves
            ' the thread unstarted.
            If MsgBox(MsgSt, vbCritical Or vbQuestion Or vbYesNo Or vbDefaultButton2 Or MsgBoxStyle.MsgBoxRight, "هشدار") <> vbYes Then Exit Sub
        End If
        ' Any state but Unstarted gets a new Thread from tproc, so a second start after a stop or
        ' abort uses a fresh object.
        If th1.ThreadState <> ThreadState.Unstarted Then th1 = New System.Threading.Thread(tproc)
        th1.Start()
        sender.enabled = False
        CancelButton.Visible = True
    End Sub

    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' If the worker has already finished, the click does nothing and both buttons keep their
        ' state.
        If th1.IsAlive Then
            th1.Abort()
            CancelButton.Visible = False
            StartButton.Enabled = True
        End If
    End Sub

End Class
''' <summary>
''' TScanRecords runs a query on a worker thread behind a small modal form whose button cancels it,
''' so the constructor blocks until the reader is ready or the run is aborted.
''' </summary>
Class TScanRecords
    Inherits class1
    Dim ff As New Form
    Dim tcon As SqlClient.SqlConnection
    Dim tcom As SqlClient.SqlCommand
    Public dr As SqlClient.SqlDataReader
    Public Sub New(ByVal SqlSt As String)
        tcon = New SqlClient.SqlConnection
        tcon.ConnectionString = getconstring(True)
        tcon.Open()
        Dim transaction As SqlClient.SqlTransaction
        transaction = tcon.BeginTransaction
        tcom = New SqlClient.SqlCommand(SqlSt, tcon, transaction)
        ' Value is in seconds.
        tcom.CommandTimeout = 200
        tcom.CommandText = SqlSt
        ThreadSQLCommand()
    End Sub
    Public Sub ThreadSQLCommand()
        ff.Width = 100
        ff.Height = 100
        Dim bb As New Button
        bb.Text = "انصراف"
        ff.Controls.Add(bb)
        bb.Left = 20
        bb.Top = 30
        Dim thr As New MyThread
        thr.MakeThread(ff, AddressOf TryThread, bb)
        ' Clicking the button programmatically once the dialog appears starts the query at once,
        ' and MyThread then turns the same button into the cancel control.
        AddHandler ff.Shown, Sub() bb.PerformClick()
        ff.ShowDialog()

    End Sub

    Public Sub TryThread()
        Try
            ' CloseConnection makes closing dr also close tcon, so whoever reads dr owns the
            ' connection.
            dr = tcom.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Threading.ThreadAbortException
            ' No reader exists after an abort, so the connection is closed here.
            tcon.Close()
        Finally
            ' Runs on success, error or abort; Close is marshalled to the UI thread that owns ff,
            ' and closing ends ShowDialog so the constructor returns.
            ff.BeginInvoke(New MethodInvoker(AddressOf ff.Close))
        End Try


    End Sub

End Class
''' <summary>
''' RecClass holds one row of a table, addressed by its code column, as parallel arrays where
''' Values(i) belongs to FieldDefs(i).
''' </summary>
Public Class RecClass
    Inherits class1
    Public FieldDefs() As FieldDef = Nothing
    Dim Values() As Object = Nothing
    Public TableName As String
    Public CodeRec As String
    Public FieldCount As Integer

    Public Sub New(ByVal tablename As String, Optional ByVal code As String = "")
        Me.TableName = tablename
        ReDim FieldDefs(MaxTableFields)
        FieldDefs = GetTableStruct(tablename)
        FieldCount = FieldDefs.Length
        If FieldCount = 0 Then
            FieldDefs = Nothing
            Values = Nothing
        Else
            ReDim Preserve FieldDefs(FieldCount - 1)
            ReDim Values(FieldCount - 1)
        End If
        ' CodeRec ends empty if no row has this code.
        If Not empty(code) Then
            CodeRec = code
            Read(code)
        End If
    End Sub

    Public Function Read(ByVal code As String) As Boolean
        If scan1record("select * from " & TableName & " where code=" & zstr(code), False) Then
            CodeRec = code
            For Each fd As FieldDef In FieldDefs
                SetField(fd.name, dr0(fd.name))
            Next
        Else : CodeRec = ""
        End If
        ' Called whether or not a row was found.
        scan1record("close", False)
        Return IIf(empty(CodeRec), False, True)
    End Function

    Public Function SetField(ByVal fieldname As String, ByVal value As Object) As Boolean
        Dim i As Integer
        ' Matching is exact after lowercasing the argument, so a stored field name with capitals
        ' never matches.
        fieldname = fieldname.ToLower
        For i = 0 To FieldCount - 1
            If FieldDefs(i).name = fieldname Then
                Values(i) = value
                Return True
            End If
        Next
        Return False
    End Function

    Public Function GetValue(ByVal fieldname As String) As Object
        Dim i As Integer
        fieldname = fieldname.ToLower
        For i = 0 To FieldCount - 1
            If FieldDefs(i).name = fieldname Then
                Return Values(i)
            End If
        Next
        ' Returned for an unknown name, so it cannot be told apart from a field whose value is
        ' Nothing.
        Return Nothing
    End Function

    Public Function Save(Optional ByVal table_name As String = "", Optional ByVal code As String = "") As Boolean
        TableName = IIf(empty(table_name), TableName, table_name)
        CodeRec = IIf(empty(code), CodeRec, code)
        ' Save only updates an existing row and returns False when the code is not found; it never
        ' inserts.
        If Not findrecord(TableName, "code", CodeRec) Then Return False
        Dim r As String = ""
        Dim i As Integer
        For i = 0 To FieldCount - 1
            ' For fields code, name (nvarchar) and qty, r becomes "name=" plus sstr of the name,
            ' then ",qty=" plus zstr of the qty; code itself is skipped.
            If FieldDefs(i).name <> "code" Then
                r &= IIf(r = "", "", ",") & FieldDefs(i).name & "="
                If FieldDefs(i).type = FieldType.nchar Or FieldDefs(i).type = FieldType.nvarchar Then
                    r &= sstr(Convert.ToString(Values(i)))
                Else
                    r &= zstr(Convert.ToString(Values(i)))
                End If
            End If
        Next
        If Not empty(r) Then
            updaterecord(TableName, r, "code=" & zstr(CodeRec), False, False)
            Return True
        End If
        Return False
    End Function
End Class
''' <summary>
''' ProgressWindow shows a small modeless progress form and keeps the owner form disabled until
''' close is called.
''' </summary>
Public Class ProgressWindow
    Inherits class1
    Dim ff As New Form
    Dim pr As New ProgressBar
    Dim l As New Label
    Dim mainform As Form
    ''' <summary>
    ''' True while the window is open; the Closed handler clears it, so updatebar tells a loop the
    ''' user closed the window.
    ''' </summary>
    Dim cc As Boolean

    Sub New(ByVal myform As Form, ByVal maxp As Integer)
        pr.Maximum = maxp
        mainform = myform
        mainform.Enabled = False
        start()
        ff.RightToLeft = RightToLeft.No
    End Sub

    Private Sub start()
        SetForm(ff, FormBorderStyle.FixedToolWindow, Nothing, Nothing, False)
        ff.Text = ""
        cc = True
        AddHandler ff.Closed, Sub() cc = False
        ff.Controls.Add(pr)
        pr.Dock = DockStyle.Bottom
        l.Dock = DockStyle.Top
        ff.Controls.Add(l)
        ff.Height = pr.Height + l.Height + 20
        ff.Show()
    End Sub

    Function updatebar(Optional ByVal st As String = "", Optional ByVal inc As Integer = 1) As Boolean
        l.Text = st
        l.Update()
        ' The bar advances only while the result stays below Maximum; with Maximum 10, Value 9 and
        ' inc 1 it stays at 9.
        If pr.Value + inc < pr.Maximum Then pr.Value += inc
        pr.Update()
        Return cc
    End Function

    ''' <summary>
    ''' Must be called even after the user closed the window, since only this re-enables the owner
    ''' form.
    ''' </summary>
    Public Sub close()
        ff.Close()
        mainform.Enabled = True
        mainform.Focus()
    End Sub
End Class
