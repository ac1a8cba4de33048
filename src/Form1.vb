' Runs a one-shot software update on a Windows CE device from the folder this executable sits in.
' When the button is pressed, it counts the payload files to size the progress bar, clears the
' StartUp folder and records whether VNC autostarted, and sets two shell registry values. It then
' deletes and recopies the installed folders under \ResidentFlash, restores the startup entries
' and flushes the registry. The fields f_numFiles and f_progBarCnt carry progress between
' getFileNumInDirectories and CopyDirectory, so counting must come before copying. removeVNC and
' btnSet_Click coordinate through vncActive.txt: removeVNC writes it, and btnSet_Click later reads
' and deletes it.
Imports System.IO
Imports System.Windows.Forms
Imports System.Reflection

Public Class Form1

    Dim f_numFiles As Integer
    Dim f_progBarCnt As Integer
    Dim f_vncName As String
    Dim f_vncSecurity As String
    Dim f_vncPassword As String
    Dim f_portNum As Integer
    Dim f_vncData(13) As String

    'used for system directory
    Private Const C_ceDir As String = "\ResidentFlash\"

    'used for registry focus
    Private Const HKEY_CLASSES_ROOT As Integer = &H80000000
    ''' <summary>
    ''' Root handle values passed to RegFlushKey after the update.
    ''' </summary>
    Private Const HKEY_CURRENT_USER As Integer = &H80000001
    Private Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Private Const HKEY_USERS As Integer = &H80000003

    ''' <summary>
    ''' Windows CE API that writes pending registry changes under the given root to storage; callers
    ''' ignore its return value.
    ''' </summary>
    Declare Function RegFlushKey Lib "CoreDll.dll" (ByVal hkey As Integer) As Integer

    Shared Sub Main()
        System.Windows.Forms.Application.Run(New Form1)
    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim versionStr As String

        Try

            versionStr = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
            infoLab.Text = "Press Start to update the MCT4 system software for versions V1.0 to " & versionStr.Substring(0, Len(versionStr) - 2)

        Catch ex As Exception

        End Try


    End Sub

    Private Sub btnSet_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSet.Click

        Dim myPath As String
        Dim ret As Integer
        Dim VNCWasActive As Boolean


        Try

            ' Folder of the running executable with a trailing backslash; the payload is read from
            ' its "nk" subfolder.
            myPath = System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location) & "\"

            pBar.Minimum = 0
            pBar.Value = 0
            pBar.Visible = True
            waitLab.Visible = True
            btnSet.Enabled = False
            waitLab.Text = "Please wait..."
            ' Lets the label and bar repaint before the long synchronous work below blocks the UI
            ' thread.
            Application.DoEvents()

      
            getFileNumInDirectories(myPath & "nk")
            ' One more than the counted files; CopyDirectory raises Maximum if the copy count
            ' catches up with it.
            pBar.Maximum = f_numFiles + 1
            f_progBarCnt = 0

            ' First-run gate: if the VNC shortcut was in StartUp, removeVNC has recorded that in
            ' vncActive.txt and emptied StartUp. The user must repower and rerun, and on that run
            ' no shortcut exists, so setup proceeds. The button stays disabled here.
            If removeVNC() Then
                MsgBox("VNC is active and must be auto-disabled! Please repower unit and run setup again to continue.", MsgBoxStyle.Exclamation, "VNC Enabled")
                Exit Sub
            End If


            ' writeTaskbarReg has already shown its own error, so this returns without another
            ' message.
            If writeTaskbarReg() = False Then
                Exit Sub
            End If

            'preserve the VNC active state
            If File.Exists(C_ceDir & "vncActive.txt") Then
                ' The marker is the one written by removeVNC on an earlier run that stopped at the
                ' gate above.
                VNCWasActive = True
            End If


            'remove whole directories
            If System.IO.Directory.Exists("\ResidentFlash\nk\MCT4") Then System.IO.Directory.Delete("\ResidentFlash\nk\MCT4", True)
            If System.IO.Directory.Exists("\ResidentFlash\nk\Help") Then System.IO.Directory.Delete("\ResidentFlash\nk\Help", True)
            If System.IO.Directory.Exists("\ResidentFlash\nk\Resource") Then System.IO.Directory.Delete("\ResidentFlash\nk\Resource", True)
            If System.IO.Directory.Exists("\ResidentFlash\VNC") Then System.IO.Directory.Delete("\ResidentFlash\VNC", True)
            If System.IO.Directory.Exists("\ResidentFlash\nk\Init") Then System.IO.Directory.Delete("\ResidentFlash\nk\Init", True)

            ' The old folders are deleted first, so files absent from the payload do not remain.
            ' Each call overwrites, which also advances the progress bar. The VNC payload goes to
            ' \ResidentFlash\VNC, not under nk.
            CopyDirectory(myPath & "nk\MCT4", "\ResidentFlash\nk\MCT4", True)
            CopyDirectory(myPath & "nk\Help", "\ResidentFlash\nk\Help", True)
            CopyDirectory(myPath & "nk\Resource", "\ResidentFlash\nk\Resource", True)
            CopyDirectory(myPath & "nk\VNC", "\ResidentFlash\VNC", True)
            CopyDirectory(myPath & "nk\Init", "\ResidentFlash\nk\Init", True)

            ' Restores VNC autostart only if it was enabled before the first run cleared StartUp.
            If VNCWasActive = True Then
                File.Copy("\ResidentFlash\nk\Init\VNC Start.lnk", "\ResidentFlash\StartUp\VNC Start.lnk", True)
            End If


            ' The shortcuts come from the freshly copied Init folder, so these copies must follow
            ' the CopyDirectory calls.
            File.Copy("\ResidentFlash\nk\Init\MCT4 Run.lnk", "\ResidentFlash\StartUp\MCT4 Run.lnk", True)

            'delete VNC active indicator
            If File.Exists(C_ceDir & "vncActive.txt") Then
                ' Removing the marker makes a later run start from the real StartUp contents
                ' again.
                File.Delete(C_ceDir & "vncActive.txt")
            End If

            ' The existing config is kept, and the default is copied only when none is present.
            If Not File.Exists("\ResidentFlash\nk\Def\cloudData.cfg") Then
                File.Copy(myPath & "nk\Def\cloudData.cfg", "\ResidentFlash\nk\Def\cloudData.cfg", True)
            End If

            File.Copy("\ResidentFlash\nk\Init\_.exe", "\ResidentFlash\Desktop\_.exe", True)
            File.Copy("\ResidentFlash\nk\Init\HideTaskbar.exe", "\ResidentFlash\StartUp\HideTaskbar.exe", True)
            ' Persists the registry values set by writeTaskbarReg so they survive the repower the
            ' user is asked to do.
            ret = RegFlushKey(HKEY_CURRENT_USER)
            ret = RegFlushKey(HKEY_LOCAL_MACHINE)
            waitLab.Visible = False
            pBar.Visible = False

            MsgBox("Update Complete! Please Re-power unit to startup MCT runtime.", MsgBoxStyle.Information, "Repower MCT")

        Catch ex As Exception
            ' Re-enables the button for a retry. removeVNC again empties StartUp except
            ' desktop.ini, so partially restored entries do not autostart.
            btnSet.Enabled = True
            pBar.Visible = False
            waitLab.Visible = False
            removeVNC()
            MsgBox("Error during setup. A program could be running in memory. Please re-power unit and try again.", MsgBoxStyle.Critical, "Setup")

        End Try


    End Sub

    ''' <summary>
    ''' Returns True only when "VNC Start.lnk" was in StartUp, and in that case writes vncActive.txt
    ''' first; btnSet_Click checks only that the file exists. It then deletes every StartUp file
    ''' except desktop.ini. Errors are swallowed, and the flag reached so far is returned.
    ''' </summary>
    Private Function removeVNC() As Boolean

        Dim vncActive As StreamWriter = Nothing
        Dim vncStartup() As String
        Dim startupFile As String
        Dim VNCWasActive As Boolean

        VNCWasActive = False

        Try
            If File.Exists("\ResidentFlash\StartUp\VNC Start.lnk") Then
                vncActive = New System.IO.StreamWriter("\ResidentFlash\vncActive.txt")
                vncActive.WriteLine("True")
                vncActive.Close()
                vncActive = Nothing
                VNCWasActive = True
            End If

            vncStartup = Directory.GetFiles("\ResidentFlash\StartUp\")
            For Each startupFile In vncStartup
                ' An exact, case-sensitive name match. Every other StartUp file is deleted.
                If Path.GetFileName(startupFile) <> "desktop.ini" Then 'keep desktop.ini in the startup directory
                    File.Delete(startupFile)
                End If
            Next

            ' A failure while deleting still returns True if the shortcut was seen, through the
            ' Catch branch.
            removeVNC = VNCWasActive

        Catch ex As Exception
            removeVNC = VNCWasActive
        End Try


    End Function

    ''' <summary>
    ''' Copies a folder tree recursively. The source must exist and so must the destination's
    ''' parent, or DirectoryNotFoundException is thrown; the destination itself is created. Only
    ''' overwrite mode updates the progress counters, while the other mode skips files already
    ''' present.
    ''' </summary>
    Public Sub CopyDirectory(ByVal SourcePath As String, ByVal DestPath As String, Optional ByVal Overwrite As Boolean = False)
        Dim SourceDir As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(SourcePath), DestDir As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(DestPath)

        If SourceDir.Exists = True Then
            ' For example, copying to \ResidentFlash\nk\MCT4 needs \ResidentFlash\nk. Recursive
            ' calls always pass, because the enclosing call has just created their parent.
            If DestDir.Parent.Exists = False Then
                Throw New System.IO.DirectoryNotFoundException("Destination directory does not exist: " & DestDir.Parent.FullName)
            End If

            If DestDir.Exists = False Then
                DestDir.Create()
            End If

            'Copy each file in the source directory to the destination directory
            For Each FileItem As System.IO.FileInfo In SourceDir.GetFiles
                If Overwrite Then
                    FileItem.CopyTo(System.IO.Path.Combine(DestDir.FullName, FileItem.Name), True) 'overwrite
                    f_progBarCnt += 1
                    ' Keeps Value within Maximum, since ProgressBar throws if Value exceeds it.
                    ' With Maximum 11 and a twelfth file copied, Maximum becomes 12.
                    If f_progBarCnt >= pBar.Maximum Then pBar.Maximum = f_progBarCnt
                    pBar.Value = f_progBarCnt
                Else
                    If File.Exists(System.IO.Path.Combine(DestDir.FullName, FileItem.Name)) = False Then
                        FileItem.CopyTo(System.IO.Path.Combine(DestDir.FullName, FileItem.Name), False) 'don't overwrite
                    End If
                End If
            Next

            'Copy each subdirectory using recursion
            For Each DirItem As System.IO.DirectoryInfo In SourceDir.GetDirectories
                CopyDirectory(DirItem.FullName, System.IO.Path.Combine(DestDir.FullName, DirItem.Name), Overwrite)
            Next
        Else
            Throw New System.IO.DirectoryNotFoundException("Source directory does not exist: " & SourceDir.FullName)
        End If
    End Sub


    ''' <summary>
    ''' Sets f_numFiles to the file count of sourcePath plus all nested folders. For example, 2 root
    ''' files, 3 in A and 1 in A\B gives 3 + 1 + 2 = 6. On error it shows a message and leaves the
    ''' partial count.
    ''' </summary>
    Public Sub getFileNumInDirectories(ByVal sourcePath As String)

        Dim Dirs As System.Collections.ArrayList = New System.Collections.ArrayList
        Dim i As Integer
        Dim Folders() As Object

        Try

            f_numFiles = 0

            Call GetDirectories(sourcePath, Dirs)

            Folders = Dirs.ToArray()


            ' With no subfolders, UBound of the empty array is -1, so the loop body never runs.
            For i = 0 To UBound(Folders)
                f_numFiles += Directory.GetFiles(Folders(i)).Length
            Next

            f_numFiles += Directory.GetFiles(sourcePath).Length
            Exit Sub

        Catch ex As Exception
            MsgBox("Error during getFileNumInDirectories. Please contact factory.", MsgBoxStyle.Critical, "Setup")
        End Try

    End Sub

    ''' <summary>
    ''' Appends every folder below StartPath to DirectoryList: each level's direct children first,
    ''' then each child's descendants. An error listing StartPath itself propagates to the caller,
    ''' while errors in nested levels are caught by the parent call's handler.
    ''' </summary>
    Public Sub GetDirectories(ByVal StartPath As String, ByRef DirectoryList As System.Collections.ArrayList)
        ' Get a list of the directories below this one
        Dim Dirs() As String = Directory.GetDirectories(StartPath)

        Try

            ' Add the subdirectories to the master list
            DirectoryList.AddRange(Dirs)

            ' Recurse through all items in the Dirs array
            ' and get their subdirectories, adding the resulting
            ' directories back into the ArrayList 
            For Each Dir As String In Dirs
                ' Look at the next directory
                GetDirectories(Dir, DirectoryList)
            Next
        Catch ex As Exception
            MsgBox("Error during GetDirectories. Please contact factory.", MsgBoxStyle.Critical, "Setup")
        End Try

    End Sub

    ''' <summary>
    ''' Creates or opens the two Shell keys under HKEY_LOCAL_MACHINE and sets Default to 0 in each.
    ''' Returns False after showing a message if any step throws.
    ''' </summary>
    Private Function writeTaskbarReg() As Boolean

        Dim keyV As RegistryKey


        'modify registry to make taskbar disappear
        Try
            keyV = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Shell\AutoHide")
            keyV.SetValue("Default", 0)
            keyV.Close()

            keyV = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Shell\OnTop")
            keyV.SetValue("Default", 0)
            keyV.Close()

            writeTaskbarReg = True
        Catch ex As Exception
            writeTaskbarReg = False
            MsgBox("Error during taskbar reg setup. Please contact factory!", MsgBoxStyle.Critical, "Setup Error")
        End Try

    End Function


    ''' <summary>
    ''' Encodes one byte per character using ASCII, so characters outside ASCII become '?'.
    ''' </summary>
    Private Shared Function UnicodeStringToBytes(ByVal str As String) As Byte()

        Return System.Text.ASCIIEncoding.ASCII.GetBytes(str)

    End Function


    ''' <summary>
    ''' Decodes the whole array as ASCII, one character per byte.
    ''' </summary>
    Private Shared Function BytesToUnicodeString(ByVal bytes As Byte()) As String

        Return System.Text.ASCIIEncoding.ASCII.GetString(bytes, 0, bytes.Length)

    End Function

End Class
