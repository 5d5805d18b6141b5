Namespace Communication.Net.Http.Api

''' <summary>Rappresenta una generica chiamata ad Api Rest Connector con input e output generici</summary>
''' <typeparam name="Request">Il tipo dell'oggetto da fornire come dato di Request</typeparam>
''' <typeparam name="Response">Il tipo dell'oggetto contenuto all'interno di Response.Data dopo la deserializzazione</typeparam>
Friend Class ApiCall(Of Request, Response)

    ''' <summary>Contiene i valori di ritorno generici da utilizzare quando si esegue una chiamata ad API</summary>
    Protected _apiResponse As ApiResponse

    ''' <summary>Oggetto da fornire come dato di Request</summary>
    Protected _requestObj As Request

    ''' <summary>Contiene l'oggetto HttpRequest creato a partire dall'oggetto Request ed effettivamente utilizzato per
    ''' eseguire la chiamata ad API</summary>
    Protected _httpRequest As HttpRequest

    ''' <summary>Contiene l'oggetto Response ricevuto come risposta alla chiamata ad API</summary>
    Protected _responseObj As Response

    ''' <summary>Contiene l'oggetto HttpResponse ricevuto come risposta alla chiamata ad API</summary>
    Protected _httpResponse As HttpResponse

    ''' <summary>Restituisce o imposta un oggetto ApiResponse, che viene utilizzato per intraprendere una chiamata ad API</summary>
    Public Property ApiResponse() As ApiResponse
        Get
            Return Me._apiResponse
        End Get
        Set(value As ApiResponse)
            Me._apiResponse = value
        End Set
    End Property

    ''' <summary>Restituisce o imposta un oggetto owner di Request, il cui contenuto viene utilizzato per formattare la
    ''' body della richiesta ad API</summary>
    Public Property RequestObj() As Request
        Get
            Return Me._requestObj
        End Get
        Set(value As Request)
            Me._requestObj = value
        End Set
    End Property

    ''' <summary>Restituisce o imposta un oggetto HttpRequest, che rappresenta la richiesta effettivamente eseguita
    ''' per chiamare l'API remota</summary>
    Public Property HttpRequest() As HttpRequest
        Get
            Return Me._httpRequest
        End Get
        Set(value As HttpRequest)
            Me._httpRequest = value
        End Set
    End Property

    ''' <summary>Restituisce o imposta un oggetto owner di Response, il cui contenuto è il risultato della chiamata
    ''' ad API</summary>
    Public Property ResponseObj() As Response
        Get
            Return Me._responseObj
        End Get
        Set(value As Response)
            Me._responseObj = value
        End Set
    End Property

    ''' <summary>Restituisce o imposta un oggetto HttpResponse associato a questa chiamata</summary>
    Public Property HttpResponse() As HttpResponse
        Get
            Return Me._httpResponse
        End Get
        Set(value As HttpResponse)
            Me._httpResponse = value
        End Set
    End Property

    ''' <summary>Costruttore per uso interno</summary>
    Public Sub New(Optional requestObject As Request = Nothing)
        Me.ApiResponse = New ApiResponse()
        Me.RequestObj = requestObject
        Me.HttpRequest = Nothing
        Me.ResponseObj = Nothing
        Me.HttpResponse = Nothing
    End Sub

End Class

''' <summary>Rappresenta i dati di ritorno generici da utilizzare quando si esegue una chiamata ad API</summary>
<Microsoft.VisualBasic.ComClass(ApiResponse.ClassId, ApiResponse.InterfaceId, ApiResponse.EventsId)>
Public Class ApiResponse

#Region "COM"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "05aba6a8-5318-49bb-bd2d-c47a819d1ca2"
    Public Const InterfaceId As String = "250db196-7b59-47ae-ab40-214b0e5ac54b"
    Public Const EventsId As String = "0b5ee9d7-2f7a-4c85-9148-22284dc953af"
#End Region

    ''' <summary>Rappresenta lo stato di una chiamata API</summary>
    Public Enum ApiStatus

        ''' <summary>La chiamata non è ancora stata eseguita</summary>
        NotPerformed = -1

        ''' <summary>Si è verificato un errore durante la chiamata</summary>
        [Error] = 0

        ''' <summary>La chiamata è stata eseguita correttamente</summary>
        [Ok] = 1

        ''' <summary>Eccezione non gestita</summary>
        UnhandledException = 2

        ''' <summary>Classe contenitore non inizializzata</summary>
        ClientNotInitialized = 3

        ''' <summary>Errore generico di Context (protocollo, ip o porta non valida)</summary>
        ContextGenericError = 10

        ''' <summary>Contesto non presente</summary>
        ContextNotInitialized = 11

        ''' <summary>Il contesto non ha tutti i dati necessari</summary>
        ContextDataMissing = 12

        ''' <summary>I dati all'interno del context non sono validi</summary>
        ContextDataError = 13

        ''' <summary>Errore generico di creazione dell'oggetto HttpRequest</summary>
        RequestGenericError = 20

        ''' <summary>Impossibile creare l'oggetto HttpRequest perchè mancano parametri</summary>
        RequestMissingError = 21

        ''' <summary>Impossibile determinare un Uri a partire da tutti i tasselli presenti</summary>
        RequestUrlFormatError = 22

        ''' <summary>Errore generico durante la creazione dell'oggetto HttpRequest</summary>
        RequestCreatingError = 23

        ''' <summary>Errore durante la serializzazione della Request</summary>
        RequestSerializationError = 24

        ''' <summary>Errore durante la chiamata REST API remota</summary>
        RequestPerformingError = 25

        ''' <summary>Errore generico durante la ricezione della Response</summary>
        ResponseGenericError = 30

        ''' <summary>Impossibile ricevere la response dal servizio remoto</summary>
        ResponseReceivingError = 31

        ''' <summary>Impossibile creare l'oggetto Response perchè mancano parametri</summary>
        ResponseMissingError = 32

        ''' <summary>Errore durante la creazione dell'oggetto Response</summary>
        ResponseCreatingError = 33

        ''' <summary>Errore durante la deserializzazione della Response</summary>
        ResponseDeserializationError = 34

    End Enum

    Protected internalStatus As ApiStatus
    Protected description As String
    Protected resultData As Util.Json.JObj
    Protected request As HttpRequest
    Protected response As HttpResponse

    ''' <summary>Costruttore per uso interno, prevede che tutti i propri dati siano validi</summary>
    Friend Sub New()
        Me.New(ApiStatus.NotPerformed, "Api non chiamata")
    End Sub

    ''' <summary>Costruttore per uso interno, prevede che tutti i propri dati siano validi</summary>
    Friend Sub New(initialStatus As ApiStatus, Optional description As String = "",
                   Optional request As HttpRequest = Nothing, Optional response As HttpResponse = Nothing)
        Me.Status = initialStatus
        Me.StatusDescription = description
        Me.Data = New Util.Json.JObj()
        Me.HttpRequest = request
        Me.HttpResponse = response
    End Sub

    ''' <summary>Indica se lo stato della Api è pari a ApiStatus.Ok</summary>
    Public ReadOnly Property Ok() As Boolean
        Get
            Return Me.Status = ApiStatus.Ok
        End Get
    End Property

    ''' <summary>Indica lo stato in cui si trova la chiamata API eseguita, se questa è ancora in esecuzione lo stato è
    ''' impostato a ApiStatus.NotPerformed</summary>
    Public Property Status() As ApiStatus
        Get
            Return Me.internalStatus
        End Get
        Protected Set(value As ApiStatus)
            Me.internalStatus = value
        End Set
    End Property

    ''' <summary>Eventuali dettagli sullo stato</summary>
    Public Property StatusDescription() As String
        Get
            Return Me.description
        End Get
        Protected Set(value As String)
            Me.description = value
        End Set
    End Property

    ''' <summary>Contiene i dati grezzi ricevuti in risposta all'API</summary>
    Public Property Data() As Util.Json.JObj
        Get
            Return Me.resultData
        End Get
        Protected Set(value As Util.Json.JObj)
            Me.resultData = value
        End Set
    End Property

    ''' <summary>Restituisce o imposta un oggetto HttpRequest, che rappresenta la richiesta effettivamente eseguita
    ''' per chiamare l'API remota</summary>
    Public Property HttpRequest() As HttpRequest
        Get
            Return Me.request
        End Get
        Protected Set(value As HttpRequest)
            Me.request = value
        End Set
    End Property

    ''' <summary>Restituisce o imposta un oggetto HttpResponse associato a questa chiamata</summary>
    Public Property HttpResponse() As HttpResponse
        Get
            Return Me.response
        End Get
        Protected Set(value As HttpResponse)
            Me.response = value
        End Set
    End Property

End Class

End Namespace
