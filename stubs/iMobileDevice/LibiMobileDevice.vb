' Stands in for the iMobileDevice-net wrapper, which NuGet does not serve here: only the members that
' ReadFromiOS calls, each handed on through P/Invoke to Debian's libimobiledevice (libimobiledevice6).
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles

Public Class LibiMobileDevice
    Public Shared ReadOnly Instance As New LibiMobileDevice
    Public ReadOnly Property iDevice As New Global.iMobileDevice.iDevice.iDeviceApi
End Class

Namespace iDevice

    Public Enum iDeviceError
        Success = 0
        InvalidArg = -1
        UnknownError = -2
        NoDevice = -3
        NotEnoughData = -4
        SslError = -6
        Timeout = -7
    End Enum

    Public Module iDeviceErrorExtensions
        <Extension>
        Public Sub ThrowOnError(value As iDeviceError)
            If value <> iDeviceError.Success Then Throw New InvalidOperationException("libimobiledevice error: " & value.ToString())
        End Sub
    End Module

    Public Class iDeviceHandle
        Inherits SafeHandleZeroOrMinusOneIsInvalid
        Public Sub New()
            MyBase.New(True)
        End Sub
        Protected Overrides Function ReleaseHandle() As Boolean
            Return iDeviceApi.idevice_free(handle) = iDeviceError.Success
        End Function
    End Class

    ''' <summary>Owns nothing: its holder closes it with idevice_disconnect, so it is freed once.</summary>
    Public Class iDeviceConnectionHandle
        Inherits SafeHandleZeroOrMinusOneIsInvalid
        Public Sub New()
            MyBase.New(False)
        End Sub
        Protected Overrides Function ReleaseHandle() As Boolean
            Return True
        End Function
    End Class

    Public Class iDeviceApi
        Private Const LibraryName As String = "libimobiledevice-1.0.so.6"

        <DllImport(LibraryName)>
        Public Shared Function idevice_new(<Out> ByRef device As iDeviceHandle, udid As String) As iDeviceError
        End Function

        <DllImport(LibraryName)>
        Public Shared Function idevice_connect(device As iDeviceHandle, port As UShort, <Out> ByRef connection As iDeviceConnectionHandle) As iDeviceError
        End Function

        <DllImport(LibraryName)>
        Public Shared Function idevice_connection_receive_timeout(connection As iDeviceConnectionHandle, data As Byte(), len As UInteger, ByRef receivedBytes As UInteger, timeout As UInteger) As iDeviceError
        End Function

        <DllImport(LibraryName)>
        Public Shared Function idevice_disconnect(connection As IntPtr) As iDeviceError
        End Function

        <DllImport(LibraryName)>
        Friend Shared Function idevice_free(device As IntPtr) As iDeviceError
        End Function
    End Class
End Namespace
