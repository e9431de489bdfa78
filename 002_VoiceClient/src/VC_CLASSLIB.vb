' Holds the program-wide settings and shared state: version and connection constants, the CAN
' identifiers used by VC_CAN, bit-valued enums for directions, commands, distances and microphone
' states, and global tables and flags read by other modules. The timer and label helpers marshal
' work onto a form's UI thread, which handlers of events raised on worker threads, such as the CAN
' receive thread, need. The KTAPI module wraps GPIO calls in ktapi.dll; each wrapper is gated by
' KTapiAvailable and does nothing, or returns False, when it is not set.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Module VC_CLASSLIB

    'Connection Parameter
    Friend Const IP_ADRESS As String = "127.0.0.1"
    Friend Const IP_PORT As Integer = 5511

    'Version History:
    '
    'V3.0.0 Made for Windows 8.1 and up / Other Connection for MI-API (Renamed Functions)

    'MC Programm
    Friend Const SW_VC_MAIN As Byte = 3
    Friend Const SW_VC_SUB As Byte = 0
    Friend Const SW_VC_REV As Byte = 0

    'Ausgelesen
    Friend Const SW_MC_MAIN As Byte = 1
    Friend Const SW_MC_SUB As Byte = 2
    Friend Const SW_MC_REV As Byte = 0

    'Flag for Connecte to a VC Device
    Friend INTERFACE_CONNECTED As Boolean

    ''' <summary>
    ''' Written as the first byte of VC_POS_MC and VC_DATA_MC frames.
    ''' </summary>
    Friend CHANEL_NUMBER As Byte

    Friend CONN_STATE_MC As ConnectionState  'Variable to save the Connectionstate to MC

    Friend CONN_STATE_SE As Boolean

    ''' <summary>
    ''' Its four bytes form bytes 0-3 of the init frame.
    ''' </summary>
    Friend Serial_Number As Integer
    ''' <summary>
    ''' Selects the init id in Send_VC_INIT_MC: 0 gives VC_INIT_MC, and any other value gives
    ''' VCA_INIT_MC.
    ''' </summary>
    Friend Model As Integer '0=with PTT
    Friend Serial_Number_USB2CAN As String


    'CAN Message Values
    Friend Enum CanID As UInteger

        '>>> CAN_ID  Software --> Mikrocontroller <<<
        VC_INIT_MC = &H320UI       'Initialisierung aller Variablen auf dem Mikrocontroller

        ''' <summary>
        ''' Every id is below &amp;H800, so all fit the 11-bit standard format. Ids sent by the
        ''' software lie in &amp;H320-&amp;H328, and ids from the microcontroller lie in
        ''' &amp;H330-&amp;H332.
        ''' </summary>
        VCA_INIT_MC = &H328UI       'Init for VCA

        VC_DATA_MC = &H321UI       'Decoderdaten senden
        VC_POS_MC = &H322UI       'Positionsdaten an Mikrocontroller

        '>>> CAN_ID  Mikrocontroller --> Software <<<
        MC_ACK_VC = &H330UI       'Mikrocontroller ist initialisiert (HB)
        MC_DATA_VC = &H331UI       'Daten von Mikrocontroller
        MC_ERR_VC = &H332UI       'Error vom Mikrocontroller

        '>>> Diverse <<<
        SV_DATA_SB = &H5F0


    End Enum

    ''' <summary>
    ''' As a Structure it is copied on assignment, so changes made to a copy do not reach the stored
    ''' value.
    ''' </summary>
    Friend Structure ClientData
        Public structSocket As System.Net.Sockets.Socket
        Public structThread As System.Threading.Thread
        Public ConnectedID As Integer
        Public DataSize As Integer
    End Structure

    'Connection State Values
    Friend Enum ConnectionState As Byte
        NotConnected = 0
        Connected = 2
        Incompatibel = 255
    End Enum

    ''' <summary>
    ''' MIAPI_GPIO_Port names the same signals with other numbers, so the enum used has to match the
    ''' interface in use.
    ''' </summary>
    Friend Enum GPIO_Port As Byte      'For VC:
        LEDHeadset = 4
        LEDMikeOpen = 16
        LEDReady = 5
        LEDSpeed3 = 3
        LEDConnected = 2
        LEDSpeed1 = 1
        LEDSpeed2 = 0
        Enable = 14
    End Enum

    Friend Enum MIAPI_GPIO_Port As Byte      'For MI-API
        LEDSpeed1 = 1
        LEDSpeed2 = 2
        LEDSpeed3 = 3
        LEDConnected = 4
        LEDReady = 5
        LEDHeadset = 6
        LEDMikeOpen = 7
        Enable = 8
    End Enum

    ''' <summary>
    ''' Each value is a single bit, so directions can be combined, for example DirLeft Or DirUp = 5,
    ''' and tested with And.
    ''' </summary>
    Friend Enum VCDirection As Byte  'Values for axis with values of each direction
        DirLeft = 1
        DirRight = 2
        DirUp = 4
        DirDown = 8
        DirOut = 16
        DirIn = 32
        DirModifyUpper = 64
        DirModifyLower = 128
    End Enum

    ''' <summary>
    ''' Also single bits, with CmdNone = 0 meaning that no bit is set.
    ''' </summary>
    Friend Enum VCCommand As Byte  'Values for Command-field
        CmdNone = 0
        CmdSpeed = 1
        CmdReturn = 2
        CmdStop = 4
        CmdMove = 8
        CmdSave = 16
        CmdRestore = 32
    End Enum

    ''' <summary>
    ''' The values are bit positions, not distances: DistThree is 4 and DistTen is 16.
    ''' </summary>
    Friend Enum VCDistance As Byte  'Values for distance to target used in sub-status on display
        DistNone = 0
        DistOne = 1
        DistTwo = 2
        DistThree = 4
        DistFive = 8
        DistTen = 16
    End Enum

    ''' <summary>
    ''' Single-bit states, with MikeNone = 0 meaning that no bit is set.
    ''' </summary>
    Friend Enum MikeState As Byte  'States of MC10V05
        MikeNone = 0
        NoMike = 1
        MikeClosed = 2
        MikeOpen = 4
    End Enum

    ''' <summary>
    ''' Upper bounds are inclusive, so SPEEDSETTINGS holds 4 x 7 elements, DURATION 6 x 7 and
    ''' SAVEPOS 4 x 4.
    ''' </summary>
    Friend SPEEDSETTINGS(3, 6) As SByte  'Contains the speed settings for the speee motion
    Friend DURATION(5, 6) As Short    'Max. travel time for motion control to target
    Friend SAVEPOS(3, 3) As Short      'Saveposition (Store current position)


    ''' <summary>
    ''' Both halves run synchronously through Caller.Invoke, so the timer is stopped before it
    ''' starts again; nothing happens when Caller is Nothing or disposed.
    ''' </summary>
    Friend Sub RestartTimer(ByVal Caller As Form, ByVal tmr As Timer)
        StopTimer(Caller, tmr)
        StartTimer(Caller, tmr)
    End Sub

    Friend Sub StopTimer(ByVal Caller As Form, ByVal tmr As Timer)
        If Caller IsNot Nothing AndAlso Not Caller.IsDisposed Then
            Dim d As New StartStopTimerCallback(AddressOf _StopTimer)
            Caller.Invoke(d, New Object() {tmr})
        End If
    End Sub

    Private Sub _StopTimer(tmr As Timer)
        tmr.Stop()
    End Sub

    Friend Sub StartTimer(ByVal Caller As Form, ByVal tmr As Timer)
        If Caller IsNot Nothing AndAlso Not Caller.IsDisposed Then
            Dim d As New StartStopTimerCallback(AddressOf _StartTimer)
            Caller.Invoke(d, New Object() {tmr})
        End If
    End Sub

    Private Sub _StartTimer(tmr As Timer)
        tmr.Start()
    End Sub

    Friend Sub SetLabelText(ByVal Caller As Form, ByVal lbl As Label, ByVal text As String)
        ' Off the UI thread, it calls itself again through Caller.Invoke with the same arguments;
        ' on the UI thread InvokeRequired is False and the text is set directly.
        If Caller IsNot Nothing AndAlso (Not Caller.IsDisposed And Not lbl.IsDisposed) Then
            If lbl.InvokeRequired Then
                Dim d As New SetLabelTextCallback(AddressOf SetLabelText)
                Caller.Invoke(d, New Object() {Caller, lbl, text})
            Else
                lbl.Text = text
            End If
        End If
    End Sub

    Delegate Sub SetLabelTextCallback(ByVal Caller As Form, ByVal lbl As Label, ByVal text As String)
    Delegate Sub SetTextBoxTextCallback(ByVal Caller As Form, ByVal tbox As TextBox, ByVal text As String)
    ''' <summary>
    ''' Matches _StopTimer and _StartTimer, the targets that StopTimer and StartTimer marshal.
    ''' </summary>
    Delegate Sub StartStopTimerCallback(ByVal tmr As Timer)

    ''' <summary>
    ''' Carries one frame for each MessageReceived event raised by VC_CAN's receive thread.
    ''' </summary>
    Friend Class VCCanMessageReceivedEventArgs
        Inherits EventArgs

        Friend canMessage As Ixxat.Vci3.Bal.Can.CanMessage
    End Class

    Friend Class VCTcpIPConnectionChangeEventArgs
        Inherits EventArgs

        Friend ConState As Boolean
    End Class


    ''' <summary>
    ''' Checked by every GPIO wrapper in KTAPI before it calls into ktapi.dll.
    ''' </summary>
    Friend KTapiAvailable As Boolean  'Flag for KTAPI-availability

    Friend LogFileName As String

End Module

Module KTAPI

    Public Class Define

        ''' <summary>
        ''' Implicitly numbered 0 to 3 in this order and passed to KT_API_Open.
        ''' </summary>
        Public Enum _API_sf

            sfNewest

            sfBIOS

            sfDISK

            sfInternal

        End Enum

        ''' <summary>
        ''' Native status codes, where 1 means success and 0 an error; GetGPIOState compares the
        ''' result against _API_se_OK.
        ''' </summary>
        Public Enum _API_StatusEnum
            _API_se_OK = 1
            _API_se_Error = 0
        End Enum

        ''' <summary>
        ''' Cdecl bindings to ktapi.dll; the enum arguments and results cross as their underlying
        ''' Integer values.
        ''' </summary>
        Friend Class NativeMethods
            <DllImport("ktapi.dll", _
            EntryPoint:="KT_API_Open", _
                CharSet:=CharSet.Ansi, _
                CallingConvention:=CallingConvention.Cdecl _
                )> _
            Public Shared Function KT_API_Open( _
                ByVal sf As Define._API_sf _
            ) As Define._API_StatusEnum
            End Function

            <DllImport("ktapi.dll", _
             EntryPoint:="KT_API_Close", _
             CharSet:=CharSet.Ansi, _
            CallingConvention:=CallingConvention.Cdecl _
             )> _
            Friend Shared Function KT_API_Close() _
            As Define._API_StatusEnum
            End Function

            <DllImport("ktapi.dll", _
             EntryPoint:="SetGPIODir", _
             CharSet:=CharSet.Ansi, _
            CallingConvention:=CallingConvention.Cdecl _
             )> _
            Friend Shared Function SetGPIODir( _
            ByVal GPIO As Byte _
            ) As Define._API_StatusEnum
            End Function

            <DllImport("ktapi.dll", _
             EntryPoint:="SetClrGPIO", _
             CharSet:=CharSet.Ansi, _
            CallingConvention:=CallingConvention.Cdecl _
             )> _
            Friend Shared Function SetClrGPIO( _
           ByVal GPIO As Byte, _
           ByVal SetClr As Int32 _
           ) As Define._API_StatusEnum
            End Function

            <DllImport("ktapi.dll", _
             EntryPoint:="SetGPIOValue", _
             CharSet:=CharSet.Ansi, _
            CallingConvention:=CallingConvention.Cdecl _
             )> _
             Friend Shared Function SetGPIOValue( _
                 ByVal Index As Integer, _
                 ByVal Value As UInteger _
             ) As Define._API_StatusEnum
            End Function

            <DllImport("ktapi.dll", _
             EntryPoint:="SetGPIOConfig", _
             CharSet:=CharSet.Ansi, _
            CallingConvention:=CallingConvention.Cdecl _
             )> _
             Friend Shared Function SetGPIOConfig( _
                 ByVal Index As Integer, _
                 ByVal Value As UInteger _
             ) As Define._API_StatusEnum
            End Function

            ''' <summary>
            ''' Value is ByRef, so the native side receives a pointer and writes the read state into
            ''' it.
            ''' </summary>
            <DllImport("ktapi.dll", _
             EntryPoint:="GetGPIOValue", _
             CharSet:=CharSet.Ansi, _
            CallingConvention:=CallingConvention.Cdecl _
             )> _
              Public Shared Function GetGPIOValue( _
                  ByVal Index As Integer, _
                  ByRef Value As UInteger _
              ) As Define._API_StatusEnum
            End Function

        End Class

    End Class

    ''' <summary>
    ''' Writes the value 1 to the port through SetGPIOValue when KTapiAvailable is set.
    ''' </summary>
    Friend Sub GPIOON(ByVal PortNo As Integer)
        If KTapiAvailable Then
            KTAPI.Define.NativeMethods.SetGPIOValue(PortNo, 1)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the read succeeds and the value is exactly 1; a failed read, any
    ''' other value, or KTapiAvailable being False gives False.
    ''' </summary>
    Friend Function GetGPIOState(ByVal PortNo As Integer) As Boolean
        If KTapiAvailable Then
            Dim iValue As UInteger
            If KTAPI.Define.NativeMethods.GetGPIOValue(PortNo, iValue) = KTAPI.Define._API_StatusEnum._API_se_OK Then
                If iValue = 1 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Friend Sub GPIOOFF(ByVal PortNo As Integer)
        If KTapiAvailable Then
            KTAPI.Define.NativeMethods.SetGPIOValue(PortNo, 0)
        End If
    End Sub

    ''' <summary>
    ''' Configures the port through SetGPIOConfig with the value 1, not through the native
    ''' SetGPIODir entry declared above.
    ''' </summary>
    Friend Sub SetGPIODir(ByVal PortNo As Integer)
        If KTapiAvailable Then
            KTAPI.Define.NativeMethods.SetGPIOConfig(PortNo, 1)
        End If
    End Sub

End Module
