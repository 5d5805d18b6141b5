Namespace Util.Misc
    ''' <summary>
    ''' A collection that also hands out its items as an array, for callers that can't enumerate.
    ''' </summary>
    Public Interface ILegacyEnumerable(Of T)
        Inherits IEnumerable(Of T)
        Function GetLegacyEnumerator() As T()
    End Interface
End Namespace
