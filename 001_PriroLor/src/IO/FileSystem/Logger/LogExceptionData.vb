' Carries the source, message and stack trace of an exception in a form that serializes to JSON
' and is exposed to COM. Nested exceptions form a singly linked chain through InnerEx. AddInner
' appends a new entry at the end of the chain, and HasInner walks the chain by reference so that
' an entry already present is not linked twice. The default JsonObject mode, unlike LogData's
' opt-in mode, serializes every public property, so the whole inner chain is written recursively.
Option Compare Text

#Region "Imports"

Imports System.Runtime.InteropServices
Imports PriroLor.Advance.Authentication
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json

#End Region

Namespace IO.FileSystem.Logger

    <ClassInterface(ClassInterfaceType.None), Guid(LogExceptionData.ClassId)>
    <JsonObject()>
    Public Class LogExceptionData
        Implements _LogExceptionData

#Region "COM GUIDs"
        Public Const ClassId As String = "000fc454-afe7-4b60-859e-227322e3d747"
        Public Const InterfaceId As String = "e9226eaa-f7c1-4189-9150-03a1f1f24d10"
        Public Const EventsId As String = "25278c32-4a7a-41f6-ac6c-90576e6ed9db"
#End Region

#Region "Members"

        Private _source As String
        Private _message As String
        Private _stackTrace As String
        Private _innerEx As LogExceptionData

#End Region

#Region "Methods"
        Public Sub New()
            PrireLia.IsAuthorized(ClassId)

            ' Strings start as "" instead of Nothing, so a fresh instance serializes and prints as
            ' empty text.
            [Source] = ""
            [Message] = ""
            [StackTrace] = ""
            [InnerEx] = Nothing
        End Sub

        Public Overrides Function ToString() As String Implements _LogExceptionData.ToString
            ' Returns the literal placeholder "[Source]" when Source is Nothing or empty, so
            ' callers never receive an empty string.
            If Not [Source] Is Nothing AndAlso Not [Source] = "" Then
                Return [Source]
            Else
                Return "[Source]"
            End If
        End Function

        ''' <summary>
        ''' Walks down the chain until the last entry and links data there, e.g. A with inner B:
        ''' A.AddInner(C) passes to B, which sets its InnerEx to C. Calling A.AddInner(B) afterwards
        ''' does nothing because HasInner finds B. Nothing is ignored, and data keeps any chain of
        ''' its own behind it.
        ''' </summary>
        Public Sub AddInner(data As LogExceptionData) Implements _LogExceptionData.AddInner

            If Not data Is Nothing AndAlso Not HasInner(data) Then
                If [InnerEx] Is Nothing Then
                    [InnerEx] = data
                Else
                    [InnerEx].AddInner(data)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Compares by reference only, so two distinct objects with identical fields both count as
        ''' new. Recursion depth equals the length of the chain below this entry.
        ''' </summary>
        Protected Function HasInner(data As LogExceptionData) As Boolean

            If data Is Nothing Then
                Return False
            ElseIf Object.ReferenceEquals(Me, data) Then
                Return True
            ElseIf [InnerEx] Is Nothing Then
                Return False
            Else
                Return [InnerEx].HasInner(data)
            End If

        End Function
#End Region

#Region "Properties"
        Property [Source] As String Implements _LogExceptionData.Source
            Get
                Return _source
            End Get
            Set(ByVal Value As String)
                _source = Value
            End Set
        End Property

        Property [Message] As String Implements _LogExceptionData.Message
            Get
                Return _message
            End Get
            Set(ByVal Value As String)
                _message = Value
            End Set
        End Property

        Property [StackTrace] As String Implements _LogExceptionData.StackTrace
            Get
                Return _stackTrace
            End Get
            Set(ByVal Value As String)
                _stackTrace = Value
            End Set
        End Property

        ''' <summary>
        ''' Assigning InnerEx directly replaces the whole tail of the chain and does not run the
        ''' HasInner check that AddInner applies.
        ''' </summary>
        Property [InnerEx] As LogExceptionData Implements _LogExceptionData.InnerEx
            Get
                Return _innerEx
            End Get
            Set(ByVal Value As LogExceptionData)
                _innerEx = Value
            End Set
        End Property

#End Region

        <ComVisible(True), Guid(LogExceptionData.InterfaceId)>
        Public Interface _LogExceptionData

            Property [Source] As String
            Property [Message] As String
            Property [StackTrace] As String
            Property [InnerEx] As LogExceptionData

            ''' <summary>
            ''' Shadows re-declares Object.ToString in the interface so that COM clients can call
            ''' the override.
            ''' </summary>
            Shadows Function ToString() As String

            Sub AddInner(data As LogExceptionData)

        End Interface
    End Class

End Namespace
