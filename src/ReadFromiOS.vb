Imports System.IO
Imports System.ComponentModel
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports System.IO.MemoryMappedFiles
Imports iMobileDevice
Imports iMobileDevice.iDevice


''' <summary>
''' Polls the phone over USB on a BackgroundWorker thread and publishes the latest pose and status
''' text in two named shared-memory maps.
''' </summary>
Public Class ReadFromiOS

    Public portnumber As Integer
    Public udid As String

    Public Class CurrentState

        Public ReceivedBytes As Integer
        Public ReceivedMessagesTotal As Integer
        Public strStateText As String

        Public ptHeader As PeerTalkHeader
        Public facepose As HeadPoseStruct

    End Class

    ''' <summary>
    ''' 36 bytes: three UInt32 then six Singles. It is copied straight from the payload with no byte
    ''' swapping, so the phone must send it little-endian.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Public Structure HeadPoseStruct
        <FieldOffset(0)>
        Public state As UInt32
        <FieldOffset(4)>
        Public command As UInt32
        <FieldOffset(8)>
        Public frame_number As UInt32
        <FieldOffset(12)>
        Public headpose_pitch As Single
        <FieldOffset(16)>
        Public headpose_roll As Single
        <FieldOffset(20)>
        Public headpose_yaw As Single
        <FieldOffset(24)>
        Public headpose_x As Single
        <FieldOffset(28)>
        Public headpose_y As Single
        <FieldOffset(32)>
        Public headpose_z As Single

    End Structure


    ''' <summary>
    ''' 16 bytes on the wire, each field big-endian; GetHeaderFromBff swaps them.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Public Structure PeerTalkHeader
        <FieldOffset(0)>
        Public version As UInt32
        <FieldOffset(4)>
        Public type As UInt32
        <FieldOffset(8)>
        Public tag As UInt32
        <FieldOffset(12)>
        Public payloadSize As UInt32
    End Structure
    Public Sub ReadData(worker As BackgroundWorker, e As DoWorkEventArgs)

        Dim curState As New CurrentState
        ' Other processes open these maps by name, so the names and the 500-byte size must match
        ' on both sides.
        Dim mmf = createMapping("iOSUSBMap", 500)
        Dim mmva As MemoryMappedViewAccessor = mmf.CreateViewAccessor(0, 500)
        Dim mmfState = createMapping("iOSUSBStateMap", 500)
        Dim mmvaState As MemoryMappedViewAccessor = mmfState.CreateViewAccessor(0, 500)

        Dim blStarted As Boolean = False
        Dim [lib] = LibiMobileDevice.Instance.iDevice
        Dim phone As iDeviceHandle
        Try
            [lib].idevice_new(phone, udid).ThrowOnError()
        Catch
            ' The run ends here, so the maps made above are released with it.
            mmva.Dispose()
            mmvaState.Dispose()
            mmf.Dispose()
            mmfState.Dispose()
            Throw
        End Try


        curState.strStateText = "Connecting to port: " & portnumber
        worker.ReportProgress(0, curState)

        Dim connection As iDeviceConnectionHandle

        Dim ret As iDeviceError
        Dim bytes_read As UInt32 = 0
        Dim byteArrStream(0 To 500) As Byte
        Dim receiveFailures As UInt32 = 0

        Dim chValues() As Char

        Do

            If Not blStarted Then

                curState.strStateText = "Connection closed, waiting to re-connect"
                worker.ReportProgress(0, curState)

                ' State map layout: an Int32 character count at offset 0, then the characters from
                ' offset 4.
                chValues = curState.strStateText.ToCharArray
                mmvaState.Write(0, curState.strStateText.Length)
                For i = 0 To curState.strStateText.Length - 1
                    mmvaState.Write(i + 4, chValues(i))
                Next

                ' Paces reconnect attempts to one every two seconds.
                Threading.Thread.Sleep(2000)
                curState.strStateText = "Re-connecting to port: " & portnumber
                worker.ReportProgress(0, curState)

                'Connect or Reconnect
                ret = [lib].idevice_connect(phone, portnumber, connection)
                If ret = iDeviceError.Success Then
                    blStarted = True
                End If

                ' A zero return code alone does not count as connected; the handle must also be
                ' valid.
                If connection.IsInvalid Then
                    blStarted = False
                End If


            Else

                'receive the payload
                'expect the fullHeader length (the actual header + headpose struct length)
                bytes_read = 0
                ' Reads at most 500 bytes and waits up to 500 ms. The buffer holds 501 bytes, so a
                ' full read fits.
                ret = [lib].idevice_connection_receive_timeout(connection, byteArrStream, 500, bytes_read, 500)
                ' Any error but a timeout means that the phone closed the connection: as with
                ' command 900, the pose state drops to 0 and it re-connects.
                If ret <> iDeviceError.Success And ret <> iDeviceError.Timeout Then
                    blStarted = False
                    receiveFailures = 0
                    curState.facepose.state = 0
                    mmva.Write(0, curState.facepose)
                End If
                If bytes_read <= 0 Then
                    receiveFailures += 1
                    ' After more than 10 empty reads in a row the pose state drops to 0 in the
                    ' report and in the maps, but the connection is kept and reading continues.
                    If receiveFailures > 10 Then

                        curState.facepose.state = 0
                        curState.strStateText = "Connection lost (no data)"
                        mmva.Write(0, curState.facepose)
                        chValues = curState.strStateText.ToCharArray
                        mmvaState.Write(0, curState.strStateText.Length)
                        For i = 0 To curState.strStateText.Length - 1
                            mmvaState.Write(i + 4, chValues(i))
                        Next
                        worker.ReportProgress(0, curState)
                    End If

                    ' This skips the progress report below, unless a cancellation is pending, so
                    ' that a silent phone does not keep the worker from stopping.
                    If Not worker.CancellationPending Then Continue Do
                Else
                    receiveFailures = 0
                End If

                ' 16 + 36 = 52 bytes.
                Dim fullheaderLength As Integer = Marshal.SizeOf(curState.ptHeader) + Marshal.SizeOf(curState.facepose)
                ' With fewer than 16 bytes, the header and pose from the previous message are kept
                ' and published again; with fewer than 52, the pose is.
                If bytes_read >= 16 Then
                    'this is the peertalk header - part of data and receiving from iOS to Windows
                    curState.ptHeader = GetHeaderFromBff(byteArrStream)
                    If (curState.ptHeader.type = 100) And (curState.ptHeader.payloadSize >= 36) And (bytes_read >= fullheaderLength) Then
                        ' Copies 36 bytes from offset 16, buffer bytes 16 to 51.
                        curState.facepose = GetHeadPoseFromBff(byteArrStream)

                        curState.strStateText = "Receiving data from FacePoseApp (state = " & curState.facepose.state & ")"
                    End If

                End If
                ' Command 900 from the phone ends the session and returns to the reconnect branch.
                If curState.facepose.command = 900 Then
                    blStarted = False
                    receiveFailures = 0
                    curState.facepose.state = 0
                End If

                curState.ReceivedBytes = bytes_read

                mmva.Write(0, curState.facepose)

                chValues = curState.strStateText.ToCharArray
                mmvaState.Write(0, curState.strStateText.Length)
                For i = 0 To curState.strStateText.Length - 1
                    mmvaState.Write(i + 4, chValues(i))
                Next

            End If

            worker.ReportProgress(0, curState)

            If worker.CancellationPending Then
                mmva.Dispose()
                mmvaState.Dispose()
                mmf.Dispose()
                mmfState.Dispose()

                e.Cancel = True

                Exit Do
            End If

        Loop


        If Not connection.IsInvalid Then
            [lib].idevice_disconnect(connection.DangerousGetHandle)
        End If

    End Sub

    ''' <summary>
    ''' Reverses each field's bytes in place in the caller's buffer. Example: type bytes 00 00 00 64
    ''' become 64 00 00 00, which reads as 100. Every field is 4 bytes, so the order in which
    ''' GetFields returns them does not change the result.
    ''' </summary>
    Private Function GetHeaderFromBff(bff As Byte()) As PeerTalkHeader

        Dim header As New PeerTalkHeader
        Dim payloadPtr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(header))

        Dim offset As Integer = 0

        For Each field As System.Reflection.FieldInfo In GetType(PeerTalkHeader).GetFields
            Array.Reverse(bff, offset, Marshal.SizeOf(field.FieldType))
            offset += Marshal.SizeOf(field.FieldType)
        Next


        Marshal.Copy(bff, 0, payloadPtr, Marshal.SizeOf(header))
        header = Marshal.PtrToStructure(payloadPtr, GetType(PeerTalkHeader))
        Marshal.FreeHGlobal(payloadPtr)

        Return header

    End Function

    Private Function GetHeadPoseFromBff(bff() As Byte) As HeadPoseStruct
        Dim head As New HeadPoseStruct
        Dim payloadPtr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(head))


        Marshal.Copy(bff, Marshal.SizeOf(GetType(PeerTalkHeader)), payloadPtr, Marshal.SizeOf(head))

        head = Marshal.PtrToStructure(payloadPtr, GetType(HeadPoseStruct))
        Marshal.FreeHGlobal(payloadPtr)

        Return head

    End Function

    Private Function createMapping(ByVal name As String, ByVal size As Integer) As MemoryMappedFile

        Dim mmfs As New MemoryMappedFileSecurity()
        ' On Windows the current user gets full control and everyone else gets read-only access;
        ' Mono has no current user's SID and ignores the rules. CreateOrOpen reuses a map that
        ' already exists under this name.
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            mmfs.AddAccessRule(New AccessRule(Of MemoryMappedFileRights)(WindowsIdentity.GetCurrent().User, MemoryMappedFileRights.FullControl, AccessControlType.Allow))
            mmfs.AddAccessRule(New AccessRule(Of MemoryMappedFileRights)(New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing), MemoryMappedFileRights.Read, AccessControlType.Allow))
        End If
        Return MemoryMappedFile.CreateOrOpen(name, size, MemoryMappedFileAccess.ReadWrite, MemoryMappedFileOptions.None, mmfs, HandleInheritability.Inheritable)

    End Function

End Class
