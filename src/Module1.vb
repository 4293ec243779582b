' Shared state and helpers for a calibration application: public fields hold instrument settings,
' the last command sent and the received text, and WaitForResponse polls these fields while
' letting the form's event handlers run. It also declares kernel32 entry points for time zone and
' INI-file access, together with the structures they need. Main shows the Calibration form. Option
' Strict is Off here, so implicit narrowing conversions compile in this file.
Option Compare Text
Option Explicit On
Option Strict Off
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices

Module Module1

    Public Divisor As Double
    Public NumChan As Short
    Public sMode As String
    Public StatusString() As String
    Public lBaudRate As Integer
    Public i As Short
    Public iSelectedChannel As Short
    Public sSetupString As String
    Public sDataToSend As String
    Public bResponseFlag As Boolean
    Public lTemp As Integer
    Public sTemp As String
    Public iTemp As Short
    Public iScanElement As Short
    Public sReceiveData As String
    Public iCommPort As Short
    Public iPortType As Short
    Public sInputMode As String
    Public sMAC As String
    Public sLocalIP As String
    Public sPassword As String
    Public sXportIP As String
    Public tempData() As Byte
    Public sTemperature As String
    Public sProcedureName As String
    Public sProcedureRev As String
    Public sCustomer As String
    Public sCustomerPO As String
    Public sHardwareRev As String
    Public sDateReceived As String
    Public sDateReturned As String

    Public Const MIN_SAMPLE_RATE As Short = 1
    Public Const MAX_SAMPLE_RATE As Short = 14400
    Public Const XTAL_FREQUENCY As Short = 14400
    Public Const DEBUG_MODE As String = "Morgan"
    Public Const VERSION1 As String = "Version1"
    Public Const COLOR_HIGHLIGHT As Short = 13
    Public Const COLOR_WINDOW As Short = 5
    Public Const ADVANCED_FORM_HEIGHT As Short = 4300
    Public Const NORMAL_FORM_HEIGHT As Short = 5000
    Public Const NORMAL_FORM_WIDTH As Short = 2985
    Public Const VOLTAGE_RANGE As Short = 10
    Public Const LAST_FRAM_LOCATION As Short = 1804

    Private IniFilename As String
    Private IniSection As String
    Private KeyName As String
    Private KeyValue As String
    Private KeySize As Integer
    Private TimeZoneAdj As Integer
    Private TZI As TIME_ZONE_INFORMATION

    ''' <summary>
    ''' Possible return codes of GetTimeZoneInformation; TIME_ZONE_ID_INVALID is the failure result.
    ''' </summary>
    Public Const TIME_ZONE_ID_DAYLIGHT As Short = 2
    Public Const TIME_ZONE_ID_INVALID As Integer = -1
    Public Const TIME_ZONE_ID_STANDARD As Short = 1
    Public Const TIME_ZONE_ID_UNKNOWN As Short = 0

    ''' <summary>
    ''' The TIME_ZONE_INFORMATION argument is passed ByRef so the native call can fill it in place.
    ''' </summary>
    Public Declare Function GetTimeZoneInformation Lib "kernel32" (ByRef lpTimeZoneInformation As TIME_ZONE_INFORMATION) As Integer
    ''' <summary>
    ''' The A alias selects the ANSI variant. lpReturnedString must already be a string of at least
    ''' nSize characters, because the native call writes into that buffer.
    ''' </summary>
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Public Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Blocks the calling thread; when called from the UI thread, the form does not repaint until
    ''' the wait ends.
    ''' </summary>
    Public Sub Sleep(ByVal dwMilliseconds As Integer)
        System.Threading.Thread.Sleep(dwMilliseconds)
    End Sub

    ''' <summary>
    ''' VB array bounds are inclusive, so Mux and An each hold 17 elements (0 to 16), barray holds
    ''' 101 and dTemp holds one.
    ''' </summary>
    Public Mux(16) As Byte
    Public An(16) As String
    Public barray(100) As Byte
    Public dTemp(0) As Double

    ''' <summary>
    ''' Application.Run returns only after the Calibration form closes.
    ''' </summary>
    Public Sub Main()
        Application.Run(My.Forms.Calibration)
    End Sub

    ''' <summary>
    ''' Returns the number of loop passes taken until sReceiveData contains sDataToSend, or -1 after
    ''' 30000 passes. The limit counts iterations rather than elapsed time.
    ''' </summary>
    Public Function WaitForResponse() As Integer
        bResponseFlag = False
        Dim counter As Integer = 0
        Do While Not bResponseFlag
            counter += 1
            If counter = 30000 Then
                bResponseFlag = True
                Return -1
            End If
            ' A match counts as the reply. After the match it waits 10 ms when iPortType is 1 and
            ' 50 ms otherwise, and the loop then ends on the next check.
            If InStr(sReceiveData, sDataToSend) <> 0 Then
                bResponseFlag = True
                If iPortType = 1 Then
                    Sleep(10)
                Else
                    Sleep(50)
                End If
            End If
            ' DoEvents runs pending UI events on each pass; without it, handlers that update
            ' sReceiveData on the UI thread could not run, and the loop would always time out.
            Application.DoEvents()
        Loop
        Return counter
    End Function

    ''' <summary>
    ''' Eight 16-bit fields in the native SYSTEMTIME order; reordering them would corrupt the
    ''' marshalled data.
    ''' </summary>
    Public Structure SYSTEMTIME
        Public wYear As Short
        Public wMonth As Short
        Public wDayOfWeek As Short
        Public wDay As Short
        Public wHour As Short
        Public wMinute As Short
        Public wSecond As Short
        Public wMilliseconds As Short
    End Structure

    Public Structure TIME_ZONE_INFORMATION
        Public Bias As Integer
        ''' <summary>
        ''' ByValArray with SizeConst 64 places the char array inline in the marshalled structure
        ''' rather than as a pointer.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64), VBFixedString(64)> Public StandardName() As Char
        Public StandardDate As SYSTEMTIME
        Public StandardBias As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64), VBFixedString(64)> Public DaylightName() As Char
        Public DaylightDate As SYSTEMTIME
        Public DaylightBias As Integer
    End Structure

End Module
