' Zone-list request that targets leggi_casse_selfXML.asp and sends tipo_file=elenco_zone alongside
' ApiBase's cn and pvend values. OnTest stays False unless it is set.
Option Explicit On
Option Strict Off

Imports PriroLor.Communication.Net

Namespace Communication.Protocol.Zalvonex.CassaSelf.Api

    Friend Class GetElencoZone
        Inherits ApiBase

        Public Overrides ReadOnly Property Api() As String
            Get
                Return "leggi_casse_selfXML.asp"
            End Get
        End Property

        <UriHelper.UriQueryValue("tipo_file")> _
        Overridable ReadOnly Property TipoFile() As String
            Get
                Return "elenco_zone"
            End Get
        End Property

    End Class

End Namespace
