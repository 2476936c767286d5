''' <summary>The rules and error paths the install jobs rest on, through the functions Main calls.</summary>
Public Class InstallRuleTests
    Inherits InstallRun

    <Fact>
    Public Sub LicenceIsFoundInSubfoldersAndReplacedOnlyByANewerCopy()
        ' With no licence anywhere in the kit folder, checkForLicense returns an empty string.
        Assert.Equal("", userAllForm.checkForLicense(DataFolder & "\"))
        ' The licence sits in a subfolder of Kit, which shows that subfolders are searched.
        Dim source As String = Path.Combine(Kit, "sub", "my_license.xml")
        Dim installed As String = Path.Combine(DataFolder, "my_license.xml")
        Lay(source, "new")
        File.WriteAllText(installed, "old")
        ' The source, dated 2020, is older than the installed copy from 2021, so it is left alone;
        ' after the source becomes 2022 it replaces the installed copy.
        File.SetLastWriteTime(source, #1/1/2020#)
        File.SetLastWriteTime(installed, #1/1/2021#)
        Assert.StartsWith("License file exists: ", userAllForm.checkForLicense(DataFolder & "\"))
        Assert.Equal("old", File.ReadAllText(installed))
        File.SetLastWriteTime(source, #1/1/2022#)
        Assert.StartsWith("License file updated: ", userAllForm.checkForLicense(DataFolder & "\"))
        Assert.Equal("new", File.ReadAllText(installed))
    End Sub

    <Fact>
    Public Sub DifferingDataFilesAreReplacedOnlyAfterOnePrompt()
        ' All four kit files get the same text and date; the installed copies are same-dated,
        ' older and newer, and new.txt has no installed copy.
        For Each name In {"new.txt", "same.txt", "older.txt", "newer.txt"}
            File.WriteAllText(Path.Combine(Kit, "data", name), "company")
            File.SetLastWriteTime(Path.Combine(Kit, "data", name), #1/1/2021#)
        Next
        For Each installed In {("same.txt", #1/1/2021#), ("older.txt", #1/1/2020#), ("newer.txt", #1/1/2022#)}
            File.WriteAllText(Path.Combine(DataFolder, installed.Item1), "mine")
            File.SetLastWriteTime(Path.Combine(DataFolder, installed.Item1), installed.Item2)
        Next
        Dim feedback As String = ""
        ' A single "No" answers the one prompt: new.txt is still copied, same.txt is reported up
        ' to date, and both differing files are kept.
        Answer(Sub() feedback = userAllForm.installDataFolderFiles(DataFolder & "\"), "No")
        Assert.Contains("Overwrite this and other differing files", Messages.Single)
        Assert.Contains("File copied: " & DataFolder & "\new.txt", feedback)
        Assert.Contains("File is up to date: ", feedback)
        Assert.Contains("File exists - not copied: " & DataFolder & "\older.txt", feedback)
        Assert.Contains("File exists - not copied: " & DataFolder & "\newer.txt", feedback)
        Assert.Equal("mine", File.ReadAllText(Path.Combine(DataFolder, "older.txt")))

        Messages.Clear()
        ' After "Yes" both differing files are replaced whether older or newer, the old text is
        ' kept as .bak, and the same-dated file is untouched.
        Answer(Sub() feedback = userAllForm.installDataFolderFiles(DataFolder & "\"), "Yes")
        Assert.Single(Messages)
        For Each name In {"older.txt", "newer.txt"}
            Assert.Equal("company", File.ReadAllText(Path.Combine(DataFolder, name)))
            Assert.Equal("mine", File.ReadAllText(Path.Combine(DataFolder, name & ".bak")))
        Next
        Assert.Equal("mine", File.ReadAllText(Path.Combine(DataFolder, "same.txt")))
    End Sub

    <Fact>
    Public Sub TrustructInstallerIsFoundWhenNoARUtilsInstallerRuns()
        ' Only a Trustruct-named installer runs, and getInstallProcess returns its full path.
        Dim program As String = StartInstaller("InstallTrustruct")
        Assert.Equal(program, userAllForm.getInstallProcess())
    End Sub

    <Fact>
    Public Sub ManifestWriteFailureIsShownAndReturnsFalse()
        Dim written As Boolean = True
        ' The "missing" folder does not exist, so the write fails, one message box is shown and
        ' writelog returns False.
        Answer(Sub() written = userAllForm.writelog("text", Path.Combine(Root, "missing", "x.addin")), "OK")
        Assert.False(written)
        Assert.Single(Messages)
    End Sub
End Class
