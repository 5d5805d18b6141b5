Option Compare Text

Imports PriroLor.IO.FileSystem.Logger
Imports PriroLor.Util.Json
Imports PriroLor.Util.SelnoviaThreading
Imports PriroLor.Communication.Net
Imports PriroLor.Communication.Net.Http
Imports Newtonsoft.Json.Linq

Namespace IO.Hardware.Roulette

    <Runtime.InteropServices.ComVisible(False)>
    Public Class RouletteManager
        Inherits Roulette

#Region "Declare"
        ' CONST
        Protected Const UPDATE_STATI_MS As Integer = 10
        Protected Const MIN_STEP_PER_VARIARE_VELOCITA As Byte = 5
        Protected Const ROULETTE_SERVER_PATH As String = "api/roulette/{0}/status/"
        Protected Const DEFAULT_TIMEOUT_STATI_MS As Integer = 10000
        Protected Const DEFAULT_TIMEOUT_RECUPERO_MS As Integer = 30000
        Protected Const DEFAULT_TIMEOUT_LETTURA_MS As Integer = 60000
        Protected Const DEFAULT_ROULETTE_SERVER_URL As String = "http://localhost:12345"
        Protected Const DEFAULT_POST_STATUS_CHANGE As Boolean = False
        Protected Const DEFAULT_MACRO_PARAMETRI_CASUALI As Boolean = False
        Protected Const DEFAULT_MACRO_ROTAZIONE_ORARIA As Boolean = True
        Protected Const DEFAULT_MACRO_POTENZA_LANCIO_MIN As Integer = 0
        Protected Const DEFAULT_MACRO_POTENZA_LANCIO_MAX As Integer = 2000
        Protected Const DEFAULT_MACRO_VELOCITA_LANCIO_MIN As Integer = 180
        Protected Const DEFAULT_MACRO_VELOCITA_LANCIO_MAX As Integer = 255
        Protected Const DEFAULT_MACRO_TEMPO_VELOCITA_LANCIO_MS_MIN As Integer = 1000
        Protected Const DEFAULT_MACRO_TEMPO_VELOCITA_LANCIO_MS_MAX As Integer = 7000
        Protected Const DEFAULT_MACRO_VELOCITA_FINE_MIN As Integer = 25
        Protected Const DEFAULT_MACRO_VELOCITA_FINE_MAX As Integer = 70
        Protected Const DEFAULT_MACRO_TEMPO_VELOCITA_FINE_MS_MIN As Integer = 1000
        Protected Const DEFAULT_MACRO_TEMPO_VELOCITA_FINE_MS_MAX As Integer = 5000
        Protected Const DEFAULT_MACRO_ATTESA_RECUPERO_MS_MIN As Integer = 3000
        Protected Const DEFAULT_MACRO_ATTESA_RECUPERO_MS_MAX As Integer = 15000
        Protected Const DEFAULT_MACRO_LANCIA_PULSANTE As Boolean = False

        ' VAR PRIVATE
        Protected settings As Sync(Of JSettings)
        Protected jsonSetting As Object
        Protected macroStatus As Sync(Of RouletteMacroStatus)
        Protected Class RouletteMacroStatus
            Property Macro As RouletteMacro
            Property IsOn As Boolean
        End Class
        Public Enum RouletteMacro As Byte
            NoMacro = 0
            Boot = 1
            Partita = 2
        End Enum
        Event MacroStart As MacroStartEventHandler
        Public Delegate Sub MacroStartEventHandler(sender As Object, e As RouletteMacroEventArgs)
        Event MacroFinish As MacroFinishEventHandler
        Public Delegate Sub MacroFinishEventHandler(sender As Object, e As RouletteMacroEventArgs)
        Event MacroError As MacroErrorEventHandler
        Public Delegate Sub MacroErrorEventHandler(sender As Object, e As RouletteMacroEventArgs)

        ' VAR PROTECTED
        Protected stati As RouletteStatus = New RouletteStatus
        Protected macroParams As JObj = New JObj
        Protected client As HttpClient = New HttpClient
        Public Class RouletteMacroEventArgs
            Inherits EventArgs
            Protected _macro As RouletteMacro
            Protected _parmas As JObj
            Property Cancel As Boolean
            Public Sub New(macro As RouletteMacro, params As JObj)
                _macro = macro
                _parmas = params
                Cancel = False
            End Sub
            ReadOnly Property Macro As RouletteMacro
                Get
                    Return _macro
                End Get
            End Property
            ReadOnly Property Params As JObj
                Get
                    Return _parmas
                End Get
            End Property
        End Class
#End Region

        ' INITIALIZE
        Public Sub New()
            jsonSetting = New Newtonsoft.Json.JsonSerializerSettings() With _
                { _
                    .DateFormatHandling = Newtonsoft.Json.DateFormatHandling.IsoDateFormat, _
                    .DateTimeZoneHandling = Newtonsoft.Json.DateTimeZoneHandling.Unspecified _
                }
            settings = New Sync(Of JSettings)(Nothing)
            macroStatus = New Sync(Of RouletteMacroStatus)(New RouletteMacroStatus With {.Macro = RouletteMacro.NoMacro, .IsOn = False})
        End Sub

        Public Sub New(settingsDirecory As String)
            Me.New()
            SetSettings(settingsDirecory)
        End Sub

        ' FUNCTION
        Public Overloads Function Connetti() As Boolean
            Return Connetti(ComPort, DeviceAddress, PollingMilliseconds, PortTimeout)
        End Function

        Public Function SetSettings(directory As String) As Boolean

            SyncLock settings.Lock

                With settings

                    ' Salva e discard old settings
                    If .Item IsNot Nothing Then
                        .Item.Save()
                    End If

                    ' Create new settings
                    .Item = New JSettings(directory, Nothing, True)

                    ' Load new settings
                    If Not .Item.Load() Then
                        SetParametriMacroCasualiNoLock()
                    End If

                    ' Cancella vecchio parametro
                    If .Item.JObj("RouletteID").Exist Then
                        .Item.JObj("RouletteID").Delete()
                    End If

                    ' Init parametri mancanti
                    If Not .Item.JObj("ComPort").Exist Then
                        .Item.JObj("ComPort").Set("COM1")
                    End If

                    If Not .Item.JObj("DeviceAddress").Exist Then
                        .Item.JObj("DeviceAddress").Set(1)
                    End If

                    If Not .Item.JObj("TimeoutStati").Exist Then
                        .Item.JObj("TimeoutStati").Set(DEFAULT_TIMEOUT_STATI_MS)
                    End If

                    If Not .Item.JObj("TimeoutRecupero").Exist Then
                        .Item.JObj("TimeoutRecupero").Set(DEFAULT_TIMEOUT_RECUPERO_MS)
                    End If

                    If Not .Item.JObj("TimeoutLettura").Exist Then
                        .Item.JObj("TimeoutLettura").Set(DEFAULT_TIMEOUT_LETTURA_MS)
                    End If

                    If Not .Item.JObj("PortTimeout").Exist Then
                        .Item.JObj("PortTimeout").Set(MyBase.PortTimeout)
                    Else
                        MyBase.PortTimeout = Val(.Item.JObj("PortTimeout").Value)
                    End If

                    If Not .Item.JObj("PollingMilliseconds").Exist Then
                        .Item.JObj("PollingMilliseconds").Set(MyBase.PollingMilliseconds)
                    Else
                        MyBase.PollingMilliseconds = Val(.Item.JObj("PollingMilliseconds").Value)
                    End If

                    If Not .Item.JObj("LetturaOk2Su3Encoder").Exist Then
                        .Item.JObj("LetturaOk2Su3Encoder").Set(MyBase.LetturaOk2Su3Encoder)
                    Else
                        MyBase.LetturaOk2Su3Encoder = Val(.Item.JObj("LetturaOk2Su3Encoder").Value) <> 0
                    End If

                    If Not .Item.JObj("RouletteServerUrl").Exist Then
                        .Item.JObj("RouletteServerUrl").Set(DEFAULT_ROULETTE_SERVER_URL)
                    End If

                    If Not .Item.JObj("PostStatusChange").Exist Then
                        .Item.JObj("PostStatusChange").Set(DEFAULT_POST_STATUS_CHANGE)
                    End If

                    If Not .Item.JObj("Macro")("ParametriCasuali").Exist Then
                        .Item.JObj("Macro")("ParametriCasuali").Set(DEFAULT_MACRO_PARAMETRI_CASUALI)
                    End If

                    If Not .Item.JObj("Macro")("RotazioneOraria").Exist Then
                        .Item.JObj("Macro")("RotazioneOraria").Set(DEFAULT_MACRO_ROTAZIONE_ORARIA)
                    End If

                    If Not .Item.JObj("Macro")("PotenzaLancio").Exist Then
                        .Item.JObj("Macro")("PotenzaLancio").Set(DEFAULT_MACRO_POTENZA_LANCIO_MIN)
                    End If

                    If Not .Item.JObj("Macro")("VelocitaLancio").Exist Then
                        .Item.JObj("Macro")("VelocitaLancio").Set(DEFAULT_MACRO_VELOCITA_LANCIO_MIN)
                    End If

                    If Not .Item.JObj("Macro")("TempoVelocitaLancio").Exist Then
                        .Item.JObj("Macro")("TempoVelocitaLancio").Set(DEFAULT_MACRO_TEMPO_VELOCITA_LANCIO_MS_MIN)
                    End If

                    If Not .Item.JObj("Macro")("VelocitaFine").Exist Then
                        .Item.JObj("Macro")("VelocitaFine").Set(DEFAULT_MACRO_VELOCITA_FINE_MIN)
                    End If

                    If Not .Item.JObj("Macro")("TempoVelocitaFine").Exist Then
                        .Item.JObj("Macro")("TempoVelocitaFine").Set(DEFAULT_MACRO_TEMPO_VELOCITA_FINE_MS_MIN)
                    End If

                    If Not .Item.JObj("Macro")("AttesaRecupero").Exist Then
                        .Item.JObj("Macro")("AttesaRecupero").Set(DEFAULT_MACRO_ATTESA_RECUPERO_MS_MIN)
                    End If

                    If Not .Item.JObj("Macro")("LanciaPulsante").Exist Then
                        .Item.JObj("Macro")("LanciaPulsante").Set(DEFAULT_MACRO_LANCIA_PULSANTE)
                    End If

                    If Not .Item.JObj("Errori")("NumeroRetry").Exist Then
                        .Item.JObj("Errori")("NumeroRetry").Set(3)
                    End If

                    If Not .Item.JObj("Errori")("MancatoLancio").Exist Then
                        .Item.JObj("Errori")("MancatoLancio").Set(0)
                    End If

                    If Not .Item.JObj("Errori")("MancataLettura").Exist Then
                        .Item.JObj("Errori")("MancataLettura").Set(0)
                    End If

                    If Not .Item.JObj("Errori")("MancatoRecupero").Exist Then
                        .Item.JObj("Errori")("MancatoRecupero").Set(0)
                    End If

                    If Not .Item.JObj("Errori")("MancataLetturaEncoder1").Exist Then
                        .Item.JObj("Errori")("MancataLetturaEncoder1").Set(0)
                    End If

                    If Not .Item.JObj("Errori")("MancataLetturaEncoder2").Exist Then
                        .Item.JObj("Errori")("MancataLetturaEncoder2").Set(0)
                    End If

                    If Not .Item.JObj("Errori")("MancataLetturaEncoder3").Exist Then
                        .Item.JObj("Errori")("MancataLetturaEncoder3").Set(0)
                    End If

                    Return .Item.Save()

                End With

            End SyncLock

        End Function

        Public Function SetParametriMacroCasuali() As Boolean
            SyncLock settings.Lock
                Return SetParametriMacroCasualiNoLock()
            End SyncLock
        End Function

        Protected Function SetParametriMacroCasualiNoLock() As Boolean
            With settings.Item

                .JObj("Macro")("RotazioneOraria").Set(casual.NextInt(1) <> 0)
                .JObj("Macro")("PotenzaLancio").Set(casual.NextInt(DEFAULT_MACRO_POTENZA_LANCIO_MIN, DEFAULT_MACRO_POTENZA_LANCIO_MAX))
                .JObj("Macro")("VelocitaLancio").Set(casual.NextInt(DEFAULT_MACRO_VELOCITA_LANCIO_MIN, DEFAULT_MACRO_VELOCITA_LANCIO_MAX))
                .JObj("Macro")("TempoVelocitaLancio").Set(casual.NextInt(DEFAULT_MACRO_TEMPO_VELOCITA_LANCIO_MS_MIN, DEFAULT_MACRO_TEMPO_VELOCITA_LANCIO_MS_MAX))
                .JObj("Macro")("VelocitaFine").Set(casual.NextInt(DEFAULT_MACRO_VELOCITA_FINE_MIN, DEFAULT_MACRO_VELOCITA_FINE_MAX))
                .JObj("Macro")("TempoVelocitaFine").Set(casual.NextInt(DEFAULT_MACRO_TEMPO_VELOCITA_FINE_MS_MIN, DEFAULT_MACRO_TEMPO_VELOCITA_FINE_MS_MAX))
                .JObj("Macro")("AttesaRecupero").Set(casual.NextInt(DEFAULT_MACRO_ATTESA_RECUPERO_MS_MIN, DEFAULT_MACRO_ATTESA_RECUPERO_MS_MAX))

                Return .Save()

            End With
        End Function

        ' PROPERTIES
        Property TimeoutStati As Integer
            Get
                SyncLock settings.Lock
                    Return Val(settings.Item.JObj("TimeoutStati").Value)
                End SyncLock
            End Get
            Set(value As Integer)
                SyncLock settings.Lock
                    settings.Item.JObj("TimeoutStati").Set(value)
                    settings.Item.Save()
                End SyncLock
            End Set
        End Property

        Property TimeoutRecupero As Integer
            Get
                SyncLock settings.Lock
                    Return Val(settings.Item.JObj("TimeoutRecupero").Value)
                End SyncLock
            End Get
            Set(value As Integer)
                SyncLock settings.Lock
                    settings.Item.JObj("TimeoutRecupero").Set(value)
                    settings.Item.Save()
                End SyncLock
            End Set
        End Property

        Property TimeoutLettura As Integer
            Get
                SyncLock settings.Lock
                    Return Val(settings.Item.JObj("TimeoutLettura").Value)
                End SyncLock
            End Get
            Set(value As Integer)
                SyncLock settings.Lock
                    settings.Item.JObj("TimeoutLettura").Set(value)
                    settings.Item.Save()
                End SyncLock
            End Set
        End Property

        Property ComPort As String
            Get
                SyncLock settings.Lock
                    Return settings.Item.JObj("ComPort").Value
                End SyncLock
            End Get
            Set(value As String)
                SyncLock settings.Lock
                    settings.Item.JObj("ComPort").Set(value)
                    settings.Item.Save()
                End SyncLock
            End Set
        End Property

        Property DeviceAddress As Byte
            Get
                SyncLock settings.Lock
                    Return Val(settings.Item.JObj("DeviceAddress").Value)
                End SyncLock
            End Get
            Set(value As Byte)
                SyncLock settings.Lock
                    settings.Item.JObj("DeviceAddress").Set(value)
                    settings.Item.Save()
                End SyncLock
            End Set
        End Property

        Overrides Property PortTimeout As Integer
            Get
                SyncLock settings.Lock
                    Return Val(settings.Item.JObj("PortTimeout").Value)
                End SyncLock
            End Get
            Set(value As Integer)
                SyncLock settings.Lock
                    MyBase.PortTimeout = value
                    settings.Item.JObj("PortTimeout").Set(value)
                    settings.Item.Save()
                End SyncLock
            End Set
        End Property

        Overrides Property PollingMilliseconds As Integer
            Get
                SyncLock settings.Lock
                    Return Val(settings.Item.JObj("PollingMilliseconds").Value)
                End SyncLock
            End Get
            Set(value As Integer)
                SyncLock settings.Lock
                    MyBase.PollingMilliseconds = value
                    settings.Item.JObj("PollingMilliseconds").Set(value)
                    settings.Item.Save()
                End SyncLock
            End Set
        End Property

        Overrides Property LetturaOk2Su3Encoder As Boolean
            Get
                SyncLock settings.Lock
                    Return settings.Item.JObj("LetturaOk2Su3Encoder").Value
                End SyncLock
            End Get
            Set(value As Boolean)
                SyncLock settings.Lock
                    MyBase.LetturaOk2Su3Encoder = value
                    settings.Item.JObj("LetturaOk2Su3Encoder").Set(value)
                    settings.Item.Save()
                End SyncLock
            End Set
        End Property

        Property RouletteServerUrl As String
            Get
                SyncLock settings.Lock
                    Return settings.Item.JObj("RouletteServerUrl").Value
                End SyncLock
            End Get
            Set(value As String)
                If UriHelper.IsValidHttpUri(value) Then
                    SyncLock settings.Lock
                        settings.Item.JObj("RouletteServerUrl").Set(value)
                        settings.Item.Save()
                    End SyncLock
                End If
            End Set
        End Property

        Property PostStatusChange As Boolean
            Get
                SyncLock settings.Lock
                    Return settings.Item.JObj("PostStatusChange").Value
                End SyncLock
            End Get
            Set(value As Boolean)
                SyncLock settings.Lock
                    settings.Item.JObj("PostStatusChange").Set(value)
                    settings.Item.Save()
                End SyncLock
            End Set
        End Property

        Property Macro_ParametriCasuali As Boolean
            Get
                SyncLock settings.Lock
                    Return settings.Item.JObj("Macro")("ParametriCasuali").Value
                End SyncLock
            End Get
            Set(value As Boolean)
                SyncLock settings.Lock
                    settings.Item.JObj("Macro")("ParametriCasuali").Set(value)
                    settings.Item.Save()
                End SyncLock
            End Set
        End Property

        Property Macro_RotazioneOraria As Boolean
            Get
                SyncLock settings.Lock
                    Return settings.Item.JObj("Macro")("RotazioneOraria").Value
                End SyncLock
            End Get
            Set(value As Boolean)
                SyncLock settings.Lock
                    settings.Item.JObj("Macro")("RotazioneOraria").Set(value)
                    settings.Item.Save()
                End SyncLock
            End Set
        End Property

        Property Macro_PotenzaLancio As Integer
            Get
                SyncLock settings.Lock
                    Return Val(settings.Item.JObj("Macro")("PotenzaLancio").Value)
                End SyncLock
            End Get
            Set(value As Integer)
                SyncLock settings.Lock
                    settings.Item.JObj("Macro")("PotenzaLancio").Set(value)
                    settings.Item.Save()
                End SyncLock
            End Set
        End Property

        Property Macro_VelocitaLancio As Byte
            Get
                SyncLock settings.Lock
                    Return Val(settings.Item.JObj("Macro")("VelocitaLancio").Value)
                End SyncLock
            End Get
            Set(value As Byte)
                SyncLock settings.Lock
                    settings.Item.JObj("Macro")("VelocitaLancio").Set(value)
                    settings.Item.Save()
                End SyncLock
            End Set
        End Property

        Property Macro_TempoVelocitaLancio As Integer
            Get
                SyncLock settings.Lock
                    Return Val(settings.Item.JObj("Macro")("TempoVelocitaLancio").Value)
                End SyncLock
            End Get
            Set(value As Integer)
                SyncLock settings.Lock
                    settings.Item.JObj("Macro")("TempoVelocitaLancio").Set(value)
                    settings.Item.Save()
                End SyncLock
            End Set
        End Property

        Property Macro_VelocitaFine As Byte
            Get
                SyncLock settings.Lock
                    Return Val(settings.Item.JObj("Macro")("VelocitaFine").Value)
                End SyncLock
            End Get
            Set(value As Byte)
                SyncLock settings.Lock
                    settings.Item.JObj("Macro")("VelocitaFine").Set(value)
                    settings.Item.Save()
                End SyncLock
            End Set
        End Property

        Property Macro_TempoVelocitaFine As Integer
            Get
                SyncLock settings.Lock
                    Return Val(settings.Item.JObj("Macro")("TempoVelocitaFine").Value)
                End SyncLock
            End Get
            Set(value As Integer)
                SyncLock settings.Lock
                    settings.Item.JObj("Macro")("TempoVelocitaFine").Set(value)
                    settings.Item.Save()
                End SyncLock
            End Set
        End Property

        Property Macro_AttesaRecupero As Integer
            Get
                SyncLock settings.Lock
                    Return Val(settings.Item.JObj("Macro")("AttesaRecupero").Value)
                End SyncLock
            End Get
            Set(value As Integer)
                SyncLock settings.Lock
                    settings.Item.JObj("Macro")("AttesaRecupero").Set(value)
                    settings.Item.Save()
                End SyncLock
            End Set
        End Property

        Property Macro_LanciaPulsante As Boolean
            Get
                SyncLock settings.Lock
                    Return settings.Item.JObj("Macro")("LanciaPulsante").Value
                End SyncLock
            End Get
            Set(value As Boolean)
                SyncLock settings.Lock
                    settings.Item.JObj("Macro")("LanciaPulsante").Set(value)
                    settings.Item.Save()
                End SyncLock
            End Set
        End Property

        Property Errori_NumeroRetry As Byte
            Get
                SyncLock settings.Lock
                    Return settings.Item.JObj("Errori")("NumeroRetry").Value
                End SyncLock
            End Get
            Set(value As Byte)
                SyncLock settings.Lock
                    settings.Item.JObj("Errori")("NumeroRetry").Set(value)
                    settings.Item.Save()
                End SyncLock
            End Set
        End Property

        Property Errori_MancatoLancio As Integer
            Get
                SyncLock settings.Lock
                    Return settings.Item.JObj("Errori")("MancatoLancio").Value
                End SyncLock
            End Get
            Protected Set(value As Integer)
                SyncLock settings.Lock
                    settings.Item.JObj("Errori")("MancatoLancio").Set(value)
                    settings.Item.Save()
                End SyncLock
            End Set
        End Property

        Property Errori_MancataLettura As Integer
            Get
                SyncLock settings.Lock
                    Return settings.Item.JObj("Errori")("MancataLettura").Value
                End SyncLock
            End Get
            Protected Set(value As Integer)
                SyncLock settings.Lock
                    settings.Item.JObj("Errori")("MancataLettura").Set(value)
                    settings.Item.Save()
                End SyncLock
            End Set
        End Property

        Property Errori_MancatoRecupero As Integer
            Get
                SyncLock settings.Lock
                    Return settings.Item.JObj("Errori")("MancatoRecupero").Value
                End SyncLock
            End Get
            Protected Set(value As Integer)
                SyncLock settings.Lock
                    settings.Item.JObj("Errori")("MancatoRecupero").Set(value)
                    settings.Item.Save()
                End SyncLock
            End Set
        End Property

        Property Errori_MancataLetturaEncoder1 As Integer
            Get
                SyncLock settings.Lock
                    Return settings.Item.JObj("Errori")("MancataLetturaEncoder1").Value
                End SyncLock
            End Get
            Protected Set(value As Integer)
                SyncLock settings.Lock
                    settings.Item.JObj("Errori")("MancataLetturaEncoder1").Set(value)
                    settings.Item.Save()
                End SyncLock
            End Set
        End Property

        Property Errori_MancataLetturaEncoder2 As Integer
            Get
                SyncLock settings.Lock
                    Return settings.Item.JObj("Errori")("MancataLetturaEncoder2").Value
                End SyncLock
            End Get
            Protected Set(value As Integer)
                SyncLock settings.Lock
                    settings.Item.JObj("Errori")("MancataLetturaEncoder2").Set(value)
                    settings.Item.Save()
                End SyncLock
            End Set
        End Property

        Property Errori_MancataLetturaEncoder3 As Integer
            Get
                SyncLock settings.Lock
                    Return settings.Item.JObj("Errori")("MancataLetturaEncoder3").Value
                End SyncLock
            End Get
            Protected Set(value As Integer)
                SyncLock settings.Lock
                    settings.Item.JObj("Errori")("MancataLetturaEncoder3").Set(value)
                    settings.Item.Save()
                End SyncLock
            End Set
        End Property

        Function AzzeraErrori() As Boolean
            SyncLock settings.Lock
                settings.Item.JObj("Errori")("MancatoLancio").Set(0)
                settings.Item.JObj("Errori")("MancataLettura").Set(0)
                settings.Item.JObj("Errori")("MancatoRecupero").Set(0)
                settings.Item.JObj("Errori")("MancataLetturaEncoder1").Set(0)
                settings.Item.JObj("Errori")("MancataLetturaEncoder2").Set(0)
                settings.Item.JObj("Errori")("MancataLetturaEncoder3").Set(0)
                Return settings.Item.Save()
            End SyncLock
        End Function

        ReadOnly Property MacroOn As Boolean
            Get
                SyncLock macroStatus.Lock
                    Return macroStatus.Item.Macro <> RouletteMacro.NoMacro AndAlso macroStatus.Item.IsOn
                End SyncLock
            End Get
        End Property

        ReadOnly Property MacroTipo As RouletteMacro
            Get
                SyncLock macroStatus.Lock
                    Return macroStatus.Item.Macro
                End SyncLock
            End Get
        End Property

        Public Function StartMacro(macro As RouletteMacro) As Boolean
            If Not {RouletteMacro.Boot, RouletteMacro.Partita}.Contains(macro) OrElse Not RoulletteConnected Then
                Return False
            Else
                SyncLock macroStatus.Lock
                    If macroStatus.Item.Macro <> RouletteMacro.NoMacro Then
                        Return False
                    Else
                        macroStatus.Item.Macro = macro
                        macroStatus.Item.IsOn = False
                        SyncLock settings.Lock
                            With New Threading.Thread(AddressOf ExecMacro)
                                .Start(settings.Item.JObj.Clone())
                            End With
                        End SyncLock
                    End If
                End SyncLock
                Return True
            End If
        End Function

        Public Function StopMacro() As Boolean
            Do
                ClearCommand()
                SyncLock macroStatus.Lock
                    If macroStatus.Item.Macro = RouletteMacro.NoMacro Then
                        Return True
                    Else
                        If macroStatus.Item.IsOn Then
                            ' The macro stays set until its thread ends in ExecMacro's Finally, so
                            ' StartMacro cannot run a second macro beside it.
                            macroStatus.Item.IsOn = False
                            Return True
                        End If
                    End If
                End SyncLock
                Threading.Thread.Sleep(UPDATE_STATI_MS)
            Loop
        End Function

        ' PROTECTED MACRO MANAGE
        Protected Sub ExecMacro(startParams As JObj)

            Dim macro As RouletteMacro
            SyncLock macroStatus.Lock
                macro = macroStatus.Item.Macro
                macroStatus.Item.IsOn = True
            End SyncLock
            macroParams = startParams

            Dim macroEventArgs As New RouletteMacroEventArgs(macro, macroParams)

            Try
                OnMacroStart(macroEventArgs)
            Catch ex As Exception
                Log(Logger.LogLevels.Error, "RouletteManager", "ExecMacro - OnMacroStart", ex)
            End Try

            Try
                If Not macroEventArgs.Cancel Then

                    Log(Logger.LogLevels.Information, "RouletteManager", "ExecMacro: " & macro.ToString() & vbNewLine & macroParams.Serialize(True), Nothing)

                    macroParams("MacroResult").Set(macro.ToString())

                    Select Case macro

                        Case RouletteMacro.Boot

                            If ExecMacroBoot() Then
                                macroParams("MacroResult")("Success").Set(True)
                            Else
                                macroParams("MacroResult")("Success").Set(False)
                                SetLuci(If(stati.PwmLedPiatto, 0), False, True, 3, 1000, True)
                                Me.RouletteServerPost("boot", macroParams("MacroResult")("Reason").Value)
                            End If

                        Case RouletteMacro.Partita

                            macroParams("MacroResult")("Number").Set(CByte(DEFAULT_MACRO_VELOCITA_LANCIO_MAX))

                            If ExecMacroPartita() Then
                                macroParams("MacroResult")("Success").Set(True)
                                Me.RouletteServerPost("finish", , CByte(macroParams("MacroResult")("Number").Value))
                            Else
                                macroParams("MacroResult")("Success").Set(False)
                                SetLuci(If(stati.PwmLedPiatto, 0), False, True, 3, 1000, True)
                                Me.RouletteServerPost("finish", macroParams("MacroResult")("Reason").Value)
                            End If

                    End Select

                    Log(Logger.LogLevels.Information, "RouletteManager", "EndMacro: " & macro.ToString() & vbNewLine & macroParams.Serialize(True), Nothing)

                End If
            Catch ex As Exception
                Log(Logger.LogLevels.Error, "RouletteManager", "ExecMacro", ex)
            Finally

                If Not macroEventArgs.Cancel Then
                    Try
                        OnMacroFinish(macroEventArgs)
                    Catch ex As Exception
                        Log(Logger.LogLevels.Error, "RouletteManager", "ExecMacro - OnMacroFinish", ex)
                    End Try
                End If

                SyncLock macroStatus.Lock
                    macroStatus.Item.Macro = RouletteMacro.NoMacro
                    macroStatus.Item.IsOn = False
                End SyncLock

            End Try

        End Sub

        ' MACRO BOOT
        Protected Function ExecMacroBoot() As Boolean

            ' Fa partire i motori per riempire gli stati
            If Not MacroAttesaStatiLetti() OrElse
                Not MacroCheckAzzeraSensori() OrElse
                Not MacroForzaGetStati() Then
                Return False
            End If

            ' Se la pallina non è in camera di lancio, tenta di fare lettura o Lanciare
            If stati.SensorePallinaInCameraDiLancio Then GoTo TRY_FINE

            ' Se non è stata fatta lettura, tenta!
            If Not stati.LetturaEffettuata Then

                ' se LanciaEAttesaLettura ha successo, la pallina sarà SensorePallinaInCameraDiLancio = True
                If Not MacroLanciaEAttesaLettura() Then

                    ' dopo la lettura, la pallina potrebbe essere andata nella camera di lancio
                    If stati.SensorePallinaInCameraDiLancio Then

                        ' Il result "LancioEAttesaLettura" è stato impostato come False perchè non ha letto un valore corretto
                        ' però ad ogni modo la pallina è arrivata nella camera di lancio
                        ' Se no, esce fallendo
                        macroParams("MacroResult")("Reason").Delete()

                    Else

                        Return False

                    End If

                End If

            End If

            ' se non è arrivata alla camera di lancio, cerca di recuperare la pallina
            If Not stati.SensorePallinaInCameraDiLancio AndAlso
                Not (MacroAttesa(Val(macroParams("Macro")("AttesaRecupero").Value)) AndAlso MacroRecuperaEAttesaPallina()) Then
                Return False
            End If

            ' Se tutto ok, tenta di posizionarsi con velocità PASSO PASSO e Noti in potenza di lancio
            ' E' solo l'inizio, tutto viene ricontrollato prima della lettura o del lancio
TRY_FINE:
            If Not MacroCheckSensori() OrElse
                Not MacroRaggiungiVelocitaRotazioneLinearmente(Val(macroParams("Macro")("VelocitaFine").Value), Val(macroParams("Macro")("TempoVelocitaFine").Value), CBool(macroParams("Macro")("RotazioneOraria").Value)) OrElse
                Not MacroImpostaPotenzaLancio(Val(macroParams("Macro")("PotenzaLancio").Value)) Then
                Return False
            End If

            Return True

        End Function

        ' MACRO PARTITA
        Protected Function ExecMacroPartita() As Boolean

            ' Attende la pressione del pulsante se impostato, in ogni caso lancia e attende lettura
            If Not MacroAttendiPulsantePremuto() OrElse
                Not MacroLanciaEAttesaLettura(True) OrElse
                Not MacroVerificaLettura() Then
                Return False
            End If

            ' Se ParametriCasuali imposta nuovi parametri per la prossima partita
            If macroParams("Macro")("ParametriCasuali").Value Then
                If SetParametriMacroCasuali() Then
                    macroParams("Macro")("RotazioneOraria").Set(Macro_RotazioneOraria)
                    macroParams("Macro")("PotenzaLancio").Set(Macro_PotenzaLancio)
                    macroParams("Macro")("VelocitaLancio").Set(Macro_VelocitaLancio)
                    macroParams("Macro")("TempoVelocitaLancio").Set(Macro_TempoVelocitaLancio)
                    macroParams("Macro")("VelocitaFine").Set(Macro_VelocitaFine)
                    macroParams("Macro")("TempoVelocitaFine").Set(Macro_TempoVelocitaFine)
                    macroParams("Macro")("AttesaRecupero").Set(Macro_AttesaRecupero)
                End If
            End If

            Return True

        End Function

        Protected Function RetryMiniMacro(miniMacroClosure As Func(Of Byte, Boolean?)) As Boolean

            Dim retryCounter As Byte = 0
            Do
                retryCounter += 1
                Select Case miniMacroClosure(retryCounter)
                    Case True
                        macroParams("MacroResult")("Reason").Delete()
                        Return True
                    Case False
                        Return False
                    Case Else ' Nothing
                End Select
            Loop While retryCounter < CByte(macroParams("Errori")("NumeroRetry").Value) AndAlso MacroOk()

            Return False

        End Function

        Protected Function CountRetryMiniMacro(name As String, counter As Byte) As Boolean

            macroParams("MacroResult")("Reason").Set(name)

            Log(Logger.LogLevels.Error, "RouletteManager", name & ": tentativo " & counter, Nothing)

            If counter = 1 Then
                macroParams("Errori")(name).Set(CInt(macroParams("Errori")(name).Value) + 1)
            End If

            Dim erroreArgs As New JObj(name & ": tentativo " & counter)
            erroreArgs("Errori") = macroParams("Errori")
            OnMacroError(New RouletteMacroEventArgs([Enum].Parse(GetType(RouletteMacro), macroParams("MacroResult").Value), erroreArgs))

            Return counter = 1

        End Function

        Protected Function MacroOk() As Boolean
            If Not MacroOn Then
                macroParams("MacroResult")("Reason").Set("StopMacro")
                Return False
            End If
            stati = Status
            If stati.SensoreTilt Then
                macroParams("MacroResult")("Reason").Set("TiltFlag")
                Return False
            End If
            Return True
        End Function

        Protected Function MacroForzaGetStati() As Boolean
            If Not GetStati(3, 1000, True) Then
                macroParams("MacroResult")("Reason").Set("GetStati")
                Return False
            ElseIf Not MacroOk() Then
                Return False
            End If
            Return True
        End Function

        Protected Function MacroAttesaStatiLetti() As Boolean

            Dim limiteStati As Date = Now.AddMilliseconds(Val(macroParams("TimeoutStati").Value))
            Do While Not stati.StatiLetti AndAlso Now < limiteStati
                If Not MacroOk() Then Return False
                Threading.Thread.Sleep(UPDATE_STATI_MS)
            Loop

            If Not stati.StatiLetti Then
                macroParams("MacroResult")("Reason").Set("StatiLetti")
                Return False
            End If

            Return True

        End Function

        Protected Function MacroAttesa(milliseconds As Integer) As Boolean

            Dim limiteAttesa As Date = Now.AddMilliseconds(milliseconds)

            Do While Now < limiteAttesa
                If Not MacroOk() Then Return False
                Threading.Thread.Sleep(UPDATE_STATI_MS)
            Loop

            Return True

        End Function

        Protected Function MacroCheckSensori() As Boolean

            If Not MacroOk() Then
                Return False
            ElseIf Not stati.SensorePistoneLancioOk Then
                macroParams("MacroResult")("Reason").Set("SensorePistoneLancio")
                Return False
            ElseIf Not stati.SensoreSollevamentoPiattoOk Then
                macroParams("MacroResult")("Reason").Set("SensoreSollevamentoPiatto")
                Return False
            ElseIf stati.PosizionePassoPasso = -1 Then
                macroParams("MacroResult")("Reason").Set("SensoreZeroPassoPasso")
                Return False
            Else
                Return True
            End If

        End Function

        Protected Function MacroCheckAzzeraSensori() As Boolean

            If Not MacroOk() Then
                Return False
            ElseIf Not stati.SensorePistoneLancioOk AndAlso
                Not Lancia(3, 1000, True) Then
                macroParams("MacroResult")("Reason").Set("Lancia")
                Return False
            ElseIf Not stati.SensoreSollevamentoPiattoOk AndAlso
                Not Recupera(3, 30000, True) Then
                macroParams("MacroResult")("Reason").Set("Recupera")
                Return False
            ElseIf stati.PosizionePassoPasso = -1 AndAlso
                Not SetPassoPasso(RouletteCommandPassoPasso.Azzera, 0, 3, 30000, True) Then
                macroParams("MacroResult")("Reason").Set("SetPassoPasso")
                Return False
            Else
                Return True
            End If

        End Function

        Protected Function MacroRecuperaEAttesaPallina() As Boolean

            ' Tenta Recupero
            If Not Recupera(3, 30000, True) Then
                macroParams("MacroResult")("Reason").Set("Recupera")
                Return False
            ElseIf Not MacroOk() Then
                Return False
            End If

            ' Attende arrivo pallina
            Dim limiteRecupero As Date = Now.AddMilliseconds(Val(macroParams("TimeoutRecupero").Value))
            Do While Not stati.SensorePallinaInCameraDiLancio AndAlso Now < limiteRecupero
                If Not MacroOk() Then Return False
                Threading.Thread.Sleep(UPDATE_STATI_MS)
            Loop

            ' Se la pallina giace sul piatto, avverte e continua il tentativo
            If Not stati.SensorePallinaInCameraDiLancio Then

                Log(Logger.LogLevels.Error, "RouletteManager", "MancatoRecupero, sul piatto: " & stati.LetturaEffettuata, Nothing)

                ' Incrementa il counter dell'errore
                macroParams("Errori")("MancatoRecupero").Set(CInt(macroParams("Errori")("MancatoRecupero").Value) + 1)

                ' Notifica
                Dim erroreArgs As New JObj("MancatoRecupero, sul piatto: " & stati.LetturaEffettuata)
                erroreArgs("Errori") = macroParams("Errori")
                OnMacroError(New RouletteMacroEventArgs([Enum].Parse(GetType(RouletteMacro), macroParams("MacroResult").Value), erroreArgs))
                Errori_MancatoRecupero = macroParams("Errori")("MancatoRecupero").Value

                ' Torna se è definito col Retry
                If CByte(macroParams("Errori")("NumeroRetry").Value) > 0 Then
                    Return True
                End If

                macroParams("MacroResult")("Reason").Set("MancatoRecupero")
                Return False

            End If

            Return True

        End Function

        Protected Function MacroAttendiPulsantePremuto() As Boolean

            ' Attende l'attivazione del pulsante
            If macroParams("Macro")("LanciaPulsante").Value Then
                Dim pwm As Byte = If(stati.PwmLedPiatto, 0)
                If Not SetLuci(pwm, True, True, 3, 1000, True) Then
                    macroParams("MacroResult")("Reason").Set("SetLuci")
                    Return False
                End If
                If Not MacroOk() Then Return False
                RouletteServerPost("ready")
                Do While Not stati.PulsantePremuto
                    If Not MacroOk() Then Return False
                    Threading.Thread.Sleep(UPDATE_STATI_MS)
                Loop
                If Not SetLuci(pwm, False, True, 3, 1000, True) Then
                    macroParams("MacroResult")("Reason").Set("SetLuci")
                    Return False
                ElseIf Not MacroOk() Then
                    Return False
                End If
            End If

            Return True

        End Function

        ' MINI MACRO LANCIA
        Protected Function MacroLancia() As Boolean

            If Not Lancia(3, 1000, True) Then
                macroParams("MacroResult")("Reason").Set("Lancia")
                Return False
            ElseIf Not MacroForzaGetStati() Then
                Return False
            ElseIf stati.SensorePallinaInCameraDiLancio Then
                macroParams("MacroResult")("Reason").Set("LancioNonEffetuato")
                Return False
            End If

            Return True

        End Function

        ' MINI MACRO LETTURA
        Protected Function MacroAttendiAlmenoDueEncoderLettiUguali() As Boolean

            Dim limiteLettura As Date = Now.AddMilliseconds(CInt(macroParams("TimeoutLettura").Value))
            Do While Not stati.AlmenoDueEncoderLettiUguali AndAlso Now < limiteLettura
                If Not MacroOk() Then Return False
                Threading.Thread.Sleep(UPDATE_STATI_MS)
            Loop

            If Not stati.AlmenoDueEncoderLettiUguali Then
                macroParams("MacroResult")("Reason").Set("AlmenoDueEncoderLettiUguali")
                Return False
            End If

            Return True

        End Function

        Protected Function MacroAttendiLetturaEffettuata() As Boolean

            Dim limiteLettura As Date = Now.AddMilliseconds(Val(macroParams("TimeoutLettura").Value) \ 2)
            Do While Not stati.LetturaEffettuata AndAlso Now < limiteLettura
                If Not MacroOk() Then Return False
                Threading.Thread.Sleep(UPDATE_STATI_MS)
            Loop

            If Not LetturaOk2Su3Encoder AndAlso Not stati.TuttiEncoderLettiUguali Then

                ' Cerca di capire quale encoder è fuori sequenza
                Dim erroreArgs As New JObj()

                If stati.RisultatoEncoder1 = stati.RisultatoEncoder2 Then

                    Log(Logger.LogLevels.Error, "RouletteManager", "MancataLetturaEncoder3, effettuata: " & stati.LetturaEffettuata, Nothing)
                    macroParams("MacroResult")("Reason").Set("MancataLetturaEncoder3")
                    macroParams("Errori")("MancataLetturaEncoder3").Set(CInt(macroParams("Errori")("MancataLetturaEncoder3").Value) + 1)
                    erroreArgs.Set("MancataLetturaEncoder3, effettuata: " & stati.LetturaEffettuata)
                    Errori_MancataLetturaEncoder3 = macroParams("Errori")("MancataLetturaEncoder3").Value

                ElseIf stati.RisultatoEncoder1 = stati.RisultatoEncoder3 Then

                    Log(Logger.LogLevels.Error, "RouletteManager", "MancataLetturaEncoder2, effettuata: " & stati.LetturaEffettuata, Nothing)
                    macroParams("MacroResult")("Reason").Set("MancataLetturaEncoder2")
                    macroParams("Errori")("MancataLetturaEncoder2").Set(CInt(macroParams("Errori")("MancataLetturaEncoder2").Value) + 1)
                    erroreArgs.Set("MancataLetturaEncoder2, effettuata: " & stati.LetturaEffettuata)
                    Errori_MancataLetturaEncoder2 = macroParams("Errori")("MancataLetturaEncoder2").Value

                ElseIf stati.RisultatoEncoder2 = stati.RisultatoEncoder3 Then

                    Log(Logger.LogLevels.Error, "RouletteManager", "MancataLetturaEncoder1, effettuata: " & stati.LetturaEffettuata, Nothing)
                    macroParams("MacroResult")("Reason").Set("MancataLetturaEncoder1")
                    macroParams("Errori")("MancataLetturaEncoder1").Set(CInt(macroParams("Errori")("MancataLetturaEncoder1").Value) + 1)
                    erroreArgs.Set("MancataLetturaEncoder1, effettuata: " & stati.LetturaEffettuata)
                    Errori_MancataLetturaEncoder1 = macroParams("Errori")("MancataLetturaEncoder1").Value

                End If

                erroreArgs("Errori") = macroParams("Errori")
                OnMacroError(New RouletteMacroEventArgs([Enum].Parse(GetType(RouletteMacro), macroParams("MacroResult").Value), erroreArgs))

            End If

            If stati.LetturaEffettuata Then
                macroParams("MacroResult")("Reason").Delete()
                Return True
            Else
                Return False
            End If

        End Function

        Protected Function MacroLanciaEAttesaLettura(Optional accelera As Boolean = False) As Boolean

            ' Fa 3 tentativi per effettuare il lancio
            If Not RetryMiniMacro(Function(counter As Integer) As Boolean?

                                      If Not MacroLancia() Then

                                          If CStr(macroParams("MacroResult")("Reason").Value) = "LancioNonEffetuato" Then

                                              If CountRetryMiniMacro("MancatoLancio", counter) Then
                                                  Errori_MancatoLancio = macroParams("Errori")("MancatoLancio").Value
                                              End If
                                          Else
                                              Return False
                                          End If

                                      Else

                                          Return True

                                      End If

                                  End Function) Then Return False

            ' Prima di attendere l'almeno 2 encoder uguali
            If accelera Then

                RouletteServerPost("spin")

                If Not MacroRaggiungiVelocitaRotazioneLinearmente(Val(macroParams("Macro")("VelocitaLancio").Value),
                                               Val(macroParams("Macro")("TempoVelocitaLancio").Value)
                                               ) Then Return False

            End If

            ' Attende almeno 2 encoder uguali fino a 3 volte se necessario
            If Not RetryMiniMacro(Function(counter As Integer) As Boolean?

                                      If counter > 1 AndAlso Not MacroLancia() Then
                                          Return False
                                      Else

                                          If Not MacroAttendiAlmenoDueEncoderLettiUguali() Then

                                              If CStr(macroParams("MacroResult")("Reason").Value) = "AlmenoDueEncoderLettiUguali" Then

                                                  If CountRetryMiniMacro("MancataLettura", counter) Then
                                                      Errori_MancataLettura = macroParams("Errori")("MancataLettura").Value
                                                  End If

                                              Else

                                                  Return False

                                              End If

                                          Else

                                              Return True

                                          End If

                                      End If

                                  End Function) Then Return False

            ' Una volta ottenuta lettura, tenta di ridurare velocità
            If Not MacroRaggiungiVelocitaRotazioneLinearmente(Val(macroParams("Macro")("VelocitaFine").Value),
                                           Val(macroParams("Macro")("TempoVelocitaFine").Value)
                                           ) Then Return False

            ' Attende fine lettura
            If Not MacroAttendiLetturaEffettuata() Then Return False

            Return True

        End Function

        ' MINI MACRO SETTING
        Protected Function MacroRaggiungiVelocitaRotazioneLinearmente(velocita As Byte, milliseconds As Integer, Optional oraria As Boolean? = Nothing) As Boolean

            Dim tickStart As Date = Now
            Dim tickTimeout As Date = tickStart.AddMilliseconds(milliseconds)
            Dim n, diff As Integer
            Dim i As Integer = 0

            If stati.PiattoInRotazione Is Nothing OrElse
                stati.VelocitaRotazionePiatto Is Nothing OrElse
                stati.RotazionePiattoOraria Is Nothing Then

                If Not SetMotori(False, False, False, 0, 3, 250, True) Then
                    macroParams("MacroResult")("Reason").Set("SetMotori")
                    Return False
                ElseIf Not Gira(True, 30, 3, 250, True) Then
                    macroParams("MacroResult")("Reason").Set("Gira")
                    Return False
                End If

            End If

            stati = Status

            If velocita < DEFAULT_MACRO_VELOCITA_FINE_MIN Then velocita = 0
            If oraria Is Nothing Then oraria = stati.RotazionePiattoOraria.Value

            Do While stati.VelocitaRotazionePiatto.Value <> velocita OrElse (velocita <> 0 AndAlso stati.RotazionePiattoOraria.Value <> oraria)

                If Not MacroOk() Then Return False

                Threading.Thread.Sleep(UPDATE_STATI_MS)

                Dim now_tickTime As Date = Now

                Try

                    ' Calcola totali step per tempo e velocità rimanenti
                    If now_tickTime < tickTimeout Then
                        Dim ts As TimeSpan = tickTimeout.Subtract(now_tickTime)
                        n = CInt(ts.TotalMilliseconds) \ UPDATE_STATI_MS
                    Else
                        n = 0
                    End If

                    ' Incrementa multiplier counter
                    i += 1

                    If n > 0 Then

                        diff = 0

                        If stati.PiattoInRotazione.Value AndAlso stati.RotazionePiattoOraria.Value = oraria Then

                            ' Piatto in rotazione nella direzione richiesta
                            '----------------------------------------------

                            ' Calcola "diff"
                            diff = (CInt(velocita) - stati.VelocitaRotazionePiatto.Value) \ n

                            ' Condizione per accelerare iterativamente
                            If diff > 0 AndAlso i >= MIN_STEP_PER_VARIARE_VELOCITA \ diff AndAlso diff < MIN_STEP_PER_VARIARE_VELOCITA Then
                                diff = MIN_STEP_PER_VARIARE_VELOCITA
                            End If

                        ElseIf Not stati.PiattoInRotazione.Value Then

                            ' Piatto fermo
                            '-------------

                            If Not Gira(oraria.Value, DEFAULT_MACRO_VELOCITA_FINE_MIN, 3, 250, True) Then
                                macroParams("MacroResult")("Reason").Set("Gira")
                                Return False
                            End If

                        Else

                            ' Piatto in rotazione in direzione opposta
                            '-----------------------------------------

                            ' Calcola "diff"
                            diff = (CInt(velocita) + stati.VelocitaRotazionePiatto.Value) \ n

                            ' Condizione per decelerare iterativamente
                            If diff > 0 AndAlso i >= MIN_STEP_PER_VARIARE_VELOCITA \ diff AndAlso diff < MIN_STEP_PER_VARIARE_VELOCITA Then
                                diff = MIN_STEP_PER_VARIARE_VELOCITA
                            End If

                            If stati.VelocitaRotazionePiatto.Value - diff < DEFAULT_MACRO_VELOCITA_FINE_MIN Then

                                If Not Ferma(3, 250, True) Then
                                    macroParams("MacroResult")("Reason").Set("Ferma")
                                    Return False
                                End If

                                i = 0
                                diff = 0

                            Else

                                diff = -diff

                            End If

                        End If

                        If Math.Abs(diff) >= MIN_STEP_PER_VARIARE_VELOCITA Then
                            If Not SetMotori(False, False, True, stati.VelocitaRotazionePiatto.Value + diff, 3, 250, True) Then
                                macroParams("MacroResult")("Reason").Set("SetMotori")
                                Return False
                            End If
                            i = 0
                        End If

                    Else

                        ' Non ci sono più step
                        '---------------------

                        If Not stati.PiattoInRotazione.Value OrElse stati.RotazionePiattoOraria.Value = oraria Then

                            If Not Gira(oraria.Value, velocita, 3, 250, True) Then
                                macroParams("MacroResult")("Reason").Set("Gira")
                                Return False
                            End If

                        Else

                            If Not Ferma(3, 250, True) Then
                                macroParams("MacroResult")("Reason").Set("Ferma")
                                Return False
                            End If

                        End If

                    End If

                Catch ex As Exception
                    Log(Logger.LogLevels.Critical, "RouletteManager", "MacroRaggiungiVelocitaRotazioneLinearmente" & vbNewLine &
                        "Velocità: " & velocita & vbNewLine &
                        "Millisecondi: " & milliseconds & vbNewLine &
                        "Oraria: " & oraria.Value, ex)
                End Try

            Loop

            Return True

        End Function

        Protected Function MacroImpostaPotenzaLancio(potenza As Short) As Boolean

            ' Cerco di raggiungere il sensore di zero della faccia di lancio,
            ' Se non lo trovo provo a recuperarlo
            If stati.PosizionePassoPasso = -1 AndAlso
                Not SetPassoPasso(RouletteCommandPassoPasso.Azzera, 0, 3, 30000, True) Then
                macroParams("MacroResult")("Reason").Set("SetPassoPasso")
                Return False
            ElseIf Not MacroOk() Then
                Return False
            End If

            ' Quindi invio comandi passo passo tante volte per raggiungere la posizione richiesta
            Dim nStep As Integer = potenza - stati.PosizionePassoPasso

            If nStep <> 0 Then

                If Not SetPassoPasso(If(nStep > 0, RouletteCommandPassoPasso.Avanti, RouletteCommandPassoPasso.Indietro), Math.Abs(nStep), 3, 30000, True) Then
                    macroParams("MacroResult")("Reason").Set("SetPassoPasso")
                    Return False
                ElseIf Not MacroOk() Then
                    Return False
                End If

            End If

            Return True

        End Function

        Protected Function MacroVerificaLettura() As Boolean

            ' Leggi entrambe le letture
            If Not LetturaLibera(3, 1000, True) Then
                macroParams("MacroResult")("Reason").Set("LetturaLibera")
                Return False
            ElseIf Not MacroOk() Then
                Return False
            ElseIf Not LetturaCriptata(3, 1000, True) Then
                macroParams("MacroResult")("Reason").Set("LetturaCriptata")
                Return False
            ElseIf Not MacroOk() Then
                Return False
            End If

            ' Controlla che siano uguali
            If stati.ValoreLetturaLibera <= 36 Then

                'se il piatto supporta la lettura libera
                If stati.ValoreLetturaLibera <> stati.ValoreLetturaCriptata Then
                    macroParams("MacroResult")("Reason").Set("Lettura non corrispondente: " & stati.ValoreLetturaLibera & " - " & stati.ValoreLetturaCriptata)
                    Return False
                End If

                macroParams("MacroResult")("Number").Set(stati.NumeroLetturaLibera)

            Else

                If LetturaOk2Su3Encoder Then
                    'se il piatto legge anche meno di 2 encoder su 3 uguali
                    Dim lettura As Byte = DEFAULT_MACRO_VELOCITA_LANCIO_MAX

                    If stati.RisultatoEncoder1 = stati.RisultatoEncoder2 Then

                        lettura = NumeroDaPosizione_(stati.RisultatoEncoder1)

                    ElseIf stati.RisultatoEncoder1 = stati.RisultatoEncoder3 Then

                        lettura = NumeroDaPosizione_(stati.RisultatoEncoder1)

                    ElseIf stati.RisultatoEncoder2 = stati.RisultatoEncoder3 Then

                        lettura = NumeroDaPosizione_(stati.RisultatoEncoder2)

                    End If

                    If lettura <= 36 Then
                        macroParams("MacroResult")("Number").Set(lettura)
                    Else
                        macroParams("MacroResult")("Reason").Set("VerificaLettura")
                        Return False
                    End If

                Else
                    'lettura non tradotta
                    macroParams("MacroResult")("Reason").Set("VerificaLettura")
                    Return False
                End If

            End If

            ' Torna ok
            Return True

        End Function

        ' OTHER
        Protected Sub RouletteServerPost(phase As String, Optional [error] As String = Nothing, Optional resultNumber As Integer = -1)

            If macroParams("PostStatusChange").Value Then

                If resultNumber = DEFAULT_MACRO_VELOCITA_LANCIO_MAX Then
                    resultNumber = -1
                End If

                client.SetLogger(Logger)
                Dim uri As New UriHelper(CStr(macroParams("RouletteServerUrl").Value)) With {.Path = String.Format(ROULETTE_SERVER_PATH, stati.SerialNumber)}
                Dim request As HttpRequest = client.CreateHttpRequest(uri.UriString, True)
                With request
                    .Method = "POST"
                    .ContentType = "application/json"
                    .ContentString = Newtonsoft.Json.JsonConvert.SerializeObject(New With {.timeStamp = Now, .rouletteId = stati.SerialNumber, phase, [error], resultNumber}, jsonSetting)

                    Dim response As HttpResponse = client.Request(request, True)
                    If response IsNot Nothing Then
                        macroParams("MacroResult")("RouletteServerPost").Set(response.StatusCode & " - " & response.StatusDescription)
                    Else
                        macroParams("MacroResult")("RouletteServerPost").Set("Failed")
                    End If

                End With

            End If

        End Sub

        Protected Overrides Sub _CommandError(command As Roulette.RouletteCommand, err As Roulette.RouletteCommandError)
            If Not MacroOn Then
                MyBase._CommandError(command, err)
            Else
                MyBase._CommandError(command, err)
            End If
        End Sub

        ' EVENT
        Protected Sub OnMacroStart(eventArgs As RouletteMacroEventArgs)
            RaiseEvent MacroStart(Me, eventArgs)
        End Sub

        Protected Sub OnMacroFinish(eventArgs As RouletteMacroEventArgs)
            RaiseEvent MacroFinish(Me, eventArgs)
        End Sub

        Protected Sub OnMacroError(eventArgs As RouletteMacroEventArgs)
            RaiseEvent MacroError(Me, eventArgs)
        End Sub

    End Class

End Namespace
