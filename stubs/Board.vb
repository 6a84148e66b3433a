' Stand-in for the board at the far end of frmIFP's serial line (a device is not rebuilt): it answers
' each frame, Chr(2) & command & Chr(3), with ACK or NAK, keeps the written lines as its flash and
' prints one line for each frame. Its argument is its end of the pseudo-terminal pair.
Module Board
    Sub Main(ByVal Args() As String)
        Dim Port As New System.IO.Ports.SerialPort(Args(0))
        Dim Flash As New System.Collections.Generic.Dictionary(Of String, String)
        Dim Frame As String, Address As String, Ok As Boolean, Transfer As Boolean
        Port.Open()
        Do
            Frame = Port.ReadTo(Chr(3))
            Frame = Mid(Frame, InStr(Frame, Chr(2)) + 1)
            Ok = True
            If Frame = "KSc" Then
            ElseIf Frame = "KSt1" Or Frame = "KSt0" Or Frame = "KSr" Then
                Transfer = (Frame = "KSt1")
            ElseIf Frame = "KSe" And Transfer Then
                Flash.Clear()
            ElseIf Frame.StartsWith("KSf!") And Transfer Then
                Address = Mid(Frame, 5, 4)
                Flash(Address) = Mid(Frame, 4)
            ElseIf Frame.StartsWith(Chr(9) & "Rp") Then
                Address = Mid(Frame, 4)
                Ok = Flash.ContainsKey(Address)
                If Ok Then Port.Write(Flash(Address))
            Else
                Ok = False
            End If
            Console.WriteLine(Replace(Left(Frame, 8), Chr(9), "") & IIf(Ok, "", " NAK"))
            Port.Write(IIf(Ok, Chr(6), Chr(21)))
        Loop
    End Sub
End Module
