Namespace Util.SelnoviaThreading
<System.Runtime.InteropServices.ComVisible(False)>
Public Class Sync(Of T)
    Private _ref As T
    Private _lock As New Object

    Public Sub New(Optional item As T = Nothing)
        _ref = item
    End Sub
    ''' <summary>
    ''' Ottiene o imposta il valore dell'elemento senza effettuare alcun controllo di concorrenza.
    ''' </summary>
    ''' <value>Valore dell'elemento</value>
    ''' <returns>Valore dell'elemento senza alcun controllo di concorrenza</returns>
    Public Property Item As T
        Get
            Return _ref
        End Get
        Set(value As T)
            _ref = value
        End Set
    End Property
    ''' <summary>
    ''' Ottiene o imposta il valore dell'elemento in maniera concorrente (atomico).
    ''' </summary>
    ''' <value>Valore dell'elemento</value>
    ''' <returns>Valore dell'elemento sincronizzato</returns>
    Public Property ItemSync As T
        Get
            Dim val As T
            SyncLock _lock
                val = Me._ref
            End SyncLock
            Return val
        End Get
        Set(value As T)
            SyncLock _lock
                Me._ref = value
            End SyncLock
        End Set
    End Property
    ''' <summary>
    ''' Ottiene l'oggetto con il quale il valore dell'elemento è stato bloccato.
    ''' </summary>
    ''' <value>Istanza generica</value>
    ''' <returns>Oggetto corrente bloccato</returns>
    Public ReadOnly Property [Lock] As Object
        Get
            Return _lock
        End Get
    End Property
    Public Shared Operator =(y As Sync(Of T), x As Sync(Of T)) As Boolean
        If x Is Nothing OrElse x.Item Is Nothing OrElse y Is Nothing OrElse y.Item Is Nothing Then Return False
        Return x.Item.Equals(y.Item)
    End Operator
    Public Shared Operator <>(y As Sync(Of T), x As Sync(Of T)) As Boolean
        If x Is Nothing OrElse x.Item Is Nothing OrElse y Is Nothing OrElse y.Item Is Nothing Then Return True
        Return Not x.Item.Equals(y.Item)
    End Operator
End Class
End Namespace
