' XML root types for outcome, error and list replies, read by XmlSerializer in the client's
' SendRequest.
Namespace Communication.Protocol.Zalvonex.CassaSelf.Xml

    <System.Xml.Serialization.XmlRoot("esito")>
    Public Class Esito
        <System.Xml.Serialization.XmlElement("id")>
        Public Property Id As Int32

        <System.Xml.Serialization.XmlElement("descrizione")>
        Public Property Descrizione As String
    End Class

    ''' <summary>
    ''' Same fields as Esito under an "errore" root, so an error reply can be deserialized on its
    ''' own after the expected type fails.
    ''' </summary>
    <System.Xml.Serialization.XmlRoot("errore")>
    Public Class Errore
        Inherits Esito

    End Class

    <System.Xml.Serialization.XmlRoot("elenco_casse_zona")>
    Public Class ElencoCasseZona

        ''' <summary>
        ''' Repeated "cassa" elements sit directly under the root with no wrapper, and the list
        ''' starts empty, so a document with no tills gives an empty list rather than Nothing.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("cassa")>
        Public Property Casse() As List(Of Cassa) = New List(Of Cassa)

    End Class
    <System.Xml.Serialization.XmlRoot("elenco_zone")>
    Public Class ElencoZone

        <System.Xml.Serialization.XmlElement("zona")>
        Public Property Zone() As List(Of Zona) = New List(Of Zona)

    End Class
End Namespace
