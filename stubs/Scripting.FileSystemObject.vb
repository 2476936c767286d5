' Stand-in for the COM class Scripting.FileSystemObject, which is not there without Windows.
' CreateObject("Scripting.FileSystemObject") finds it by its ProgId. It holds only the members
' writelog calls: CreateTextFile, and WriteLine and Close of the text stream it returns.
Namespace Global.Scripting

    <System.Runtime.InteropServices.ProgId("Scripting.FileSystemObject")> _
    Public Class FileSystemObject
        Public Function CreateTextFile(ByVal fileName As String, Optional ByVal overwrite As Boolean = True) As TextStream
            Dim mode As IO.FileMode = If(overwrite, IO.FileMode.Create, IO.FileMode.CreateNew)
            Return New TextStream(New IO.StreamWriter(New IO.FileStream(fileName, mode), New Text.UTF8Encoding(False)))
        End Function
    End Class

    Public Class TextStream
        Private ReadOnly writer As IO.StreamWriter

        Public Sub New(ByVal writer As IO.StreamWriter)
            Me.writer = writer
            writer.NewLine = vbCrLf
        End Sub

        Public Sub WriteLine(ByVal text As String)
            writer.WriteLine(text)
        End Sub

        Public Sub Close()
            writer.Close()
        End Sub
    End Class

End Namespace
