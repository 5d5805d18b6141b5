' Maps one till element of a zone's till list, with enabled and busy flags carried as bytes and
' exposed as booleans.
Namespace Communication.Protocol.Zalvonex.CassaSelf.Xml

    Public Class Cassa
        <System.Xml.Serialization.XmlElement("id_client_fisico")>
        Public Property IdClientFisico As String
        <System.Xml.Serialization.XmlElement("id_tag")>
        Public Property IdTag As Integer
        <System.Xml.Serialization.XmlElement("ip")>
        Public Property Ip As String
        <System.Xml.Serialization.XmlElement("cassa_abilitata")>
        Public Property CassaAbilitata As Byte
        ''' <summary>
        ''' Only the exact value 1 counts as enabled; 0, 2 or any other byte reads as False.
        ''' </summary>
        Public ReadOnly Property Abilitata As Boolean
            Get
                Return CassaAbilitata = 1
            End Get
        End Property


        <System.Xml.Serialization.XmlElement("cassa_occupata")>
        Public Property CassaOccupata As Byte
        ''' <summary>
        ''' Same rule as Abilitata: only 1 means busy.
        ''' </summary>
        Public ReadOnly Property Occupata As Boolean
            Get
                Return CassaOccupata = 1
            End Get
        End Property

    End Class
End Namespace
