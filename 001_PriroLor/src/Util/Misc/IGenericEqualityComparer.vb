Namespace Util.Misc
    ''' <summary>
    ''' An item that gives a value to remember it by, and recognises that value again.
    ''' </summary>
    Public Interface IGenericEqualityComparer
        Function GetHashValue() As Object
        Overloads Function Equals(hashValue As Object) As Boolean
    End Interface
End Namespace
