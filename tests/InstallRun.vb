<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program's code in folders of its own test and answers its modal windows in turn:
''' the install dialog ("OK", "Cancel", or "User" to pick Current User Only), then each message
''' box ("Yes", "No", "OK"). The message texts, the folder the dialog showed and the install log
''' are kept.
''' </summary>
Public MustInherit Class InstallRun
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own random folder under the temp path, and every other folder is
    ''' built inside it.
    ''' </summary>
    Protected ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Protected ReadOnly AddinFolder As String = Path.Combine(Root, "addin")
    Protected ReadOnly DataFolder As String = Path.Combine(AddinFolder, "data")
    Protected ReadOnly Kit As String = Path.Combine(Root, "kit")
    Protected ReadOnly Messages As New List(Of String)
    Protected ShownFolder As String
    Protected Log As String
    Private ReadOnly installers As New List(Of Process)

    Protected Sub New()
        Directory.CreateDirectory(DataFolder)
        Directory.CreateDirectory(Path.Combine(Kit, "data"))
        ' The folder settings are assigned through the type name, so all tests share them; this is
        ' why parallel test runs are switched off for the assembly.
        userAllForm.FolderAllData = Path.Combine(Root, "all")
        userAllForm.FolderUserData = Path.Combine(Root, "user")
        userAllForm.FolderExecutable = Kit
    End Sub

    Protected Function Manifest(ByVal usersFolder As String, ByVal fileName As String) As String
        Return Path.Combine(usersFolder, "Autodesk", "Revit", "Addins", "2014", fileName)
    End Function

    Protected Sub Lay(ByVal fileName As String, ByVal text As String)
        Directory.CreateDirectory(Path.GetDirectoryName(fileName))
        File.WriteAllText(fileName, text)
    End Sub

    Protected Sub Install(ByVal args As String(), ByVal ParamArray answers As String())
        Answer(Sub() userAllForm.Main(args), answers)
    End Sub

    ''' <summary>
    ''' The forms timer ticks on the UI thread while run shows modal windows, so each tick can
    ''' answer whichever window is open.
    ''' </summary>
    Protected Sub Answer(ByVal run As Action, ByVal ParamArray answers As String())
        Dim pending As New Queue(Of String)(answers)
        Dim handled As New HashSet(Of Form)
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick,
                Sub()
                    For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
                        ' HashSet.Add returns False for a form already handled, so a window that
                        ' is still closing is not answered twice.
                        If Not f.Visible OrElse Not handled.Add(f) Then Continue For
                        If TypeOf f Is ErrorLogForm Then
                            ' The log window's text is saved and the window closed without using
                            ' up a queued answer.
                            Log = CType(f, ErrorLogForm).TextBox1.Text
                            f.Close()
                            Continue For
                        End If
                        ' Once the queue is empty every further window gets "Cancel".
                        Dim reply As String = If(pending.Count > 0, pending.Dequeue, "Cancel")
                        If TypeOf f Is userAllForm Then
                            Dim dialog = CType(f, userAllForm)
                            If reply = "User" Then dialog.rbUser.Checked = True
                            ShownFolder = dialog.tbDir.Text
                            If reply = "Cancel" Then dialog.cmdCancel.PerformClick() Else dialog.cmdOK.PerformClick()
                        Else
                            ' The message text is read by reflection from the non-public
                            ' msgbox_text field.
                            Messages.Add(f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                            ' Setting DialogResult closes the modal form with the parsed reply,
                            ' for example "No" becomes DialogResult.No.
                            f.DialogResult = [Enum].Parse(GetType(DialogResult), reply)
                        End If
                    Next
                End Sub
            timer.Start()
            run()
        End Using
        ' Every queued answer must have been used, or the test fails.
        Assert.Empty(pending)
    End Sub

    ''' <summary>A copy of the system shell, named as an installer, idling in the kit folder.</summary>
    Protected Function StartInstaller(ByVal name As String) As String
        Dim program As String = Path.Combine(Kit, name)
        ' A copy of /bin/sh running "read line" with redirected input waits for a line that never
        ' comes, so it stays alive until Dispose.
        File.Copy("/bin/sh", program)
        installers.Add(Process.Start(New ProcessStartInfo(program, "-c ""read line""") With {.UseShellExecute = False, .RedirectStandardInput = True}))
        Return program
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The installer processes are killed before Root is deleted, because their program files
        ' live inside it.
        For Each p In installers
            p.Kill()
        Next
        Directory.Delete(Root, True)
    End Sub
End Class
