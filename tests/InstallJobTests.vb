''' <summary>One test a job of userAllForm.Main, run with the arguments the installer gives.</summary>
Public Class InstallJobTests
    Inherits InstallRun

    <Fact>
    Public Sub UsageListsTheFlagsAndWritesNothing()
        ' No answers are queued, so any dialog that appeared would be cancelled; the usage text
        ' still reaches Log because the log window is read without using an answer.
        Install({"/?"})
        Assert.Contains("/D:Install Directory - Must always be second item", Log)
        Assert.Contains("/T3", Log)
        Assert.False(Directory.Exists(userAllForm.FolderAllData))
    End Sub

    <Fact>
    Public Sub InstallForAllUsersWritesTheManifestAndShowsTheLogWithoutTheInstaller()
        ' The first "OK" accepts the install dialog with its default all-users choice, and the
        ' second dismisses the one message box, the missing-installer notice checked below.
        Install({"/V:2014", "/D:" & AddinFolder}, "OK", "OK")
        Dim written As String = Manifest(userAllForm.FolderAllData, "ARUtils2014.addin")
        Assert.Equal(userAllForm.FolderAllData & "\Autodesk\Revit\Addins\2014\", ShownFolder)
        ' The expected text is the generateAddin output plus the CRLF that the TextStream
        ' WriteLine appends.
        Assert.Equal(userAllForm.generateAddin("2014", AddinFolder & "\", "ARUtils") & vbCrLf, File.ReadAllText(written))
        Assert.Contains("ARUtils2014.addin created.", Log)
        Assert.StartsWith("Unable to find installer program.", Messages.Single)
        ' FolderAllData now names a file, so the Addins directory path beneath it cannot be
        ' created and the log reports the failure.
        userAllForm.FolderAllData = written
        Install({"/V:2014", "/D:" & AddinFolder}, "OK")
        Assert.Contains("Problems creating addIn directory.", Log)
    End Sub

    <Fact>
    Public Sub InstallForTheCurrentUserWritesTheManifestInTheUserFolder()
        ' "User" ticks rbUser before OK, so the manifest goes under FolderUserData and the
        ' all-users folder is never created.
        Install({"/V:2014", "/D:" & AddinFolder}, "User", "OK")
        Assert.Equal(userAllForm.FolderUserData & "\Autodesk\Revit\Addins\2014\", ShownFolder)
        Assert.True(File.Exists(Manifest(userAllForm.FolderUserData, "ARUtils2014.addin")))
        Assert.False(Directory.Exists(userAllForm.FolderAllData))
    End Sub

    <Fact>
    Public Sub CancelWritesNothing()
        ' Log stays Nothing, which shows the log window never opened after the cancel.
        Install({"/V:2014", "/D:" & AddinFolder}, "Cancel", "OK")
        Assert.StartsWith("Installation cancelled.", Messages.Single)
        Assert.Null(Log)
        Assert.False(Directory.Exists(userAllForm.FolderAllData))
    End Sub

    <Fact>
    Public Sub AnExistingManifestIsRewrittenOnlyAfterYes()
        Dim written As String = Manifest(userAllForm.FolderAllData, "ARUtils2014.addin")
        Lay(written, "old")
        ' The answers are OK to the dialog, "No" to the overwrite prompt and OK to the final
        ' message; the second run answers "Yes" instead, so the manifest is regenerated.
        Install({"/V:2014", "/D:" & AddinFolder}, "OK", "No", "OK")
        Assert.Contains("already exists. Overwrite?", Messages(0))
        Assert.Equal("old", File.ReadAllText(written))
        Assert.Contains("ARUtils2014.addin""unchanged.", Log)
        Install({"/V:2014", "/D:" & AddinFolder}, "OK", "Yes", "OK")
        Assert.Contains("<Name>ARUtils2014</Name>", File.ReadAllText(written))
    End Sub

    <Theory>
    <InlineData("/V:2012", "arutils.addin", "ArUtils", "5d9c4e00-0a10-4f4c-b803-4c70d6155ded", "ARUtils")>
    <InlineData("/T /V:2012", "TrustructNew2012.addin", "TrustructNew2012", "5d9c4e00-0a10-4f4c-b803-4c70d6155dff", "TrustructNew")>
    <InlineData("/T /V:2014", "TrustructNew2014.addin", "TrustructNew2014", "5d9c4e00-0a10-4f4c-b803-4c70d6155dff", "TrustructNew")>
    <InlineData("/T3 /V:2014", "Trustruct_V32014.addin", "Trustruct_V32014", "5d9c4e00-0a10-4f4c-b803-4c70d6155d03", "Trustruct_V3")>
    Public Sub ProductAndVersionNameTheManifest(flags As String, fileName As String, name As String, id As String, className As String)
        ' The flags are split on spaces, so "/T3 /V:2014" becomes two arguments; the words after
        ' /D end up joined to the directory with spaces, as the Assembly assertion shows.
        Install(flags.Split(" "c).Concat({"/D:" & AddinFolder, "two", "words"}).ToArray, "OK", "OK")
        ' The version is the last four characters of the flags, so "/T /V:2012" gives "2012".
        Dim version As String = flags.Substring(flags.Length - 4)
        Dim text As String = File.ReadAllText(Path.Combine(userAllForm.FolderAllData, "Autodesk", "Revit", "Addins", version, fileName))
        Assert.Contains("<Name>" & name & "</Name>", text)
        Assert.Contains("<Assembly>" & AddinFolder & " two words\" & name & ".dll</Assembly>", text)
        Assert.Contains("<AddInId>" & id & "</AddInId>", text)
        Assert.Contains("<FullClassName>" & className & ".Command</FullClassName>", text)
    End Sub

    <Fact>
    Public Sub ViewlisticFlagMarksTheDataFolder()
        ' /L leaves a viewlisticVP.inf marker in the data folder under the install directory.
        Install({"/L", "/V:2014", "/D:" & AddinFolder}, "OK", "OK")
        Assert.True(File.Exists(Path.Combine(DataFolder, "viewlisticVP.inf")))
    End Sub

    <Fact>
    Public Sub UninstallDeletesBothManifestsAndTheDataFiles()
        ' Both manifests and one data file are laid down, and the "keep" subfolder below checks
        ' that uninstall removes files but not folders.
        For Each written In {Manifest(userAllForm.FolderAllData, "ARUtils2014.addin"), Manifest(userAllForm.FolderUserData, "ARUtils2014.addin"), Path.Combine(DataFolder, "a.txt")}
            Lay(written, "x")
        Next
        Directory.CreateDirectory(Path.Combine(DataFolder, "keep"))
        Install({"/U", "/V:2014", "/D:" & AddinFolder})
        Assert.False(File.Exists(Manifest(userAllForm.FolderAllData, "ARUtils2014.addin")))
        Assert.False(File.Exists(Manifest(userAllForm.FolderUserData, "ARUtils2014.addin")))
        ' Only "keep" is left, so every file directly in the data folder was deleted.
        Assert.Equal({"keep"}, Directory.GetFileSystemEntries(DataFolder).Select(AddressOf Path.GetFileName))
        Assert.Contains("--- Deleted: ", Log)
        Directory.Delete(DataFolder, True)
        ' With the data folder already gone and /U given last, the log still names the data
        ' folder, so /U is recognised after /D as well.
        Install({"/V:2014", "/D:" & AddinFolder, "/U"})
        Assert.Contains("Deleting files from: " & AddinFolder & "\data", Log)
    End Sub

    <Fact>
    Public Sub TwoManifestsAskWhichToDelete()
        Dim userManifest As String = Manifest(userAllForm.FolderUserData, "ARUtils2014.addin")
        Lay(userManifest, "x")
        ' With a user manifest present and all users chosen, the two "No" answers keep the user
        ' file; in the second run two "Yes" answers delete it, and the all-users manifest is still
        ' written.
        Install({"/V:2014", "/D:" & AddinFolder}, "OK", "No", "No", "OK")
        Assert.Contains("Delete user addin file?", Messages(0))
        Assert.Contains("Multiple addin files.", Log)
        Assert.True(File.Exists(userManifest))
        Install({"/V:2014", "/D:" & AddinFolder}, "OK", "Yes", "Yes", "OK")
        Assert.False(File.Exists(userManifest))
        Assert.True(File.Exists(Manifest(userAllForm.FolderAllData, "ARUtils2014.addin")))
    End Sub

    <Fact>
    Public Sub InstallerFolderGivesTheLicenceAndDataFiles()
        File.WriteAllText(Path.Combine(Kit, "ARUtils_license.xml"), "licence")
        File.WriteAllText(Path.Combine(Kit, "data", "company.txt"), "company")
        ' A running process named InstallARUtils in Kit stands in for the installer; with
        ' FolderExecutable cleared, the licence and data files can only come from that process's
        ' folder.
        StartInstaller("InstallARUtils")
        userAllForm.FolderExecutable = ""
        ' One answer is enough, because no missing-installer box appears once the installer is
        ' found.
        Install({"/V:2014", "/D:" & AddinFolder}, "OK")
        Assert.Equal("licence", File.ReadAllText(Path.Combine(DataFolder, "ARUtils_license.xml")))
        Assert.Equal("company", File.ReadAllText(Path.Combine(DataFolder, "company.txt")))
        Assert.Contains("License file installed: ", Log)
        Assert.Contains("File copied: ", Log)
    End Sub
End Class
