' Zone-specific request: keeps GetElencoZone's page, changes the tipo_file value to
' elenco_casse_zona and adds the zone id as id_zona.
Option Explicit On
Option Strict Off

Imports PriroLor.Communication.Net

Namespace Communication.Protocol.Zalvonex.CassaSelf.Api

    Friend Class GetElencoCasseZona
        Inherits GetElencoZone

        Public Sub New()
        End Sub

        Overrides ReadOnly Property TipoFile() As String
            Get
                Return "elenco_casse_zona"
            End Get
        End Property

        <UriHelper.UriQueryValue("id_zona")> _
        Overridable Property IdZona() As Integer

    End Class

End Namespace
