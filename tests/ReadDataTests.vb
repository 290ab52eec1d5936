Imports System.IO.MemoryMappedFiles
Imports System.Text

Public Class ReadDataTests
    Private Const Receiving As String = "Receiving data from FacePoseApp (state = 1)"

    <Fact>
    Public Sub FramesReachReportsAndMaps()
        StartPhone("1 0 7 1.5 2.5 3.5 4.5 5.5 6.5")
        Dim run As New ReaderRun(Nothing, PhonePort)
        Assert.True(WaitFor(Function() run.Texts.Contains(Receiving)))
        Assert.Contains(run.Poses, Function(p) p.frame_number = 7 AndAlso p.headpose_yaw = 3.5F)

        Assert.Equal(7UI, MappedPose().frame_number)
        Assert.Equal(6.5F, MappedPose().headpose_z)
        Assert.Equal(Receiving, MappedText())
        Assert.True(run.Cancel().Cancelled)
    End Sub

    Private Shared Function MappedPose() As ReadFromiOS.HeadPoseStruct
        Using map = MemoryMappedFile.OpenExisting("iOSUSBMap"), view = map.CreateViewAccessor()
            view.Read(0, MappedPose)
        End Using
    End Function

    Private Shared Function MappedText() As String
        Using map = MemoryMappedFile.OpenExisting("iOSUSBStateMap"), view = map.CreateViewAccessor()
            Dim text(view.ReadInt32(0) - 1) As Byte
            view.ReadArray(4, text, 0, text.Length)
            Return Encoding.ASCII.GetString(text)
        End Using
    End Function

    <Fact>
    Public Sub Command900EndsTheSessionAndReconnects()
        StartPhone("1 0 1 0 0 0 0 0 0", "1 900 2 0 0 0 0 0 0")
        Dim run As New ReaderRun(Nothing, PhonePort)
        ' After the session ends with state 0, the next connection starts again from frame 1.
        Assert.True(WaitFor(Function() run.Poses.SkipWhile(Function(p) Not (p.command = 900 AndAlso p.state = 0)).Any(Function(p) p.frame_number = 1)))
        Assert.True(run.Cancel().Cancelled)

        ' A phone that closes the connection: state 0, then the next phone's frames.
        Dim phone = StartPhoneProcess("1 0 3 0 0 0 0 0 0")
        run = New ReaderRun(Nothing, PhonePort)
        Assert.True(WaitFor(Function() run.Poses.Any(Function(p) p.frame_number = 3)))
        phone.Kill()
        StartPhone("1 0 4 0 0 0 0 0 0")
        Assert.True(WaitFor(Function() run.Poses.SkipWhile(Function(p) p.state <> 0).Any(Function(p) p.frame_number = 4)))
        Assert.True(run.Cancel().Cancelled)
    End Sub

    <Fact>
    Public Sub EmptyReadsLoseTheConnectionAndCancelStillStops()
        StartPhone("1 0 1 0 0 0 0 0 0")
        Dim run As New ReaderRun(Nothing, PhonePort)
        Assert.True(WaitFor(Function() run.Texts.Contains("Connection lost (no data)")))
        Assert.Equal(0UI, run.Poses.Last().state)
        Assert.Equal(0UI, MappedPose().state)
        Assert.Equal("Connection lost (no data)", MappedText())
        Assert.True(run.Cancel().Cancelled)
    End Sub

    <Fact>
    Public Sub ErrorPaths()
        ' No stand-in: nothing listens where libusbmuxd looks.
        Environment.SetEnvironmentVariable("USBMUXD_SOCKET_ADDRESS", "127.0.0.1:" & FreePort())
        Dim run As New ReaderRun(Nothing, PhonePort)
        Assert.True(WaitFor(Function() run.Result IsNot Nothing))
        Assert.NotNull(run.Result.Error)

        StartPhone("1 0 1 0 0 0 0 0 0")
        run = New ReaderRun("no-such-phone", PhonePort)
        Assert.True(WaitFor(Function() run.Result IsNot Nothing))
        Assert.NotNull(run.Result.Error)

        ' A refused port keeps re-connecting.
        run = New ReaderRun(Nothing, PhonePort + 1)
        Assert.True(WaitFor(Function() run.Texts.Where(Function(t) t = "Re-connecting to port: 2346").Count() >= 2))
        Assert.DoesNotContain(Receiving, run.Texts)
        Assert.True(run.Cancel().Cancelled)
    End Sub
End Class
