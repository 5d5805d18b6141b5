' Drives a barcode scanner over the serial link inherited from SerialCom, supporting two scanner
' models that take different command framings. Open finds the port by peripheral name, trying the
' first model before the second, and records which one matched. The command methods then pick
' their framing from that recorded name. SetGoodReadDelay waits for ReadCallback to clear a shared
' flag when a DLYGRD reply arrives, and it caches the confirmed delay. Option Compare Text makes =
' and <> on strings ignore case here, but it does not affect Contains or StartsWith.
Option Compare Text

Imports System.Threading
Imports PriroLor.Util.SelnoviaThreading

Namespace IO.Hardware.Scanner
<ComClass(ScannerN5600.ClassId, ScannerN5600.InterfaceId, ScannerN5600.EventsId)> Public Class ScannerN5600
    Inherits SerialCom

    Public Const ClassId As String = "232080c5-c8cc-4e39-ac91-a4789cc626d0"
    Public Const InterfaceId As String = "fb67d2bc-886e-48c9-902c-ed46bde4daa3"
    Public Const EventsId As String = "6f3ba7d7-a8ac-44cd-9900-524e8328c437"

    Protected Const BAUD_RATE = 115200
    Protected Const PERIPHERAL_NAME_HONEYWELL = "HONEYWELL N5600"
    Protected Const PERIPHERAL_NAME_NEWLAND = "NEWLAND NLS-EM2037V4"
    Protected Const READ_TIMEOUT As Integer = 1000

    Public Sub New()
        ' Nothing means no delay has been confirmed yet, so the first SetGoodReadDelay always
        ' sends its command.
        _goodReadDelay = New Sync(Of N5600DelayType?)(Nothing)
        WaitSetGoodRead = New Sync(Of Boolean)(False)
        PriroLor.Advance.Authentication.PrireLia.IsAuthorized(ClassId)

    End Sub

    Public Enum N5600DelayType As UInt16
        ''' <summary>
        ''' These values are concatenated as numbers into the command, so ShortDelay sends
        ''' "DLYGRD500.".
        ''' </summary>
        NoDelay = 0
        ShortDelay = 500
        MediumDelay = 1000
        LongDelay = 1500
    End Enum

    Private WaitSetGoodRead As Sync(Of Boolean)

    Private _peripheralName As String = PERIPHERAL_NAME_HONEYWELL
    Public Property PeripheralName As String
        Get
            Return _peripheralName
        End Get
        Set(value As String)
            _peripheralName = value
        End Set
    End Property

    Public ReadOnly Property SerialCom As SerialCom
        Get
            Return Me
        End Get
    End Property

    Public Overloads Function Open() As Boolean
        Dim comPort As String = FindMyCom()
        ' A Nothing or empty port from FindMyCom gives False without any attempt to open.
        If comPort IsNot Nothing AndAlso comPort <> "" AndAlso Open(comPort) Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Overloads Function Open(com As String) As Boolean
        Return MyBase.Open(com, BAUD_RATE)
    End Function

    Protected _goodReadDelay As Sync(Of N5600DelayType?)
    Public ReadOnly Property GoodReadDelay As N5600DelayType
        Get
            SyncLock _goodReadDelay.Lock
                If _goodReadDelay.Item.HasValue Then
                    Return _goodReadDelay.Item.Value
                Else
                    ' Before any delay is confirmed this returns NoDelay (0), the same as a
                    ' confirmed NoDelay.
                    Return Nothing
                End If
            End SyncLock
        End Get
    End Property

    Public Overridable Function FindMyCom() As String
        Dim foundCom As String = ""
        ' _peripheralName changes only on a match, so when neither model is found this returns ""
        ' and the previous name stays.
        foundCom = FindComByPeripheralName(PERIPHERAL_NAME_HONEYWELL)
        If foundCom <> "" Then
            _peripheralName = PERIPHERAL_NAME_HONEYWELL
        Else
            foundCom = FindComByPeripheralName(PERIPHERAL_NAME_NEWLAND)
            If foundCom <> "" Then
                _peripheralName = PERIPHERAL_NAME_NEWLAND
            End If
        End If
        Return foundCom
    End Function
    Public Overridable Function WriteCommand(value As String, Optional cmd As String = "M") As Boolean
        ' Contains ignores Option Compare Text, hence the ToUpper; any name containing the first
        ' model's string uses this framing.
        If _peripheralName.ToUpper.Contains(PERIPHERAL_NAME_HONEYWELL) Then
            'per ricevere la risposta
            Return MyBase.Write(Chr(22) & Trim(cmd) & Chr(13) & Trim(value))
        Else
            Dim r As String = Chr(126) & Chr(1) & Chr(48) & Chr(48) & Chr(48) & Chr(48) & Chr(35)  'added 48 to value (in esadecimale e' 30)
            r &= cmd.Trim 'BEGT1.value'
            r &= Chr(59) & Chr(3)
            'il comando deve finire con 59 03 che sarebbero ;CTRL-C
            BufToDiscard = ChrW(2) & ChrW(1) & "0000#" & cmd.Trim & ChrW(6) & ";" & ChrW(3)
            Return MyBase.Write(r)
        End If
    End Function

    Public Overridable Function StartReading() As Boolean
        If _peripheralName.ToUpper.Contains(PERIPHERAL_NAME_HONEYWELL) Then
            Return WriteCommand("", "T")
        Else
            Return WriteCommand("", "SCNTRG1")
        End If
    End Function
    Public Overridable Function StopReading() As Boolean
        If _peripheralName.ToUpper.Contains(PERIPHERAL_NAME_HONEYWELL) Then
            Return WriteCommand("", "U")
        Else
            Return WriteCommand("", "SCNTRG0")
        End If
    End Function
    Public Overridable Function SetGoodReadDelay(delay As N5600DelayType) As Boolean
        ' Only the first model is sent a command; for the other model this returns True without
        ' sending or caching anything.
        If _peripheralName.ToUpper.Contains(PERIPHERAL_NAME_HONEYWELL) Then
            SyncLock _goodReadDelay.Lock
                If _goodReadDelay.Item.HasValue Then
                    If _goodReadDelay.Item.Value = delay Then
                        Return True
                    End If
                End If
                ' The flag is raised before writing, so a reply that arrives right after the write
                ' still finds it True and clears it.
                WaitSetGoodRead.ItemSync = True
                If _peripheralName.ToUpper.Contains(PERIPHERAL_NAME_HONEYWELL) Then
                    If Not WriteCommand("DLYGRD" & delay & ".") Then
                        WaitSetGoodRead.ItemSync = False
                        Return False
                    End If
                Else
                    If Not WriteCommand("GRDDUR" & delay) Then
                        WaitSetGoodRead.ItemSync = False
                        Return False
                    End If
                End If
                ' Polls every 10 ms for up to READ_TIMEOUT (1000 ms) while the delay lock stays
                ' held, so GoodReadDelay readers wait for the outcome; a timeout leaves the cached
                ' delay unchanged.
                Dim dataora As Date = Now.AddMilliseconds(READ_TIMEOUT)
                While WaitSetGoodRead.ItemSync
                    If Now > dataora Then
                        WaitSetGoodRead.ItemSync = False
                        Return False
                    Else
                        Thread.Sleep(10)
                    End If
                End While
                _goodReadDelay.Item = delay
                Return True
            End SyncLock
        Else
            Return True
        End If
    End Function

    Protected Overrides Sub ReadCallback(value As String)
        ' Any line beginning with DLYGRD releases the wait in SetGoodReadDelay, and every line
        ' still goes on to the base handler.
        If value.StartsWith("DLYGRD") Then
            WaitSetGoodRead.ItemSync = False
        End If
        MyBase.ReadCallback(value)
    End Sub
End Class
End Namespace
