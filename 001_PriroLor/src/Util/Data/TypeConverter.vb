Imports PriroLor.Advance.Authentication

Namespace Util.Data

    ''' <summary>
    ''' Convertisseur de données et de types
    ''' </summary>
    <ComClass(TypeConverter.ClassId, TypeConverter.InterfaceId, TypeConverter.EventsId)> _
    Public Class TypeConverter


        ' =================================================================================================================================
        ' GUID de la classe (l'interface et les events s'ils existent seront générés automatiquement par Visual Basic)
        ' =================================================================================================================================

        Public Const ClassId As String = "99ddf4c6-612c-496a-b42e-8db5c34e6abd"
        ''' <summary>
        ''' These GUIDs identify the class, interface and events to COM. Changing any of them breaks
        ''' COM clients built against the current values.
        ''' </summary>
        Public Const InterfaceId As String = "ef3c3daa-8e34-4d6f-867d-49cd504c74ea"
        Public Const EventsId As String = "9551aaa4-897e-414b-943f-dfc9c8b73426"


        ' =================================================================================================================================
        ' Membres
        ' =================================================================================================================================

        ''' <summary>
        ''' Type de codage
        ''' </summary>
        Public Enum ENDIAN As Byte

            ''' <summary>
            ''' Le plus gros octet en premier
            ''' </summary>
            BIG = &H0

            ''' <summary>
            ''' Le plus petit octet en premier
            ''' </summary>
            LITTLE = &H1

        End Enum

        ' Membres privées
        Private typeFormat As ENDIAN
        ''' <summary>
        ''' Set methods append to bytesList in call order, and GetSettedBytes reads back the whole
        ''' list. An instance accumulates bytes until ClearAllBytes is called.
        ''' </summary>
        Private toBeInverted As Boolean
        Private bytesList As List(Of Byte)


        ' =================================================================================================================================
        ' Propriétés
        ' =================================================================================================================================

        ''' <summary>
        ''' Retourne la valeur minimum en octet
        ''' </summary>
        Public ReadOnly Property BYTE_MIN_VALUE() As Byte
            Get
                Return &H0
            End Get
        End Property

        ''' <summary>
        ''' Retourne la valeur maximum en octet
        ''' </summary>
        Public ReadOnly Property BYTE_MAX_VALUE() As Byte
            Get
                Return &HFF
            End Get
        End Property

        ''' <summary>
        ''' Retourne la valeur minimum en octet signé
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public ReadOnly Property SBYTE_MIN_VALUE() As SByte
            Get
                Return -128
            End Get
        End Property

        ''' <summary>
        ''' Retourne la valeur maximum en octet signé
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public ReadOnly Property SBYTE_MAX_VALUE() As SByte
            Get
                Return &H7F
            End Get
        End Property

        ''' <summary>
        ''' Retourne la valeur minimum en octet signé
        ''' </summary>
        Public ReadOnly Property SBYTE_MIN_VALUE_AS_INT16() As Int16
            Get
                ' This is a COM-visible copy of SBYTE_MIN_VALUE. It is widened to Int16 because
                ' the SByte properties are hidden from COM.
                Return -128
            End Get
        End Property

        ''' <summary>
        ''' Retourne la valeur maximum en octet signé
        ''' </summary>
        Public ReadOnly Property SBYTE_MAX_VALUE_AS_INT16() As Int16
            Get
                Return &H7F
            End Get
        End Property

        ''' <summary>
        ''' Retourne la valeur minimum en entier signé sur 2 octets
        ''' </summary>
        Public ReadOnly Property INT16_MIN_VALUE() As Int16
            Get
                Return -32768
            End Get
        End Property

        ''' <summary>
        ''' Retourne la valeur maximum en entier signé sur 2 octets
        ''' </summary>
        Public ReadOnly Property INT16_MAX_VALUE() As Int16
            Get
                Return &H7FFF
            End Get
        End Property

        ''' <summary>
        ''' Retourne la valeur minimum en entier non signé sur 2 octets
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public ReadOnly Property UINT16_MIN_VALUE() As UInt16
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Retourne la valeur maximum en entier non signé sur 2 octets
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public ReadOnly Property UINT16_MAX_VALUE() As UInt16
            Get
                Return &HFFFF
            End Get
        End Property

        ''' <summary>
        ''' Retourne la valeur minimum en entier non signé sur 2 octets
        ''' </summary>
        Public ReadOnly Property UINT16_MIN_VALUE_AS_INT32() As Int32
            Get
                ' This is a COM-visible copy of the UInt16 bound, widened to Int32, which holds
                ' 0..65535 exactly.
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Retourne la valeur maximum en entier non signé sur 2 octets
        ''' </summary>
        Public ReadOnly Property UINT16_MAX_VALUE_AS_INT32() As Int32
            Get
                Return &HFFFF
            End Get
        End Property

        ''' <summary>
        ''' Retourne la valeur minimum en entier signé sur 4 octets
        ''' </summary>
        Public ReadOnly Property INT32_MIN_VALUE() As Int32
            Get
                Return Int32.MinValue
            End Get
        End Property

        ''' <summary>
        ''' Retourne la valeur maximum en entier signé sur 4 octets
        ''' </summary>
        Public ReadOnly Property INT32_MAX_VALUE() As Int32
            Get
                Return Int32.MaxValue
            End Get
        End Property

        ''' <summary>
        ''' Retourne la valeur minimum en entier non signé sur 4 octets
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public ReadOnly Property UINT32_MIN_VALUE() As UInt32
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Retourne la valeur maximum en entier non signé sur 4 octets
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public ReadOnly Property UINT32_MAX_VALUE() As UInt32
            Get
                Return UInt32.MaxValue
            End Get
        End Property

        ''' <summary>
        ''' Retourne la valeur minimum en entier non signé sur 4 octets
        ''' </summary>
        Public ReadOnly Property UINT32_MIN_VALUE_AS_DOUBLE() As Double
            Get
                ' This is a COM-visible copy of the UInt32 bound. A Double holds every UInt32
                ' value exactly.
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Retourne la valeur maximum en entier non signé sur 4 octets
        ''' </summary>
        Public ReadOnly Property UINT32_MAX_VALUE_AS_DOUBLE() As Double
            Get
                Return 4294967295
            End Get
        End Property

        ''' <summary>
        ''' Retourne la valeur minimum en entier signé sur 8 octets
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public ReadOnly Property INT64_MIN_VALUE() As Int64
            Get
                Return Int64.MinValue
            End Get
        End Property

        ''' <summary>
        ''' Retourne la valeur maximum en entier signé sur 8 octets
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public ReadOnly Property INT64_MAX_VALUE() As Int64
            Get
                Return Int64.MaxValue
            End Get
        End Property

        ''' <summary>
        ''' Retourne la valeur minimum en entier signé sur 8 octets
        ''' </summary>
        Public ReadOnly Property INT64_MIN_VALUE_AS_DOUBLE() As Double
            Get
                ' Int64.MinValue is -2^63, which converts to Double exactly.
                Return Int64.MinValue
            End Get
        End Property

        ''' <summary>
        ''' Retourne la valeur maximum en entier signé sur 8 octets
        ''' </summary>
        Public ReadOnly Property INT64_MAX_VALUE_AS_DOUBLE() As Double
            Get
                ' Int64.MaxValue converts to Double as 9223372036854775808 (2^63), which is one
                ' more than the integer value.
                Return Int64.MaxValue
            End Get
        End Property

        ''' <summary>
        ''' Retourne la valeur minimum en entier non signé sur 8 octets
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public ReadOnly Property UINT64_MIN_VALUE() As UInt64
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Retourne la valeur maximum en entier non signé sur 8 octets
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public ReadOnly Property UINT64_MAX_VALUE() As UInt64
            Get
                Return UInt64.MaxValue
            End Get
        End Property

        ''' <summary>
        ''' Retourne la valeur minimum en entier non signé sur 8 octets
        ''' </summary>
        Public ReadOnly Property UINT64_MIN_VALUE_AS_DOUBLE() As Double
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Retourne la valeur maximum en entier non signé sur 8 octets
        ''' </summary>
        Public ReadOnly Property UINT64_MAX_VALUE_AS_DOUBLE() As Double
            Get
                ' UInt64.MaxValue converts to Double as 18446744073709551616 (2^64), which is one
                ' more than the integer value.
                Return UInt64.MaxValue
            End Get
        End Property

        ' =================================================================================================================================
        ' Constructeurs et destructeurs
        ' =================================================================================================================================

        ''' <summary>
        ''' Constructeur par défaut
        ''' </summary>
        Public Sub New()
            Me.New(ENDIAN.BIG)
        End Sub

        ''' <summary>
        ''' Constructeur par format
        ''' </summary>
        Public Sub New(Format As ENDIAN)

            PrireLia.IsAuthorized(ClassId)

            Me.typeFormat = Format

            Me.bytesList = New List(Of Byte)

            ' BitConverter always works in the machine's byte order, so toBeInverted is True
            ' exactly when the requested order differs from it. Every read and write then reverses
            ' each value's bytes. For example, with BIG on a little-endian machine, SetInt32(1)
            ' gets 01 00 00 00 from BitConverter and stores 00 00 00 01.
            If (Format = ENDIAN.LITTLE And Not BitConverter.IsLittleEndian) Or (Format = ENDIAN.BIG And BitConverter.IsLittleEndian) Then
                Me.toBeInverted = True
            Else
                Me.toBeInverted = False
            End If

        End Sub


        ' =================================================================================================================================
        ' Méthodes
        ' =================================================================================================================================

        ''' <summary>
        ''' Obtient ou définie le format
        ''' </summary>
        Public Property Format() As ENDIAN
            Get
                Return Me.typeFormat
            End Get
            Set(value As ENDIAN)

                Me.typeFormat = value

                ' This must stay the same test as in the constructor. Changing Format only affects
                ' later reads and writes; bytes already in bytesList keep the order they were
                ' written in.
                If (Me.typeFormat = ENDIAN.LITTLE And Not BitConverter.IsLittleEndian) Or (Me.typeFormat = ENDIAN.BIG And BitConverter.IsLittleEndian) Then
                    Me.toBeInverted = True
                Else
                    Me.toBeInverted = False
                End If

            End Set
        End Property

        ' -------------------

        ''' <summary>
        ''' Obtient une portion de tableau de bytes
        ''' </summary>
        ''' <param name="Bytes">Tableau duquel extraire la portion de tableau de bytes</param>
        ''' <param name="Start">Position dans le tableau d'octet de début de l'extraction</param>
        ''' <param name="Count">Nombre de bytes à extraire à partir de la position spécifée dans le tableau</param>
        Public Function GetBytes(Bytes() As Byte, Optional Start As Integer = 0, Optional Count As Integer = -1) As Byte()

            ' A Nothing input is treated as empty, a negative Start is clamped to 0, and a
            ' negative Count means the full length of the input.
            If Bytes Is Nothing Then Bytes = New Byte() {}
            If Start < 0 Then Start = 0
            If Count < 0 Then Count = Bytes.Length()

            Dim aRes() As Byte = New Byte() {}

            ' If the requested range runs past the end, the result is an empty array rather than a
            ' shorter one. Callers such as GetInt32 rely on this to detect too few bytes.
            If Bytes.Length >= Start + Count Then

                ' When Count is 0, ReDim to -1 gives an empty array and the loop does not run.
                ReDim aRes(Count - 1)
                For i As Integer = Start To Start + Count - 1
                    aRes(i - Start) = Bytes(i)
                Next

            End If

            Return aRes

        End Function

        ''' <summary>
        ''' Obtient une portion de chaine en byte
        ''' </summary>
        ''' <param name="Str">Chaine duquel extraire la portion de tableau de bytes</param>
        ''' <param name="Start">Position dans la chaine de début de l'extraction</param>
        ''' <param name="Count">Nombre de caractère à extraire à partir de la position spécifée dans la chaine</param>
        Public Function GetBytes(Str As String, Optional Start As Integer = 0, Optional Count As Integer = -1) As Byte()

            If Str Is Nothing Then Str = ""
            If Start < 0 Then Start = 0
            If Count < 0 Then Count = Str.Length()

            Dim aRes() As Byte = New Byte() {}

            If Str.Length >= Start + Count Then

                ReDim aRes(Count - 1)
                For i As Integer = Start To Start + Count - 1
                    ' Characters whose Asc code is above 255 are stored as 0, so every character
                    ' yields exactly one byte and the output length equals Count.
                    If Asc(Str(i)) <= 255 Then
                        aRes(i - Start) = Asc(Str(i))
                    Else
                        aRes(i - Start) = 0
                    End If
                Next

            End If

            Return aRes

        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes en chaine d'octets
        ''' </summary>
        ''' <param name="Bytes">Tableau duquel extraire la portion de tableau de bytes</param>
        ''' <param name="Start">Position dans le tableau d'octet de début de l'extraction</param>
        ''' <param name="Count">Nombre de bytes à extraire à partir de la position spécifée dans le tableau</param>
        Public Function GetBytesString(Bytes() As Byte, Optional Start As Integer = 0, Optional Count As Integer = -1) As String

            Dim aRes As String = ""

            Dim aGB() As Byte = Me.GetBytes(Bytes, Start, Count)
            For i As Integer = 0 To aGB.Length - 1
                ' Each byte becomes exactly one character, so the string length equals the number
                ' of bytes returned by GetBytes.
                aRes &= Chr(aGB(i))
            Next

            Return aRes

        End Function

        ''' <summary>
        ''' Obtient une portion de chaine en chaine d'octets
        ''' </summary>
        ''' <param name="Str">Chaine duquel extraire la portion de tableau de bytes</param>
        ''' <param name="Start">Position dans la chaine de début de l'extraction</param>
        ''' <param name="Count">Nombre de caractère à extraire à partir de la position spécifée dans la chaine</param>
        Public Function GetBytesString(Str As String, Optional Start As Integer = 0, Optional Count As Integer = -1) As String

            Dim aRes As String = ""

            Dim aGB() As Byte = Me.GetBytes(Str, Start, Count)
            For i As Integer = 0 To aGB.Length - 1
                aRes &= Chr(aGB(i))
            Next

            Return aRes

        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes en chaine hexadécimale
        ''' </summary>
        ''' <param name="Bytes">Tableau duquel extraire la portion de tableau de bytes</param>
        ''' <param name="Start">Position dans le tableau d'octet de début de l'extraction</param>
        ''' <param name="Count">Nombre de bytes à extraire à partir de la position spécifée dans le tableau</param>
        Public Function GetHexFullString(Bytes() As Byte, Optional Start As Integer = 0, Optional Count As Integer = -1) As String
            ' BitConverter.ToString writes uppercase pairs joined by dashes, for example
            ' "0A-1B-FF". Empty input gives "".
            Return BitConverter.ToString(Me.GetBytes(Bytes, Start, Count))
        End Function

        ''' <summary>
        ''' Obtient une portion de chaine en chaine hexadécimale
        ''' </summary>
        ''' <param name="Str">Chaine duquel extraire la portion de tableau de bytes</param>
        ''' <param name="Start">Position dans la chaine de début de l'extraction</param>
        ''' <param name="Count">Nombre de caractère à extraire à partir de la position spécifée dans la chaine</param>
        Public Function GetHexFullString(Str As String, Optional Start As Integer = 0, Optional Count As Integer = -1) As String
            Return BitConverter.ToString(Me.GetBytes(Str, Start, Count))
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes en chaine hexadécimale sans tiret
        ''' </summary>
        ''' <param name="Bytes">Tableau duquel extraire la portion de tableau de bytes</param>
        ''' <param name="Start">Position dans le tableau d'octet de début de l'extraction</param>
        ''' <param name="Count">Nombre de bytes à extraire à partir de la position spécifée dans le tableau</param>
        Public Function GetHexString(Bytes() As Byte, Optional Start As Integer = 0, Optional Count As Integer = -1) As String
            ' Removing the dashes turns "0A-1B-FF" into "0A1BFF". SetHexString accepts both forms.
            Return Me.GetHexFullString(Bytes, Start, Count).Replace("-", "")
        End Function

        ''' <summary>
        ''' Obtient une portion de chaine en chaine hexadécimale sans tiret
        ''' </summary>
        ''' <param name="Str">Chaine duquel extraire la portion de tableau de bytes</param>
        ''' <param name="Start">Position dans la chaine de début de l'extraction</param>
        ''' <param name="Count">Nombre de caractère à extraire à partir de la position spécifée dans la chaine</param>
        Public Function GetHexString(Str As String, Optional Start As Integer = 0, Optional Count As Integer = -1) As String
            Return Me.GetHexFullString(Str, Start, Count).Replace("-", "")
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes en chaine Base64
        ''' </summary>
        ''' <param name="Bytes">Tableau duquel extraire la portion de tableau de bytes</param>
        ''' <param name="Start">Position dans le tableau d'octet de début de l'extraction</param>
        ''' <param name="Count">Nombre de bytes à extraire à partir de la position spécifée dans le tableau</param>
        Public Function GetBase64String(Bytes() As Byte, Optional Start As Integer = 0, Optional Count As Integer = -1) As String
            ' An empty or out-of-range request encodes as "".
            Return Convert.ToBase64String(Me.GetBytes(Bytes, Start, Count))
        End Function

        ''' <summary>
        ''' Obtient une portion de chaine en chaine Base64
        ''' </summary>
        ''' <param name="Str">Chaine duquel extraire la portion de tableau de bytes</param>
        ''' <param name="Start">Position dans la chaine de début de l'extraction</param>
        ''' <param name="Count">Nombre de caractère à extraire à partir de la position spécifée dans la chaine</param>
        Public Function GetBase64String(Str As String, Optional Start As Integer = 0, Optional Count As Integer = -1) As String
            Return Convert.ToBase64String(Me.GetBytes(Str, Start, Count))
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="b">Tableau de bytes d'où extraire la portion</param>
        Private Function _GetByte(b() As Byte) As Byte

            ' Any length other than 1, meaning the index was out of range, gives 0. This cannot be
            ' told apart from a real 0 byte.
            If b.Length() = 1 Then
                Return b(0)
            End If

            Return 0

        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="Bytes">Tableau de bytes d'où extraire la portion</param>
        ''' <param name="Index">Position dans le tableau d'octet de début de l'extraction</param>
        Public Function GetByte(Bytes As Byte(), Optional Index As Integer = 0) As Byte
            ' An Index past the end, or a negative Index clamped to 0, goes through the same range
            ' check. Out of range gives 0.
            Return Me._GetByte(Me.GetBytes(Bytes, Index, 1))
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="Str">Chaine d'où extraire la portion</param>
        ''' <param name="Index">Position dans la chaine de début de l'extraction</param>
        Public Function GetByte(Str As String, Optional Index As Integer = 0) As Byte
            Return Me._GetByte(Me.GetBytes(Str, Index, 1))
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="b">Tableau de bytes d'où extraire la portion</param>
        Private Function _GetSByte(b() As Byte) As SByte

            If b.Length() = 1 Then
                If b(0) <= &H7F Then
                    Return b(0)
                Else
                    ' Byte minus Integer is computed as an Integer, which maps 128..255 onto
                    ' -128..-1. For example, &HFF gives -1 and &H80 gives -128.
                    Return b(0) - 256
                End If
            End If

            Return 0

        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="Bytes">Tableau de bytes d'où extraire la portion</param>
        ''' <param name="Index">Position dans le tableau d'octet de début de l'extraction</param>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Function GetSByte(Bytes As Byte(), Optional Index As Integer = 0) As SByte
            Return Me._GetSByte(Me.GetBytes(Bytes, Index, 1))
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="Str">Chaine d'où extraire la portion</param>
        ''' <param name="Index">Position dans la chaine de début de l'extraction</param>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Function GetSByte(Str As String, Optional Index As Integer = 0) As SByte
            Return Me._GetSByte(Me.GetBytes(Str, Index, 1))
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="Bytes">Tableau de bytes d'où extraire la portion</param>
        ''' <param name="Index">Position dans le tableau d'octet de début de l'extraction</param>
        Public Function GetSByteAsInt16(Bytes As Byte(), Optional Index As Integer = 0) As Int16
            ' GetSByte is hidden from COM, so this returns the same -128..127 value widened to
            ' Int16.
            Return Me.GetSByte(Bytes, Index)
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="Str">Chaine d'où extraire la portion</param>
        ''' <param name="Index">Position dans la chaine de début de l'extraction</param>
        Public Function GetSByteAsInt16(Str As String, Optional Index As Integer = 0) As Int16
            Return Me.GetSByte(Str, Index)
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="b">Tableau de bytes d'où extraire la portion</param>
        Private Function _GetInt16(b() As Byte) As Int16

            ' Too few bytes at Index makes GetBytes return an empty array, so the result is 0.
            If b.Length() = 2 Then

                ' The reverse happens in place, but b is the new array built by GetBytes, so the
                ' caller's array is never touched. Reversing before BitConverter reads it turns
                ' the stored order into machine order.
                If Me.toBeInverted Then Array.Reverse(b)
                Return BitConverter.ToInt16(b, 0)

            End If

            Return 0

        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="Bytes">Tableau de bytes d'où extraire la portion</param>
        ''' <param name="Index">Position dans le tableau d'octet de début de l'extraction</param>
        Public Function GetInt16(Bytes() As Byte, Optional Index As Integer = 0) As Int16
            Return Me._GetInt16(Me.GetBytes(Bytes, Index, 2))
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="Str">Chaine d'où extraire la portion</param>
        ''' <param name="Index">Position dans la chaine de début de l'extraction</param>
        Public Function GetInt16(Str As String, Optional Index As Integer = 0) As Int16
            Return Me._GetInt16(Me.GetBytes(Str, Index, 2))
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="b">Tableau de bytes d'où extraire la portion</param>
        Private Function _GetUInt16(b() As Byte) As UInt16

            If b.Length() = 2 Then

                If Me.toBeInverted Then Array.Reverse(b)
                Return BitConverter.ToUInt16(b, 0)

            End If

            Return 0

        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="Bytes">Tableau de bytes d'où extraire la portion</param>
        ''' <param name="Index">Position dans le tableau d'octet de début de l'extraction</param>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Function GetUInt16(Bytes() As Byte, Optional Index As Integer = 0) As UInt16
            Return Me._GetUInt16(Me.GetBytes(Bytes, Index, 2))
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="Str">Chaine d'où extraire la portion</param>
        ''' <param name="Index">Position dans la chaine de début de l'extraction</param>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Function GetUInt16(Str As String, Optional Index As Integer = 0) As UInt16
            Return Me._GetUInt16(Me.GetBytes(Str, Index, 2))
        End Function

        ''' <summary>
        ''' GetUInt16 is hidden from COM. The Int32 result holds 0..65535 exactly.
        ''' </summary>
        Public Function GetUInt16AsInt32(Bytes() As Byte, Optional Index As Integer = 0) As Int32
            Return Me.GetUInt16(Bytes, Index)
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="Str">Chaine d'où extraire la portion</param>
        ''' <param name="Index">Position dans la chaine de début de l'extraction</param>
        Public Function GetUInt16AsInt32(Str As String, Optional Index As Integer = 0) As Int32
            Return Me.GetUInt16(Str, Index)
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="b">Tableau de bytes d'où extraire la portion</param>
        Private Function _GetInt32(b() As Byte) As Int32

            If b.Length() = 4 Then

                If Me.toBeInverted Then Array.Reverse(b)
                Return BitConverter.ToInt32(b, 0)

            End If

            Return 0

        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="Bytes">Tableau de bytes d'où extraire la portion</param>
        ''' <param name="Index">Position dans le tableau d'octet de début de l'extraction</param>
        Public Function GetInt32(Bytes() As Byte, Optional Index As Integer = 0) As Int32
            Return Me._GetInt32(Me.GetBytes(Bytes, Index, 4))
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="Str">Chaine d'où extraire la portion</param>
        ''' <param name="Index">Position dans la chaine de début de l'extraction</param>
        Public Function GetInt32(Str As String, Optional Index As Integer = 0) As Int32
            Return Me._GetInt32(Me.GetBytes(Str, Index, 4))
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="b">Tableau de bytes d'où extraire la portion</param>
        Private Function _GetUInt32(b() As Byte) As UInt32

            If b.Length() = 4 Then

                If Me.toBeInverted Then Array.Reverse(b)
                Return BitConverter.ToUInt32(b, 0)

            End If

            Return 0

        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="Bytes">Tableau de bytes d'où extraire la portion</param>
        ''' <param name="Index">Position dans le tableau d'octet de début de l'extraction</param>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Function GetUInt32(Bytes() As Byte, Optional Index As Integer = 0) As UInt32
            Return Me._GetUInt32(Me.GetBytes(Bytes, Index, 4))
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="Str">Chaine d'où extraire la portion</param>
        ''' <param name="Index">Position dans la chaine de début de l'extraction</param>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Function GetUInt32(Str As String, Optional Index As Integer = 0) As UInt32
            Return Me._GetUInt32(Me.GetBytes(Str, Index, 4))
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="Bytes">Tableau d'octet</param>
        ''' <param name="Index">Position à partir de laquelle récupérer la portion</param>
        Public Function GetUInt32AsDouble(Bytes() As Byte, Optional Index As Integer = 0) As Double
            ' GetUInt32 is hidden from COM. A Double holds every UInt32 exactly.
            Return Me.GetUInt32(Bytes, Index)
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="Str">Chaine d'octet</param>
        ''' <param name="Index">Position à partir de laquelle récupérer la portion</param>
        Public Function GetUInt32AsDouble(Str As String, Optional Index As Integer = 0) As Double
            Return Me.GetUInt32(Str, Index)
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="b">Tableau de bytes d'où extraire la portion</param>
        Private Function _GetInt64(b() As Byte) As Int64

            If b.Length() = 8 Then

                If Me.toBeInverted Then Array.Reverse(b)
                Return BitConverter.ToInt64(b, 0)

            End If

            Return 0

        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="Bytes">Tableau de bytes d'où extraire la portion</param>
        ''' <param name="Index">Position dans le tableau d'octet de début de l'extraction</param>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Function GetInt64(Bytes() As Byte, Optional Index As Integer = 0) As Int64
            Return Me._GetInt64(Me.GetBytes(Bytes, Index, 8))
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="Str">Chaine d'où extraire la portion</param>
        ''' <param name="Index">Position dans la chaine de début de l'extraction</param>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Function GetInt64(Str As String, Optional Index As Integer = 0) As Int64
            Return Me._GetInt64(Me.GetBytes(Str, Index, 8))
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="Bytes">Tableau d'octet</param>
        ''' <param name="Index">Position à partir de laquelle récupérer la portion</param>
        Public Function GetInt64AsDouble(Bytes() As Byte, Optional Index As Integer = 0) As Double
            ' A Double holds whole numbers exactly only up to 2^53, so larger Int64 values come
            ' back rounded.
            Return Me.GetInt64(Bytes, Index)
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="Str">Chaine d'octet</param>
        ''' <param name="Index">Position à partir de laquelle récupérer la portion</param>
        Public Function GetInt64AsDouble(Str As String, Optional Index As Integer = 0) As Double
            Return Me.GetInt64(Str, Index)
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="b">Tableau de bytes d'où extraire la portion</param>
        Private Function _GetUInt64(b() As Byte) As UInt64

            If b.Length() = 8 Then

                If Me.toBeInverted Then Array.Reverse(b)
                Return BitConverter.ToUInt64(b, 0)

            End If

            Return 0

        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="Bytes">Tableau de bytes d'où extraire la portion</param>
        ''' <param name="Index">Position dans le tableau d'octet de début de l'extraction</param>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Function GetUInt64(Bytes() As Byte, Optional Index As Integer = 0) As UInt64
            Return Me._GetUInt64(Me.GetBytes(Bytes, Index, 8))
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="Str">Chaine d'où extraire la portion</param>
        ''' <param name="Index">Position dans la chaine de début de l'extraction</param>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Function GetUInt64(Str As String, Optional Index As Integer = 0) As UInt64
            Return Me._GetUInt64(Me.GetBytes(Str, Index, 8))
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="Bytes">Tableau d'octet</param>
        ''' <param name="Index">Position à partir de laquelle récupérer la portion</param>
        Public Function GetUInt64AsDouble(Bytes() As Byte, Optional Index As Integer = 0) As Double
            ' As with Int64, UInt64 values above 2^53 come back rounded.
            Return Me.GetUInt64(Bytes, Index)
        End Function

        ''' <summary>
        ''' Obtient une portion de tableau de bytes à partir d'un tableau de bytes
        ''' </summary>
        ''' <param name="Str">Chaine d'octet</param>
        ''' <param name="Index">Position à partir de laquelle récupérer la portion</param>
        Public Function GetUInt64AsDouble(Str As String, Optional Index As Integer = 0) As Double
            Return Me.GetUInt64(Str, Index)
        End Function

        ' -------------------

        ''' <summary>
        ''' Supprime tous les bytes
        ''' </summary>
        Public Function ClearAllBytes() As TypeConverter

            ' Returns Me so that ClearAllBytes can start a chain of Set calls, as IdTermIpToIp
            ' does.
            Me.bytesList.Clear()
            Return Me

        End Function

        ''' <summary>
        ''' Récupère les bytes que l'on souhaite obtenir
        ''' </summary>
        Public Function GetSettedBytes() As Byte()

            ' ToArray returns a new array, so changing the result does not change bytesList. The
            ' list keeps growing across Set calls until ClearAllBytes is called.
            Return Me.bytesList.ToArray()

        End Function

        ''' <summary>
        ''' Récupère les bytes que l'on souhaite obtenir et la converti en chaine
        ''' </summary>
        Public Function GetSettedBytesString() As String

            Dim aRes As String = ""

            For Each b As Byte In Me.GetSettedBytes()
                aRes &= Chr(b)
            Next

            Return aRes

        End Function

        ' -------------------

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Formatage utilisé l'ASCII)
        ''' </summary>
        Public Function SetString(Val As String) As TypeConverter

            ' Nothing appends no bytes, and an empty string also appends nothing.
            If Val Is Nothing Then Return Me

            For i As Integer = 0 To Val.Length() - 1
                ' This uses the same rule as GetBytes(String): one byte per character, and 0 for
                ' codes above 255. Text that passes through both keeps its length.
                If Asc(Val(i)) <= 255 Then
                    Me.bytesList.Add(Asc(Val(i)))
                Else
                    Me.bytesList.Add(0)
                End If
            Next

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Formatage utilisé l'ASCII)
        ''' </summary>
        Public Function SetString(Vals As String()) As TypeConverter

            If Vals Is Nothing Then Return Me

            For Each Val As String In Vals
                Me.SetString(Val)
            Next

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Formatage utilisé le Hexadécimal, si la valeur n'est pas un multiple de 2 alors un 0 sera ajouté au début pour corriger cela)
        ''' </summary>
        Public Function SetHexString(Val As String) As TypeConverter

            If Val Is Nothing Then Return Me

            ' Spaces and dashes are removed, so the output of GetHexFullString, for example
            ' "0A-1B", can be read back unchanged.
            Val = Val.Replace(" ", "").Replace("-", "")
            Dim length As Integer = Val.Length(), halfLength As Integer = length \ 2

            ' The loop bound below is inclusive. For an even length of 4, the half of 2 becomes 1
            ' and the loop runs for 0..1, giving 2 bytes. For an odd length of 3, the half stays 1
            ' and the padded text "0ABC" also gives 2 bytes. An empty string gives -1, so nothing
            ' is added.
            If length Mod 2 = 0 Then
                halfLength -= 1
            Else
                ' Odd-length input gets a leading zero, so "ABC" becomes the bytes &H0A and &HBC.
                Val = "0" & Val
            End If

            For i As Integer = 0 To halfLength
                ' A pair that is not valid hexadecimal makes Convert.ToByte throw. Bytes added
                ' before that pair stay in bytesList.
                Me.bytesList.Add(Convert.ToByte(Val.Substring(i * 2, 2), 16))
            Next

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Formatage utilisé le Hexadécimal, si la valeur n'est pas un multiple de 2 alors un 0 sera ajouté au début pour corriger cela)
        ''' </summary>
        Public Function SetHexString(Vals As String()) As TypeConverter

            If Vals Is Nothing Then Return Me

            For Each Val As String In Vals
                Me.SetHexString(Val)
            Next

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Formatage utilisé le Base64)
        ''' </summary>
        Public Function SetBase64String(Val As String) As TypeConverter

            If Val Is Nothing Then Return Me

            ' FromBase64String throws on invalid input before AddRange runs, so a bad string adds
            ' nothing. In the array overload, strings handled before it stay appended.
            Me.bytesList.AddRange(Convert.FromBase64String(Val))

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Formatage utilisé le Base64)
        ''' </summary>
        Public Function SetBase64String(Vals As String()) As TypeConverter

            If Vals Is Nothing Then Return Me

            For Each Val As String In Vals
                Me.SetBase64String(Val)
            Next

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Format en Byte)
        ''' </summary>
        Private Sub _SetByte(Vals() As Byte)

            ' Nothing or an empty array appends nothing.
            If (Vals Is Nothing) OrElse (Vals.Length() <= 0) Then Return

            ' Each call receives one whole value from BitConverter.GetBytes, so reversing the
            ' array flips that value to the requested order. A single byte has no order, so it is
            ' left alone.
            If Me.toBeInverted AndAlso Vals.Length() > 1 Then Array.Reverse(Vals)

            Me.bytesList.AddRange(Vals)

        End Sub

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Valeur comprise entre 0 à 255 dans tous les cas) (Format en Byte)
        ''' </summary>
        Public Function SetByte(Val As Byte) As TypeConverter

            ' A one-element array is never reversed, so SetByte writes the same byte under both
            ' BIG and LITTLE.
            Me._SetByte({Val})

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Valeur comprise entre 0 à 255 dans tous les cas) (Format en Byte)
        ''' </summary>
        Public Function SetByte(Vals As Byte()) As TypeConverter

            If Vals Is Nothing Then Return Me

            ' Bytes are appended one call at a time, so the array is never reversed as a whole and
            ' keeps its order whatever Format is.
            For Each Val As Byte In Vals
                Me.SetByte(Val)
            Next

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Valeur comprise entre -128 à 127 dans tous les cas) (Format en Byte)
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Function SetSByte(Val As SByte) As TypeConverter

            If Val >= 0 Then
                Me._SetByte({Val})
            Else
                ' The Integer arithmetic maps -128..-1 onto 128..255. For example, -1 gives 255
                ' and -128 gives 128. This is the reverse of _GetSByte.
                Me._SetByte({CByte(Val + 256)})
            End If

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Valeur comprise entre -128 à 127 dans tous les cas) (Format en Byte)
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Function SetSByte(Vals As SByte()) As TypeConverter

            If Vals Is Nothing Then Return Me

            For Each Val As SByte In Vals
                Me.SetSByte(Val)
            Next

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Valeur comprise entre -128 à 127 dans tous les cas) (Format en Byte)
        ''' </summary>
        Public Function SetSByte(Val As Int16) As TypeConverter

            ' Values outside -128..127 are ignored without error, and nothing is appended. The
            ' same rule applies to the other widened COM overloads below.
            If Val >= -128 AndAlso Val <= 127 Then Me.SetSByte(CSByte(Val))

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Valeur comprise entre -128 à 127 dans tous les cas) (Format en Byte)
        ''' </summary>
        Public Function SetSByte(Vals As Int16()) As TypeConverter

            If Vals Is Nothing Then Return Me

            For Each Val As Int16 In Vals
                Me.SetSByte(Val)
            Next

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Valeur comprise entre -32768 à 32767 dans tous les cas) (Format en Byte)
        ''' </summary>
        Public Function SetInt16(Val As Int16) As TypeConverter

            ' BitConverter returns the bytes in machine order, and _SetByte reverses them when
            ' needed. For example, SetInt16(&H0102) appends 01 02 under BIG and 02 01 under
            ' LITTLE.
            Dim tempConvert As Byte() = BitConverter.GetBytes(Val)

            If tempConvert.Length() = 2 Then Me._SetByte(tempConvert)

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Valeur comprise entre -32768 à 32767 dans tous les cas) (Format en Byte)
        ''' </summary>
        Public Function SetInt16(Vals As Int16()) As TypeConverter

            If Vals Is Nothing Then Return Me

            For Each Val As Int16 In Vals
                Me.SetInt16(Val)
            Next

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Valeur comprise entre 0 à 65535 dans tous les cas) (Format en Byte)
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Function SetUInt16(Val As UInt16) As TypeConverter

            Dim tempConvert As Byte() = BitConverter.GetBytes(Val)

            If tempConvert.Length() = 2 Then Me._SetByte(tempConvert)

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Valeur comprise entre 0 à 65535 dans tous les cas) (Format en Byte)
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Function SetUInt16(Vals As UInt16()) As TypeConverter

            If Vals Is Nothing Then Return Me

            For Each Val As UInt16 In Vals
                Me.SetUInt16(Val)
            Next

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Valeur comprise entre 0 à 65535 dans tous les cas) (Format en Byte)
        ''' </summary>
        Public Function SetUInt16(Val As Int32) As TypeConverter

            ' Values outside 0..65535 are ignored, and nothing is appended.
            If Val >= 0 AndAlso Val <= 65535 Then Me.SetUInt16(CUShort(Val))

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Valeur comprise entre 0 à 65535 dans tous les cas) (Format en Byte)
        ''' </summary>
        Public Function SetUInt16(Vals As Int32()) As TypeConverter

            If Vals Is Nothing Then Return Me

            For Each Val As Int32 In Vals
                Me.SetUInt16(Val)
            Next

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Format en Byte)
        ''' </summary>
        Public Function SetInt32(Val As Int32) As TypeConverter

            Dim tempConvert As Byte() = BitConverter.GetBytes(Val)

            If tempConvert.Length() = 4 Then Me._SetByte(tempConvert)

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Format en Byte)
        ''' </summary>
        Public Function SetInt32(Vals As Int32()) As TypeConverter

            If Vals Is Nothing Then Return Me

            For Each Val As Int32 In Vals
                Me.SetInt32(Val)
            Next

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Format en Byte)
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Function SetUInt32(Val As UInt32) As TypeConverter

            Dim tempConvert As Byte() = BitConverter.GetBytes(Val)

            If tempConvert.Length() = 4 Then Me._SetByte(tempConvert)

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Format en Byte)
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Function SetUInt32(Vals As UInt32()) As TypeConverter

            If Vals Is Nothing Then Return Me

            For Each Val As UInt32 In Vals
                Me.SetUInt32(Val)
            Next

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Format en Byte)
        ''' </summary>
        Public Function SetUInt32(Val As Double) As TypeConverter

            ' Values outside 0..4294967295 are ignored. CUInt rounds fractions to the nearest
            ' integer, with ties going to the even one, so 2.5 becomes 2 and 3.5 becomes 4.
            If Val >= 0 AndAlso Val <= 4294967295 Then Me.SetUInt32(CUInt(Val))

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Format en Byte)
        ''' </summary>
        Public Function SetUInt32(Vals As Double()) As TypeConverter

            If Vals Is Nothing Then Return Me

            For Each Val As Double In Vals
                Me.SetUInt32(Val)
            Next

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Format en Byte)
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Function SetInt64(Val As Int64) As TypeConverter

            Dim tempConvert As Byte() = BitConverter.GetBytes(Val)

            If tempConvert.Length() = 8 Then Me._SetByte(tempConvert)

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Format en Byte)
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Function SetInt64(Vals As Int64()) As TypeConverter

            If Vals Is Nothing Then Return Me

            For Each Val As Int64 In Vals
                Me.SetInt64(Val)
            Next

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Format en Byte)
        ''' </summary>
        Public Function SetInt64(Val As Double) As TypeConverter

            ' Values outside the Int64 range are ignored. CLng rounds any fraction in the same way
            ' as CUInt. Int64.MaxValue reads as 2^63 in Double, just outside the range, so that
            ' bound is exclusive.
            If Val >= Int64.MinValue AndAlso Val < Int64.MaxValue Then Me.SetInt64(CLng(Val))

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Format en Byte)
        ''' </summary>
        Public Function SetInt64(Vals As Double()) As TypeConverter

            If Vals Is Nothing Then Return Me

            For Each Val As Double In Vals
                Me.SetInt64(Val)
            Next

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Format en Byte)
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Function SetUInt64(Val As UInt64) As TypeConverter

            Dim tempConvert As Byte() = BitConverter.GetBytes(Val)

            If tempConvert.Length() = 8 Then Me._SetByte(tempConvert)

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Format en Byte)
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Function SetUInt64(Vals As UInt64()) As TypeConverter

            If Vals Is Nothing Then Return Me

            For Each Val As UInt64 In Vals
                Me.SetUInt64(Val)
            Next

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Format en Byte)
        ''' </summary>
        Public Function SetUInt64(Val As Double) As TypeConverter

            ' Negative values are ignored. CULng rounds any fraction to the nearest integer.
            ' UInt64.MaxValue reads as 2^64 in Double, just outside the range, so that bound is
            ' exclusive.
            If Val >= 0 AndAlso Val < UInt64.MaxValue Then Me.SetUInt64(CULng(Val))

            Return Me

        End Function

        ''' <summary>
        ''' Spécifie ce que l'on souhaite récupérer (Format en Byte)
        ''' </summary>
        Public Function SetUInt64(Vals As Double()) As TypeConverter

            If Vals Is Nothing Then Return Me

            For Each Val As Double In Vals
                Me.SetUInt64(Val)
            Next

            Return Me

        End Function

        ' -------------------

        ''' <summary>
        ''' Convertit un nombre entier décimal (dans une chaine) en hexadécimal (Long = 8 octets, eg. FFFFFFFFFFFFFFFF)
        ''' </summary>
        Public Function DecimalStrToHex(str As String) As String

            ' ULong.Parse throws on Nothing, on negative numbers, on non-numeric text, and on
            ' values above 18446744073709551615.
            Dim aVal As ULong = ULong.Parse(str)

            ' The result is padded to 16 uppercase digits, so "255" gives "00000000000000FF".
            Return aVal.ToString("X16")

        End Function

        ''' <summary>
        ''' Vérifie si deux tableaux d'octets sont équivalent
        ''' </summary>
        Public Function ArraysEqual(first() As Byte, second() As Byte) As Boolean

            ' The same reference, including both being Nothing, counts as equal. Only one Nothing
            ' counts as unequal.
            If first Is second Then Return True
            If first Is Nothing OrElse second Is Nothing Then Return False
            If first.Length() <> second.Length() Then Return False

            For i As Integer = 0 To first.Length() - 1
                If first(i) <> second(i) Then Return False
            Next

            Return True

        End Function

        ''' <summary>
        ''' Unis des tableaux d'octets
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Function ArraysCombine(ParamArray arrays As Byte()()) As Byte()
            ' The total length is computed first, so the result is allocated once. Every element
            ' must be an array, because a Nothing element makes the Length call fail. For example,
            ' {1,2} and {3} give {1,2,3}.
            Dim aRes As Byte() = New Byte(arrays.Sum(Function(ByVal a As Byte()) a.Length()) - 1) {}, offset As Integer = 0
            For Each b As Byte() In arrays
                ' offset is the sum of the lengths already copied, so each array lands directly
                ' after the previous one.
                Buffer.BlockCopy(b, 0, aRes, offset, b.Length())
                offset += b.Length()
            Next
            Return aRes

        End Function

        ''' <summary>
        ''' Unis des tableaux d'octets
        ''' </summary>
        Public Function ArraysCombine2(array1() As Byte, array2() As Byte) As Byte()
            ' This two-argument form is COM visible, unlike the ParamArray overload.
            Return Me.ArraysCombine(array1, array2)
        End Function

        ' -------------------

        ''' <summary>
        ''' Convertit un IdTermIp en IP
        ''' </summary>
        Public Function IdTermIpToIp(idTermIp As Int32) As String

            ' A separate BIG converter is used, so the text does not depend on this instance's
            ' Format and this instance's bytesList is left unchanged.
            Dim converter As New TypeConverter(TypeConverter.ENDIAN.BIG)
            Dim aRes As String = ""

            For Each b As Byte In converter.ClearAllBytes().SetInt32(idTermIp).GetSettedBytes()
                aRes &= b & "."
            Next

            ' Removes the trailing dot added after the fourth byte.
            Return aRes.Substring(0, aRes.Length() - 1)

        End Function

    End Class

End Namespace
