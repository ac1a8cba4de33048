''' <summary>
''' Checks that the shown start form's info label gives the update range, ending with the program's
''' own three-part assembly version.
''' </summary>
Public Class StartScreenTests

    <Fact>
    Public Sub ShowsTheVersionsItUpdates()
        Using form As New Form1
            form.Show()
            Dim version = GetType(Form1).Assembly.GetName().Version
            Assert.Equal("Press Start to update the MCT4 system software for versions V1.0 to " & version.ToString(3), form.Controls("infoLab").Text)
        End Using
    End Sub

End Class
