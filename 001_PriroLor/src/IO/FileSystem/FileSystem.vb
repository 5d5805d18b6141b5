' Wraps My.Computer.FileSystem file and directory calls so that each method reports failure
' through a Boolean or an empty result instead of throwing. FileExist and DirectoryExist are the
' guards the other methods call first, and both treat a null or empty path as absent. Writing
' requires an existing file, so callers run CreateFile before WriteFile. Deleting treats a missing
' target as success. Option Compare Text makes the string comparisons in this file
' case-insensitive.
Option Compare Text

Namespace IO.FileSystem
<ComClass(FileSystem.ClassId, FileSystem.InterfaceId, FileSystem.EventsId)>
Public Class FileSystem

    ''' <summary>
    ''' classId
    ''' </summary>
    Public Const ClassId As String = "2f8306ab-e8d7-4e55-be77-b1f0ce953fe5"
    Public Const InterfaceId As String = "46da6d03-d628-4af0-b5dd-f35ba9bb2878"
    Public Const EventsId As String = "23a23428-a84f-4ffe-bc5c-9d68af0ac259"

    '##############################################################################################################
    '###    Constructors
    '##############################################################################################################

    Public Sub New()
        ' The PrireLia check is called with this class's ClassId on every construction.
        Advance.Authentication.PrireLia.IsAuthorized(ClassId)
    End Sub

    '##############################################################################################################
    '###    Exist
    '##############################################################################################################

    ''' <summary>
    ''' checks if the file exists
    ''' </summary>
    ''' <param name="fileName">file name</param>
    ''' <returns>Boolean</returns>
    Public Function FileExist(ByVal fileName As String) As Boolean
        ' A null or empty name returns False without touching the disk. A path naming a directory
        ' also returns False, and any exception is reported as False.
        If fileName Is Nothing OrElse fileName = String.Empty Then Return False
        Try
            Return My.Computer.FileSystem.FileExists(fileName)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' checks if the directory exists
    ''' </summary>
    ''' <param name="directory">directory name</param>
    ''' <returns>Boolean</returns>
    Public Function DirectoryExist(ByVal directory As String) As Boolean
        If directory Is Nothing OrElse directory = String.Empty Then Return False
        Try
            Return My.Computer.FileSystem.DirectoryExists(directory)
        Catch ex As Exception
            Return False
        End Try
    End Function

    '##############################################################################################################
    '###    Create
    '##############################################################################################################

    ''' <summary>
    ''' creates a new file
    ''' </summary>
    ''' <param name="fileName">file name</param>
    ''' <returns>Boolean</returns>
    Public Function CreateFile(ByVal fileName As String) As Boolean
        ' An existing file is left as it is, not truncated, so this returns True and keeps its
        ' content. Otherwise an empty file is written with append False.
        If FileExist(fileName) Then Return True
        Try
            My.Computer.FileSystem.WriteAllText(fileName, String.Empty, False)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' creates a new directory
    ''' </summary>
    ''' <param name="directory">directory name</param>
    ''' <returns>Boolean</returns>
    Public Function CreateDirectory(ByVal directory As String) As Boolean
        ' Returns True when the directory already exists. My.Computer.FileSystem.CreateDirectory
        ' also creates any missing parent directories.
        If DirectoryExist(directory) Then Return True
        Try
            My.Computer.FileSystem.CreateDirectory(directory)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    '##############################################################################################################
    '###    Delete
    '##############################################################################################################

    ''' <summary>
    ''' deletes a file
    ''' </summary>
    ''' <param name="fileName">file name</param>
    ''' <returns>Boolean</returns>
    Public Function DeleteFile(ByVal fileName As String) As Boolean
        ' A missing file, or a null or empty name, counts as already deleted and returns True.
        ' False comes only from a delete that throws.
        If FileExist(fileName) Then
            Try
                My.Computer.FileSystem.DeleteFile(fileName)
            Catch ex As Exception
                Return False
            End Try
        End If
        Return True
    End Function

    ''' <summary>
    ''' deletes all files in directory
    ''' </summary>
    ''' <param name="directory">directory name</param>
    ''' <param name="filesPattern">standard windows search query pattern</param>
    ''' <returns>Boolean</returns>
    Public Function DeleteAll(ByVal directory As String, Optional ByVal filesPattern As String = Nothing) As Boolean
        ' res starts True and can only turn False, so a missing directory, or one with no matching
        ' files, returns True.
        Dim res As Boolean = True
        If DirectoryExist(directory) Then
            With My.Computer.FileSystem
                Dim files As New List(Of String)
                Try
                    ' With a pattern such as *.log, only matching files directly in the directory
                    ' are deleted. Without one, every top-level file is deleted. Subdirectories
                    ' and their contents are never touched.
                    If filesPattern IsNot Nothing AndAlso filesPattern <> String.Empty Then
                        files = .GetFiles(directory, FileIO.SearchOption.SearchTopLevelOnly, filesPattern).ToList()
                    Else
                        files = .GetFiles(directory).ToList()
                    End If
                Catch ex As Exception
                    ' A listing failure marks the result False and leaves files empty, so nothing
                    ' is deleted.
                    res = False
                End Try
                For Each fi As String In files
                    Try
                        .DeleteFile(fi)
                    Catch ex As Exception
                        ' One failed delete does not stop the loop: the remaining files are still
                        ' tried, and the result reports False.
                        res = False
                    End Try
                Next
            End With
        End If
        Return res
    End Function

    '##############################################################################################################
    '###    Read
    '##############################################################################################################

    ''' <summary>
    ''' reads text from file
    ''' </summary>
    ''' <param name="fileName">file name</param>
    ''' <param name="text">byref param</param>
    ''' <returns>Boolean</returns>
    Public Function ReadFile(ByVal fileName As String, ByRef text As String) As Boolean
        ' text is reset first so a caller never sees an earlier value after a False return.
        text = ""
        If Not FileExist(fileName) Then Return False
        Try
            text = My.Computer.FileSystem.ReadAllText(fileName)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' reads bytes[] from file
    ''' </summary>
    ''' <param name="fileName">file name</param>
    ''' <param name="bytes">byref param</param>
    ''' <returns>Boolean</returns>
    Public Function ReadFile(ByVal fileName As String, ByRef bytes() As Byte) As Boolean
        ' bytes is reset to an empty array first, so after a False return the caller holds an
        ' empty array, not an earlier buffer.
        bytes = New Byte() {}
        If Not FileExist(fileName) Then Return False
        Try
            bytes = My.Computer.FileSystem.ReadAllBytes(fileName)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' reads text from file
    ''' </summary>
    ''' <param name="fileName">file name</param>
    ''' <returns>String</returns>
    Public Function ReadFile(fileName As String) As String
        ' Returns an empty string both for a missing file and for a read error, so an empty file
        ' cannot be told apart from a failure here. The ByRef overload makes that distinction.
        Dim input As String = ""
        If FileExist(fileName) Then
            Try
                input = My.Computer.FileSystem.ReadAllText(fileName)
            Catch ex As Exception
            End Try
        End If
        Return input
    End Function

    ''' <summary>
    ''' reads bytes from file
    ''' </summary>
    ''' <param name="fileName">file name</param>
    ''' <returns>Byte()</returns>
    Public Function ReadFileToByte(fileName As String) As Byte()
        ' Like the string version, this returns an empty array on any failure. A zero-length file
        ' and an unreadable one give the same result.
        Dim input As Byte() = {}
        If FileExist(fileName) Then
            Try
                input = My.Computer.FileSystem.ReadAllBytes(fileName)
            Catch ex As Exception
            End Try
        End If
        Return input
    End Function

    '##############################################################################################################
    '###    Write
    '##############################################################################################################

    ''' <summary>
    ''' writes text to file
    ''' </summary>
    ''' <param name="fileName">file name</param>
    ''' <param name="text">text</param>
    ''' <returns>Boolean</returns>
    Public Function WriteFile(ByVal fileName As String, text As String, Optional ByVal append As Boolean = False) As Boolean
        ' This refuses to create the file: a missing file or Nothing text returns False, so
        ' CreateFile must run first. With append False the content is replaced; with True the text
        ' is added at the end.
        If Not FileExist(fileName) OrElse text Is Nothing Then Return False
        Try
            My.Computer.FileSystem.WriteAllText(fileName, text, append)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' writes bytes[] to file
    ''' </summary>
    ''' <param name="fileName">file name</param>
    ''' <param name="bytes">bytes[]</param>
    ''' <returns>Boolean</returns>
    Public Function WriteFile(ByVal fileName As String, bytes() As Byte, Optional ByVal append As Boolean = False) As Boolean
        ' The same rules as the text overload apply: the file must exist and the array must not be
        ' Nothing. An empty array with append False leaves a zero-length file.
        If Not FileExist(fileName) OrElse bytes Is Nothing Then Return False
        Try
            My.Computer.FileSystem.WriteAllBytes(fileName, bytes, append)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
End Namespace
