' Wraps a SerialPort as an instrument connection. The constructor fixes the model, 500 ms timeouts
' and a CR line ending. The Port must be set before Connect, which opens at 115200 baud and
' forwards DataReceived through OnNewData as the NewData event. Disconnect removes that forwarding
' and closes the port.
Option Compare Text
Option Explicit On
Option Strict On
Option Infer Off

Imports System.IO.Ports

Public Class UsbConnection
    Implements IConnection
    Implements IConnectionIO

    ''' <summary>
    ''' Discovery compares this against an uppercased registry string with the case-sensitive
    ''' Contains, so it must stay uppercase.
    ''' </summary>
    Friend Const VID_Pribero_S As String = "VID_0683"

    ''' <summary>
    ''' WithEvents allows the Handles clause below; Connect also attaches OnNewData with AddHandler.
    ''' </summary>
    Protected Friend WithEvents _SerialPort As SerialPort

    Dim _Manufacturer As String
    Dim _Model As String
    Dim _Series As String

    ''' <summary>
    ''' Private, so every instance must be given a model name.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal model As String)
        MyBase.New()
        Me._Model = model
        Me._SerialPort = New SerialPort
        Me._SerialPort.ReadTimeout = 500
        Me._SerialPort.WriteTimeout = 500
        Me._SerialPort.NewLine = ControlChars.Cr
    End Sub

    ''' <summary>
    ''' A value of 0 means infinite: the getter reports InfiniteTimeout as 0, the setter maps 0 to
    ''' InfiniteTimeout, and negative values are ignored. For example, setting -5 keeps 500.
    ''' </summary>
    Public Property ReadTimeout() As Integer Implements IConnection.ReadTimeout
        Get
            If Me._SerialPort.ReadTimeout = SerialPort.InfiniteTimeout Then
                Return 0
            Else
                Return Me._SerialPort.ReadTimeout
            End If
        End Get
        Set(ByVal value As Integer)
            If value = 0 Then
                Me._SerialPort.ReadTimeout = SerialPort.InfiniteTimeout
            ElseIf value > 0 Then
                Me._SerialPort.ReadTimeout = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same mapping as ReadTimeout: 0 means infinite, and negative values leave the current timeout
    ''' unchanged.
    ''' </summary>
    Public Property WriteTimeout() As Integer Implements IConnection.WriteTimeout
        Get
            If Me._SerialPort.WriteTimeout = SerialPort.InfiniteTimeout Then
                Return 0
            Else
                Return Me._SerialPort.WriteTimeout
            End If
        End Get
        Set(ByVal value As Integer)
            If value = 0 Then
                Me._SerialPort.WriteTimeout = SerialPort.InfiniteTimeout
            ElseIf value > 0 Then
                Me._SerialPort.WriteTimeout = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Open fails if Port is unset, invalid or already in use. The handler is attached only after a
    ''' successful Open. A second Connect on an open port throws before adding a duplicate handler.
    ''' </summary>
    Public Sub Connect() Implements IConnection.Connect
        Me._SerialPort.BaudRate = 115200
        Me._SerialPort.Open()
        AddHandler Me._SerialPort.DataReceived, AddressOf Me.OnNewData
    End Sub

    ''' <summary>
    ''' Every exception is swallowed, so callers cannot tell whether the port actually closed.
    ''' </summary>
    Public Sub Disconnect() Implements IConnection.Disconnect
        Try
            RemoveHandler Me._SerialPort.DataReceived, AddressOf Me.OnNewData
            Me._SerialPort.DiscardInBuffer()
            Me._SerialPort.Close()
        Catch ex As Exception
        End Try
    End Sub

    Public ReadOnly Property IsConnected() As Boolean Implements IConnection.IsConnected
        Get
            Return Me._SerialPort.IsOpen
        End Get
    End Property

    Public ReadOnly Property Model() As String Implements IConnection.Model
        Get
            Return Me._Model
        End Get
    End Property

    ''' <summary>
    ''' Returns the count SerialPort.Read reports, which can be less than the requested size. Any
    ''' exception, including a read timeout, yields -1.
    ''' </summary>
    Public Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IConnectionIO.Read
        Try
            size = Me._SerialPort.Read(buffer, offset, size)
        Catch ex As Exception
            size = -1
        End Try
        Return size
    End Function

    ''' <summary>
    ''' Returns the requested size because SerialPort.Write either sends everything or throws.
    ''' Unlike Read, exceptions reach the caller.
    ''' </summary>
    Public Function Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IConnectionIO.Write
        Me._SerialPort.Write(buffer, offset, size)
        Return size
    End Function

    ''' <summary>
    ''' Counts bytes already received into the driver buffer that a Read can take without waiting.
    ''' </summary>
    Public ReadOnly Property Available() As Integer Implements IConnectionIO.Available
        Get
            Return Me._SerialPort.BytesToRead
        End Get
    End Property

    Friend Event NewData As NewDataEventHandler

    ''' <summary>
    ''' Re-raises DataReceived with this connection as sender. SerialPort raises DataReceived on a
    ''' secondary thread, so NewData handlers run there too.
    ''' </summary>
    Protected Overridable Sub OnNewData(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent NewData(Me, e)
    End Sub

    ''' <summary>
    ''' Discovery fills this from the registry PortName value, e.g. COM5. SerialPort refuses a name
    ''' change while the port is open.
    ''' </summary>
    Public Property Port() As String
        Get
            Return Me._SerialPort.PortName
        End Get
        Set(ByVal value As String)
            Me._SerialPort.PortName = value
        End Set
    End Property

    Private Sub _SerialPort_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles _SerialPort.DataReceived
    End Sub
End Class
