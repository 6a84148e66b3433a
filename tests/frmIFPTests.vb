' frmIFP's two jobs, run through the program's own form against the board's stand-in on MRSA_PORT
' (stubs/start). xdotool answers the Open dialog and the warning box as a user does.
Public Class frmIFPTests
    Private ReadOnly File As String = IO.Path.GetTempPath() & "test.L64"

    ' The test runner's own arguments are no port, so the port is set after the form has loaded.
    Private Function Shown() As frmIFP
        Dim Form As New frmIFP
        Form.Show()
        Form.SerialPort1.PortName = Environ("MRSA_PORT")
        Return Form
    End Function

    Private Function Written(ByVal ParamArray Lines() As String) As frmIFP
        IO.File.WriteAllLines(File, Lines)
        Dim Form As frmIFP = Shown()
        Form.cmdIOcheck.PerformClick()
        Process.Start("bash", "-c ""xdotool search --sync --name ^Open; sleep 1; xdotool type " & File & "; xdotool key Return; xdotool search --sync --name ^Warning; sleep 0.5; xdotool key Return""")
        Form.btnWrite.PerformClick()
        ' A file that fails to load shows no warning box: stop waiting for it.
        Process.Start("pkill", "-f ""name .Warning""").WaitForExit()
        Return Form
    End Function

    <Fact> Sub IOcheckShowsTheLink()
        Using Form As frmIFP = Shown()
            Form.cmdIOcheck.PerformClick()
            Assert.Equal("On line.", Form.txtInfo.Text)
            Form.SerialPort1.Close()
            Form.SerialPort1.PortName = "/dev/no-such-port"
            Form.cmdIOcheck.PerformClick()
            Assert.Equal("Off line.", Form.txtInfo.Text)
        End Using
    End Sub

    <Fact> Sub WriteChecksEveryLine()
        Dim Line As String = New String("A"c, 256)
        Using Form As frmIFP = Written("; board firmware", "!0001" & Line, "!0002" & Line, "!0003" & Line)
            Assert.Equal("Updated complete.", Form.txtProgress.Text)
            Assert.Equal(IO.Path.GetDirectoryName(File), IO.File.ReadAllLines(IO.Path.GetDirectoryName(GetType(frmIFP).Assembly.Location) & "/Mini RSA.int")(0))
        End Using
        Using Form As frmIFP = Written("!0001 short")
            Assert.Equal("Writing error.", Form.txtProgress.Text)
        End Using
        Using Form As frmIFP = Written("; board firmware")
            Assert.NotEqual("", Form.txtProgress.Text)
        End Using
    End Sub

    <Fact> Sub WriteOffLine()
        Using Form As frmIFP = Shown()
            Form.txtInfo.Text = ""
            Form.btnWrite.PerformClick()
            Assert.Equal("Off line.", Form.txtInfo.Text)
            Assert.True(Form.btnWrite.Enabled And Form.cmdIOcheck.Enabled)
        End Using
    End Sub
End Class
