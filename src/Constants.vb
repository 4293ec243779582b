Option Compare Text

''' <summary>
''' Holds shared constant values; Friend limits them to this assembly.
''' </summary>
Friend NotInheritable Class Constants
    Public Const Manufacturer As String = "Pribero Instruments, Inc"
    Public Const DEFAULT_DATA_BUFFER_SIZE As Integer = 1000000
    Public Const COMMAND_TIMEOUT As Integer = 10000
End Class
