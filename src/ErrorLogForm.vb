''' <summary>
''' Form type the tests treat as the install log window, reading its TextBox1 text.
''' </summary>
Public Class ErrorLogForm

End Class
