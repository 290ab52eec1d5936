Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Helpers
    Friend Const PhonePort As Integer = 2345

    Friend Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>Points libusbmuxd at the phone stand-in, started here on a free port with these frames.</summary>
    Friend Sub StartPhone(ParamArray frames As String())
        Dim port = FreePort()
        Dim frameFile = Path.GetTempFileName()
        File.WriteAllLines(frameFile, frames)
        Dim phone As New Thread(Sub() Global.Phone.Program.Main({port.ToString(), "phone-1", PhonePort.ToString(), frameFile})) With {.IsBackground = True}
        phone.Start()
        Thread.Sleep(500)
        Environment.SetEnvironmentVariable("USBMUXD_SOCKET_ADDRESS", "127.0.0.1:" & port)
    End Sub

    ''' <summary>Starts the phone stand-in as a process of its own, which a test can end, and points libusbmuxd at it.</summary>
    Friend Function StartPhoneProcess(frames As String) As Process
        Dim port = FreePort()
        Dim frameFile = Path.GetTempFileName()
        File.WriteAllText(frameFile, frames)
        StartPhoneProcess = Process.Start("mono", String.Join(" ", GetType(Global.Phone.Program).Assembly.Location, port, "phone-1", PhonePort, frameFile))
        Thread.Sleep(2000)
        Environment.SetEnvironmentVariable("USBMUXD_SOCKET_ADDRESS", "127.0.0.1:" & port)
    End Function

    ''' <summary>Pumps window messages until the condition holds or 20 seconds pass.</summary>
    Friend Function WaitFor(condition As Func(Of Boolean)) As Boolean
        Dim deadline = DateTime.Now.AddSeconds(20)
        Do Until condition() OrElse DateTime.Now > deadline
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
        Return condition()
    End Function
End Module

''' <summary>Runs ReadData on a BackgroundWorker as the main form does and keeps what it reports.</summary>
Friend Class ReaderRun
    Friend ReadOnly Texts As New ConcurrentQueue(Of String)
    Friend ReadOnly Poses As New ConcurrentQueue(Of ReadFromiOS.HeadPoseStruct)
    Friend Result As RunWorkerCompletedEventArgs
    Private ReadOnly worker As New BackgroundWorker With {.WorkerReportsProgress = True, .WorkerSupportsCancellation = True}

    Friend Sub New(udid As String, port As Integer)
        Dim reader As New ReadFromiOS With {.udid = udid, .portnumber = port}
        AddHandler worker.DoWork, Sub(sender, e) reader.ReadData(worker, e)
        AddHandler worker.ProgressChanged, Sub(sender, e)
                                               Dim state As ReadFromiOS.CurrentState = e.UserState
                                               Poses.Enqueue(state.facepose)
                                               Texts.Enqueue(state.strStateText)
                                           End Sub
        AddHandler worker.RunWorkerCompleted, Sub(sender, e) Result = e
        worker.RunWorkerAsync()
    End Sub

    Friend Function Cancel() As RunWorkerCompletedEventArgs
        worker.CancelAsync()
        Assert.True(WaitFor(Function() Result IsNot Nothing))
        Return Result
    End Function
End Class
