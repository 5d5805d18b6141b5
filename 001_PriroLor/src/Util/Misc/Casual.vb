Imports PriroLor.Advance.Authentication
Namespace Util.Misc

    ''' <summary>
    ''' Tool for generating casual numbers
    ''' </summary>
    <ComClass(Casual.ClassId, Casual.InterfaceId, Casual.EventsId)>
    Public Class Casual

        ' The following GUIDs are used by the COM identity of the class. 
        ' If you change them, existing clients will no longer be able to access the class.
        Public Const ClassId As String = "9bb80b4a-c127-4156-8a91-68904da51617"
        Public Const InterfaceId As String = "f9250d5b-ad95-456c-91e4-c93416f63fe2"
        Public Const EventsId As String = "aaea3a38-983c-42dd-bdbc-b2ae4bd1e3ef"

        ''' <summary>
        ''' Shared by all instances, so constructing any instance or calling Init reseeds the
        ''' generator every instance draws from.
        ''' </summary>
        Protected Shared random As Random

        Protected min As Integer
        Protected max As Integer

        Public Sub New()
            PrireLia.IsAuthorized(ClassId)

            Me.Init()
        End Sub

        Public Sub New(ByVal initVal As Integer, Optional ByVal minValue As Integer = 0, Optional ByVal maxValue As Integer = Integer.MaxValue)
            PrireLia.IsAuthorized(ClassId)

            Me.Init(initVal, minValue, maxValue)
        End Sub

        ''' <summary>
        ''' Initializes the seed for generating casual numbers.
        ''' </summary>
        Public Sub Init(Optional ByVal initValue As Integer = 0, Optional ByVal minValue As Integer = 0, Optional ByVal maxValue As Integer = Integer.MaxValue)
            Me.MinValue = minValue
            Me.MaxValue = maxValue
            ' A fixed seed gives a repeatable sequence; the default seed 0 yields the same numbers
            ' on every run.
            Casual.random = New Random(initValue)
        End Sub

        ''' <summary>
        ''' Get/Set the minum value to generate
        ''' </summary>
        Public Property MinValue() As Integer
            Get
                Return Me.min
            End Get
            Set(ByVal value As Integer)
                Me.min = value
            End Set
        End Property

        ''' <summary>
        ''' Get/Set the maxum value to generate
        ''' </summary>
        Public Property MaxValue() As Integer
            Get
                Return Me.max
            End Get
            Set(ByVal value As Integer)
                Me.max = value
            End Set
        End Property

        ''' <summary>
        ''' Returns a random integer between MinValue and MaxValue.
        ''' </summary>
        Public Function [NextInt]() As Integer
            ' Random.Next excludes its upper bound, so 1 is added to make MaxValue inclusive. At
            ' Integer.MaxValue adding 1 would overflow, so that value itself is never returned.
            ' Example: MinValue 1, MaxValue 6 gives 1 to 6.
            If Me.MaxValue = Integer.MaxValue Then
                Return random.Next(Me.MinValue, Integer.MaxValue)
            End If
            ' Random.Next throws ArgumentOutOfRangeException when MinValue is greater than
            ' MaxValue.
            Return random.Next(Me.MinValue, Me.MaxValue + 1)
        End Function

        ''' <summary>
        ''' Returns a non-negative random integer that is not greater than the specified maximum.
        ''' </summary>
        ''' <param name="maxValue">The maximum value to be generated at most.</param>
        Public Function [NextInt](ByVal maxValue As Integer) As Integer
            ' Returns 0 to maxValue inclusive, e.g. 5 gives 0 to 5. At Integer.MaxValue, as in the
            ' parameterless overload, that value itself is never returned.
            If maxValue = Integer.MaxValue Then Return random.Next(Integer.MaxValue)
            Return random.Next(maxValue + 1)
        End Function

        ''' <summary>
        ''' Returns a random integer that is between the specified minimum and maximum.
        ''' </summary>
        ''' <param name="minValue">The minimum value to be generated at least.</param>
        ''' <param name="maxValue">The maximum value to be generated at most.</param>
        Public Function [NextInt](ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
            If maxValue = Integer.MaxValue Then Return random.Next(minValue, Integer.MaxValue)
            Return random.Next(minValue, maxValue + 1)
        End Function

    End Class

End Namespace
