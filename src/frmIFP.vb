' Uploads a firmware file to a device over a serial port and checks each written line by reading
' it back. A click on btnWrite runs Program_firmware_load, which needs Link_flag to have been set
' by a successful cmdIOcheck connect, then sends a reset frame. Program_firmware_load keeps the
' file's lines that start with "!" in REF_data_table, then sends transfer-on, connect and erase
' frames before writing. Every frame passes through Tx_buff, TX_out and Ack_chk, which share
' Rx_buff and Ack_flag. Delay_ms waits by pumping messages until Timer1 ticks.
Partial Friend Class frmIFP
    Inherits System.Windows.Forms.Form

#Region "Defination part"
    'Firmware upload
    Dim F As Short, Rx_buff As String
    Dim Ack_flag As Boolean, Link_flag As Boolean
    Dim Tx_buff As String
    ''' <summary>
    ''' Set to -1 by Delay_ms and back to 0 by Timer1_Tick, which ends the wait.
    ''' </summary>
    Dim Count_st As Integer
    ''' <summary>
    ''' Holds the kept "!" lines in file order, followed by a "*" entry that marks the end.
    ''' </summary>
    Dim REF_data_table(1024) As String
    Dim Ref_data_table_no As Integer
    Dim In_Filename As String
    Dim Setup_dir As String

    Friend WithEvents cmdIOcheck As System.Windows.Forms.Button
    Friend WithEvents btnWrite As System.Windows.Forms.Button
    Friend WithEvents txtInfo As System.Windows.Forms.Label
    Friend WithEvents prgBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents txtProgress As System.Windows.Forms.TextBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
#End Region
#Region "Firmware program loading"
    Private Sub Program_firmware_load()
        On Error GoTo Lp_end
        Dim MsgResponse As MsgBoxResult
        Dim Index As Integer, Data1 As String
        Dim Line_count As Short
        ' Uploading is refused unless the last connect check was acknowledged.
        If (Link_flag = False) Then
            txtInfo.Text = "Off line."
            Beep()
            Exit Sub
        End If
        ' The first line of this file beside the program holds the folder of the last chosen file.
        ' Without the file, browsing starts at c:\.
        If (System.IO.File.Exists(My.Application.Info.DirectoryPath & "\" & "Mini RSA.int")) Then
            F = FreeFile()
            FileOpen(F, My.Application.Info.DirectoryPath & "\" & "Mini RSA.int", OpenMode.Input)
            Setup_dir = LineInput(F)
            FileClose(F)
        Else
            Setup_dir = "c:\"
        End If
        With OpenFileDialog1
            .FileName = ""
            .InitialDirectory = Setup_dir
            .Filter = "Firmware file(*.L64) |*.L64"
            .DefaultExt = "*.L64"
            .ShowDialog()

            In_Filename = .FileName
        End With
        ' The dialog leaves FileName empty when it is cancelled, so this also handles a cancelled
        ' dialog.
        If (In_Filename = "") Then
            MsgBox("Select Firmware file.", , "Warnimg.")
            Exit Sub
        End If
        Setup_dir = System.IO.Path.GetDirectoryName(OpenFileDialog1.FileName)
        F = FreeFile()
        FileOpen(F, My.Application.Info.DirectoryPath & "\" & "Mini RSA.int", OpenMode.Output)
        PrintLine(F, Setup_dir)
        FileClose(F)
        If (In_Filename <> "") Then

            F = FreeFile()
            FileOpen(F, In_Filename, OpenMode.Input)
            While EOF(F) = False
                Data1 = LineInput(F)
                ' Only lines beginning with "!" are stored and sent, and all other lines in the
                ' file are skipped.
                If Mid(Data1, 1, 1) = "!" Then
                    REF_data_table(Line_count) = Data1
                    Line_count = Line_count + 1
                    Data1 = ""
                End If
            End While
            Ref_data_table_no = Line_count

            ' The "*" entry stops the send loop at the first slot after the last stored line.
            REF_data_table(Line_count) = "*"
            prgBar1.Minimum = 0
            prgBar1.Maximum = Ref_data_table_no - 1
            prgBar1.Step = 10

            FileClose(F)
            'end of load data from file
            MsgResponse = MsgBox("Please allow to upload completely before using any other windows applications." & vbCrLf & vbCrLf & "System will restart after upgrade complete." & vbCrLf & vbCrLf & "Would you like to continue?", MsgBoxStyle.OkCancel, "Warning!")

            ' Cancelling here returns before any frame is sent, so the device is left unchanged.
            If (MsgResponse = MsgBoxResult.Cancel) Then
                Exit Sub
            End If
            File_trans_on()
            Connect()
            Delay_ms(500)
            Erase_flash()
            Delay_ms(200)
            Rx_buff_clr()
            txtProgress.Text = "Writing..."

            For Index = 0 To 1024
                Data1 = REF_data_table(Index)
                ' Stops at the "*" end marker.
                If Data1 = "*" Then
                    Exit For
                End If
                If Mid(Data1, 1, 1) = "!" Then
                    Data1 = Chr(2) & "KSf" & Data1 & Chr(3)
                    ' For example, with 201 stored lines and Index 50, this shows Fix(50*100/200)
                    ' = "25 %".
                    txtProgress.Text = Fix(Index * 100 / (Ref_data_table_no - 1)) & " %"
                    Tx_buff = Data1
                    TX_out()
                    Ack_chk()
                    If Ack_flag = False Then
                        txtProgress.Text = "Writing error."
                        Rx_buff_clr()
                        Link_flag = False
                        GoTo Lp_end
                    End If
                    Rx_buff_clr()
                    ' Data1 is now STX, "KSf", then the original line, so positions 6 to 9 are the
                    ' four characters after the "!". The readback request carries those four
                    ' characters.
                    Tx_buff = Chr(2) & Chr(9) & "Rp" & Mid(Data1, 6, 4) & Chr(3)
                    TX_out()
                    Ack_chk()
                    If Ack_flag = False Then
                        txtProgress.Text = "Writing error."
                        Rx_buff_clr()
                        Link_flag = False
                        GoTo Lp_end
                    End If
                    ' Rx_buff was cleared before the readback request, so the reply starts at its
                    ' first character and must match the stored line. Any mismatch aborts the
                    ' upload.
                    If Microsoft.VisualBasic.Left(Rx_buff, 261) <> REF_data_table(Index) Then
                        txtProgress.Text = "Writing error."
                        Rx_buff_clr()
                        Link_flag = False
                        GoTo Lp_end
                    End If
                    prgBar1.Value = Index
                End If
            Next
            Beep()
            File_trans_off()
            txtProgress.Text = "Updated complete."
            btnWrite.Enabled = True
            cmdIOcheck.Enabled = True
        End If
' This label is reached both by falling through after success and by an error jump. Err.Number is
' 0 on success, so only a real error shows its description. The early Exit Sub paths skip this
' label.
Lp_end:
        If Err.Number <> 0 Then txtProgress.Text = Err.Description
        FileClose(F)
        btnWrite.Enabled = True
        cmdIOcheck.Enabled = True
        File_trans_off()
    End Sub
#End Region
#Region "btnWrite Click"
    Private Sub btnWrite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWrite.Click
        btnWrite.Enabled = False
        cmdIOcheck.Enabled = False
        Program_firmware_load()
        ' The reset frame is sent after every return from the load, including an offline refusal
        ' or a cancel.
        Delay_ms(500)
        cmdResetSystem()
        btnWrite.Enabled = True
        cmdIOcheck.Enabled = True
    End Sub
#End Region
#Region "Timer"
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Count_st = 0
    End Sub
    ''' <summary>
    ''' Blocks for about value milliseconds by processing UI messages until Timer1_Tick clears the
    ''' -1 sentinel. Events, including button clicks, can run during the wait.
    ''' </summary>
    Private Sub Delay_ms(ByVal value As Integer)
        Timer1.Enabled = False
        Count_st = -1
        Timer1.Interval = value
        Timer1.Enabled = True
        While Count_st = -1
            Application.DoEvents()
        End While
    End Sub
#End Region
#Region "Serial line"
    Private Sub frmIFP_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The first command-line argument, if one is given, selects the serial port.
        If My.Application.CommandLineArgs.Count > 0 Then SerialPort1.PortName = My.Application.CommandLineArgs(0)
    End Sub
    Private Sub cmdIOcheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdIOcheck.Click
        On Error Resume Next
        If Not SerialPort1.IsOpen Then SerialPort1.Open()
        Connect()
        ' The port counts as online only if the connect frame was acknowledged. Because errors are
        ' skipped, a port that fails to open leaves Ack_flag False.
        Link_flag = Ack_flag
        txtInfo.Text = IIf(Link_flag, "On line.", "Off line.")
    End Sub
    Private Sub TX_out()
        On Error Resume Next
        SerialPort1.Write(Tx_buff)
    End Sub
    ''' <summary>
    ''' Gathers the answer into Rx_buff until ACK or NAK follows what was there before, or about
    ''' two seconds pass. Ack_flag is True only on ACK.
    ''' </summary>
    Private Sub Ack_chk()
        On Error Resume Next
        Dim Start As Integer, Wait As Integer
        ' Only text that arrives after what Rx_buff already held is searched for ACK or NAK.
        Start = Len(Rx_buff) + 1
        Ack_flag = False
        For Wait = 1 To 100
            Delay_ms(20)
            Rx_buff = Rx_buff & SerialPort1.ReadExisting()
            If InStr(Start, Rx_buff, Chr(6)) > 0 Then Ack_flag = True
            If Ack_flag Or InStr(Start, Rx_buff, Chr(21)) > 0 Then Exit Sub
        Next
    End Sub
    Private Sub Rx_buff_clr()
        Rx_buff = ""
    End Sub
    Private Sub Send_frame(ByVal Command As String)
        ' Each command is framed between STX and ETX and then waits for an acknowledgement.
        Tx_buff = Chr(2) & Command & Chr(3)
        TX_out()
        Ack_chk()
    End Sub
    Private Sub Connect()
        Send_frame("KSc")
    End Sub
    Private Sub Erase_flash()
        Send_frame("KSe")
    End Sub
    Private Sub File_trans_on()
        Send_frame("KSt1")
    End Sub
    Private Sub File_trans_off()
        Send_frame("KSt0")
    End Sub
    Private Sub cmdResetSystem()
        Send_frame("KSr")
    End Sub
#End Region
End Class
