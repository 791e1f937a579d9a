' IcBox keeps its SerialPort in a Shared field, so no two tests may run at the same time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class IcBoxTests
    Private ReadOnly device As New IcBoxDevice.IcBoxDevice()
    Private ReadOnly box As New IcBox()

    ''' <summary>Starts the box stand-in and opens IcBox on its line, as a caller would.</summary>
    Private Function OpenBox() As String
        Dim port As String = device.Start()
        Assert.True(box.initialize(port))
        Assert.True(box.openCom(port))
        Return port
    End Function

    <Fact>
    Public Sub GetPortsGivesTheMachinesPortNames()
        Assert.Equal(System.IO.Ports.SerialPort.GetPortNames(), box.GetPorts())
    End Sub

    <Fact>
    Public Sub NothingIsOpenBeforeInitializeOrWithNoPortName()
        ' A fresh copy of the library, whose Shared port no other test has set.
        Dim context As New System.Runtime.Loader.AssemblyLoadContext("fresh", True)
        Dim fresh As Object = Activator.CreateInstance(context.LoadFromAssemblyPath(GetType(IcBox).Assembly.Location).GetType(GetType(IcBox).FullName))
        Assert.False(fresh.isConnected())
        Assert.False(fresh.openCom(""))
    End Sub

    <Fact>
    Public Sub ConnectOpensAndClosesTheLine()
        Dim port As String = OpenBox()
        Assert.True(box.isConnected())
        ' initialize again closes the open port, so closeCom then frees the line.
        Assert.True(box.initialize(port))
        Assert.True(box.openCom(port))
        Assert.True(box.closeCom())
        Assert.False(box.isConnected())
        ' Only the stand-in's own end of the line is still open in this process.
        Assert.Equal(1, IO.Directory.GetFiles("/proc/self/fd").Count(Function(f) New IO.FileInfo(f).LinkTarget = port))
    End Sub

    <Fact>
    Public Sub GetVersionInfoGivesTheBoxVersion()
        OpenBox()
        Assert.Equal(IcBoxDevice.IcBoxDevice.Version, box.getVersionInfo().Trim())
    End Sub

    <Fact>
    Public Sub GetOnHookFollowsTheCall()
        OpenBox()
        Assert.True(box.getOnHook())
        Assert.True(box.dialNumber("1234"))
        Assert.False(box.getOnHook())
        device.SendEvent("EndCall")
        Assert.Equal("EndCall", box.getEvent(2000).Trim())
        Assert.True(box.getOnHook())
    End Sub

    <Fact>
    Public Sub CheckConnectionStatusIsTrueOnlyWhileOpen()
        OpenBox()
        Assert.True(box.checkConnectionStatus())
        box.closeCom()
        Assert.False(box.checkConnectionStatus())
    End Sub

    <Fact>
    Public Sub DialNumberIsRefusedWithoutANumber()
        OpenBox()
        Assert.True(box.dialNumber("1234"))
        Assert.False(box.dialNumber(""))
    End Sub

    <Fact>
    Public Sub GetEventGivesWhatTheBoxSendsOrNothing()
        OpenBox()
        Assert.Equal("", box.getEvent(200))
        device.SendEvent("IC:1234")
        Assert.Equal("IC:1234", box.getEvent(2000).Trim())
    End Sub

    <Fact>
    Public Sub SetRXLevelIsReadBack()
        OpenBox()
        Assert.True(box.setRXLevel(7))
        Assert.Equal(7, box.getRXLevel())
    End Sub

    <Fact>
    Public Sub SetRXModeIsReadBack()
        OpenBox()
        Assert.True(box.setRXMode(2))
        Assert.Equal(2, box.getRXMode())
    End Sub

    <Fact>
    Public Sub SetIdIsReadBackAndAnEmptyIdRefused()
        OpenBox()
        Assert.True(box.setId("A42"))
        Assert.Equal("A42", box.getId().Trim())
        Assert.False(box.setId(""))
    End Sub

    <Fact>
    Public Sub SleepWaitsAtLeastTheTimeGiven()
        Dim watch As Stopwatch = Stopwatch.StartNew()
        IcBox.Sleep(300)
        Assert.True(watch.ElapsedMilliseconds >= 300)
    End Sub
End Class
