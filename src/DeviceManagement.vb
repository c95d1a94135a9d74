''' <summary>
''' setupapi.dll and user32.dll functions that list the attached devices of an interface class and
''' register a window for their arrival and removal notices.
''' </summary>
Public Class DeviceManagement

    ''' <summary>
    ''' Device type written into the notification filter so that RegisterDeviceNotification matches
    ''' devices by the interface class GUID in dbcc_classguid.
    ''' </summary>
    Const DBT_DEVTYP_DEVICEINTERFACE As Int32 = 5
    ''' <summary>
    ''' Tells RegisterDeviceNotification that hRecipient is a window handle, so the notices arrive
    ''' as messages to that window.
    ''' </summary>
    Const DEVICE_NOTIFY_WINDOW_HANDLE As Int32 = 0
    ''' <summary>
    ''' Combined with DIGCF_DEVICEINTERFACE in FindDeviceFromGuid, so the set holds only devices
    ''' that are attached now and the GUID is read as an interface class rather than a setup class.
    ''' </summary>
    Const DIGCF_PRESENT As Int32 = 2
    Const DIGCF_DEVICEINTERFACE As Int32 = &H10

    <StructLayout(LayoutKind.Sequential)>
    Structure SP_DEVICE_INTERFACE_DATA
        ''' <summary>
        ''' FindDeviceFromGuid sets this to the structure's marshaled size before enumerating.
        ''' Because Reserved is pointer-sized, that size differs between 32-bit and 64-bit
        ''' processes.
        ''' </summary>
        Dim cbSize As Int32
        Dim InterfaceClassGuid As Guid
        Dim Flags As Int32
        Dim Reserved As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Structure DEV_BROADCAST_DEVICEINTERFACE
        Dim dbcc_size As Int32
        Dim dbcc_devicetype As Int32
        Dim dbcc_reserved As Int32
        Dim dbcc_classguid As Guid
        ''' <summary>
        ''' Takes one 16-bit slot where a device name would begin. The filter built in
        ''' RegisterForDeviceNotifications leaves it zero.
        ''' </summary>
        Dim dbcc_name As Int16
    End Structure

    <DllImport("setupapi.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Shared Function SetupDiGetClassDevs(ByRef ClassGuid As Guid, ByVal Enumerator As IntPtr, ByVal hwndParent As IntPtr, ByVal Flags As Int32) As IntPtr
    End Function

    ''' <summary>
    ''' DeviceInfoData is passed as IntPtr.Zero so the enumeration covers every device in the set.
    ''' It returns False once MemberIndex passes the last interface, and the loop in
    ''' FindDeviceFromGuid relies on that to stop.
    ''' </summary>
    <DllImport("setupapi.dll", SetLastError:=True)>
    Shared Function SetupDiEnumDeviceInterfaces(ByVal DeviceInfoSet As IntPtr, ByVal DeviceInfoData As IntPtr, ByRef InterfaceClassGuid As Guid, ByVal MemberIndex As Int32, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Boolean
    End Function

    ''' <summary>
    ''' Called twice for each interface: first with no buffer and size 0 to learn RequiredSize, then
    ''' with a buffer of that size.
    ''' </summary>
    <DllImport("setupapi.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Shared Function SetupDiGetDeviceInterfaceDetail(ByVal DeviceInfoSet As IntPtr, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, ByVal DeviceInterfaceDetailData As IntPtr, ByVal DeviceInterfaceDetailDataSize As Int32, ByRef RequiredSize As Int32, ByVal DeviceInfoData As IntPtr) As Boolean
    End Function

    <DllImport("setupapi.dll", SetLastError:=True)>
    Shared Function SetupDiDestroyDeviceInfoList(ByVal DeviceInfoSet As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Shared Function RegisterDeviceNotification(ByVal hRecipient As IntPtr, ByVal NotificationFilter As IntPtr, ByVal Flags As Int32) As IntPtr
    End Function

    ''' <summary>
    ''' Fills devicePathName with the paths of the present devices of the class, as many as it
    ''' holds, and says whether there was any.
    ''' </summary>
    Public Function FindDeviceFromGuid(ByVal myGuid As Guid, ByRef devicePathName() As String) As Boolean
        Dim deviceFound As Boolean = False
        Dim memberIndex As Int32 = 0
        Dim interfaceData As New SP_DEVICE_INTERFACE_DATA
        interfaceData.cbSize = Marshal.SizeOf(interfaceData)
        Dim deviceInfoSet As IntPtr = SetupDiGetClassDevs(myGuid, IntPtr.Zero, IntPtr.Zero, DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE)

        ' Stops at the first index with no interface, or when the array is full. With a 2-element
        ' array, at most the first two paths are stored. A slot whose detail call fails keeps its
        ' previous value.
        Do While memberIndex < devicePathName.Length AndAlso SetupDiEnumDeviceInterfaces(deviceInfoSet, IntPtr.Zero, myGuid, memberIndex, interfaceData)
            Dim bufferSize As Int32 = 0
            ' The first call only learns the size of the detail data.
            SetupDiGetDeviceInterfaceDetail(deviceInfoSet, interfaceData, IntPtr.Zero, 0, bufferSize, IntPtr.Zero)
            Dim detailData As IntPtr = Marshal.AllocHGlobal(bufferSize)
            ' cbSize of SP_DEVICE_INTERFACE_DETAIL_DATA; DevicePath follows it at offset 4.
            Marshal.WriteInt32(detailData, If(IntPtr.Size = 4, 4 + Marshal.SystemDefaultCharSize, 8))
            If SetupDiGetDeviceInterfaceDetail(deviceInfoSet, interfaceData, detailData, bufferSize, bufferSize, IntPtr.Zero) Then
                ' The null-terminated path starts right after the 4-byte cbSize.
                devicePathName(memberIndex) = Marshal.PtrToStringAuto(New IntPtr(detailData.ToInt64() + 4))
                deviceFound = True
            End If
            ' Freed on every pass, whether or not the detail call succeeded.
            Marshal.FreeHGlobal(detailData)
            ' The index advances even after a failed detail call, so slot n always belongs to
            ' interface n.
            memberIndex += 1
        Loop

        ' Releases the set that SetupDiGetClassDevs created, once no more detail calls are made.
        SetupDiDestroyDeviceInfoList(deviceInfoSet)
        Return deviceFound
    End Function

    ''' <summary>
    ''' Registers formHandle for arrival and removal notices of the devices of classGuid.
    ''' </summary>
    Public Function RegisterForDeviceNotifications(ByVal devicePathName As String, ByVal formHandle As IntPtr, ByVal classGuid As Guid, ByRef deviceNotificationHandle As IntPtr) As Boolean
        Dim filter As New DEV_BROADCAST_DEVICEINTERFACE
        Dim size As Int32 = Marshal.SizeOf(filter)
        ' The API checks dbcc_size against the structure it expects, so this must be the marshaled
        ' size.
        filter.dbcc_size = size
        filter.dbcc_devicetype = DBT_DEVTYP_DEVICEINTERFACE
        filter.dbcc_classguid = classGuid
        ' RegisterDeviceNotification takes the filter by pointer, so the structure is copied into
        ' unmanaged memory first.
        Dim buffer As IntPtr = Marshal.AllocHGlobal(size)
        Marshal.StructureToPtr(filter, buffer, False)
        deviceNotificationHandle = RegisterDeviceNotification(formHandle, buffer, DEVICE_NOTIFY_WINDOW_HANDLE)
        Marshal.FreeHGlobal(buffer)
        ' A zero handle means registration failed. The handle is also returned through the ByRef
        ' parameter for the caller to keep.
        Return deviceNotificationHandle <> IntPtr.Zero
    End Function

End Class
