Imports System.IO
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices

''' <summary>
''' Tray form that polls one HID power supply. Polling timers call back on the UI thread, and the
''' read completion updates shared fields that the 500 ms tmrControl tick turns into display changes
''' and shutdown.
''' </summary>
Public Class frmUPS

#Region " Variables "
    '''--------------------------------------------------------------------
    Dim deviceNotificationHandle As IntPtr
    ''' <summary>
    ''' Set when the reopened handle is invalid, meaning Windows holds Input and Output reports for
    ''' this usage.
    ''' </summary>
    Dim exclusiveAccess As Boolean
    Dim fileStreamdevicedata As IO.FileStream
    Dim hidHandle As SafeFileHandle
    Dim hidUsage As String
    Dim myDeviceDetected As Boolean
    Dim myDevicePathName As String
    ''' <summary>
    ''' True from BeginRead until the completion callback finishes, so OnDataCollect never starts a
    ''' second overlapping read.
    ''' </summary>
    Dim transferInProgress As Boolean = False
    Dim writeHandle As SafeFileHandle
    Dim MyDebugging As New Debugging
    Dim MyDeviceManagement As New DeviceManagement
    Dim MyHid As New Hid
    ''' <summary>
    ''' Shared timers are created in Startup, so they are Nothing until the form has loaded.
    ''' </summary>
    Shared tmrReadTimeout As System.Timers.Timer
    Shared tmrContinuousDataCollect As System.Timers.Timer
    Friend FrmMy As frmUPS
    '''--------------------------------------------------------------------
#End Region
#Region " Constants THESE MUST BE MODIFIED FOR THE HID AND REPORTS USED!!!!!!!!!!!!!! "
    '''--------------------------------------------------------------------
    ' In addition to changing the constants, modify the code to add
    ' or remove form elements as needed for the HID's Input, output, and
    ' Feature reports.
    '''--------------------------------------------------------------------
    Const VENDOR_ID As String = "1FC9"
    ''' <summary>
    ''' Both IDs are hex strings parsed in FindTheHid: "1FC9" gives 8137 and "8028" gives 32808.
    ''' </summary>
    Const PRODUCT_ID As String = "8028"
    '''--------------------------------------------------------------------
#End Region
#Region " Enumerations "
    '''--------------------------------------------------------------------
    Enum Stati_sistema
        ''' <summary>
        ''' ND means no report has been read yet, or the last read failed.
        ''' </summary>
        ND = 0
        NON_ALIMENTATO = 1
        ALIMENTATO = 2
    End Enum
    '-----------------------------------------------------------------
    Const POWERED_CMD As String = "0"
    ''' <summary>
    ''' Incoming codes are compared with the second hex digit of each report byte. Outgoing commands
    ''' are decimal strings sent as one byte, for example "50" becomes 50 (&amp;H32) and "22"
    ''' becomes 22 (&amp;H16).
    ''' </summary>
    Const SHUTDOWN_CMD As String = "4"
    Const NOTPOWERED_CMD As String = "8"
    Const PC_OFF_CMD As String = "22"
    Const RELE_ON_CMD As String = "50"
    Public Stato As Stati_sistema
    Public Shutdown As Boolean
    ''' <summary>
    ''' Lets a user close really exit after a read failure, instead of hiding to the tray.
    ''' </summary>
    Public CloseFlag As Boolean

    '''--------------------------------------------------------------------
#End Region
#Region " Marshal to a form from a thread "
    Private Delegate Sub MarshalToForm(ByVal action As String, ByVal textToAdd As String)

#End Region

    Dim trayIcons As Icon()
    Dim DeviceDisconnected As Boolean = False
    ''' <summary>
    ''' Hides the window on the first poll only, so the app starts in the tray.
    ''' </summary>
    Dim Start_Flag As Boolean = True

#Region " Load_Form "

    Private Sub frmUPS_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Stato = Stati_sistema.ND
        Try
            ' Must be set before the first poll, because FindTheHid registers notifications on
            ' FrmMy.Handle.
            FrmMy = Me
            'Enables the user to change the display label and start an asynchronous read
            'from the HID.
            Startup()
            ' Startup must run first, because it creates this timer.
            tmrContinuousDataCollect.Start()
        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try
    End Sub
#End Region
#Region " ReadAndWriteToDevice "

    Private Sub ReadAndWriteToDevice()
        Try

            If Not (myDeviceDetected) Then

                If Start_Flag Then
                    Me.Hide()
                    Start_Flag = False
                End If
                myDeviceDetected = FindTheHid()
            End If

            If (myDeviceDetected) Then

                ' Repeated on every poll while powered, to keep the supply's relay active. The
                ' state used comes from the previous report.
                If Stato = Stati_sistema.ALIMENTATO Then
                    Send_Command(RELE_ON_CMD)
                End If

                ExchangeInputAndOutputReports()

            End If

        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try
    End Sub
#End Region
#Region " Send Command "

    Private Sub Send_Command(ByVal Command As String)

        Dim OutputReportArray() As Byte = Nothing

        Try

            Dim success As Boolean = False

            If Not (hidHandle.IsInvalid) Then
                If MyHid.Capabilities.OutputReportByteLength > 0 Then

                    ' Byte 0 is the report ID (0). Byte 1 carries the command, so the report must
                    ' be at least 2 bytes long.
                    Array.Resize(OutputReportArray, MyHid.Capabilities.OutputReportByteLength)
                    OutputReportArray(0) = 0
                    ' Convert.ToByte parses decimal, so a command above "255" would throw.
                    OutputReportArray(1) = Convert.ToByte(Command)

                    'Write an output report to the device.
                    If fileStreamdevicedata.CanWrite Then

                        fileStreamdevicedata.Write(OutputReportArray, 0, OutputReportArray.Length)
                        success = True

                    Else
                        CloseCommunications()
                        MsgBox("The attempt to read an Input report has failed.")
                    End If

                    If (success) Then
                    Else
                        CloseCommunications()
                        MsgBox("The attempt to write an Output report failed.")
                    End If
                Else
                    MsgBox("The HID doesn't have an Output report.")
                End If
            Else
                MsgBox("Invalid handle. The device is probably a system mouse or keyboard.")
                MsgBox("No attempt to write an Output report or read an Input report was made.")
            End If


        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try
    End Sub
#End Region
#Region " ExchangeInputAndOutputReports"

    Private Sub ExchangeInputAndOutputReports()
        Dim InputReportArray() As Byte = Nothing

        Try

            ' ------------------------------------------------------------
            ' ReadFile and WriteFile timeouts don't work with hid.dll
            ' Windows XP won't wait for the timeout periods before returning
            ' so the code times the return from ReadFile and WriteFile
            ' and then server these values.

            ' ReadFile and WriteFile will wait for the entire timeout
            ' under Windows 2000, XP  So, add extra time that depends on the USB polling
            ' interval in case the device NAKs the host during the first part of the poll cycle.
            ' ------------------------------------------------------------

            If Not (hidHandle.IsInvalid) Then

                ' Don't attempt to read an Input report if can't find an Input report.
                If (MyHid.Capabilities.InputReportByteLength > 0) Then

                    Array.Resize(InputReportArray, MyHid.Capabilities.InputReportByteLength)
                    ' Cleared only in GetInputReportData, so polls are skipped until the callback
                    ' has run.
                    transferInProgress = True
                    ' Start a timeout for detecting if the device is no longer responding.
                    tmrReadTimeout.Start()

                    If fileStreamdevicedata.CanRead Then

                        ' The buffer is passed as the state object so the callback can read it.
                        ' The callback runs on a pool thread, so it only sets fields and never
                        ' touches controls.
                        fileStreamdevicedata.BeginRead(InputReportArray, 0, InputReportArray.Length, New AsyncCallback(AddressOf GetInputReportData), InputReportArray)
                    Else
                        CloseCommunications()
                        MsgBox("The attempt to read an Input report has failed.")
                    End If
                    ' Returns without waiting. The result arrives in GetInputReportData.
                    Return
                Else
                    MsgBox("No attempt to read an Input report was made.")
                    MsgBox("The HID doesn't have an Input report.")
                End If
            Else
                MsgBox("Invalid handle. The device is probably a system mouse or keyboard.")
                MsgBox("No attempt to write an Output report or read an Input report was made.")

            End If

        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try

    End Sub
#End Region
#Region " GetInputReportData "
    Private Sub GetInputReportData(ByVal ar As IAsyncResult)
        Dim InputReportArray() As Byte = Nothing
        Dim stato_ingressi As String
        Try
            ' Retrieve the asynchronous state object containing the InputReportArray.
            InputReportArray = CType(ar.AsyncState, Byte())

            ' Complete the reading. 
            ' At this point, InputReportArray holds the data read from the device.
            fileStreamdevicedata.EndRead(ar)

            ' Stop the timeout timer.
            tmrReadTimeout.Stop()

            If (ar.IsCompleted) Then

                ' The end of a read was successful, so evaluate the bytes read.
                ' ------------------------------------------
                For I As Integer = 1 To UBound(InputReportArray) Step 1
                    stato_ingressi = String.Format("{0:X2} ", InputReportArray(I))
                    ' Only the low hex digit counts: &H04 or &H14 gives "4" (shutdown), &H18 gives
                    ' "8" (not powered), and any other digit, including "0", means powered.
                    If stato_ingressi(1) = SHUTDOWN_CMD Then
                        Stato = Stati_sistema.NON_ALIMENTATO
                        Shutdown = True
                    ElseIf stato_ingressi(1) = NOTPOWERED_CMD Then
                        Stato = Stati_sistema.NON_ALIMENTATO
                        Shutdown = False
                    Else
                        Stato = Stati_sistema.ALIMENTATO
                        Shutdown = False
                    End If
                Next I
            Else
                MsgBox("The attempt to read an Input report has failed.")
            End If

            ' Allow the continuous collection of data to resume.
            transferInProgress = False

        Catch ex As Exception
            ' Any failure while ending the read marks the device as lost. The next poll searches
            ' again, and the tick shows the disconnect message once.
            myDeviceDetected = False
            Stato = Stati_sistema.ND
            DeviceDisconnected = True
            CloseCommunications()
            tmrReadTimeout.Stop()
            transferInProgress = False
            If String.Equals(ex.Message, "Dispositivo non connesso.") Then
                Stato = Stati_sistema.ND
            End If
            CloseFlag = True

        End Try

    End Sub
#End Region
#Region " DisplayException"

    Public Shared Sub DisplayException(ByVal moduleName As String, ByVal e As Exception)
        Dim message As String
        Dim caption As String
        ' Create an error message.
        message = "Exception: " & e.Message + ControlChars.CrLf + "Module: " + moduleName + ControlChars.CrLf + "Method: " + e.TargetSite.Name
        caption = "Unexpected Exception"
        MessageBox.Show(message, caption, MessageBoxButtons.OK)
    End Sub

#End Region
#Region " FindTheHid "

    Private Function FindTheHid() As Boolean

        ' Room for up to 128 HID paths. The search loop runs until the device matches or all 128
        ' entries have been tried.
        Dim DevicePathName(127) As String
        Dim deviceFound As Boolean
        Dim hidGuid As Guid
        Dim InputReportArray() As Byte = Nothing
        Dim myProductID As Integer
        Dim myVendorID As Integer
        Dim OutputReportArray() As Byte = Nothing
        Dim Result As Boolean

        Try
            myDeviceDetected = False

            ' Convert the hexadecimal vendor and product ID strings to integers.
            myVendorID = Int32.Parse(VENDOR_ID, System.Globalization.NumberStyles.AllowHexSpecifier)
            myProductID = Int32.Parse(PRODUCT_ID, System.Globalization.NumberStyles.AllowHexSpecifier)

            'Get the device's HID Guid.
            Call Hid.HidD_GetHidGuid(hidGuid)

            'Fill an array with the device path names of all attached HIDs.
            deviceFound = MyDeviceManagement.FindDeviceFromGuid(hidGuid, DevicePathName)

            'If there is a match, get a handle to the first matching device.
            If (deviceFound) Then

                Dim MemberIndex As Integer = 0

                Do

                    'Get a handle to a device.
                    hidHandle = FileIO.CreateFile(DevicePathName(MemberIndex), 0, 3, IntPtr.Zero, 3, 0, 0)

                    If Not (hidHandle.IsInvalid) Then

                        'The returned handle is valid,
                        'so find out if this is the device we're looking for.

                        'Set the Size property of DeviceAttributes to the number of bytes in the structure.
                        MyHid.DeviceAttributes.Size = SizeOf(MyHid.DeviceAttributes)

                        'Retrieve the information from the device specified by the handle
                        'and return it in the defined structure.
                        Result = Hid.HidD_GetAttributes(hidHandle, MyHid.DeviceAttributes)

                        If (Result) Then

                            'Find out if the device matches the one we're looking for.
                            If (MyHid.DeviceAttributes.VendorID = myVendorID) And (MyHid.DeviceAttributes.ProductID = myProductID) Then

                                'It's the desired device.
                                myDeviceDetected = True
                                myDevicePathName = DevicePathName(MemberIndex)

                            Else
                                'It's not the desired device.
                                myDeviceDetected = False
                                hidHandle.Close()
                            End If
                        Else
                            'There was a problem in retrieving the information.
                            myDeviceDetected = False
                            hidHandle.Close()
                        End If

                    End If

                    ' Keep looking until we find the device or there are no devices left to examine.
                    MemberIndex = MemberIndex + 1
                Loop Until ((myDeviceDetected) Or (MemberIndex = DevicePathName.Length))
            End If

            If (myDeviceDetected) Then
                'The device was detected.
                'Register to receive notifications if the device is removed or attached.
                Result = MyDeviceManagement.RegisterForDeviceNotifications(myDevicePathName, FrmMy.Handle, hidGuid, deviceNotificationHandle)
                'Learn the capabilities of the device.
                MyHid.Capabilities = MyHid.GetDeviceCapabilities(hidHandle)

                If (Result) Then
                    'Find out if the device is a system mouse or keyboard.
                    hidUsage = MyHid.GetHidUsage(MyHid.Capabilities)

                    ' Get the number of input buffers allocated to the driver.
                    GetInputReportBufferSize()

                    'Get handles to use in requesting Input and Output reports.
                    hidHandle.Close()

                    ' Reopened with GENERIC_READ | GENERIC_WRITE (&HC0000000) for report transfer.
                    ' The earlier handle is closed first.
                    hidHandle = FileIO.CreateFile(myDevicePathName, &HC0000000UI, 3, IntPtr.Zero, 3, 0, 0)

                    If (hidHandle.IsInvalid) Then
                        'The device is a system mouse or keyboard.

                        exclusiveAccess = True
                        MsgBox("The device is a system " + hidUsage + ".")
                        MsgBox("Windows 2000 and Windows XP obtain exclusive access to Input and Output reports for this devices.")
                        MsgBox("Applications can access Feature reports only.")
                    Else

                        'Flush any waiting reports in case they were from a previous instance of the program.
                        If (MyHid.Capabilities.InputReportByteLength > 0) Then
                            Array.Resize(InputReportArray, MyHid.Capabilities.InputReportByteLength)
                            ' The buffer size matches one Input report. The stream exists only
                            ' when the device has Input reports, and Send_Command writes through
                            ' it too.
                            fileStreamdevicedata = New FileStream(hidHandle, FileAccess.ReadWrite, InputReportArray.Length, False)
                        End If

                        If (MyHid.Capabilities.OutputReportByteLength > 0) Then
                            Array.Resize(OutputReportArray, MyHid.Capabilities.OutputReportByteLength)
                        End If

                        ' Discards reports queued before this session.
                        MyHid.FlushQueue(hidHandle)

                    End If

                End If

            Else
                ' Stop and Start restart the 1000 ms interval before the next search.
                tmrContinuousDataCollect.Stop()
                tmrContinuousDataCollect.Start()
            End If

            FindTheHid = myDeviceDetected
        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try

    End Function
#End Region
#Region " CloseCommunications "

    Private Sub CloseCommunications()
        If Not fileStreamdevicedata Is Nothing Then
            fileStreamdevicedata.Close()
        End If

        ' Clearing myDeviceDetected below makes the next poll call FindTheHid again.
        If Not (hidHandle Is Nothing) And Not (hidHandle.IsInvalid) Then
            hidHandle.Close()
        End If

        myDeviceDetected = False

    End Sub
#End Region
#Region " GetInputReportBufferSize "
    Private Sub GetInputReportBufferSize()
        Dim NumberOfInputBuffers As Int32
        Try
            'Get the number of input buffers.

            MyHid.GetNumberOfInputBuffers(hidHandle, NumberOfInputBuffers)

        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try

    End Sub
#End Region
#Region " Startup "
    '''-----------------------------------------------------------------
    Private Sub Startup()
        Try
            MyHid = New Hid
            'Create a timer to use for starting asynchronous reads and setting the display.
            tmrContinuousDataCollect = New System.Timers.Timer(1000)
            AddHandler tmrContinuousDataCollect.Elapsed, AddressOf OnDataCollect
            tmrContinuousDataCollect.Stop()
            ' SynchronizingObject = Me runs Elapsed on the UI thread, so handlers may show message
            ' boxes and use the form.
            tmrContinuousDataCollect.SynchronizingObject = Me

            'Create a timer to alert the user if an attempt to read an Input report times out.
            tmrReadTimeout = New System.Timers.Timer(5000)
            AddHandler tmrReadTimeout.Elapsed, AddressOf OnReadTimeout
            tmrReadTimeout.SynchronizingObject = Me
            tmrReadTimeout.Stop()

        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try

    End Sub

    Private Sub RefreshDisplay()
        Try
            If Stato = Stati_sistema.NON_ALIMENTATO Then
                lblStato.BackColor = System.Drawing.Color.Red
                lblStato.Text = "Not Powered"
                ' Icons are embedded resources named with the root namespace prefix.
                NotifyIcon1.Icon = GetEmbeddedIcon("MIDATEC.IconDisconnected.ico")
                Me.Icon = GetEmbeddedIcon("MIDATEC.IconDisconnected.ico")

            ElseIf Stato = Stati_sistema.ALIMENTATO Then
                lblStato.BackColor = System.Drawing.Color.LightGreen
                lblStato.Text = "Powered"
                NotifyIcon1.Icon = GetEmbeddedIcon("MIDATEC.IconConnected.ico")
                Me.Icon = GetEmbeddedIcon("MIDATEC.IconConnected.ico")
            Else
                lblStato.BackColor = System.Drawing.Color.Yellow
                lblStato.Text = "NA"
                NotifyIcon1.Icon = GetEmbeddedIcon("MIDATEC.IconDisconnected.ico")
                Me.Icon = GetEmbeddedIcon("MIDATEC.IconDisconnected.ico")
            End If

            If DeviceDisconnected Then
                DeviceDisconnected = False
                ' Shown once per disconnect because the flag is cleared first. The form is brought
                ' back out of the tray.
                MsgBox("Device disconnected! Restart the application...", MsgBoxStyle.Critical, "Warning!")
                Me.Show()
            End If

        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try

    End Sub

    Private Sub OnDataCollect(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Try
            If Not (transferInProgress) Then
                ReadAndWriteToDevice()
            End If

        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try
    End Sub

    Private Sub OnReadTimeout(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)
        MsgBox("The attempt to read a report timed out.")
        CloseCommunications()
        tmrReadTimeout.Stop()
    End Sub
    Private Sub tmrControl_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrControl.Tick
        RefreshDisplay()
        ' Set by the read callback when the supply reports low power.
        If Shutdown Then
            ShutdownOS()
        End If
    End Sub

#End Region
#Region " ShutdownOS_Business_Rules "
    Private Sub ShutdownOS()
        ' Cleared first so the next 500 ms tick does not issue the command again. Polling stops so
        ' no more relay commands are sent.
        Shutdown = False
        tmrContinuousDataCollect.Stop()
        ' Forced shutdown after 1 second, closing applications without prompting.
        Shell("shutdown -s -t 001 -f")
    End Sub
#End Region

    Private Sub NotifyIcon1_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        Me.Show()
        Me.BringToFront()
    End Sub

    Private Sub frmUPS_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Closing by the user only hides to the tray unless a read failure has set CloseFlag. Any
        ' other close reason, such as Windows shutting down, tells a found supply the PC is going off.
        If e.CloseReason = CloseReason.UserClosing Then
            If Not (CloseFlag) Then
                e.Cancel = True
                Me.Hide()
                NotifyIcon1.Visible = True
            End If
        ElseIf myDeviceDetected Then
            Send_Command(PC_OFF_CMD)
        End If
    End Sub

    Public Function GetEmbeddedIcon(ByVal strName As String) As Icon
        '   Return the specified icon resource from this assembly's
        '   manifest.  The icon is stored as an embedded resource.
        Return New Icon(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(strName))
    End Function

End Class
