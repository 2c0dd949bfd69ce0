''' <summary>
''' The Credits dialog that CreditsLink opens. OK closes it through its DialogResult.
''' </summary>
Public Class f2

End Class
