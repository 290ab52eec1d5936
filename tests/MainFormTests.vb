Imports System.Threading.Tasks

Public Class MainFormTests

    <Fact>
    Public Sub ThreadHelperReachesTheFormFromAWorkerThread()
        Using form As New MainForm
            form.Show()
            Dim table As New DataTable
            table.Columns.Add("Index")
            table.Rows.Add("0")
            Task.Run(Sub()
                         ThreadHelperClass.SetText(form, form.lblStatus, "from worker")
                         ThreadHelperClass.SetEnabled(form, form.btnStop, True)
                         ThreadHelperClass.SetDatagrid(form, form.dgvData, table)
                     End Sub)
            Assert.True(WaitFor(Function() form.dgvData.DataSource Is table))
            Assert.Equal("from worker", form.lblStatus.Text)
            Assert.True(form.btnStop.Enabled)
            Assert.Equal(55, form.dgvData.Columns("Index").Width)
        End Using
    End Sub

    <Fact>
    Public Sub StartShowsFramesAndStopEnablesStart()
        StartPhone("1 0 7 1.5 2.5 3.5 4.5 5.5 6.5")
        Using form As New MainForm
            form.Show()
            form.nudPort.Value = PhonePort
            form.btnStart.PerformClick()
            Assert.False(form.btnStart.Enabled)
            Assert.True(WaitFor(Function() form.lblStatus.Text = "Receiving data from FacePoseApp (state = 1)"))
            Assert.True(WaitFor(Function() form.dgvData.RowCount >= 9 AndAlso form.dgvData.Rows(8).Cells("Value").Value = "6.5"))
            Assert.Equal("frame_number", form.dgvData.Rows(2).Cells("Name").Value)
            form.btnStop.PerformClick()
            Assert.True(WaitFor(Function() form.btnStart.Enabled))
            Assert.False(form.btnStop.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub UnknownPhoneShowsTheErrorAndEnablesStart()
        StartPhone("1 0 7 1.5 2.5 3.5 4.5 5.5 6.5")
        Using form As New MainForm
            form.Show()
            form.txtUDID.Text = "no-such-phone"
            form.nudPort.Value = PhonePort
            form.btnStart.PerformClick()
            Assert.True(WaitFor(Function() form.btnStart.Enabled))
            Assert.Equal("libimobiledevice error: NoDevice", form.lblStatus.Text)
        End Using
    End Sub
End Class
