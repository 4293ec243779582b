' Two contracts for instrument links: IConnection is the public face for connecting and for
' timeouts and model, while the Friend IConnectionIO adds the byte-level read, write and
' pending-count calls that UsbConnection also implements.
Option Compare Text
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Management

Public Interface IConnection
    Property ReadTimeout() As Integer
    Property WriteTimeout() As Integer
    Sub Connect()
    Sub Disconnect()

    ReadOnly Property IsConnected() As Boolean

    ReadOnly Property Model() As String

End Interface

Friend Interface IConnectionIO
    Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal size As Integer) As Integer
    Function Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal size As Integer) As Integer

    ReadOnly Property Available() As Integer

End Interface

Friend Delegate Sub NewDataEventHandler(ByVal sender As Object, ByVal e As System.EventArgs)
