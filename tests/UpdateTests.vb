''' <summary>
''' Drives Start as a user does, on the device folder \ResidentFlash and the taskbar values, with
''' the sample package that the build puts beside the tests' copy of the program.
''' </summary>
Public Class UpdateTests

    Private Const Device As String = "\ResidentFlash\"
    Private Const Shell As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Shell\"
    ''' <summary>
    ''' Package root beside the test assembly; device folders under nk map to package folders
    ''' without the nk prefix, so nk\Help on the device matches Help here.
    ''' </summary>
    Private ReadOnly m_package As String = Path.GetDirectoryName(GetType(Form1).Assembly.Location) & "\nk\"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from an emptied device
    ''' folder and both taskbar values at 1, which lets tests see Start change them to 0.
    ''' </summary>
    Public Sub New()
        If Directory.Exists(Device) Then Directory.Delete(Device, True)
        For Each folder In {"StartUp", "Desktop", "nk\Def"}
            Directory.CreateDirectory(Device & folder)
        Next
        Microsoft.Win32.Registry.SetValue(Shell & "AutoHide", "Default", 1)
        Microsoft.Win32.Registry.SetValue(Shell & "OnTop", "Default", 1)
    End Sub

    ''' <summary>Presses Start on the shown form and returns the titles of the message boxes it showed, closing each.</summary>
    Private Shared Function PressStart(ByVal form As Form1) As List(Of String)
        Dim titles As New List(Of String)
        ' Each 50 ms tick records and closes every open form other than the one under test, so
        ' boxes that would block the click are dismissed.
        Using closer As New System.Windows.Forms.Timer With {.Interval = 50}
            AddHandler closer.Tick, Sub()
                                        ' The snapshot is needed because closing a form changes
                                        ' OpenForms during the loop.
                                        For Each box As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                                            If box IsNot form Then
                                                titles.Add(box.Text)
                                                box.Close()
                                            End If
                                        Next
                                    End Sub
            ' The form is shown first because PerformClick raises Click only when the button can
            ' be selected, which needs a visible form.
            form.Show()
            closer.Start()
            CType(form.Controls("btnSet"), Button).PerformClick()
        End Using
        Return titles
    End Function

    Private Shared Function Start() As List(Of String)
        Using form As New Form1
            Return PressStart(form)
        End Using
    End Function

    ''' <summary>
    ''' Ordinal sorting puts uppercase first, so StartUp compares as HideTaskbar.exe, MCT4 Run.lnk,
    ''' desktop.ini (H 72, M 77, d 100).
    ''' </summary>
    Private Shared Function Names(ByVal folder As String) As String()
        Return Directory.GetFiles(Device & folder).Select(AddressOf Path.GetFileName).OrderBy(Function(name) name, StringComparer.Ordinal).ToArray()
    End Function

    ''' <summary>
    ''' Compares file counts and relative paths only, not contents.
    ''' </summary>
    Private Shared Sub AssertSameFiles(ByVal package As String, ByVal installed As String)
        Dim expected = Directory.GetFiles(package, "*", SearchOption.AllDirectories)
        Assert.Equal(expected.Length, Directory.GetFiles(installed, "*", SearchOption.AllDirectories).Length)
        For Each file In expected
            ' Stripping the package prefix leaves a path such as \x.dll, which is appended to the
            ' installed folder.
            Assert.True(IO.File.Exists(installed & file.Substring(package.Length)), file)
        Next
    End Sub

    <Fact>
    Public Sub StartInstallsThePackage()
        ' The stale files must be gone after Start, as the counts at 115 show, while desktop.ini
        ' must stay.
        Directory.CreateDirectory(Device & "nk\MCT4")
        File.WriteAllText(Device & "nk\MCT4\stale.txt", "old")
        File.WriteAllText(Device & "StartUp\stray.lnk", "old")
        File.WriteAllText(Device & "StartUp\desktop.ini", "kept")

        Assert.Equal({"Repower MCT"}, Start())

        For Each folder In {"nk\MCT4", "nk\Help", "nk\Resource", "nk\Init", "VNC"}
            AssertSameFiles(m_package & folder.Replace("nk\", ""), Device & folder)
        Next
        Assert.Equal({"HideTaskbar.exe", "MCT4 Run.lnk", "desktop.ini"}, Names("StartUp"))
        Assert.Equal({"_.exe"}, Names("Desktop"))
        Assert.Equal(File.ReadAllText(m_package & "Def\cloudData.cfg"), File.ReadAllText(Device & "nk\Def\cloudData.cfg"))
        ' The constructor set both values to 1.
        Assert.Equal(0, Microsoft.Win32.Registry.GetValue(Shell & "AutoHide", "Default", Nothing))
        Assert.Equal(0, Microsoft.Win32.Registry.GetValue(Shell & "OnTop", "Default", Nothing))

        ' A second Start must leave an existing device cloudData.cfg as it is.
        File.WriteAllText(Device & "nk\Def\cloudData.cfg", "device settings")
        Assert.Equal({"Repower MCT"}, Start())
        Assert.Equal("device settings", File.ReadAllText(Device & "nk\Def\cloudData.cfg"))
    End Sub

    <Fact>
    Public Sub StartKeepsVncAcrossARepower()
        File.WriteAllText(Device & "StartUp\desktop.ini", "kept")
        ' With this shortcut present, Start enables VNC instead of installing: a marker file
        ' appears and StartUp keeps only desktop.ini.
        File.WriteAllText(Device & "StartUp\VNC Start.lnk", "vnc")

        Assert.Equal({"VNC Enabled"}, Start())
        Assert.True(File.Exists(Device & "vncActive.txt"))
        Assert.Equal({"desktop.ini"}, Names("StartUp"))
        Assert.False(Directory.Exists(Device & "nk\MCT4"))

        ' The next Start repowers, restores the VNC shortcut and removes the marker.
        Assert.Equal({"Repower MCT"}, Start())
        Assert.Contains("VNC Start.lnk", Names("StartUp"))
        Assert.False(File.Exists(Device & "vncActive.txt"))
    End Sub

    <Fact>
    Public Sub StartReportsAMissingPackageFolder()
        ' Finally moves Def back, since all tests share the package folder.
        Directory.Move(m_package & "Def", m_package & "Def.away")
        Try
            Using form As New Form1
                ' After the failure the form must be back to its idle look.
                Assert.Equal({"Setup"}, PressStart(form))
                Assert.True(form.Controls("btnSet").Enabled)
                Assert.False(form.Controls("pBar").Visible)
                Assert.False(form.Controls("waitLab").Visible)
            End Using
        Finally
            Directory.Move(m_package & "Def.away", m_package & "Def")
        End Try
        ' Nothing is placed in StartUp when the package is incomplete.
        Assert.Empty(Names("StartUp"))
    End Sub

End Class
