Imports System.ComponentModel

''' <summary>
''' Runs ReadFromiOS on a BackgroundWorker and shows each report in the status label and the grid.
''' </summary>
Public Class MainForm

    Private reader As ReadFromiOS

    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        ' A blank UDID opens the first phone found.
        reader = New ReadFromiOS With {.udid = If(txtUDID.Text = "", Nothing, txtUDID.Text), .portnumber = nudPort.Value}
        ThreadHelperClass.SetEnabled(Me, btnStart, False)
        ThreadHelperClass.SetEnabled(Me, btnStop, True)
        BackgroundWorker1.RunWorkerAsync()
    End Sub

    Private Sub btnStop_Click(sender As Object, e As EventArgs) Handles btnStop.Click
        BackgroundWorker1.CancelAsync()
    End Sub

    Private Sub BackgroundWorker1_DoWork(sender As Object, e As DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        reader.ReadData(BackgroundWorker1, e)
    End Sub

    Private Sub BackgroundWorker1_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        Dim curState As ReadFromiOS.CurrentState = e.UserState
        ThreadHelperClass.SetText(Me, lblStatus, curState.strStateText)

        Dim dt As New DataTable
        dt.Columns.Add("Index", GetType(Integer))
        dt.Columns.Add("Name")
        dt.Columns.Add("Value")
        Dim fields = GetType(ReadFromiOS.HeadPoseStruct).GetFields()
        For i = 0 To fields.Length - 1
            dt.Rows.Add(i, fields(i).Name, fields(i).GetValue(curState.facepose))
        Next
        ThreadHelperClass.SetDatagrid(Me, dgvData, dt)
    End Sub

    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        ThreadHelperClass.SetEnabled(Me, btnStart, True)
        ThreadHelperClass.SetEnabled(Me, btnStop, False)
        If e.Error IsNot Nothing Then
            ThreadHelperClass.SetText(Me, lblStatus, e.Error.Message)
        End If
    End Sub
End Class
