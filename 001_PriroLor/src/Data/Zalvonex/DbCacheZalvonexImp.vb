' Builds a three-level tree in the inherited cache one node at a time. CreateAvvenimento adds a
' new AvvenimentoZalvonex to the base collection and makes it current. CreateScommessa attaches a
' ScommessaZalvonex to that current node and makes it current. CreateEsito attaches an
' EsitoZalvonex to the current scommessa. Calls must follow that order, because CreateScommessa
' and CreateEsito return False until their parent exists. The class is exposed to COM under the
' three identifier constants.
Imports SelreMex.Data.Zalvonex
Imports SelreMex.Util

Namespace Data.Zalvonex
<ComClass(DbCacheZalvonexImp.ClassId, DbCacheZalvonexImp.InterfaceId, DbCacheZalvonexImp.EventsId)>
Public Class DbCacheZalvonexImp
    Inherits SelreMex.Data.Zalvonex.Db.DbCacheZalvonex


    ''' <summary>
    ''' classId
    ''' </summary>
    Public Const ClassId As String = "55725e17-0332-4fc3-8dab-f4147bdd3408"
    Public Const InterfaceId As String = "a5d3b3fd-b7c1-4481-b91d-084d04d2a7ed"
    Public Const EventsId As String = "fe10d949-f351-42ba-9411-0c5ffce4cafd"

    ''' <summary>
    ''' These are the current parents for the next CreateScommessa and CreateEsito calls. Both start
    ''' as Nothing.
    ''' </summary>
    Protected avvenimentoAttivo As AvvenimentoZalvonex
    Protected scommessaAttiva As ScommessaZalvonex

    Public Sub New()
        MyBase.New
        ' The PrireLia check is called with this class's ClassId right after base construction.
        Advance.Authentication.PrireLia.IsAuthorized(ClassId)
    End Sub

    Public Function CreateAvvenimento(ByVal pali As Integer, ByVal avve As Integer, ByVal dici As Integer, ByVal mani As Integer, ByVal stato As Byte, ByVal descr As String, ByVal data As String, ByVal idAvve As Integer, ByVal attivo As Boolean, ByVal isStatusProvider As Boolean, ByVal live As Boolean, ByVal idAlias As String) As Boolean
        ' This replaces the current avvenimento but leaves scommessaAttiva as it was. Until
        ' CreateScommessa runs again, CreateEsito keeps adding to the scommessa created under the
        ' previous avvenimento.
        avvenimentoAttivo = New AvvenimentoZalvonex(pali, avve)
        avvenimentoAttivo.Disciplina = dici
        avvenimentoAttivo.Manifestazione = mani
        avvenimentoAttivo.Stato = stato
        avvenimentoAttivo.Descrizione = descr
        avvenimentoAttivo.DataStr = data
        avvenimentoAttivo.IdAvvenimento = idAvve
        avvenimentoAttivo.IsAttivo = attivo
        avvenimentoAttivo.IsStatusProvider = isStatusProvider
        avvenimentoAttivo.IsLive = live
        avvenimentoAttivo.IdAlias = idAlias
        Dim res As DateTime
        ' DataStr always keeps the raw text. Data is set only when that text parses under the
        ' current culture; otherwise it keeps whatever value AvvenimentoZalvonex gave it.
        If DateTime.TryParse(data, res) Then
            avvenimentoAttivo.Data = res
        End If
        Return MyBase.Add(avvenimentoAttivo)
    End Function

    Public Function CreateScommessa(ByVal tscom As Integer, ByVal infoAgg As Integer, ByVal live As Boolean, ByVal descr As String, ByVal stato As Byte, ByVal attiva As Boolean, ByVal minMultipla As Byte, ByVal maxMultipla As Byte, ByVal importoMax As Integer, ByVal idScom As Integer, ByVal isStatusProvider As Boolean, ByVal isLegature As Boolean, ByVal isQuoteProvider As Boolean, priorità As Byte) As Boolean
        If avvenimentoAttivo Is Nothing Then Return False
        scommessaAttiva = New ScommessaZalvonex(tscom, infoAgg, live)
        scommessaAttiva.Descrizione = descr
        scommessaAttiva.Stato = stato
        scommessaAttiva.IsAttiva = attiva
        scommessaAttiva.MinMultipla = minMultipla
        scommessaAttiva.MaxMultipla = maxMultipla
        scommessaAttiva.ImportoMax = importoMax
        scommessaAttiva.IdScommessa = idScom
        scommessaAttiva.IsStatusProvider = isStatusProvider
        scommessaAttiva.IsLegature = isLegature
        scommessaAttiva.IsQuoteProvider = isQuoteProvider
        scommessaAttiva.Priorità = priorità
        Return avvenimentoAttivo.Add(scommessaAttiva)
    End Function

    Public Function CreateEsito(ByVal codice As Byte, ByVal descr As String, ByVal quota As Integer, ByVal stato As Byte) As Boolean
        If scommessaAttiva Is Nothing Then Return False
        Dim esito = New EsitoZalvonex(codice)
        esito.Descrizione = descr
        esito.Quota = quota
        esito.Stato = stato
        Return scommessaAttiva.Add(esito)
    End Function

    Public ReadOnly Property DdCacheSizeBytes As Integer
        Get
            ' CInt throws OverflowException if the raw size exceeds Integer.MaxValue, roughly 2
            ' GB.
            Return CInt(avvenimenti.SizeRawBytes())
        End Get
    End Property

End Class
End Namespace
