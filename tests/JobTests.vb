' One test a job of ../shared/JOBS.md: the library's public calls against the device stand-in.
' The module's state is shared, so the tests run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class JobTests
    Implements IDisposable

    Private unit As ProbeUnit

    ' UniMosOpen sends pump off, then up fast three times.
    Private Const OpenCommands = 4

    ' Opens the library on a stand-in on COM7, as a caller would.
    Private Sub Connect(Optional ByVal contactDelayMs As Integer = 300)
        unit = New ProbeUnit(7, contactDelayMs)
        Assert.Equal("7", UniMosOpen(7))
        WaitFor(Function() unit.Commands().Count >= OpenCommands)
    End Sub

    ' Polls for up to 5 s, or the given time.
    Private Shared Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal ms As Integer = 5000) As Boolean
        Dim watch = Diagnostics.Stopwatch.StartNew()
        Do Until condition()
            If watch.ElapsedMilliseconds > ms Then Return False
            Threading.Thread.Sleep(10)
        Loop
        Return True
    End Function

    ' Waits until the commands after the first skip have arrived, then compares them.
    Private Sub AssertArrived(ByVal skip As Integer, ParamArray expected As String())
        WaitFor(Function() unit.Commands().Count >= skip + expected.Length)
        Threading.Thread.Sleep(150)
        Assert.Equal(expected, unit.Commands().Skip(skip))
    End Sub

    ' UniMos_GetMess blocks until a measurement ends; this gives it 6 s.
    Private Shared Function Measurement() As String
        Dim mess = Task.Run(Function() UniMos_GetMess())
        Return If(mess.Wait(6000), mess.Result, "timeout")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        UniMosClose()
        If unit IsNot Nothing Then unit.Dispose()
    End Sub

    <Fact>
    Public Sub OpenOnGivenPortSwitchesPumpOffAndMovesUp()
        Connect()
        AssertArrived(0, "p", "H", "H", "H")
    End Sub

    <Fact>
    Public Sub OpenOnWrongPortFindsDeviceOrReturnsEmpty()
        Assert.Equal("", UniMosOpen(9))
        unit = New ProbeUnit(7)
        Assert.Equal("7", UniMosOpen(9))
    End Sub

    <Fact>
    Public Sub CloseMovesUpSwitchesPumpOffAndClosesPort()
        Connect()
        Assert.Equal(1, UniMosClose())
        AssertArrived(OpenCommands, "H", "H", "H", "p")
        Assert.False(UniMosPort1.IsOpen)
    End Sub

    <Fact>
    Public Sub CalibrationEndsInCalEnd()
        Connect()
        get_cal = ""
        Assert.Equal(1, UniMosCal())
        Assert.True(WaitFor(Function() get_cal = "cal_end"))
        Assert.Contains("K", unit.Commands())
    End Sub

    <Fact>
    Public Sub StepMovesAreSentOnceUntilAnotherMoveOrStop()
        Connect()
        UniMosMoveUp_S()
        UniMosMoveUp_L()
        UniMosMoveUp_L()
        UniMosMoveDown_S()
        UniMosMoveDown_S()
        UniMosMoveDown_L()
        UniMosMoveDown_L()
        UniMosMove_Stopp()
        UniMosMoveDown_L()
        AssertArrived(OpenCommands, "h", "h", "h", "R", "r", "s", "r")
    End Sub

    <Fact>
    Public Sub SpeedsGoOutAsNextStepOfFive()
        Connect()
        UniMosMoveUp_G(33)
        UniMosMoveDown_G(7)
        UniMosMoveUp_G(96)
        UniMosMoveDown_G(61)
        AssertArrived(OpenCommands, "G+35", "G-20", "G+100", "G-65")
    End Sub

    <Fact>
    Public Sub ContinuousMoveThenStop()
        Connect()
        UniMosMove_D()
        UniMosMove_Stopp()
        AssertArrived(OpenCommands, "D35", "s")
    End Sub

    <Theory>
    <InlineData(300)>
    <InlineData(0)>
    Public Sub ProbingEndsInMeasurementAndSwitch(ByVal contactDelayMs As Integer)
        ' With a delay of 0 the stand-in never touches, and the 4 s limit ends the probing.
        Connect(contactDelayMs)
        Assert.Equal(1, UniMosMove_A())
        Assert.Equal("a", Measurement())
        Assert.Equal("e", UniMos_GetSwitch())
        Assert.Contains("r", unit.Commands())
        Assert.Contains("m", unit.Commands())
    End Sub

    <Fact>
    Public Sub HoldForceSwitchesPumpOffAndReleasesMeasurement()
        Connect()
        Assert.Equal(1, UniMosMove_M())
        AssertArrived(OpenCommands, "m", "p", "p")
        Assert.Equal("a", Measurement())
    End Sub

    <Fact>
    Public Sub PumpStateFollowsDeviceAnswers()
        Connect()
        UniMosPump_on()
        UniMosState_pump()
        Assert.True(WaitFor(Function() UniMos_GetPump() = "p_on"))
        UniMosPump_off()
        UniMosState_pump()
        Assert.True(WaitFor(Function() UniMos_GetPump() = "p_off"))
    End Sub

    <Fact>
    Public Sub DeletedSwitchStaysEmptyWhenFurtherFramesArrive()
        Connect()
        UniMosMoveDown_L()
        Assert.True(WaitFor(Function() UniMos_GetSwitch() = "e"))
        UniMos_DELSwitch()
        Assert.Equal("", UniMos_GetSwitch())
        UniMosPump_on()
        Assert.True(WaitFor(Function() UniMos_GetPump() = "p_on"))
        Assert.Equal("", UniMos_GetSwitch())
    End Sub

    <Fact>
    Public Sub DirectTravelFramesArrive()
        Connect()
        UniMosSend_MoveDown_L()
        UniMosSend_MoveUp_L()
        UniMosSend_Move_M()
        AssertArrived(OpenCommands, "Fr58", "Fh35", "Fm21")
    End Sub

    <Fact>
    Public Sub RepliesSetStateOnlyWithRightChecksum()
        Connect()
        unit.Answer("$E")
        Assert.True(WaitFor(Function() UniMos_GetSwitch() = "E"))
        ' $e with checksum 2 instead of 1, then the pump's answer as a marker
        unit.Send({2, 55, 48, 36, 101, 2, 13})
        UniMosPump_on()
        Assert.True(WaitFor(Function() UniMos_GetPump() = "p_on"))
        Assert.Equal("E", UniMos_GetSwitch())
        move = False
        UniMosMoveUp_L()
        Assert.True(WaitFor(Function() move))
    End Sub

    <Fact>
    Public Sub RepliesAreReadAsTheyArriveWithoutWaitingForMore()
        Connect()
        Threading.Thread.Sleep(300)
        ' Right after a pump report the next one is a second away.
        get_pump = ""
        Assert.True(WaitFor(Function() get_pump <> ""))
        ' A receive event with nothing left to read returns at once.
        Assert.True(Task.Run(Sub() UniMosPort1_DataReceived(UniMosPort1, Nothing)).Wait(300))
        ' The tail of a frame, as when the port opens mid-frame, then $e: $e is taken at once.
        unit.Send({101, 2, 13, 2, 54, 48, 36, 101, 2, 13})
        Assert.True(WaitFor(Function() UniMos_GetSwitch() = "e", 500))
    End Sub

End Class
