' Stand-in for the IC box, the call box that IcBox drives on a serial line. These machines
' have no such device, so this program opens a pseudo-terminal, prints the path of its
' slave end (the port name for IcBox.initialize and openCom), answers the box's commands
' from the state that it keeps, and sends each line typed on its standard input as an event.
Public Class IcBoxDevice
    <DllImport("libc", SetLastError:=True)>
    Private Shared Function openpty(ByRef master As Integer, ByRef slave As Integer, name As IntPtr, termp As IntPtr, winp As IntPtr) As Integer
    End Function
    <DllImport("libc")>
    Private Shared Function ttyname(fd As Integer) As IntPtr
    End Function
    <DllImport("libc", EntryPoint:="read")>
    Private Shared Function ReadFd(fd As Integer, buffer As Byte(), count As IntPtr) As IntPtr
    End Function
    <DllImport("libc", EntryPoint:="write")>
    Private Shared Function WriteFd(fd As Integer, buffer As Byte(), count As IntPtr) As IntPtr
    End Function

    Public Const Version As String = "IC box stand-in 1.0"
    Private master As Integer
    Private slave As Integer ' kept open, so that the line stays up while a caller reopens it
    Private inCall As Boolean
    Private rxLevel As Integer
    Private rxMode As Integer
    Private id As String = "0"

    ''' <summary>Opens the pseudo-terminal, starts answering on it and returns the slave's path.</summary>
    Public Function Start() As String
        If openpty(master, slave, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero) <> 0 Then
            Throw New InvalidOperationException("openpty failed: " & Marshal.GetLastWin32Error())
        End If
        Dim reader As New Thread(AddressOf Listen)
        reader.IsBackground = True
        reader.Start()
        Return Marshal.PtrToStringAnsi(ttyname(slave))
    End Function

    ''' <summary>Sends an event, such as IC:1234 or EndCall, on the line. EndCall frees it.</summary>
    Public Sub SendEvent(ByVal text As String)
        SyncLock Me
            If text = "EndCall" Then inCall = False
        End SyncLock
        SendLine(text)
    End Sub

    Private Sub SendLine(ByVal message As String)
        Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(message & vbCrLf)
        WriteFd(master, bytes, New IntPtr(bytes.Length))
    End Sub

    Private Sub Listen()
        Dim buffer(255) As Byte
        Dim line As String = ""
        Do
            Dim count As Integer = ReadFd(master, buffer, New IntPtr(buffer.Length)).ToInt32()
            If count <= 0 Then
                Thread.Sleep(50) ' no caller on the line yet
                Continue Do
            End If
            line &= System.Text.Encoding.ASCII.GetString(buffer, 0, count)
            Dim lf As Integer = line.IndexOf(vbLf)
            While lf >= 0
                SendLine(Answer(line.Substring(0, lf).Trim(ChrW(13))))
                line = line.Substring(lf + 1)
                lf = line.IndexOf(vbLf)
            End While
        Loop
    End Sub

    ''' <summary>The reply to one command: F done, E refused, or the value asked for.</summary>
    Private Function Answer(ByVal command As String) As String
        Dim arg As String = If(command.Length > 3, command.Substring(3), "")
        Dim number As Integer
        SyncLock Me
            Select Case Left(command, 3)
                Case "@CV"
                    If arg = "" Then Return Version
                Case "@CG"
                    If arg = "?" Then Return If(inCall, "1", "0")
                Case "@CX"
                    If arg = "" Then Return "F"
                Case "@CI"
                    If arg <> "" AndAlso arg.All(AddressOf Char.IsDigit) Then
                        inCall = True
                        Return "F"
                    End If
                Case "@CN", "@CM"
                    If arg = "?" Then Return If(command.StartsWith("@CN"), rxLevel, rxMode).ToString()
                    If Integer.TryParse(arg, number) Then
                        If command.StartsWith("@CN") Then rxLevel = number Else rxMode = number
                        Return "F"
                    End If
                Case "@CS"
                    If arg = "?" Then Return id
                    If arg <> "" Then
                        id = arg
                        Return "F"
                    End If
            End Select
        End SyncLock
        Return "E"
    End Function

    Public Shared Sub Main()
        Dim device As New IcBoxDevice()
        Console.WriteLine(device.Start())
        Dim typed As String = Console.ReadLine()
        While typed IsNot Nothing
            If typed.Trim() <> "" Then device.SendEvent(typed.Trim())
            typed = Console.ReadLine()
        End While
        Thread.Sleep(Timeout.Infinite) ' no more input: go on answering
    End Sub
End Class
