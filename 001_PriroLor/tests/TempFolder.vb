Imports System.IO

''' <summary> A fresh temp folder per test, removed afterwards. </summary>
Public MustInherit Class TempFolder
    Implements IDisposable
    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "priro-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Gate.Open()
        Directory.CreateDirectory(Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub
End Class
