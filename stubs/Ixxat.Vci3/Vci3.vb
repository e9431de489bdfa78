' Stand-in for Ixxat.Vci3, the CAN adapter maker's .NET library, which no registry serves.
' Only the members VoiceClient calls. The adapters are the serials listed one a line in the file
' named by VCI_DEVICES_FILE (default vci-devices.txt in the working directory); no file, no adapter.
' When that file appears, changes or goes, every event assigned to a device list is set.
' The CAN bus runs over UDP on 127.0.0.1: each frame sent leaves as one datagram to port
' VCI_BUS_SEND_PORT (default 25110); each datagram arriving on port VCI_BUS_RECEIVE_PORT (default
' 25111) is a received frame. A datagram holds the identifier (4 bytes, lowest first), then the
' data bytes (0 to 8).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public NotInheritable Class VciServer
    Private Shared ReadOnly Manager As New VciDeviceManager

    Public Shared Function GetDeviceManager() As IVciDeviceManager
        Return Manager
    End Function

    Friend Shared Function Setting(ByVal name As String, ByVal defaultValue As String) As String
        Dim value As String = Environment.GetEnvironmentVariable(name)
        If String.IsNullOrEmpty(value) Then Return defaultValue
        Return value
    End Function
End Class

Public Interface IVciDeviceManager
    Inherits IDisposable
    Function GetDeviceList() As IVciDeviceList
End Interface

Public Interface IVciDeviceList
    Inherits IEnumerable, IDisposable
    Sub AssignEvent(ByVal changeEvent As AutoResetEvent)
End Interface

Public Interface IVciDevice
    Inherits IDisposable
    ReadOnly Property VciObjectId As Long
    ReadOnly Property UniqueHardwareId As Object
    Function OpenBusAccessLayer() As Bal.IBalObject
End Interface

Friend Class VciDeviceManager
    Implements IVciDeviceManager

    Private ReadOnly ChangeEvents As New List(Of AutoResetEvent)
    Private Watcher As Thread
    Private LastState As String

    Public Function GetDeviceList() As IVciDeviceList Implements IVciDeviceManager.GetDeviceList
        Dim devices As New List(Of IVciDevice)
        Dim path As String = DevicesFile()
        If File.Exists(path) Then
            For Each line As String In File.ReadAllLines(path)
                If line.Trim() <> "" Then devices.Add(New VciDevice(devices.Count + 1, line.Trim()))
            Next
        End If
        Return New VciDeviceList(Me, devices)
    End Function

    ' Every caller shares this one manager, so a caller's Dispose leaves it running.
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    Private Shared Function DevicesFile() As String
        Return VciServer.Setting("VCI_DEVICES_FILE", "vci-devices.txt")
    End Function

    Private Shared Function FileState() As String
        Try
            If File.Exists(DevicesFile()) Then Return "+" & File.ReadAllText(DevicesFile())
        Catch ex As IOException
        End Try
        Return "-"
    End Function

    Friend Sub AddEvent(ByVal changeEvent As AutoResetEvent)
        SyncLock ChangeEvents
            ChangeEvents.Add(changeEvent)
            LastState = FileState()
            If Watcher Is Nothing Then
                Watcher = New Thread(AddressOf Watch) With {.IsBackground = True}
                Watcher.Start()
            End If
        End SyncLock
    End Sub

    Friend Sub RemoveEvent(ByVal changeEvent As AutoResetEvent)
        SyncLock ChangeEvents
            ChangeEvents.Remove(changeEvent)
        End SyncLock
    End Sub

    Private Sub Watch()
        Do
            Thread.Sleep(200)
            SyncLock ChangeEvents
                Dim state As String = FileState()
                If state <> LastState Then
                    LastState = state
                    For Each changeEvent As AutoResetEvent In ChangeEvents.ToArray()
                        Try
                            changeEvent.Set()
                        Catch ex As ObjectDisposedException
                            ChangeEvents.Remove(changeEvent)
                        End Try
                    Next
                End If
            End SyncLock
        Loop
    End Sub
End Class

Friend Class VciDeviceList
    Implements IVciDeviceList

    Private ReadOnly Manager As VciDeviceManager
    Private ReadOnly Devices As List(Of IVciDevice)
    Private AssignedEvent As AutoResetEvent

    Friend Sub New(ByVal owner As VciDeviceManager, ByVal list As List(Of IVciDevice))
        Manager = owner
        Devices = list
    End Sub

    Public Sub AssignEvent(ByVal changeEvent As AutoResetEvent) Implements IVciDeviceList.AssignEvent
        AssignedEvent = changeEvent
        Manager.AddEvent(changeEvent)
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Devices.GetEnumerator()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If AssignedEvent IsNot Nothing Then Manager.RemoveEvent(AssignedEvent)
    End Sub
End Class

Friend Class VciDevice
    Implements IVciDevice

    Private ReadOnly Id As Long
    Private ReadOnly Serial As String

    Friend Sub New(ByVal objectId As Long, ByVal serialNumber As String)
        Id = objectId
        Serial = serialNumber
    End Sub

    Public ReadOnly Property VciObjectId As Long Implements IVciDevice.VciObjectId
        Get
            Return Id
        End Get
    End Property

    ''' <summary>
    ''' A Guid whose 16 bytes are the serial's ASCII text, padded with zero bytes.
    ''' </summary>
    Public ReadOnly Property UniqueHardwareId As Object Implements IVciDevice.UniqueHardwareId
        Get
            Dim bytes(15) As Byte
            Encoding.ASCII.GetBytes(Serial, 0, Math.Min(16, Serial.Length), bytes, 0)
            Return New Guid(bytes)
        End Get
    End Property

    Public Function OpenBusAccessLayer() As Bal.IBalObject Implements IVciDevice.OpenBusAccessLayer
        Return New Bal.BalObject
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Namespace Bal

    Public Interface IBalObject
        Inherits IDisposable
        Function OpenSocket(ByVal portNumber As Byte, ByVal socketType As Type) As Object
    End Interface

    ''' <summary>
    ''' One adapter's bus access: the channel and the control opened on it share the line state.
    ''' </summary>
    Friend Class BalObject
        Implements IBalObject

        Friend LineStarted As Boolean

        Public Function OpenSocket(ByVal portNumber As Byte, ByVal socketType As Type) As Object Implements IBalObject.OpenSocket
            If socketType Is GetType(Can.ICanChannel) Then Return New Can.CanChannel(Me)
            If socketType Is GetType(Can.ICanControl) Then Return New Can.CanControl(Me)
            Throw New NotSupportedException(socketType.FullName)
        End Function

        ' The sockets opened here keep the line state, so there is nothing to release.
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace Bal.Can

    Public Enum CanMsgFrameType As Byte
        Data = 0
    End Enum

    Public Enum CanBitrate
        Cia250KBit = 250000
    End Enum

    <Flags>
    Public Enum CanOperatingModes As Byte
        Standard = 1
        Extended = 2
        ErrFrame = 4
    End Enum

    Public Enum CanFilter As Byte
        Standard = 1
        Extended = 2
    End Enum

    ''' <summary>
    ''' The eight data bytes are held in one value, so Data(i) can be set on a message declared
    ''' without New.
    ''' </summary>
    Public Structure CanMessage
        Private DataBytes As ULong

        Public Property Identifier As UInteger
        Public Property DataLength As Byte
        Public Property TimeStamp As UInteger
        Public Property FrameType As CanMsgFrameType
        Public Property SelfReceptionRequest As Boolean

        Public Property Data(ByVal index As Integer) As Byte
            Get
                Return CByte((DataBytes >> (8 * index)) And &HFFUL)
            End Get
            Set(ByVal value As Byte)
                DataBytes = (DataBytes And Not (&HFFUL << (8 * index))) Or (CULng(value) << (8 * index))
            End Set
        End Property
    End Structure

    Public Structure CanChannelStatus
        Public ReadOnly Property IsActivated As Boolean
        Friend Sub New(ByVal activated As Boolean)
            IsActivated = activated
        End Sub
    End Structure

    ''' <summary>
    ''' The UDP bus has no bus errors, so both flags stay False.
    ''' </summary>
    Public Structure CanLineStatus
        Public ReadOnly Property IsBusOff As Boolean
        Public ReadOnly Property IsBusCErr As Boolean
    End Structure

    Public Interface ICanChannel
        Inherits IDisposable
        Sub Initialize(ByVal receiveFifoSize As UShort, ByVal transmitFifoSize As UShort, ByVal exclusive As Boolean)
        Sub Activate()
        ReadOnly Property ChannelStatus As CanChannelStatus
        Function GetMessageReader() As ICanMessageReader
        Function GetMessageWriter() As ICanMessageWriter
    End Interface

    Public Interface ICanMessageReader
        Inherits IDisposable
        Sub AssignEvent(ByVal receiveEvent As AutoResetEvent)
        Function ReadMessages(ByVal messages() As CanMessage) As Integer
    End Interface

    Public Interface ICanMessageWriter
        Inherits IDisposable
        Property Threshold As UShort
        Function SendMessage(ByVal message As CanMessage) As Boolean
    End Interface

    Public Interface ICanControl
        Inherits IDisposable
        Sub InitLine(ByVal operatingMode As CanOperatingModes, ByVal bitrate As CanBitrate)
        Sub SetAccFilter(ByVal [select] As CanFilter, ByVal code As UInteger, ByVal mask As UInteger)
        Sub AddFilterIds(ByVal [select] As CanFilter, ByVal code As UInteger, ByVal mask As UInteger)
        Sub StartLine()
        Sub StopLine()
        ReadOnly Property LineStatus As CanLineStatus
    End Interface

    ''' <summary>
    ''' The program sends standard frames only, which the extended filters it sets do not touch, so
    ''' the filters are taken and every frame passes.
    ''' </summary>
    Friend Class CanControl
        Implements ICanControl

        Private ReadOnly Owner As BalObject

        Friend Sub New(ByVal balObject As BalObject)
            Owner = balObject
        End Sub

        ''' <summary>
        ''' The operating mode and bit rate are ignored in this stub, which accepts any values and
        ''' leaves frames passing unchanged, while the Ixxat library sets up the controller with
        ''' them.
        ''' </summary>
        Public Sub InitLine(ByVal operatingMode As CanOperatingModes, ByVal bitrate As CanBitrate) Implements ICanControl.InitLine
        End Sub

        Public Sub SetAccFilter(ByVal [select] As CanFilter, ByVal code As UInteger, ByVal mask As UInteger) Implements ICanControl.SetAccFilter
        End Sub

        Public Sub AddFilterIds(ByVal [select] As CanFilter, ByVal code As UInteger, ByVal mask As UInteger) Implements ICanControl.AddFilterIds
        End Sub

        Public Sub StartLine() Implements ICanControl.StartLine
            Owner.LineStarted = True
        End Sub

        Public Sub StopLine() Implements ICanControl.StopLine
            Owner.LineStarted = False
        End Sub

        Public ReadOnly Property LineStatus As CanLineStatus Implements ICanControl.LineStatus
            Get
                Return New CanLineStatus
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Owner.LineStarted = False
        End Sub
    End Class

    Friend Class CanChannel
        Implements ICanChannel, ICanMessageReader, ICanMessageWriter

        Private ReadOnly Owner As BalObject
        Private ReadOnly Received As New Queue(Of CanMessage)
        Private ReceiveEvent As AutoResetEvent
        Private Activated As Boolean

        Friend Sub New(ByVal balObject As BalObject)
            Owner = balObject
        End Sub

        ''' <summary>
        ''' The FIFO sizes and the exclusive flag are ignored in this stub, so the receive queue has
        ''' no size limit and every other activated channel still gets each frame. The Ixxat library
        ''' creates FIFOs of the given sizes and, when exclusive is set, keeps the controller for
        ''' this channel alone.
        ''' </summary>
        Public Sub Initialize(ByVal receiveFifoSize As UShort, ByVal transmitFifoSize As UShort, ByVal exclusive As Boolean) Implements ICanChannel.Initialize
        End Sub

        Public Sub Activate() Implements ICanChannel.Activate
            Activated = True
            UdpBus.Attach(Me)
        End Sub

        Public ReadOnly Property ChannelStatus As CanChannelStatus Implements ICanChannel.ChannelStatus
            Get
                Return New CanChannelStatus(Activated)
            End Get
        End Property

        Public Function GetMessageReader() As ICanMessageReader Implements ICanChannel.GetMessageReader
            Return Me
        End Function

        Public Function GetMessageWriter() As ICanMessageWriter Implements ICanChannel.GetMessageWriter
            Return Me
        End Function

        Public Sub AssignEvent(ByVal receiveEvent As AutoResetEvent) Implements ICanMessageReader.AssignEvent
            Me.ReceiveEvent = receiveEvent
        End Sub

        Public Function ReadMessages(ByVal messages() As CanMessage) As Integer Implements ICanMessageReader.ReadMessages
            Dim count As Integer = 0
            SyncLock Received
                Do While count < messages.Length AndAlso Received.Count > 0
                    messages(count) = Received.Dequeue()
                    count += 1
                Loop
            End SyncLock
            Return count
        End Function

        Public Property Threshold As UShort Implements ICanMessageWriter.Threshold

        Public Function SendMessage(ByVal message As CanMessage) As Boolean Implements ICanMessageWriter.SendMessage
            If Not (Activated And Owner.LineStarted) Then Return False
            UdpBus.Send(message)
            Return True
        End Function

        Friend Sub Deliver(ByVal message As CanMessage)
            If Not (Activated And Owner.LineStarted) Then Exit Sub
            SyncLock Received
                Received.Enqueue(message)
            End SyncLock
            If ReceiveEvent IsNot Nothing Then ReceiveEvent.Set()
        End Sub

        ' The reader, the writer and the channel are this one object: the first Dispose detaches it.
        Public Sub Dispose() Implements IDisposable.Dispose
            Activated = False
            UdpBus.Detach(Me)
        End Sub
    End Class

    ''' <summary>
    ''' The UDP ends of the bus, shared by every open channel of this process.
    ''' </summary>
    Friend NotInheritable Class UdpBus
        Private Shared ReadOnly Channels As New List(Of CanChannel)
        Private Shared ReadOnly Sender As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
        Private Shared Receiver As UdpClient

        Private Shared Function Port(ByVal name As String, ByVal defaultPort As Integer) As Integer
            Return CInt(VciServer.Setting(name, defaultPort.ToString()))
        End Function

        Friend Shared Sub Attach(ByVal channel As CanChannel)
            SyncLock Channels
                If Receiver Is Nothing Then
                    Receiver = New UdpClient(New IPEndPoint(IPAddress.Loopback, Port("VCI_BUS_RECEIVE_PORT", 25111)))
                    Dim listener As New Thread(AddressOf Listen) With {.IsBackground = True}
                    listener.Start()
                End If
                If Not Channels.Contains(channel) Then Channels.Add(channel)
            End SyncLock
        End Sub

        Friend Shared Sub Detach(ByVal channel As CanChannel)
            SyncLock Channels
                Channels.Remove(channel)
            End SyncLock
        End Sub

        Friend Shared Sub Send(ByVal message As CanMessage)
            Dim datagram(3 + message.DataLength) As Byte
            BitConverter.GetBytes(message.Identifier).CopyTo(datagram, 0)
            For i As Integer = 0 To message.DataLength - 1
                datagram(4 + i) = message.Data(i)
            Next
            Sender.Send(datagram, datagram.Length, New IPEndPoint(IPAddress.Loopback, Port("VCI_BUS_SEND_PORT", 25110)))
        End Sub

        Private Shared Sub Listen()
            Do
                Dim from As IPEndPoint = Nothing
                Dim datagram() As Byte = Receiver.Receive(from)
                If datagram.Length >= 4 Then
                    Dim message As CanMessage
                    message.Identifier = BitConverter.ToUInt32(datagram, 0)
                    message.DataLength = CByte(Math.Min(8, datagram.Length - 4))
                    For i As Integer = 0 To message.DataLength - 1
                        message.Data(i) = datagram(4 + i)
                    Next
                    message.FrameType = CanMsgFrameType.Data
                    message.TimeStamp = CUInt(Environment.TickCount And Integer.MaxValue)
                    SyncLock Channels
                        For Each channel As CanChannel In Channels
                            channel.Deliver(message)
                        Next
                    End SyncLock
                End If
            Loop
        End Sub
    End Class

End Namespace
