Imports Microsoft.Win32
Imports System.Management

Public Class VCLoaderMain
    Dim LEDOnState As Boolean
    Dim MIKE_CONNECTED As Boolean

    ''' <summary>
    ''' Startup sequence: settle the serial number and model, open the GPIO library, prepare the LED
    ''' pins, then let CheckUpdate choose between self-relaunch, update and waiting for the headset.
    ''' </summary>
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim SerialNumber As Integer
        Dim SN As String
        Dim SerbyteArray(3) As Byte

        mParentForm = Me

        Dim regKey As RegistryKey
        ' CreateSubKey opens the per-user settings key and creates it on first run, so the
        ' GetValue calls below fall back to their defaults instead of failing.
        regKey = Registry.CurrentUser.CreateSubKey("Software\\SyvoVel\\VoiceControl")

        SN = regKey.GetValue("SerialNumber", "")
        Model = regKey.GetValue("Model", 0)

        ' With no stored serial the dialog must supply one. Cancel or blank text ends the program
        ' before anything is written to the registry.
        If SN = "" Then
            Dim dgSelectModel As New dgSelectModel
            If dgSelectModel.ShowDialog() = DialogResult.Cancel OrElse Trim(dgSelectModel.edSeriennummer.Text) = "" Then
                MsgBox("Exit Program")
                Application.Exit()
                Exit Sub
            Else
                SN = dgSelectModel.edSeriennummer.Text
                If dgSelectModel.rdStandard.Checked = True Then Model = 0 Else Model = 1
            End If
        End If


        ' Character code 64 or above ('@' and letters) means a one-letter prefix. That code
        ' becomes the high byte, and the number after it fills the low three bytes. Example
        ' "A123": bytes 123,0,0,65, giving 65*16777216+123 = 1090519163 on a little-endian
        ' machine.
        If Asc(xLeft(SN, 1)) >= 64 Then
            SerialNumber = Val(Mid(SN, 2))                                            '24 bit
            SerbyteArray(3) = Asc(xLeft(SN, 1))
        Else
            ' A purely numeric serial keeps all four of its own bytes. This also makes the stored
            ' integer round-trip: "1090519163" starts with '1' (code 49) and decodes back to
            ' itself on the next launch.
            SerialNumber = Val(SN)
            SerbyteArray(3) = BitConverter.GetBytes(SerialNumber)(3)
        End If
        SerbyteArray(0) = BitConverter.GetBytes(SerialNumber)(0)
        SerbyteArray(1) = BitConverter.GetBytes(SerialNumber)(1)
        SerbyteArray(2) = BitConverter.GetBytes(SerialNumber)(2)

        Serial_Number = BitConverter.ToInt32(SerbyteArray, 0)

        ' The combined integer, not the typed text, is saved, so the prefix path runs only once
        ' per entered serial.
        regKey.SetValue("SerialNumber", Serial_Number)
        regKey.SetValue("Model", Model)
        regKey.Close()

        ' A missing ktapi.dll throws instead of returning a status, so the catch maps that case to
        ' "not available" as well.
        Try
            If KTAPI.KT_API_Open(KTAPI._API_sf.sfInternal) = KTAPI._API_StatusEnum._API_se_OK Then
                KTapiAvailable = True
                SetLabelText(Me, lblAPI, "Running under KTapi")
            Else
                KTapiAvailable = False
            End If
        Catch ex As Exception
            KTapiAvailable = False
        End Try

        SetGPIODir(GPIO.LEDReady)
        SetGPIODir(GPIO.LEDSpeed1)
        SetGPIODir(GPIO.LEDSpeed2)
        SetGPIODir(GPIO.LEDSpeed3)
        SetGPIODir(GPIO.LEDMikeOpen)
        SetGPIODir(GPIO.LEDHeadset)
        SetGPIODir(GPIO.LEDConnected)
        SetGPIODir(GPIO.Enable)

        ' The update timer stays off until CheckUpdate finds update folders. SetStatus then clears
        ' the LEDs and labels before showing the serial and version.
        tmrStartUpdate.Enabled = False
        CheckUpdate()
        SetStatus()
    End Sub

    ''' <summary>
    ''' Adds a per-user Run entry so the given path starts at logon. Any failure, including
    ''' OpenSubKey returning Nothing, is swallowed.
    ''' </summary>
    Private Sub AddCurrentKey(ByVal name As String, ByVal path As String)
        Dim Reg As RegistryKey
        Reg = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True)
        Try
            Reg.SetValue(name, path)
            Reg.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Decides among three outcomes: hand over to the loader on drive E, start an update, or keep
    ''' polling for the headset. It is called again on every tick of tmrStartApplication, so a drive
    ''' inserted while waiting is still picked up.
    ''' </summary>
    Private Sub CheckUpdate()
        ' The path is lower-cased before comparing, so the match is case-insensitive. Relaunching
        ' from E only happens when this copy runs from d:\vcloader. The exit timer closes this
        ' instance afterwards, because Shell does not wait for the launched program.
        If Application.StartupPath.ToLower = "d:\vcloader" And IO.Directory.Exists("e:\vcloader") Then
            tmrStartApplication.Enabled = False
            SetLabelText(Me, lblStatus, "Starting loader from USB")
            ClearStatus()
            RunEXTLoader()
            tmrExitApplication.Enabled = True
            Exit Sub
        End If
        ' The update is not run here: blinking starts and tmrStartUpdate performs the copy on its
        ' next tick.
        If IO.Directory.Exists("e:\odp-s3") Or IO.Directory.Exists("e:\vc") Then
            tmrStartApplication.Enabled = False
            SetLabelText(Me, lblStatus, "Performing update")
            tmrBlink.Enabled = True
            tmrStartUpdate.Enabled = True
            Exit Sub
        End If
        ' The guard avoids re-setting the poll timer on every call from its own tick.
        If tmrStartApplication.Enabled = False Then
            ClearStatus()
            tmrStartApplication.Enabled = True
        End If
    End Sub

    Private Sub tmrExitApplication_Tick(sender As Object, e As EventArgs) Handles tmrExitApplication.Tick
        SetLabelText(Me, lblStatus, "Exit")
        Application.Exit()
    End Sub

    Private Sub tmrStartUpdate_Tick(sender As Object, e As EventArgs) Handles tmrStartUpdate.Tick
        ' Disabling first makes each CheckUpdate trigger exactly one DoUpdate.
        tmrStartUpdate.Enabled = False
        DoUpdate()
    End Sub


    ''' <summary>
    ''' Each target folder is deleted and recreated before copying, so files missing from the E copy
    ''' do not survive. A failure shows a message and moves on to the next folder.
    ''' tmrStartApplication is not re-enabled here, so after an update the loader stays idle,
    ''' showing "Update complete".
    ''' </summary>
    Private Sub DoUpdate()
        If IO.Directory.Exists("e:\odp-s3") Then
            Try
                If IO.Directory.Exists("d:\odp-s3") Then
                    My.Computer.FileSystem.DeleteDirectory("d:\odp-s3", FileIO.DeleteDirectoryOption.DeleteAllContents)
                End If
                IO.Directory.CreateDirectory("d:\odp-s3")
                My.Computer.FileSystem.CopyDirectory("e:\odp-s3", "d:\odp-s3", True)
            Catch ex As Exception
                MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace)
            End Try
        End If
        If IO.Directory.Exists("e:\vc") Then
            Try
                If IO.Directory.Exists("d:\vc") Then
                    My.Computer.FileSystem.DeleteDirectory("d:\vc", FileIO.DeleteDirectoryOption.DeleteAllContents)
                End If
                IO.Directory.CreateDirectory("d:\vc")
                My.Computer.FileSystem.CopyDirectory("e:\vc", "d:\vc", True)
            Catch ex As Exception
                MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace)
            End Try
        End If
        Me.Text = Application.StartupPath.ToLower & " - " & "d:\vcloader"
        ' The loader's own folder is replaced only when not running from d:\vcloader, the
        ' directory it would otherwise delete and overwrite. Delete errors are ignored and the
        ' copy overwrites existing files.
        If Not (Application.StartupPath.ToLower = "d:\vcloader") Then
            If IO.Directory.Exists("e:\vcloader") Then
                If IO.Directory.Exists("d:\vcloader") Then
                    Try
                        My.Computer.FileSystem.DeleteDirectory("d:\vcloader", FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Catch ex As Exception
                    End Try
                End If
                IO.Directory.CreateDirectory("d:\vcloader")
                Try
                    My.Computer.FileSystem.CopyDirectory("e:\vcloader", "d:\vcloader", True)
                Catch ex As Exception
                    MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace)
                End Try
            End If
        End If
        ' Stops the MikeOpen blinking, turns everything off, then lights only Ready to signal
        ' completion.
        tmrBlink.Enabled = False
        ClearStatus()
        If KTapiAvailable Then
            GPIOON(GPIO.LEDReady)
        Else
            If MiAPIAvailable Then
                GPIOON(MIAPI_GPIO_Port.LEDReady)
            End If
        End If

        SetLabelText(Me, lblStatus, "Update complete")
    End Sub

    ''' <summary>
    ''' Shell returns immediately, so both programs may start whenever both files exist.
    ''' </summary>
    Private Sub RunApplication()
        If IO.File.Exists("d:\vc\voiceclient.exe") Then
            Shell("d:\vc\voiceclient.exe", AppWinStyle.MinimizedFocus)
        End If
        If IO.File.Exists("d:\odp-s3\bin\run_s3.bat") Then
            Shell("d:\odp-s3\bin\run_s3.bat", AppWinStyle.MinimizedFocus)
        End If
    End Sub

    Private Sub RunEXTLoader()
        If IO.File.Exists("e:\vcloader\vcloader.exe") Then
            Shell("e:\vcloader\vcloader.exe", AppWinStyle.MinimizedFocus)
        End If
    End Sub

    ''' <summary>
    ''' ClearStatus resets the labels to "-" first; the serial and version are then written over
    ''' them.
    ''' </summary>
    Private Sub SetStatus()
        ClearStatus()
        SetLabelText(Me, lblSNVC, Serial_Number.ToString)
        SetLabelText(Me, lblVerVC, SW_VC_MAIN.ToString & "." & SW_VC_SUB.ToString & "." & SW_VC_REV.ToString)
    End Sub

    ''' <summary>
    ''' Turns off every LED and the Enable line through whichever GPIO interface is available; with
    ''' neither, only the labels change.
    ''' </summary>
    Private Sub ClearStatus()
        If KTapiAvailable Then
            GPIOOFF(GPIO.LEDSpeed1)
            GPIOOFF(GPIO.LEDSpeed2)
            GPIOOFF(GPIO.LEDSpeed3)
            GPIOOFF(GPIO.LEDReady)
            GPIOOFF(GPIO.LEDMikeOpen)
            GPIOOFF(GPIO.LEDConnected)
            GPIOOFF(GPIO.LEDHeadset)
            GPIOOFF(GPIO.Enable)
        Else
            If MiAPIAvailable Then
                GPIOOFF(MIAPI_GPIO_Port.LEDSpeed1)
                GPIOOFF(MIAPI_GPIO_Port.LEDSpeed2)
                GPIOOFF(MIAPI_GPIO_Port.LEDSpeed3)
                GPIOOFF(MIAPI_GPIO_Port.LEDReady)
                GPIOOFF(MIAPI_GPIO_Port.LEDMikeOpen)
                GPIOOFF(MIAPI_GPIO_Port.LEDConnected)
                GPIOOFF(MIAPI_GPIO_Port.LEDHeadset)
                GPIOOFF(MIAPI_GPIO_Port.Enable)
            End If
        End If

        SetLabelText(Me, lblSNVC, "-")
        SetLabelText(Me, lblVerVC, "-")
    End Sub

    ''' <summary>
    ''' Headset detection: any WMI sound device whose name contains "usb audio" or "usb-audio", in
    ''' any letter case, counts. Any WMI error leaves the result false.
    ''' </summary>
    Sub FindMike()
        Dim bFound = False
        Dim searcher As ManagementObjectSearcher
        Dim instance As ManagementObject
        Dim collection As ManagementObjectCollection

        Try
            searcher = New ManagementObjectSearcher("SELECT * FROM Win32_SoundDevice")
            collection = searcher.Get()

            For Each instance In collection
                If instance("Name") IsNot Nothing Then
                    If instance("Name").ToString().ToLower.Contains("usb audio") Or instance("Name").ToString().ToLower.Contains("usb-audio") Then
                        bFound = True
                        Exit For
                    End If
                End If
            Next instance

        Catch ex As Exception

        Finally
            ' Either object may still be Nothing if the query threw before assignment.
            If collection IsNot Nothing Then collection.Dispose()
            If searcher IsNot Nothing Then searcher.Dispose()
        End Try

        If bFound <> MIKE_CONNECTED Then
            MIKE_CONNECTED = bFound
        End If
    End Sub

    ''' <summary>
    ''' Also runs when Application.Exit closes the form, so every LED is turned off on shutdown.
    ''' </summary>
    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ClearStatus()
    End Sub

    ''' <summary>
    ''' LEDOnState is shared with the poll timer. Once an update starts the poll timer is disabled,
    ''' so only this tick toggles it, blinking MikeOpen.
    ''' </summary>
    Private Sub tmrBlink_Tick(sender As Object, e As EventArgs) Handles tmrBlink.Tick
        LEDOnState = Not LEDOnState
        If KTapiAvailable Then
            If LEDOnState Then
                GPIOON(GPIO.LEDMikeOpen)
            Else
                GPIOOFF(GPIO.LEDMikeOpen)
            End If
        Else
            If MiAPIAvailable Then
                If LEDOnState Then
                    GPIOON(MIAPI_GPIO_Port.LEDMikeOpen)
                Else
                    GPIOOFF(MIAPI_GPIO_Port.LEDMikeOpen)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Polls for the headset. When found, it launches the applications, lights Headset and exits.
    ''' Otherwise it blinks Headset and rechecks for an update.
    ''' </summary>
    Private Sub tmrStartApplication_Tick(sender As Object, e As EventArgs) Handles tmrStartApplication.Tick
        FindMike()


        If MIKE_CONNECTED Then
            tmrStartApplication.Enabled = False
            SetLabelText(Me, lblStatus, "Headset found")
            RunApplication()
            If KTapiAvailable Then
                GPIOON(GPIO.LEDHeadset)
            Else
                If MiAPIAvailable Then
                    GPIOON(MIAPI_GPIO_Port.LEDHeadset)
                End If
            End If
            Application.Exit()
        Else
            SetLabelText(Me, lblStatus, "Waiting for headset or Update")
            LEDOnState = Not LEDOnState
            ' If CheckUpdate disables this timer or starts the relaunch, the rest of this tick
            ' still runs, setting the Headset LED one last time.
            CheckUpdate()
            If LEDOnState Then
                If KTapiAvailable Then
                    GPIOON(GPIO.LEDHeadset)
                Else
                    If MiAPIAvailable Then
                        GPIOON(MIAPI_GPIO_Port.LEDHeadset)
                    End If
                End If
            Else
                If KTapiAvailable Then
                    GPIOOFF(GPIO.LEDHeadset)
                Else
                    If MiAPIAvailable Then
                        GPIOOFF(MIAPI_GPIO_Port.LEDHeadset)
                    End If
                End If
            End If
        End If
    End Sub
End Class
