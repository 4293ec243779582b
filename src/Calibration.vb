Option Compare Text
Imports System.Management 'required for GetHardwareID
Imports System.IO
Imports System.IO.Ports
Friend Class Calibration

    ''' <summary>
    ''' Members take the implicit values 0 to 9 in declaration order; the DI808 index constants
    ''' below equal several of them (SoftwareKey 4, SerialNumber 6, CalDate 7, Description 9), so
    ''' reordering the members breaks that match.
    ''' </summary>
    Public Enum InfoParameter
        Manufacturer
        ModelNumber
        FirmwareRev
        TrialCount
        SoftwareKey
        ReservedParameter
        SerialNumber
        CalDate
        HardwareRev
        Description
    End Enum

    Public Enum ReturnValues
        ''' <summary>
        ''' Same value as ErrorCodes.FIRMWARE_NOT_SUPPORTED, the code DisplayErrorMessage checks
        ''' for.
        ''' </summary>
        FirmwareVersionNotSupported = -2
    End Enum

    ''' <summary>
    ''' The fields are Friend so code in this assembly fills them, while handlers see only read-only
    ''' properties. Both start at 0.
    ''' </summary>
    Public Class NewDataEventArgs
        Inherits EventArgs
        Friend _scans As Int32 = 0
        Friend _channelsEnabled As Int32 = 0

        Public ReadOnly Property Scans() As Int32
            Get
                Return _scans
            End Get
        End Property

        Public ReadOnly Property ChannelsEnabled() As Int32
            Get
                Return _channelsEnabled
            End Get
        End Property
    End Class

    Enum ErrorCodes
        SUCCESS = 0
        UNSPECIFIED_ERROR = -1
        FIRMWARE_NOT_SUPPORTED = -2
        INVALID_PARAMETER = -3
    End Enum

    Private Const REPORT_FILENAME As String = "Di710 Calibration.rpt"              'constant that defines the name of the RPT file to use for generating returns
    '08/18/09 create new RPT file for DI-710 that will place results location of switch as well as make updates to DF-718 and DI-245
    Private Const DI718_REPORT_FILENAME As String = "Di718 Calibration.rpt"        'constant that defines the name of the DI-718 RPT file to use for generating returns
    Private Const SLX718_REPORT_FILENAME As String = "DF718 Calibration.rpt"
    Private Const DI245_REPORT_FILENAME As String = "Di245 Calibration.rpt"        'constant that defines the name of theDI-245 RPT file to use for generating returns
    Private Const DI808_REPORT_FILENAME As String = "Di808 Calibration.rpt"
    Private Const CONNECTION_PROMPT As String = "Connection failed.  Press Retry to try again."
    Private Const FIRMWARE_VERSION_NOT_SUPPORTED_MESSAGE As String = "This device cannot be upgraded with this software.  The firmware on the device is not supported." 'string constant that contains the message to output if the firmware is not supported
    Private Const UNKNOWN_CRITICAL_ERROR_MESSAGE As String = "Program failed do to unknow error. "       'string constant contains the message to output if there is an unknown error thrown during initialization
    Private Const PROMPT_JUMPER_UPDATE As String = "Move jumper to the 'update' position and cycle power."
    Private Const PROMPT_JUMPER_PARK As String = "Move jumper to the 'park' position and cycle power."
    Private Const MESSAGE_UPDATE_COMPLETE As String = "Update process completed successfully."
    Private Const SD_SIZE_QUERY As String = "Is the SD card size 32GB?"
    Private Const LABEL_FILENAME As String = "C:\DI710Label.txt"

    'DI-245 EEPROM locations
    Private Const DI245_DESCRIPTION_OFFSET As Int32 = 1024  'DI-245 only
    Private Const DI245_LAST_CAL_DATE_OFFSET As Int32 = 2624  'DI-245 only
    Private Const DI245_SERIAL_NUMBER_OFFSET As Int32 = 3088  'DI-245 only
    Private Const DI245_HW_REV_OFFSET As Int32 = 2640  'DI-245 only
    Private Const DI245_50V_GAIN_CALIBRATION_EE_LOCATION As Int32 = &H40
    Private Const DI245_25V_GAIN_CALIBRATION_EE_LOCATION As Int32 = &H44
    Private Const DI245_10V_GAIN_CALIBRATION_EE_LOCATION As Int32 = &H48
    Private Const DI245_5V_GAIN_CALIBRATION_EE_LOCATION As Int32 = &H4C
    Private Const DI245_2500mV_GAIN_CALIBRATION_EE_LOCATION As Int32 = &H50
    Private Const DI245_1V_GAIN_CALIBRATION_EE_LOCATION As Int32 = &H54
    Private Const DI245_500mV_GAIN_CALIBRATION_EE_LOCATION As Int32 = &H0
    Private Const DI245_250mV_GAIN_CALIBRATION_EE_LOCATION As Int32 = &H4
    Private Const DI245_100mV_GAIN_CALIBRATION_EE_LOCATION As Int32 = &H8
    Private Const DI245_50mV_GAIN_CALIBRATION_EE_LOCATION As Int32 = &HC
    Private Const DI245_25mV_GAIN_CALIBRATION_EE_LOCATION As Int32 = &H10
    Private Const DI245_10mV_GAIN_CALIBRATION_EE_LOCATION As Int32 = &H14
    Private Const DI245_5mV_GAIN_CALIBRATION_EE_LOCATION As Int32 = &H18
    Private Const DI245_2_5mV_GAIN_CALIBRATION_EE_LOCATION As Int32 = &H1C


    Private Const DI808_HARDWARE_REV As String = "G"
    Private Const DI2008_HARDWARE_REV As String = "D"
    Private Const DI808_MANUFACTURER_INDEX As Int32 = 0
    Private Const DI808_MODEL_NUMBER_INDEX As Int32 = 1
    Private Const DI808_HARDWARE_REV_INDEX As Int32 = 2
    Private Const DI808_SERIAL_NUMBER_INDEX As Int32 = 6
    Private Const DI808_LAST_CAL_DATE_INDEX As Int32 = 7
    Private Const DI808_DESCRIPTION_INDEX As Int32 = 9
    Private Const DI808_SOFTWARE_KEY_INDEX As Int32 = 4
    Private Const DI245_HARDWARE_REV As String = "H"

    Private Const DI245_FIRMWARE_REV As Int32 = 106
    Private Const MAX_ALLOWABLE_OFFSET As Int32 = 1000  'maximum allowable reading from zero if channel is dissconected from other end of cable.
    Private Const SAMPLES_TO_AVERAGE As Int32 = 10  'number of readings to average to get offset from zero
    Private Const KAREN_SWITCH_PROMPT As String = "Flip the switch"
    'Constants for usage with BarTender software
    Private Const BARTENDER_DIALOG_TEXT As String = "Print Wizard - Prompt Dialog" 'define text in dialog box that prompts user to select print options
    Private Const DI245_FTDI_FILE As String = "C:\DI245Cal\DI245.xml"
    Private Const DI710_FTDI_FILE As String = "C:\DI245Cal\DI710.xml"
    Private Const BACKGROUND_IMAGE_FILE As String = "C:\DI245Cal\RogerRabbit.bmp"
    Private Const ROGER_RABBIT_DISPLAY_TIME As Int32 = 5000
    Private Const CALIBRATOR_CERTIFICATE_FILE_PATH As String = "G:\Shared\VB\DI-710 Calibration\" 'define path to save calibrator certificate information
    Private Const MAIN_PROGRESS_BAR_TOTAL_BLOCKS As Int32 = 12
    Private Const SQL_CONNECTION_STRING As String = "Provider=MySql.Data.MySqlClient;Network Library=DBMSSOCN;Data Source=203.0.113.10;Initial Catalog=dataqco_web;User Id=YOUR_USER_ID;Password=YOUR_PASSWORD;"
    Private Const MYSQL_CONNECTION_STRING As String = "server=203.0.113.10;user id=YOUR_USER_ID;database=dataqco_web;Password=YOUR_PASSWORD"
    Private Const ACCESS_CONNECTION_STRING As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=C:\vb10\DI-245 SampleRate\Database Editor\DI710-Calibration.mdb;Persist Security Info=False"

    Private Const CALIBRATOR_TIMEOUT As Int32 = 10000 'define command timeout between computer and calibrator
    Private Const CALIBRATION_PROCEDURE As String = "PRIBERO Automated Calibration"
    Private FullScaleRanges As New List(Of Single)
    Private Units As New List(Of String)
    Private InputRanges As New List(Of Single)
    Private GainCalConstants As New List(Of Int32)
    Private OffsetCalConstants As New List(Of Int32)
    Private PreviousGainCalConstants As New List(Of Int32)
    Private PreviousOffsetCalConstants As New List(Of Int32)
    Private CalibrationEELocations As New List(Of Int32)
    Private OffsetCalibrationOffsets As New List(Of Int32)
    Private ClearCalValues As New List(Of Int32)
    Private ErrorLimits As New List(Of Single)
    Private CurrentLow As New List(Of Single)
    Private PreviousLow As New List(Of Single)
    Private CurrentHigh As New List(Of Single)
    Private PreviousHigh As New List(Of Single)
    Private StatusHigh As New List(Of String)
    Private StatusLow As New List(Of String)
    Private PercentError As New List(Of Single)
    Private TestsFailed As Int32 = 0
    Private MainBarCurrentBlock As Int32 = 0 'determines progress bar position when monitored voltages are stable and progress bar is updated
    Private originaltPrinter As String 'enables assignment of new label printer then restores original printer when finished
    Private WithEvents MyProcess As Process

    Dim sCalibratorID As String

    Private WithEvents usbdevice As UsbConnection
    ''' <summary>
    ''' While True, every converter update first erases its flash.
    ''' </summary>
    Private bNewDevice As Boolean = True
    Private bKaren As Boolean = False
    Private bGreg As Boolean = False
    Private bCymetro As Boolean = False
    Private sFlukeData As String
    Private sCalibratorData As String = ""
    Private sSerialNumber As String = ""
    Private sUserID As String = ""
    Private sPID As String = ""
    Private sHardwareRev As String = ""
    ''' <summary>
    ''' SendCommand, SendADUCMFirmware and ProgramMicro2008 all read into this buffer and overwrite
    ''' _sTemp, so only one transfer may run at a time.
    ''' </summary>
    Private deviceBuffer(1000) As Byte
    Private _sTemp As String = ""
    Private CurrentCalDate As Date
    Private dCurrentCalDate As String
    Private TimesCalibrated As Int32 = 0
    Private lastException As Exception

    Public Const CALIBRATION_REV As String = "1.05"
    Public Const ADUCM_ID As String = "070E"
    Public Const WRITE_CHARACTER As String = "57"
    Public Const ERASE_CHARACTER As String = "45"
    Public Const RESET_CHARACTER As String = "52"
    Public Const HEX_START_lINE_CHARACTER = ":"
    Public Const HEX_DATA_RECORD_TYPE = "00"
    Public Const HEX_EOF_RECORD_TYPE = "01"
    ''' <summary>
    ''' SendADUCMFirmware reports these as the integers 6 and 7, and callers compare with those
    ''' numbers.
    ''' </summary>
    Public Const ACK_GOOD = "06"
    Public Const ACK_BAD = "07"
    ''' <summary>
    ''' Character positions in an Intel HEX line: ':' at 0, length at 1-2, load offset at 3-6,
    ''' record type at 7-8, data from 9.
    ''' </summary>
    Public Const HEX_RECORD_LENGTH_INDEX = 1
    Public Const HEX_lOAD_OFFSET_INDEX = 3
    ''' <summary>
    ''' Points at the second digit of the type field; only that digit is read.
    ''' </summary>
    Public Const HEX_DATA_RECORD_TYPE_INDEX = 8
    Public Const HEX_DATA_START_INDEX = 9

    Public Const ERROR_LOAD_ADCUM_FIRMWARE_FAILED = 1001
    Public Const ADUCM_COMMAND = "aducmcommand"
    Public Const ADUCM_FIRMWARE = "aducmfirmware"
    Public Const INIT_ADUCM = "initaducm"
    Public Const ADUCM_NORMAL_MODE = 0
    Public Const ADUCM_FIRMWARE_UPGRADE_MODE = 1
    Public Const ADCUM_COMMAND_TIMEOUT = 1000
    Private Const RFP_PRODUCT_VERSION As String = "2.05.03.00"
    Private Const RFP_FORMAT_VERSION As String = "2.0"
    Private Const RFP_WINDOW_MODEL As String = "1"
    Private Const RFP_PROJECT_NAME As String = "DI808"
    Private Const USERBOOT As String = "0"
    Private Const FIRMWARE_REV_SUPPORTED As Double = 1.01
    Private sPath As String
    Private iFirmwareRev As Double
    Private sModel As String

    '//////////////////////////////////////////////////////////////////////////////////////////////////////////////////////
    Private WithEvents FlukeCalibrator As New SerialPort

    '-----------------------------------------------------------------------------------------------------------------------
    Private Sub Calibration_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        'this code is executed whenever user closes the application
        Try
        Catch Ex As Exception
        End Try
    End Sub
    Private Sub Calibration_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        'subroutine executes when form loads.  Place any initialization code here.
        'set defaults
        Dim control As Control
        Try
            ' Only the three controls below end up visible, whatever the designer sets; the menu
            ' strip is hidden too.
            For Each control In Me.Controls
                control.Visible = False
            Next

            'Set to true the control you wish to display.  Set their visible to true at design time.  This makes it easier to design.
            btnProgramDFU.Visible = True
            lblStatus.Visible = True
            Label33.Visible = True

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the command, waits up to 20 s for its echo, then after 50 ms copies whatever else has
    ''' arrived into ReturnValue.
    ''' </summary>
    Private Function SendCommand(ConnectedDevice As UsbConnection, ByRef ReturnValue() As Byte, ByVal sCommand As String) As Int32


        'This function sends the command sCommand to the "Name" device and returns the any
        'reply the device sends.  This just buiild the return string, The string processing is done
        'begelse the function is called. 'Note: the device must have a termination
        'character of chr(0) for comunications to speed up.
        Try
            ' Trim drops the trailing carriage return from the expected echo. When the command
            ' starts with Chr(0), the replacement below takes the untrimmed rest, so a trailing
            ' vbCr is then part of the expected echo.
            Dim sNewCommand As String = sCommand.Trim()
            Dim bResponseReceived As Boolean = False
            Dim deviceBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(sCommand)
            Dim iTotalbytes As Integer
            Dim sw As New Stopwatch
            Const TIMEOUT_LIMIT As Int32 = 20000

            'strip off the RS232 channel from the command up to, and incuding the first chr(0)
            'clear out return buffer in case a new byte array has been passed.
            Array.Clear(ReturnValue, 0, ReturnValue.Length)

            ' The full command is written, leading Chr(0) and carriage return included; only the
            ' echo comparison uses the stripped form.
            ConnectedDevice.Write(deviceBytes, 0, deviceBytes.GetUpperBound(0) + 1)

            If sCommand.Substring(0, 1) = Chr(0) Then
                sNewCommand = sCommand.Substring(1)
            End If
            sw.Restart()
            _sTemp = ""
            Do Until bResponseReceived = True Or sw.ElapsedMilliseconds >= TIMEOUT_LIMIT
                'wait 5 ms
                System.Threading.Thread.Sleep(5)
                'when 5 ms has elapsed check for a response.
                If ConnectedDevice.Available > 0 Then
                    'when the device connection has data add one byte to the response string
                    ConnectedDevice.Read(deviceBuffer, 0, 1)
                    _sTemp += System.Text.Encoding.ASCII.GetString(deviceBuffer, 0, 1)
                    ' Option Compare Text makes this and the prefix test below case-insensitive. A
                    ' mismatching byte clears the partial match and is itself dropped, so matching
                    ' restarts with the next byte.
                    If _sTemp = sNewCommand Then
                        bResponseReceived = True
                    End If
                    'clear _sTemp once it stops matching sNewCommand so we know where the response starts.
                    For iI = 0 To Len(_sTemp) - 1
                        sTemp = _sTemp
                        If _sTemp <> sNewCommand.Substring(0, Len(_sTemp)) Then
                            'only reset the _sTemp string of the first letter of the command doesn't match.
                            _sTemp = ""
                        Else
                            'the first letter of _sTemp and the command matched so test for more bytes.  We have a response.
                        End If
                    Next
                End If
            Loop
            'wait for known number of characters in command return string.  The command response seems to have some latency.
            Sleep(50)
            'after we get the string we are looking for wait for any trailing bytes to trickle in then flush the buffer.  This should help maximise throughput.
            If ConnectedDevice.Available > 0 Then
                'add any remaining bytes to the response string
                iTotalbytes = ConnectedDevice.Read(deviceBuffer, 0, ConnectedDevice.Available)
                ' ReturnValue gets only the bytes read after the echo, from index 0. More bytes
                ' than it can hold throws and gives -1; bytes arriving after this single read stay
                ' queued for the next command.
                Buffer.BlockCopy(deviceBuffer, 0, ReturnValue, 0, iTotalbytes)
            End If
            ' Returns 0 whether or not the echo arrived within 20 s; only an exception gives -1.
            SendCommand = ErrorCodes.SUCCESS
            Exit Function
        Catch ex As Exception
            MsgBox(ex.Message)
            SendCommand = ErrorCodes.UNSPECIFIED_ERROR
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Sends one command ending in a carriage return and waits up to 20 s for a single 6 or 7 byte.
    ''' Returns 6 for acknowledged, 7 for refused or timed out, -1 on error.
    ''' </summary>
    Private Function SendADUCMFirmware(ConnectedDevice As UsbConnection, ByVal sCommand As String, ByVal iBank As Int32) As Int32
        On Error GoTo Errorhandler

        Dim ACK_CHARACTER_GOOD As String = Chr(6)
        Dim ACK_CHARACTER_BAD As String = Chr(7)
        Dim bResponseReceived As Boolean = False
        Const TIMEOUT_LIMIT As Int32 = 20000
        Dim sw As Stopwatch
        Dim iCommandResponse As Int32
        Dim deviceBytes() As Byte
        Dim sInstrumentModel As String = "DI-2008"
        ReDim deviceBytes(100)
        If sInstrumentModel = "DI-2008" Then
            deviceBytes = System.Text.Encoding.ASCII.GetBytes(sCommand & vbCr)
        Else
            deviceBytes = System.Text.Encoding.ASCII.GetBytes(sCommand & " " & iBank.ToString & vbCr)
        End If
        iCommandResponse = -1
        ConnectedDevice.Write(deviceBytes, 0, deviceBytes.GetUpperBound(0) + 1)
        sw = New Stopwatch
        'wait for known number of characters in command return string.  The command response seems to have some latency.
        sw.Reset()
        sw.Start()
        _sTemp = ""
        Do Until bResponseReceived = True Or sw.ElapsedMilliseconds >= TIMEOUT_LIMIT
            'wait 5 ms
            System.Threading.Thread.Sleep(5)
            'when 5 ms has elapsed check for a response.
            If ConnectedDevice.Available > 0 Then
                'when the device connection has data add one byte to the response string
                ConnectedDevice.Read(deviceBuffer, 0, 1)
                ' Any byte other than 6 or 7, such as an echo of the command, is read and dropped.
                _sTemp = System.Text.Encoding.ASCII.GetString(deviceBuffer, 0, 1)
                If _sTemp = ACK_CHARACTER_GOOD Then
                    bResponseReceived = True
                    iCommandResponse = 6
                ElseIf _sTemp = ACK_CHARACTER_BAD Then
                    bResponseReceived = True
                    iCommandResponse = 7
                End If
            End If
        Loop
        ' Nothing is read after the pause below, so bytes still queued are seen by the next call's
        ' wait.
        sw.Stop()
        'after we get the string we are looking for wait for any trailing bytes to trickle in then flush the buffer.  This should help maximise throughput.
        Sleep(50)
        ' Callers only test for 6. A timeout gives 7, except for "aducmfirmware 08", whose missing
        ' reply counts as success.
        If bResponseReceived = True Then
            SendADUCMFirmware = iCommandResponse
        Else
            'catch situation where the ADUCM hasn't acknowledged the command but has completed it.
            If sCommand = "aducmfirmware 08" Then
                SendADUCMFirmware = 6  'return positive acknowldgement
            Else
                SendADUCMFirmware = 7
            End If
        End If
        Exit Function
Errorhandler:
        SendADUCMFirmware = -1
    End Function
    'converts Motorola S-record format to binary format
    Private Function ConvertSMOTtoByte(ByVal myByteArray() As Byte, ByVal sMOTString As String) As Int32
        'This function converts line by line strings into motorola sot format SXXXXXXXXC (in ASCII) to a byte array.
        'On Entry myByteArray is the byte array,
        'sMOTString is the line of firmware without CRLF
        'On Exit return the length of myByteArray
        'myByteArray(0) is the number of data bytes recieved
        'myByteArray(1) is the length of the 16-bit address in bytes
        'myByteArray(n) is the data in ....
        'myByteArray(n+1) ....
        'myByteArray(n-3) is the checksum.

        Try
            Dim I As Object = 0
            Dim sTempString As String = ""
            ' Len gives 0 for Nothing, so a missing line also returns -2. The 100-character limit
            ' keeps the highest index at 49, inside the 101-byte arrays the callers pass.
            If Len(sMOTString) = 0 Or Len(sMOTString) > 100 Then
                'The line given can't be zero length or longer than 100 characters
                Return -2
            End If
            For I = 1 To ((Len(sMOTString) - 2) / 2)
                'This loop turns a string into hex characters and sets the byte array to them
                Try
                    myByteArray(I) = Convert.ToByte((sMOTString.Substring(I * 2, 2)), 16)
                Catch ex As Exception
                    Return -3
                End Try
            Next
            Return I
        Catch ex As Exception
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Returns 0 once the file is consumed; -1 when a line is not acknowledged within one second or
    ''' an exception escapes, such as a missing file.
    ''' </summary>
    Private Function ProgramMicro2008(ByVal sFilename As String) As Int32
        'This function opens the .mot file and sends each S3 line (Sxxxxxx) to the instrument, waiting for an acknowledgement after each line.
        'Then it sends F00200FD to reset the instrument.  We return 0 on success and -1 on failure.
        Try
            Dim sCommand As String
            Dim hexStringLength As Int32 = 0
            Dim deviceBytes() As Byte
            Dim sFirmwareLine As StreamReader
            Dim lineCount As Int32 = 0
            Dim sFirmwareString As String 'holds the current line of firmware from the open file
            ReDim deviceBytes(100)
            ' The received byte also goes through Chr before comparing, so both sides are mapped
            ' by the same code page.
            Dim ACK_CHARACTER As String = Chr(&HFC)                    'ACK for Cypress EZ USB
            Dim sCommandString As String = Chr(0)   'command placeholder of length 1 containing first command byte
            'Programming time varables
            Dim sw As New Stopwatch
            Dim sRecordType As String
            Dim bResponseReceived As Boolean


            'Erase instrument program space
            sCommand = "S30C0000FFFC0000FFFFFFFF00F3" 'special command to erase raw 8032 FLASH
            ' Gives 14 bytes. Nothing is read back after the erase, so the first data line follows
            ' immediately.
            hexStringLength = ConvertSMOTtoByte(deviceBytes, sCommand)
            deviceBytes(0) = 0  'set this to erase the Raw MCU
            usbdevice.Write(deviceBytes, 0, hexStringLength)


            sFirmwareLine = My.Computer.FileSystem.OpenTextFileReader(sFilename)
            ' This first line is never processed: the loop reads the next line before looking at
            ' it. The same holds for the hex file in ProgramADUCM808.
            sFirmwareString = sFirmwareLine.ReadLine()
            'process each line of the firmware file and send it to the instrument
            Do While sFirmwareString IsNot Nothing
                Try
                    sFirmwareString = sFirmwareLine.ReadLine()
                Catch ex As Exception
                    hexStringLength = 0
                End Try
                If sFirmwareString Is Nothing Then
                    Exit Do
                End If
                ' A line shorter than two characters, such as a blank line, throws here and ends
                ' the whole update with -1.
                sRecordType = sFirmwareString.Substring(0, 2)
                Select Case sRecordType
                    Case "S3"
                        'this data lineds are the only ones we handle
                        sCommand = sFirmwareString
                        ' Every pair after "S3", count and checksum included, is forwarded
                        ' unchanged; no checksum is verified here.
                        hexStringLength = ConvertSMOTtoByte(deviceBytes, sCommand)
                        'Set the program command
                        deviceBytes(0) = &HF    'Cypress USB stuck in ROM code
                        'Send the line to the instrument and check for responses
                        usbdevice.Write(deviceBytes, 0, hexStringLength)
                        sw.Reset()
                        sw.Start()
                        _sTemp = ""
                        bResponseReceived = False
                        Do Until bResponseReceived = True Or sw.ElapsedMilliseconds >= 1000
                            If usbdevice.Available > 0 Then
                                'when the device connection has data read one byte of the response
                                usbdevice.Read(deviceBuffer, 0, 1)
                                _sTemp = Chr(deviceBuffer(0))
                                'the line is acknowledged when the ACK byte arrives.
                                If _sTemp = ACK_CHARACTER Then
                                    bResponseReceived = True
                                End If
                            End If
                        Loop
                        sw.Stop()
                        ' A missing acknowledgement shows a message and stops the update.
                        If bResponseReceived = False Then
                            MsgBox("Error programming part in line# " & lineCount.ToString)
                            sFirmwareLine.Close()
                            Return ErrorCodes.UNSPECIFIED_ERROR
                        End If
                        ' Only S3 lines are counted; the error message shows the count before this
                        ' increment, so the first data line is reported as 0.
                        lineCount += 1
                        lblStatus.Text = "Writing line# " + lineCount.ToString
                        lblStatus.Update()
                    ' An S7 line does not stop reading; remaining lines are still examined until
                    ' the file ends.
                    Case "S7"
                        'we are at the end of the firmware file
                        hexStringLength = 0
                    Case Else
                        hexStringLength = 0
                End Select
            Loop
            sFirmwareLine.Close()
            'now close and reset the instrument
            sCommand = "F00200FD"
            ' Converts to 4 bytes: index 0 plus the three pairs after "F0". No reply is awaited.
            hexStringLength = ConvertSMOTtoByte(deviceBytes, sCommand)
            deviceBytes(0) = &HF0    'reset command
            usbdevice.Write(deviceBytes, 0, hexStringLength)
            ProgramMicro2008 = ErrorCodes.SUCCESS
            Exit Function
        Catch ex As Exception
            ProgramMicro2008 = ErrorCodes.UNSPECIFIED_ERROR
        End Try
    End Function
    Private Function GetHardwareID(ByVal HardwareID As List(Of String)) As Int32
        Try
            Dim obj As ManagementObject
            Dim DevicePnPCollection = New ManagementObjectSearcher("SELECT * From Win32_PnPEntity")
            Dim sHardware As String
            For Each obj In DevicePnPCollection.Get
                Dim myProps As PropertyDataCollection = obj.Properties()
                For Each prop As PropertyData In myProps
                    If prop.Value Is Nothing Then
                    ElseIf prop.Value.ToString.Contains("VID_045B&PID_0025") Then
                        sHardware = prop.Value
                        ' Replace is ordinal too, so only an exact "USB\V" prefix is shortened,
                        ' e.g. "USB\VID_..." becomes "VID_...".
                        sHardware = sHardware.Replace("USB\V", "V")
                        HardwareID.Add(sHardware)
                        Exit For
                    End If
                Next prop
            Next obj
            ' The count includes any entries already in the caller's list. -1 means the WMI query
            ' failed, with the exception kept in lastException.
            GetHardwareID = HardwareID.Count
        Catch ex As Exception
            lastException = ex
            GetHardwareID = -1
        End Try
    End Function
    ''' <summary>
    ''' Returns 0 after the not-supported message and 1 when no message applies; the unknown-error
    ''' branch ends the application with End and never returns.
    ''' </summary>
    Private Function DisplayErrorMessage(ByVal index As Int32) As Int32
        If index = ErrorCodes.FIRMWARE_NOT_SUPPORTED Then
            MsgBox(FIRMWARE_VERSION_NOT_SUPPORTED_MESSAGE & " Version " & iFirmwareRev.ToString)
        ElseIf index < ErrorCodes.SUCCESS Then
            MsgBox(UNKNOWN_CRITICAL_ERROR_MESSAGE & " " & lastException.ToString)
            End
        Else
            Return 1
        End If
        Return 0
    End Function
    Private Sub btnProgramDFU_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnProgramDFU.Click
        Try
            Dim sFilename As String = "DI2008.mot"
            Dim doit As MsgBoxResult
            Try
                'Connect to first device if exists.
                Dim devices() As IConnection = Discovery.DiscoverUsb
                usbdevice = CType(devices(0), UsbConnection)
                usbdevice.Connect()
            Catch ex As Exception
                iTemp = ErrorCodes.UNSPECIFIED_ERROR
                MsgBox("Cannot connect to the DI-2008 in update mode.")
                Exit Sub
            End Try

            'Update image
            'get DFU file filename
            iTemp = GetFilename(sFilename)
            If iTemp = ErrorCodes.SUCCESS Then
                Label1.Text = sFilename
                Dim InstrumentModel As String = "DI-2008"
                Select Case InstrumentModel
                    Case "DI-2008"
                        iTemp = ProgramMicro2008(sFilename)
                End Select
                If iTemp = ErrorCodes.SUCCESS Then
                    sTemp = "Firmware update completed successfully."
                Else
                    sTemp = "There was a problem during firmware update."
                    MsgBox(sTemp)
                    usbdevice.Disconnect()
                    Exit Sub
                End If
            Else
                sTemp = "Can't find new firmware file."
                MsgBox(sTemp)
                usbdevice.Disconnect()
                Exit Sub
            End If

            ' The connection is closed before the user power-cycles the unit; the second phase
            ' runs a fresh discovery instead of reusing usbdevice.
            usbdevice.Disconnect()
            sTemp = "Unplug your device and wait a few seconds. Then plug it back in and press the button 5 times.  When the light is blinking yellow you can continue by pressing the OK button."
            doit = MsgBox(sTemp, vbOKCancel)
            ' Cancel leaves the main firmware written and the converter chip not updated.
            If doit = vbCancel Then
                Exit Sub
            End If
            'the unit is now reset to lib USB, connect again.
            Try
                'Connect to first device if exists.
                Dim devices() As IConnection = Discovery.DiscoverUsb
                usbdevice = CType(devices(0), UsbConnection)
                usbdevice.Connect()
            Catch ex As Exception
                iTemp = ErrorCodes.UNSPECIFIED_ERROR
                MsgBox("Cannot connect to the DI-2008 in update mode.")
                Exit Sub
            End Try
            'get ADC file filename
            iTemp = GetADCFilename(sFilename)
            If iTemp = ErrorCodes.SUCCESS Then
                Label1.Text = sFilename
                Dim InstrumentModel As String = "DI-2008"
                Select Case InstrumentModel
                    Case "DI-2008"
                        iTemp = ProgramADUCM808(sFilename, ADUCM_NORMAL_MODE)
                End Select
                ' Anything but 0 from ProgramADUCM808 stops here.
                If iTemp = ErrorCodes.SUCCESS Then
                    sTemp = "Firmware update completed successfully."
                Else
                    sTemp = "There was a problem during ADC firmware update."
                    MsgBox(sTemp)
                    usbdevice.Disconnect()
                    Exit Sub
                End If
                MsgBox(sTemp)
            Else
                sTemp = "Can't find new firmware file."
                MsgBox(sTemp)
                usbdevice.Disconnect()
                Exit Sub
            End If
            sTemp = "Press the button 5 times to return to LibUSB mode."
            doit = MsgBox(sTemp)
            usbdevice.Disconnect()
        Catch ex As Exception
            usbdevice.Disconnect()
        End Try
    End Sub

    ''' <summary>
    ''' Directory.GetFiles gives no guaranteed order, so with several matches the chosen file is not
    ''' fixed; the pattern also matches names such as x.mot.bak. Returns SUCCESS, UNSPECIFIED_ERROR
    ''' when nothing matches, or -2 when the lookup throws; Filename changes only on success.
    ''' </summary>
    Public Function GetFilename(ByRef Filename As String) As Int32
        Try
            Dim dataArry() As String
            dataArry = System.IO.Directory.GetFiles(Application.StartupPath, "*.mot*")
            If dataArry.Length > 0 Then
                Filename = dataArry(0)
                GetFilename = ErrorCodes.SUCCESS
                Exit Function
            End If
            GetFilename = ErrorCodes.UNSPECIFIED_ERROR
        Catch ex As Exception
            'No files
            GetFilename = -2
        End Try
    End Function

    ''' <summary>
    ''' Same rules as GetFilename, for *.hex files.
    ''' </summary>
    Public Function GetADCFilename(ByRef Filename As String) As Int32
        Try
            Dim dataArry() As String
            dataArry = System.IO.Directory.GetFiles(Application.StartupPath, "*.hex*")
            If dataArry.Length > 0 Then
                Filename = dataArry(0)
                GetADCFilename = ErrorCodes.SUCCESS
                Exit Function
            End If
            GetADCFilename = ErrorCodes.UNSPECIFIED_ERROR
        Catch ex As Exception
            'No files
            GetADCFilename = -2
        End Try
    End Function
    ''' <summary>
    ''' Sends each Intel HEX data record as one "aducmfirmware" command with a recomputed checksum.
    ''' </summary>
    Private Function ProgramADUCM808(ByVal sFilename As String, ByVal iBank As Int32) As Int32
        Try
            Dim bNewDevice As Boolean = True
            Dim bFirstLine As Boolean = True
            Dim bDone As Boolean = False
            Dim sHexDataLine As String = ""
            Dim iIndex As Int32 = 0
            Dim iRecordLength As Int32
            Dim iAddressOffset As UInt32
            Dim iCheckSum As UInt32
            Dim sHexString As String
            Dim sFirmwareLine As StreamReader
            Dim sFirmwareString As String

            sFirmwareLine = My.Computer.FileSystem.OpenTextFileReader(sFilename)
            sFirmwareString = sFirmwareLine.ReadLine()

            Dim deviceBytes(100) As Byte
            Dim lineCount As Int32 = 0
            Dim sCommand As String
            'start data transfer
            'send initaducm 1 to instrument and begin firmare upgrade
            lblStatus.Text = "Setting ADUCM to upgrade mode"
            lblStatus.Update()
            ' SendCommand reports no failure when the echo times out, so this step never stops the
            ' update by itself.
            sCommand = "initaducm " & ADUCM_FIRMWARE_UPGRADE_MODE & vbCr
            iTemp = SendCommand(usbdevice, deviceBytes, sCommand)
            Sleep(100)
            'send aducmfirmware command and wait for acknowlegement of command or command completion

            sCommand = "aducmfirmware " & "08"
            iTemp = SendADUCMFirmware(usbdevice, sCommand, iBank)
            If iTemp = 6 Then
                'good response save value.

            Else
                sFirmwareLine.Close()
                Return ERROR_LOAD_ADCUM_FIRMWARE_FAILED

            End If
            'if this is a newly manufacured device also erase the flash command
            If Me.bNewDevice = True Then
                lblStatus.Text = "Erasing ADUCM flash"
                lblStatus.Update()
                'specil command to erase does lowlevel flash erase.
                sCommand = "aducmfirmware " & ADUCM_ID & "06" & ERASE_CHARACTER & "0000" & "00008035"
                iTemp = SendADUCMFirmware(usbdevice, sCommand, iBank)
                If iTemp = 6 Then
                    'good response save value.

                Else

                    sFirmwareLine.Close()
                    Return ERROR_LOAD_ADCUM_FIRMWARE_FAILED

                End If
            End If
            'steam the lines of the firmare file to the instrument until we reach the end of file.

            Do While (sFirmwareString IsNot Nothing)
                sFirmwareString = sFirmwareLine.ReadLine()
                ' Only the second digit of the two-digit record type is parsed. At end of file
                ' ReadLine returns Nothing and indexing it throws, so the file must contain an EOF
                ' record or the update returns -1.
                iTemp = Convert.ToInt16(sFirmwareString(HEX_DATA_RECORD_TYPE_INDEX), 16)
                ' 0 sends the record, 1 ends the loop, and every other type is skipped without
                ' being sent.
                If iTemp = 0 Then
                    'only processs data records contnue
                    'save record length for future loop calculations
                    iRecordLength = System.Convert.ToInt16(sFirmwareString.Substring(HEX_RECORD_LENGTH_INDEX, 2), 16) + 5
                    'save hex length of actual data stream without the checksum.
                    Dim iDataLength As Int32 = 2 * (iRecordLength - 5)

                    'save the load offset of the record
                    iAddressOffset = System.Convert.ToUInt32(sFirmwareString.Substring(HEX_lOAD_OFFSET_INDEX, 4), 16)
                    'build command string to load one line of intel hex firmware file
                    sHexDataLine = ADUCM_ID & iRecordLength.ToString("X2") & WRITE_CHARACTER & "0000" & sFirmwareString.Substring(HEX_lOAD_OFFSET_INDEX, 4) & sFirmwareString.Substring(HEX_DATA_START_INDEX, iDataLength)
                    ' Index 4 skips the four hex characters of ADUCM_ID, which are left out of the
                    ' checksum.
                    iIndex = 4
                    iCheckSum = 0
                    Dim IH As Int32
                    ' The loop runs iRecordLength + 1 times because it also sums the length byte
                    ' itself, so it consumes exactly the rest of the line after the ID. For LL =
                    ' 10 hex (16 data bytes) that is 22 bytes, or 44 hex characters.
                    For IH = 0 To iRecordLength
                        'sum up individual 1 byte values
                        sHexString = sHexDataLine.Substring(iIndex, 2)
                        ' The UInt32 sum cannot overflow at these lengths. A low byte of 3C hex
                        ' gives a checksum of 256 - 60 = 196, sent as C4.
                        iCheckSum = iCheckSum + System.Convert.ToUInt32(sHexString, 16)
                        iIndex += 2
                    Next
                    'calculate checksum as the two's complement of the least significant byte of the sum
                    iCheckSum = 256 - (iCheckSum And &HFF)
                    'if the two's complement is 256 then the checksum is zero
                    If iCheckSum = 256 Then
                        iCheckSum = 0
                    End If
                    'add checksum to command string
                    sHexDataLine += iCheckSum.ToString("X2")

                    lblStatus.Text = "Programming line # " & lineCount.ToString
                    lblStatus.Update()
                    'send firmware command to instrument.

                    sCommand = "aducmfirmware " & sHexDataLine
                    iTemp = SendADUCMFirmware(usbdevice, sCommand, iBank)
                    If iTemp = 6 Then
                        'good response save value.

                    Else
                        sFirmwareLine.Close()
                        Return ERROR_LOAD_ADCUM_FIRMWARE_FAILED
                    End If

                Else
                    'end of file found
                    If iTemp = 1 Then
                        Exit Do
                    End If
                End If
                ' This advances for every line examined, skipped records included, so the status
                ' counts all lines after the first, not only data records.
                lineCount += 1
            Loop
            sFirmwareLine.Close()
            'reset unit.  Special command to reinitialize the ADUC while reseting it.
            lblStatus.Text = "Resetting ADUCM"
            lblStatus.Update()
            ' The reply to the reset is not checked; the function continues after the fixed pause
            ' either way.
            sCommand = "aducmfirmware " & ADUCM_ID & "05" & RESET_CHARACTER & "00000001" & "A8"
            iTemp = SendADUCMFirmware(usbdevice, sCommand, iBank)
            'add delay to give it time to completely reset.
            Sleep(1000)
            lblStatus.Text = "Loading default cjc compensation data"
            lblStatus.Update()
            sCommand = "clrcal 6" & vbCr
            iTemp = SendCommand(usbdevice, deviceBytes, sCommand)
            'add delay to give it time to completely reset.
            Sleep(1000)
            'restore to normal operational mode for completeness.
            sCommand = "initaducm " & ADUCM_NORMAL_MODE & vbCr
            iTemp = SendCommand(usbdevice, deviceBytes, sCommand)
            ' Returns 0 once the EOF record is reached, without checking the initaducm and clrcal
            ' replies. ERROR_LOAD_ADCUM_FIRMWARE_FAILED means a setup or data command was refused;
            ' -1 means an exception, with its message left in lblStatus.
            ProgramADUCM808 = ErrorCodes.SUCCESS
            Exit Function
        Catch ex As Exception
            lblStatus.Text = ex.Message
            lblStatus.Update()
            ProgramADUCM808 = ErrorCodes.UNSPECIFIED_ERROR
        End Try
    End Function
End Class
