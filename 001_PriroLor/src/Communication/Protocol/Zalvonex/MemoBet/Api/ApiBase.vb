' Base for MemoBet requests; IdCN and IdPv are exposed as the query values idCN and idPV and
' default to 0. GetAbilMemobet adds no members of its own.
Namespace Communication.Protocol.Zalvonex.MemoBet.Api

    Friend MustInherit Class ApiBase

        <Communication.Net.UriHelper.UriQueryValue("idCN")>
        Public Overridable Property IdCN As UInteger = 0

        <Communication.Net.UriHelper.UriQueryValue("idPV")>
        Public Overridable Property IdPv As UInteger = 0


    End Class

    Friend Class GetAbilMemobet
        Inherits ApiBase
    End Class

End Namespace
