''' <summary>
''' Entry point that creates the frmUPS form, stores it in a shared field, and runs it as the
''' application's main window.
''' </summary>
Public Class GenericHid
    Friend Shared FrmMy As frmUPS

    <STAThread()> Public Shared Sub Main()

        FrmMy = New frmUPS
        Application.Run(FrmMy)
    End Sub

End Class
