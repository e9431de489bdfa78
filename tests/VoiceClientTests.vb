Imports VoiceClient
Imports VoiceClient.VC_CLASSLIB
Imports System.Threading

''' <summary>
''' 002_VoiceClient's jobs, through frmMain as the program starts it; the tests play the controller
''' on the stand-in CAN bus and the speech engine on TCP 127.0.0.1:5511.
''' </summary>
Public Class VoiceClientTests
    Implements IDisposable

    ''' <summary>
    ''' This serial is written to vci-devices.txt as the only listed adapter. The client's adapter
    ''' label starts with it.
    ''' </summary>
    Private Const Adapter As String = "HW000000000012AB"
    ''' <summary>
    ''' xUnit creates a new test class instance for each test, so each test gets its own controller,
    ''' and Dispose releases it.
    ''' </summary>
    Private ReadOnly Bus As New Controller
    Private Client As frmMain
    Private Engine As SpeechEngine

    ''' <summary>Starts the program as a new process would, with the values its modules start with.</summary>
    Private Function Start(Optional adapterListed As Boolean = True, Optional soundCards As String = "") As frmMain
        NewWorkDir(soundCards)
        If adapterListed Then File.WriteAllText("vci-devices.txt", Adapter)
        ' These are module-level values that outlive a form in the same process. They are reset so
        ' each start behaves like a fresh process.
        INTERFACE_CONNECTED = False
        CONN_STATE_SE = False
        Serial_Number_USB2CAN = ""
        Client = StartForm(Function() New frmMain)
        Return Client
    End Function

    ''' <summary>Waits for the controller link, then connects the speech engine.</summary>
    Private Function Speak() As SpeechEngine
        ' The engine is only connected after the controller link is up. The client then shows
        ' "True" as its speech-engine state.
        Assert.True(Connected())
        Engine = New SpeechEngine
        Assert.True(WaitFor(Function() Client.lblSEState.Text = "True"))
        Return Engine
    End Function

    ''' <summary>The left/right, up/down and in/out speeds of each data frame sent since Bus.Clear.</summary>
    Private Function Speeds() As List(Of Integer())
        ' Data frames are laid out as channel, packet number, then three speed bytes read as
        ' signed values. For example, byte 131 becomes 131 - 256 = -125.
        Return Bus.Received(&H321).Select(Function(f) f.Skip(2).Take(3).Select(Function(b) If(b > 127, b - 256, CInt(b))).ToArray()).ToList()
    End Function

    Private Function Moving() As Boolean
        ' The Enable pin stays high for as long as a move is running.
        Return Pin(GPIO_Port.Enable)
    End Function

    Private Function Connected() As Boolean
        Return WaitFor(Function() Client.lblMCState.Text = "Connected")
    End Function

    ''' <summary>
    ''' Disposal order is the engine connection first, then the client form, then the bus.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Engine IsNot Nothing Then Engine.Dispose()
        If Client IsNot Nothing Then CloseForm(Client)
        Bus.Dispose()
    End Sub

    <Fact>
    Sub FirstStartAsksSerialAndModelAndShowsThem_CancelOrEmptySerialQuits()
        StoreSerial(Nothing)
        ' Cancel quits even though a serial was typed.
        AnswerDialog(Of dgSelectModel)(Sub(d) d.edSeriennummer.Text = "A12345", cancel:=True)
        Dim messages As New List(Of String)
        AnswerMessageBoxes(messages)
        Start()
        Assert.True(WaitFor(Function() Not UiThread.IsAlive), "the program quits")
        Assert.Equal({"Exit Program"}, messages)
        Assert.Null(Settings().GetValue("SerialNumber"))

        AnswerDialog(Of dgSelectModel)(Sub(d) d.edSeriennummer.Text = "")
        Start()
        Assert.True(WaitFor(Function() Not UiThread.IsAlive), "an empty serial quits as well")
        ' AnswerMessageBoxes was set up once, so messages keep adding up across starts.
        Assert.Equal({"Exit Program", "Exit Program"}, messages)
        Assert.Null(Settings().GetValue("SerialNumber"))

        AnswerDialog(Of dgSelectModel)(Sub(d)
                                           d.edSeriennummer.Text = "A12345"
                                           d.rdARTipsolo.Checked = True
                                       End Sub)
        Start()
        Assert.Equal(&H41003039, CInt(Settings().GetValue("SerialNumber")))
        Assert.Equal(1, CInt(Settings().GetValue("Model")))
        ' The client shows the serial as typed and model 1 as "ARTipsolo", while the setting keeps
        ' the packed integer.
        Assert.Equal("A12345", Client.lblSNVC.Text)
        Assert.Equal("ARTipsolo", Client.lblModel.Text)
        Assert.Equal("3.0.0", Client.lblVerVC.Text)
        CloseForm(Client)

        Start()
        Assert.Empty(Application.OpenForms.OfType(Of dgSelectModel))
        Assert.Equal("A12345", Client.lblSNVC.Text)
    End Sub

    <Fact>
    Sub FirstAdapterIsOpenedAndShown_NoneIsLogged()
        StoreSerial("1000")
        Start()
        Assert.Equal("True", Client.lblUSB2CANState.Text)
        Assert.StartsWith(Adapter, Client.lblSNUSB2CAN.Text)
        Assert.True(INTERFACE_CONNECTED)
        CloseForm(Client)

        Start(adapterListed:=False)
        Assert.Equal("False", Client.lblUSB2CANState.Text)
        Assert.Contains("no interface found", LogText())
    End Sub

    <Fact>
    Sub AdapterPluggedInAndPulledOutWhileRunning()
        StoreSerial("1000")
        Start(adapterListed:=False)
        ' The adapter list is changed while the client runs. The client must notice both the new
        ' adapter and its removal without being restarted.
        File.WriteAllText("vci-devices.txt", Adapter)
        Assert.True(WaitFor(Function() Client.lblUSB2CANState.Text = "True"))
        Assert.StartsWith(Adapter, Client.lblSNUSB2CAN.Text)
        Assert.True(Connected(), "the controller link comes up on the new adapter")
        File.Delete("vci-devices.txt")
        Assert.True(WaitFor(Function() Client.lblUSB2CANState.Text = "False"))
        Assert.Equal("", Client.lblSNUSB2CAN.Text)
    End Sub

    <Fact>
    Sub InitCarriesSerialUntilAckThenVersionDecidesAndSilenceDisconnects()
        StoreSerial("A12345", 1)
        ' With the controller not answering, the client keeps sending INIT on &H328.
        Bus.Answer = False
        Start()
        Assert.True(WaitFor(Function() Bus.Received(&H328).Count >= 2), "INIT repeats until answered")
        ' The first four bytes are &H41003039 with the low byte first: &H39, &H30, &H00, &H41.
        Assert.Equal(New Byte() {&H39, &H30, 0, &H41, 0, 0, 3, 0}, Bus.Received(&H328)(0))
        ' An answer on &H330 carrying these values leaves the link marked "Incompatibel" instead
        ' of "Connected".
        Bus.Send(&H330, 0, 0, 1, 1, 3)
        Assert.True(WaitFor(Function() Client.lblMCState.Text = "Incompatibel"))
        CloseForm(Client)

        Bus.Answer = True
        Start()
        Assert.True(Connected())
        Bus.Clear()
        Assert.True(WaitFor(Function() Bus.Received(&H321).Count > 0))
        ' Byte 0 of every data frame is the bus channel.
        Assert.Equal(Bus.Channel, Bus.Received(&H321)(0)(0))
        ' Once the answers stop, the client drops the link without any explicit message.
        Bus.Answer = False
        Assert.True(WaitFor(Function() Client.lblMCState.Text = "NotConnected"), "silence ends the link")
    End Sub

    <Fact>
    Sub IdleDataCycleSendsZeroSpeedsWithRisingPacketNumbers()
        StoreSerial("1000")
        Start()
        Assert.True(Connected())
        ' 500 ms of idle cycling yields at least five frames. Each frame carries zero speeds, and
        ' its packet number is one more than the frame before.
        Thread.Sleep(500)
        Dim frames = Bus.Received(&H321)
        Assert.True(frames.Count >= 5)
        Assert.All(frames, Sub(f) Assert.Equal(New Byte() {Bus.Channel, f(1), 0, 0, 0, 0}, f))
        Dim last = frames.Count - 1
        Assert.Equal(CByte(frames(last - 1)(1) + 1), frames(last)(1))
    End Sub

    <Fact>
    Sub ConfigFileVersion0FillsTables_Version1SelectsSpeed_NoneGivesDefaults()
        StoreSerial("1000")
        Dim config As String = Application.StartupPath & "\VoiceClient.cfg"
        Try
            ' A version-0 file is laid out as byte 0 = version, then 18 speed bytes valued 1..18,
            ' then 30 little-endian shorts valued 100..3000. Each expected value therefore shows
            ' which file entry filled a table slot. SPEEDSETTINGS(2,3) is 8, the 8th speed byte,
            ' and DURATION(3,3) is 1300, the 13th duration.
            Dim speeds = Enumerable.Range(1, 18).Select(Function(i) CByte(i))
            Dim durations = Enumerable.Range(1, 30).SelectMany(Function(i) BitConverter.GetBytes(CShort(i * 100)))
            File.WriteAllBytes(config, {CByte(0)}.Concat(speeds).Concat(durations).ToArray())
            Start()
            Assert.Equal(CSByte(3 * 2 + 2), SPEEDSETTINGS(2, 3))
            Assert.Equal(CShort((5 * 2 + 3) * 100), DURATION(3, 3))
            Assert.Equal(1500S, DURATION(4, 5))
            CloseForm(Client)

            ' Version 1 only selects a speed, here 3. The tables keep their defaults, such as 100
            ' and 4000.
            File.WriteAllBytes(config, {CByte(1), CByte(3)})
            Start()
            Assert.Equal("3", Client.lblSpeed.Text)
            Assert.Equal(100, CInt(SPEEDSETTINGS(2, 3)))
            Assert.Equal(4000S, DURATION(5, 1))
            CloseForm(Client)
        Finally
            File.Delete(config)
        End Try
        Start()
        Assert.Equal("2", Client.lblSpeed.Text)
        Assert.Equal(100, CInt(SPEEDSETTINGS(2, 3)))
        Assert.Equal(4000S, DURATION(5, 1))
    End Sub

    <Fact>
    Sub SpeechEngineConnectsSendsAndDisconnects()
        StoreSerial("1000")
        Start()
        Dim engine = Speak()
        ' The version the engine reports shows up as the protocol label and in the log.
        engine.Say(mike:=4, version:=2)
        Assert.True(WaitFor(Function() Client.lblProtokolV.Text = "2"))
        Assert.Equal("87", Client.lblConf.Text)
        Assert.Contains("SE Data received: VERSION =2", LogText())
        engine.Dispose()
        Assert.True(WaitFor(Function() Client.lblSEState.Text = "False"))
    End Sub

    <Fact>
    Sub SpeedWordSelectsSpeed_MoveRunsForItsDurationThenOpensMike()
        StoreSerial("1000")
        Start()
        Dim engine = Speak()
        ' A command word followed by a distance word selects a speed rather than moving. Distance
        ' 4 gives speed 3, and elsewhere distance 1 gives speed 1.
        engine.Say(command:=1)
        engine.Say(distance:=4)
        Assert.True(WaitFor(Function() Client.lblSpeed.Text = "3"))

        ' The controller reports motion from here on, so the move runs for its duration instead of
        ' ending on non-moving frames.
        Bus.Moving = True
        Bus.Clear()
        engine.Say(distance:=1)
        engine.Say(direction:=2)
        Assert.True(WaitFor(Function() engine.OpenMikes() = 1), "the end of the move opens the mike")
        ' At speed 3 in direction 2, only the first axis moves, at -125. The move lasts its
        ' duration, between 4 and 12 data frames. An &H5F0 frame with byte 0 = 1 accompanies it.
        Dim moves = Speeds().Where(Function(s) s(0) <> 0).ToList()
        Assert.All(moves, Sub(s) Assert.Equal({-125, 0, 0}, s))
        Assert.InRange(moves.Count, 4, 12)
        Assert.Contains(Bus.Received(&H5F0), Function(f) f(0) = 1)
        Assert.True(WaitFor(Function() Not Moving()))
    End Sub

    <Fact>
    Sub UpDownCombinationMovesBothAxes_OpeningBeyondLimitIsRefused()
        StoreSerial("1000")
        Start()
        Dim engine = Speak()
        Bus.Moving = True
        engine.Say(distance:=1)
        ' Two direction words before the move combine, giving 100 on both the first and second
        ' axes.
        engine.Say(direction:=64)
        engine.Say(direction:=1)
        Assert.True(WaitFor(Function() Speeds().Any(Function(s) s.SequenceEqual({100, 100, 0}))))
        Assert.True(WaitFor(Function() Not Moving()))

        Bus.Clear()
        ' This combination is refused. The client answers with a second mike opening, and only
        ' zero speeds follow. OpenMikes keeps counting since the engine connected.
        engine.Say(distance:=8)
        engine.Say(direction:=32)
        Assert.True(WaitFor(Function() engine.OpenMikes() = 2), "refused with an open mike")
        Thread.Sleep(300)
        Assert.All(Speeds(), Sub(s) Assert.Equal({0, 0, 0}, s))
    End Sub

    <Fact>
    Sub SavedPositionIsTargetOfGoTo_ReturnGoesBack()
        StoreSerial("1000")
        Start()
        Dim engine = Speak()
        ' Command 16 with a distance saves the position the controller reports at that moment. X,
        ' Y and Z are changed only afterwards, and the sleep lets status frames carry the new
        ' values.
        engine.Say(command:=16)
        engine.Say(distance:=2)
        Bus.X = 500 : Bus.Y = 600 : Bus.Z = 700
        Thread.Sleep(200)
        Bus.Moving = True
        Bus.Clear()
        engine.Say(command:=32)
        engine.Say(distance:=2)
        ' The go-to target on &H322 is three little-endian 16-bit values: 100, 200 and 300 (44 +
        ' 256).
        Dim saved As Byte() = {100, 0, 200, 0, 44, 1}
        Assert.True(WaitFor(Function() Bus.Received(&H322).Any(Function(f) f.Skip(2).SequenceEqual(saved))))
        Assert.True(Moving())

        ' Any word during motion stops the move.
        engine.Say(command:=4)
        Assert.True(WaitFor(Function() Not Moving()), "a word during motion stops it")
        Bus.Clear()
        engine.Say(command:=2)
        ' The return target is 500, 600 and 700 (&H1F4, &H258, &H2BC), where the go-to began, not
        ' the saved position.
        Dim back As Byte() = {&HF4, 1, &H58, 2, &HBC, 2}
        Assert.True(WaitFor(Function() Bus.Received(&H322).Any(Function(f) f.Skip(2).SequenceEqual(back))), "return goes to where the last move began")
    End Sub

    <Fact>
    Sub DirectionWithoutDistanceCancels_RepeatedPacketNumberStops()
        StoreSerial("1000")
        Start()
        Dim engine = Speak()
        ' A direction without a pending distance is cancelled by opening the mike, and nothing
        ' moves.
        engine.Say(direction:=1)
        Assert.True(WaitFor(Function() engine.OpenMikes() = 1))
        Assert.False(Moving())

        Bus.Moving = True
        engine.Say(distance:=16)
        engine.Say(direction:=1)
        Assert.True(WaitFor(Function() Moving()))
        ' Repeating the previous packet number stops the move, and only zero speeds follow.
        engine.Say(direction:=1, same:=True)
        Assert.True(WaitFor(Function() Not Moving()))
        Bus.Clear()
        Thread.Sleep(300)
        Assert.All(Speeds(), Sub(s) Assert.Equal({0, 0, 0}, s))
    End Sub

    <Fact>
    Sub MikeStatesAreShown_CloseDuringMotionBecomesOpen()
        StoreSerial("1000")
        Start()
        Dim engine = Speak()
        ' Mike states sent by the engine are shown and drive the open-mike LED, but they never
        ' count as the client opening the mike.
        engine.Say(mike:=4)
        Assert.True(WaitFor(Function() Client.lblMikeState.Text = "4"))
        Assert.True(Pin(GPIO_Port.LEDMikeOpen))
        engine.Say(mike:=2)
        Assert.True(WaitFor(Function() Client.lblMikeState.Text = "2"))
        Assert.False(Pin(GPIO_Port.LEDMikeOpen))
        Assert.Equal(0, engine.OpenMikes())

        Bus.Moving = True
        engine.Say(distance:=16)
        engine.Say(direction:=4)
        Assert.True(WaitFor(Function() Moving()))
        ' A close arriving during motion is answered by reopening the mike. The label stays at 4
        ' and the move continues.
        engine.Say(mike:=4)
        engine.Say(mike:=2)
        Assert.True(WaitFor(Function() engine.OpenMikes() = 1), "the close is answered with open mike")
        Assert.Equal("4", Client.lblMikeState.Text)
        Assert.True(Moving())
    End Sub

    <Fact>
    Sub PendingSelectionIsCancelledOneSecondAfterTheLastPacket()
        StoreSerial("1000")
        Start()
        Dim engine = Speak()
        ' A lone distance is dropped about one second after the last packet. No opening comes by
        ' 600 ms, but one arrives within the next two seconds. After that, a direction alone is
        ' cancelled again.
        engine.Say(distance:=1)
        Thread.Sleep(600)
        Assert.Equal(0, engine.OpenMikes())
        Assert.True(WaitFor(Function() engine.OpenMikes() = 1, 2000))
        engine.Say(direction:=1)
        Assert.True(WaitFor(Function() engine.OpenMikes() = 2), "the distance is gone")
        Assert.False(Moving())
    End Sub

    <Fact>
    Sub PositioningEndsAfterFiveNonMovingFramesAndOpensMike()
        StoreSerial("1000")
        Start()
        Dim engine = Speak()
        engine.Say(command:=16)
        engine.Say(distance:=1)
        Bus.Moving = True
        engine.Say(command:=32)
        engine.Say(distance:=1)
        Assert.True(WaitFor(Function() Moving()))
        ' As long as the controller reports moving frames, positioning keeps running and the mike
        ' stays closed.
        Thread.Sleep(700)
        Assert.True(Moving(), "moving frames keep it going")
        Assert.Equal(0, engine.OpenMikes())
        Bus.Moving = False
        Assert.True(WaitFor(Function() engine.OpenMikes() = 1))
        Assert.False(Moving())
    End Sub

    <Fact>
    Sub ErrorFrameWithBit0StopsRunningMove()
        StoreSerial("1000")
        Start()
        Dim engine = Speak()
        Bus.Moving = True
        engine.Say(distance:=16)
        engine.Say(direction:=1)
        Assert.True(WaitFor(Function() Moving()))
        ' An error frame on &H332 with bit 0 set stops the move and sends &H5F0 with byte 0 = 0.
        ' No data frames follow within 300 ms.
        Bus.Send(&H332, Bus.Channel, 1)
        Assert.True(WaitFor(Function() Not Moving()))
        Assert.Equal(New Byte() {0}, Bus.Received(&H5F0).Last())
        Bus.Clear()
        Thread.Sleep(300)
        Assert.Empty(Bus.Received(&H321))
    End Sub

    <Fact>
    Sub HeadsetAndLedsFollowTheState()
        StoreSerial("1000")
        ' With no controller answer, the headset LED is on and the connected LED is off. Default
        ' speed 2 lights speed LEDs 1 and 2, while speed 1 lights only LED 1.
        Bus.Answer = False
        Start(soundCards:=UsbHeadset)
        Assert.Equal("True", Client.lblHeadSetState.Text)
        Assert.True(Pin(GPIO_Port.LEDHeadset))
        Assert.True(Pin(GPIO_Port.LEDSpeed1) And Pin(GPIO_Port.LEDSpeed2) And Not Pin(GPIO_Port.LEDSpeed3))
        Assert.False(Pin(GPIO_Port.LEDConnected))
        Bus.Answer = True
        Dim engine = Speak()
        Assert.True(Pin(GPIO_Port.LEDConnected))
        Assert.True(Pin(GPIO_Port.LEDReady), "interface and speech engine are up")
        engine.Say(command:=1)
        engine.Say(distance:=1)
        Assert.True(WaitFor(Function() Client.lblSpeed.Text = "1"))
        Assert.True(Pin(GPIO_Port.LEDSpeed1) And Not Pin(GPIO_Port.LEDSpeed2) And Not Pin(GPIO_Port.LEDSpeed3))
    End Sub

    <Fact>
    Sub EachStartLogsToItsFile_StagedLoaderIsMoved()
        StoreSerial("1000")
        NewWorkDir()
        File.WriteAllText("d:\vc\vcloader.exe", "staged")
        Client = StartForm(Function() New frmMain)
        ' Each start writes exactly one log named by an 8-digit and 6-digit stamp. The loader
        ' staged in d:\vc is moved to d:\vcloader and noted in that log.
        Dim logs = Directory.GetFiles(".").Where(Function(f) Text.RegularExpressions.Regex.IsMatch(f, "d:\\log\\\d{8}-\d{6}\.log$")).ToList()
        Assert.Single(logs)
        Assert.Contains("System started", File.ReadAllText(logs(0)))
        Assert.Contains("Loader updated", File.ReadAllText(logs(0)))
        Assert.Equal("staged", File.ReadAllText("d:\vcloader\vcloader.exe"))
        Assert.False(File.Exists("d:\vc\vcloader.exe"))
    End Sub

    <Fact>
    Sub ClosingStopsEverythingAndLogsShutdown()
        StoreSerial("1000")
        Start()
        Assert.True(Connected())
        ' Closing clears the connected LED, logs the shutdown and stops the data cycle. It also
        ' stops listening on port 5511, so a new connection is refused.
        CloseForm(Client)
        Assert.False(Pin(GPIO_Port.LEDConnected))
        Assert.Contains("Shutdown", LogText())
        Bus.Clear()
        Thread.Sleep(300)
        Assert.Empty(Bus.Received(&H321))
        Assert.Throws(Of Net.Sockets.SocketException)(Sub() Call New Net.Sockets.TcpClient().Connect("127.0.0.1", 5511))
    End Sub
End Class
