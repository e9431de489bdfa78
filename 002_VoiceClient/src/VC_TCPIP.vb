' Runs a TCP listener that serves one connected client at a time. StartListener opens the listener
' on the configured address and port and starts an accept thread. Each accepted socket is stored
' in a shared table under a running ID and read on its own thread, which parses length-prefixed
' messages and raises events. A flag passed between the accept loop and the reader holds back
' further accepts until the current reader ends. StopListener sets the shared exit flag, stops the
' listener and closes connected clients, while MessageSend writes to every socket in the table.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class VC_TCPIP
   ''' <summary>
   ''' Shared across all instances, so stopping one listener also ends the loops of any other
   ''' instance.
   ''' </summary>
   Private Shared SIGNAL_EXIT As Boolean
   ''' <summary>
   ''' Acts as a gate: the accept loop takes a connection only while this is True, and the reader
   ''' sets it back to True when it ends.
   ''' </summary>
   Private WAITING_FOR_CLIENT As Boolean = True

   Private tcpThd As Thread
   Private tcpLsn As System.Net.Sockets.TcpListener

   ''' <summary>
   ''' Maps each client ID to its ClientData; adds, removes and sends lock on this table.
   ''' </summary>
   Private dataHolder As New Hashtable
#Region "TCPIP"
   Friend Event ConnectionStateChanged(ByVal sender As Object, ByVal e As VC_CLASSLIB.VCTcpIPConnectionChangeEventArgs)
   Friend Event MessageReceived(ByVal sender As Object, ByVal Data() As Byte)
   Friend Sub StartListener()
      Try
         ' A second call while a listener exists does nothing, so each instance runs at most one
         ' accept thread.
         If tcpLsn Is Nothing = True Then
            SIGNAL_EXIT = False
            tcpLsn = New System.Net.Sockets.TcpListener(IPAddress.Parse(VC_CLASSLIB.IP_ADRESS), VC_CLASSLIB.IP_PORT)
            tcpLsn.Start()

            tcpThd = New Thread(AddressOf WaitingForClient)
            tcpThd.Start()
         End If
      Catch ex As Exception
         MsgBox(ex.StackTrace, , ex.Message)
      End Try
   End Sub
   ''' <summary>
   ''' Repeats until SIGNAL_EXIT is set; while the gate is closed it polls every 5 ms instead of
   ''' accepting.
   ''' </summary>
   Private Sub WaitingForClient()
      Dim client As VC_CLASSLIB.ClientData
      Dim ID As Integer
      Do
         Try
            If WAITING_FOR_CLIENT = True Then
               client = New VC_CLASSLIB.ClientData
               client.DataSize = 4096
               ' Blocks until a client connects. Once StopListener stops the listener this throws,
               ' the exception is swallowed, and the loop ends because SIGNAL_EXIT is already
               ' True.
               client.structSocket = tcpLsn.AcceptSocket

               'Increments the the ID of the connecting client.
               ID += 1

               client.structSocket.NoDelay = True
               ' A blocking send or receive fails after 20 seconds with a SocketException, which
               ' ends the reader.
               client.structSocket.ReceiveTimeout = 20000
               client.structSocket.SendTimeout = 20000

               client.structSocket.SendBufferSize = client.DataSize
               client.structSocket.ReceiveBufferSize = client.DataSize

               client.ConnectedID = ID

               client.structThread = New Thread(AddressOf ReadSocket)

               'Add client details.
               SyncLock dataHolder
                  dataHolder.Add(ID, client)
               End SyncLock

               ' Set before the reader starts, so the loop does not accept again meanwhile.
               WAITING_FOR_CLIENT = False
               ' The ID is passed as the thread argument so the reader can find its own entry in
               ' the table.
               client.structThread.Start(ID)
            Else
               Thread.Sleep(5)
            End If

         Catch ex As Exception
         End Try
      Loop Until SIGNAL_EXIT = True
   End Sub
   Friend Sub StopListener()
      Dim client As VC_CLASSLIB.ClientData
      Try
         If tcpLsn Is Nothing = False Then
            SIGNAL_EXIT = True
            tcpLsn.Stop()

            'Close all of the active threads.
            ' A copy, since each reader removes its own entry when its socket closes.
            For Each o As Object In New ArrayList(dataHolder.Values)
               client = CType(o, VC_CLASSLIB.ClientData)

               ' Only connected clients are closed explicitly; the rest of the table is simply
               ' cleared below.
               If client.structSocket.Connected = True Then
                  CloseTheThread(client.ConnectedID)
               End If
            Next
            dataHolder.Clear()
            tcpLsn = Nothing
         End If
      Catch ex As Exception
      End Try
   End Sub

   ''' <summary>
   ''' Reads messages made of a 4-byte length, decoded with BitConverter, followed by that many
   ''' payload bytes. It raises ConnectionStateChanged with True on entry and False on exit, then
   ''' closes the socket and removes its table entry.
   ''' </summary>
   Private Sub ReadSocket(ByVal ID As Object)
      Dim client As VC_CLASSLIB.ClientData = CType(dataHolder(CInt(ID)), VC_CLASSLIB.ClientData)
      Dim clientSocket As Socket = client.structSocket

      Dim infoData() As Byte
      Dim dataSize As Integer
      Dim received As Integer
      Dim messageSize As Integer
      Dim readPosition As Integer
      Dim conChanged As VC_CLASSLIB.VCTcpIPConnectionChangeEventArgs

      WAITING_FOR_CLIENT = False

      'Raise the connection changed event.
      conChanged = New VC_CLASSLIB.VCTcpIPConnectionChangeEventArgs
      conChanged.ConState = True
      RaiseEvent ConnectionStateChanged(Me, conChanged)

      ' VB array bounds are inclusive, so this buffer holds DataSize + 1 bytes, which is 4097
      ' here.
      infoData = New Byte(client.DataSize) {}

      Do
         Try
            If SIGNAL_EXIT Then
               Exit Do
            End If

            If clientSocket.Connected = True Then
               ' Waits until a whole header is available, so the 4-byte read does not block
               ' partway through.
               If clientSocket.Available >= 4 Then
                  'Get the header.
                  received = clientSocket.Receive(infoData, 0, 4, SocketFlags.None)
                  If received < 4 Then
                     Exit Do
                  End If

                  'Get the message size.
                  dataSize = BitConverter.ToInt32(infoData, 0)
                  messageSize = dataSize

                  readPosition = 0
                  'Get all of the packets for a msg.
                  Do While dataSize > 0
                     ' The payload is read into the same buffer from position 0, overwriting the
                     ' header. Each read is capped at the bytes still due and at the room left
                     ' before the end of the buffer.
                     received = clientSocket.Receive(infoData, readPosition, Math.Min(dataSize, infoData.Length - readPosition), SocketFlags.None)
                     If received = 0 Then Exit Do

                     dataSize -= received
                     ' A longer message wraps round the buffer; it is dropped below.
                     readPosition = (readPosition + received) Mod infoData.Length
                  Loop

                  ' Only complete payloads of exactly 6 or 7 bytes are passed on. For example, a
                  ' length of 7 reads 7 bytes, leaves dataSize at 0, and raises the event with the
                  ' whole buffer, whose first 7 bytes are the message.
                  If dataSize = 0 AndAlso (messageSize = 7 Or messageSize = 6) Then
                     RaiseEvent MessageReceived(Me, infoData)
                  End If
               ElseIf clientSocket.Poll(0, SelectMode.SelectRead) AndAlso clientSocket.Available = 0 Then
                  ' Readable with nothing to read: the engine has closed the connection.
                  Exit Do
               Else
                  Thread.Sleep(15)
               End If
            Else
               Exit Do
            End If
         Catch sockEx As System.Net.Sockets.SocketException
            Exit Do
         Catch threadAbortEx As System.Threading.ThreadAbortException
            Exit Do
         Catch ex As Exception
            ' Other errors end the loop only if the socket has dropped; otherwise reading resumes.
            If clientSocket.Connected = False Then
               Exit Do
            End If
         End Try
      Loop

      'Raise the connection changed event.
      conChanged.ConState = False
      RaiseEvent ConnectionStateChanged(Me, conChanged)

      ' Reopens the gate so the accept loop can take the next client.
      WAITING_FOR_CLIENT = True
      infoData = Nothing

      clientSocket.Close()
      SyncLock dataHolder
         dataHolder.Remove(ID)
      End SyncLock
   End Sub
   ''' <summary>
   ''' Sends the same bytes to every client in the table. A failed send is ignored, so the remaining
   ''' clients still receive the data.
   ''' </summary>
   Public Sub MessageSend(ByVal Data() As Byte)
      Dim client As VC_CLASSLIB.ClientData
      SyncLock dataHolder
         For Each obj As Object In dataHolder.Values
            client = CType(obj, VC_CLASSLIB.ClientData)

            Try
               client.structSocket.Send(Data)
            Catch ex As Exception
            End Try
         Next
      End SyncLock
   End Sub
   ''' <summary>
   ''' Closes the socket first, which makes a blocked Receive fail, then aborts the reader thread
   ''' and waits for it to finish.
   ''' </summary>
   Private Sub CloseTheThread(ByVal ID As Integer)
      Dim client As VC_CLASSLIB.ClientData
      Try
         client = CType(dataHolder(ID), VC_CLASSLIB.ClientData)

         Try
            client.structSocket.Disconnect(False)
            client.structSocket.Close()
         Catch ex As Exception
         End Try

         Try
            If client.structThread.IsAlive = True Then
               client.structThread.Abort()
               client.structThread.Join()

               client.structThread = Nothing
            End If
         Catch ex1 As Exception
            MsgBox("CloseTheThread, AbortThread: " & ex1.Message & vbNewLine & vbNewLine & ex1.StackTrace)
         End Try
      Catch ex As Exception
      End Try
   End Sub
#End Region

End Class
