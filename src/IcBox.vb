' Controls a serial-attached device through a line-based text protocol. Callers run initialize to
' build and configure one shared SerialPort, then openCom to open it, and then the query and set
' methods. Each command method writes an "@C" command through SendCommand and collects the reply
' with ReceiveSerial, which polls until a CR arrives or the timeout passes. Set and dial methods
' report success when the reply contains "F", numeric getters parse the reply with Val, and
' getEvent only listens without sending. The public methods catch exceptions and log them to the
' console, returning a default value instead of throwing.
Imports System
Imports System.IO.Ports
Imports System.Threading

Public Class IcBox
    ''' <summary>
    ''' Shared, so every IcBox instance drives the same port; initialize on any instance
    ''' closes it and replaces it for all.
    ''' </summary>
    Private Shared _serialPort As SerialPort
    Private Shared receiveBuffer As String

    ''' <summary>
    ''' Binds to the Win32 Sleep function; the empty body is replaced by the native call at run
    ''' time.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("kernel32.dll", EntryPoint:="Sleep", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> _
    Public Shared Sub Sleep(ByVal Milliseconds As Integer)
    End Sub

    ''' <summary>
    ''' Returns the port names the system reports, for choosing the portName passed to initialize or
    ''' openCom.
    ''' </summary>
    Public Function GetPorts() As Array
        Return SerialPort.GetPortNames()
    End Function

    Public Function initialize(ByVal portName As String) As Boolean

        Try
            ' Closes the earlier port first so its handle is released before a new SerialPort
            ' replaces it.
            If _serialPort IsNot Nothing Then _serialPort.Close()
            _serialPort = New SerialPort()

            ' An empty name keeps the SerialPort default name; openCom sets the real name later
            ' anyway.
            If (portName <> "") Then
                _serialPort.PortName = portName
            End If

            ' Fixed link settings: 57600 baud, 8 data bits, no parity, one stop bit, no flow
            ' control. The port is not opened here, so openCom must follow.
            _serialPort.BaudRate = 57600
            _serialPort.Parity = Parity.None
            _serialPort.StopBits = StopBits.One
            _serialPort.DataBits = 8
            _serialPort.Handshake = Handshake.None
        Catch e As Exception
            Console.WriteLine(e.Message)
            Return False
        End Try

        Return True
    End Function

    Public Function openCom(ByVal portName As String) As Boolean

        Try
            ' Opens only when a name is given, and that name overrides whatever initialize set;
            ' with an empty name nothing is opened and the function falls through to its default
            ' of False.
            If (portName <> "") Then
                _serialPort.PortName = portName
                _serialPort.Open()
                Return True
            End If
        Catch e As Exception
            ' A failed Open, such as a port already in use, is logged and reported as False.
            Console.WriteLine(e.Message)
            Return False
        End Try

    End Function

    Public Function closeCom() As Boolean
        ' Closes only an open port, so a second call does no extra work and still returns True.
        If _serialPort.IsOpen Then
            _serialPort.Close()
        End If
        Return True
    End Function

    Public Function isConnected() As Boolean
        ' Checks for Nothing first, so this can be called before initialize without throwing.
        If _serialPort Is Nothing Then
            Return False
        End If

        Return _serialPort.IsOpen()

    End Function

    ''' <summary>
    ''' Every command ends in CR LF.
    ''' </summary>
    Private Function SendCommand(ByVal command As String) As Boolean
        Try
            ' Returns False when no port has been created; a write that throws, such as on a
            ' closed port, is logged and also gives False.
            If (_serialPort IsNot Nothing) Then
                _serialPort.Write(command & vbCrLf)
                Return True
            End If
        Catch e As Exception
            Console.WriteLine(e.Message)
        End Try

        Return False
    End Function


    ''' <summary>
    ''' Polls every 50 ms until a CR arrives or the timeout passes, so one call can run up to
    ''' about 50 ms past the timeout. Times are in milliseconds. For
    ''' example, a timeout of 500 allows about ten polls. Anything read after the CR in the same
    ''' read is kept in the result. It returns "" when nothing arrives.
    ''' </summary>
    Private Function ReceiveSerial(ByVal timeout As Integer) As String

        ' Start time in whole milliseconds taken from DateTime ticks; the elapsed time in the loop
        ' is measured against it.
        Dim startMilliseconds As Long = DateTime.Now.Ticks / TimeSpan.TicksPerMillisecond
        Dim bStop As Boolean = False
        Dim dataReceive As String
        Console.WriteLine("ticks_inicio: " & startMilliseconds)
        ' A zero timeout means the default of 500 ms.
        If timeout = 0 Then
            timeout = 500
        End If
        dataReceive = ""
        Try
            If (_serialPort IsNot Nothing) Then
                While Not bStop
                    ' ReadExisting takes whatever is already buffered without blocking, so a reply
                    ' split over several polls accumulates here.
                    dataReceive += _serialPort.ReadExisting()
                    If (dataReceive.Contains(vbCr)) Then
                        Console.WriteLine("exit while: ")
                        Exit While
                    End If
                    Thread.Sleep(50)
                    ' Checked after each sleep; with a timeout of 500 the loop ends on the first
                    ' poll at which 500 ms or more have passed since the start.
                    bStop = DateTime.Now.Ticks / TimeSpan.TicksPerMillisecond - startMilliseconds >= timeout
                End While
                Console.WriteLine("ticks_fim: " & DateTime.Now.Ticks / TimeSpan.TicksPerMillisecond)
                Console.WriteLine("ReceivedSerial2: " & dataReceive)

                If (dataReceive Is Nothing) Then
                    dataReceive = ""
                End If
            End If
        Catch e As Exception
            ' On a read error the text gathered so far is still returned.
            If (dataReceive Is Nothing) Then
                dataReceive = ""
            End If
        End Try

        Return dataReceive
    End Function

    Public Function getVersionInfo() As String
        Dim dataReceive As String
        dataReceive = ""

        Try
            ' AndAlso skips the send when the port is closed; if initialize never ran, IsOpen
            ' throws, the Catch logs it, and "" is returned.
            If (_serialPort.IsOpen AndAlso SendCommand("@CV")) Then
                dataReceive = ReceiveSerial(500)
            End If
        Catch e As Exception
            Console.WriteLine(e.Message)
        End Try
        Return dataReceive
    End Function

    Public Function getOnHook() As Boolean
        '1 - alguem esta a falar
        '0 - a linha esta livre
        Dim dataReceive As String
        ' Starts at "0", so when the port is closed or the send fails the method returns True; an
        ' empty reply after a timeout returns False.
        dataReceive = "0"

        Try
            If (_serialPort.IsOpen AndAlso SendCommand("@CG?")) Then
                dataReceive = ReceiveSerial(500)
                Console.WriteLine("Resposta: " & dataReceive)
            End If
        Catch e As Exception
            Console.WriteLine(e.Message)
        End Try

        ' A "0" anywhere in the reply counts, so a reply of "10" also gives True.
        If (dataReceive.Contains("0")) Then
            Return True
        Else
            Return False
        End If

    End Function


    Public Function checkConnectionStatus() As Boolean
        'CX? does not exist

        Dim dataReceive As String

        dataReceive = ""

        Try
            If (_serialPort.IsOpen AndAlso SendCommand("@CX")) Then
                dataReceive = ReceiveSerial(500)
                Console.WriteLine("Resposta CX: " & dataReceive)
            End If
        Catch e As Exception
            Console.WriteLine(e.Message)
        End Try

        ' The reply only has to contain "F" somewhere; an empty reply from a timeout gives False.
        If (dataReceive.Contains("F")) Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function dialNumber(ByVal numero As String) As Boolean

        Dim dataReceive As String
        dataReceive = ""

        Try
            ' The number is appended unchanged, so "123" sends "@CI123" followed by CR LF.
            If (_serialPort.IsOpen AndAlso SendCommand("@CI" + numero)) Then
                dataReceive = ReceiveSerial(500)
                Console.WriteLine("Resposta CI: " & dataReceive)
            End If
        Catch e As Exception
            Console.WriteLine(e.Message)
        End Try

        If (dataReceive.Contains("F")) Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function getEvent(ByVal msecsTimeout As Integer) As String
        'retorna o evento
        'Descrição dos retornos
        'chamada =  IC:XXXX
        'retirar auscultador = OC_RX_AUDIO
        'fim de chamada = EndCall
        'roger = OC_RX_ROGER

        Dim dataReceive As String
        dataReceive = ""

        ' Sends nothing and only waits for data the device emits on its own; zero becomes 500 ms,
        ' the same default ReceiveSerial applies.
        If (msecsTimeout = 0) Then
            msecsTimeout = 500
        End If

        Try
            If (_serialPort.IsOpen) Then
                dataReceive = ReceiveSerial(msecsTimeout)
                Console.WriteLine("Resposta Evento: " & dataReceive)
            End If
        Catch e As Exception
            Console.WriteLine(e.Message)
        End Try

        Return dataReceive

    End Function

    Public Function getRXLevel() As Integer
        Dim dataReceive As String
        Dim retValue As Integer = 0
        dataReceive = ""

        Try
            If (_serialPort.IsOpen AndAlso SendCommand("@CN?")) Then
                dataReceive = ReceiveSerial(500)
                Console.WriteLine("Resposta CN?: " & dataReceive)
            End If
        Catch e As Exception
            Console.WriteLine(e.Message)
        End Try

        Try
            ' Val reads the leading number and stops at the first other character, so a reply of
            ' "7" plus CR gives 7 and an empty reply gives 0; the result is then converted to
            ' Integer.
            retValue = Val(dataReceive)
        Catch e As Exception
        End Try

        Return retValue
    End Function


    Public Function setRXLevel(ByVal RXlevel As Integer) As Boolean
        Dim dataReceive As String
        dataReceive = ""

        Try
            ' RXlevel is concatenated in decimal, so 3 sends "@CN3"; in the log line Str adds a
            ' leading space for non-negative values.
            If (_serialPort.IsOpen AndAlso SendCommand("@CN" & RXlevel)) Then
                dataReceive = ReceiveSerial(500)
                Console.WriteLine("Resposta CN" + Str(RXlevel) + " : " & dataReceive)
            End If
        Catch e As Exception
            Console.WriteLine(e.Message)
        End Try

        If (dataReceive.Contains("F")) Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function getRXMode() As Integer
        Dim dataReceive As String
        Dim retValue As Integer = 0
        dataReceive = ""

        Try
            If (_serialPort.IsOpen AndAlso SendCommand("@CM?")) Then
                dataReceive = ReceiveSerial(500)
                Console.WriteLine("Resposta CM?: " & dataReceive)
            End If
        Catch e As Exception
            Console.WriteLine(e.Message)
        End Try

        Try
            ' Parsed the same way as in getRXLevel, so a timeout yields 0, the same value as a
            ' mode reported as 0.
            retValue = Val(dataReceive)
        Catch e As Exception
        End Try

        Return retValue
    End Function


    Public Function setRXMode(ByVal RXmode As Integer) As Boolean
        Dim dataReceive As String
        dataReceive = ""

        Try
            ' The mode is appended in decimal like the level in setRXLevel, and success again
            ' means an "F" in the reply.
            If (_serialPort.IsOpen AndAlso SendCommand("@CM" & RXmode)) Then
                dataReceive = ReceiveSerial(500)
                Console.WriteLine("Resposta CM" + Str(RXmode) + " : " & dataReceive)
            End If
        Catch e As Exception
            Console.WriteLine(e.Message)
        End Try

        If (dataReceive.Contains("F")) Then
            Return True
        Else
            Return False
        End If

    End Function


    Public Function getId() As String
        Dim dataReceive As String
        Dim retValue As String = ""
        dataReceive = ""

        Try
            If (_serialPort.IsOpen AndAlso SendCommand("@CS?")) Then
                dataReceive = ReceiveSerial(500)
                Console.WriteLine("Resposta CS?: " & dataReceive)
            End If

            ' The reply is returned raw, including its trailing CR and any extra characters read
            ' in the same poll.
            retValue = dataReceive

        Catch e As Exception
            Console.WriteLine(e.Message)
        End Try

        Return retValue
    End Function


    Public Function setId(ByVal id As String) As Boolean
        Dim dataReceive As String
        dataReceive = ""

        Try
            ' The id text goes directly after "@CS" with no length or character check; success
            ' means an "F" in the reply.
            If (_serialPort.IsOpen AndAlso SendCommand("@CS" + id)) Then
                dataReceive = ReceiveSerial(500)
                Console.WriteLine("Resposta CS" + id + " : " & dataReceive)
            End If
        Catch e As Exception
            Console.WriteLine(e.Message)
        End Try

        If (dataReceive.Contains("F")) Then
            Return True
        Else
            Return False
        End If

    End Function

End Class
