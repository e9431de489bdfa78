Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the programs' own forms as the programs do, each in a fresh working directory (their d:\
''' and e:\ paths are file names there), and reads the GPIO pins back through the stand-in driver.
''' </summary>
Module Harness
    Friend Const UsbHeadset As String = " 1 [Headset        ]: USB-Audio - USB Headset" & vbLf

    Function NewWorkDir(Optional soundCards As String = "") As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "vc-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Environment.CurrentDirectory = dir
        File.WriteAllText("cards", soundCards)
        Environment.SetEnvironmentVariable("SOUND_CARDS_FILE", Path.Combine(dir, "cards"))
        Return dir
    End Function

    Function Settings() As RegistryKey
        Return Registry.CurrentUser.CreateSubKey("Software\\SyvoVel\\VoiceControl")
    End Function

    ''' <summary>Nothing removes the stored serial, as before the first start.</summary>
    Sub StoreSerial(serial As String, Optional model As Integer = 0)
        If serial Is Nothing Then Settings().DeleteValue("SerialNumber", False) Else Settings().SetValue("SerialNumber", serial)
        Settings().SetValue("Model", model)
    End Sub

    ''' <summary>The thread whose message loop runs the form that StartForm started last.</summary>
    Friend UiThread As Thread

    Function StartForm(Of T As Form)(create As Func(Of T)) As T
        Dim form As T = Nothing
        Dim shown As New ManualResetEvent(False)
        Dim ui As New Thread(Sub()
                                 form = create()
                                 AddHandler form.Shown, Sub() shown.Set()
                                 AddHandler form.FormClosed, Sub() shown.Set()
                                 Application.Run(form)
                             End Sub)
        UiThread = ui
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        Assert.True(shown.WaitOne(20000), "the window did not open")
        Return form
    End Function

    Sub CloseForm(form As Form)
        If Not form.IsDisposed Then form.Invoke(Sub() form.Close())
        Thread.Sleep(200)
    End Sub

    Function WaitFor(condition As Func(Of Boolean), Optional milliseconds As Integer = 5000) As Boolean
        Dim deadline As Date = Now.AddMilliseconds(milliseconds)
        Do
            If condition() Then Return True
            Thread.Sleep(20)
        Loop While Now < deadline
        Return condition()
    End Function

    ''' <summary>Answers the first-start dialog of type T as a user does, then presses OK (or Cancel).</summary>
    Sub AnswerDialog(Of T As Form)(fill As Action(Of T), Optional cancel As Boolean = False)
        Dim answer As New Thread(Sub()
                                     Dim dialog As T = Nothing
                                     WaitFor(Function()
                                                 dialog = Application.OpenForms.OfType(Of T).FirstOrDefault()
                                                 Return dialog IsNot Nothing AndAlso dialog.Visible
                                             End Function, 20000)
                                     dialog.Invoke(Sub()
                                                       fill(dialog)
                                                       Call If(cancel, dialog.CancelButton, dialog.AcceptButton).PerformClick()
                                                   End Sub)
                                 End Sub)
        answer.IsBackground = True
        answer.Start()
    End Sub

    Private Answering As List(Of String)

    ''' <summary>Presses OK in each message box (under Mono a form of its own) shown in the next
    ''' 10 seconds, or until the next call, and adds its text to texts.</summary>
    Sub AnswerMessageBoxes(texts As List(Of String))
        Answering = texts
        Dim answer As New Thread(Sub()
                                     Dim box As Form = Nothing
                                     Do While WaitFor(Function()
                                                          box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible)
                                                          Return box IsNot Nothing OrElse Answering IsNot texts
                                                      End Function, 10000) AndAlso Answering Is texts
                                         texts.Add(CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)))
                                         box.Invoke(Sub() box.AcceptButton.PerformClick())
                                         WaitFor(Function() Not box.Visible)
                                     Loop
                                 End Sub)
        answer.IsBackground = True
        answer.Start()
    End Sub

    Function Pin(number As Integer) As Boolean
        Return VoiceClient.KTAPI.GetGPIOState(number)
    End Function

    Function LogText() As String
        Dim logs = Directory.GetFiles(".").Where(Function(f) f.Contains("d:\log\") AndAlso f.EndsWith(".log"))
        Return String.Join(vbLf, logs.Select(Function(f) File.ReadAllText(f)))
    End Function
End Module

''' <summary>
''' Plays the arm's controller on the stand-in CAN bus: frames from the program arrive on UDP port
''' 25110, frames to it go to port 25111, each as the identifier (4 bytes) then the data bytes.
''' Answers the first INIT with an ACK of version Minor and sends feedback every 100 ms after it.
''' </summary>
Class Controller
    Implements IDisposable

    Private ReadOnly Udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 25110))
    Private ReadOnly Frames As New List(Of Byte())
    Public Channel As Byte = 3
    Public Minor As Byte = 2
    Public Answer As Boolean = True
    Public Moving As Boolean
    Public X As Short = 100, Y As Short = 200, Z As Short = 300
    Private Acked As Boolean
    Private Closed As Boolean

    Sub New()
        Dim listen As New Thread(AddressOf Receive) With {.IsBackground = True}
        listen.Start()
    End Sub

    Private Sub Receive()
        Try
            Do
                Dim from As IPEndPoint = Nothing
                Dim frame() As Byte = Udp.Receive(from)
                SyncLock Frames
                    Frames.Add(frame)
                End SyncLock
                If Answer And Not Acked And (Id(frame) = &H320 Or Id(frame) = &H328) Then
                    Acked = True
                    Send(&H330, 0, 0, Minor, 1, Channel)
                    Dim pump As New Thread(AddressOf Feedback) With {.IsBackground = True}
                    pump.Start()
                End If
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Feedback()
        Do While Not Closed
            If Answer Then
                Send(&H331, Channel, If(Moving, 1, 0), X And &HFF, (X >> 8) And &HFF, Y And &HFF, (Y >> 8) And &HFF, Z And &HFF, (Z >> 8) And &HFF)
            End If
            Thread.Sleep(100)
        Loop
    End Sub

    Shared Function Id(frame() As Byte) As UInteger
        Return BitConverter.ToUInt32(frame, 0)
    End Function

    Sub Send(identifier As UInteger, ParamArray data() As Byte)
        Dim frame As Byte() = BitConverter.GetBytes(identifier).Concat(data).ToArray()
        Udp.Send(frame, frame.Length, New IPEndPoint(IPAddress.Loopback, 25111))
    End Sub

    ''' <summary>The data bytes of each frame received so far with this identifier.</summary>
    Function Received(identifier As UInteger) As List(Of Byte())
        SyncLock Frames
            Return Frames.Where(Function(f) Id(f) = identifier).Select(Function(f) f.Skip(4).ToArray()).ToList()
        End SyncLock
    End Function

    Sub Clear()
        SyncLock Frames
            Frames.Clear()
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Closed = True
        Udp.Close()
    End Sub
End Class

''' <summary>
''' Plays the speech engine: connects to 127.0.0.1:5511 and sends length-prefixed packets (version,
''' packet number, direction, distance, command, mike state, and in version 2 confidence); keeps what the program sends back.
''' </summary>
Class SpeechEngine
    Implements IDisposable

    Private ReadOnly Tcp As New TcpClient
    Private ReadOnly Packets As New List(Of Byte())
    Public PacketNumber As Byte
    Public Confidence As Byte = 87

    Sub New()
        Tcp.Connect(IPAddress.Loopback, 5511)
        Dim listen As New Thread(AddressOf Receive) With {.IsBackground = True}
        listen.Start()
    End Sub

    Private Sub Receive()
        Try
            Dim reader As New BinaryReader(Tcp.GetStream())
            Do
                Dim packet() As Byte = reader.ReadBytes(reader.ReadInt32())
                SyncLock Packets
                    Packets.Add(packet)
                End SyncLock
            Loop
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Sends the next packet; same = True repeats the last packet number.</summary>
    Sub Say(Optional direction As Byte = 0, Optional distance As Byte = 0, Optional command As Byte = 0,
            Optional mike As Byte = 0, Optional version As Byte = 1, Optional same As Boolean = False)
        If Not same Then PacketNumber = CByte((PacketNumber + 1) Mod 256)
        Dim payload() As Byte = {version, PacketNumber, direction, distance, command, mike}
        If version = 2 Then payload = payload.Concat({Confidence}).ToArray()
        Tcp.GetStream().Write(BitConverter.GetBytes(payload.Length).Concat(payload).ToArray(), 0, payload.Length + 4)
        Thread.Sleep(100)
    End Sub

    ''' <summary>How many "open mike" packets (1, number, 4) the program has sent.</summary>
    Function OpenMikes() As Integer
        SyncLock Packets
            Return Packets.Where(Function(p) p.Length = 3 AndAlso p(0) = 1 AndAlso p(2) = 4).Count()
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Tcp.Close()
    End Sub
End Class
