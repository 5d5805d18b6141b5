' Initialization request to cassa_self_inizializza.asp, carrying identifiers, amounts and five
' enable flags as query values. Each flag is a public Boolean with a protected Byte companion that
' carries the query attribute, so the query gets 1 or 0 rather than Boolean.ToString's True or
' False.
Option Explicit On
Option Strict Off

Imports PriroLor.Communication.Net

Namespace Communication.Protocol.Zalvonex.CassaSelf.Api

    Friend Class InizializzaCassaSelf
        Inherits ApiBase

        ''' <summary>
        ''' These defaults give Psqf_prematch=1, Psqf_live=1, Psip=0, Psv=1 and concorsi=0 until a
        ''' caller changes the Booleans.
        ''' </summary>
        Public Sub New()
            SportPrematchAbilitato = True
            SportLiveAbilitato = True
            IppicaAbilitata = False
            VirtualAbilitato = True
            ConcorsiAbilitati = False
        End Sub

        Public Overrides ReadOnly Property Api() As String
            Get
                Return "cassa_self_inizializza.asp"
            End Get
        End Property

        <UriHelper.UriQueryValue("id_tag")> _
        Overridable Property IdTag() As Short

        <UriHelper.UriQueryValue("id_client_fisico")> _
        Overridable Property IdClientFisico() As String

        <UriHelper.UriQueryValue("prepagato")> _
        Overridable Property ImportoCassa() As Integer

        <UriHelper.UriQueryValue("importo_max")> _
        Overridable Property MaxImportoPerTicket() As Integer

        Overridable Property SportPrematchAbilitato() As Boolean
        <UriHelper.UriQueryValue("Psqf_prematch")> _
        Protected Overridable ReadOnly Property PsqfPrematch() As Byte
            Get
                Return CByte(If(SportPrematchAbilitato, 1, 0))
            End Get
        End Property

        Overridable Property SportLiveAbilitato() As Boolean
        <UriHelper.UriQueryValue("Psqf_live")> _
        Protected Overridable ReadOnly Property PsqfLive() As Byte
            Get
                Return CByte(If(SportLiveAbilitato, 1, 0))
            End Get
        End Property

        Overridable Property IppicaAbilitata() As Boolean
        <UriHelper.UriQueryValue("Psip")> _
        Protected Overridable ReadOnly Property Psip() As Byte
            Get
                Return CByte(If(IppicaAbilitata, 1, 0))
            End Get
        End Property

        Overridable Property VirtualAbilitato() As Boolean
        <UriHelper.UriQueryValue("Psv")> _
        Protected Overridable ReadOnly Property Psv() As Byte
            Get
                Return CByte(If(VirtualAbilitato, 1, 0))
            End Get
        End Property

        Overridable Property ConcorsiAbilitati() As Boolean
        <UriHelper.UriQueryValue("concorsi")> _
        Protected Overridable ReadOnly Property Concorsi() As Byte
            Get
                Return CByte(If(ConcorsiAbilitati, 1, 0))
            End Get
        End Property

    End Class

End Namespace
