Imports System.Windows.Forms

''' <summary>
''' Routes control updates from worker threads onto the thread that owns the form.
''' </summary>
Public Class ThreadHelperClass

    Delegate Sub SetTextCallback(ByVal f As Form, ByVal ctrl As ToolStripStatusLabel, ByVal text As String)
    Delegate Sub SetEnabledCallback(ByVal f As Form, ByVal ctrl As Control, ByVal enable As Boolean)
    Delegate Sub SetDatagridCallback(ByVal f As Form, ByVal dg As DataGridView, ByVal dt As DataTable)

    ''' <summary>
    ''' Set text property in thread safe way
    ''' </summary>
    ''' <param name="form">Calling form</param>
    ''' <param name="ctrl">Control for modification</param>
    ''' <param name="text">Text to be set</param>
    ''' <remarks>ThreadHelperClass.SetText(Me, Control, "text")</remarks>
    Public Shared Sub SetText(ByVal form As Form, ByVal ctrl As ToolStripStatusLabel, ByVal text As String)
        ' InvokeRequired required compares the thread ID of the
        ' calling thread to the thread ID of the creating thread.
        ' If these threads are different, it returns true.
        If ctrl.GetCurrentParent.InvokeRequired Then
            ' ToolStripStatusLabel is not a Control, so the check above asks its parent strip.
            ' BeginInvoke does not wait; it re-enters SetText on the UI thread, where the check is
            ' false.
            Dim d As New SetTextCallback(AddressOf SetText)
            form.BeginInvoke(d, New Object() {form, ctrl, text})
        Else
            ctrl.Text = text
        End If
    End Sub


    Public Shared Sub SetEnabled(ByVal form As Form, ByVal ctrl As Control, ByVal enabled As Boolean)
        If ctrl.InvokeRequired Then
            Dim d As New SetEnabledCallback(AddressOf SetEnabled)
            form.BeginInvoke(d, New Object() {form, ctrl, enabled})
        Else
            ctrl.Enabled = enabled
        End If
    End Sub


    Public Shared Sub SetDatagrid(ByVal form As Form, ByVal dg As DataGridView, ByVal dt As DataTable)

        If dg.InvokeRequired Then
            Dim d As New SetDatagridCallback(AddressOf SetDatagrid)
            form.BeginInvoke(d, New Object() {form, dg, dt})
        Else
            dg.DataSource = dt
            dg.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            ' The table must contain a column named Index, because the lookup returns Nothing
            ' otherwise.
            dg.Columns("Index").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            dg.Columns("Index").Width = 55
        End If
    End Sub
End Class
