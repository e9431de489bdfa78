''' <summary>
''' Holds the loader's version constants and program-wide state, along with several groups of
''' helpers. GPIO wrappers reach the KTAPI library only when KTapiAvailable is set; otherwise they
''' do nothing or report False. Other helpers marshal timer start/stop and label or text box updates
''' onto a form's UI thread through Control.Invoke, and skip the work when the form is Nothing or
''' disposed. The rest are case-insensitive string slicing utilities.
''' </summary>
Module VCLoader_CLASSLIB
    ''' <summary>
    ''' Main, sub and revision parts of the software version, here 3.0.0.
    ''' </summary>
    Friend Const SW_VC_MAIN As Byte = 3
    Friend Const SW_VC_SUB As Byte = 0
    Friend Const SW_VC_REV As Byte = 0

    Friend Serial_Number As Integer
    Friend Serial_Number_USB2CAN As String
    Friend KTapiAvailable As Boolean
    Friend MiAPIAvailable As Boolean
    Friend Model As Integer

    Friend mParentForm As VCLoaderMain

    ''' <summary>
    ''' These signatures match SetLabelText, SetTextBoxText, _StartTimer and _StopTimer, so those
    ''' methods can be wrapped and passed to Control.Invoke.
    ''' </summary>
    Delegate Sub SetLabelTextCallback(ByVal Caller As Form, ByVal lbl As Label, ByVal [text] As String)
    Delegate Sub SetTextBoxTextCallback(ByVal Caller As Form, ByVal tbox As TextBox, ByVal [text] As String)
    Delegate Sub StartStopTimerCallback(ByVal tmr As Timer)

    ''' <summary>
    ''' Port numbers passed to the KTAPI GPIO calls. The MIAPI enum below numbers the same names
    ''' differently, for example LEDMikeOpen is 16 here but 7 there, so the two are not
    ''' interchangeable.
    ''' </summary>
    Friend Enum GPIO As Byte
        LEDHeadset = 4
        LEDMikeOpen = &H10
        LEDReady = 5
        LEDSpeed3 = 3
        LEDConnected = 2
        LEDSpeed1 = 1
        LEDSpeed2 = 0
        Enable = 14
    End Enum

    Friend Enum MIAPI_GPIO_Port As Byte
        LEDSpeed1 = 1
        LEDSpeed2 = 2
        LEDSpeed3 = 3
        LEDConnected = 4
        LEDReady = 5
        LEDHeadset = 6
        LEDMikeOpen = 7
        Enable = 8
    End Enum


    Friend Sub GPIOON(ByVal PortNo As Integer)
        If KTapiAvailable Then
            Call KTAPI.SetGPIOValue(PortNo, 1)
        End If
    End Sub

    Friend Function GetGPIOState(ByVal PortNo As Integer) As Boolean
        Dim val As UInteger
        If KTapiAvailable Then
            ' Returns True only when the read succeeds and the value is exactly 1, so False does
            ' not tell "off" from a failed read or an unavailable library.
            If (KTAPI.GetGPIOValue(PortNo, val) = KTAPI._API_StatusEnum._API_se_OK) Then
                'All is well
                If (val = &H1) Then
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
            Call KTAPI.SetGPIOValue(PortNo, 0)
        End If
    End Sub

    Friend Sub SetGPIODir(ByVal PortNo As Integer)
        If KTapiAvailable Then
            Call KTAPI.SetGPIOConfig(PortNo, 1)
        End If
    End Sub

    Friend Sub RestartTimer(Caller As Form, tmr As Timer)
        StopTimer(Caller, tmr)
        StartTimer(Caller, tmr)
    End Sub

    Friend Sub StopTimer(Caller As Form, tmr As Timer)
        If Caller Is Nothing Then Exit Sub
        If Caller.IsDisposed Then Exit Sub

        Dim StartStopTimer As New StartStopTimerCallback(AddressOf _StopTimer)
        ' Invoke blocks the calling thread until the form's UI thread has run _StopTimer.
        Caller.Invoke(StartStopTimer, New Object() {tmr})

    End Sub

    Public Sub _StopTimer(ByVal tmr As Timer)
        tmr.Stop()
    End Sub

    Friend Sub StartTimer(Caller As Form, tmr As Timer)
        If Caller Is Nothing Then Exit Sub
        If Caller.IsDisposed Then Exit Sub

        Dim StartStopTimer As New StartStopTimerCallback(AddressOf _StartTimer)
        Caller.Invoke(StartStopTimer, New Object() {tmr})

    End Sub

    Public Sub _StartTimer(ByVal tmr As Timer)
        tmr.Start()
    End Sub


    Friend Sub SetLabelText(ByVal Caller As Form, ByVal lbl As Label, ByVal text As String)
        If Caller Is Nothing Then Exit Sub
        If Caller.IsDisposed Then Exit Sub
        If lbl.IsDisposed Then Exit Sub
        ' InvokeRequired required compares the thread ID of the
        ' calling thread to the thread ID of the creating thread.
        ' If these threads are different, it returns true.
        If lbl.InvokeRequired Then
            Dim d As New SetLabelTextCallback(AddressOf SetLabelText)
            Caller.Invoke(d, New Object() {Caller, lbl, text})
        Else
            lbl.Text = text
        End If
    End Sub

    Friend Sub SetTextBoxText(ByVal Caller As Form, ByVal tb As TextBox, ByVal text As String)
        If Caller Is Nothing Then Exit Sub
        If Caller.IsDisposed Then Exit Sub
        If tb.IsDisposed Then Exit Sub
        ' InvokeRequired required compares the thread ID of the
        ' calling thread to the thread ID of the creating thread.
        ' If these threads are different, it returns true.
        If tb.InvokeRequired Then
            Dim d As New SetTextBoxTextCallback(AddressOf SetTextBoxText)
            Caller.Invoke(d, New Object() {Caller, tb, text})
        Else
            tb.Text = text
        End If
    End Sub

    Friend Function GetLeft(ByVal a As String, ByVal SearchString As String) As String
        Try
            If a = vbNullString Then Return ""
            ' Example: a "abcXYdef" with SearchString "xy" gives InStr 4, so Left keeps "abc". If
            ' the search text is not found, the whole string is returned; a Nothing SearchString
            ' throws and the Catch returns "".
            If InStr(a.ToUpper, SearchString.ToUpper) Then
                Return Left(a, InStr(a.ToUpper, SearchString.ToUpper) - 1)
            Else
                Return a
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Friend Function xLeft(ByVal a As String, ByVal len As Integer) As String
        If a = vbNullString Then Return ""
        If a.Trim = "" Then Return ""
        If len <= 0 Then Return ""
        ' Whitespace-only input gives "" whatever len is, and a len past the end returns the
        ' string unchanged, so xLeft("abc", 5) is "abc".
        If len > a.Length Then Return a
        Return Left(a, len)
    End Function

    Friend Function GetRight(ByVal a As String, ByVal SearchString As String) As String
        Try
            If a = vbNullString Then Return ""
            ' Unlike GetLeft, which cuts before the first match, this cuts after the last one:
            ' "a-b-c" with "-" gives InStrRev 4 and returns "c".
            If InStr(a.ToUpper, SearchString.ToUpper) Then
                Return Mid(a, InStrRev(a.ToUpper, SearchString.ToUpper) + Len(SearchString))
            Else
                Return a
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Friend Function xRight(ByVal a As String, ByVal len As Integer) As String
        If a = vbNullString Then Return ""
        If a.Trim = "" Then Return ""
        If len <= 0 Then Return ""
        ' Uses the same guards as xLeft but keeps the last len characters, so xRight("abcd", 2) is
        ' "cd".
        If len > a.Length Then Return a
        Return Right(a, len)
    End Function


End Module
