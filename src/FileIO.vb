''' <summary>
''' kernel32 file functions used to open HIDs.
''' </summary>
Public NotInheritable Class FileIO

    ''' <summary>
    ''' Returns a SafeFileHandle, so the handle is closed when the wrapper is disposed or finalized.
    ''' An invalid handle means the open failed.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Public Shared Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As UInteger, ByVal dwShareMode As Int32, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Int32, ByVal dwFlagsAndAttributes As Int32, ByVal hTemplateFile As IntPtr) As SafeFileHandle
    End Function

End Class
