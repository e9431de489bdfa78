Imports VCLoader

''' <summary>001_VCLoader's jobs, through VCLoaderMain as the program starts it.</summary>
Public Class LoaderTests

    ''' <summary>Reads a pin back through the loader's own GetGPIOState.</summary>
    Private Shared Function Pin(number As Integer) As Boolean
        Return VCLoader_CLASSLIB.GetGPIOState(number)
    End Function

    Private Shared Function StartLoader(Optional soundCards As String = "") As VCLoaderMain
        NewWorkDir(soundCards)
        Return StartForm(Function() New VCLoaderMain)
    End Function

    ''' <summary>
    ''' With no stored serial, the loader opens dgSelectModel. An empty serial in that dialog makes
    ''' the loader report "Exit Program" and end its UI thread, and nothing is written to the
    ''' settings.
    ''' </summary>
    <Fact>
    Sub FirstStartAsksSerialAndModelStoresThemPackedAndShowsThem_EmptySerialQuits()
        StoreSerial(Nothing)
        AnswerDialog(Of dgSelectModel)(Sub(d) d.edSeriennummer.Text = "")
        Dim messages As New List(Of String)
        AnswerMessageBoxes(messages)
        StartLoader()
        Assert.True(WaitFor(Function() Not UiThread.IsAlive), "the loader quits")
        Assert.Equal({"Exit Program"}, messages)
        Assert.Null(Settings().GetValue("SerialNumber"))

        AnswerDialog(Of dgSelectModel)(Sub(d)
                                           d.edSeriennummer.Text = "A12345"
                                           d.rdARTipsolo.Checked = True
                                       End Sub)
        Dim loader = StartLoader()
        ' The serial "A12345" is stored as one integer: &H41, the character code of "A", in the
        ' top byte and 12345 = &H3039 in the low bits, giving &H41003039. Model 1 comes from the
        ' ARTipsolo choice.
        Assert.Equal(&H41003039, CInt(Settings().GetValue("SerialNumber")))
        Assert.Equal(1, CInt(Settings().GetValue("Model")))
        ' The loader shows the stored integer as its decimal text, not the typed "A12345". The
        ' voice client shows the typed text instead.
        Assert.Equal(CStr(&H41003039), loader.lblSNVC.Text)
        Assert.Equal("3.0.0", loader.lblVerVC.Text)
        CloseForm(loader)

        ' On the second start the serial is already stored, so no dialog may open and the same
        ' value is shown.
        loader = StartLoader()
        Assert.Empty(Application.OpenForms.OfType(Of dgSelectModel))
        Assert.Equal(CStr(&H41003039), loader.lblSNVC.Text)
        CloseForm(loader)
    End Sub

    <Fact>
    Sub GpioBoardOpensAndLedsAreCleared()
        StoreSerial("1000")
        ' These pins are raised before the loader starts, so the asserts below can only pass if
        ' startup lowers them.
        VCLoader.KTAPI.SetGPIOValue(5, 1)
        VCLoader.KTAPI.SetGPIOValue(14, 1)
        Dim loader = StartLoader()
        Assert.Equal("Running under KTapi", loader.lblAPI.Text)
        Assert.False(Pin(5))
        Assert.False(Pin(14))
        CloseForm(loader)
    End Sub

    <Fact>
    Sub UpdateFromStickReplacesCopiesBlinksAndEndsWithLed5_FailedCopyIsShown()
        StoreSerial("1000")
        NewWorkDir()
        ' The update source is the e: folders and the target is the matching d: folders. The old
        ' file placed in d:\vc checks that the target folder is replaced rather than merged.
        For Each folder In {"e:\odp-s3", "e:\vc", "e:\vcloader", "d:\vc"}
            Directory.CreateDirectory(folder)
        Next
        File.WriteAllText("e:\odp-s3/s3.txt", "new")
        File.WriteAllText("e:\vc/voiceclient.exe", "new")
        File.WriteAllText("e:\vcloader/vcloader.exe", "new")
        File.WriteAllText("d:\vc/old.txt", "old")
        ' StartForm is called directly so that the folders prepared above stay in the working
        ' directory set up by NewWorkDir.
        Dim loader = StartForm(Function() New VCLoaderMain)
        ' The status is already set when StartForm returns. LED 16 blinks while copying runs, and
        ' LED 5 is left on at the end.
        Assert.Equal("Performing update", loader.lblStatus.Text)
        Assert.True(WaitFor(Function() Pin(16)), "LED 16 blinks")
        Assert.True(WaitFor(Function() loader.lblStatus.Text = "Update complete"))
        Assert.Equal("new", File.ReadAllText("d:\odp-s3/s3.txt"))
        Assert.Equal("new", File.ReadAllText("d:\vc/voiceclient.exe"))
        Assert.Equal("new", File.ReadAllText("d:\vcloader/vcloader.exe"))
        Assert.False(File.Exists("d:\vc/old.txt"))
        Assert.True(Pin(5))
        CloseForm(loader)

        File.WriteAllText("e:\vcloader/vcloader.exe", "newer")
        Dim messages As New List(Of String)
        AnswerMessageBoxes(messages)
        ' The source voiceclient.exe is held with FileShare.None, so its copy fails. Exactly one
        ' message box reports it, yet the loader copy still happens and the status still ends as
        ' "Update complete".
        Using File.Open("e:\vc/voiceclient.exe", FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            loader = StartForm(Function() New VCLoaderMain)
            Assert.True(WaitFor(Function() loader.lblStatus.Text = "Update complete"))
        End Using
        Assert.Single(messages)
        Assert.Equal("newer", File.ReadAllText("d:\vcloader/vcloader.exe"))
        CloseForm(loader)
    End Sub

    <Fact>
    Sub WaitsForHeadsetThenStartsClientAndSpeechEngineAndExits()
        StoreSerial("1000")
        Dim loader = StartLoader()
        Assert.True(WaitFor(Function() loader.lblStatus.Text = "Waiting for headset or Update"))
        ' The pin is first seen high and then low, which shows it blinks rather than staying set.
        ' And evaluates both waits in that order.
        Assert.True(WaitFor(Function() Pin(4)) And WaitFor(Function() Not Pin(4)), "LED 4 blinks")
        Assert.False(loader.IsDisposed)
        CloseForm(loader)

        ' With a headset listed among the sound cards, the loader runs run_s3.bat and closes
        ' itself. The batch file writes a marker file into the working directory.
        NewWorkDir(UsbHeadset)
        File.WriteAllText("d:\odp-s3\bin\run_s3.bat", "echo started > speech-engine-started" & vbLf)
        loader = StartForm(Function() New VCLoaderMain)
        Assert.True(WaitFor(Function() loader.IsDisposed), "the loader exits")
        Assert.True(WaitFor(Function() File.Exists("speech-engine-started")), "the speech engine starts")
    End Sub

    <Fact>
    Sub ClosingClearsTheLeds()
        StoreSerial("1000")
        Dim loader = StartLoader()
        ' The pin is raised after startup, so only the close path can clear it.
        VCLoader.KTAPI.SetGPIOValue(4, 1)
        CloseForm(loader)
        Assert.False(Pin(4))
    End Sub
End Class
