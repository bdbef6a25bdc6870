''' <summary>
''' Runs the built POXUploadProcessing.exe as a user does, with its own ApplicationData folder and a
''' session file that the KPort stand-in plays back, and reads the files it leaves.
''' </summary>
Public Class UploadTests
    ''' <summary>
    ''' Names of files the run writes while it is working; AssertCompleted requires every one of
    ''' them to be gone once the run is finished.
    ''' </summary>
    Private Shared ReadOnly StatusFiles As String() = {"StatusUpdate.txt", "StatusNoOfRecords.txt", "StatusNoOfRecordsProcessed.txt", "StatusFilesProcessed.txt"}

    ''' <summary>Returns the JalroRio folder the run wrote to.</summary>
    Private Shared Function Upload(sessions As String, arguments As String) As String
        ' Each run gets a fresh random folder, so runs never see each other's settings or output.
        ' XDG_CONFIG_HOME points at this folder, and under Mono ApplicationData resolves there,
        ' which is why the returned path sits inside it.
        Dim home As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(home)
        Dim sessionFile As String = Path.Combine(home, "sessions.txt")
        ' When sessions is Nothing, no file is written, but KPORT_SESSION_FILE still names the
        ' missing path. The device-error test depends on this.
        If sessions IsNot Nothing Then File.WriteAllText(sessionFile, sessions)
        Dim root As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        ' Climbs upward from the test output folder until a parent holds
        ' bin\POXUploadProcessing.exe. If no parent does, root ends as Nothing and the loop
        ' throws.
        Do Until File.Exists(Path.Combine(root.FullName, "bin", "POXUploadProcessing.exe"))
            root = root.Parent
        Loop
        ' The exe path is quoted so that spaces survive. The arguments are appended unchanged, so
        ' an empty string starts the program with no arguments.
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(root.FullName, "bin", "POXUploadProcessing.exe") & """ " & arguments)
        start.UseShellExecute = False
        start.RedirectStandardError = True
        start.EnvironmentVariables("XDG_CONFIG_HOME") = home
        ' MONO_IOMAP=all makes Mono ignore case and accept backslashes in file paths.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables("KPORT_SESSION_FILE") = sessionFile
        Using program As Process = Process.Start(start)
            ' Stderr is read asynchronously before the wait, so a full pipe cannot stall the
            ' child. The collected text becomes the failure message when the exit code is nonzero.
            Dim errors As Task(Of String) = program.StandardError.ReadToEndAsync()
            ' 120000 ms is two minutes.
            Assert.True(program.WaitForExit(120000), "the upload did not end")
            Assert.True(program.ExitCode = 0, errors.Result)
        End Using
        Return Path.Combine(home, "JalroRio")
    End Function

    Private Shared Sub AssertCompleted(folder As String)
        Assert.True(File.Exists(Path.Combine(folder, "Completed.txt")))
        Assert.False(File.Exists(Path.Combine(folder, "Error.txt")))
        Assert.All(StatusFiles, Sub(name) Assert.False(File.Exists(Path.Combine(folder, name)), name))
    End Sub

    ''' <summary>
    ''' Both the explicit "17 COM3" arguments and an empty argument string must produce the
    ''' seven-field device-17 output.
    ''' </summary>
    <Theory>
    <InlineData("17 COM3")>
    <InlineData("")>
    Public Sub Device17WritesSevenFieldsPerRecordAndTheSessionDurations(arguments As String)
        ' Commas become spaces in ProcessedDataFile.txt. Duration#N counts the records in each
        ' session: @S1 has 2 and @S2 has 1.
        Dim folder As String = Upload("Header" & vbLf & "@S1" & vbLf & "1,97,62,36.5,0,14,3" & vbLf & "2,96,60,36.4,1,13,4" & vbLf &
                                      "@S2" & vbLf & "1,95,58,36.6,0,12,5" & vbLf, arguments)
        AssertCompleted(folder)
        Assert.Equal({"1 97 62 36.5 0 14 3", "2 96 60 36.4 1 13 4", "1 95 58 36.6 0 12 5"}, File.ReadAllLines(Path.Combine(folder, "ProcessedDataFile.txt")))
        Assert.Equal({"Header", "@S1 Duration#2", "@S2 Duration#1"}, File.ReadAllLines(Path.Combine(folder, "SessionInfo.txt")))
    End Sub

    <Fact>
    Public Sub OtherDevicesWriteSixFieldsPerRecord()
        Dim folder As String = Upload("Header" & vbLf & "@S1" & vbLf & "1,97,62,36.5,0,14" & vbLf & "@S2" & vbLf & "1,95,58,36.6,0,12" & vbLf & "2,94,57,36.6,0,11" & vbLf, "1 COM4")
        AssertCompleted(folder)
        Assert.Equal({"1 97 62 36.5 0 14", "1 95 58 36.6 0 12", "2 94 57 36.6 0 11"}, File.ReadAllLines(Path.Combine(folder, "ProcessedDataFile.txt")))
        Assert.Equal({"Header", "@S1 Duration#1", "@S2 Duration#2"}, File.ReadAllLines(Path.Combine(folder, "SessionInfo.txt")))
    End Sub

    <Fact>
    Public Sub TheFirstBlankLineEndsTheSessionData()
        ' The blank line after the first record stops reading. Both the later record and @S2 are
        ' missing from both output files.
        Dim folder As String = Upload("Header" & vbLf & "@S1" & vbLf & "1,97,62,36.5,0,14" & vbLf & vbLf & "2,94,57,36.6,0,11" & vbLf & "@S2" & vbLf, "1 COM4")
        AssertCompleted(folder)
        Assert.Equal({"1 97 62 36.5 0 14"}, File.ReadAllLines(Path.Combine(folder, "ProcessedDataFile.txt")))
        Assert.Equal({"Header", "@S1 Duration#1"}, File.ReadAllLines(Path.Combine(folder, "SessionInfo.txt")))
    End Sub

    <Fact>
    Public Sub ADeviceErrorLeavesItsMessageInErrorTxtAndNoCompletedTxt()
        Dim folder As String = Upload(Nothing, "17 COM3")
        ' The device's message is wrapped in <error><msg> in Error.txt.
        Assert.Contains("<error><msg>", File.ReadAllText(Path.Combine(folder, "Error.txt")))
        Assert.False(File.Exists(Path.Combine(folder, "Completed.txt")))
    End Sub

    ''' <summary>
    ''' A device-21 record: 6 status fields, 10 accelerometer samples of x, y and z, and 200 wave
    ''' samples. The wave rises through its mean <paramref name="rises"/> times; the accelerometer
    ''' moves by <paramref name="movement"/> between samples.
    ''' </summary>
    Private Shared Function DreamRecord(tag As Integer, rises As Integer, movement As Integer) As String
        ' A tag, five status values, 30 accelerometer values and 200 wave samples give 236 fields.
        Dim fields As New List(Of String) From {tag.ToString(), "97", "61", "1", "0", "7"}
        For i As Integer = 0 To 9
            ' x alternates between 1000 and 1000+movement, while y and z stay 0. A movement of 0
            ' makes every sample identical.
            fields.AddRange({(1000 + (i Mod 2) * movement).ToString(), "0", "0"})
        Next
        For i As Integer = 0 To 199
            ' The wave starts at its minimum of 400, swings 100 around 500 and completes exactly
            ' rises cycles over 200 samples. For example, rises=3 gives a period of about 66.7
            ' samples.
            fields.Add(CInt(500 - 100 * Math.Cos(2 * Math.PI * rises * i / 200)).ToString())
        Next
        Return String.Join(",", fields)
    End Function

    <Fact>
    Public Sub Device21MergesTheRateAndSleepStateOfEachRecord()
        Dim folder As String = Upload(String.Join(vbLf, {"Header", "@S1", DreamRecord(1, 3, 0), DreamRecord(2, 5, 100), "@S2", DreamRecord(1, 4, 0)}) & vbLf, "21")
        AssertCompleted(folder)
        ' Each line holds the tag, the first two status values, the rise count and the sleep
        ' state. The still records give 2; the record with movement 100 gives 0.
        Assert.Equal({"1 97 61 3 2", "2 97 61 5 0", "1 97 61 4 2"}, File.ReadAllLines(Path.Combine(folder, "ProcessedDataFile.txt")))
        Assert.Equal({"Header", "@S1 Duration#2", "@S2 Duration#1"}, File.ReadAllLines(Path.Combine(folder, "SessionInfo.txt")))
        ' The intermediate device-21 files must be removed when the run ends.
        Assert.All({"ACC_data.txt", "ppg_dat.txt", "SleepRecords.txt", "SleepState.txt", "rate.txt"}, Sub(name) Assert.False(File.Exists(Path.Combine(folder, name)), name))

        ' Sessions with no record give the sleep program's status 2, "no sleep data", which is
        ' not an error.
        folder = Upload("Header" & vbLf & "@S1" & vbLf & "@S2" & vbLf, "21")
        AssertCompleted(folder)
        ' ProcessedDataFile.txt is still created, just with no lines.
        Assert.Empty(File.ReadAllLines(Path.Combine(folder, "ProcessedDataFile.txt")))
    End Sub
End Class
