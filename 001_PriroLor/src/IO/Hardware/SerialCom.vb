' Wraps a System.IO.Ports.SerialPort as a COM-visible, event-driven connection that opens with
' fixed 8-N-1 framing, writes CRLF-terminated lines and reads whatever characters are waiting.
' Every port access runs under portLock, so Open, Close, Write, Read and the property accessors
' never interleave. While ReadOnDataReceived is True, the port's DataReceived handler calls Read
' automatically; Read strips an optional marker, stores the text as LastRead and raises SerialRead
' on a new thread. Write raises SerialWrite the same way after a successful send, and results are
' logged through an optional logger. Option Compare Text makes string = comparisons
' case-insensitive, including the port-name check in Open.
Option Compare Text

Imports System.IO.Ports
Imports PriroLor.Advance.Authentication
Imports PriroLor.Util.SelnoviaThreading
Imports PriroLor.IO.FileSystem.Logger
Imports PriroLor.IO.FileSystem.Logger.Logger

Namespace IO.Hardware
    ''' <summary>
    ''' This Class provides an event based SerialPort Connection
    ''' </summary>
    <ComClass(SerialCom.ClassId, SerialCom.InterfaceId, SerialCom.EventsId)> _
    Public Class SerialCom
        Implements ILogger

        ''' <summary>
        ''' The three GUIDs feed the ComClass attribute, and ClassId is also passed to the
        ''' authorization check in the constructor.
        ''' </summary>
        Public Const ClassId = "5577f987-6742-4c23-b863-f0a20dbdf319"
        Public Const InterfaceId = "f45ca6eb-9f77-419b-af95-e849668e0918"
        Public Const EventsId = "ef59ea01-5d1d-4c8f-9a33-42ed0b38f0a6"

        ''' <summary>
        ''' One SerialPort instance is created in the constructor and reused across every Open and
        ''' Close; WithEvents lets serialPort_DataReceived handle its DataReceived event.
        ''' </summary>
        Protected WithEvents serialPort As SerialPort = Nothing
        Protected portLock As New Object
        ''' <summary>
        ''' com and baudRate record the settings of the current connection, are used only in log
        ''' messages, and are reset to "" and 0 by Close.
        ''' </summary>
        Protected com As String = ""
        Protected baudRate As Integer = 0
        ''' <summary>
        ''' Defaults to True, so incoming characters are read and raised as events unless a caller
        ''' turns this off and polls Read instead.
        ''' </summary>
        Protected portReadOnData As New Sync(Of Boolean)(True)
        ''' <summary>
        ''' Stays Nothing until the first Read that returns data.
        ''' </summary>
        Protected portLastRead As New Sync(Of String)(Nothing)
        Protected _logger As FileSystem.Logger.Logger = Nothing

        ''' <summary>
        ''' Triggered when string is written to Serial Port
        ''' </summary>
        Public Event SerialWrite(ByVal value As String)

        ''' <summary>
        ''' Triggered when data is received from Serial Port
        ''' </summary>
        Public Event SerialRead(ByVal value As String)


        Public Sub New()
            ' The authorization call runs before the SerialPort is created, and its return value
            ' is not used.
            PrireLia.IsAuthorized(SerialCom.ClassId)

            serialPort = New SerialPort
        End Sub

        Protected _bufToDiscard As String
        ''' <summary>
        ''' Uses the same lock as Read, so a new marker never takes effect partway through a read.
        ''' </summary>
        Public Property BufToDiscard() As String
            Get
                SyncLock portLock
                    Return _bufToDiscard
                End SyncLock
            End Get
            Set(value As String)
                SyncLock portLock
                    _bufToDiscard = value
                End SyncLock
            End Set
        End Property

        Public ReadOnly Property Logger As FileSystem.Logger.Logger Implements ILogger.Logger
            Get
                Return _logger
            End Get
        End Property

        Public Sub SetLogger(logger As FileSystem.Logger.Logger) Implements ILogger.SetLogger
            Me._logger = logger
        End Sub
        ''' <summary>
        ''' Logging is a no-op until SetLogger supplies a logger, so every Log call in the class can
        ''' run without a null check.
        ''' </summary>
        Protected Sub Log(level As LogLevels, [class] As String, message As String, Optional exception As Exception = Nothing)
            If _logger IsNot Nothing Then
                _logger.Log(level, [class], message, exception)
            End If
        End Sub

        ''' <summary>
        ''' Returns a fresh snapshot of the system's serial port names on each call, and Open checks
        ''' against it every time.
        ''' </summary>
        Public Function GetAvailableComPorts() As String()
            Dim availablePorts As New Devices.Ports
            Return availablePorts.SerialPortNames.ToArray
        End Function

        ''' <summary>
        ''' Finds the first WMI device whose name contains the given text, ignoring case, and
        ''' returns the text inside its last parentheses. Returns "" for an empty name, when nothing
        ''' matches, or when WMI fails.
        ''' </summary>
        Public Function FindComByPeripheralName(name As String) As String
            Try
                If (name Is Nothing OrElse name = "") Then
                    Return ""
                End If
                name = name.ToLowerInvariant

                ' The query is limited to Plug and Play entities with one fixed device class GUID.
                Using query As New System.Management.ManagementObjectSearcher("root\cimv2", _
                       "SELECT * FROM Win32_PnPEntity WHERE ClassGuid=""{4d36e978-e325-11ce-bfc1-08002be10318}""")
                    Using found As System.Management.ManagementObjectCollection = query.Get

                        Dim item As System.Management.ManagementObject
                        For Each item In found
                            Dim deviceName As String = CStr(item("Name"))
                            If deviceName.ToLowerInvariant.Contains(name) Then
                                ' InStrRev is 1-based, so using its result as a 0-based Substring
                                ' start skips the "(" itself. For "Dev (COM3)", "(" is at 5 and
                                ' ")" at 10, so Substring(5, 10 - 6) gives "COM3".
                                Dim position As Integer = InStrRev(deviceName, "(")
                                Return deviceName.Substring(position, InStrRev(deviceName, ")") - (position + 1))
                            End If
                        Next
                    End Using
                End Using
            Catch mex As System.Management.ManagementException
                Log(LogLevels.[Error], "SerialCom", "FindComByPeripheralName - An error occurred while querying for WMI data", mex)
            End Try
            Return ""
        End Function
        Protected Overridable ReadOnly Property Connected As Boolean
            Get
                ' Unlocked helper; callers already hold portLock, and the public IsConnected wraps
                ' it in the lock.
                Return serialPort IsNot Nothing AndAlso serialPort.IsOpen
            End Get
        End Property

        Public Overridable ReadOnly Property IsConnected As Boolean
            Get
                SyncLock portLock
                    Return Connected
                End SyncLock
            End Get
        End Property

        Public Overridable ReadOnly Property PortName As String
            Get
                SyncLock portLock
                    If Connected Then
                        Return serialPort.PortName
                    End If
                    Return ""
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Reads return 0 and assignments are dropped while the port is closed, so a timeout must
        ''' be set after Open succeeds.
        ''' </summary>
        Public Overridable Property WriteTimeout As Integer
            Get
                SyncLock portLock
                    If Connected Then
                        Return serialPort.WriteTimeout
                    End If
                    Return 0
                End SyncLock
            End Get
            Set(ByVal Value As Integer)
                SyncLock portLock
                    If Connected Then
                        serialPort.WriteTimeout = Value
                    End If
                End SyncLock
            End Set
        End Property

        Public Overridable Property ReadTimeout As Integer
            Get
                SyncLock portLock
                    If Connected Then
                        Return serialPort.ReadTimeout
                    End If
                    Return 0
                End SyncLock
            End Get
            Set(ByVal Value As Integer)
                SyncLock portLock
                    If Connected Then
                        serialPort.ReadTimeout = Value
                    End If
                End SyncLock
            End Set
        End Property

        ''' <summary>
        ''' The handshake integer is cast directly to the Handshake enum without a range check.
        ''' Returns False if the name is Nothing or not among the current ports.
        ''' </summary>
        Public Overridable Function Open(ByVal com As String, ByVal baudRate As Integer, Optional handshake As Integer = 2) As Boolean
            SyncLock portLock
                If com Is Nothing OrElse Not GetAvailableComPorts().Contains(com) Then
                    Return False
                End If
                If Connected Then
                    ' An already-open port is never reconfigured. The result is True only if it is
                    ' already on the same port and baud rate, so reopening with different settings
                    ' requires Close first.
                    Return serialPort.PortName = com AndAlso serialPort.BaudRate = baudRate
                End If
                With serialPort
                    .PortName = com
                    .BaudRate = baudRate
                    .Parity = Parity.None
                    .DataBits = 8
                    .StopBits = StopBits.One
                    .Handshake = CType(handshake, System.IO.Ports.Handshake)
                    .DtrEnable = True
                    .RtsEnable = True
                    ' WriteLine appends this CRLF to each value sent by Write.
                    .NewLine = vbCrLf
                End With

                Try
                    serialPort.Open()
                    ' com and baudRate are recorded only after Open succeeds. On failure the
                    ' exception is logged, and the method falls through to return the actual
                    ' connection state.
                    Me.com = com
                    Me.baudRate = baudRate
                    Log(LogLevels.Information, "SerialCom", "Open " & com & " " & baudRate & " - Connected: " & Connected)
                Catch ex As Exception
                    Log(LogLevels.[Error], "SerialCom", "Open " & com & " " & baudRate, ex)
                End Try

                Return Connected
            End SyncLock
        End Function

        ''' <summary>
        ''' Closing a port that is not open counts as success.
        ''' </summary>
        Public Overridable Function Close() As Boolean
            SyncLock portLock
                If Not Connected Then
                    Return True
                End If

                Try
                    serialPort.Close()
                    Log(LogLevels.Information, "SerialCom", "Close " & com & " " & baudRate & " - Connected: " & Connected)
                Catch ex As Exception
                    Log(LogLevels.[Error], "SerialCom", "Close " & com & " " & baudRate, ex)
                End Try
                ' The connection settings are cleared even if Close threw, and the return value
                ' reports whether the port is actually closed.
                com = ""
                baudRate = 0

                Return Not Connected
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns False when the port is closed or WriteLine throws. After a successful send it
        ''' returns True even if the event thread cannot be started.
        ''' </summary>
        Public Overridable Function Write(ByVal value As String) As Boolean
            SyncLock portLock
                If Connected Then
                    Try
                        serialPort.WriteLine(value)
                        Log(LogLevels.Information, "SerialCom", "Write " & com & " " & baudRate & " - Value: " & value)
                    Catch ex As Exception
                        Log(LogLevels.[Error], "SerialCom", "Write " & com & " " & baudRate & " - Value: " & value, ex)
                        Return False
                    End Try

                    Try
                        ' SerialWrite is raised on a new thread, so handlers run outside portLock
                        ' and cannot block the writer. With several writes, the order of their
                        ' events is not fixed.
                        Dim threadStart As New Threading.ParameterizedThreadStart(Sub(v) WriteCallback(CStr(v)))
                        Dim callbackThread As New Threading.Thread(threadStart)
                        callbackThread.Start(value)
                    Catch ex As Exception
                        Log(LogLevels.Critical, "SerialCom", "Write - New Thread" & com & " " & baudRate & " - Value: " & value, ex)
                    End Try
                    Return True
                End If
                Return False
            End SyncLock
        End Function
        Protected Overridable Sub WriteCallback(ByVal value As String)
            Try
                ' A COMException from a handler is dropped without logging, while any other
                ' exception is logged as Critical. Neither reaches the caller.
                WriteEvent(value)
            Catch comex As System.Runtime.InteropServices.COMException
            Catch ex As Exception
                Log(LogLevels.Critical, "SerialCom", "WriteCallback Event", ex)
            End Try
        End Sub
        Protected Sub WriteEvent(ByVal value As String)
            RaiseEvent SerialWrite(value)
        End Sub

        Public Overridable Property ReadOnDataReceived() As Boolean
            Get
                Return portReadOnData.ItemSync
            End Get
            Set(value As Boolean)
                portReadOnData.ItemSync = value
            End Set
        End Property
        Protected Sub serialPort_DataReceived(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs) Handles serialPort.DataReceived
            ' Only character arrivals trigger a read, not end-of-file events, and only while
            ' automatic reading is on.
            If e.EventType = SerialData.Chars AndAlso portReadOnData.ItemSync Then
                ReadDataReceived()
            End If
        End Sub
        Protected Overridable Sub ReadDataReceived()
            Read()
        End Sub
        ''' <summary>
        ''' Reads all waiting characters under the lock; logging, storing LastRead and raising the
        ''' event happen after the lock is released. Returns Nothing when the port is closed, empty,
        ''' or the read throws.
        ''' </summary>
        Public Overridable Function Read() As String
            Dim readValue As String = Nothing
            SyncLock portLock
                If Connected AndAlso serialPort.BytesToRead > 0 Then
                    Try
                        readValue = serialPort.ReadExisting
                        If (_bufToDiscard IsNot Nothing AndAlso _bufToDiscard.Length > 0) Then
                            Dim readClean As String = readValue
                            ' A marker at the start is cut off and the scan repeats; a marker
                            ' anywhere else truncates the text there. With marker "OK",
                            ' "OKabcOKdef" becomes "abcOKdef", then "abc".
                            While (readClean.Contains(_bufToDiscard))
                                If (readClean.IndexOf(_bufToDiscard) = 0) Then
                                    readClean = readClean.Substring(readClean.IndexOf(_bufToDiscard) + _bufToDiscard.Length)
                                Else
                                    readClean = readClean.Substring(0, readClean.IndexOf(_bufToDiscard))
                                End If
                            End While
                            readValue = readClean
                        End If
                    Catch ex As Exception
                        Log(LogLevels.[Error], "SerialCom", "Read " & com & " " & baudRate, ex)
                    End Try
                End If
            End SyncLock
            ' An empty string after stripping is still stored and raised, because only Nothing is
            ' skipped.
            If readValue IsNot Nothing Then
                Log(LogLevels.Information, "SerialCom", "Read " & com & " " & baudRate & " - Value: " & readValue)
                portLastRead.ItemSync = readValue
                Try
                    ' Like Write, each read raises SerialRead on its own thread, so events from
                    ' rapid reads may arrive out of order.
                    Dim threadStart As New Threading.ParameterizedThreadStart(Sub(v) ReadCallback(CStr(v)))
                    Dim callbackThread As New Threading.Thread(threadStart)
                    callbackThread.Start(readValue)
                Catch ex As Exception
                    Log(LogLevels.Critical, "SerialCom", "ReadEvent - New Thread" & com & " " & baudRate & " - Value: " & readValue, ex)
                End Try
            End If
            Return readValue
        End Function
        Protected Overridable Sub ReadCallback(ByVal value As String)
            Try
                ReadEvent(value)
            Catch comex As System.Runtime.InteropServices.COMException
            Catch ex As Exception
                Log(LogLevels.Critical, "SerialCom", "ReadCallback Event", ex)
            End Try
        End Sub
        Protected Sub ReadEvent(ByVal value As String)
            RaiseEvent SerialRead(value)
        End Sub

        ''' <summary>
        ''' Keeps the value even after Close, until the next read that returns data replaces it.
        ''' </summary>
        Public Overridable ReadOnly Property LastRead As String
            Get
                Return portLastRead.ItemSync
            End Get
        End Property
    End Class
End Namespace
