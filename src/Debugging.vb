''' <summary>
''' Debugging helpers. frmUPS creates one; no member is called yet.
''' </summary>
Public Class Debugging
End Class
