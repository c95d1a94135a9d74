''' <summary>
''' Starts the program as GenericHid does, on a HID_DEVICES folder of the test's own, with the
''' stand-in shutdown command on PATH; closes it again on Dispose.
''' </summary>
Public Class RunningProgram
    Implements IDisposable

    Public ReadOnly Devices As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly Form As frmUPS
    ReadOnly ui As New Thread(Sub()
                                  Try
                                      GenericHid.Main()
                                  Catch failure As Exception
                                      startFailure = failure
                                  End Try
                              End Sub)
    Dim startFailure As Exception

    ''' <param name="devices">Pairs of a device file's name and its content.</param>
    Public Sub New(ByVal ParamArray devices() As String)
        Directory.CreateDirectory(Me.Devices)
        For i As Integer = 0 To devices.Length - 1 Step 2
            SetDevice(devices(i), devices(i + 1))
        Next
        Dim stubs As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(RunningProgram).Assembly.Location), "../../../../stubs"))
        If Not Environment.GetEnvironmentVariable("PATH").StartsWith(stubs) Then
            Environment.SetEnvironmentVariable("PATH", stubs & ":" & Environment.GetEnvironmentVariable("PATH"))
        End If
        Environment.SetEnvironmentVariable("HID_DEVICES", Me.Devices)
        Environment.SetEnvironmentVariable("SHUTDOWN_LOG", DeviceFile("shutdown.log"))
        GenericHid.FrmMy = Nothing
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ' Mono's flag that the first show has ended: a wait for Visible alone may end mid-show, or miss
        ' a window that a slow show lets the first poll hide at once.
        Dim shown As FieldInfo = GetType(Form).GetField("shown_raised", BindingFlags.NonPublic Or BindingFlags.Instance)
        WaitFor(Function() Not ui.IsAlive OrElse (GenericHid.FrmMy IsNot Nothing AndAlso CBool(shown.GetValue(GenericHid.FrmMy))))
        Assert.True(ui.IsAlive, "the program ended at its start: " & startFailure?.GetBaseException().Message)
        Form = GenericHid.FrmMy
    End Sub

    Public Function DeviceFile(ByVal name As String) As String
        Return Path.Combine(Devices, name)
    End Function

    Public Sub SetDevice(ByVal name As String, ByVal content As String)
        File.WriteAllText(DeviceFile(name), content)
    End Sub

    ''' <summary>
    ''' The lines of a file in the devices folder, none while it does not exist.
    ''' </summary>
    Public Function Lines(ByVal name As String) As String()
        Return If(File.Exists(DeviceFile(name)), File.ReadAllLines(DeviceFile(name)), New String() {})
    End Function

    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 10)
        Dim timeout As Date = Date.Now.AddSeconds(seconds)
        Do Until condition()
            Assert.True(Date.Now < timeout, "timed out waiting")
            Thread.Sleep(100)
        Loop
    End Sub

    Public Sub OnForm(ByVal action As Action)
        Form.Invoke(action)
    End Sub

    Public Function ProgramEnded() As Boolean
        Return ui.Join(5000)
    End Function

    ''' <summary>
    ''' Waits for the program's message box, closes it and gives its text.
    ''' </summary>
    Public Function CloseMessage(Optional ByVal seconds As Integer = 10) As String
        Dim text As String = Nothing
        WaitFor(Function()
                    OnForm(Sub()
                               Dim box As Form = Application.OpenForms.OfType(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
                               If box Is Nothing Then Return
                               text = CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                               box.Close()
                           End Sub)
                    Return text IsNot Nothing
                End Function, seconds)
        Return text
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The polling timers are shared, and would go on calling into the closed form.
        For Each name As String In {"tmrContinuousDataCollect", "tmrReadTimeout"}
            CType(GetType(frmUPS).GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Timers.Timer).Stop()
        Next
        If ui.IsAlive Then OnForm(Sub()
                                      Form.CloseFlag = True
                                      Form.Close()
                                  End Sub)
        ui.Join(5000)
        Directory.Delete(Devices, True)
    End Sub

End Class
