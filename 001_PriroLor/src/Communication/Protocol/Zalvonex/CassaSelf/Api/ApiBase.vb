' Base for request descriptions under the cassaself path. Subclasses supply the page name in Api,
' and Path puts it after Service. CodiceConcessione and CodicePuntoVendita are sent as the cn and
' pvend query values.
Option Explicit On
Option Strict Off

Imports PriroLor.Communication.Net

Namespace Communication.Protocol.Zalvonex.CassaSelf.Api

    Friend MustInherit Class ApiBase

        Protected Const SERVICE_PATH As String = "cassaself"
        Protected Const TEST_PATH As String = "test"

        MustOverride ReadOnly Property Api() As String

        Public Sub New()
            OnTest = False
        End Sub

        Public Property OnTest() As Boolean

        Overridable ReadOnly Property Service() As String
            Get
                If OnTest Then
                    Return TEST_PATH & "/" & SERVICE_PATH
                Else
                    Return SERVICE_PATH
                End If
            End Get
        End Property

        ReadOnly Property Path() As String
            Get
                ' With OnTest True and Api "x.asp" this gives "test/cassaself/x.asp"; with False
                ' it gives "cassaself/x.asp".
                Return Service & "/" & Api
            End Get
        End Property

        <UriHelper.UriQueryValue("cn")> _
        Overridable Property CodiceConcessione() As Integer

        <UriHelper.UriQueryValue("pvend")> _
        Overridable Property CodicePuntoVendita() As Integer

    End Class

End Namespace
