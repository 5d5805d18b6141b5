' Maps one zone element of the "elenco_zone" list: internal id, zone number, description and till
' count.
Namespace Communication.Protocol.Zalvonex.CassaSelf.Xml

    Public Class Zona
        <System.Xml.Serialization.XmlElement("id_zona")>
        Public Property Id As Integer
        <System.Xml.Serialization.XmlElement("num_zona")>
        Public Property Numero As Integer

        <System.Xml.Serialization.XmlElement("descrizione")>
        Public Property Descrizione As String
        <System.Xml.Serialization.XmlElement("numero_casse")>
        Public Property NumeroCasse As Integer

    End Class
End Namespace
