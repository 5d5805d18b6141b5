Imports PriroLor.Util.Extensions

Namespace Util.Json
''' <summary>
''' Oggetto JSON associato ad un file JSON<br/>
''' Per caricare il file anche criptato usare una stessa EncryptKey pubblica o condivisa
''' </summary>
<ComClass(JSettings.ClassId, JSettings.InterfaceId, JSettings.EventsId)>
Public Class JSettings
	Inherits JObj

	Public Const ClassId As String = "5618e5e1-2856-41c2-813f-d5d48d62d8c2"
	Public Const InterfaceId As String = "d8208dcd-2c75-4c0f-b92f-31d85c8abccd"
	Public Const EventsId As String = "c54efa8c-9e7c-4700-8280-21b42f209100"

	Protected jFile As String

	Protected jKey As String

	Protected jhuman As String

	Public Sub New()
		Me.New(Nothing, Nothing, True)
	End Sub

  ''' <summary>
  ''' Crea un oggetto JSON associato al percorso di un file JSON
  ''' </summary>
  ''' <param name="file">
  ''' Nome completo del file
  ''' </param>
	''' <param name="encryptKey">
  ''' Chiave di crittografia i dati al salvataggio
  ''' </param>
  ''' <param name="humanReadable">
  ''' Indica se l'output JSON dovrà essere <see cref="humanReadable">human-readable</see>
  ''' </param>
  ''' <remarks></remarks>
  Public Sub New(ByVal file As String, Optional encryptKey As String = Nothing, Optional humanReadable As Boolean = True)
    Me.File = file
    Me.EncryptKey = encryptKey
    Me.HumanReadable = humanReadable
  End Sub

  Public ReadOnly Property JObj As JObj
  	Get
  		Return Me
  	End Get
  End Property

  ''' <summary>
  ''' Nome completo del file associato
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
	Public Property File As String
		Get
		  Return jFile
		End Get
    Set(value As String)
      jFile = value
    End Set
  End Property

  ''' <summary>
  ''' Chiave di crittografia dati al salvataggio
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
	Public Property EncryptKey As String
		Get
		  Return jKey
		End Get
    Set(value As String)
      jKey = value
    End Set
  End Property

  ''' <summary>
  ''' Indica se l'output del file JSON sarà <see cref="humanReadable">human-readable</see>
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
	Public Property HumanReadable As Boolean
		Get
		  Return CBool(jhuman)
		End Get
    Set(value As Boolean)
      jhuman = CStr(value)
    End Set
  End Property

  ''' <summary>
  ''' Carica il file di configurazione associato
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
	Public Function Load() As Boolean
		Return LoadFromFile(File, EncryptKey, JsonDeserializeStrategy.LoadObject)
	End Function

  ''' <summary>
  ''' Salva la configurazione corrente nel file associato
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
	Public Function Save() As Boolean
    Return SaveToFile(File, EncryptKey, HumanReadable)
	End Function

	''' <summary>
	''' Restituisce una copia dell'oggetto corrente
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function Clone() As JSettings
		Return Me.DeepCopyBySerialization(Of JSettings)()
	End Function

End Class
End Namespace
