' Runs the main window of a voice-control bridge: word packets from a speech engine arrive over
' TCP/IP through VC_TCPIP and are turned into a pending command, distance, direction and speed,
' which then become motion or positioning requests sent over CAN through VC_CAN. Form_Load reads
' settings, opens the CAN device and the TCP listener and starts TIMER_CONNECT, which sends
' VC_INIT_MC until an MC_ACK_VC reply marks the controller connected and starts TIMER_SEND_DATA.
' Each TIMER_SEND_DATA tick sends a speed or target packet while StartMovement or StartPositioning
' has work left, and StopMovement clears that work. MC_DATA_VC feedback updates the current
' position, keeps the link alive and ends motion after several idle frames. The Enable property,
' mirrored on a GPIO line and a CAN message, is the shared flag for active motion, and SetStatus
' refreshes LEDs and labels after each state change.
#Region "Imports"

Imports System.Threading
Imports Microsoft.Win32
Imports VoiceClient.VC_CLASSLIB

#End Region

Public Class frmMain

#Region "Variables"

#Region "Objects"

    ''' <summary>
    ''' CAN side. It is created in Form_Load before anything sets Enable, because the Enable setter
    ''' sends through it. Its InterfaceChanged and MessageReceived events drive hot-plug and
    ''' feedback handling.
    ''' </summary>
    Private WithEvents mVC_CAN As VC_CAN
    ''' <summary>
    ''' TCP/IP side to the speech engine: MessageReceived delivers word packets, and SendOpenMike
    ''' writes back through MessageSend.
    ''' </summary>
    Private WithEvents mVC_TCPIP As VC_TCPIP

#End Region

    ''' <summary>
    ''' First device from BuildDeviceList; it is replaced in mVC_CAN_InterfaceChanged when a device
    ''' is plugged in.
    ''' </summary>
    Private USB2CAN As Ixxat.Vci3.IVciDevice
    ''' <summary>
    ''' Windows device-change message id, watched in WndProc to rescan for the headset.
    ''' </summary>
    Const WM_DEVICECHANGE As Integer = &H219

#Region "Data for outgoing CAN messages"
    ''' <summary>
    ''' Last confidence from the speech engine, shown in lblConf. Version-2 packets carry it in byte
    ''' 6; all other versions count as 100.
    ''' </summary>
    Private CONFIDENCE As Byte

#End Region

#Region "Command|Direction|Distance current user input"

    ''' <summary>
    ''' Pending command word (for example speed, save or restore) waiting for a distance word; 0
    ''' means none. It is cleared once used, by any direction word, by StartMovement and
    ''' StartPositioning, and by TIMER_INPUT_TIMEOUT.
    ''' </summary>
    Private SELECTED_COMMAND As Byte
    ''' <summary>
    ''' 0, or the up/down modifier word waiting to be combined with a following left or right word.
    ''' </summary>
    Private SELECTED_DIRECTION As Short
    ''' <summary>
    ''' Raw distance word. A direction word only moves when this is nonzero, and DistanceToIndex
    ''' turns it into a DURATION row.
    ''' </summary>
    Private SELECTED_DISTANCE As Byte
    ''' <summary>
    ''' Row of SPEEDSETTINGS, 1 to 3. It is also shown on the speed LEDs as a thermometer bar.
    ''' </summary>
    Private SELECTED_SPEED_INDEX As Byte

#End Region

#Region "Mike"
    ''' <summary>
    ''' True while FindMike sees a USB audio device; drives LEDHeadset and lblHeadSetState.
    ''' </summary>
    Private MIKE_CONNECTED As Boolean
    ''' <summary>
    ''' Last microphone state reported in byte 5 of a speech packet, compared against MikeState
    ''' values.
    ''' </summary>
    Private MIKE_STATE As Byte
#End Region

    ''' <summary>
    ''' Position from the latest MC_DATA_VC frame. It is copied into SAVEPOS when a position is
    ''' saved or a new motion starts.
    ''' </summary>
    Private CURRENT_POS_X As Short
    Private CURRENT_POS_y As Short
    Private CURRENT_POS_z As Short

    ''' <summary>
    ''' Speeds of the last StartMovement. TIMER_SEND_DATA keeps sending them, and the move command
    ''' replays them.
    ''' </summary>
    Private SELECTED_SPEED_InOut As SByte
    Private SELECTED_SPEED_LeftRight As SByte
    Private SELECTED_SPEED_UpDown As SByte

    ''' <summary>
    ''' Duration of the last movement, used by the move command. A word that interrupts a movement
    ''' zeroes it, so a following move does nothing, because StartMovement needs a positive
    ''' duration.
    ''' </summary>
    Private LastDuration As Short
    ''' <summary>
    ''' Factor applied to every speed sent. MC_ACK_VC sets it to 0.5 for newer controller versions
    ''' and to 1 otherwise.
    ''' </summary>
    Private SpeedAdjustment As Single = 1

    ''' <summary>
    ''' Positioning target. All three zero means no positioning is active, which is what
    ''' TIMER_SEND_DATA and StartPositioning test.
    ''' </summary>
    Private TARGET_POS_X As Short
    Private TARGET_POS_y As Short
    Private TARGET_POS_z As Short

    ''' <summary>
    ''' Milliseconds of timed movement left. TIMER_SEND_DATA subtracts the real time between ticks
    ''' and stops sending speeds once it reaches 0 or below.
    ''' </summary>
    Private RemainingDuration As Short

#Region "Data-Package"
    ''' <summary>
    ''' Rolling counter for packets to the controller. After 254 it goes to 0, so the value 255 is
    ''' never sent.
    ''' </summary>
    Private MC_DATAPACKET As Byte
    ''' <summary>
    ''' Rolling counter for SendOpenMike packets, with the same 1..254 then 0 sequence.
    ''' </summary>
    Private VC_DATAPACKET As Byte
    ''' <summary>
    ''' Number of the last accepted speech packet. The start value of -1 lets the first packet
    ''' through; a TCP connection change sets it to 0.
    ''' </summary>
    Private LAST_SE_DATAPACKET As Short = -1
    ''' <summary>
    ''' Consecutive MC_DATA_VC frames without bit 0 of the subindex. Once it is above 3, an active
    ''' motion is stopped.
    ''' </summary>
    Private NoMoveCount As Byte

#End Region

    ''' <summary>
    ''' TIMER_CONNECT ticks since the last MC_DATA_VC frame from a connected controller on our
    ''' channel.
    ''' </summary>
    Private TimeOutCounter As Byte

    ''' <summary>
    ''' DateAndTime.Timer value (seconds since midnight) at the last TIMER_SEND_DATA tick, used to
    ''' measure the real spacing of ticks.
    ''' </summary>
    Private TIMER_DATA_LASTLOOP As Double

    ''' <summary>
    ''' Set once in Form_Load from the start time, so each run appends to a file of its own.
    ''' </summary>
    Private LogFileName As String

#End Region

#Region "Enable"

    ''' <summary>
    ''' Shared motion flag. It reads back the Enable GPIO line, so without KTAPI it is always False,
    ''' and the checks on it (idle-frame stop, word interruption, short timeout) then never fire.
    ''' </summary>
    Private Property Enable As Boolean
        Get

            If KTapiAvailable Then
                Return KTAPI.GetGPIOState(GPIO_Port.Enable)
            End If

            Return False

        End Get
        Set(value As Boolean)

            ' SV_DATA_SB is sent on every set, even when the value is unchanged, so repeated sets
            ' from TIMER_SEND_DATA repeat the CAN message.
            If value Then
                mVC_CAN.Send_SV_DATA_SB(1)
            Else
                mVC_CAN.Send_SV_DATA_SB(0)
            End If


            If (VC_CLASSLIB.KTapiAvailable) Then

                ' Compares against the line itself rather than a cached value, so the GPIO is
                ' switched only on a real change.
                If value <> KTAPI.GetGPIOState(GPIO_Port.Enable) Then

                    If value Then
                        KTAPI.GPIOON(GPIO_Port.Enable)
                        mVC_CAN.Send_SV_DATA_SB(1)
                    Else
                        KTAPI.GPIOOFF(GPIO_Port.Enable)
                        mVC_CAN.Send_SV_DATA_SB(0)
                    End If


                End If

            End If

        End Set

    End Property


#End Region

#Region "WndProc"

    Protected Overrides Sub WndProc(ByRef msg As System.Windows.Forms.Message)

        ' Base handling runs first, so the form processes every message normally before the device
        ' check.
        MyBase.WndProc(msg)

        If msg.Msg = WM_DEVICECHANGE Then

            ' FindMike runs a WMI query, which can be slow, so it runs on its own thread outside
            ' the message loop. Each device-change message starts a new thread.
            Dim th As New Threading.Thread(AddressOf FindMike)
            th.Start()

        End If


    End Sub

#End Region

#Region "forms events"

#Region "Form_Load"

    ''' <summary>
    ''' Startup order matters. The config is read before the serial number and the interfaces.
    ''' mVC_CAN exists before anything sets Enable. KTapiAvailable is decided before FindMike and
    ''' SetStatus touch the LEDs. TIMER_CONNECT starts last. Any exception shows a message box and
    ''' skips the remaining steps.
    ''' </summary>
    Private Sub frmMain_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        Try

            'Get settings from regitry
            Dim savedSettings As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\\SyvoVel\\VoiceControl")

            'Save defaults
            CHANEL_NUMBER = 0

            ' Default speed row, set before LoadConfigFile so that a version-1 config file can
            ' replace it.
            SELECTED_SPEED_INDEX = 2

            VC_CLASSLIB.CONN_STATE_MC = VC_CLASSLIB.ConnectionState.NotConnected

            LoadConfigFile()

            If Not System.IO.Directory.Exists("d:\log") Then
                System.IO.Directory.CreateDirectory("d:\log")
            End If

            ' The name is a four-digit year, then two-digit month and day, a dash, and two-digit
            ' hour, minute and second.
            LogFileName = "d:\log\" &
                           Now.Year &
                           Format(Now.Month, "00") &
                           Format(Now.Day, "00") & "-" &
                           Format(Now.Hour, "00") &
                           Format(Now.Minute, "00") &
                           Format(Now.Second, "00") &
                           ".log"

            ' The registry holds the serial as the Int32 built below; CStr turns it back into
            ' decimal digits.
            Dim SN As String = CStr(savedSettings.GetValue("SerialNumber", ""))

            VC_CLASSLIB.Model = CInt(savedSettings.GetValue("Model", 0))

            ' With no stored serial, the dialog asks for a serial and a model; cancelling or
            ' leaving the serial blank exits the program.
            If SN = "" Then
                Dim xdlg As New dgSelectModel

                If xdlg.ShowDialog = DialogResult.Cancel OrElse Trim(xdlg.edSeriennummer.Text) = "" Then
                    MsgBox("Exit Program")
                    Application.Exit()
                    Exit Sub
                Else
                    SN = xdlg.edSeriennummer.Text

                    If xdlg.rdStandard.Checked Then
                        VC_CLASSLIB.Model = 0
                    Else
                        VC_CLASSLIB.Model = 1
                    End If

                End If

            End If


            'convert SN to Int
            Dim intSerial As Integer
            ' Packs the serial into an Int32. A leading character with code 64 or above goes into
            ' the top byte, and the digits after it into the low three bytes: 'A12345' gives top
            ' byte 65 over 12345, i.e. 1090531385. On the next start the stored '1090531385'
            ' begins with a digit, so Val returns the same number and byte 3 is copied from it,
            ' leaving the value unchanged.
            Dim Bytes(3) As Byte

            ' For a blank serial xLeft returns an empty string, and Asc on it throws, which ends
            ' in the outer Catch.
            If Asc(xLeft(SN, 1)) >= 64 Then
                intSerial = Val(Mid(SN, 2))
                Bytes(3) = Asc(xLeft(SN, 1))
            Else
                intSerial = Val(SN)
                Bytes(3) = BitConverter.GetBytes(intSerial)(3)
            End If
            Bytes(0) = BitConverter.GetBytes(intSerial)(0)
            Bytes(1) = BitConverter.GetBytes(intSerial)(1)
            Bytes(2) = BitConverter.GetBytes(intSerial)(2)

            ' GetSNString reverses this packing for lblSNVC.
            VC_CLASSLIB.Serial_Number = BitConverter.ToInt32(Bytes, 0)
            savedSettings.SetValue("SerialNumber", VC_CLASSLIB.Serial_Number)
            savedSettings.SetValue("Model", VC_CLASSLIB.Model)


#Region "Init-Interfaces"

            ' Assigning to the WithEvents fields hooks their events before Init and StartListener
            ' can raise any.
            mVC_CAN = New VC_CAN
            mVC_TCPIP = New VC_TCPIP

            mVC_CAN.Init()
            mVC_TCPIP.StartListener()

            'Init interface
            If mVC_CAN.BuildDeviceList > 0 Then
                ' Only the first device is used. The bus runs at 250 kbit/s, and only the
                ' identifiers added below pass the receive filter.
                USB2CAN = mVC_CAN.GetDevice(0)
                VC_CLASSLIB.Serial_Number_USB2CAN = mVC_CAN.GetDeviceSerialNumber(USB2CAN.VciObjectId)

                If mVC_CAN.OpenDevice(USB2CAN.VciObjectId, Ixxat.Vci3.Bal.Can.CanBitrate.Cia250KBit) = True Then

                    mVC_CAN.AddFilterID(VC_CLASSLIB.CanID.MC_ACK_VC)
                    mVC_CAN.AddFilterID(VC_CLASSLIB.CanID.MC_DATA_VC)
                    mVC_CAN.AddFilterID(VC_CLASSLIB.CanID.MC_ERR_VC)
                    mVC_CAN.AddFilterID(VC_CLASSLIB.CanID.VC_DATA_MC)
                    mVC_CAN.AddFilterID(VC_CLASSLIB.CanID.VCA_INIT_MC)

                    mVC_CAN.AddFilterID(VC_CLASSLIB.CanID.VC_INIT_MC)
                    mVC_CAN.AddFilterID(VC_CLASSLIB.CanID.VC_POS_MC)
                    mVC_CAN.AddFilterID(VC_CLASSLIB.CanID.SV_DATA_SB)

                    PrintToLogFile(Now.ToString & ": USB2CAN Interface opened")
                    ' TIMER_CONNECT and TIMER_SEND_DATA only send to the controller while this is
                    ' True.
                    VC_CLASSLIB.INTERFACE_CONNECTED = True
                Else
                    PrintToLogFile(Now.ToString & ": Open interface failed")
                End If
            Else
                PrintToLogFile(Now.ToString & ": no interface found")
            End If


#End Region

            'Check if K-Tapi is available

            Try
                ' KTapiAvailable gates the Enable property, SetStatus and ClearStatus. An open
                ' that throws counts as unavailable.
                If KTAPI.Define.NativeMethods.KT_API_Open(KTAPI.Define._API_sf.sfInternal) = KTAPI.Define._API_StatusEnum._API_se_OK Then
                    VC_CLASSLIB.KTapiAvailable = True
                Else
                    VC_CLASSLIB.KTapiAvailable = False
                End If

            Catch ex As Exception
                VC_CLASSLIB.KTapiAvailable = False
            End Try

            'Search for Mike
            FindMike()


            PrintToLogFile(Now.ToString & ": System started")

            'Set DIO
            KTAPI.SetGPIODir(GPIO_Port.LEDReady)
            ' Sets the direction of each LED line and of the Enable line. These calls run whether
            ' or not KTapiAvailable is set.
            KTAPI.SetGPIODir(GPIO_Port.LEDSpeed1)
            KTAPI.SetGPIODir(GPIO_Port.LEDSpeed2)
            KTAPI.SetGPIODir(GPIO_Port.LEDSpeed3)
            KTAPI.SetGPIODir(GPIO_Port.LEDMikeOpen)
            KTAPI.SetGPIODir(GPIO_Port.LEDHeadset)
            KTAPI.SetGPIODir(GPIO_Port.LEDConnected)
            KTAPI.SetGPIODir(GPIO_Port.Enable)


            'Copy loader
            Try

                ' If a new loader has been placed next to the program, it is copied over the
                ' installed one and the source is deleted. Failures are ignored, so startup
                ' continues.
                If System.IO.File.Exists("d:\vc\vcloader.exe") Then
                    My.Computer.FileSystem.CopyFile("d:\vc\vcloader.exe", "d:\vcloader\vcloader.exe", True)
                    My.Computer.FileSystem.DeleteFile("d:\vc\vcloader.exe", FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
                    PrintToLogFile(Now.ToString & ": Loader updated")
                End If

            Catch ex As Exception

            End Try

            'Clear Status pics
            ClearStatus()
            ' ClearStatus first turns every LED off and sends Enable False; SetStatus then lights
            ' whatever applies.
            SetStatus()

            ' Starts the connect/heartbeat cycle. Nothing is sent to the controller before this.
            TIMER_CONNECT.Enabled = True

        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
        End Try

    End Sub

#End Region

#Region "mVC_CAN"

#Region "InterfaceChanged"

    ''' <summary>
    ''' Handles a change in the CAN device count. On plug-in it reopens the first device with the
    ''' same bit rate and filters as startup; on removal it closes the device. INTERFACE_CONNECTED
    ''' records the outcome. CONN_STATE_MC is left as it is here, and while the interface is down
    ''' TIMER_SEND_DATA only calls StopMovement.
    ''' </summary>
    Private Sub mVC_CAN_InterfaceChanged(sender As System.Object, DeviceCount As Integer) Handles mVC_CAN.InterfaceChanged

        'Device changed

        If DeviceCount > 0 Then
            'USB-2-can inserted
            USB2CAN = mVC_CAN.GetDevice(0)
            VC_CLASSLIB.Serial_Number_USB2CAN = mVC_CAN.GetDeviceSerialNumber(USB2CAN.VciObjectId)

            If mVC_CAN.OpenDevice(USB2CAN.VciObjectId, Ixxat.Vci3.Bal.Can.CanBitrate.Cia250KBit) = True Then


                mVC_CAN.AddFilterID(VC_CLASSLIB.CanID.MC_ACK_VC)
                mVC_CAN.AddFilterID(VC_CLASSLIB.CanID.MC_DATA_VC)
                mVC_CAN.AddFilterID(VC_CLASSLIB.CanID.MC_ERR_VC)
                mVC_CAN.AddFilterID(VC_CLASSLIB.CanID.VCA_INIT_MC)
                mVC_CAN.AddFilterID(VC_CLASSLIB.CanID.VC_INIT_MC)
                mVC_CAN.AddFilterID(VC_CLASSLIB.CanID.VC_POS_MC)
                mVC_CAN.AddFilterID(VC_CLASSLIB.CanID.SV_DATA_SB)

                VC_CLASSLIB.INTERFACE_CONNECTED = True
                PrintToLogFile(Now.ToString & ": USB2CAN Interface opened")
            Else
                VC_CLASSLIB.INTERFACE_CONNECTED = False
                VC_CLASSLIB.Serial_Number_USB2CAN = ""
                PrintToLogFile(Now.ToString & ": Open interface failed")
            End If
        Else
            'USB-to-CAN removed
            If Not mVC_CAN Is Nothing Then
                mVC_CAN.CloseDevice()
                VC_CLASSLIB.INTERFACE_CONNECTED = False
                VC_CLASSLIB.Serial_Number_USB2CAN = ""
                PrintToLogFile(Now.ToString & ": no interface found")
            End If
        End If

        ' Refreshes LEDs and labels for the new interface state.
        SetStatus()

    End Sub

#End Region

#Region "MessageReceived"

    ''' <summary>
    ''' Dispatches incoming CAN frames by identifier. MC_ERR_VC signals an emergency stop,
    ''' MC_DATA_VC carries position and the moving bit, and MC_ACK_VC answers the VC_INIT_MC
    ''' handshake. Any exception, for example from a frame shorter than the bytes read, is logged
    ''' and the frame is dropped.
    ''' </summary>
    Private Sub mVC_CAN_MessageReceived(sender As System.Object, e As VC_CLASSLIB.VCCanMessageReceivedEventArgs) Handles mVC_CAN.MessageReceived

        Try

            ' Copies the payload, so the fields below can be read by byte offset.
            Dim Data(e.canMessage.DataLength) As Byte

            For i = 0 To e.canMessage.DataLength - 1
                Data(i) = e.canMessage.Data(i)
            Next

            Select Case e.canMessage.Identifier

#Region "ErrorPacket"

                Case CanID.MC_ERR_VC
                    ' Byte 0 is the channel and byte 1 the error flags; only frames for our
                    ' CHANEL_NUMBER count.
                    Dim RxChanel As Byte = Data(0)
                    Dim subindex As Byte = Data(1)
                    'Error received

                    'Chanel number is identic?
                    If RxChanel = VC_CLASSLIB.CHANEL_NUMBER Then

                        'Bit 01 == Emergency Stop pressed?
                        If (subindex And &H1) = &H1 Then
                            'Stop

                            StopMovement()
                            ' Stopping the send timer halts all packets to the controller.
                            ' StartTimer for it is only called from the MC_ACK_VC branch while not
                            ' connected.
                            VC_CLASSLIB.StopTimer(Me, TIMER_SEND_DATA)
                            PrintToLogFile(Now.ToString() & ": MC_ERR_VC: 01")
                        End If
                    End If

#End Region

#Region "Feedback-Packet"
                Case CanID.MC_DATA_VC  'MC respond

                    ' Feedback counts only while connected and on our channel. Other frames are
                    ' ignored, so TimeOutCounter keeps rising.
                    Dim RxChanel As Byte = Data(0)

                    'Chanel number is identic?
                    If VC_CLASSLIB.CONN_STATE_MC = VC_CLASSLIB.ConnectionState.Connected AndAlso RxChanel = VC_CLASSLIB.CHANEL_NUMBER Then

                        ' Resets the heartbeat count that TIMER_CONNECT uses to decide that the
                        ' link is lost.
                        TimeOutCounter = 0

                        'MMc connected, restart connection timer and set the last feedback time
                        VC_CLASSLIB.RestartTimer(Me, TIMER_CONNECT)

                        Dim subindex As Byte = Data(1)
                        ' Little-endian Int16 values at bytes 2-3, 4-5 and 6-7.
                        CURRENT_POS_X = BitConverter.ToInt16(Data, 2)
                        CURRENT_POS_y = BitConverter.ToInt16(Data, 4)
                        CURRENT_POS_z = BitConverter.ToInt16(Data, 6)

                        ' Bit 0 set means the controller reports motion. Without it NoMoveCount
                        ' climbs 1, 2, 3, 4, and on the fifth idle frame in a row an active motion
                        ' or positioning is stopped and the microphone reopened. StopMovement
                        ' clears Enable, so this fires once.
                        If (subindex And &H1) = &H1 Then
                            NoMoveCount = 0
                        Else
                            'Only check if mike is closed if mike ist open!
                            If NoMoveCount > 3 Then

                                'MC is not moving open mike
                                If Enable Then
                                    StopMovement()
                                    SendOpenMike()
                                End If
                            Else
                                NoMoveCount += 1
                            End If
                        End If

                    End If

#End Region

#Region "MC_ACK_VC"

                Case CanID.MC_ACK_VC   'MC_ACK_VC

                    ' Handshake reply layout as named here: byte 0 build, byte 1 major, byte 2
                    ' minor, byte 3 state, byte 4 channel.
                    Dim MinorVersion As Byte
                    Dim MajorVersion As Byte
                    Dim BuildVersion As Byte
                    Dim State As Byte
                    Dim RxChanel As Byte

                    PrintToLogFile(Now.ToString() & ": MC_ACK_VC received")

                    BuildVersion = Data(0)
                    MajorVersion = Data(1)
                    MinorVersion = Data(2)

                    State = Data(3)
                    RxChanel = Data(4)

                    'MC is not connected??
                    If VC_CLASSLIB.CONN_STATE_MC <> VC_CLASSLIB.ConnectionState.Connected Then

                        ' Only state 1 can connect. The reply is compatible when byte 2 is above
                        ' 1, or equal to 1 with byte 1 at least 2: bytes 0,5,1 connect, while
                        ' 0,1,1 are incompatible. The log prints byte 2 first.
                        If State = 1 Then
                            'Connected


                            'Version greater 1.2.9999 is Compatible
                            If MinorVersion > 1 Then
                                VC_CLASSLIB.CONN_STATE_MC = VC_CLASSLIB.ConnectionState.Connected
                                PrintToLogFile(Now.ToString() & ": SOLOASSIST Connected: " & MinorVersion & "." & MajorVersion & "." & BuildVersion)
                                ' Adopts the controller's channel; later error and feedback frames
                                ' are checked against it.
                                VC_CLASSLIB.CHANEL_NUMBER = RxChanel
                            ElseIf MinorVersion = 1 Then

                                If MajorVersion >= 2 Then
                                    VC_CLASSLIB.CONN_STATE_MC = VC_CLASSLIB.ConnectionState.Connected
                                    VC_CLASSLIB.CHANEL_NUMBER = RxChanel
                                    PrintToLogFile(Now.ToString() & ": SOLOASSIST Connected")
                                Else
                                    VC_CLASSLIB.CONN_STATE_MC = VC_CLASSLIB.ConnectionState.Incompatibel
                                    PrintToLogFile(Now.ToString() & ": MC_ACK_VC incompatibel Master Controller")
                                End If
                            Else
                                VC_CLASSLIB.CONN_STATE_MC = VC_CLASSLIB.ConnectionState.Incompatibel
                                PrintToLogFile(Now.ToString() & ": MC_ACK_VC incompatibel VC")
                            End If

                            ' Speed factor: 0.5 when byte 2 is above 3, or equal to 3 with byte 1
                            ' above 0; otherwise 1. It is set even for an incompatible reply.
                            If MinorVersion > 3 Then
                                SpeedAdjustment = 0.5
                            ElseIf MinorVersion = 3 Then
                                If MajorVersion > 0 Then
                                    SpeedAdjustment = 0.5
                                Else
                                    SpeedAdjustment = 1
                                End If
                            Else
                                SpeedAdjustment = 1
                            End If


                        End If   'State = 1 Then

                        ' Once connected, starts the periodic send loop and resets its clock, so
                        ' the first tick's elapsed time is measured from now.
                        If VC_CLASSLIB.CONN_STATE_MC = VC_CLASSLIB.ConnectionState.Connected Then
                            'Start Sending data to MC
                            VC_CLASSLIB.StartTimer(Me, TIMER_SEND_DATA)
                            TIMER_DATA_LASTLOOP = Microsoft.VisualBasic.DateAndTime.Timer
                        End If

                        SetStatus()

                    Else
                        'MC is connected
                        'Invalid index-packet received
                        StopMovement()
                        ' A handshake reply received while connected stops motion and the send
                        ' loop; CONN_STATE_MC stays Connected here.
                        VC_CLASSLIB.StopTimer(Me, TIMER_SEND_DATA)
                        PrintToLogFile(Now.ToString() & ": MC_ACK_VC received while connected, cancel connection")

                    End If

#End Region

            End Select

        Catch ex As Exception
            PrintToLogFile(Now.ToString() & ": Error in mVC_CAN: " & ex.Message)
        End Try


    End Sub

#End Region

#End Region

#Region "mVC_TCPIP"

#Region "connection_state_changed"

    ''' <summary>
    ''' Records the speech engine link state. LAST_SE_DATAPACKET becomes 0, so after a reconnect a
    ''' packet numbered 0 fails the number test below, and numbering effectively resumes from 1.
    ''' </summary>
    Private Sub mVC_TCPIP_ConnectionStateChanged(sender As System.Object, e As VC_CLASSLIB.VCTcpIPConnectionChangeEventArgs) Handles mVC_TCPIP.ConnectionStateChanged

        'The speech engine seems to have connected or disconnected
        VC_CLASSLIB.CONN_STATE_SE = e.ConState
        LAST_SE_DATAPACKET = 0
        SetStatus()

        PrintToLogFile(Now.ToString() & ": SE connected")

    End Sub

#End Region

#Region "SE Data received"

    ''' <summary>
    ''' Handles one speech packet: byte 0 version, 1 packet number, 2 direction, 3 distance, 4
    ''' command, 5 microphone state, and 6 confidence for version 2. A new packet either reports a
    ''' microphone state or carries a word, checked as command, then distance, then direction.
    ''' Distance and direction words build on the pending SELECTED_ values until a movement, save,
    ''' restore or speed change starts. Repeated packets, out-of-order packets and version 0 only
    ''' stop motion.
    ''' </summary>
    Private Sub mVC_TCPIP_MessageReceived(sender As System.Object, Data() As Byte) Handles mVC_TCPIP.MessageReceived

        Try

            ' Every packet restarts the input timeout, so a half-finished selection survives as
            ' long as packets keep arriving.
            VC_CLASSLIB.RestartTimer(Me, TIMER_INPUT_TIMEOUT)

            Dim bytVersion As Byte = Data(0)
            Dim bytPacketNumber As Byte = Data(1)
            Dim bytDirection As Byte = Data(2)
            Dim bytDistance As Byte = Data(3)
            Dim bytCommand As Byte = Data(4)
            Dim bytState As Byte = Data(5)
            Dim bytConfidence As Byte
            If bytVersion = 2 Then
                bytConfidence = Data(6)
            Else
                bytConfidence = 100
            End If


            PrintToLogFile(Now.ToString() & ": SE Data received: VERSION =" & Data(0) & " PACKET =" & Data(1) & " DIRECTION =" & Data(2) & " DISTANCE =" & Data(3) & " COMMAND =" & Data(4) & " MIKESTATE =" & Data(5) & " CONFIDENCE =" & bytConfidence)


            ' The number test below accepts a packet whose number is higher than the last, or that
            ' is 0 or 1 and differs from the last; this covers wrap-around. After 254, packet 0 is
            ' accepted; after 5, a packet 5 or 3 is rejected and stops motion. Or evaluates all
            ' three tests.
            VC_CLASSLIB.SetLabelText(Me, lblProtokolV, bytVersion.ToString)

            'Check if new Datapacket was received or wrap around has occoured
            If LAST_SE_DATAPACKET < bytPacketNumber Or (bytPacketNumber = 0 And LAST_SE_DATAPACKET <> 0) Or (bytPacketNumber = 1 And LAST_SE_DATAPACKET <> 1) Then
                'Save current datapacket number

                If bytVersion >= 1 Then

                    ' Version 0 packets pass the number test but are neither recorded nor acted
                    ' on.
                    LAST_SE_DATAPACKET = bytPacketNumber
                    CONFIDENCE = bytConfidence

                    'MIKE-Status changed??
                    If bytState > 0 Then
                        ' Only a change of microphone state acts; repeating the same state does
                        ' nothing.
                        If MIKE_STATE <> bytState Then

                            MIKE_STATE = bytState
                            If MIKE_STATE = MikeState.MikeOpen Then
                                PlaySoundMikeOpen()
                                PrintToLogFile(Now.ToString() & ": Microfone opened (User)")
                            Else
                                ' While motion is active, a close is not accepted. MIKE_STATE is
                                ' set back to open, SendOpenMike asks the engine to reopen, and no
                                ' close sound plays.
                                If Enable Then

                                    'Oh, speach is falsely recognized, close mike
                                    MIKE_STATE = MikeState.MikeOpen
                                    SendOpenMike()
                                    PrintToLogFile(Now.ToString() & ": Microfone opened (System)")
                                Else
                                    'mike closed
                                    PlaySoundMikeClosed()
                                    PrintToLogFile(Now.ToString() & ": Microfone closed")
                                End If
                            End If
                        End If

                        ' is speech recognized??
                    Else

                        ' Any word during motion stops it, clears the selection and LastDuration,
                        ' and plays the cancel sound. The word is still handled below, but with
                        ' the selection cleared a direction word then only cancels.
                        If Enable Then
                            'Set selected command to 00
                            PrintToLogFile(Now.ToString() & ": Command during movement - stop movement")
                            StopMovement()

                            SELECTED_COMMAND = 0
                            SELECTED_DIRECTION = 0
                            SELECTED_DISTANCE = 0
                            LastDuration = 0

                            PlaySoundCancel()
                        End If

                        'Comand accepted?

                        If bytCommand > 0 Then
                            'command received

                            SELECTED_COMMAND = 0
                            SELECTED_DIRECTION = 0
                            SELECTED_DISTANCE = 0

                            ' Return, stop and move act at once; any other command is stored until
                            ' a distance word arrives. Return positions to the slot
                            ' DistanceToIndex gives for 0. Stop only confirms, since motion was
                            ' already stopped above. Move replays the last speeds with
                            ' LastDuration.
                            Select Case bytCommand
                                Case VCCommand.CmdReturn
                                    PrintToLogFile(Now.ToString() & ": Command return")
                                    StartPositioning(0)
                                Case VCCommand.CmdStop
                                    PrintToLogFile(Now.ToString() & ": Command stop")
                                    PlaySoundConfirm()
                                Case VCCommand.CmdMove
                                    PrintToLogFile(Now.ToString() & ": Command move")
                                    StartMovement(SELECTED_SPEED_LeftRight, SELECTED_SPEED_UpDown, SELECTED_SPEED_InOut, LastDuration)
                                Case Else
                                    SELECTED_COMMAND = bytCommand
                            End Select

                        Else

                            'Ist eine Distanz gSendet worden??
                            If bytDistance > 0 Then

                                ' A distance word drops any pending up/down modifier.
                                SELECTED_DIRECTION = 0

                                'New command send, set SELECTED_COMMAND to NoCommand
                                If bytDistance < VCDistance.DistFive Then
                                    ' New speed is selected
                                    Select Case SELECTED_COMMAND

                                        ' Speed words use distance values 1, 2 and 4 for speed
                                        ' rows 1, 2 and 3. Any other value leaves the row
                                        ' unchanged but still plays the confirm sound.
                                        Case VCCommand.CmdSpeed
                                            Select Case bytDistance
                                                Case 1
                                                    SELECTED_SPEED_INDEX = 1
                                                Case 2
                                                    SELECTED_SPEED_INDEX = 2
                                                Case 4
                                                    SELECTED_SPEED_INDEX = 3
                                            End Select
                                            PlaySoundConfirm()
                                            PrintToLogFile(Now.ToString() & ": Select speed: " & SELECTED_SPEED_INDEX)
                                        Case VCCommand.CmdSave

                                            ' SavePosition maps the values 1, 2 and 4 to slots 1
                                            ' to 3.
                                            SavePosition(bytDistance)
                                            PlaySoundConfirm()

                                        Case VCCommand.CmdRestore
                                            'StartPositioning
                                            StartPositioning(bytDistance)

                                        Case Else
                                            'Distance selected
                                            SELECTED_DISTANCE = bytDistance

                                    End Select

                                Else

                                    'cancel the current selection
                                    If SELECTED_COMMAND > 0 Then
                                        ' With a pending command, a distance at or above DistFive
                                        ' cancels the command and reopens the microphone.
                                        SendOpenMike()
                                        PlaySoundCancel()
                                    Else
                                        'Distanz selected


                                        SELECTED_DISTANCE = bytDistance
                                    End If

                                End If

                                'Command canceled
                                SELECTED_COMMAND = 0

                            ElseIf bytDirection > 0 Then
                                'A direction command received
                                SELECTED_COMMAND = 0
                                'Is command or distance selected??

                                If SELECTED_DISTANCE > 0 Then

                                    'change direction
                                    Select Case SELECTED_DIRECTION
                                        ' A modifier plus left or right moves diagonally. The
                                        ' horizontal speed comes from column 1 or 2, the vertical
                                        ' from column 3 (up) or column 4 negated (down), and the
                                        ' duration from the horizontal column. Any other direction
                                        ' drops both the modifier and the distance.
                                        Case VCDirection.DirModifyUpper 'Combination with up
                                            Select Case bytDirection

                                                Case VCDirection.DirLeft
                                                    StartMovement(SPEEDSETTINGS(SELECTED_SPEED_INDEX, 1), SPEEDSETTINGS(SELECTED_SPEED_INDEX, 3), 0, DURATION(DistanceToIndex(SELECTED_DISTANCE), 1))
                                                Case VCDirection.DirRight
                                                    StartMovement(SPEEDSETTINGS(SELECTED_SPEED_INDEX, 2) * -1, SPEEDSETTINGS(SELECTED_SPEED_INDEX, 3), 0, DURATION(DistanceToIndex(SELECTED_DISTANCE), 2))
                                                Case Else
                                                    'Kombi deselect
                                                    SELECTED_DIRECTION = 0
                                                    SELECTED_DISTANCE = 0
                                            End Select

                                        ' No modifier: columns 1 to 6 of SPEEDSETTINGS and
                                        ' DURATION are left, right, up, down, in and out, and
                                        ' right, down and in are sent negative. With the defaults,
                                        ' speed row 2 and distance row 2, 'right' calls
                                        ' StartMovement(-100, 0, 0, 1000).
                                        Case 0 ' none selektet
                                            Select Case bytDirection
                                                Case VCDirection.DirModifyUpper, VCDirection.DirModifyLower
                                                    SELECTED_DIRECTION = bytDirection
                                                Case VCDirection.DirLeft
                                                    StartMovement(SPEEDSETTINGS(SELECTED_SPEED_INDEX, 1), 0, 0, DURATION(DistanceToIndex(SELECTED_DISTANCE), 1))
                                                Case VCDirection.DirRight
                                                    StartMovement(SPEEDSETTINGS(SELECTED_SPEED_INDEX, 2) * -1, 0, 0, DURATION(DistanceToIndex(SELECTED_DISTANCE), 2))
                                                Case VCDirection.DirUp
                                                    StartMovement(0, SPEEDSETTINGS(SELECTED_SPEED_INDEX, 3), 0, DURATION(DistanceToIndex(SELECTED_DISTANCE), 3))
                                                Case VCDirection.DirDown
                                                    StartMovement(0, SPEEDSETTINGS(SELECTED_SPEED_INDEX, 4) * -1, 0, DURATION(DistanceToIndex(SELECTED_DISTANCE), 4))
                                                Case VCDirection.DirIn ' open
                                                    ' In is allowed only up to distance row 3; larger
                                                    ' distances cancel. LoadConfigFile also caps rows 4
                                                    ' and 5 of this column at 1500 ms.
                                                    If DistanceToIndex(SELECTED_DISTANCE) <= 3 Then
                                                        StartMovement(0, 0, SPEEDSETTINGS(SELECTED_SPEED_INDEX, 5) * -1, DURATION(DistanceToIndex(SELECTED_DISTANCE), 5))
                                                    Else
                                                        'Maximaler öffnungswinkel 60 Grad
                                                        SELECTED_DIRECTION = 0
                                                        SELECTED_DISTANCE = 0
                                                        'Mike opend??
                                                        SendOpenMike()
                                                        PlaySoundCancel()
                                                    End If
                                                Case VCDirection.DirOut ' close
                                                    StartMovement(0, 0, SPEEDSETTINGS(SELECTED_SPEED_INDEX, 6), DURATION(DistanceToIndex(SELECTED_DISTANCE), 6))

                                            End Select

                                        Case VCDirection.DirModifyLower 'Combination with down
                                            Select Case bytDirection
                                                Case VCDirection.DirLeft
                                                    StartMovement(SPEEDSETTINGS(SELECTED_SPEED_INDEX, 1), SPEEDSETTINGS(SELECTED_SPEED_INDEX, 4) * -1, 0, DURATION(DistanceToIndex(SELECTED_DISTANCE), 1))
                                                Case VCDirection.DirRight
                                                    StartMovement(SPEEDSETTINGS(SELECTED_SPEED_INDEX, 2) * -1, SPEEDSETTINGS(SELECTED_SPEED_INDEX, 4) * -1, 0, DURATION(DistanceToIndex(SELECTED_DISTANCE), 2))
                                                Case Else
                                                    'Kombi deselect
                                                    SELECTED_DIRECTION = 0
                                                    SELECTED_DISTANCE = 0
                                            End Select

                                        ' An unrecognised stored direction clears the selection.
                                        Case Else

                                            SELECTED_DIRECTION = 0
                                            SELECTED_DISTANCE = 0

                                    End Select

                                Else
                                    ' A direction word without a distance cancels and reopens the
                                    ' microphone.
                                    SendOpenMike()
                                    PlaySoundCancel()
                                End If

                            End If 'Distance>0


                        End If 'Command=0

                    End If  'Microfone not open

                    ' Refreshes LEDs and labels after any accepted packet of version 1 or higher.
                    SetStatus()

                Else

                    StopMovement()

                End If

            Else
                'Datapacket with the same datapacket number received, Data already moved
                StopMovement()

            End If

        Catch ex As Exception

            PrintToLogFile(Now.ToString() & ": Error in mVC_TCPIP: " & ex.Message)

        End Try

    End Sub

#End Region

#Region "Timer SEND_HEARTBEAT_MC"

    ''' <summary>
    ''' Heartbeat. While not connected or incompatible, it keeps sending VC_INIT_MC for MC_ACK_VC to
    ''' answer. While connected it counts ticks, and MC_DATA_VC resets the count and restarts this
    ''' timer. The link drops after 11 ticks without feedback, or after 3 while Enable is set, which
    ''' stops the send loop and any motion. Nothing happens while no CAN interface is open.
    ''' </summary>
    Private Sub TIMER_CONNECT_Tick(sender As System.Object, e As System.EventArgs) Handles TIMER_CONNECT.Tick

        If VC_CLASSLIB.INTERFACE_CONNECTED Then

            If VC_CLASSLIB.CONN_STATE_MC = VC_CLASSLIB.ConnectionState.Incompatibel Or VC_CLASSLIB.CONN_STATE_MC = VC_CLASSLIB.ConnectionState.NotConnected Then
                mVC_CAN.Send_VC_INIT_MC()
            ElseIf VC_CLASSLIB.CONN_STATE_MC = VC_CLASSLIB.ConnectionState.Connected Then

                'MC not answered???
                TimeOutCounter += 1

                If TimeOutCounter > 10 Or (Enable And TimeOutCounter > 2) Then

                    'MC connection lost??
                    PrintToLogFile(Now.ToString() & ": Change ConnState = not connected due to timeout: " & Fix((DateAndTime.Timer - TIMER_DATA_LASTLOOP) * 1000).ToString())

                    VC_CLASSLIB.CONN_STATE_MC = VC_CLASSLIB.ConnectionState.NotConnected
                    VC_CLASSLIB.StopTimer(Me, TIMER_SEND_DATA)

                    StopMovement()
                    SetStatus()

                    ' Reset so that a later connection starts counting from 0.
                    TimeOutCounter = 0
                End If
            End If
        End If

    End Sub

#End Region

#Region "TIMER SEND_DATA_MC"

    ''' <summary>
    ''' Sends one packet per tick while connected: timed speeds while RemainingDuration is positive,
    ''' otherwise the position target if one is set, otherwise zero speeds. Enable is set True in
    ''' the first two cases and cleared, with a log line, in the third.
    ''' </summary>
    Private Sub TIMER_SEND_DATA_Tick(sender As System.Object, e As System.EventArgs) Handles TIMER_SEND_DATA.Tick

        ' Elapsed milliseconds since the previous tick. Timer counts seconds since midnight, so
        ' across midnight the difference is large and negative; Abs and the 16000 cap keep the
        ' result within Short.
        Dim time As Short = Math.Min(16000, Math.Abs(Fix((Microsoft.VisualBasic.DateAndTime.Timer - TIMER_DATA_LASTLOOP) * 1000)))
        TIMER_DATA_LASTLOOP = DateAndTime.Timer

        If VC_CLASSLIB.INTERFACE_CONNECTED And VC_CLASSLIB.CONN_STATE_MC = VC_CLASSLIB.ConnectionState.Connected Then

            ' The counter runs 1..254 and then 0.
            MC_DATAPACKET += 1

            If MC_DATAPACKET = 255 Then MC_DATAPACKET = 0

            If RemainingDuration > 0 Then
                ' Speeds are scaled by SpeedAdjustment: -100 at 0.5 goes out as -50.
                mVC_CAN.Send_VC_DATA_MC(MC_DATAPACKET, SELECTED_SPEED_LeftRight * SpeedAdjustment, SpeedAdjustment * SELECTED_SPEED_UpDown, SpeedAdjustment * SELECTED_SPEED_InOut)
                Enable = True
                ' Counts down by real elapsed time; 1000 ms with ticks about 100 ms apart lasts
                ' about ten packets. The packet on which it reaches 0 still carries speed.
                RemainingDuration -= time

                ' At the end of a timed move, the engine is asked to reopen the microphone. The
                ' next tick sends zero speeds and clears Enable.
                If RemainingDuration <= 0 Then
                    'Stop movement, open mike
                    SendOpenMike()
                End If
            Else
                ' Positioning continues until StopMovement clears the target, for example from the
                ' idle-frame check in mVC_CAN_MessageReceived.
                If TARGET_POS_X <> 0 Or TARGET_POS_y <> 0 Or TARGET_POS_z <> 0 Then

                    mVC_CAN.Send_VC_POS_MC(MC_DATAPACKET, TARGET_POS_X, TARGET_POS_y, TARGET_POS_z)
                    Enable = True
                Else


                    mVC_CAN.Send_VC_DATA_MC(MC_DATAPACKET, 0, 0, 0)

                    If Enable Then
                        PrintToLogFile(Now.ToString() & ": Stop Movement/Positioning")
                        Enable = False
                    End If
                End If
            End If

        Else

            ' Without an interface or a connection, any pending motion is discarded.
            StopMovement()
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Timers are disabled first, so no tick can send while the interfaces are being closed.
    ''' </summary>
    Private Sub frmMain_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        TIMER_CONNECT.Enabled = False
        TIMER_INPUT_TIMEOUT.Enabled = False
        TIMER_SEND_DATA.Enabled = False

        mVC_TCPIP?.StopListener()
        mVC_CAN?.CloseAll()
        ClearStatus()

        PrintToLogFile(Now.ToString() & ": Shutdown")

    End Sub

    ''' <summary>
    ''' One-shot: the timer stops itself, then cancels any half-made selection left since the last
    ''' speech packet.
    ''' </summary>
    Private Sub TIMER_INPUT_TIMEOUT_Tick(sender As Object, e As System.EventArgs) Handles TIMER_INPUT_TIMEOUT.Tick
        StopTimer(Me, TIMER_INPUT_TIMEOUT)

        If SELECTED_COMMAND > 0 Or SELECTED_DIRECTION > 0 Or SELECTED_DISTANCE > 0 Then
            SendOpenMike()
            PlaySoundCancel()

            PrintToLogFile(Now.ToString() & ": Command canceled - Timeout")
        End If

        SELECTED_COMMAND = 0
        SELECTED_DIRECTION = 0
        SELECTED_DISTANCE = 0
    End Sub

#Region "PrintToLogFile"

    ''' <summary>
    ''' Opens the file, appends one line and closes it for every message, using file number 1. Any
    ''' error is ignored, so logging never interrupts control.
    ''' </summary>
    Public Sub PrintToLogFile(ByVal Message As String)


        Try
            FileOpen(1, LogFileName, OpenMode.Append)
            PrintLine(1, Message)
        Catch ex As Exception

        Finally
            FileClose(1)
        End Try

    End Sub

#End Region

#Region "Find USB-Voice"

    ''' <summary>
    ''' Looks for a sound device whose name contains 'usb audio' or 'usb-audio', ignoring case; a
    ''' failed query counts as not found. SetStatus runs only when the result changes. This runs at
    ''' startup and on a worker thread started from WndProc.
    ''' </summary>
    Public Sub FindMike()

        Dim boolFound As Boolean = False

        Try

            Dim SearchSoundDevices As New Management.ManagementObjectSearcher("SELECT * FROM Win32_SoundDevice")

            For Each SoundDevice As Management.ManagementObject In SearchSoundDevices.Get()

                If Not SoundDevice("Name") Is Nothing AndAlso (SoundDevice("Name").ToString.ToLower.Contains("usb audio") Or SoundDevice("Name").ToString.ToLower.Contains("usb-audio")) Then

                    boolFound = True

                    Exit For
                End If
            Next
            SearchSoundDevices.Dispose()

        Catch ex As Exception

        End Try

        If boolFound <> MIKE_CONNECTED Then

            MIKE_CONNECTED = boolFound
            SetStatus()
        End If

    End Sub


#End Region

#End Region

#End Region

#Region "Functions"

#Region "LoadConfigFile"

    ''' <summary>
    ''' Fills SPEEDSETTINGS and DURATION from VoiceClient.cfg in the program folder, or from
    ''' defaults. It returns True only when the file exists, reads without error and its version is
    ''' not 1; in that case the defaults are skipped. Form_Load ignores the result.
    ''' </summary>
    Private Function LoadConfigFile() As Boolean
        Dim stream_reader As IO.FileStream = Nothing

        Try
            If System.IO.File.Exists(Application.StartupPath & "\VoiceClient.cfg") Then

                stream_reader = New IO.FileStream(Application.StartupPath & "\VoiceClient.cfg", IO.FileMode.Open)
                Dim time_config As IO.BinaryReader = New IO.BinaryReader(stream_reader)

                ' Version 0 reads 18 SBytes (for each of columns 1 to 6, speed index 1 to 3) and
                ' then 30 Int16 values (for each column, distance index 1 to 5). Version 1 reads
                ' only the selected speed; both tables then get the defaults below.
                Dim Version As Byte = time_config.ReadByte

                'Get speeds
                If Version = 0 Then
                    For i = 1 To 6
                        For j = 1 To 3
                            SPEEDSETTINGS(j, i) = time_config.ReadSByte
                        Next
                    Next
                End If

                'Get Duration
                If Version = 0 Then
                    For i = 1 To 6
                        For j = 1 To 5
                            DURATION(j, i) = time_config.ReadInt16
                        Next
                    Next
                End If

                ' Caps the in-direction durations for distance rows 4 and 5 at 1500 ms, for values
                ' read from the file as well.
                DURATION(4, 5) = Math.Min(DURATION(4, 5), 1500)
                DURATION(5, 5) = Math.Min(DURATION(5, 5), 1500)

                'Get Selected speed
                If Version = 1 Then
                    SELECTED_SPEED_INDEX = time_config.ReadByte
                End If

                time_config.Close()

                If Version <> 1 Then Return True

            End If

        Catch
            ' A short file ends up here: it is closed, and the defaults below are used.
            If stream_reader IsNot Nothing Then stream_reader.Close()
        End Try

        ' Defaults are used when there is no file, for a version-1 file or when reading throws. They
        ' overwrite anything read before. Speed index 1/2/3 gives 75/100/125, which stays within SByte.
        For i = 1 To 6
            For j = 1 To 3
                SPEEDSETTINGS(j, i) = 50 + (j * 25)
            Next
        Next


        ' Duration rows 1 to 5 are 500, 1000, 1500, 2500 and 4000 ms in every column.
        For i = 1 To 6
            For j = 1 To 5
                Select Case j
                    Case 1
                        DURATION(j, i) = 500
                    Case 2
                        DURATION(j, i) = 1000
                    Case 3
                        DURATION(j, i) = 1500
                    Case 4
                        DURATION(j, i) = 2500
                    Case 5
                        DURATION(j, i) = 4000
                End Select
            Next
        Next

        ' Column 5, rows 4 and 5, end at 1500 ms, the same cap as for file values.
        DURATION(4, 5) = Math.Min(DURATION(4, 5), 1500)
        DURATION(5, 5) = Math.Min(DURATION(5, 5), 1500)

        Return False

    End Function
#End Region

#End Region

#Region "Subs"

#Region "convert distanz to index"

    ''' <summary>
    ''' Turns a distance word into row 0 to 5, used both for DURATION and as the SAVEPOS slot in
    ''' StartPositioning. Any unlisted value falls back to 1.
    ''' </summary>
    Public Function DistanceToIndex(Distance As Byte) As Byte

        Select Case Distance
            Case VCDistance.DistNone
                Return 0
            Case VCDistance.DistOne
                Return 1
            Case VCDistance.DistTwo
                Return 2
            Case VCDistance.DistThree
                Return 3
            Case VCDistance.DistFive
                Return 4
            Case VCDistance.DistTen
                Return 5
            Case Else
                Return 1
        End Select

    End Function

#End Region

#Region "Save Position"

    ''' <summary>
    ''' Stores the current position in SAVEPOS. The values 1, 2 and 4 pick slots 1 to 3; any other
    ''' value overwrites slot 0, the slot where StartMovement and StartPositioning record the start
    ''' point.
    ''' </summary>
    Public Sub SavePosition(Position As Byte)

        Dim storeindex As Byte = 0

        Select Case Position

            Case 1
                'Save position Schritt
                storeindex = 1
            Case 2
                'Save position meter
                storeindex = 2
            Case 4
                'Save position mehr
                storeindex = 3

            Case Else

        End Select

        SAVEPOS(storeindex, 1) = CURRENT_POS_X
        SAVEPOS(storeindex, 2) = CURRENT_POS_y
        SAVEPOS(storeindex, 3) = CURRENT_POS_z

        PrintToLogFile(Now.ToString() & ": Save Position: " & Position & " x= " & CURRENT_POS_X & ", y= " & CURRENT_POS_y & ", z= " & CURRENT_POS_z)
    End Sub

#End Region

#Region "Start Positioning"

    ''' <summary>
    ''' Loads a target from SAVEPOS through DistanceToIndex. A slot holding 0,0,0 counts as empty
    ''' and gives the cancel sound with no motion. Otherwise the current position goes to slot 0 and
    ''' Enable is set, and TIMER_SEND_DATA sends the target each tick once no timed movement
    ''' remains.
    ''' </summary>
    Public Sub StartPositioning(Position As Byte)
        Dim storeindex As Byte = 0

        SELECTED_COMMAND = 0
        SELECTED_DIRECTION = 0
        SELECTED_DISTANCE = 0
        NoMoveCount = 0


        storeindex = DistanceToIndex(Position)

        TARGET_POS_X = SAVEPOS(storeindex, 1)
        TARGET_POS_y = SAVEPOS(storeindex, 2)
        TARGET_POS_z = SAVEPOS(storeindex, 3)

        PrintToLogFile(Now.ToString() & ": Start positioning: Current position: " & " x= " & CURRENT_POS_X & ", y= " & CURRENT_POS_y & ", z= " & CURRENT_POS_z)
        PrintToLogFile(Now.ToString() & ": Start positioning: Target position: " & " x= " & TARGET_POS_X & ", y= " & TARGET_POS_y & ", z= " & TARGET_POS_z)

        If TARGET_POS_X <> 0 Or TARGET_POS_y <> 0 Or TARGET_POS_z <> 0 Then
            'Position ok
            'Save current position
            SAVEPOS(0, 1) = CURRENT_POS_X
            SAVEPOS(0, 2) = CURRENT_POS_y
            SAVEPOS(0, 3) = CURRENT_POS_z

            PlaySoundConfirm()
            Enable = True
        Else
            PlaySoundCancel()
            Enable = False
        End If

    End Sub
#End Region

#Region "Start Movement"

    ''' <summary>
    ''' Starts a timed move only if Duration is positive and at least one speed is nonzero;
    ''' otherwise nothing changes. It saves the start position in slot 0, keeps the speeds and
    ''' duration for the move command, and loads RemainingDuration for TIMER_SEND_DATA. It also
    ''' clears the selection and NoMoveCount, so the idle-frame check counts from zero.
    ''' </summary>
    Public Sub StartMovement(SpeedLeftRight As SByte, SpeedUpDown As SByte, SpeedInOut As SByte, Duration As Short)

        If Duration > 0 And (SpeedLeftRight <> 0 Or SpeedUpDown <> 0 Or SpeedInOut <> 0) Then

            'Save current position
            SAVEPOS(0, 1) = CURRENT_POS_X
            SAVEPOS(0, 2) = CURRENT_POS_y
            SAVEPOS(0, 3) = CURRENT_POS_z

            PrintToLogFile(Now.ToString() & ": Start movement: Current position: " & " x= " & CURRENT_POS_X.ToString() & ", y= " & CURRENT_POS_y.ToString() & ", z= " & CURRENT_POS_z.ToString())

            ' The log shows the speeds after SpeedAdjustment, as they will be sent.
            PrintToLogFile(Now.ToString() & ": Start movement: Speed: " & " Up/Down= " & CSByte(SpeedUpDown * SpeedAdjustment).ToString() & ", Left/Right= " & CSByte(SpeedLeftRight * SpeedAdjustment).ToString() & ", In/Out= " & CSByte(SpeedInOut * SpeedAdjustment).ToString() & ", Duration= " & Duration.ToString() + "SpeedAdjustedTo: " + SpeedAdjustment.ToString())
            LastDuration = Duration
            SELECTED_SPEED_LeftRight = SpeedLeftRight
            SELECTED_SPEED_UpDown = SpeedUpDown
            SELECTED_SPEED_InOut = SpeedInOut
            RemainingDuration = Duration

            SELECTED_COMMAND = 0
            SELECTED_DIRECTION = 0
            SELECTED_DISTANCE = 0
            NoMoveCount = 0
            Enable = True

        End If

    End Sub

#End Region

#Region "Stop Movement"

    ''' <summary>
    ''' Clears both kinds of motion; the next TIMER_SEND_DATA tick sends zero speeds. Setting Enable
    ''' False also sends SV_DATA_SB(0) and switches off the GPIO line when KTAPI is present.
    ''' </summary>
    Public Sub StopMovement()

        PrintToLogFile(Now.ToString() & ": Stop Movement/Positioning")
        RemainingDuration = 0
        TARGET_POS_X = 0
        TARGET_POS_y = 0
        TARGET_POS_z = 0
        Enable = False

    End Sub

#End Region

#Region "Set Status"

    ''' <summary>
    ''' Mirrors state on the KTAPI LEDs, when available, and on the form labels. LED errors are
    ''' caught by their own Try, so an LED failure still lets the labels update.
    ''' </summary>
    Private Sub SetStatus()

        'Set KTapi-Lines
        Try


#Region "K-TAPI"

            If VC_CLASSLIB.KTapiAvailable Then
                Try
                    If VC_CLASSLIB.INTERFACE_CONNECTED And VC_CLASSLIB.CONN_STATE_SE Then
                        KTAPI.GPIOON(GPIO_Port.LEDReady)
                    Else
                        KTAPI.GPIOOFF(GPIO_Port.LEDReady)
                    End If


                    ' Thermometer display: speed 1 lights LEDSpeed1, speed 2 lights LEDSpeed1 and
                    ' LEDSpeed2, speed 3 lights all three.
                    Select Case SELECTED_SPEED_INDEX

                        Case 1
                            ' Speed 1
                            KTAPI.GPIOON(GPIO_Port.LEDSpeed1)
                            KTAPI.GPIOOFF(GPIO_Port.LEDSpeed2)
                            KTAPI.GPIOOFF(GPIO_Port.LEDSpeed3)

                        Case 2
                            ' speed 2
                            KTAPI.GPIOON(GPIO_Port.LEDSpeed1)
                            KTAPI.GPIOON(GPIO_Port.LEDSpeed2)
                            KTAPI.GPIOOFF(GPIO_Port.LEDSpeed3)

                        Case 3
                            'speed 3
                            KTAPI.GPIOON(GPIO_Port.LEDSpeed1)
                            KTAPI.GPIOON(GPIO_Port.LEDSpeed2)
                            KTAPI.GPIOON(GPIO_Port.LEDSpeed3)


                    End Select

                    Select Case MIKE_STATE

                        Case MikeState.MikeClosed
                            'Mike in use
                            KTAPI.GPIOOFF(GPIO_Port.LEDMikeOpen)
                        Case MikeState.MikeOpen
                            'mike open
                            KTAPI.GPIOON(GPIO_Port.LEDMikeOpen)

                    End Select

                    If MIKE_CONNECTED Then
                        KTAPI.GPIOON(GPIO_Port.LEDHeadset)
                    Else
                        KTAPI.GPIOOFF(GPIO_Port.LEDHeadset)
                    End If

                    Select Case VC_CLASSLIB.CONN_STATE_MC

                        Case VC_CLASSLIB.ConnectionState.Connected
                            KTAPI.GPIOON(GPIO_Port.LEDConnected)

                        Case Else
                            KTAPI.GPIOOFF(GPIO_Port.LEDConnected)

                    End Select


                Catch ex As Exception

                End Try

            End If

#End Region

            VC_CLASSLIB.SetLabelText(Me, lblSpeed, SELECTED_SPEED_INDEX.ToString)
            VC_CLASSLIB.SetLabelText(Me, lblConf, CONFIDENCE.ToString)

            VC_CLASSLIB.SetLabelText(Me, lblMCState, VC_CLASSLIB.CONN_STATE_MC.ToString)
            VC_CLASSLIB.SetLabelText(Me, lblMikeState, MIKE_STATE.ToString)

            VC_CLASSLIB.SetLabelText(Me, lblSNUSB2CAN, VC_CLASSLIB.Serial_Number_USB2CAN)
            VC_CLASSLIB.SetLabelText(Me, lblSNVC, GetSNString(VC_CLASSLIB.Serial_Number))

            VC_CLASSLIB.SetLabelText(Me, lblHeadSetState, MIKE_CONNECTED.ToString)
            VC_CLASSLIB.SetLabelText(Me, lblUSB2CANState, VC_CLASSLIB.INTERFACE_CONNECTED.ToString)
            VC_CLASSLIB.SetLabelText(Me, lblSEState, VC_CLASSLIB.CONN_STATE_SE.ToString)
            VC_CLASSLIB.SetLabelText(Me, lblVerVC, SW_VC_MAIN.ToString & "." & SW_VC_SUB.ToString & "." & SW_VC_REV.ToString)

            If VC_CLASSLIB.Model = 0 Then
                VC_CLASSLIB.SetLabelText(Me, lblModel, "Standard")
            Else
                VC_CLASSLIB.SetLabelText(Me, lblModel, "ARTipsolo")
            End If

        Catch ex As Exception
            'NO STATUS CHANGE!
        End Try


    End Sub

#End Region

#Region "Clear Status"

    ''' <summary>
    ''' Turns every LED off and clears Enable when KTAPI is present, then sets every label to '-'.
    ''' It runs at startup before SetStatus and again at shutdown.
    ''' </summary>
    Private Sub ClearStatus()
        Try

            If VC_CLASSLIB.KTapiAvailable Then

                'LED's
                KTAPI.GPIOOFF(GPIO_Port.LEDSpeed1)
                KTAPI.GPIOOFF(GPIO_Port.LEDSpeed2)
                KTAPI.GPIOOFF(GPIO_Port.LEDSpeed3)
                KTAPI.GPIOOFF(GPIO_Port.LEDReady)
                KTAPI.GPIOOFF(GPIO_Port.LEDMikeOpen)
                KTAPI.GPIOOFF(GPIO_Port.LEDConnected)
                KTAPI.GPIOOFF(GPIO_Port.LEDHeadset)

                Enable = False

            End If

            VC_CLASSLIB.SetLabelText(Me, lblSpeed, "-")
            VC_CLASSLIB.SetLabelText(Me, lblMCState, "-")
            VC_CLASSLIB.SetLabelText(Me, lblMikeState, "-")
            VC_CLASSLIB.SetLabelText(Me, lblSNUSB2CAN, "-")
            VC_CLASSLIB.SetLabelText(Me, lblSNVC, "-")
            VC_CLASSLIB.SetLabelText(Me, lblModel, "-")
            VC_CLASSLIB.SetLabelText(Me, lblHeadSetState, "-")
            VC_CLASSLIB.SetLabelText(Me, lblUSB2CANState, "-")
            VC_CLASSLIB.SetLabelText(Me, lblSEState, "-")
            VC_CLASSLIB.SetLabelText(Me, lblVerVC, "-")


        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region "Reset variables and open mike"

    ''' <summary>
    ''' Asks the speech engine to open the microphone. BinaryWriter writes a version value of 3,
    ''' packet type 1, the VC_DATAPACKET counter and command 4, and the bytes are sent through
    ''' mVC_TCPIP.
    ''' </summary>
    Public Sub SendOpenMike()

        VC_DATAPACKET += 1

        If VC_DATAPACKET = 255 Then VC_DATAPACKET = 0

        Dim DataArray As Byte()
        Dim Data As IO.MemoryStream = New IO.MemoryStream
        Dim Writer As IO.BinaryWriter = New IO.BinaryWriter(Data)

        Writer.Write(3)                      'Protokoll version
        Writer.Write(CByte(1))               'Packing-type ( 1=own struct)
        Writer.Write(VC_DATAPACKET)          'Private current pack
        Writer.Write(CByte(4))               'Command open Mike

        DataArray = Data.ToArray
        'TRANSMIT DATA HERE
        mVC_TCPIP.MessageSend(DataArray)

        Writer.Close()

    End Sub

#End Region

#Region "Play sounds"

    ''' <summary>
    ''' Each sound routine stops any sound already playing, then plays its resource in the
    ''' background so the caller does not wait; errors are ignored.
    ''' </summary>
    Public Sub PlaySoundMikeOpen()
        Try
            My.Computer.Audio.Stop()
            My.Computer.Audio.Play(My.Resources._1, AudioPlayMode.Background)
        Catch ex As Exception

        End Try
    End Sub


    Public Sub PlaySoundMikeClosed()
        Try
            My.Computer.Audio.Stop()
            My.Computer.Audio.Play(My.Resources._2, AudioPlayMode.Background)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub PlaySoundConfirm()
        Try
            My.Computer.Audio.Stop()
            My.Computer.Audio.Play(My.Resources._3, AudioPlayMode.Background)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub PlaySoundCancel()
        Try
            My.Computer.Audio.Stop()
            My.Computer.Audio.Play(My.Resources._4, AudioPlayMode.Background)
        Catch ex As Exception

        End Try
    End Sub

#End Region

#End Region

#Region "Functions"

#Region "xLeft"

    ''' <summary>
    ''' Strings.Left with guards: Nothing, blank text or a length of zero or less give an empty
    ''' string, and a length past the end gives the whole string.
    ''' </summary>
    Friend Function xLeft(ByVal a As String, ByVal len As Integer) As String

        Dim x As String

        If a Is Nothing Then
            x = ""
        ElseIf a.Trim() = "" Then
            x = ""
        ElseIf len <= 0 Then
            x = ""
        ElseIf len > a.Length Then
            x = a
        Else
            x = Strings.Left(a, len)
        End If

        Return x

    End Function

#End Region


    ''' <summary>
    ''' Inverse of the packing in Form_Load. A top byte of 0 prints the number with six digits, so
    ''' 123 becomes '000123'. Otherwise the top byte becomes a character and the low three bytes
    ''' five digits, so 1090531385 becomes 'A12345'.
    ''' </summary>
    Public Function GetSNString(Serial_Number As Integer) As String
        Dim bytSN As Byte() = BitConverter.GetBytes(Serial_Number)

        If bytSN(3) = 0 Then
            Return Format(Serial_Number, "000000")
        End If

        Dim strOut As String = Chr(bytSN(3))
        bytSN(3) = 0
        Return strOut & Format(BitConverter.ToInt32(bytSN, 0), "00000")

    End Function

#End Region

End Class
