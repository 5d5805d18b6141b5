' Holds one snapshot of a roulette device's state as plain get/set properties over protected
' fields, plus a few read-only properties computed from them. The field defaults (-1, 255,
' Nothing, False) stand for values not read yet, and the computed properties rely on them; for
' example, only encoder results up to 36 count as read. The JsonObject attribute uses opt-out
' serialization, so every public property is serialized except the computed ones marked
' JsonIgnore. Clone builds its copy through the serialization extension imported from
' Util.Extensions. Instances are not exposed to COM.
Imports Newtonsoft.Json
Imports PriroLor.Util.Extensions

Namespace IO.Hardware.Roulette
<System.Runtime.InteropServices.ComVisible(False), JsonObject(MemberSerialization.OptOut)> Public Class RouletteStatus

    Public Const ClassId As String = "0e002315-7da1-4d30-993c-1ba453bba6b0"
    Public Const InterfaceId As String = "42152d69-cf27-4b4c-8838-c43479263f0e"
    Public Const EventsId As String = "e0983ef7-24ea-4f08-9477-9887f864aa7f"

    Public Sub New()
        ' Every construction runs the authorization check keyed by ClassId; no result of it is
        ' read here.
        PriroLor.Advance.Authentication.PrireLia.IsAuthorized(ClassId)

    End Sub

    Protected _comPort As String = ""
    Protected _deviceAddress As Byte = 0
    Protected _versione As String = "0.0"
    Protected _serialNumber As String = "000000"
    ''' <summary>
    ''' Nullable so that a time never stored differs from any real time; see LastReadTime for how
    ''' that difference is lost on read.
    ''' </summary>
    Protected _lastReadTime As Date? = Nothing

    ''' <summary>
    ''' -1 marks a threshold not yet known; the properties return it unchanged, so callers must test
    ''' for it themselves.
    ''' </summary>
    Protected _sogliaTilt As Short = -1
    Protected _sogliaBolla As Short = -1

    ' Stato motori
    Protected _motoreLancioAttivo As Boolean? = Nothing
    ''' <summary>
    ''' Like the launch-motor flag above, Nothing here means the state is unknown rather than off;
    ''' VelocitaRotazionePiatto passes that unknown through.
    ''' </summary>
    Protected _motoreRecuperoAttivo As Boolean? = Nothing
    Protected _motorePiattoAttivo As Boolean? = Nothing
    Protected _pwmMotorePiatto As Byte? = Nothing
    Protected _rotazionePiattoOraria As Boolean? = Nothing
    ''' <summary>
    ''' -1 until a stepper position is stored.
    ''' </summary>
    Protected _posizionePassoPasso As Short = -1

    ' Stato illuminazione
    Protected _pwmLedPiatto As Byte? = Nothing
    Protected _ledPulsanteAcceso As Boolean? = Nothing
    Protected _ledStatoAcceso As Boolean? = Nothing

    ' Stato letture
    Protected _letturaEffettuata As Boolean = False

    Protected _statiLetti As Boolean = False

    ''' <summary>
    ''' Unlike the nullable motor and light states, sensor flags start False, so a sensor never read
    ''' and one reading False look the same.
    ''' </summary>
    Protected _sensoreStatoPallina1 As Boolean = False 'ZC
    Protected _sensoreStatoPallina2 As Boolean = False 'ZP
    Protected _sensoreStatoPallina3 As Boolean = False 'Z7
    Protected _sensorePallinaInCameraDiLancio As Boolean = False
    Protected _sensoreStatoAzzeramento1 As Boolean = False 'OC
    Protected _sensoreStatoAzzeramento2 As Boolean = False 'OP
    Protected _sensoreStatoAzzeramento3 As Boolean = False 'O7
    Protected _sensoreStatoEncoder1 As Boolean = False 'DC
    Protected _sensoreStatoEncoder2 As Boolean = False 'DP
    Protected _sensoreStatoEncoder3 As Boolean = False 'D7
    Protected _sensoreTilt As Boolean = False
    Protected _sensorePistoneLancioOk As Boolean = False
    Protected _sensoreSollevamentoPiattoOk As Boolean = False
    Protected _sensoreZeroPassoPasso As Boolean = False

    ''' <summary>
    ''' Raw encoder values keep 255 until stored; the encoder checks below look only at the
    ''' Risultato fields, not at these.
    ''' </summary>
    Protected _valoreEncoder1 As Byte = 255 'EC
    Protected _valoreEncoder2 As Byte = 255 'EP
    Protected _valoreEncoder3 As Byte = 255 'E7
    Protected _risultatoEncoder1 As Byte = 255
    Protected _risultatoEncoder2 As Byte = 255
    Protected _risultatoEncoder3 As Byte = 255
    ''' <summary>
    ''' -1 until an accelerometer reading is stored.
    ''' </summary>
    Protected _valoreAccelerometroX As Short = -1 'XA
    Protected _valoreAccelerometroY As Short = -1 'YA

    Protected _pulsantePremuto As Boolean = False 'SN(ON) o SF(OFF)
    ''' <summary>
    ''' Raw positions; NumeroLetturaLibera and NumeroLetturaCriptata map them through
    ''' Roulette.NumeroDaPosizione_ on every access.
    ''' </summary>
    Protected _valoreLetturaLibera As Byte = 255 'CP
    Protected _valoreLetturaCriptata As Byte = 255 'CC

    'property and methods declarations

    Public Function Clone() As RouletteStatus
        ' Every JsonIgnore property is computed from serialized properties, so a copy made through
        ' JSON still reports the same computed values.
        Return Me.DeepCopyBySerialization(Of RouletteStatus)()
    End Function

    Public Property ComPort As String
        Get
            Return _comPort
        End Get
        Set(value As String)
            _comPort = value
        End Set
    End Property
    Public Property DeviceAddress As Byte
        Get
            Return _deviceAddress
        End Get
        Set(value As Byte)
            _deviceAddress = value
        End Set
    End Property
    Public Property Versione As String
        Get
            Return _versione
        End Get
        Set(value As String)
            _versione = value
        End Set
    End Property
    Public Property SerialNumber As String
        Get
            Return _serialNumber
        End Get
        Set(value As String)
            _serialNumber = value
        End Set
    End Property
    Public Property LastReadTime As Date
        Get
            ' When no time was stored this returns the default Date (Date.MinValue), so callers
            ' cannot tell "never read" from that value. The setter always stores a value, so once
            ' set the time cannot return to unset through this property.
            If _lastReadTime.HasValue Then
                Return _lastReadTime.Value
            Else
                Return Nothing
            End If
        End Get
        Set(value As Date)
            _lastReadTime = value
        End Set
    End Property

    Public Property SogliaTilt As Short
        Get
            Return _sogliaTilt
        End Get
        Set(value As Short)
            _sogliaTilt = value
        End Set
    End Property

    Public Property SogliaBolla As Short
        Get
            Return _sogliaBolla
        End Get
        Set(value As Short)
            _sogliaBolla = value
        End Set
    End Property

    Public Property MotoreLancioAttivo As Boolean?
        Get
            Return _motoreLancioAttivo
        End Get
        Set(value As Boolean?)
            _motoreLancioAttivo = value
        End Set
    End Property

    Public Property MotoreRecuperoAttivo As Boolean?
        Get
            Return _motoreRecuperoAttivo
        End Get
        Set(value As Boolean?)
            _motoreRecuperoAttivo = value
        End Set
    End Property

    Public Property MotorePiattoAttivo As Boolean?
        Get
            Return _motorePiattoAttivo
        End Get
        Set(value As Boolean?)
            _motorePiattoAttivo = value
        End Set
    End Property

    Public Property PwmMotorePiatto As Byte?
        Get
            Return _pwmMotorePiatto
        End Get
        Set(value As Byte?)
            _pwmMotorePiatto = value
        End Set
    End Property

    Public Property RotazionePiattoOraria As Boolean?
        Get
            Return _rotazionePiattoOraria
        End Get
        Set(value As Boolean?)
            _rotazionePiattoOraria = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing when either the motor flag or the PWM is unknown; otherwise the PWM when the motor
    ''' is active, and 0 when it is not. Example: active True with PWM 120 gives 120, active False
    ''' with PWM 120 gives 0, and active True with PWM unknown gives Nothing.
    ''' </summary>
    <JsonIgnore> Public ReadOnly Property VelocitaRotazionePiatto As Byte?
        Get
            If Not MotorePiattoAttivo.HasValue OrElse Not PwmMotorePiatto.HasValue Then
                Return Nothing
            ElseIf MotorePiattoAttivo Then
                Return PwmMotorePiatto
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Follows VelocitaRotazionePiatto: Nothing stays Nothing, otherwise the result is True only
    ''' for a speed above 0. An active motor with PWM 0 therefore reports False.
    ''' </summary>
    <JsonIgnore> Public ReadOnly Property PiattoInRotazione As Boolean?
        Get
            If Not VelocitaRotazionePiatto.HasValue Then
                Return Nothing
            Else
                Return VelocitaRotazionePiatto > 0
            End If
        End Get
    End Property

    Public Property PosizionePassoPasso As Short
        Get
            Return _posizionePassoPasso
        End Get
        Set(value As Short)
            _posizionePassoPasso = value
        End Set
    End Property

    Public Property PwmLedPiatto As Byte?
        Get
            Return _pwmLedPiatto
        End Get
        Set(value As Byte?)
            _pwmLedPiatto = value
        End Set
    End Property

    Public Property LedPulsanteAcceso As Boolean?
        Get
            Return _ledPulsanteAcceso
        End Get
        Set(value As Boolean?)
            _ledPulsanteAcceso = value
        End Set
    End Property

    Public Property LedStatoAcceso As Boolean?
        Get
            Return _ledStatoAcceso
        End Get
        Set(value As Boolean?)
            _ledStatoAcceso = value
        End Set
    End Property

    Public Property LetturaEffettuata As Boolean
        Get
            Return _letturaEffettuata
        End Get
        Set(value As Boolean)
            _letturaEffettuata = value
        End Set
    End Property
    Public Property StatiLetti As Boolean
        Get
            Return _statiLetti
        End Get
        Set(value As Boolean)
            _statiLetti = value
        End Set
    End Property

    Public Property SensoreStatoPallina1 As Boolean
        Get
            Return _sensoreStatoPallina1
        End Get
        Set(value As Boolean)
            _sensoreStatoPallina1 = value
        End Set
    End Property
    Public Property SensoreStatoPallina2 As Boolean
        Get
            Return _sensoreStatoPallina2
        End Get
        Set(value As Boolean)
            _sensoreStatoPallina2 = value
        End Set
    End Property
    Public Property SensoreStatoPallina3 As Boolean
        Get
            Return _sensoreStatoPallina3
        End Get
        Set(value As Boolean)
            _sensoreStatoPallina3 = value
        End Set
    End Property
    Public Property SensorePallinaInCameraDiLancio As Boolean
        Get
            Return _sensorePallinaInCameraDiLancio
        End Get
        Set(value As Boolean)
            _sensorePallinaInCameraDiLancio = value
        End Set
    End Property
    Public Property SensoreStatoAzzeramento1 As Boolean
        Get
            Return _sensoreStatoAzzeramento1
        End Get
        Set(value As Boolean)
            _sensoreStatoAzzeramento1 = value
        End Set
    End Property
    Public Property SensoreStatoAzzeramento2 As Boolean
        Get
            Return _sensoreStatoAzzeramento2
        End Get
        Set(value As Boolean)
            _sensoreStatoAzzeramento2 = value
        End Set
    End Property
    Public Property SensoreStatoAzzeramento3 As Boolean
        Get
            Return _sensoreStatoAzzeramento3
        End Get
        Set(value As Boolean)
            _sensoreStatoAzzeramento3 = value
        End Set
    End Property
    Public Property SensoreStatoEncoder1 As Boolean
        Get
            Return _sensoreStatoEncoder1
        End Get
        Set(value As Boolean)
            _sensoreStatoEncoder1 = value
        End Set
    End Property
    Public Property SensoreStatoEncoder2 As Boolean
        Get
            Return _sensoreStatoEncoder2
        End Get
        Set(value As Boolean)
            _sensoreStatoEncoder2 = value
        End Set
    End Property
    Public Property SensoreStatoEncoder3 As Boolean
        Get
            Return _sensoreStatoEncoder3
        End Get
        Set(value As Boolean)
            _sensoreStatoEncoder3 = value
        End Set
    End Property
    Public Property SensoreTilt As Boolean
        Get
            Return _sensoreTilt
        End Get
        Set(value As Boolean)
            _sensoreTilt = value
        End Set
    End Property
    Public Property SensorePistoneLancioOk As Boolean
        Get
            Return _sensorePistoneLancioOk
        End Get
        Set(value As Boolean)
            _sensorePistoneLancioOk = value
        End Set
    End Property
    Public Property SensoreSollevamentoPiattoOk As Boolean
        Get
            Return _sensoreSollevamentoPiattoOk
        End Get
        Set(value As Boolean)
            _sensoreSollevamentoPiattoOk = value
        End Set
    End Property
    Public Property SensoreZeroPassoPasso As Boolean
        Get
            Return _sensoreZeroPassoPasso
        End Get
        Set(value As Boolean)
            _sensoreZeroPassoPasso = value
        End Set
    End Property

    Public Property ValoreEncoder1 As Byte
        Get
            Return _valoreEncoder1
        End Get
        Set(value As Byte)
            _valoreEncoder1 = value
        End Set
    End Property
    Public Property ValoreEncoder2 As Byte 'EP
        Get
            Return _valoreEncoder2
        End Get
        Set(value As Byte)
            _valoreEncoder2 = value
        End Set
    End Property
    Public Property ValoreEncoder3 As Byte
        Get
            Return _valoreEncoder3
        End Get
        Set(value As Byte)
            _valoreEncoder3 = value
        End Set
    End Property
    Public Property RisultatoEncoder1 As Byte
        Get
            Return _risultatoEncoder1
        End Get
        Set(value As Byte)
            _risultatoEncoder1 = value
        End Set
    End Property
    Public Property RisultatoEncoder2 As Byte
        Get
            Return _risultatoEncoder2
        End Get
        Set(value As Byte)
            _risultatoEncoder2 = value
        End Set
    End Property
    Public Property RisultatoEncoder3 As Byte
        Get
            Return _risultatoEncoder3
        End Get
        Set(value As Byte)
            _risultatoEncoder3 = value
        End Set
    End Property
    <JsonIgnore> Public ReadOnly Property AlmenoUnEncoderLetto As Boolean
        Get
            ' A result counts as read when it is 0 to 36, which the 255 default fails. Example:
            ' 255, 17, 255 gives True.
            Return RisultatoEncoder1 <= 36 Or
                RisultatoEncoder2 <= 36 Or
                RisultatoEncoder3 <= 36
        End Get
    End Property
    <JsonIgnore> Public ReadOnly Property AlmenoDueEncoderLettiUguali As Boolean
        Get
            ' True when some pair matches and the first of that pair is 0 to 36, which makes both
            ' valid. The range test stops the defaults from matching: 255, 255, 255 gives False,
            ' while 5, 255, 5 gives True through the first and third.
            Return ((RisultatoEncoder1 <= 36 And RisultatoEncoder1 = RisultatoEncoder2) Or
                (RisultatoEncoder1 <= 36 And RisultatoEncoder1 = RisultatoEncoder3) Or
                (RisultatoEncoder2 <= 36 And RisultatoEncoder2 = RisultatoEncoder3))
        End Get
    End Property
    <JsonIgnore> Public ReadOnly Property TuttiEncoderLettiUguali As Boolean
        Get
            ' Needs all three to hold the same valid result: 12, 12, 12 gives True, and 12, 12,
            ' 255 gives False.
            Return RisultatoEncoder1 <= 36 And
                RisultatoEncoder1 = RisultatoEncoder2 And
                RisultatoEncoder1 = RisultatoEncoder3
        End Get
    End Property

    Public Property ValoreAccelerometroX As Short
        Get
            Return _valoreAccelerometroX
        End Get
        Set(value As Short)
            _valoreAccelerometroX = value
        End Set
    End Property
    Public Property ValoreAccelerometroY As Short
        Get
            Return _valoreAccelerometroY
        End Get
        Set(value As Short)
            _valoreAccelerometroY = value
        End Set
    End Property
    Public Property PulsantePremuto As Boolean
        Get
            Return _pulsantePremuto
        End Get
        Set(value As Boolean)
            _pulsantePremuto = value
        End Set
    End Property

    Public Property ValoreLetturaLibera As Byte
        Get
            Return _valoreLetturaLibera
        End Get
        Set(value As Byte)
            _valoreLetturaLibera = value
        End Set
    End Property
    Public Property ValoreLetturaCriptata As Byte
        Get
            Return _valoreLetturaCriptata
        End Get
        Set(value As Byte)
            _valoreLetturaCriptata = value
        End Set
    End Property
    <JsonIgnore> Public ReadOnly Property NumeroLetturaLibera As Byte
        Get
            ' Computed on each access and never serialized; what the 255 default maps to depends
            ' on Roulette.NumeroDaPosizione_.
            Return Roulette.NumeroDaPosizione_(ValoreLetturaLibera)
        End Get
    End Property
    <JsonIgnore> Public ReadOnly Property NumeroLetturaCriptata As Byte
        Get
            Return Roulette.NumeroDaPosizione_(ValoreLetturaCriptata)
        End Get
    End Property
End Class
End Namespace
