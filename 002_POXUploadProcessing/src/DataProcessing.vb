' Runs one device upload as a hidden form. The constructor takes a device number, protocol and
' port from the command line, and the Load handler starts the upload through the AxKPortCtrl1
' control. The DataAvailable handler then parses the returned session text into processed-data and
' session-info files under a folder in roaming application data. For device 21 it also writes
' waveform and accelerometer files, runs two external executables on them and merges their outputs
' into the final file. Progress goes to other processes through small status files, and the
' outcome shows as an empty Completed.txt or a message in Error.txt. The DataAvailable handler and
' the error handler both end the process with Environment.Exit, whichever way they finish.
Imports AxKPortLib
Imports System.Text
Imports System.IO
''' <summary>
''' Form whose window is made invisible on load. Its fields hold the exchange file paths, the device
''' settings from the command line, and the lists filled while parsing. The helper methods below
''' read those lists after the parse loop.
''' </summary>
Public Class DataProcessing
    ''' <summary>
    ''' Adds one class-style bit to the window creation parameters the base form would use; all
    ''' other parameters pass through unchanged.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp = MyBase.CreateParams
            ' Or keeps the inherited style bits and adds this one; plain assignment would drop the
            ' inherited bits.
            cp.ClassStyle = cp.ClassStyle Or &H200
            Return cp
        End Get
    End Property
#Region "Private Properties"

    ''' <summary>
    ''' Tab separator used inside device-21 processed rows; CreateDreamFinalFile and CreateFinalFile
    ''' replace it with separatorCSharp before writing.
    ''' </summary>
    Private separator As String = vbTab
    ''' <summary>
    ''' Single space that joins the fields of every line written to ProcessedDataFile, for all
    ''' device types.
    ''' </summary>
    Private separatorCSharp As String = " "
    ''' <summary>
    ''' Root folder for all exchange files, under the current user's roaming application-data
    ''' folder; the constructor creates it if it is missing.
    ''' </summary>
    Private ReadOnly BasePath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\JalroRio"
    ''' <summary>
    ''' Error.txt marks failure. It is written by the Catch in DataAvailable, by HandleError and by
    ''' CreateSleepStateFile, and created when the form closes while bProcessingComplete is False.
    ''' </summary>
    Private ReadOnly strErrorFile As String = BasePath & "\Error.txt"
    ''' <summary>
    ''' Set at load and updated in StatusUpdate from the status file's last write time.
    ''' </summary>
    Private LastStatusUpdateDate As Date
    ''' <summary>
    ''' Holds the latest raw status text from the control; StatusUpdate recreates it with
    ''' FileMode.Create on each status event, so older text does not remain.
    ''' </summary>
    Private ReadOnly strStatusUpdateFile As String = BasePath & "\StatusUpdate.txt"
    ''' <summary>
    ''' Device 21 only: the total record count, copied from the waveform progress bar's Maximum.
    ''' </summary>
    Private ReadOnly strStatusNoOfRecordsFile As String = BasePath & "\StatusNoOfRecords.txt"
    ''' <summary>
    ''' Device 21 only: the number of sessions counted so far, rewritten at each session marker
    ''' after the first.
    ''' </summary>
    Private ReadOnly strStatusNoOfRecordsProcessedFile As String = BasePath & "\StatusNoOfRecordsProcessed.txt"
    ''' <summary>
    ''' Stage counter, written as 1, 2 and then 3 as processing passes each output stage.
    ''' </summary>
    Private ReadOnly strStatusFilesProcessedFile As String = BasePath & "\StatusFilesProcessed.txt"
    ''' <summary>
    ''' Empty file whose presence alone marks a successful run.
    ''' </summary>
    Private ReadOnly strCmpletedFile As String = BasePath & "\Completed.txt"
    ''' <summary>
    ''' A header line plus one line per session, each with its record count appended.
    ''' </summary>
    Private ReadOnly strSesssionInfoFile As String = BasePath & "\SessionInfo.txt"
    Private ReadOnly strProcessedDataFile As String = BasePath & "\ProcessedDataFile.txt"
    ''' <summary>
    ''' Device 21 accelerometer samples, three tab-separated axes per line, passed to the sleep
    ''' analysis executable.
    ''' </summary>
    Private ReadOnly strACC_dataFile As String = BasePath & "\ACC_data.txt"
    ''' <summary>
    ''' Output of the sleep analysis executable; its first line is a status code read by
    ''' CreateSleepStateFile.
    ''' </summary>
    Private ReadOnly strSleepRecordsFile As String = BasePath & "\SleepRecords.txt"
    ''' <summary>
    ''' Sleep analysis output with its eight leading lines removed, leaving one line per data row.
    ''' </summary>
    Private ReadOnly strSleepStateFile As String = BasePath & "\SleepState.txt"
    ''' <summary>
    ''' Device 21 waveform samples, one value and the tuning status per line, passed to the
    ''' respiration executable.
    ''' </summary>
    Private ReadOnly strppg_datFile As String = BasePath & "\ppg_dat.txt"
    ''' <summary>
    ''' Output of the respiration executable, read line by line alongside the processed rows.
    ''' </summary>
    Private ReadOnly strRespRateFile As String = BasePath & "\rate.txt"

    ''' <summary>
    ''' Protocol, device number and port are typed as Object. Comparisons such as DeviceValue = 21
    ''' are therefore late-bound, and they work whether the value came from the command line as a
    ''' string or from the integer default.
    ''' </summary>
    Private Protocol As Object
    Private DeviceValue As Object
    Private ComPort As Object
    ''' <summary>
    ''' One entry per parsed data row, in input order; CreateDreamFinalFile pairs entry i with line
    ''' i of the rate and sleep files.
    ''' </summary>
    Private lstProcessedSessionData As New List(Of String)
    ''' <summary>
    ''' Filled after parsing and written out by CreateSessionInfoFile, which then replaces it with
    ''' an empty list.
    ''' </summary>
    Private lstOfSessionInfo As New List(Of String)
    ''' <summary>
    ''' Read by FormClosed and HandleError to decide whether to write Error.txt.
    ''' </summary>
    Private bProcessingComplete As Boolean = False
    ''' <summary>
    ''' Set by CreateSleepStateFile when the sleep analysis reports code 2; CreateDreamFinalFile
    ''' then leaves the sleep column out.
    ''' </summary>
    Private bDreamDeviceSkipSleepData As Boolean = False

    ''' <summary>
    ''' The name is fixed when the form is constructed, using that day's date as yyyyMMdd, so a run
    ''' that crosses midnight keeps logging to the first day's file.
    ''' </summary>
    Private ReadOnly strlogFile As String = BasePath & "\LOG_" & DateTime.Now.ToString("yyyyMMdd") & ".txt"

#End Region
#Region "Constructor"

    ''' <summary>
    ''' Prepares the folder, clears every exchange file from an earlier run and reads the device
    ''' settings.
    ''' </summary>
    Public Sub New()

        ' The Windows Form Designer requires the following call.
        InitializeComponent()

        ' The InitializeComponent() call is required for Windows Forms designer support.
        ' Add any initialization after the InitializeComponent call.
        If Not Directory.Exists(BasePath) Then
            Directory.CreateDirectory(BasePath)
        End If

        ' Success and failure are marked only by whether Completed.txt or Error.txt exists, so
        ' both are removed, together with every intermediate file, before a new run starts.
        DeleteFile(strSleepRecordsFile)
        DeleteFile(strSleepStateFile)
        DeleteFile(strRespRateFile)
        DeleteFile(strppg_datFile)
        DeleteFile(strACC_dataFile)
        DeleteFile(strProcessedDataFile)
        DeleteFile(strSesssionInfoFile)
        DeleteFile(strErrorFile)
        DeleteFile(strCmpletedFile)
        DeleteFile(strStatusUpdateFile)
        DeleteFile(strStatusNoOfRecordsFile)
        DeleteFile(strStatusNoOfRecordsProcessedFile)
        DeleteFile(strStatusFilesProcessedFile)

        ' GetCommandLineArgs puts the executable path at index 0, so args(1) is the device number
        ' and args(2) the COM port.
        Dim args As String() = Environment.GetCommandLineArgs
        ' Device 21 is started without a port and needs only one argument; any other device needs
        ' both.
        If args.Count > 1 Then
            DeviceValue = args(1)
            ' DeviceValue is a string here and converts to the Integer parameter; a non-numeric
            ' argument throws in the constructor.
            Protocol = ProtocolIDForDevice(DeviceValue)
            If DeviceValue <> 21 Then
                ComPort = args(2)
            End If
        Else
            ' With no arguments the form defaults to device 17 on COM3, which ProtocolIDForDevice
            ' maps to protocol 7.
            DeviceValue = 17
            Protocol = ProtocolIDForDevice(DeviceValue)
            ComPort = "COM3"
        End If
    End Sub
#End Region
#Region "Event Methods"

    ''' <summary>
    ''' Hides the form, creates an empty status file and starts the upload; the results arrive later
    ''' through the control's events.
    ''' </summary>
    Private Sub DataProcessing_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The form keeps running but stays invisible, with no taskbar button and full
        ' transparency.
        Me.ShowInTaskbar = False
        Me.Opacity = 0
        ' Opening and closing the writer only makes sure StatusUpdate.txt exists before the first
        ' status event reads its write time.
        Using wr As New StreamWriter(File.Open(strStatusUpdateFile, FileMode.OpenOrCreate))


        End Using
        LastStatusUpdateDate = Now
        ' Device 21 passes an empty port string; every other device passes the port taken from the
        ' command line.
        If DeviceValue = 21 Then
            Me.AxKPortCtrl1.UploadData("", Me.DeviceValue, Me.Protocol, "1", 0)
        Else
            Me.AxKPortCtrl1.UploadData(ComPort, Me.DeviceValue, Me.Protocol, "1", 0)
        End If
        ' The wait cursor stays until DataAvailable resets it at the end of processing.
        Cursor = Cursors.WaitCursor
    End Sub

    ''' <summary>
    ''' Releases the control and, while bProcessingComplete is False, leaves an empty Error.txt; the
    ''' status files are removed in either case.
    ''' </summary>
    Private Sub DataProcessing_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        If AxKPortCtrl1 IsNot Nothing Then
            Me.AxKPortCtrl1.Close()
            Me.AxKPortCtrl1.Dispose()
        End If
        If Not bProcessingComplete Then
            Using writer As New StreamWriter(File.Open(strErrorFile, FileMode.OpenOrCreate))
            End Using
        End If

        ' Status files report per-run progress only, so they are removed on close whatever the
        ' outcome.
        DeleteFile(strStatusUpdateFile)
        DeleteFile(strStatusNoOfRecordsFile)
        DeleteFile(strStatusNoOfRecordsProcessedFile)
        DeleteFile(strStatusFilesProcessedFile)
    End Sub

    ''' <summary>
    ''' Handles the uploaded session text in one pass, and the Finally below always ends the
    ''' process. In order, it builds a column layout for the device, parses the header, session
    ''' markers and comma-separated rows, and writes session info. For device 21 it then runs two
    ''' external analyses and merges their output with the parsed rows.
    ''' </summary>
    Private Sub AxKPortCtrl1_DataAvailable(ByVal sender As Object, ByVal e As AxKPortLib._IKPortCtrlEvents_DataAvailableEvent) Handles AxKPortCtrl1.DataAvailable
        Try
            ' The table only provides named columns, so values can be read back by name; it is
            ' disposed once parsing is done.
            Dim dt As New DataTable
            If DeviceValue = 21 Then
                ' Device 21 rows have 236 fields: 6 leading values, then 10 accelerometer samples
                ' of three axes at indexes 6 to 35, then 200 waveform values at indexes 36 to 235.
                For i = 0 To 235
                    dt.Columns.Add()
                Next
                dt.Columns(0).ColumnName = "StartTag"
                dt.Columns(1).ColumnName = "Spo2"
                dt.Columns(2).ColumnName = "PR"
                dt.Columns(3).ColumnName = "FingerSensorStatus"
                dt.Columns(4).ColumnName = "Unknown"
                dt.Columns(5).ColumnName = "SensorLightTuningStatus"
                dt.Columns(6).ColumnName = "ACC_0_X"
                dt.Columns(7).ColumnName = "ACC_0_Y"
                dt.Columns(8).ColumnName = "ACC_0_Z"
                dt.Columns(9).ColumnName = "ACC_1_X"
                dt.Columns(10).ColumnName = "ACC_1_Y"
                dt.Columns(11).ColumnName = "ACC_1_Z"
                dt.Columns(12).ColumnName = "ACC_2_X"
                dt.Columns(13).ColumnName = "ACC_2_Y"
                dt.Columns(14).ColumnName = "ACC_2_Z"
                dt.Columns(15).ColumnName = "ACC_3_X"
                dt.Columns(16).ColumnName = "ACC_3_Y"
                dt.Columns(17).ColumnName = "ACC_3_Z"
                dt.Columns(18).ColumnName = "ACC_4_X"
                dt.Columns(19).ColumnName = "ACC_4_Y"
                dt.Columns(20).ColumnName = "ACC_4_Z"
                dt.Columns(21).ColumnName = "ACC_5_X"
                dt.Columns(22).ColumnName = "ACC_5_Y"
                dt.Columns(23).ColumnName = "ACC_5_Z"
                dt.Columns(24).ColumnName = "ACC_6_X"
                dt.Columns(25).ColumnName = "ACC_6_Y"
                dt.Columns(26).ColumnName = "ACC_6_Z"
                dt.Columns(27).ColumnName = "ACC_7_X"
                dt.Columns(28).ColumnName = "ACC_7_Y"
                dt.Columns(29).ColumnName = "ACC_7_Z"
                dt.Columns(30).ColumnName = "ACC_8_X"
                dt.Columns(31).ColumnName = "ACC_8_Y"
                dt.Columns(32).ColumnName = "ACC_8_Z"
                dt.Columns(33).ColumnName = "ACC_9_X"
                dt.Columns(34).ColumnName = "ACC_9_Y"
                dt.Columns(35).ColumnName = "ACC_9_Z"
                dt.Columns(36).ColumnName = "Wave_0"
                dt.Columns(37).ColumnName = "Wave_1"
                dt.Columns(38).ColumnName = "Wave_2"
                dt.Columns(39).ColumnName = "Wave_3"
                dt.Columns(40).ColumnName = "Wave_4"
                dt.Columns(41).ColumnName = "Wave_5"
                dt.Columns(42).ColumnName = "Wave_6"
                dt.Columns(43).ColumnName = "Wave_7"
                dt.Columns(44).ColumnName = "Wave_8"
                dt.Columns(45).ColumnName = "Wave_9"
                dt.Columns(46).ColumnName = "Wave_10"
                dt.Columns(47).ColumnName = "Wave_11"
                dt.Columns(48).ColumnName = "Wave_12"
                dt.Columns(49).ColumnName = "Wave_13"
                dt.Columns(50).ColumnName = "Wave_14"
                dt.Columns(51).ColumnName = "Wave_15"
                dt.Columns(52).ColumnName = "Wave_16"
                dt.Columns(53).ColumnName = "Wave_17"
                dt.Columns(54).ColumnName = "Wave_18"
                dt.Columns(55).ColumnName = "Wave_19"
                dt.Columns(56).ColumnName = "Wave_20"
                dt.Columns(57).ColumnName = "Wave_21"
                dt.Columns(58).ColumnName = "Wave_22"
                dt.Columns(59).ColumnName = "Wave_23"
                dt.Columns(60).ColumnName = "Wave_24"
                dt.Columns(61).ColumnName = "Wave_25"
                dt.Columns(62).ColumnName = "Wave_26"
                dt.Columns(63).ColumnName = "Wave_27"
                dt.Columns(64).ColumnName = "Wave_28"
                dt.Columns(65).ColumnName = "Wave_29"
                dt.Columns(66).ColumnName = "Wave_30"
                dt.Columns(67).ColumnName = "Wave_31"
                dt.Columns(68).ColumnName = "Wave_32"
                dt.Columns(69).ColumnName = "Wave_33"
                dt.Columns(70).ColumnName = "Wave_34"
                dt.Columns(71).ColumnName = "Wave_35"
                dt.Columns(72).ColumnName = "Wave_36"
                dt.Columns(73).ColumnName = "Wave_37"
                dt.Columns(74).ColumnName = "Wave_38"
                dt.Columns(75).ColumnName = "Wave_39"
                dt.Columns(76).ColumnName = "Wave_40"
                dt.Columns(77).ColumnName = "Wave_41"
                dt.Columns(78).ColumnName = "Wave_42"
                dt.Columns(79).ColumnName = "Wave_43"
                dt.Columns(80).ColumnName = "Wave_44"
                dt.Columns(81).ColumnName = "Wave_45"
                dt.Columns(82).ColumnName = "Wave_46"
                dt.Columns(83).ColumnName = "Wave_47"
                dt.Columns(84).ColumnName = "Wave_48"
                dt.Columns(85).ColumnName = "Wave_49"
                dt.Columns(86).ColumnName = "Wave_50"
                dt.Columns(87).ColumnName = "Wave_51"
                dt.Columns(88).ColumnName = "Wave_52"
                dt.Columns(89).ColumnName = "Wave_53"
                dt.Columns(90).ColumnName = "Wave_54"
                dt.Columns(91).ColumnName = "Wave_55"
                dt.Columns(92).ColumnName = "Wave_56"
                dt.Columns(93).ColumnName = "Wave_57"
                dt.Columns(94).ColumnName = "Wave_58"
                dt.Columns(95).ColumnName = "Wave_59"
                dt.Columns(96).ColumnName = "Wave_60"
                dt.Columns(97).ColumnName = "Wave_61"
                dt.Columns(98).ColumnName = "Wave_62"
                dt.Columns(99).ColumnName = "Wave_63"
                dt.Columns(100).ColumnName = "Wave_64"
                dt.Columns(101).ColumnName = "Wave_65"
                dt.Columns(102).ColumnName = "Wave_66"
                dt.Columns(103).ColumnName = "Wave_67"
                dt.Columns(104).ColumnName = "Wave_68"
                dt.Columns(105).ColumnName = "Wave_69"
                dt.Columns(106).ColumnName = "Wave_70"
                dt.Columns(107).ColumnName = "Wave_71"
                dt.Columns(108).ColumnName = "Wave_72"
                dt.Columns(109).ColumnName = "Wave_73"
                dt.Columns(110).ColumnName = "Wave_74"
                dt.Columns(111).ColumnName = "Wave_75"
                dt.Columns(112).ColumnName = "Wave_76"
                dt.Columns(113).ColumnName = "Wave_77"
                dt.Columns(114).ColumnName = "Wave_78"
                dt.Columns(115).ColumnName = "Wave_79"
                dt.Columns(116).ColumnName = "Wave_80"
                dt.Columns(117).ColumnName = "Wave_81"
                dt.Columns(118).ColumnName = "Wave_82"
                dt.Columns(119).ColumnName = "Wave_83"
                dt.Columns(120).ColumnName = "Wave_84"
                dt.Columns(121).ColumnName = "Wave_85"
                dt.Columns(122).ColumnName = "Wave_86"
                dt.Columns(123).ColumnName = "Wave_87"
                dt.Columns(124).ColumnName = "Wave_88"
                dt.Columns(125).ColumnName = "Wave_89"
                dt.Columns(126).ColumnName = "Wave_90"
                dt.Columns(127).ColumnName = "Wave_91"
                dt.Columns(128).ColumnName = "Wave_92"
                dt.Columns(129).ColumnName = "Wave_93"
                dt.Columns(130).ColumnName = "Wave_94"
                dt.Columns(131).ColumnName = "Wave_95"
                dt.Columns(132).ColumnName = "Wave_96"
                dt.Columns(133).ColumnName = "Wave_97"
                dt.Columns(134).ColumnName = "Wave_98"
                dt.Columns(135).ColumnName = "Wave_99"
                dt.Columns(136).ColumnName = "Wave_100"
                dt.Columns(137).ColumnName = "Wave_101"
                dt.Columns(138).ColumnName = "Wave_102"
                dt.Columns(139).ColumnName = "Wave_103"
                dt.Columns(140).ColumnName = "Wave_104"
                dt.Columns(141).ColumnName = "Wave_105"
                dt.Columns(142).ColumnName = "Wave_106"
                dt.Columns(143).ColumnName = "Wave_107"
                dt.Columns(144).ColumnName = "Wave_108"
                dt.Columns(145).ColumnName = "Wave_109"
                dt.Columns(146).ColumnName = "Wave_110"
                dt.Columns(147).ColumnName = "Wave_111"
                dt.Columns(148).ColumnName = "Wave_112"
                dt.Columns(149).ColumnName = "Wave_113"
                dt.Columns(150).ColumnName = "Wave_114"
                dt.Columns(151).ColumnName = "Wave_115"
                dt.Columns(152).ColumnName = "Wave_116"
                dt.Columns(153).ColumnName = "Wave_117"
                dt.Columns(154).ColumnName = "Wave_118"
                dt.Columns(155).ColumnName = "Wave_119"
                dt.Columns(156).ColumnName = "Wave_120"
                dt.Columns(157).ColumnName = "Wave_121"
                dt.Columns(158).ColumnName = "Wave_122"
                dt.Columns(159).ColumnName = "Wave_123"
                dt.Columns(160).ColumnName = "Wave_124"
                dt.Columns(161).ColumnName = "Wave_125"
                dt.Columns(162).ColumnName = "Wave_126"
                dt.Columns(163).ColumnName = "Wave_127"
                dt.Columns(164).ColumnName = "Wave_128"
                dt.Columns(165).ColumnName = "Wave_129"
                dt.Columns(166).ColumnName = "Wave_130"
                dt.Columns(167).ColumnName = "Wave_131"
                dt.Columns(168).ColumnName = "Wave_132"
                dt.Columns(169).ColumnName = "Wave_133"
                dt.Columns(170).ColumnName = "Wave_134"
                dt.Columns(171).ColumnName = "Wave_135"
                dt.Columns(172).ColumnName = "Wave_136"
                dt.Columns(173).ColumnName = "Wave_137"
                dt.Columns(174).ColumnName = "Wave_138"
                dt.Columns(175).ColumnName = "Wave_139"
                dt.Columns(176).ColumnName = "Wave_140"
                dt.Columns(177).ColumnName = "Wave_141"
                dt.Columns(178).ColumnName = "Wave_142"
                dt.Columns(179).ColumnName = "Wave_143"
                dt.Columns(180).ColumnName = "Wave_144"
                dt.Columns(181).ColumnName = "Wave_145"
                dt.Columns(182).ColumnName = "Wave_146"
                dt.Columns(183).ColumnName = "Wave_147"
                dt.Columns(184).ColumnName = "Wave_148"
                dt.Columns(185).ColumnName = "Wave_149"
                dt.Columns(186).ColumnName = "Wave_150"
                dt.Columns(187).ColumnName = "Wave_151"
                dt.Columns(188).ColumnName = "Wave_152"
                dt.Columns(189).ColumnName = "Wave_153"
                dt.Columns(190).ColumnName = "Wave_154"
                dt.Columns(191).ColumnName = "Wave_155"
                dt.Columns(192).ColumnName = "Wave_156"
                dt.Columns(193).ColumnName = "Wave_157"
                dt.Columns(194).ColumnName = "Wave_158"
                dt.Columns(195).ColumnName = "Wave_159"
                dt.Columns(196).ColumnName = "Wave_160"
                dt.Columns(197).ColumnName = "Wave_161"
                dt.Columns(198).ColumnName = "Wave_162"
                dt.Columns(199).ColumnName = "Wave_163"
                dt.Columns(200).ColumnName = "Wave_164"
                dt.Columns(201).ColumnName = "Wave_165"
                dt.Columns(202).ColumnName = "Wave_166"
                dt.Columns(203).ColumnName = "Wave_167"
                dt.Columns(204).ColumnName = "Wave_168"
                dt.Columns(205).ColumnName = "Wave_169"
                dt.Columns(206).ColumnName = "Wave_170"
                dt.Columns(207).ColumnName = "Wave_171"
                dt.Columns(208).ColumnName = "Wave_172"
                dt.Columns(209).ColumnName = "Wave_173"
                dt.Columns(210).ColumnName = "Wave_174"
                dt.Columns(211).ColumnName = "Wave_175"
                dt.Columns(212).ColumnName = "Wave_176"
                dt.Columns(213).ColumnName = "Wave_177"
                dt.Columns(214).ColumnName = "Wave_178"
                dt.Columns(215).ColumnName = "Wave_179"
                dt.Columns(216).ColumnName = "Wave_180"
                dt.Columns(217).ColumnName = "Wave_181"
                dt.Columns(218).ColumnName = "Wave_182"
                dt.Columns(219).ColumnName = "Wave_183"
                dt.Columns(220).ColumnName = "Wave_184"
                dt.Columns(221).ColumnName = "Wave_185"
                dt.Columns(222).ColumnName = "Wave_186"
                dt.Columns(223).ColumnName = "Wave_187"
                dt.Columns(224).ColumnName = "Wave_188"
                dt.Columns(225).ColumnName = "Wave_189"
                dt.Columns(226).ColumnName = "Wave_190"
                dt.Columns(227).ColumnName = "Wave_191"
                dt.Columns(228).ColumnName = "Wave_192"
                dt.Columns(229).ColumnName = "Wave_193"
                dt.Columns(230).ColumnName = "Wave_194"
                dt.Columns(231).ColumnName = "Wave_195"
                dt.Columns(232).ColumnName = "Wave_196"
                dt.Columns(233).ColumnName = "Wave_197"
                dt.Columns(234).ColumnName = "Wave_198"
                dt.Columns(235).ColumnName = "Wave_199"
            ElseIf DeviceValue = 17 Then
                ' Device 17 rows carry one extra field, ETCO2Percent, after the six fields shared
                ' with other devices.
                For i = 0 To 6
                    dt.Columns.Add()
                Next
                dt.Columns(0).ColumnName = "StartTag"
                dt.Columns(1).ColumnName = "Spo2"
                dt.Columns(2).ColumnName = "PR"
                dt.Columns(3).ColumnName = "Temperature"
                dt.Columns(4).ColumnName = "ETCO2"
                dt.Columns(5).ColumnName = "RR"
                dt.Columns(6).ColumnName = "ETCO2Percent"
            Else
                ' Every other device uses the six-field layout.
                For i = 0 To 5
                    dt.Columns.Add()
                Next
                dt.Columns(0).ColumnName = "StartTag"
                dt.Columns(1).ColumnName = "Spo2"
                dt.Columns(2).ColumnName = "PR"
                dt.Columns(3).ColumnName = "Temperature"
                dt.Columns(4).ColumnName = "ETCO2"
                dt.Columns(5).ColumnName = "RR"
            End If

            Dim dr As DataRow
            Dim bFirstRecord As Boolean = True
            ' Derives a count from the status label: the text before the first colon with the
            ' words Record and Segment removed, so a label of Record 120: ... gives 120.
            Dim segmentName As String = Me.lblStatus.Text.Split(":")(0).Replace("Record", "").Replace("Segment", "").Trim
            ' For device 21 that count becomes the progress bar maximum, converted from the
            ' string; a label that does not give a number throws, and the Catch records the error.
            If DeviceValue = 21 Then
                TempWaveFileProgressBar.Invoke(Sub()
                                                   TempWaveFileProgressBar.Maximum = segmentName
                                                   TempWaveFileProgressBar.Value = 0
                                               End Sub)
            Else
                ' Other devices have no count, so the bar runs as an animated marquee instead.
                TempWaveFileProgressBar.Invoke(Sub()
                                                   TempWaveFileProgressBar.Style = ProgressBarStyle.Marquee
                                                   TempWaveFileProgressBar.MarqueeAnimationSpeed = 30
                                               End Sub)
            End If
            If DeviceValue = 21 Then
                ' Publishes the record total through StatusNoOfRecords.txt for other processes to
                ' read.
                Using wr As New StreamWriter(File.Open(strStatusNoOfRecordsFile, FileMode.OpenOrCreate))
                    wr.WriteLine(TempWaveFileProgressBar.Maximum)
                End Using
            End If
            ' Counts the data rows in the current session; it is reset at each session marker and
            ' stored in lstSessionDuration.
            Dim intCurrentSessionRecordCounter As Integer = 0
            Dim lstSessionInfo = New List(Of String)
            Dim lstSessionDuration = New List(Of String)
            ' The session text is copied into a memory stream before the event argument and sender
            ' are dropped and the control is closed, so parsing no longer depends on the control.
            Using sm = New MemoryStream(Encoding.UTF8.GetBytes(e.xmlSessionData))
                e = Nothing
                sender = Nothing
                If AxKPortCtrl1 IsNot Nothing Then
                    ' The control is only closed here; FormClosed later closes and disposes it if
                    ' it is still present.
                    Me.AxKPortCtrl1.Close()
                End If
                Using reader As New StreamReader(sm)
                    ' The first line is a header, kept as the first session-info entry; it is
                    ' never treated as a marker or a data row.
                    Dim readText As String = reader.ReadLine()
                    lstSessionInfo.Add(readText)
                    readText = reader.ReadLine()

                    ' Both writers are opened for every device, so the waveform and accelerometer
                    ' files are created even when only device 21 writes to them.
                    Dim sw As New StreamWriter(File.Open(strppg_datFile, FileMode.OpenOrCreate))
                    Dim sw2 As New StreamWriter(File.Open(strACC_dataFile, FileMode.OpenOrCreate))

                    ' Convert.ToString turns the Nothing returned at end of stream into an empty
                    ' string, so the loop stops at end of input or at the first blank line. Lines
                    ' starting with @ mark a new session; all other lines are comma-separated data
                    ' rows.
                    While Not Convert.ToString(readText) = ""
                        'A New Session starts
                        If readText.StartsWith("@") Then
                            ' The first marker has no earlier session to close, so it records no
                            ' duration.
                            If bFirstRecord Then
                                ' Device 21 writes three header lines to the accelerometer file
                                ' before its first samples.
                                If DeviceValue = 21 Then
                                    'New Sensor Added
                                    sw2.WriteLine("#Raw data " & DateTime.Now.ToString("MM_dd_yyyy"))
                                    sw2.WriteLine("#x\ty\tz")
                                    sw2.WriteLine("#SessionDate SessionTime")
                                End If
                                ' The marker line itself, including the @, is kept as that
                                ' session's info entry.
                                lstSessionInfo.Add(readText)
                                'Read a new Line
                                readText = reader.ReadLine()
                                bFirstRecord = False
                            Else
                                ' Each later marker advances the device-21 bar and rewrites the
                                ' processed-count file, both through Invoke on the bar's thread.
                                If DeviceValue = 21 Then
                                    TempWaveFileProgressBar.Invoke(Sub()
                                                                       TempWaveFileProgressBar.Value += 1
                                                                       Using ws As New StreamWriter(File.Open(strStatusNoOfRecordsProcessedFile, FileMode.OpenOrCreate))
                                                                           ws.WriteLine(TempWaveFileProgressBar.Value)
                                                                       End Using
                                                                   End Sub)
                                End If
                                lstSessionInfo.Add(readText)
                                ' Closes the previous session: its row count lines up with the
                                ' previous marker in lstSessionInfo.
                                lstSessionDuration.Add(intCurrentSessionRecordCounter)
                                'Read a new Line
                                readText = reader.ReadLine()
                            End If
                            ' Both marker branches read the next line themselves, so the loop
                            ' advances on every path.
                            intCurrentSessionRecordCounter = 0
                        Else
                            ' Create a new row from selected text file lines
                            dr = dt.NewRow()

                            ' Fields fill the row by position. Fewer fields leave the trailing
                            ' columns empty; more fields than columns throw and end in the Catch.
                            Dim arrValues As String() = readText.Split(",")
                            For i = 0 To arrValues.Length - 1
                                dr.Item(i) = arrValues(i)
                            Next

                            If DeviceValue = 21 Then
                                ' Device-21 processed rows keep tabs at this point; they become
                                ' spaces when CreateDreamFinalFile merges them.
                                lstProcessedSessionData.Add(dr("StartTag") & vbTab & dr("Spo2") & vbTab & dr("PR"))
                                ' Counts this row toward the current session's duration.
                                intCurrentSessionRecordCounter = intCurrentSessionRecordCounter + 1
                                'wave string
                                Dim strWaveData As String = dr("Wave_0") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_1") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_2") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_3") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_4") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_5") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_6") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_7") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_8") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_9") & vbTab & dr("SensorLightTuningStatus") & vbCrLf

                                ' The waveform text continues with values 10 to 99, then 100 to
                                ' 199. Each line is one sample, a tab and the row's
                                ' SensorLightTuningStatus, giving 200 lines per data row.
                                strWaveData = strWaveData & dr("Wave_10") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_11") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_12") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_13") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_14") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_15") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_16") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_17") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_18") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_19") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_20") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_21") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_22") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_23") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_24") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_25") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_26") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_27") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_28") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_29") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_30") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_31") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_32") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_33") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_34") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_35") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_36") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_37") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_38") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_39") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_40") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_41") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_42") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_43") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_44") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_45") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_46") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_47") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_48") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_49") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_50") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_51") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_52") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_53") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_54") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_55") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_56") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_57") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_58") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_59") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_60") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_61") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_62") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_63") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_64") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_65") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_66") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_67") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_68") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_69") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_70") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_71") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_72") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_73") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_74") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_75") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_76") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_77") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_78") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_79") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_80") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_81") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_82") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_83") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_84") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_85") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_86") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_87") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_88") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_89") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_90") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_91") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_92") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_93") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_94") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_95") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_96") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_97") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_98") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_99") & vbTab & dr("SensorLightTuningStatus") & vbCrLf

                                strWaveData = strWaveData & dr("Wave_100") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_101") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_102") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_103") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_104") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_105") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_106") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_107") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_108") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_109") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_110") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_111") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_112") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_113") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_114") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_115") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_116") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_117") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_118") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_119") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_120") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_121") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_122") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_123") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_124") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_125") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_126") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_127") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_128") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_129") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_130") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_131") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_132") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_133") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_134") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_135") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_136") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_137") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_138") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_139") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_140") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_141") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_142") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_143") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_144") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_145") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_146") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_147") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_148") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_149") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_150") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_151") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_152") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_153") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_154") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_155") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_156") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_157") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_158") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_159") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_160") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_161") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_162") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_163") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_164") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_165") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_166") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_167") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_168") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_169") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_170") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_171") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_172") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_173") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_174") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_175") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_176") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_177") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_178") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_179") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_180") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_181") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_182") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_183") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_184") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_185") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_186") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_187") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_188") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_189") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_190") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_191") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_192") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_193") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_194") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_195") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_196") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_197") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_198") & vbTab & dr("SensorLightTuningStatus") & vbCrLf &
                                dr("Wave_199") & vbTab & dr("SensorLightTuningStatus")

                                ' The last waveform line has no trailing line break, so WriteLine
                                ' closes the row's block without leaving a blank line.
                                sw.WriteLine(strWaveData)
                                ' The ten accelerometer samples become ten lines of x, y and z
                                ' separated by tabs, in sample order.
                                Dim strACC As String = (dr("ACC_0_X") & vbTab & dr("ACC_0_Y") & vbTab & dr("ACC_0_Z") & vbCrLf &
                                              dr("ACC_1_X") & vbTab & dr("ACC_1_Y") & vbTab & dr("ACC_1_Z") & vbCrLf &
                                              dr("ACC_2_X") & vbTab & dr("ACC_2_Y") & vbTab & dr("ACC_2_Z") & vbCrLf &
                                               dr("ACC_3_X") & vbTab & dr("ACC_3_Y") & vbTab & dr("ACC_3_Z") & vbCrLf &
                                                dr("ACC_4_X") & vbTab & dr("ACC_4_Y") & vbTab & dr("ACC_4_Z") & vbCrLf &
                                                 dr("ACC_5_X") & vbTab & dr("ACC_5_Y") & vbTab & dr("ACC_5_Z") & vbCrLf &
                                                  dr("ACC_6_X") & vbTab & dr("ACC_6_Y") & vbTab & dr("ACC_6_Z") & vbCrLf &
                                                   dr("ACC_7_X") & vbTab & dr("ACC_7_Y") & vbTab & dr("ACC_7_Z") & vbCrLf &
                                                    dr("ACC_8_X") & vbTab & dr("ACC_8_Y") & vbTab & dr("ACC_8_Z") & vbCrLf &
                                                     dr("ACC_9_X") & vbTab & dr("ACC_9_Y") & vbTab & dr("ACC_9_Z"))
                                sw2.WriteLine(strACC)

                                readText = reader.ReadLine()
                                dt.Rows.Add(dr)

                            Else
                                ' Other devices build their final space-separated line directly:
                                ' six fields, or seven for device 17 with ETCO2Percent last.
                                If DeviceValue <> 17 Then
                                    lstProcessedSessionData.Add(dr("StartTag") & separatorCSharp & dr("Spo2") & separatorCSharp & dr("PR") & separatorCSharp & dr("Temperature") & separatorCSharp & dr("ETCO2") & separatorCSharp & dr("RR"))
                                Else
                                    lstProcessedSessionData.Add(dr("StartTag") & separatorCSharp & dr("Spo2") & separatorCSharp & dr("PR") & separatorCSharp & dr("Temperature") & separatorCSharp & dr("ETCO2") & separatorCSharp & dr("RR") & separatorCSharp & dr("ETCO2Percent"))
                                End If
                                ' Counts this row toward the current session's duration.
                                intCurrentSessionRecordCounter = intCurrentSessionRecordCounter + 1


                                readText = reader.ReadLine()
                                dt.Rows.Add(dr)
                            End If
                        End If
                    End While
                    ' Closing flushes both files before the external executables read them.
                    sw.Close()
                    sw2.Close()
                    ' Stores the last session's row count, since no later marker closes that
                    ' session; with no markers at all, this entry is never read.
                    lstSessionDuration.Add(intCurrentSessionRecordCounter)
                End Using
            End Using
            ' Pairs markers with their counts. For header H, marker @A with 3 rows and marker @B
            ' with 2 rows, the list becomes H, @A Duration#3, @B Duration#2.
            lstOfSessionInfo.Add(lstSessionInfo(0))
            For index = 1 To lstSessionInfo.Count - 1
                ' lstSessionDuration holds strings, so + here concatenates.
                lstOfSessionInfo.Add(lstSessionInfo(index) + " Duration#" + lstSessionDuration(index - 1))
            Next

            dt.Dispose()
            If DeviceValue = 21 Then
                ' Three output stages drive PythonProgressBar: session info, then respiration
                ' output, then the final file.
                PythonProgressBar.Invoke(Sub()
                                             PythonProgressBar.Maximum = 3
                                             PythonProgressBar.Value = 0
                                             ' Marks parsing as done on the waveform bar and shows
                                             ' the first check panel.
                                             TempWaveFileProgressBar.Value = TempWaveFileProgressBar.Maximum
                                             pnlCheck1.Visible = True
                                         End Sub)
            End If
            ' Creating Files for Python
            If DeviceValue = 21 Then
                ' Starts the sleep analysis executable from the SS_Process folder next to this
                ' program. It passes the accelerometer file and the output path in quotes, so
                ' paths with spaces stay whole.
                Dim prs As New Process
                Dim startInfo As New ProcessStartInfo()
                startInfo.CreateNoWindow = True
                startInfo.WindowStyle = ProcessWindowStyle.Hidden
                startInfo.FileName = Path.GetDirectoryName(Application.ExecutablePath) & "\SS_Process\Acc_SleepAnalysis.exe"
                startInfo.Arguments = Chr(34) + strACC_dataFile + Chr(34) & " " & Chr(34) + strSleepRecordsFile + Chr(34)
                prs.StartInfo = startInfo
                prs.Start()


                ' Starts the respiration executable at the same time, with the waveform file and
                ' the rate output path; neither process is awaited directly.
                Dim prs2 As New Process
                Dim startInfo2 As New ProcessStartInfo()
                startInfo2.CreateNoWindow = True
                startInfo2.WindowStyle = ProcessWindowStyle.Hidden
                startInfo2.FileName = Path.GetDirectoryName(Application.ExecutablePath) & "\RR_Process\resp.exe"
                startInfo2.Arguments = Chr(34) + strppg_datFile + Chr(34) & " " & Chr(34) + strRespRateFile + Chr(34)
                prs2.StartInfo = startInfo2
                prs2.Start()


                ' Waits by polling: first until the sleep output exists, then until it can be
                ' opened exclusively, which is taken to mean its writer has finished.
                While Not File.Exists(strSleepRecordsFile)
                End While
                While FileInUse(strSleepRecordsFile)

                End While
                ' This call may set bDreamDeviceSkipSleepData, or end the process if the analysis
                ' reported an error.
                CreateSleepStateFile() 'Create Sleep State File
            End If

            ' Session info is written for all devices before the wait on the respiration output.
            CreateSessionInfoFile() 'Create sessionInfo File
            PythonProgressBar.Invoke(Sub()
                                         PythonProgressBar.Value = 1
                                     End Sub)
            ' OpenOrCreate does not truncate, but each stage value is a single digit, so every
            ' write fully overwrites the previous one.
            Using ws As New StreamWriter(File.Open(strStatusFilesProcessedFile, FileMode.OpenOrCreate))
                ws.WriteLine("1")
            End Using
            If DeviceValue = 21 Then
                ' The same two-step wait, applied to the respiration output.
                While Not File.Exists(strRespRateFile)

                End While
                While FileInUse(strRespRateFile)

                End While
                PythonProgressBar.Invoke(Sub()
                                             PythonProgressBar.Value = 2
                                         End Sub)
                Using ws As New StreamWriter(File.Open(strStatusFilesProcessedFile, FileMode.OpenOrCreate))
                    ws.WriteLine("2")
                End Using
            End If
            ' Device 21 merges the rate and sleep columns into the final file; other devices write
            ' their already space-separated rows unchanged.
            If DeviceValue = 21 Then
                CreateDreamFinalFile()
            Else
                ' WriteAllLines replaces any existing file, unlike the OpenOrCreate writers used
                ' for the status files.
                File.WriteAllLines(strProcessedDataFile, lstProcessedSessionData)
            End If

            PythonProgressBar.Invoke(Sub()
                                         PythonProgressBar.Value = 3
                                         pnlCheck2.Visible = True
                                     End Sub)


            Using ws As New StreamWriter(File.Open(strStatusFilesProcessedFile, FileMode.OpenOrCreate))
                ws.WriteLine("3")
            End Using

            'reseting lstProcessedSessionData
            lstProcessedSessionData = New List(Of String)

            'Delete unnecessary temp files
            DeleteFile(strppg_datFile)
            ' Temporary inputs, analysis outputs and status files are removed, then an empty
            ' Completed.txt is created as the success marker. ProcessedDataFile and SessionInfo
            ' remain on disk.
            DeleteFile(strACC_dataFile)
            DeleteFile(strSleepRecordsFile)
            DeleteFile(strSleepStateFile)
            DeleteFile(strRespRateFile)
            DeleteFile(strStatusUpdateFile)
            DeleteFile(strStatusNoOfRecordsFile)
            DeleteFile(strStatusNoOfRecordsProcessedFile)
            DeleteFile(strStatusFilesProcessedFile)
            'Create completed
            Using writer As New StreamWriter(File.Open(strCmpletedFile, FileMode.OpenOrCreate))
            End Using

            ' Sets the final screen state: device 21 resets both bars, and other devices switch
            ' the marquee back to a full continuous bar.
            If DeviceValue = 21 Then
                Me.Invoke(Sub()
                              TempWaveFileProgressBar.Value = 0
                              PythonProgressBar.Value = 0
                              Me.Cursor = Cursors.Default
                              lblStatus.Text = "Processing Complete !!!!!"
                              lblStatus.BackColor = Color.Green
                          End Sub)
            Else
                Me.Invoke(Sub()
                              TempWaveFileProgressBar.Style = ProgressBarStyle.Continuous
                              TempWaveFileProgressBar.Maximum = 1
                              TempWaveFileProgressBar.Value = 1
                              PythonProgressBar.Value = 0
                              Me.Cursor = Cursors.Default
                              lblStatus.Text = "Processing Complete !!!!!"
                              lblStatus.BackColor = Color.Green
                          End Sub)
            End If
        Catch ex As Exception
            Using wr As New StreamWriter(File.Open(strErrorFile, FileMode.OpenOrCreate))
                wr.WriteLine(ex.Message)
            End Using
        Finally
            ' This runs whether the parse succeeded or threw. The Catch writes the exception's
            ' message to Error.txt and the process always exits with code 0, so success shows as
            ' Completed.txt and failure as Error.txt.
            Me.Invoke(Sub()
                          ' The exit runs through Invoke, on the form's own thread.
                          Environment.Exit(0)
                      End Sub)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors each control status message to StatusUpdate.txt and to the status label, which
    ''' DataAvailable later parses for the record count.
    ''' </summary>
    Private Sub AxKPortCtrl1_StatusUpdate(ByVal sender As Object, ByVal e As AxKPortLib._IKPortCtrlEvents_StatusUpdateEvent) Handles AxKPortCtrl1.StatusUpdate
        If LastStatusUpdateDate <> Now Then
            LastStatusUpdateDate = File.GetLastWriteTime(strStatusUpdateFile)
            ' FileMode.Create truncates the file, so it always holds only the newest message.
            Using wr As New StreamWriter(File.Open(strStatusUpdateFile, FileMode.Create))
                wr.WriteLine(e.bstrStatusXML)
            End Using
        End If
        ' Device 21 shows the raw status text, so the label keeps its Record prefix and count for
        ' DataAvailable to parse.
        If Val(DeviceValue) = 21 Then
            lblStatus.Invoke(Sub()
                                 lblStatus.Text = e.bstrStatusXML
                             End Sub)
        Else
            ' Other devices show only the part before the first colon with Segment removed, so
            ' Segment 4: ... shows 4.
            If e.bstrStatusXML.Contains("Segment") Then
                Dim arrstrSegmentDescription As String() = e.bstrStatusXML.Split(":")
                lblStatus.Invoke(Sub()
                                     lblStatus.Text = arrstrSegmentDescription(0).Replace("Segment", "").Trim
                                 End Sub)
            Else
                lblStatus.Invoke(Sub()
                                     lblStatus.Text = e.bstrStatusXML
                                 End Sub)

            End If
        End If
    End Sub

    ''' <summary>
    ''' On a control error, writes the error message to Error.txt while bProcessingComplete is
    ''' False, then ends the process.
    ''' </summary>
    Private Sub AxKPortCtrl1_HandleError(ByVal sender As Object, ByVal e As AxKPortLib._IKPortCtrlEvents_HandleErrorEvent) Handles AxKPortCtrl1.HandleError
        Dim strErrorMessage As String = e.bstrErrorMessage
        If Not bProcessingComplete Then
            Using wr As New StreamWriter(File.Open(strErrorFile, FileMode.OpenOrCreate))
                wr.WriteLine(strErrorMessage)
            End Using


        End If
        ' The exit runs whether or not the message was written, so a control error always ends the
        ' run.
        Environment.Exit(0)
    End Sub

#End Region
#Region "Helper Methods"

    ''' <summary>
    ''' Turns the sleep analysis output into SleepState.txt, one score line per data row. The first
    ''' line is a status code. Code 0 means success and code 2 means sleep data is left out; code 1
    ''' or any other value is reported as an error and ends the process.
    ''' </summary>
    Private Sub CreateSleepStateFile()
        If File.Exists(strSleepStateFile) Then
            File.Delete(strSleepStateFile)
        End If
        Dim lstSleepScoreData As New List(Of String)
        Dim strErrorMessage As String = ""
        ' Waits for the output to exist and be unlocked before reading it, as the caller also
        ' does.
        While Not File.Exists(strSleepRecordsFile)
        End While
        While FileInUse(strSleepRecordsFile)

        End While

        ' ReadAllLines loads the whole output at once, after the file is unlocked.
        lstSleepScoreData = File.ReadAllLines(strSleepRecordsFile).ToList

        ' An empty file throws here on index 0, and the Catch in DataAvailable records the error.
        If Not lstSleepScoreData(0) = "0" Then
            strErrorMessage = "Other error"
            If lstSleepScoreData(0) = "1" Then
                strErrorMessage = "Unable open input file"

            End If
            ' Code 2 returns without writing SleepState.txt, and CreateDreamFinalFile then does
            ' not read that file.
            If lstSleepScoreData(0) = "2" Then
                bDreamDeviceSkipSleepData = True
                Exit Sub
            End If

            ' Writes the chosen message, Unable open input file for code 1 and Other error
            ' otherwise, to Error.txt and then ends the process directly.
            bProcessingComplete = False
            If Not bProcessingComplete Then
                Using wr As New StreamWriter(File.Open(strErrorFile, FileMode.OpenOrCreate))
                    wr.WriteLine(strErrorMessage)
                End Using
            End If

            Environment.Exit(0)
        Else
            ' On success the first eight lines, the status code and seven more, are dropped, and
            ' the remaining lines are the per-row scores; a file shorter than eight lines throws
            ' here.
            For i = 1 To 8
                lstSleepScoreData.RemoveAt(0)
            Next
            File.WriteAllLines(strSleepStateFile, lstSleepScoreData)
        End If ' first record check
    End Sub

    ''' <summary>
    ''' Writes the header and per-session lines, then clears the list so a second call would not
    ''' repeat them.
    ''' </summary>
    Private Sub CreateSessionInfoFile()
        File.WriteAllLines(strSesssionInfoFile, lstOfSessionInfo)
        lstOfSessionInfo = New List(Of String)
    End Sub

    ''' <summary>
    ''' Builds the device-21 final lines by position: processed row i with tabs turned to spaces,
    ''' then rate line i, then sleep line i unless skipped. Row 12&lt;tab&gt;97&lt;tab&gt;65 with
    ''' rate 14 and sleep 3 gives 12 97 65 14 3. With sleep skipped it gives 12 97 65 14 plus a
    ''' trailing space. A rate or sleep file with fewer lines than there are rows throws out of
    ''' range.
    ''' </summary>
    Private Sub CreateDreamFinalFile()
        Dim lstfinalData As New List(Of String)
        Dim lstSleepScoreData As New List(Of String)
        Dim lstRespRateData As New List(Of String)
        ' The rate file is read in both branches; the sleep file only when it is not skipped.
        lstRespRateData = File.ReadAllLines(strRespRateFile).ToList
        If bDreamDeviceSkipSleepData Then
            For i As Integer = 0 To lstProcessedSessionData.Count - 1
                lstfinalData.Add(lstProcessedSessionData(i).Replace(separator, separatorCSharp) + separatorCSharp + lstRespRateData(i) + separatorCSharp)
            Next
        Else
            lstSleepScoreData = File.ReadAllLines(strSleepStateFile).ToList
            For i As Integer = 0 To lstProcessedSessionData.Count - 1
                lstfinalData.Add(lstProcessedSessionData(i).Replace(separator, separatorCSharp) + separatorCSharp + lstRespRateData(i) + separatorCSharp + lstSleepScoreData(i))
            Next
        End If

        File.WriteAllLines(strProcessedDataFile, lstfinalData)
    End Sub

    ''' <summary>
    ''' The same merge as CreateDreamFinalFile, but it always reads SleepState.txt and has no skip
    ''' case.
    ''' </summary>
    Private Sub CreateFinalFile()
        Dim lstfinalData As New List(Of String)
        Dim lstSleepScoreData As New List(Of String)
        Dim lstRespRateData As New List(Of String)
        lstSleepScoreData = File.ReadAllLines(strSleepStateFile).ToList
        lstRespRateData = File.ReadAllLines(strRespRateFile).ToList
        For i As Integer = 0 To lstProcessedSessionData.Count - 1
            lstfinalData.Add(lstProcessedSessionData(i).Replace(separator, separatorCSharp) + separatorCSharp + lstRespRateData(i) + separatorCSharp + lstSleepScoreData(i))
        Next


        File.WriteAllLines(strProcessedDataFile, lstfinalData)
    End Sub


    ''' <summary>
    ''' Appends one line: the current date and time, three spaces, the text, then three more spaces.
    ''' </summary>
    Public Sub LogTime(str As String)
        ' AppendAllText creates the file if it is missing, so CreateLogFile does not have to run
        ' first.
        File.AppendAllText(strlogFile, DateTime.Now.ToString & "   " & str & "   " & Environment.NewLine)
    End Sub

    ''' <summary>
    ''' Creates the day's log file if it is missing, without changing an existing one.
    ''' </summary>
    Public Sub CreateLogFile()
        Using writer As New StreamWriter(File.Open(strlogFile, FileMode.OpenOrCreate))
        End Using
    End Sub

    ''' <summary>
    ''' Maps a device number to the protocol string passed to UploadData; for example 17 gives 7 and
    ''' 21 gives 9, and any unlisted number falls back to protocol 1.
    ''' </summary>
    Public Function ProtocolIDForDevice(ByVal deviceId As Integer) As String
        Dim protocolId As String
        If deviceId = 1 Or deviceId = 14 Then
            protocolId = "1"
        ElseIf deviceId = 2 Or deviceId = 3 Or deviceId = 19 Then
            protocolId = "2"
        ElseIf deviceId = 11 Or deviceId = 7 Or deviceId = 13 Or deviceId = 20 Or deviceId = 8 Or deviceId = 9 Then
            protocolId = "3"
        ElseIf deviceId = 12 Then
            protocolId = "6"
        ElseIf deviceId = 16 Then
            protocolId = "5"
        ElseIf deviceId = 17 Then
            protocolId = "7"
        ElseIf deviceId = 21 Then
            protocolId = "9"
        ElseIf deviceId = 22 Then
            protocolId = "10"
        ElseIf deviceId = 23 Then
            protocolId = "11"
        Else
            ' The integer 1 converts to the string 1 on return.
            protocolId = 1
        End If
        Return protocolId
    End Function

    ''' <summary>
    ''' Returns True when the file exists but cannot be opened for exclusive read-write. A missing
    ''' file returns False, which is why the wait loops check existence first.
    ''' </summary>
    Public Function FileInUse(ByVal sFile As String) As Boolean
        FileInUse = False
        If File.Exists(sFile) Then
            Try
                ' FileShare.None fails while another handle is open, which shows a file still
                ' being written. Any other exception, such as access denied, also counts as in
                ' use.
                Using ff As New FileStream(sFile, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                    'File is not locked
                End Using
            Catch
                FileInUse = True
            End Try
        End If
    End Function

    ''' <summary>
    ''' Deletes the file only if it is present, so a missing file is skipped without an exception.
    ''' </summary>
    Public Sub DeleteFile(ByVal FilePath As String)
        If File.Exists(FilePath) Then
            File.Delete(FilePath)
        End If
    End Sub

#End Region

End Class
