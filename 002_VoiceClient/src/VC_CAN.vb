' Wraps one CAN adapter reached through the Ixxat VCI3 library. It lists the adapters, opens one
' CAN line, sends fixed-layout frames and passes every received frame to MessageReceived. Init
' starts a watcher thread that waits on changeEvent, which the device list signals, and that
' thread rebuilds the list on each signal before raising InterfaceChanged. OpenDevice picks the
' device by its VCI object id, InitSocket opens the channel, reader, writer and control, and a
' receive thread then waits on mRxEvent and drains the reader. CloseDevice stops the line and the
' receive thread before the VCI objects are released, and CloseAll also ends the watcher thread.
Imports System.Threading
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Text
Public Class VC_CAN
    Implements IDisposable

    ''' <summary>
    ''' Set on the first Dispose call whatever happens there, so later calls skip the cleanup.
    ''' </summary>
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)

        ' Releases only the two wait handles, while the threads and VCI objects are released by
        ' CloseDevice or CloseAll, so those calls come before Dispose. Any exception is swallowed
        ' and disposedValue ends True on every path, so a second call does nothing.
        Try
            If Not Me.disposedValue Then
                If disposing Then
                    Me.disposedValue = True
                    'Runtime-Einsatz
                    changeEvent.Dispose()

                    If mRxEvent IsNot Nothing Then
                        mRxEvent.Dispose()
                        mRxEvent = Nothing
                    End If


                End If

                Me.disposedValue = True
            End If

        Catch ex As Exception
        End Try

        Me.disposedValue = True

    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


#Region "MessageDetect"
    ''' <summary>
    ''' Raised on the receive thread, once per received frame, so handlers do not run on a UI thread
    ''' and have to marshal any UI work themselves.
    ''' </summary>
    Friend Event MessageReceived(ByVal sender As Object, ByVal e As VCCanMessageReceivedEventArgs)
    ''' <summary>
    ''' Raised on the watcher thread after each rebuild; DeviceCount is the number of listed
    ''' adapters, or -1 when the rebuild failed.
    ''' </summary>
    Friend Event InterfaceChanged(ByVal sender As Object, ByVal DeviceCount As Integer)
#End Region

#Region "CanHandle"
    ''' <summary>
    ''' Set by SelectDevice and released in CloseVciObjects; InitSocket opens nothing while it is
    ''' Nothing.
    ''' </summary>
    Private mDevice As Ixxat.Vci3.IVciDevice = Nothing
    Private mCanChn As Ixxat.Vci3.Bal.Can.ICanChannel = Nothing
    Private mReader As Ixxat.Vci3.Bal.Can.ICanMessageReader = Nothing
    Private mWriter As Ixxat.Vci3.Bal.Can.ICanMessageWriter = Nothing
    Private mCanCtl As Ixxat.Vci3.Bal.Can.ICanControl = Nothing

    ''' <summary>
    ''' Created by InitSocket and assigned to the reader, waited on by the receive thread and
    ''' disposed in CloseVciObjects, so the receive thread has to end before it is disposed.
    ''' </summary>
    Private mRxEvent As AutoResetEvent = Nothing
    Private rxThread As Thread = Nothing
#End Region

#Region "CanConfig"
    ''' <summary>
    ''' The VCI list that currently holds changeEvent; BuildDeviceList swaps it and disposes the
    ''' previous one, and SelectDevice and GetDeviceSerialNumber search it by object id.
    ''' </summary>
    Private deviceList As Ixxat.Vci3.IVciDeviceList = Nothing
    ''' <summary>
    ''' Init replaces this with a non-signalled event before the watcher thread starts.
    ''' </summary>
    Private changeEvent As New AutoResetEvent(True)      ' to be set by the DeviceManager on an inter- face change
    Private interfaceChangeThread As Thread = Nothing
    ''' <summary>
    ''' Adapters in enumeration order, read by position in GetDevice and rebuilt only by
    ''' BuildDeviceList.
    ''' </summary>
    Private _DeviceList As New List(Of Ixxat.Vci3.IVciDevice)
#End Region


#Region "LogFunction"
    Private Sub ReceiveThreadFunc()
        ' VB array bounds are inclusive, so the buffer holds 1025 messages; ReadMessages returns
        ' how many slots it filled.
        Dim rcvMsgs(1024) As Ixxat.Vci3.Bal.Can.CanMessage
        Dim rcvCount As Integer

        Do While True
            ' The timeout only lets the loop wake up regularly; the thread runs until CloseDevice
            ' or CloseAll aborts it.
            If mRxEvent.WaitOne(100, False) Then   'Wartet auf das Event bis 100 Millisekunden
                rcvCount = mReader.ReadMessages(rcvMsgs)
                If (rcvCount > 0) Then
                    For i As Integer = 0 To rcvCount - 1
                        Dim e As New VCCanMessageReceivedEventArgs
                        e.canMessage = rcvMsgs(i)
                        RaiseEvent MessageReceived(Me, e)
                    Next
                End If
            End If
        Loop
    End Sub

#End Region

#Region "CanConfig"
    Private Sub InterfaceChangeThreadFunc()
        Dim Count As Integer
        While True
            ' Waits without timeout; because changeEvent is auto-reset, each signal from the
            ' device list causes one rebuild and one InterfaceChanged.
            If changeEvent.WaitOne(-1, False) Then
                Count = BuildDeviceList()
                RaiseEvent InterfaceChanged(Me, Count)
            End If
        End While
    End Sub
#End Region


#Region "ConnFunction"
    ''' <summary>
    ''' Returns the number of adapters found, or -1 after showing the exception in a message box.
    ''' _DeviceList is cleared first, so after a failure it can be empty or partly filled.
    ''' </summary>
    Public Function BuildDeviceList() As Integer
        Dim Count As Integer = 0
        Try
            Dim device As Ixxat.Vci3.IVciDevice
            Dim devMgr As Ixxat.Vci3.IVciDeviceManager
            ' Kept so that the old list is disposed only after changeEvent has been moved to the
            ' new one.
            Dim lastList As Ixxat.Vci3.IVciDeviceList = deviceList
            _DeviceList.Clear()
            devMgr = Ixxat.Vci3.VciServer.GetDeviceManager
            deviceList = devMgr.GetDeviceList()
            ' The change event moves to the new list before the last one is released.
            deviceList.AssignEvent(changeEvent)
            If lastList IsNot Nothing Then lastList.Dispose()
            devMgr.Dispose()
            Dim lEnum As IEnumerator
            lEnum = deviceList.GetEnumerator()
            lEnum.Reset()       ' enumerator starts BEFORE the 1st element --> reset() is needed
            Do While lEnum.MoveNext()
                device = CType(lEnum.Current, Ixxat.Vci3.IVciDevice)
                _DeviceList.Add(device)
                Count = Count + 1
            Loop

        Catch ex As Exception
            MsgBox(ex.StackTrace, 0, ex.Message)
            Count = -1
        End Try
        Return Count
    End Function

    ''' <summary>
    ''' Index is a position in the last rebuilt list; an out-of-range index is caught and yields
    ''' Nothing.
    ''' </summary>
    Public Function GetDevice(Index As Integer) As Ixxat.Vci3.IVciDevice
        Try
            Return _DeviceList(Index)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Has to run before OpenDevice or GetDeviceSerialNumber, because both search deviceList and
    ''' find nothing before it is set. Returns False, without starting the watcher thread, if any
    ''' step throws.
    ''' </summary>
    Public Function Init() As Boolean
        Try
            Dim devMgr As Ixxat.Vci3.IVciDeviceManager
            devMgr = Ixxat.Vci3.VciServer.GetDeviceManager
            deviceList = devMgr.GetDeviceList()
            ' A non-signalled event makes the watcher thread block until the device list signals a
            ' change.
            changeEvent = New AutoResetEvent(False)
            deviceList.AssignEvent(changeEvent)
            interfaceChangeThread = New Thread(AddressOf InterfaceChangeThreadFunc)
            interfaceChangeThread.Start()
            Init = True
        Catch ex As Exception
            Init = False
        End Try
    End Function


    ''' <summary>
    ''' Closes the open line but leaves the watcher thread and device list running, so another
    ''' OpenDevice can follow.
    ''' </summary>
    Public Sub CloseDevice()

        Try

            ' A failure to stop the line is ignored, so the thread and the objects are still
            ' released.
            If mCanCtl IsNot Nothing Then
                Try
                    mCanCtl.StopLine()
                Catch ex As Exception
                End Try
            End If

            ' The receive thread uses mReader and mRxEvent, so it is aborted and joined before
            ' CloseVciObjects disposes them.
            If rxThread IsNot Nothing Then
                rxThread.Abort()
                rxThread.Join()
                rxThread = Nothing
            End If

            CloseVciObjects(False)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs the same sequence as CloseDevice and also ends the watcher thread; with no outer Try,
    ''' an exception from Abort or Join reaches the caller.
    ''' </summary>
    Public Sub CloseAll()
        If mCanCtl IsNot Nothing Then
            Try
                mCanCtl.StopLine()
            Catch ex As Exception

            End Try
        End If

        If rxThread IsNot Nothing Then
            rxThread.Abort()
            rxThread.Join()
            rxThread = Nothing
        End If

        If interfaceChangeThread IsNot Nothing Then
            interfaceChangeThread.Abort()
            interfaceChangeThread.Join()
            interfaceChangeThread = Nothing
        End If

        CloseVciObjects(True)
    End Sub

    Public Function OpenDevice( _
        ByVal DeviceEnumNumber As Long, _
        ByVal BitRate As Ixxat.Vci3.Bal.Can.CanBitrate) As Boolean
        Try
            Dim Success As Boolean

            SelectDevice(DeviceEnumNumber)

            Success = InitSocket(0, BitRate)
            If Success Then
                rxThread = New Thread(AddressOf ReceiveThreadFunc)
                rxThread.Start()

                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Releases the reader before its event, then the writer, channel, control and device, and sets
    ''' each member to Nothing so that a later close skips it.
    ''' </summary>
    Private Sub CloseVciObjects(closeVciObject As Boolean)
        If mReader IsNot Nothing Then
            DisposeVciObject(mReader)
            mReader = Nothing
        End If
        If mRxEvent IsNot Nothing Then
            mRxEvent.Dispose()
            mRxEvent = Nothing
        End If
        If mWriter IsNot Nothing Then
            DisposeVciObject(mWriter)
            mWriter = Nothing
        End If
        If mCanChn IsNot Nothing Then
            DisposeVciObject(mCanChn)
            mCanChn = Nothing
        End If

        If mCanCtl IsNot Nothing Then
            DisposeVciObject(mCanCtl)
            mCanCtl = Nothing
        End If

        ' DisposeVciObject ignores Nothing, so no check is needed here.
        DisposeVciObject(mDevice)
        mDevice = Nothing
    End Sub

    ''' <summary>
    ''' Accepts Nothing; any other object is cast to IDisposable and disposed.
    ''' </summary>
    Private Sub DisposeVciObject(ByVal obj As Object)
        If obj IsNot Nothing Then
            Dim vcidisp As IDisposable = DirectCast(obj, IDisposable)
            If vcidisp IsNot Nothing Then
                vcidisp.Dispose()
                obj = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Searches the VCI device list, not _DeviceList, by object id and returns the hardware id as
    ''' text, or an empty string when nothing matches or an error occurs.
    ''' </summary>
    Public Function GetDeviceSerialNumber( _
        ByVal DeviceEnumNumber As Long) As String


        Dim device As Ixxat.Vci3.IVciDevice = Nothing
        Try

            Dim lEnum As IEnumerator
            lEnum = deviceList.GetEnumerator()
            lEnum.Reset()
            Do While lEnum.MoveNext()
                device = CType(lEnum.Current, Ixxat.Vci3.IVciDevice)
                If device.VciObjectId = DeviceEnumNumber Then
                    If device IsNot Nothing Then

                        Dim obj As Object
                        obj = device.UniqueHardwareId

                        ' A hardware id of type Guid goes through GetSerialNumber; any other type
                        ' uses its ToString.
                        If TypeOf (obj) Is Guid Then
                            Return GetSerialNumber(CType(obj, Guid))
                        Else
                            Return obj.ToString
                        End If

                    End If
                End If
            Loop
            Return ""
        Catch ex As Exception
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Guid.ToByteArray gives 16 bytes. When the first two are &amp;H48 and &amp;H57 (ASCII H and
    ''' W), all 16 bytes are decoded as ASCII text; otherwise the Guid's standard string form is
    ''' returned.
    ''' </summary>
    Private Function GetSerialNumber(inputGuid As Guid) As String

        Dim byteArray As Byte() = inputGuid.ToByteArray()

        If Chr(byteArray(0)) = "H" And Chr(byteArray(1)) = "W" Then
            ' Serial number starts with "HW"; convert to string and return it
            Return Encoding.ASCII.GetString(byteArray)
        End If
        Return inputGuid.ToString()

    End Function

    ''' <summary>
    ''' Leaves mDevice unchanged when no id matches and keeps the last match if several do. Errors
    ''' are swallowed, so an unknown id is reported only by InitSocket's Nothing check.
    ''' </summary>
    Private Sub SelectDevice(ByVal DeviceEnumNumber As Long)
        Dim device As Ixxat.Vci3.IVciDevice = Nothing
        Try
            Dim lEnum As IEnumerator
            lEnum = deviceList.GetEnumerator()
            lEnum.Reset()
            Do While lEnum.MoveNext()
                device = CType(lEnum.Current, Ixxat.Vci3.IVciDevice)
                If device.VciObjectId = DeviceEnumNumber Then
                    mDevice = device
                End If

            Loop
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Opens a channel and a control on line canNo of mDevice and starts the line. Returns False
    ''' when no device is selected or when any step throws; in the second case a message box is
    ''' shown first.
    ''' </summary>
    Private Function InitSocket(
        ByVal canNo As Byte, _
     ByVal BitRate As Ixxat.Vci3.Bal.Can.CanBitrate) As Boolean
        Dim balObject As Ixxat.Vci3.Bal.IBalObject = Nothing
        Try

            Dim typeChannel As Type = GetType(Ixxat.Vci3.Bal.Can.ICanChannel)        ' This type will open a communication channel controller)
            If mDevice IsNot Nothing Then       ' is a device selected?

                balObject = mDevice.OpenBusAccessLayer

                mCanChn = CType(balObject.OpenSocket(canNo, typeChannel), Ixxat.Vci3.Bal.Can.ICanChannel)

                ' initialize the channel
                mCanChn.Initialize(2048, 4, False)


                ' OpenDevice starts the receive thread only after this method returns, and that
                ' thread waits on the mRxEvent set up here.
                mReader = mCanChn.GetMessageReader()
                mRxEvent = New AutoResetEvent(False)    ' add an event which is set when valid message is received
                mReader.AssignEvent(mRxEvent)
                mWriter = mCanChn.GetMessageWriter()
                mWriter.Threshold = 1

                mCanChn.Activate()                      ' finally activate the channel controller

                ' prepare the message channel controller
                Dim typeCancontrol As Type = GetType(Ixxat.Vci3.Bal.Can.ICanControl)     ' create Can Control
                mCanCtl = CType(balObject.OpenSocket(canNo, typeCancontrol), Ixxat.Vci3.Bal.Can.ICanControl)

                Dim OpMode As Byte
                ' The three flags are added, which equals a bitwise OR when they are distinct
                ' bits. This enables both 11-bit and 29-bit identifiers as well as error frames.
                OpMode = Ixxat.Vci3.Bal.Can.CanOperatingModes.Extended + _
                Ixxat.Vci3.Bal.Can.CanOperatingModes.Standard + _
                Ixxat.Vci3.Bal.Can.CanOperatingModes.ErrFrame
                mCanCtl.InitLine(OpMode, BitRate)

                Dim byteCode As UInteger
                ' 1UI << 31 is &H80000000; together with the all-ones mask below, this sets the
                ' extended acceptance filter before any AddFilterID call.
                byteCode = 1UI << 31
                Dim byteMask As UInteger
                byteMask = UInteger.MaxValue
                mCanCtl.SetAccFilter(Ixxat.Vci3.Bal.Can.CanFilter.Extended, byteCode, byteMask)
                mCanCtl.StartLine()

                Return True
            End If


            Return False
        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & vbNewLine & ex.StackTrace)
            Return False
        Finally
            ' The channel and the control stay open without the bus access layer.
            DisposeVciObject(balObject)
        End Try


    End Function

    ''' <summary>
    ''' Needs an open device, because mCanCtl is used without a check. The line is stopped while the
    ''' id is added and restarted afterwards. The id is shifted left by one bit and passed with mask
    ''' 4095 (&amp;HFFF); for example, &amp;H330 becomes &amp;H660.
    ''' </summary>
    Public Sub AddFilterID(ByVal CanID As UInteger)

        mCanCtl.StopLine()
        CanID = CanID << 1
        mCanCtl.AddFilterIds(Ixxat.Vci3.Bal.Can.CanFilter.Extended, CanID, 4095)
        mCanCtl.StartLine()
    End Sub


#End Region

#Region "SendFunction"


    ''' <summary>
    ''' Bytes 0-3 are Serial_Number in BitConverter's byte order, which is little-endian on x86 and
    ''' x64, so &amp;H01020304 gives 04 03 02 01. Bytes 4, 5 and 7 are 0 and byte 6 is 3. Model 0
    ''' sends with id VC_INIT_MC (&amp;H320), and any other Model sends with VCA_INIT_MC
    ''' (&amp;H328).
    ''' </summary>
    Friend Sub Send_VC_INIT_MC()
        Dim Data(7) As Byte

        Data(0) = BitConverter.GetBytes(VC_CLASSLIB.Serial_Number)(0)
        Data(1) = BitConverter.GetBytes(VC_CLASSLIB.Serial_Number)(1)
        Data(2) = BitConverter.GetBytes(VC_CLASSLIB.Serial_Number)(2)
        Data(3) = BitConverter.GetBytes(VC_CLASSLIB.Serial_Number)(3)
        Data(4) = 0
        Data(5) = 0
        Data(6) = 3
        Data(7) = 0

        'VC:
        If VC_CLASSLIB.Model = 0 Then
            'Send MessageCanID.VC_INIT_MC
            SendMessage(CanID.VC_INIT_MC, Data)
        Else
            'Send MessageCanID.VCA_INIT_MC
            SendMessage(CanID.VCA_INIT_MC, Data)
        End If
    End Sub

    ''' <summary>
    ''' Sends a one-byte frame on SV_DATA_SB (&amp;H5F0); BinaryWriter writes a Byte as exactly one
    ''' byte, so Data has length 1.
    ''' </summary>
    Friend Sub Send_SV_DATA_SB(ByVal OnOff As Byte)
        Dim Data As Byte()


        Dim writer As BinaryWriter
        Dim outStream As MemoryStream = New MemoryStream()

        writer = New BinaryWriter(outStream)
        writer.Write(OnOff)

        Data = outStream.ToArray()
        'Send MessageCanID.SV_DATA_SB
        SendMessage(CanID.SV_DATA_SB, Data)
        writer.Close()
        writer.Dispose()
        outStream.Dispose()
    End Sub


    ''' <summary>
    ''' Eight-byte frame: CHANEL_NUMBER, Packet, then X, Y and Z, each low byte first. For example,
    ''' POS_X = 300 (&amp;H012C) gives the bytes &amp;H2C, &amp;H01.
    ''' </summary>
    Friend Sub Send_VC_POS_MC(ByVal Packet As Byte, ByVal POS_X As Short, _
                ByVal POS_Y As Short, ByVal POS_Z As Short)

        'Voicecontrol provides explicit movements for all axis targetlist

        Dim Data(7) As Byte

        Data(0) = CHANEL_NUMBER

        Data(1) = Packet

        Data(2) = BitConverter.GetBytes(POS_X)(0)
        Data(3) = BitConverter.GetBytes(POS_X)(1)

        Data(4) = BitConverter.GetBytes(POS_Y)(0)
        Data(5) = BitConverter.GetBytes(POS_Y)(1)

        Data(6) = BitConverter.GetBytes(POS_Z)(0)
        Data(7) = BitConverter.GetBytes(POS_Z)(1)

        'Send MessageCanID.VC_POS_MC
        SendMessage(CanID.VC_POS_MC, Data)

    End Sub

    ''' <summary>
    ''' Six-byte frame: CHANEL_NUMBER, Packet, the three signed axis values and a trailing zero.
    ''' BinaryWriter stores an SByte as its two's-complement byte, so -1 is sent as &amp;HFF.
    ''' </summary>
    Friend Sub Send_VC_DATA_MC(ByVal Packet As Byte, ByVal LeftRight As SByte, _
                                                        ByVal UpDown As SByte, _
                                                        ByVal InOut As SByte)
        Dim Data As Byte()

        Dim writer As BinaryWriter
        Dim outStream As MemoryStream = New MemoryStream()

        writer = New BinaryWriter(outStream)

        writer.Write(CHANEL_NUMBER)
        writer.Write(Packet)
        writer.Write(LeftRight)
        writer.Write(UpDown)
        writer.Write(InOut)
        writer.Write(CType(0, Byte))

        Data = outStream.ToArray()

        'Send MessageCanID.VC_DATA_MC
        SendMessage(CanID.VC_DATA_MC, Data)

        writer.Close()

    End Sub

#End Region

#Region "CanSend"
    ''' <summary>
    ''' Builds a data frame with the given id and payload. It is sent only while the line is in
    ''' neither the BusCErr nor the bus-off state and the channel is activated; otherwise, or on any
    ''' exception, the frame is dropped without notice.
    ''' </summary>
    Private Sub SendMessage(ByVal Identifier As UInteger, ByVal Data() As Byte)

        Try
            If mWriter IsNot Nothing Then
                ' The lock on mWriter serialises callers on different threads, so one frame is
                ' built and sent at a time.
                Dim msg As Ixxat.Vci3.Bal.Can.CanMessage

                ' lock writer access as long as all messages are transmitted
                SyncLock mWriter
                    ' prepare message to transmit.
                    msg.Identifier = Identifier
                    ' DataLength follows the payload: 1 for SV_DATA_SB, 6 for VC_DATA_MC and 8 for
                    ' the init and position frames.
                    msg.DataLength = CByte(Data.Length)
                    For ii As Integer = 0 To Data.Length - 1
                        msg.Data(ii) = Data(ii)
                    Next

                    msg.TimeStamp = 0UI
                    msg.FrameType = Ixxat.Vci3.Bal.Can.CanMsgFrameType.Data
                    msg.SelfReceptionRequest = False

                    ' finally send message
                    Try
                        If mWriter IsNot Nothing Then
                            If (mCanCtl.LineStatus.IsBusCErr Or mCanCtl.LineStatus.IsBusOff) Then
                            Else
                                If (mCanChn.ChannelStatus.IsActivated) Then
                                    mWriter.SendMessage(msg)
                                End If
                            End If
                        End If
                    Catch ex As Exception

                    End Try

                    msg = New Ixxat.Vci3.Bal.Can.CanMessage()

                End SyncLock

            End If

        Catch ex As Exception
        End Try

    End Sub
#End Region


End Class
