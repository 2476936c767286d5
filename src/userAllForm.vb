' Installs or removes an add-in manifest for a host application from the command line, with a
' small dialog for choosing between an all-users and a current-user add-in folder. Main parses the
' flags, works out the manifest name and both possible manifest paths, and gets the target folder
' from the dialog, whose constructor and radio buttons fill it through update. It writes the XML
' from generateAddin with writelog and grants folder rights with FolderACL; on uninstall it
' deletes both manifests and the data files instead. When installing, it finds the running
' installer process to set the shared FolderExecutable, which checkForLicense and
' installDataFolderFiles read as their source folder, so it must be set before they run. Every
' step's outcome is added to one message shown at the end by errorLogBox.
Imports System.Environment
Imports System.IO
Imports System.Management
Imports System.Security.AccessControl

Public Class userAllForm

    ''' <summary>
    ''' A 32-bit process on 64-bit Windows receives the "(x86)" Program Files path, so removing that
    ''' suffix points the default install folder at the native Program Files folder.
    ''' </summary>
    Public Shared FolderProgfiles As String = (Environment.GetFolderPath(SpecialFolder.ProgramFiles)).Replace(" (x86)", "")
    Public Shared FolderUserData As String = (Environment.GetFolderPath(SpecialFolder.ApplicationData))
    Public Shared FolderAllData As String = (Environment.GetFolderPath(SpecialFolder.CommonApplicationData))
    ''' <summary>
    ''' Empty until Main sets it to the folder of the running installer executable; checkForLicense
    ''' and installDataFolderFiles both search under it.
    ''' </summary>
    Public Shared FolderExecutable As String = ""

#Region "Console - not for GUI"
    ''' <summary>
    ''' Entry point: the mode defaults to install for version 2012 of the ARUtils add-in in
    ''' FolderProgfiles\arutils\, and each flag overrides one of these defaults. Every outcome,
    ''' including failures, is appended to strMsg and shown once through errorLogBox, except the
    ''' help and cancel paths, which exit early.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main(CmdArgs() As String)
        Dim ver = "2012"
        Dim strMsg As String = ""

        Dim addinFolder As String = FolderProgfiles & "\arutils\"
        Dim ManifestFolder As String = ""
        Dim addinstr As String = "ARUtils"
        Dim trustruct As Boolean = False
        Dim trustruct3 As Boolean = False
        Dim viewlisticVP As Boolean = False
        Dim install As Boolean = True
        strMsg = strMsg & "ARUtils Install Program - Install / Unistall arutils.addin" & vbCrLf
        strMsg = strMsg & vbCrLf

        'first check the command line parameters - get the version, and any tru or vl flag.
        For cmd = 0 To CmdArgs.GetUpperBound(0)
            ' Help is shown at once and Main returns, so no install or uninstall happens when /?
            ' or -HELP is given, whatever other flags come with it.
            If CmdArgs(cmd).ToUpper = "/?" Or CmdArgs(cmd).ToUpper = "-HELP" Then
                'help output to console
                strMsg += "Usage: InstallAddin [/?] [/U] /V:[version] /D:[installDirectory]" & vbCrLf
                strMsg += "       /U      - Uninstall" & vbCrLf
                strMsg += "       /?      - This help" & vbCrLf
                strMsg += "       /V:version - Revit Version eg. 2012" & vbCrLf
                strMsg += "       /D:Install Directory - Must always be second item" & vbCrLf
                strMsg += "       /T      - TrustructNew Install" & vbCrLf
                strMsg += "       /T3      - Trustruct V3 Install" & vbCrLf
                strMsg += "       /L      - Viewlistic Install" & vbCrLf
                errorLogBox(strMsg, "Install Log", True)
                Exit Sub
            ElseIf CmdArgs(cmd).ToUpper = "/U" Or CmdArgs(cmd).ToUpper = "-UNINSTALL" Then
                install = False
            ElseIf CmdArgs(cmd).ToUpper = "/L" Or CmdArgs(cmd).ToUpper = "-VIEWLISTICVP" Then
                viewlisticVP = True
            ElseIf CmdArgs(cmd).ToLower.Contains("/v:") Then
                ' The three characters of the prefix are dropped, so "/V:2014" gives ver "2014",
                ' which is used in both the manifest name and the add-in folder path.
                ver = CmdArgs(cmd).Substring(3)
                strMsg = strMsg & "Revit version is " & ver & vbCrLf

            ElseIf CmdArgs(cmd).ToLower.Contains("/d:") Then
                'in case the installation directory contains a space - up to the next /x: entry, reconstruct the path
                addinFolder = CmdArgs(cmd).Substring(3)
                ' Joining only happens with three or more arguments. Every argument after /D: is
                ' appended with a space until a flag, one starting with "/" or containing "/e:".
                If CmdArgs.GetUpperBound(0) > 1 Then
                    For nextArg = cmd + 1 To CmdArgs.GetUpperBound(0)
                        If Not CmdArgs(nextArg).ToLower.Contains("/e:") And Not CmdArgs(nextArg).StartsWith("/") Then
                            addinFolder = addinFolder & " " & CmdArgs(nextArg)
                        Else
                            ' The outer Next then advances to the flag itself.
                            cmd = nextArg - 1
                            Exit For
                        End If
                    Next
                End If
            ElseIf CmdArgs(cmd).ToLower.Contains("/t3") Then
                ' The /t3 test must stay ahead of the plain /t test, because Contains("/t") is
                ' also true for "/t3" and would select the wrong product.
                trustruct3 = True
                addinstr = "Trustruct_V3"
            ElseIf CmdArgs(cmd).ToLower.Contains("/t") Then
                trustruct = True
                addinstr = "TrustructNew"

            End If
        Next

        strMsg = strMsg & vbCrLf


        ' Every later path is built by plain concatenation, such as addinFolder & "data", so the
        ' folder needs a trailing backslash: "C:\x" becomes "C:\x\" and "C:\x\data".
        If addinFolder.Last <> "\" Then addinFolder = addinFolder & "\"

        Dim currUser As String = SystemInformation.UserName
        Dim AddInName As String = ""

        'The .addin file name for arutils does NOT include a version number. For Tru add it because
        'it won't conflict with the arutils.addin namespace.
        If ver = "2012" And addinstr = "ARUtils" Then
            ' Only version 2012 of the default product gets an unnumbered name; any other case
            ' appends the version, so addinstr "ARUtils" with ver "2014" gives
            ' "ARUtils2014.addin".
            AddInName = "arutils.addin"
        Else
            AddInName = addinstr & ver & ".addin"
        End If
        Dim systemAddinFile As String = ""
        Dim userAddinFile As String = ""

        'check the OS so the right addin folder is determined. XP machines do not have a ProgramData folder.

        Dim objWMIService As ManagementObjectSearcher = New ManagementObjectSearcher("Select Name from Win32_OperatingSystem")
        ' The Name property of Win32_OperatingSystem holds the system caption, so an XP machine
        ' contains "xp"; if several objects come back, the last one wins.
        Dim objItems = objWMIService.Get()
        Dim operatingsys As String = ""
        For Each m As ManagementObject In objItems
            operatingsys = m("Name")
        Next

        strMsg = strMsg & "Operating system is: " & operatingsys & vbCrLf & vbCrLf

        If Not operatingsys.ToLower.Contains("xp") Then
            ' Both the all-users and the current-user paths are kept because uninstall and the
            ' duplicate check further down look at both, whichever one was chosen at install.
            systemAddinFile = FolderAllData & "\Autodesk\Revit\Addins\" & ver & "\" & AddInName
            userAddinFile = FolderUserData & "\Autodesk\Revit\Addins\" & ver & "\" & AddInName
        Else
            systemAddinFile = "C:\Documents and Settings\All Users\Application Data\Autodesk\REVIT\Addins\" & ver & "\" & AddInName
            userAddinFile = "C:\Documents and Settings\" & currUser & "\Application Data\Autodesk\Revit\Addins\" & ver & "\" & AddInName
        End If

        strMsg = strMsg & "Possible manifest folders are: " & vbCrLf & vbTab & systemAddinFile & vbCrLf & vbTab & userAddinFile & vbCrLf & vbCrLf

        If install Then
            'run either the users or all users form to allow user to install for current user or each user on machine
            Dim ufa = New userAllForm(currUser, ver, addinstr)
            ' update always ends the folder with a backslash, which the later ManifestFolder &
            ' AddInName concatenation depends on. When uninstalling, the dialog is skipped and
            ' ManifestFolder stays empty, since uninstall uses the two computed paths instead.
            If ufa.ShowDialog = DialogResult.OK Then ManifestFolder = ufa.tbDir.Text Else MsgBox("Installation cancelled. There is a sample .addin file in the " & addinstr & " install folder which could be installed manually.") : Exit Sub
        End If

        ' The XML is built in both modes, but it is written only when installing.
        Dim addinfile As String = generateAddin(ver, addinFolder, addinstr)

        If install Then

            ' A failure to create the manifest folder ends Main after showing the log, so neither
            ' the manifest nor the data files are installed.
            If Not Directory.Exists(ManifestFolder) Then
                Try
                    Directory.CreateDirectory(ManifestFolder)
                Catch ex As Exception
                    strMsg = strMsg & "Problems creating addIn directory." & ManifestFolder & vbCrLf & ex.Message & vbCrLf
                    errorLogBox(strMsg, "Install Log", True)
                    Exit Sub 'handled error so no need to return flag.
                End Try
            End If

            ' Starting at Yes means the file is written without a prompt when it does not exist yet.
            Dim response As Integer = MsgBoxResult.Yes
            ' MsgBox returns a MsgBoxResult, which is stored in the Integer and compared against
            ' MsgBoxResult.Yes below.
            If File.Exists(ManifestFolder & AddInName) Then response = MsgBox("ARUtils manifest file " & vbCrLf & vbCrLf & """" & ManifestFolder & AddInName & """" & vbCrLf & vbCrLf & " already exists. Overwrite?", MsgBoxStyle.YesNo)

            If response = MsgBoxResult.Yes Then
                Try
                    ' writelog deletes any existing file first, so choosing Yes fully replaces an
                    ' old manifest rather than appending to it.
                    If writelog(addinfile, ManifestFolder & AddInName) Then
                        strMsg = strMsg & ManifestFolder & AddInName & " created." & vbCrLf
                    Else
                        strMsg = strMsg & "FAILED creating " & ManifestFolder & AddInName & vbCrLf & vbCrLf
                    End If
                Catch ex As Exception
                    strMsg = strMsg & "Problems creating " & ManifestFolder & AddInName & vbCrLf & ex.Message & vbCrLf
                End Try
            Else
                strMsg = strMsg & ".addin file """ & ManifestFolder & AddInName & """unchanged." & vbCrLf
            End If

            Try
                ' Gives the local Users group full control of the data folder so non-admin
                ' sessions can write data files there; the call throws if the folder is missing,
                ' and that failure is only logged.
                FolderACL("Users", addinFolder & "data")
            Catch ex As Exception
                strMsg = strMsg & "Problems setting security for: " & addinFolder & "data" & vbCrLf & ex.Message + vbCrLf
            End Try

        Else
            ' Uninstall tries both locations independently, so a manifest left in either the
            ' all-users or the user folder is removed.
            If File.Exists(systemAddinFile) Then
                Try
                    File.Delete(systemAddinFile)
                    strMsg = strMsg & systemAddinFile & " deleted. A restart of Revit may be required." & vbCrLf & vbCrLf
                Catch ex As Exception
                    strMsg = strMsg & "Problems deleting " & systemAddinFile & vbCrLf & ex.Message & vbCrLf
                End Try
            End If


            If File.Exists(userAddinFile) Then
                Try
                    File.Delete(userAddinFile)
                    strMsg = strMsg & userAddinFile & " deleted. A restart of Revit may be required." & vbCrLf & vbCrLf
                Catch ex As Exception
                    strMsg = strMsg & "Problems deleting " & userAddinFile & vbCrLf & ex.Message & vbCrLf
                End Try
            End If

            strMsg = strMsg & "Deleting files from: " & addinFolder & "data" & vbCrLf & vbCrLf
            ' An empty array stands in for a missing data folder so the loop runs zero times
            ' instead of throwing; GetFiles lists only files directly in data, so subfolders are
            ' left in place.
            For Each f As String In If(Directory.Exists(addinFolder & "data"), Directory.GetFiles(addinFolder & "data"), {})
                Try
                    File.Delete(f)
                    strMsg = strMsg & "--- Deleted: " & f & vbCrLf
                Catch ex As Exception
                    strMsg = strMsg & "FAILED DELETION OF: " & f & vbCrLf & ex.Message & vbCrLf & vbCrLf
                End Try
            Next

        End If

        ' Runs after both install and uninstall, since writing to one location can leave an older
        ' manifest in the other; each manifest is offered for deletion in turn, user first.
        If File.Exists(systemAddinFile) And File.Exists(userAddinFile) Then
            Dim resp As Integer = MsgBox("You have both a system and a user .addin file for ARUtils. This will cause problems. Delete user addin file?", MsgBoxStyle.YesNo)
            If resp = MsgBoxResult.Yes Then
                Try
                    File.Delete(userAddinFile)
                    strMsg = strMsg & userAddinFile & " deleted. Restart Revit to finish." & vbCrLf & vbCrLf
                Catch ex As Exception
                    strMsg = strMsg & "Problems deleting " & userAddinFile & vbCrLf & ex.Message & vbCrLf
                End Try
            Else
                resp = MsgBox("Try to delete system .addin file?", MsgBoxStyle.YesNo)
                If resp = MsgBoxResult.Yes Then
                    Try
                        File.Delete(systemAddinFile)
                        strMsg = strMsg & systemAddinFile & " deleted. Restart Revit to finish." & vbCrLf & vbCrLf
                    Catch ex As Exception
                        strMsg = strMsg & "Problems deleting " & systemAddinFile & vbCrLf & ex.Message & vbCrLf
                    End Try
                Else
                    strMsg = strMsg & "Multiple addin files. Please rectify this before starting Revit." & vbCrLf & vbCrLf
                End If
            End If
        End If

        If install Then
            'IF install then install all the data file and the license file if it exists

            Dim datafolder As String = addinFolder & "data\"
            If viewlisticVP Then
                ' Creates an empty marker file in the data folder and closes the returned stream
                ' at once so the file is not left locked.
                File.Create(datafolder & "viewlisticVP.inf").Close()
            End If
            ' The installer process path is the only source for FolderExecutable, so when no
            ' matching process is found, both the license and the data file steps are skipped.
            Dim installProg As String = getInstallProcess("InstallARUtils")

            If installProg IsNot Nothing Then
                FolderExecutable = Path.GetDirectoryName(installProg)
                strMsg = strMsg & vbCrLf & checkForLicense(datafolder) & vbCrLf
                strMsg = strMsg & installDataFolderFiles(datafolder)
            End If


        End If


        strMsg = strMsg & vbCrLf
        errorLogBox(strMsg, "Install Log", True)
    End Sub

    ''' <summary>
    ''' Scans a single snapshot of running processes for a name containing pname, ignoring case; if
    ''' nothing matches and pname has no "Tru", it retries the same snapshot with "InstallTru", so
    ''' the default call makes at most two passes. Returns the full path of the first match's main
    ''' module, or Nothing after a message box.
    ''' </summary>
    Public Shared Function getInstallProcess(Optional ByVal pname As String = "InstallARUtils") As String
        Dim pList As Process() = Process.GetProcesses()
        Do
            For Each p As Process In pList
                If p.ProcessName.ToLower.Contains(pname.ToLower) Then 'general test for Arutils, Trustruct or Viewlistic install program
                    Return p.MainModule.FileName
                End If
            Next
            ' This exit condition is what ends the loop: after the second pass pname contains
            ' "Tru", and a caller's name that already contains "Tru" gets only one pass.
            If pname.Contains("Tru") Then Exit Do
            pname = "InstallTru"
        Loop
        MsgBox("Unable to find installer program. Must contain 'InstallARutils' as part of the installer name.")
        Return Nothing

    End Function

    ''' <summary>
    ''' Recursively searches FolderExecutable for "*license*.xml" and installs only the first match
    ''' into dataFolder. It copies the file if absent, replaces it if the source's last write time
    ''' is later, and otherwise leaves it. An empty string means no license was found.
    ''' </summary>
    Public Shared Function checkForLicense(ByVal dataFolder As String) As String
        Dim FeedBack As String
        Dim licFolder As String = FolderExecutable
        Dim files As FileInfo() = findfiles(licFolder, "*license*.xml", SearchOption.AllDirectories, False)
        ' findfiles returns Nothing when FolderExecutable does not exist, so both Nothing and an
        ' empty result mean no license work.
        If files Is Nothing OrElse files.Count = 0 Then Return ""
        Try
            If Not File.Exists(dataFolder & files(0).Name) Then
                File.Copy(files(0).FullName, dataFolder & files(0).Name)
                FeedBack = "License file installed: " & dataFolder & files(0).Name & vbCrLf
            Else
                Dim installedFile As FileInfo = findfiles(dataFolder, files(0).Name, SearchOption.AllDirectories, False).First
                ' compareFiles takes the source first, so FromFileIsNewer means the installer's
                ' copy is newer; for example, a source written a day after the installed file is
                ' deleted and copied again.
                If (userAllForm.compareFiles(files(0), installedFile) = fileDifference.FromFileIsNewer) Then
                    Try
                        File.Delete(installedFile.FullName)
                        File.Copy(files(0).FullName, dataFolder & files(0).Name)
                        FeedBack = "License file updated: " & dataFolder & files(0).Name & vbCrLf
                    Catch ex As Exception
                        FeedBack = "Failed license update: " & ex.Message & vbCrLf
                    End Try

                Else
                    FeedBack = "License file exists: " & dataFolder & files(0).Name & vbCrLf
                End If

            End If
        Catch ex As Exception
            FeedBack = "ERROR copying license file: " & ex.Message & vbCrLf
        End Try

        Return FeedBack
    End Function

    ''' <summary>
    ''' The install program (Trustruct, ARUtils or Viewlistic) copies the data folder it needs into
    ''' the executing folder. This routine scans the executing folder and copies all data files
    ''' it finds there into the \ARUtils\data\ etc. folder. Only new files are copied to be compatible
    ''' with other "data" files used or saved in those folders.
    ''' </summary>
    ''' <param name="dataFolder">This is the \ARUtils\data\ etc. in the other product or companies folder \data\ that the data files will be copied into </param>
    ''' <returns>Feedback about what has been done</returns>
    ''' <remarks></remarks>
    Public Shared Function installDataFolderFiles(ByVal dataFolder As String) As String
        ' Source files come from FolderExecutable\data and go to the top of dataFolder by name.
        ' Missing files are copied, and files with the same last write time are reported as up to
        ' date. The user is asked once, at the first differing file, whether to overwrite
        ' differing files, and a Yes applies to every such file after that.
        Dim programFolder As String = FolderExecutable
        Dim FeedBack As String = ""
        Dim fileAsBak As Boolean = False
        ' firstFile means the overwrite question has not been asked yet. fileAsBak becomes True
        ' only after a Yes, and from then on each differing file is backed up and replaced.
        Dim firstFile As Boolean = True

' After a Yes, control jumps back here and the whole list is read and walked again in backup mode.
' Lines already in FeedBack are kept, so files handled before the question are reported twice.
StartAgain:
        If Not Directory.Exists(programFolder + "\data") Then Return FeedBack
        Dim downFiles() As FileInfo = findfiles(programFolder + "\data", "*.*")
        For Each downFile In downFiles
            If Not File.Exists(dataFolder & downFile.Name) Then
                Try
                    File.Copy(downFile.FullName, dataFolder & downFile.Name)
                    FeedBack += "File copied: " & dataFolder & downFile.Name & vbCrLf
                Catch ex As Exception
                    FeedBack += "ERROR copying data file: " & downFile.Name & vbCrLf & ex.Message & vbCrLf
                    ' A failed copy ends the whole run and returns what has been reported so far,
                    ' so files later in the list are not tried.
                    Return FeedBack
                End Try
            Else
                ' The target is known to exist directly in dataFolder, so the recursive search
                ' finds at least one match to compare dates against.
                Dim installedFile As FileInfo = findfiles(dataFolder, downFile.Name, SearchOption.AllDirectories, False).First
                Dim fd As fileDifference = userAllForm.compareFiles(downFile, installedFile)
                If (fd = fileDifference.FilesAreIdentical) Then
                    'this is normal, only copy the file if the file sizes, and/or dates are different
                    FeedBack += "File is up to date: " & installedFile.FullName & vbCrLf

                Else
                    ' In backup mode any date difference triggers replacement, including when the
                    ' installed file is newer: an old .bak is deleted, the current file is renamed
                    ' to .bak, and the source is copied in.
                    If fileAsBak Then
                        Try
                            If File.Exists(dataFolder & downFile.Name & ".bak") Then File.Delete(dataFolder & downFile.Name & ".bak")
                            File.Move(dataFolder & downFile.Name, dataFolder & downFile.Name & ".bak")
                            FeedBack += "Moved file to backup: " & dataFolder & downFile.Name & ".bak" & vbCrLf
                            File.Copy(downFile.FullName, dataFolder & downFile.Name)
                            FeedBack += "File copied: " & dataFolder & downFile.Name & vbCrLf
                        Catch ex As Exception
                            FeedBack += "Failed to move file to backup: " & dataFolder & downFile.Name & vbCrLf & "ABORTED data file copy." & vbCrLf
                            Return FeedBack
                        End Try
                        Continue For
                    End If

                    If firstFile Then
                        Dim rslt As Integer
                        rslt = MsgBox("ARUtils - Company 'Data' file install" & vbCrLf & vbCrLf & _
                           "Target file exists and is different: " & fileDiffAsString(fd) & vbCrLf & vbCrLf & vbTab & _
                           dataFolder & downFile.Name & vbCrLf & vbCrLf & "Overwrite this and other differing files with company standard files?", MsgBoxStyle.YesNo)
                        ' A No answer falls through, and firstFile is cleared below, so later
                        ' differing files are skipped without asking again.
                        If rslt = MsgBoxResult.Yes Then fileAsBak = True : firstFile = False : GoTo StartAgain
                    End If
                    firstFile = False
                    FeedBack += "File exists - not copied: " & dataFolder & downFile.Name & vbCrLf

                End If
            End If
        Next

        Return FeedBack
    End Function

    ''' <summary>
    ''' The wording describes the installed (target) file: FromFileIsNewer, where the source is
    ''' newer, reads as "Target file is older".
    ''' </summary>
    Public Shared Function fileDiffAsString(ByVal fd As fileDifference) As String
        If fd = fileDifference.FilesAreIdentical Then Return "Files are Identical"
        If fd = fileDifference.FromFileIsNewer Then Return "Target file is older"
        If fd = fileDifference.ToFileIsNewer Then Return "Target file is newer"

    End Function
    ''' <summary>
    ''' Compares only LastWriteTime, with f1 as the source and f2 as the installed copy; size and
    ''' content are ignored, so two files with equal timestamps count as identical.
    ''' </summary>
    Public Shared Function compareFiles(ByVal f1 As FileInfo, ByVal f2 As FileInfo) As fileDifference
        If f1.LastWriteTime > f2.LastWriteTime Then Return fileDifference.FromFileIsNewer
        If f2.LastWriteTime > f1.LastWriteTime Then Return fileDifference.ToFileIsNewer
        Return fileDifference.FilesAreIdentical

    End Function
    ''' <summary>
    ''' The sign shows which side is newer: negative when the source (from) file is newer and
    ''' positive when the target (to) file is newer.
    ''' </summary>
    Public Enum fileDifference
        FromFileIsNewer = -1
        FilesAreIdentical = 0
        ToFileIsNewer = 1
    End Enum
    ''' <summary>
    ''' Returns Nothing when DirName does not exist, and otherwise the possibly empty array from
    ''' GetFiles, which searches subfolders by default; callers must check for Nothing before use.
    ''' </summary>
    Public Shared Function findfiles(ByVal DirName As String, SearchFor As String, Optional ByVal mySearchOp As IO.SearchOption = SearchOption.AllDirectories, Optional ByVal quiet As Boolean = False) As IO.FileInfo()

        If Not Directory.Exists(DirName) Then Return Nothing
        Dim di1 As New IO.DirectoryInfo(DirName)
        Dim filearray As FileInfo() = di1.GetFiles(SearchFor, mySearchOp)

        Return filearray

    End Function


    ''' <summary>
    ''' For ARUtils 2012 the name is "ArUtils" and the assembly path is folder &amp; "ArUtils.dll".
    ''' Otherwise it is e.g. "TrustructNew2014" with folder &amp; "TrustructNew2014.dll". Each
    ''' product keeps a fixed AddInId, which Revit uses to identify the add-in.
    ''' </summary>
    Public Shared Function generateAddin(ByVal ver As String, ByVal folder As String, ByVal addinstr As String) As String
        ' Builds the manifest XML in memory; the caller decides where and whether to write it.
        Dim resp As String = ""
        'write addin file
        Dim addinName As String = addinstr & ver
        ' Clearing ver for 2012 has no later effect in this method, since addinName is already
        ' set.
        If ver = "2012" And addinstr.ToLower.Contains("arutils") Then
            addinName = "ArUtils"
            ver = ""
        End If

        Dim addinID As String = "5d9c4e00-0a10-4f4c-b803-4c70d6155ded"
        Dim SystemAddInClass As String = "ARUtils"

        ' The add-in id and class name are chosen from addinstr, ignoring case: any name without
        ' "arutils" takes one of two branches depending on whether it contains "v3", and an
        ' "arutils" name changes only if it contains "vl".
        If Not addinstr.ToLower.Contains("arutils") Then
            If Not addinstr.ToLower.Contains("v3") Then
                addinID = "5d9c4e00-0a10-4f4c-b803-4c70d6155dff"
                SystemAddInClass = "TrustructNew"
            Else
                addinID = "5d9c4e00-0a10-4f4c-b803-4c70d6155d03"
                SystemAddInClass = "Trustruct_V3"
            End If
        Else
            If addinstr.ToLower.Contains("vl") Then
                addinID = "5d9c4e00-0a10-4f4c-b803-4c70d6155d03"
                SystemAddInClass = "ARUtils"
            End If
        End If
        ' folder must already end in a backslash, because the assembly path is folder directly
        ' followed by the add-in name and ".dll". The entry class is always the chosen class name
        ' plus ".Command".
        resp = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & "<RevitAddIns>" & vbCrLf &
            "<AddIn Type=""Application"">" & vbCrLf & "<Name>" & addinName & "</Name>" & vbCrLf &
            "<Assembly>" & folder & addinName & ".dll</Assembly>" & vbCrLf & "<AddInId>" & addinID & "</AddInId>" & vbCrLf &
            "<FullClassName>" & SystemAddInClass & ".Command</FullClassName>" & vbCrLf & "<VendorId>SYROFEN</VendorId>" & vbCrLf &
            "<VendorDescription>SYROFEN, www.addinvendor.example</VendorDescription>" & vbCrLf & "</AddIn>" & vbCrLf & "</RevitAddIns>" & vbCrLf
        Return resp
    End Function

    ''' <summary>
    ''' Writes mess to logfile through the COM FileSystemObject, replacing any existing file, and
    ''' returns True on success. Any exception shows its message and stack trace in a message box
    ''' and returns False instead of being passed to the caller.
    ''' </summary>
    Public Shared Function writelog(ByVal mess As String, Optional logfile As String = "") As Boolean
        Try
            If File.Exists(logfile) Then File.Delete(logfile)

            Dim fs As Object
            Dim srw As Object
            fs = CreateObject("Scripting.FileSystemObject")

            ' The True argument lets createtextfile overwrite an existing file, and writeline adds
            ' a line break after the text.
            srw = fs.createtextfile(logfile, True)
            srw.writeline(mess)
            srw.close()
            Return True
        Catch ex As Exception
            MsgBox(ex.Message + ex.StackTrace)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Grants accountName full control over folderPath with two rules: one that applies only to the
    ''' folder itself, and one that is passed down to its files and subfolders. Both are applied
    ''' together by a single SetAccessControl call, which throws if the folder does not exist.
    ''' </summary>
    Public Shared Sub FolderACL(ByVal accountName As String, ByVal folderPath As String)

        'ACL for a directory that is not inherited
        Dim inheritFlags As InheritanceFlags = Nothing
        Dim propFlags As PropagationFlags
        Dim rights As FileSystemRights = FileSystemRights.FullControl

        'Set inheritance flag to NONE so ACL directs into only this folder
        'We want to override the inherited permissions from the parents
        inheritFlags = InheritanceFlags.None
        propFlags = PropagationFlags.NoPropagateInherit
        Dim accessRule As FileSystemAccessRule = New FileSystemAccessRule(accountName, rights, inheritFlags, propFlags, AccessControlType.Allow)
        Dim d As DirectoryInfo = New DirectoryInfo(folderPath)
        Dim security As DirectorySecurity = d.GetAccessControl
        Dim modified As Boolean
        ' Set replaces any existing Allow rules for this account on the folder with this one,
        ' rather than adding to them.
        security.ModifyAccessRule(AccessControlModification.Set, accessRule, modified)


        'ACL for the children of the specified directory (files + subdirectories)
        inheritFlags = InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit
        ' InheritOnly keeps this second rule off the folder itself, so together with the first
        ' rule the folder and all of its children get full control without a duplicate entry on
        ' the folder.
        propFlags = PropagationFlags.InheritOnly
        Dim accessRuleChildren As FileSystemAccessRule = New FileSystemAccessRule(accountName, rights, inheritFlags, propFlags, AccessControlType.Allow)
        security.ModifyAccessRule(AccessControlModification.Add, accessRuleChildren, modified)

        'Set the new access settings.
        d.SetAccessControl(security)

    End Sub
    ''' <summary>
    ''' Reads the directory's security, removes the given rights for the account and control type
    ''' using a rule with no inheritance flags, and writes the result back; any error is shown in a
    ''' message box and not rethrown.
    ''' </summary>
    Function RemoveDirectorySecurity(ByVal FileName As String, ByVal Account As String, ByVal Rights As System.Security.AccessControl.FileSystemRights, ControlType As System.Security.AccessControl.AccessControlType)
        Try
            ' Get a DirectoryInfo object.
            Dim dInfo As New DirectoryInfo(FileName)

            ' Get a DirectorySecurity object that represents the 
            ' current security settings.
            Dim dSecurity As DirectorySecurity = dInfo.GetAccessControl()

            ' Remove the FileSystemAccessRule from the security settings.
            Dim AccessRule As New FileSystemAccessRule(Account, Rights, ControlType)
            dSecurity.RemoveAccessRule(AccessRule)

            ' Set the new access settings.
            dInfo.SetAccessControl(dSecurity)


        Catch ex As Exception
            MsgBox(ex.Message + vbCrLf + ex.StackTrace)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Recomputes the add-in folder for the chosen scope and the stored version and shows it in
    ''' tbDir, always ending with a backslash. The system is queried through WMI on every call; XP
    ''' machines use fixed Documents and Settings paths, and other systems use the special folders.
    ''' </summary>
    Private Function update()
        Dim folder As String = ""
        Dim operatingsys As String = ""
        Dim objWMIService As ManagementObjectSearcher = New ManagementObjectSearcher("Select Name from Win32_OperatingSystem")
        Dim objItems = objWMIService.Get()
        For Each m As ManagementObject In objItems
            operatingsys = m("Name")
        Next

        If Not operatingsys.ToLower.Contains("xp") Then
            If rbAll.Checked Then
                folder = FolderAllData & "\Autodesk\Revit\Addins\" & revVersion & "\"
            Else
                folder = FolderUserData & "\Autodesk\Revit\Addins\" & revVersion & "\"
            End If
        Else
            If rbAll.Checked Then
                folder = "C:\Documents and Settings\All Users\Application Data\Autodesk\REVIT\Addins\" & revVersion & "\"
            Else
                folder = "C:\Documents and Settings\" & currUser & "\Application Data\Autodesk\Revit\Addins\" & revVersion & "\"
            End If
        End If

        tbDir.Text = folder
    End Function

    ''' <summary>
    ''' Set by the constructor before its first update call, because update builds the folder path
    ''' from these two fields.
    ''' </summary>
    Dim revVersion As String = ""
    Dim currUser As String = ""

    ''' <summary>
    ''' Switching buttons raises CheckedChanged on both radio buttons, so update may run twice; both
    ''' runs give the same path.
    ''' </summary>
    Private Sub rbUser_CheckedChanged(sender As Object, e As EventArgs) Handles rbUser.CheckedChanged
        update()
    End Sub

    Private Sub rbAll_CheckedChanged(sender As Object, e As EventArgs) Handles rbAll.CheckedChanged
        update()
    End Sub

    ''' <summary>
    ''' The fields must be set before update so the first folder shown includes the version and
    ''' user. The captions then swap the default name for addinStr; Label1 matches the lowercase
    ''' "arutils".
    ''' </summary>
    Public Sub New(ByVal user As String, ByVal version As String, ByVal addinStr As String)

        ' This call is required by the designer.
        InitializeComponent()
        revVersion = version
        currUser = user
        update()
        rbAll.Text = rbAll.Text.Replace("ARUtils", addinStr)
        rbUser.Text = rbUser.Text.Replace("ARUtils", addinStr)
        Label1.Text = Label1.Text.Replace("arutils", addinStr)
        Text = Text.Replace("ARUtils", addinStr)
        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Shows the text in an ErrorLogForm dialog titled Title, with the caret moved to the start so
    ''' the log opens at its top. Blank or whitespace-only text shows nothing and returns True.
    ''' </summary>
    Public Shared Function errorLogBox(ByVal text As String, Optional ByVal Title As String = "Error Log", Optional ByVal errorToLog As Boolean = True) As Boolean
        If Not String.IsNullOrWhiteSpace(text) Then
            Dim ll As New InstallAddIn.ErrorLogForm
            ll.TextBox1.Text = text
            ll.Text = Title
            ll.TextBox1.Select(0, 0)
            ll.ShowDialog()
        Else
            Return True
        End If
    End Function
End Class
