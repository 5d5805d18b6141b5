' Gates use of the library behind a key check that applies to the whole process. InitAuth runs
' once, under a shared lock, and builds a table that maps the Base64 SHA-1 hash of each accepted
' key to a tree of AuthGroup objects holding permission strings. Both constructors run InitAuth
' before anything reads that table. Authenticate hashes the caller's key, looks it up and stores
' the hash in shared state, so a single call changes the outcome for every instance. Other code in
' the assembly then calls the shared IsAuthorized, optionally with a permission string that is
' searched for through the stored key's group tree.
Imports System.Security.Cryptography
Imports System.Text

Namespace Advance.Authentication
<ComClass(PrireLia.ClassId, PrireLia.InterfaceId, PrireLia.EventsId)> _
Public NotInheritable Class PrireLia

    Public Const ClassId As String = "210f40f3-3187-4d1f-b5c6-2bcf4a995494"
    Public Const InterfaceId As String = "220927b2-50d3-4760-a1db-52ca007ecc4a"
    Public Const EventsId As String = "8866764c-5e89-4b96-aa96-4963ed3caede"

    ''' <summary>
    ''' Maps the Base64 SHA-1 hash of each accepted key to its root group, so plain keys are never
    ''' held, only compared after hashing; stays Nothing until InitAuth runs.
    ''' </summary>
    Private Shared keys As Dictionary(Of String, AuthGroup) = Nothing
    ''' <summary>
    ''' Hash of the last accepted key, shared by every instance; Nothing means not authenticated.
    ''' </summary>
    Private Shared authKey As String = Nothing
    ''' <summary>
    ''' Guards both the one-time build of keys and every read or write of authKey.
    ''' </summary>
    Private Shared lock As New Object

    Private Shared Sub InitAuth()
        SyncLock lock
            ' Makes the build happen once per process; every later constructor returns here.
            If keys IsNot Nothing Then
                Return
            End If

            ' Assigned before it is filled, which works because every reader takes the same lock;
            ' if a later Add threw, keys would stay non-null and half-filled and this method would
            ' never try again.
            keys = New Dictionary(Of String, AuthGroup)()

            ' Security Base Permissions
            Dim baseGrp = New AuthGroup("Security", New String() {"72721bab-262a-43e0-ab05-2c7caffdb81b"})
            baseGrp.Permissions.Add("99ddf4c6-612c-496a-b42e-8db5c34e6abd")

            ' Util Permissions
            Dim permThrsVirtualGrp = New AuthGroup("Util.SelnoviaThreading", {"d81d3805-ec2f-4080-9bd2-dc177fedd204"})
            Dim permCommonGrp = New AuthGroup("Util.Data", {"07e24a3f-53fc-44a8-b7fd-150a37afb858", "99ddf4c6-612c-496a-b42e-8db5c34e6abd"})
            Dim permJsonGrp = New AuthGroup("Util.Json", {"b0d118e7-3b0f-4123-9e26-a49985e19b2b"})
            permJsonGrp.Permissions.Add("72721bab-262a-43e0-ab05-2c7caffdb81b")
            Dim permMiscGrp = New AuthGroup("Util.Misc", {"9bb80b4a-c127-4156-8a91-68904da51617"})

            ' Groups are held by reference, so one reused under several parents (Util.Json sits
            ' here and under the Roulette and Zalvonex groups) is a single object, and permissions
            ' or subgroups added to it later show up under all of them.
            Dim permUtilGrp = New AuthGroup("Util", SubGroups:={permThrsVirtualGrp, permCommonGrp, permJsonGrp, permMiscGrp})

            ' Communication Permissions
            Dim permCommonHttpGrp = New AuthGroup("Communication.Net.Http", {"95ee70cc-2ee9-449a-8652-caa6401db38e", "c869fc81-f7f2-4fa5-8410-2cda8f6714de", "acd71312-bcc3-40fd-8d9c-f1cdfc0ba5e0"})
            Dim permNetGrp = New AuthGroup("Communication.Net", {"9c3f8ede-d064-4fef-9b49-f703515cba87"}, New AuthGroup() {permCommonHttpGrp})

            Dim permCommGrp = New AuthGroup("Communication", SubGroups:={permNetGrp})

            ' IO Permissions
            Dim permFilesLoggerGrp = New AuthGroup("IO.FileSystem.Logger", {"1de5d6e1-2619-4bf4-895a-ffa1b311e659", "fd031183-5a5e-49d2-abfd-8a0603458e38", "000fc454-afe7-4b60-859e-227322e3d747"})
            permFilesLoggerGrp.Permissions.Add("72721bab-262a-43e0-ab05-2c7caffdb81b")
            Dim permFSGrp = New AuthGroup("IO.FileSystem", {"2f8306ab-e8d7-4e55-be77-b1f0ce953fe5"}, New AuthGroup() {permFilesLoggerGrp})


            ' Scanner Permissions
            Dim permScannerBaseGrp = New AuthGroup("IO.Hardware.Scanner", {"232080c5-c8cc-4e39-ac91-a4789cc626d0"})
            permScannerBaseGrp.Permissions.Add("5577f987-6742-4c23-b863-f0a20dbdf319")

            ' Read Permissions
            Dim permReadProscanGrp = New AuthGroup("IO.Hardware.Lettore.Proscan", {"3f79b934-bd44-4f51-8262-67989b63dbb2"})
            permReadProscanGrp.Permissions.Add("db858117-ce07-44e3-9449-3fc7885562bf")
            permReadProscanGrp.SubGroups.Add(permScannerBaseGrp)

            Dim permReadGrp = New AuthGroup("IO.Hardware.Lettore", {"db858117-ce07-44e3-9449-3fc7885562bf"}, New AuthGroup() {permReadProscanGrp})

            ' Roulette Permissions
            Dim permRouletteGrp = New AuthGroup("IO.Hardware.Roulette", {"bda190f8-2135-4cd5-b371-39e7f3328dd4", "bda190f8-2135-4cd5-b371-39e7f3328dd4", "0e002315-7da1-4d30-993c-1ba453bba6b0"})
            permRouletteGrp.Permissions.AddRange({"5577f987-6742-4c23-b863-f0a20dbdf319", "9bb80b4a-c127-4156-8a91-68904da51617"})
            ' Gives Roulette the Communication.Net permissions too: for the SelnoviaRoulette key,
            ' a check for the Communication.Net permission finds nothing in Security, Util or
            ' IO.FileSystem, then misses in Roulette's own list and in Util.Json, and succeeds in
            ' Communication.Net.
            permRouletteGrp.SubGroups.AddRange({permJsonGrp, permNetGrp})

            Dim permHardwareGrp = New AuthGroup("IO.Hardware", {"5577f987-6742-4c23-b863-f0a20dbdf319"}, New AuthGroup() {permReadGrp, permRouletteGrp, permScannerBaseGrp})

            Dim permIOGrp = New AuthGroup("IO", SubGroups:={permFSGrp, permHardwareGrp})

            ' Protocol Zalvonex Permissions
            Dim permZalvonexMemoBetApi = New AuthGroup("Protocol.Zalvonex.MemoBetApi", {"2984ba8f-e943-45e1-bcc0-3d66da6f2990"})
            permZalvonexMemoBetApi.Permissions.Add("9c3f8ede-d064-4fef-9b49-f703515cba87")
            permZalvonexMemoBetApi.SubGroups.AddRange({permCommonHttpGrp, permJsonGrp})

            Dim permZalvonexWalletWebApi = New AuthGroup("Protocol.Zalvonex.WalletWebApi", {"c86d9147-ef30-417b-8b55-c2280c1496c8"})
            permZalvonexWalletWebApi.Permissions.Add("9c3f8ede-d064-4fef-9b49-f703515cba87")
            permZalvonexWalletWebApi.SubGroups.AddRange({permCommonHttpGrp, permJsonGrp})

            Dim permZalvonexCassaSelfApi = New AuthGroup("Protocol.Zalvonex.CassaSelfApi", {"b654a2c9-8d57-4726-8b49-a758e0f48c11"})
            permZalvonexCassaSelfApi.Permissions.Add("9c3f8ede-d064-4fef-9b49-f703515cba87")
            permZalvonexCassaSelfApi.SubGroups.AddRange({permCommonHttpGrp, permJsonGrp})

            Dim permZalvonexVerificaTicketfApi = New AuthGroup("Protocol.Zalvonex.VerificaTicketfApi", {"436b7c04-3144-419c-931c-c78edeea2d10"})
            permZalvonexVerificaTicketfApi.Permissions.Add("9c3f8ede-d064-4fef-9b49-f703515cba87")
            permZalvonexVerificaTicketfApi.SubGroups.AddRange({permCommonHttpGrp, permJsonGrp})

            Dim permZalvonexVoucherMgrGrp = New AuthGroup("Protocol.Zalvonex.VoucherManager", {"2e22384f-8671-4696-b4e3-0eb710eee3d1"})
            permZalvonexVoucherMgrGrp.SubGroups.AddRange({permZalvonexWalletWebApi, permZalvonexCassaSelfApi, permZalvonexVerificaTicketfApi, permJsonGrp, permZalvonexMemoBetApi})

            ' VoucherManager already contains the four API groups, so they are reachable twice
            ' from here; HasPermission stops at the first match, so the repeat only costs extra
            ' searching on a miss.
            Dim permZalvonexGrp = New AuthGroup("Protocol.Zalvonex", SubGroups:={permZalvonexWalletWebApi, permZalvonexCassaSelfApi, permZalvonexVerificaTicketfApi, permZalvonexVoucherMgrGrp, permZalvonexMemoBetApi})

            ' Selnovia Core Groups
            Dim permSelnoviaCoreGrp = New AuthGroup("Advance.Core", {"f9516523-89e0-404c-aada-facba1fdb597"})
            Dim permSelnoviaGrp = New AuthGroup("Advance", SubGroups:={permSelnoviaCoreGrp})

            ' Data
            Dim permDataGrp = New AuthGroup("Data", {"55725e17-0332-4fc3-8dab-f4147bdd3408"})

            ' Every group built above is reachable from this one.
            Dim permOneGrp = New AuthGroup("One", SubGroups:={baseGrp, permUtilGrp, permIOGrp, permCommGrp, permZalvonexGrp, permSelnoviaGrp, permDataGrp})

            ' Loader Permissions
            Dim permLoaderGrp = New AuthGroup("Loader", SubGroups:={baseGrp, permUtilGrp, permIOGrp, permSelnoviaCoreGrp})

            ' SelnoviaAssistenza Permissions
            Dim permSelnoviaAssistenzaGrp = New AuthGroup("SelnoviaAssistenza", SubGroups:={baseGrp, permUtilGrp, permFSGrp, permSelnoviaCoreGrp})

            ' SelnoviaMaster Permissions
            Dim permSelnoviaMasterGrp = New AuthGroup("SelnoviaMaster", SubGroups:={baseGrp, permUtilGrp, permFSGrp, permSelnoviaCoreGrp})

            ' SelnoviaRoulette Permissions
            Dim permSelnoviaRouletteGrp = New AuthGroup("SelnoviaRoulette", SubGroups:={baseGrp, permUtilGrp, permFSGrp, permRouletteGrp})

            ' Weldebex Permissions
            Dim permWeldebexGrp = New AuthGroup("Weldebex", SubGroups:={permReadProscanGrp})

            ' Fensatra Permissions
            Dim permFensatraGrp = New AuthGroup("Fensatra", SubGroups:={permReadProscanGrp})

            ' Entries must be in the form Base64Sha1 produces, so a new key is added by its hash;
            ' Add throws on a repeated hash, which would abort InitAuth as described above.
            keys.Add("Y4Q2s4TnxnT/BfjpCQVGk14jXP8=", permOneGrp)
            keys.Add("z7l7kyVUcjtewypEcf4+JAnC6YI=", permLoaderGrp)
            keys.Add("lFbYKL/M6FC7DoODlxjbkz+ExEY=", permSelnoviaAssistenzaGrp)
            keys.Add("32xfdLh5h+s1/oksYf1KSkzVNck=", permSelnoviaMasterGrp)
            keys.Add("BwC6cusXLDZywLlHZzAsqdFZrE4=", permSelnoviaRouletteGrp)
            keys.Add("OAySMiVqD2r+jcSCrd5rVVWx5Ng=", permWeldebexGrp)
            keys.Add("K7pZEL109nlWsONeHJ8Gknnb3Nc=", permFensatraGrp)
        End SyncLock
    End Sub

    Private Shared Function Base64Sha1(input As String) As String
        Try
            ' UTF-8 makes the hash independent of the system code page; a SHA-1 digest is 20
            ' bytes, which Base64 encodes as 28 characters ending in one '=', the form of every
            ' entry in keys.
            Return Convert.ToBase64String(New SHA1CryptoServiceProvider().ComputeHash(Encoding.UTF8.GetBytes(input)))
        Catch e As Exception
            ' A hashing failure yields an empty string instead of an exception, so Authenticate
            ' does not throw on it.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Every instance runs InitAuth, so keys exists before any instance member touches it; this is
    ''' also the constructor COM clients get, since COM creation passes no arguments, and they call
    ''' Authenticate afterwards.
    ''' </summary>
    Public Sub New()
        InitAuth()
    End Sub

    Public Sub New(key As String)
        ' Must run before Authenticate, which reads keys without checking it for Nothing.
        Me.New()
        Authenticate(key)
    End Sub

    Public Function Authenticate(key As String) As Boolean
        SyncLock lock
            ' A Nothing key skips hashing and falls to the Else branch.
            If key IsNot Nothing AndAlso keys.ContainsKey(Base64Sha1(key)) Then
                authKey = Base64Sha1(key)
                Return True
            Else
                ' A rejected key clears the shared hash, so a wrong key from any instance revokes
                ' access for all callers until a valid key is given again.
                authKey = Nothing
            End If
            Return False
        End SyncLock
    End Function

    Public ReadOnly Property IsAuthenticated() As Boolean
        Get
            SyncLock lock
                ' Reports the shared state, so it can be True on an instance that never called
                ' Authenticate.
                Return authKey IsNot Nothing
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Returns True or throws PrireLiaException; it never returns False. Without a context, any
    ''' accepted key passes.
    ''' </summary>
    Friend Shared Function IsAuthorized(Optional context As String = Nothing) As Boolean
        SyncLock lock
            Try
                If context Is Nothing Then
                    If authKey IsNot Nothing Then
                        Return True
                    End If
                Else
                    If authKey IsNot Nothing Then
                        ' authKey is only ever set to a hash already found in keys, so this lookup
                        ' finds an entry.
                        If keys(authKey).HasPermission(context) Then
                            Return True
                        Else
                            Throw New PrireLiaException(context)
                        End If
                    End If
                End If
            Catch e As Exception
            End Try

            ' Reached when no key is authenticated, whether or not a context was given.
            Throw New PrireLiaException()
        End SyncLock
    End Function

    Private Class AuthGroup
        ''' <summary>
        ''' A label only: HasPermission compares context against permission strings, never against
        ''' Name, so callers must pass a permission string rather than a name such as "IO".
        ''' </summary>
        Public Property Name As String = ""
        Public Property Permissions As List(Of String) = New List(Of String)()
        Public Property SubGroups As List(Of AuthGroup) = New List(Of AuthGroup)()

        ''' <summary>
        ''' ToList copies the passed arrays, so each group owns a growable list that the later Add
        ''' and AddRange calls can extend without touching the caller's array.
        ''' </summary>
        Public Sub New(Optional name As String = "", Optional permissions As ICollection(Of String) = Nothing, Optional subGroups As ICollection(Of AuthGroup) = Nothing)
            Me.Name = name
            If permissions IsNot Nothing Then Me.Permissions = permissions.ToList()
            If subGroups IsNot Nothing Then Me.SubGroups = subGroups.ToList()
        End Sub

        Public Function HasPermission(context As String) As Boolean
            ' A Nothing context never matches.
            If context IsNot Nothing Then
                ' Exact, case-sensitive string comparison via List.Contains.
                If Permissions.Contains(context) Then
                    Return True
                End If

                ' Depth-first search through shared subgroups with no visited set; a group made to
                ' contain one of its own ancestors would recurse until the stack overflows.
                For Each subG As AuthGroup In SubGroups
                    If subG.HasPermission(context) Then
                        Return True
                    End If
                Next
            End If

            Return False
        End Function
    End Class

End Class
End Namespace
