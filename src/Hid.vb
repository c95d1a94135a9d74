''' <summary>
''' hid.dll functions and the attributes and capabilities of the opened HID.
''' </summary>
Public Class Hid

    <StructLayout(LayoutKind.Sequential)>
    Public Structure HIDD_ATTRIBUTES
        ''' <summary>
        ''' HidD_GetAttributes expects Size to hold this structure's marshaled size before the call.
        ''' </summary>
        Public Size As Int32
        Public VendorID As UShort
        Public ProductID As UShort
        Public VersionNumber As UShort
    End Structure

    ''' <summary>
    ''' The members that are used; Size pads to the 64 bytes that HidP_GetCaps fills.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Size:=64)>
    Public Structure HIDP_CAPS
        ''' <summary>
        ''' Usage comes before UsagePage, matching the order of the native structure's first fields.
        ''' GetHidUsage depends on reading each value from the correct field.
        ''' </summary>
        Public Usage As UShort
        Public UsagePage As UShort
        Public InputReportByteLength As UShort
        Public OutputReportByteLength As UShort
    End Structure

    ''' <summary>
    ''' Status that HidP_GetCaps returns on success. GetDeviceCapabilities treats any other value as
    ''' a failure.
    ''' </summary>
    Const HIDP_STATUS_SUCCESS As Int32 = &H110000

    ''' <summary>
    ''' Public slots for callers to store results; no method shown here writes them.
    ''' </summary>
    Public DeviceAttributes As HIDD_ATTRIBUTES
    Public Capabilities As HIDP_CAPS

    <DllImport("hid.dll", SetLastError:=True)>
    Public Shared Sub HidD_GetHidGuid(ByRef HidGuid As Guid)
    End Sub

    <DllImport("hid.dll", SetLastError:=True)>
    Public Shared Function HidD_GetAttributes(ByVal HidDeviceObject As SafeFileHandle, ByRef Attributes As HIDD_ATTRIBUTES) As Boolean
    End Function

    ''' <summary>
    ''' The preparsed data is allocated by hid.dll and must be released with HidD_FreePreparsedData
    ''' once the capabilities are read.
    ''' </summary>
    <DllImport("hid.dll", SetLastError:=True)>
    Shared Function HidD_GetPreparsedData(ByVal HidDeviceObject As SafeFileHandle, ByRef PreparsedData As IntPtr) As Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)>
    Shared Function HidP_GetCaps(ByVal PreparsedData As IntPtr, ByRef Capabilities As HIDP_CAPS) As Int32
    End Function

    <DllImport("hid.dll", SetLastError:=True)>
    Shared Function HidD_FreePreparsedData(ByVal PreparsedData As IntPtr) As Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)>
    Shared Function HidD_GetNumInputBuffers(ByVal HidDeviceObject As SafeFileHandle, ByRef NumberBuffers As Int32) As Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)>
    Shared Function HidD_FlushQueue(ByVal HidDeviceObject As SafeFileHandle) As Boolean
    End Function

    ''' <summary>
    ''' Reads the device's capabilities from its preparsed data.
    ''' </summary>
    Public Function GetDeviceCapabilities(ByVal hidHandle As SafeFileHandle) As HIDP_CAPS
        Dim preparsedData As IntPtr
        Dim caps As New HIDP_CAPS
        ' If either step fails, the caller gets an all-zero HIDP_CAPS, so report lengths read as
        ' 0. The data is freed only when it was obtained.
        If HidD_GetPreparsedData(hidHandle, preparsedData) Then
            If HidP_GetCaps(preparsedData, caps) <> HIDP_STATUS_SUCCESS Then caps = New HIDP_CAPS
            HidD_FreePreparsedData(preparsedData)
        End If
        Return caps
    End Function

    ''' <summary>
    ''' The top-level usage as a word: "mouse" and "keyboard" for those of the Generic Desktop page.
    ''' </summary>
    Public Function GetHidUsage(ByVal MyCapabilities As HIDP_CAPS) As String
        ' Page and usage are packed into one number: Generic Desktop page 1 with usage 2 gives
        ' &H102 (mouse), and usage 6 gives &H106 (keyboard). UShort times Integer is computed as
        ' an Integer, so large vendor pages cannot overflow here; they fall to "device".
        Select Case MyCapabilities.UsagePage * 256 + MyCapabilities.Usage
            Case &H102
                Return "mouse"
            Case &H106
                Return "keyboard"
            Case Else
                Return "device"
        End Select
    End Function

    ''' <summary>
    ''' Returns False if the driver call fails. On success the count comes back through the ByRef
    ''' argument.
    ''' </summary>
    Public Function GetNumberOfInputBuffers(ByVal hidHandle As SafeFileHandle, ByRef numberOfInputBuffers As Int32) As Boolean
        Return HidD_GetNumInputBuffers(hidHandle, numberOfInputBuffers)
    End Function

    ''' <summary>
    ''' Discards the input reports already queued for the handle.
    ''' </summary>
    Public Function FlushQueue(ByVal hidHandle As SafeFileHandle) As Boolean
        Return HidD_FlushQueue(hidHandle)
    End Function

End Class
