Option Compare Text

Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports PriroLor.Advance.Authentication


Namespace Advance.Core
''' <summary>
''' ComClass builds the COM class, interface and events interface from the three GUID constants
''' below, so changing them changes the identity COM clients bind to.
''' </summary>
<ComClass(SelnoviaLicenza.ClassId, SelnoviaLicenza.InterfaceId, SelnoviaLicenza.EventsId)>
Public Class SelnoviaLicenza

#Region "COM"
    Public Const ClassId As String = "f9516523-89e0-404c-aada-facba1fdb597"
    Public Const InterfaceId As String = "7d24f3cb-db3a-4992-a435-48aeef910312"
    Public Const EventsId As String = "19f30a21-f870-4bd5-9dde-33c62b72a8cd"
#End Region

    ''' <summary>
    ''' License kinds stored as bytes. Each value selects a display name and a formula code, and the
    ''' provider entries also select a provider number, in the methods below.
    ''' </summary>
    Public Enum TipoLicenza As Byte
        Nulla = &H1
        SelnoviaMasterBase = &H2
        SelnoviaMasterGioco = &H3
        SelnoviaMasterPromozioni = &H4
        SelnoviaMasterMultiPunto = &H5
        SelnoviaMasterPuntoRemoto = &H6

        MasterOld = &HA
        MasterEuro = &HB
        MasterPromozioni = &HC
        MasterAggiornamento = &HD
        MasterNew = &HE
        MasterVoucher = &HF
        MasterMultiPunto = &H10
        MasterPuntoRemoto = &H11
        MasterVirtual = &H12

        SelnoviaCli = &H14
        SelnoviaCliPromozioni = &H15
        SelnoviaCliAntiRiciclaggio = &H16

        Pitagora = &H1E
        Schedine = &H1F
        Nomi = &H20
        ProspettiQuote = &H21

        One = &H29
        Two = &H2A
        Three = &H2B
        Virtual = &H2C
        Psqf3 = &H2D

        ProviderSnai = &H33
        ProviderSisal = &H34
        ProviderZalvonex = &H35
        ProviderCogetech = &H36

        ''' <summary>
        ''' Only this member selects the MAC-based formula in GetDefaultFormula; every other value
        ''' uses the IP-based one.
        ''' </summary>
        MacAddress = 99
    End Enum


    Public Function GetNomeLicenza(licenza As TipoLicenza) As String
        Select Case licenza
            Case TipoLicenza.Nulla
                Return "LICENZA_NULLA"
            Case TipoLicenza.SelnoviaMasterBase
                Return "SelnoviaMaster Base"
            Case TipoLicenza.SelnoviaMasterGioco
                Return "SelnoviaMaster Gioco"
            Case TipoLicenza.SelnoviaMasterPromozioni
                Return "SelnoviaMaster Promozioni"
            Case TipoLicenza.SelnoviaMasterMultiPunto
                Return "SelnoviaMaster Multipunto"
            Case TipoLicenza.SelnoviaMasterPuntoRemoto
                Return "SelnoviaMaster Punto Remoto"
            Case TipoLicenza.MasterOld
                Return "Master Old"
            Case TipoLicenza.MasterEuro
                Return "Master Euro"
            Case TipoLicenza.MasterPromozioni
                Return "Master Promozioni"
            Case TipoLicenza.MasterAggiornamento
                Return "Master Aggiornamento"
            Case TipoLicenza.MasterNew
                Return "Master New"
            Case TipoLicenza.MasterVoucher
                Return "Master Voucher"
            Case TipoLicenza.MasterMultiPunto
                Return "Master Multipunto"
            Case TipoLicenza.MasterPuntoRemoto
                Return "Master Punto Remoto"
            Case TipoLicenza.MasterVirtual
                Return "Master Virtual"
            Case TipoLicenza.SelnoviaCli
                Return "SelnoviaCli"
            Case TipoLicenza.SelnoviaCliPromozioni
                Return "SelnoviaCli Promozioni"
            Case TipoLicenza.SelnoviaCliAntiRiciclaggio
                Return "SelnoviaCli Anti Riciclaggio"
            Case TipoLicenza.Pitagora
                Return "Pitagora"
            Case TipoLicenza.Schedine
                Return "Schedine"
            Case TipoLicenza.Nomi
                Return "Nomi"
            Case TipoLicenza.ProspettiQuote
                Return "Prospetti Quote"
            Case TipoLicenza.One
                Return "One"
            Case TipoLicenza.Two
                Return "Two"
            Case TipoLicenza.Three
                Return "Three"
            Case TipoLicenza.Virtual
                Return "Virtual"
            Case TipoLicenza.Psqf3
                Return "Psqf3"
            Case TipoLicenza.ProviderSnai
                Return "Provider Snai"
            Case TipoLicenza.ProviderSisal
                Return "Provider Sisal"
            Case TipoLicenza.ProviderZalvonex
                Return "Provider Zalvonex"
            Case TipoLicenza.ProviderCogetech
                Return "Provider Cogetech"
            Case TipoLicenza.MacAddress
                Return "Mac Address"
            ' Covers byte values that match no member, including the 0 that lTipo starts with, so
            ' callers get an empty name rather than an exception.
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' The result becomes prvCode in the IP formula; only the four Provider kinds give a nonzero
    ''' number, and zero removes the subtraction from that formula.
    ''' </summary>
    Public Function GetProviderPerLicenza(licenza As TipoLicenza) As Integer
        Select Case licenza
            Case TipoLicenza.ProviderSnai
                Return 1
            Case TipoLicenza.ProviderSisal
                Return 3
            Case TipoLicenza.ProviderZalvonex
                Return 15
            Case TipoLicenza.ProviderCogetech
                Return 19
            Case Else
                Return 0
        End Select
    End Function

    Public Sub New()

        Me.New(TipoLicenza.Nulla)

    End Sub

    Public Sub New(licenzaTipo As TipoLicenza)

        ' Runs before any state is set, passing this class's COM ClassId to PrireLia.IsAuthorized;
        ' its return value is discarded.
        Call PrireLia.IsAuthorized(SelnoviaLicenza.ClassId)

        Me.Tipo = licenzaTipo
        ' Formula is derived once here from Tipo. Assigning Tipo later does not change Formula, so
        ' callers that switch the kind must call SetFormulaDaTipo again.
        Call Me.SetFormulaDaTipo()

    End Sub

#Region "Properties"

    ''' <summary>
    ''' Starts as 0, which names no enum member, but both constructors overwrite it.
    ''' </summary>
    Private lTipo As TipoLicenza = Nothing

    ''' <summary>Tipo di licenza impostata</summary>
    Public Overridable Property Tipo() As TipoLicenza
        Get
            Return Me.lTipo
        End Get
        Set(value As TipoLicenza)
            Me.lTipo = value
        End Set
    End Property

    ''' <summary>Nome della licenza impostata</summary>
    Public ReadOnly Property Nome() As String
        Get
            Return GetNomeLicenza(Me.lTipo)
        End Get
    End Property

    Public Overrides Function ToString() As String

        Return Me.Nome

    End Function

    ''' <summary>
    ''' Recomputed from the current Tipo on each read, so it can disagree with Formula if Tipo
    ''' changed without a call to SetFormulaDaTipo.
    ''' </summary>
    Public ReadOnly Property FormulaCode() As Integer
        Get
            Return Me.GetDefaultFormulaCode(Me.lTipo)
        End Get
    End Property

    ''' <summary>
    ''' Takes (ip, csmf), or (mac, ignored) for the MAC kind, and returns a hex code. When this is
    ''' Nothing, GetValore returns Nothing, IsValid returns False and SetValoreDaFormula does
    ''' nothing.
    ''' </summary>
    Private lFormula As Func(Of String, String, String) = Nothing

    ''' <summary>Formula per il calcolo del valore della licenza</summary>
    <ComVisible(False)>
    Public Overridable Property Formula() As Func(Of String, String, String)
        Get
            Return Me.lFormula
        End Get
        Set(value As Func(Of String, String, String))
            Me.lFormula = value
        End Set
    End Property

    Private lValore As String = ""

    ''' <summary>Valore della licenza</summary>
    Public Overridable Property Valore() As String
        Get
            Return Me.lValore
        End Get
        Set(value As String)
            ' The value is stored trimmed and upper-cased, and Nothing becomes "", so the getter
            ' never returns Nothing.
            If Not value Is Nothing Then
                Me.lValore = value.Trim().ToUpperInvariant()
            Else
                Me.lValore = ""
            End If
        End Set
    End Property

    Public Sub SetFormulaDaTipo()

        Me.Formula = Me.GetDefaultFormula(Me.Tipo)

    End Sub

    ''' <summary>
    ''' Valore stays unchanged when no formula is set. With a formula, an unparsable IP stores "",
    ''' because the formula returns "" on bad input.
    ''' </summary>
    Public Sub SetValoreDaFormula(ip As String, csmf As String)

        If Not Me.Formula Is Nothing Then
            Me.Valore = Me.Formula.Invoke(ip, csmf)
        End If

    End Sub

    Public Sub SetValoreDaFormula(mac As String)

        If Not Me.Formula Is Nothing Then
            Me.Valore = Me.Formula.Invoke(mac, "")
        End If

    End Sub

    ''' <summary>
    ''' Computes the expected value without storing it. Nothing here means no formula is set, which
    ''' differs from the "" that an invalid address yields.
    ''' </summary>
    Public Function GetValore(ip As String, csmf As String) As String

        Return If(
            Not Me.Formula Is Nothing,
            Me.Formula.Invoke(ip, csmf),
            Nothing
        )

    End Function

    Public Function GetValore(mac As String) As String

        Return If(
            Not Me.Formula Is Nothing,
            Me.Formula.Invoke(mac, ""),
            Nothing
        )

    End Function

    Public Function IsValid(ip As String, csmf As String) As Boolean

        ' An empty stored value fails early, so an invalid address, whose formula result is "",
        ' can never match. Under Option Compare Text the final equality ignores letter case.
        Return Not Me.Formula Is Nothing AndAlso
            Not Me.Valore Is Nothing AndAlso
            Not String.IsNullOrEmpty(Me.Valore) AndAlso
            Me.Valore <> "" AndAlso
            Me.Valore <> "00000000" AndAlso
            Me.Formula.Invoke(ip, csmf) = Me.Valore

    End Function

    Public Function IsValid(mac As String) As Boolean

        Return Not Me.Formula Is Nothing AndAlso
            Not Me.Valore Is Nothing AndAlso
            Not String.IsNullOrEmpty(Me.Valore) AndAlso
            Me.Valore <> "" AndAlso
            Me.Valore <> "00000000" AndAlso
            Me.Formula.Invoke(mac, "") = Me.Valore

    End Function

#End Region


#Region "Shared Methods"

    ''' <summary>Ritorna il codice della formula di default
    ''' associata ad una licenza</summary>
    Public Function GetDefaultFormulaCode(licenza As TipoLicenza) As Integer

        ' Gives each kind a distinct code that becomes licCode in the IP formula; unlisted kinds,
        ' Nulla and MacAddress among them, give 0.
        Select Case licenza

            Case TipoLicenza.Pitagora
                Return 1
            Case TipoLicenza.Schedine
                Return 2

            Case TipoLicenza.SelnoviaCli
                Return 3
            Case TipoLicenza.MasterOld
                Return 4
            Case TipoLicenza.MasterEuro
                Return 5
            Case TipoLicenza.Nomi
                Return 6

            ' The four providers share code 7 and are told apart only by the number from
            ' GetProviderPerLicenza.
            Case TipoLicenza.ProviderSnai, TipoLicenza.ProviderSisal, TipoLicenza.ProviderZalvonex, TipoLicenza.ProviderCogetech
                Return 7
            Case TipoLicenza.ProspettiQuote
                Return 8
            Case TipoLicenza.MasterPromozioni
                Return 9
            Case TipoLicenza.MasterAggiornamento
                Return 10
            Case TipoLicenza.Three
                Return 11
            Case TipoLicenza.One
                Return 12
            Case TipoLicenza.MasterNew
                Return 13
            Case TipoLicenza.MasterVoucher
                Return 14
            Case TipoLicenza.Two
                Return 15
            Case TipoLicenza.MasterMultiPunto
                Return 16
            Case TipoLicenza.MasterPuntoRemoto
                Return 17
            Case TipoLicenza.SelnoviaCliPromozioni
                Return 18
            Case TipoLicenza.SelnoviaCliAntiRiciclaggio
                Return 19
            Case TipoLicenza.Virtual
                Return 20
            Case TipoLicenza.MasterVirtual
                Return 21
            Case TipoLicenza.Psqf3
                Return 22
            Case TipoLicenza.SelnoviaMasterBase
                Return 23
            Case TipoLicenza.SelnoviaMasterGioco
                Return 24
            Case TipoLicenza.SelnoviaMasterPromozioni
                Return 25
            Case TipoLicenza.SelnoviaMasterMultiPunto
                Return 26
            Case TipoLicenza.SelnoviaMasterPuntoRemoto
                Return 27

            Case Else
                Return 0

        End Select

    End Function

    ''' <summary>Ritorna la formula di default associata ad una licenza</summary>
    <ComVisible(False)>
    Public Function GetDefaultFormula(licenzaTipo As TipoLicenza) As Func(Of String, String, String)

        ' Both branches return closures that call back into this instance for ParseMac and
        ' ParseIp.
        If licenzaTipo = TipoLicenza.MacAddress Then

            ' The second parameter is unused. The result is six bytes written as 12 hex digits, or
            ' "" when the address cannot be parsed.
            Return Function(mac As String, null As String) As String

                Dim hcode As String = ""

                ' Index 0 is unused. The bytes sit in 1..6 so that the mirror index 7 - i below
                ' pairs byte 1 with 6, 2 with 5 and 3 with 4.
                Dim [var](6) As Integer

                Try
                    ' ParseMac returns 12 upper-case hex digits or "", so the Substring calls
                    ' below always have enough characters.
                    mac = Me.ParseMac(mac)

                    If mac = "" Then
                        Return ""
                    End If

                    Dim tmp As Integer

                    For i As Integer = 0 To 5
                        [var](i + 1) = Convert.ToInt32(mac.Substring(i * 2, 2), 16)
                    Next

                    For i As Integer = 1 To 6
                        ' Each output byte is (byte + 9) times (mirror byte * (1 + i)), mod 255.
                        ' For "010101010101", i = 1 gives (1+9)*(1*2) = 20, which is hex 14; i =
                        ' 2..6 give 30, 40, 50, 60 and 70.
                        tmp = (([var](i) + 9) * ([var](7 - i) * (1 + i))) Mod 255
                        ' Each byte is prepended, so the last one computed comes first; the
                        ' example above returns "463C32281E14".
                        hcode = Right("00" & Hex(tmp), 2) & hcode
                    Next
                Catch ex As Exception
                    hcode = ""
                End Try

                Return hcode.ToUpperInvariant()

            End Function

        Else

            ' These codes are read once, when the closure is built, so the closure keeps them even
            ' if Tipo changes later.
            Dim licCode As Integer = Me.GetDefaultFormulaCode(licenzaTipo)
            Dim prvCode As Integer = Me.GetProviderPerLicenza(licenzaTipo)

            ' The result is four bytes written as 8 hex digits, or "" for an unparsable IP.
            Return Function(ip As String, csmf As String) As String

                Dim hcode As String = ""

                Dim csm As String = csmf
                ' Slots 1..4 hold the IP octets and the first four characters of csmf taken as
                ' single digits; index 0 is unused.
                Dim [var](4) As Integer
                Dim csmVar(4) As Integer

                Try
                    ip = Me.ParseIp(ip)

                    If ip = "" Then
                        Return ""
                    End If

                    Dim s() As String = ip.Split("."c)

                    For i As Integer = 1 To 4
                        [var](i) = CInt(Val(s(i - 1)))
                    Next

                    ' Mid past the end of csmf returns "", and Val of "" or of a non-digit is 0,
                    ' so a short csmf contributes zeros.
                    For i As Integer = 1 To 4
                        csmVar(i) = CInt(Val(Mid(csm, i, 1)))
                    Next

                    Dim tmp As Integer

                    For i As Integer = 1 To 4

                        tmp = ((csmVar(i) + licCode) * (([var](5 - i) * (1 + i)) - prvCode)) Mod 255
                        ' The example builds "FA000004". If prvCode exceeds the octet product, Mod
                        ' returns a negative value, and Right keeps the low two hex digits of its
                        ' 32-bit form: -3 becomes FD.
                        hcode = Right("00" & Hex(tmp), 2) & hcode

                    Next
                Catch ex As Exception
                    hcode = ""
                End Try

                Return hcode.Trim().ToUpperInvariant()

            End Function

        End If

    End Function

    ''' <summary>Esegue il controllo della validità di una licenza
    ''' per mezzo della formula standard</summary>
    Public Function DefaultIsValid(licenzaTipo As TipoLicenza, valoreLicenza As String, ip As String, csmf As String) As Boolean

        ' Builds a fresh default formula for licenzaTipo, independent of this instance's Tipo,
        ' Formula and Valore. The supplied value is trimmed and upper-cased first, the same way
        ' the Valore setter normalises it.
        Return Not valoreLicenza Is Nothing AndAlso
            Not String.IsNullOrEmpty(valoreLicenza) AndAlso
            valoreLicenza <> "" AndAlso
            valoreLicenza <> "00000000" AndAlso
            Me.GetDefaultFormula(licenzaTipo).Invoke(ip, csmf) = valoreLicenza.Trim().ToUpperInvariant

    End Function

    ''' <summary>Esegue il controllo della validità di una licenza
    ''' per mezzo della formula standard</summary>
    Public Function DefaultIsValid(licenzaTipo As TipoLicenza, valoreLicenza As String, mac As String) As Boolean

        Return Not valoreLicenza Is Nothing AndAlso
            Not String.IsNullOrEmpty(valoreLicenza) AndAlso
            valoreLicenza <> "" AndAlso
            valoreLicenza <> "00000000" AndAlso
            Me.GetDefaultFormula(licenzaTipo).Invoke(mac, "") = valoreLicenza.Trim().ToUpperInvariant()

    End Function

    ''' <summary>Ricava l'ip da testare
    ''' (ritorna una stringa vuota se il dato passato è invalido)</summary>
    Public Function ParseIp(ip As String) As String

        ' Nothing and "" return early, before Trim is called.
        If ip Is Nothing OrElse ip = "" Then
            Return ""
        End If

        ip = ip.Trim()

        ' The pattern is searched for, not anchored, so any string that contains a dotted quad of
        ' 0-255 values passes. The whole trimmed string is returned, not just the matched part.
        If Regex.IsMatch(ip, "\b(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\b") Then
            Return ip
        Else
            Return ""
        End If

    End Function

    ''' <summary>Ricava il mac address da testare
    ''' (ritorna una stringa vuota se il dato passato è invalido)</summary>
    Public Function ParseMac(mac As String) As String

        If mac Is Nothing OrElse mac = "" Then
            Return ""
        End If

        mac = mac.Trim()

        ' Twelve contiguous hex digits in either case pass straight through, upper-cased.
        If Regex.IsMatch(mac, "\b[0-9A-F]{12}\b", RegexOptions.IgnoreCase) Then

            Return mac.ToUpperInvariant()

        Else

            ' Otherwise the string is split on each non-hex character, and each piece is
            ' left-padded with zeros and cut to its last two characters. So "0:1A:2:33:4:5"
            ' becomes "001A02330405", and an empty piece adds "00".
            Dim parsedMac As String = Regex.Split(mac.ToUpperInvariant(), "[^0-9A-F]").
                Aggregate("", Function(s1 As String, s2 As String) s1 & ("00" & s2).Substring(s2.Length, 2))

            ' The rebuilt string must again be exactly 12 hex digits, so input with too few or too
            ' many groups returns "".
            Return If(
                Regex.IsMatch(parsedMac, "\b[0-9A-F]{12}\b"),
                parsedMac,
                ""
            )

        End If

    End Function

#End Region

End Class


End Namespace
