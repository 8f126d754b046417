Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Windows.Forms
Imports KaraPlayerOnlineStandIn
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.OpenSsl
Imports Org.BouncyCastle.Security

''' <summary>
''' The online service stand-in (stubs/OnlineServer), started once per test process on a free
''' loopback port. The process reaches https://www.karaplayer-online.example and
''' https://updates.example through it as its proxy (https_proxy), so no port 443 or hosts entry
''' is needed; its certificate must be trusted (.ci/online-stand-in-setup). The legacy API is at
''' LegacyApiBaseUrl. The program trusts only its own server key: TrustStandIn rebuilds a
''' coordinator's client with the stand-in's key, as a test may.
''' </summary>
Friend Module OnlineStandIn

    ' Both start when a test first uses this module.
    Friend ReadOnly Server As New OnlineServer()
    Friend ReadOnly Port As Integer = Listen()

    Friend ReadOnly Property LegacyApiBaseUrl As String
        Get
            Return "http://127.0.0.1:" & Port & "/karaplayer/api"
        End Get
    End Property

    Private Function Listen() As Integer
        Dim ServerPort = Server.Start(0)
        Environment.SetEnvironmentVariable("https_proxy", "http://127.0.0.1:" & ServerPort)
        ' The legacy registration key is the one built into the program.
        Server.Service.RegistrationKey = CStr(GetType(KaraPlayer.frmPresenter).GetField("KaraPlayerOnlineRegistrationBootstrapKey", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing))
        Return ServerPort
    End Function

    Friend Function ProgramType(Name As String) As Type
        Return GetType(KaraPlayer.frmPresenter).Assembly.GetType("KaraPlayer." & Name, True)
    End Function

    ''' <summary>Deletes this user's installation identity, so the next coordinator starts unactivated.</summary>
    Friend Sub FreshIdentity()
        Dim Folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "KaraPlayer", "CommercialOnlineV4")
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
    End Sub

    ''' <summary>A client for the coordinator's installation identity that trusts the given key.</summary>
    Friend Function NewClient(Coordinator As Object, KeyID As String, PublicKeyPem As String) As Object
        Return Activator.CreateInstance(ProgramType("CommercialOnlineV4Client"), Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing,
                                        {GetPrivate(GetPrivate(Coordinator, "_runtime"), "_identity"), New Dictionary(Of String, String) From {{KeyID, PublicKeyPem}}}, Nothing)
    End Function

    ''' <summary>Puts a client in the coordinator's place and returns the one it had.</summary>
    Friend Function SwapClient(Coordinator As Object, Client As Object) As Object
        Dim Runtime = GetPrivate(Coordinator, "_runtime")
        Dim Field = Runtime.GetType().GetField("_client", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Dim Previous = Field.GetValue(Runtime)
        Field.SetValue(Runtime, Client)
        Return Previous
    End Function

    ''' <summary>Returns the presenter's coordinator with a client that trusts the stand-in's key.</summary>
    Friend Function TrustStandIn(Presenter As KaraPlayer.frmPresenter) As Object
        Dim Coordinator = CallPrivate(Presenter, "GetCommercialOnlineV4Coordinator")
        SwapClient(Coordinator, NewClient(Coordinator, OnlineServer.KeyID, Server.PublicKeyPem))
        Return Coordinator
    End Function

    ''' <summary>A new account on the stand-in, paid or not, with a one-use activation code.</summary>
    Friend Function NewAccount(Paid As Boolean, ByRef ActivationCode As String) As String
        Dim Email = "host-" & Guid.NewGuid().ToString("N").Substring(0, 8) & "@example.com"
        Server.Service.SetAccountPaid(Email, Paid)
        ActivationCode = Server.Service.CreateActivationCode(Email)
        Return Email
    End Function

    ''' <summary>
    ''' Activates the coordinator through the account dialog's own method and returns its result,
    ''' once the subscription check that activation posts has finished too.
    ''' </summary>
    Friend Function Activate(Presenter As KaraPlayer.frmPresenter, Coordinator As Object, Email As String, Code As String) As Boolean
        Dim Activated As Boolean
        Using EmailBox As New TextBox() With {.Text = Email}, CodeBox As New TextBox() With {.Text = Code}
            Activated = CallAsync(Of Boolean)(Presenter, "TryActivateCommercialOnlineV4Coordinator", Coordinator, EmailBox, CodeBox, False)
        End Using
        Dim Deadline = DateTime.UtcNow.AddSeconds(60)
        Do
            If DateTime.UtcNow > Deadline Then Throw New TimeoutException("The subscription check did not finish.")
            RunPosted()
        Loop While CBool(GetPrivate(Presenter, "_commercialOnlineV4SubscriptionCheckInProgress"))
        Return Activated
    End Function

    ''' <summary>
    ''' Calls one of the program's async methods and waits for it, running on this thread what its
    ''' awaits post back. Mono's WindowsFormsSynchronizationContext posts to the first UI thread of
    ''' the process, which in a test run may have ended already, so a context of this thread's own
    ''' stands in for it while the call runs.
    ''' </summary>
    Friend Function CallAsync(Of T)(Target As Object, Name As String, ParamArray Arguments As Object()) As T
        If ThreadContext Is Nothing Then ThreadContext = New TestThreadContext()
        Threading.SynchronizationContext.SetSynchronizationContext(ThreadContext)
        Dim Pending = DirectCast(CallPrivate(Target, Name, Arguments), Task)
        Dim Deadline = DateTime.UtcNow.AddSeconds(60)
        Do Until Pending.IsCompleted
            If DateTime.UtcNow > Deadline Then Throw New TimeoutException("The online call did not finish.")
            RunPosted()
        Loop
        Pending.GetAwaiter().GetResult()
        Dim Result = Pending.GetType().GetProperty("Result")
        Return If(Result Is Nothing, Nothing, DirectCast(Result.GetValue(Pending), T))
    End Function

    <ThreadStatic>
    Private ThreadContext As TestThreadContext

    ''' <summary>Runs what was posted to this thread, its window messages included.</summary>
    Private Sub RunPosted()
        ThreadContext.RunPosted()
        Application.DoEvents()
        ' Mono puts its own context back whenever a control is created.
        Threading.SynchronizationContext.SetSynchronizationContext(ThreadContext)
        Threading.Thread.Sleep(5)
    End Sub

    Private NotInheritable Class TestThreadContext
        Inherits Threading.SynchronizationContext

        Private ReadOnly Posted As New Concurrent.ConcurrentQueue(Of Action)()

        Public Overrides Sub Post(Callback As Threading.SendOrPostCallback, State As Object)
            Posted.Enqueue(Sub() Callback(State))
        End Sub

        Friend Sub RunPosted()
            Dim Work As Action = Nothing
            Do While Posted.TryDequeue(Work)
                Work()
            Loop
        End Sub

    End Class

    Friend Function EntitlementState(Presenter As KaraPlayer.frmPresenter) As String
        Return GetPrivate(Presenter, "_commercialOnlineV4EntitlementState").ToString()
    End Function

End Module

Public Class OnlineServiceTests

    <Fact>
    Public Sub ActivationRegistersThisComputersKeyAndConfirmsAccess()
        FreshDatabase()
        FreshIdentity()
        Dim Code As String = Nothing
        Dim Email = NewAccount(True, Code)
        RunOnSta(Sub()
                     Using Presenter = LoadPresenter()
                         Dim Coordinator = TrustStandIn(Presenter)
                         Assert.True(Activate(Presenter, Coordinator, Email, Code))

                         Assert.True(CBool(GetPrivate(Coordinator, "IsLocallyActivated")))
                         Dim Installation = Server.Service.FindInstallation(GetPrivate(Coordinator, "InstallationGuid").ToString())
                         Assert.Equal(Email, Installation.Email)
                         Assert.Equal(CStr(CallPrivate(GetPrivate(GetPrivate(Coordinator, "_runtime"), "_identity"), "ExportPublicKeyPem")), Installation.PublicKeyPem)
                         Assert.Equal("Active", EntitlementState(Presenter))
                         Assert.Contains("Plan: KaraPlayer Online", CStr(GetPrivate(Coordinator, "LastStatusMessage")))
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub ActivationIsRefusedWhileTheAccountIsUnpaid()
        FreshDatabase()
        FreshIdentity()
        Dim Code As String = Nothing
        Dim Email = NewAccount(False, Code)
        RunOnSta(Sub()
                     Using Presenter = LoadPresenter()
                         Dim Coordinator = TrustStandIn(Presenter)
                         Assert.False(Activate(Presenter, Coordinator, Email, Code))
                         Assert.False(CBool(GetPrivate(Coordinator, "IsLocallyActivated")))
                         Assert.Null(Server.Service.FindInstallation(GetPrivate(Coordinator, "InstallationGuid").ToString()))
                         Assert.Equal("NotActivated", EntitlementState(Presenter))
                         Assert.False(CBool(CallPrivate(Presenter, "CommercialOnlineV4HostedFeaturesAvailable")))
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub SubscriptionCheckFollowsTheAccountBeingUnpaidOrPaid()
        FreshDatabase()
        FreshIdentity()
        Dim Code As String = Nothing
        Dim Email = NewAccount(True, Code)
        RunOnSta(Sub()
                     Using Presenter = LoadPresenter()
                         Dim Coordinator = TrustStandIn(Presenter)
                         Assert.True(Activate(Presenter, Coordinator, Email, Code))

                         Server.Service.SetAccountPaid(Email, False)
                         CallAsync(Of Object)(Presenter, "CheckCommercialOnlineV4SubscriptionAsync")
                         Assert.Equal("Inactive", EntitlementState(Presenter))
                         Assert.False(CBool(CallPrivate(Presenter, "CommercialOnlineV4HostedFeaturesAvailable")))

                         Server.Service.SetAccountPaid(Email, True)
                         CallAsync(Of Object)(Presenter, "CheckCommercialOnlineV4SubscriptionAsync")
                         Assert.Equal("Active", EntitlementState(Presenter))
                         Assert.True(CBool(CallPrivate(Presenter, "CommercialOnlineV4HostedFeaturesAvailable")))
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub TurningOnOnlineRequestsRegistersTheVenueAndStoresItsCode()
        FreshDatabase()
        FreshIdentity()
        Dim Code As String = Nothing
        Dim Email = NewAccount(True, Code)
        RunOnSta(Sub()
                     Using Presenter = LoadPresenter()
                         Dim Coordinator = TrustStandIn(Presenter)
                         Assert.True(Activate(Presenter, Coordinator, Email, Code))
                         Dim VenueID = KaraPlayer.DatabaseHelper.GetOrCreateVenue("The Red Lion")
                         KaraPlayer.DatabaseHelper.StartNewShow(VenueID)
                         CallPrivate(Presenter, "ApplyCurrentShow", KaraPlayer.DatabaseHelper.GetRecoverableShowSummary())

                         Assert.True(CallAsync(Of Boolean)(Presenter, "ActivateOnlineRequestsForCurrentVenueAsync", Presenter, True))

                         Dim VenueCode = KaraPlayer.DatabaseHelper.GetVenueOnlineRequestCode(VenueID)
                         Dim Venue = Server.Service.FindVenue(VenueCode)
                         Assert.Equal("The Red Lion", Venue.VenueName)
                         Assert.Equal(Email, Venue.OwnerEmail)
                         Assert.Equal(KaraPlayer.DatabaseHelper.GetOrCreateVenueOnlineRequestGuid(VenueID), Venue.LocalVenueGuid)
                         Assert.Equal("Active online", KaraPlayer.DatabaseHelper.GetVenueOnlineRequestStatus(VenueID))
                         ' Registering again keeps the same code.
                         Assert.True(CallAsync(Of Boolean)(Presenter, "ActivateOnlineRequestsForCurrentVenueAsync", Presenter, True))
                         Assert.Equal(VenueCode, KaraPlayer.DatabaseHelper.GetVenueOnlineRequestCode(VenueID))
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub UpdateCheckDownloadsTheInstallerItsManifestNames()
        Dim Installer = Encoding.ASCII.GetBytes("installer " & Guid.NewGuid().ToString())
        Dim Manifest = WriteUpdate("9.1.2", "https://updates.example/karaplayer-v4/downloads/KaraPlayerSetup-9.1.2-Windows-x64.exe", Sha256Hex(Installer), Installer)

        Dim InstallerPath = DownloadUpdate(Manifest, New Version(9, 1, 2, 0))

        Assert.Equal(Installer, File.ReadAllBytes(InstallerPath))
        Assert.Equal(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "KaraPlayer", "Updates", "9.1.2", "KaraPlayerSetup-9.1.2-Windows-x64.exe"), InstallerPath)
    End Sub

    <Fact>
    Public Sub UpdateManifestsBreakingTheRulesAreRefused()
        Dim Installer = Encoding.ASCII.GetBytes("installer " & Guid.NewGuid().ToString())
        Dim Good = "https://updates.example/karaplayer-v4/downloads/KaraPlayerSetup-9.2.0-Windows-x64.exe"
        For Each Refused In {({"http://updates.example/karaplayer-v4/downloads/KaraPlayerSetup-9.2.0-Windows-x64.exe", Sha256Hex(Installer)}),
                             ({"https://downloads.example/karaplayer-v4/downloads/KaraPlayerSetup-9.2.0-Windows-x64.exe", Sha256Hex(Installer)}),
                             ({"https://updates.example/other/KaraPlayerSetup-9.2.0-Windows-x64.exe", Sha256Hex(Installer)}),
                             ({"https://updates.example/karaplayer-v4/downloads/KaraPlayerSetup-9.1.0-Windows-x64.exe", Sha256Hex(Installer)}),
                             ({Good, "not-a-checksum"}),
                             ({Good, Sha256Hex(Encoding.ASCII.GetBytes("another file"))})}
            Dim Manifest = WriteUpdate("9.2.0", Refused(0), Refused(1), Installer)
            Assert.Throws(Of InvalidDataException)(Sub() DownloadUpdate(Manifest, New Version(9, 2, 0, 0)))
        Next
        Assert.False(File.Exists(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "KaraPlayer", "Updates", "9.2.0", "KaraPlayerSetup-9.2.0-Windows-x64.exe")))
    End Sub

    ''' <summary>Serves a manifest and its installer from a new folder, and fetches the manifest as the program does.</summary>
    Private Shared Function WriteUpdate(Version As String, InstallerUrl As String, Sha256 As String, Installer As Byte()) As Object
        Server.UpdatesFolder = NewFolder("updates")
        File.WriteAllBytes(Path.Combine(Server.UpdatesFolder, "KaraPlayerSetup-" & Version & "-Windows-x64.exe"), Installer)
        File.WriteAllText(Path.Combine(Server.UpdatesFolder, "update.json"), JsonSerializer.Serialize(New With {.version = Version, .installerUrl = InstallerUrl, .sha256 = Sha256}))
        Return CallAsync(Of Object)(ProgramType("KaraPlayerUpdateService"), "DownloadManifestAsync")
    End Function

    Private Shared Function DownloadUpdate(Manifest As Object, Available As Version) As String
        Dim UpdateService = ProgramType("KaraPlayerUpdateService")
        Dim InstallerUri = CallPrivate(UpdateService, "ValidateManifest", Manifest, Available)
        Return CallAsync(Of String)(UpdateService, "DownloadAndVerifyInstallerAsync", Manifest, InstallerUri)
    End Function

    <Fact>
    Public Sub VenueNameRepairRenamesRegisteredVenuesUntilAllSucceed()
        FreshDatabase()
        FreshIdentity()
        KaraPlayer.DatabaseHelper.SaveOnlineRequestsApiBaseUrl(LegacyApiBaseUrl)
        RunOnSta(Sub()
                     Using Presenter = LoadPresenter()
                         Dim Registered = KaraPlayer.DatabaseHelper.GetOrCreateVenue("The Anchor")
                         Dim Result = CallAsync(Of Object)(Presenter, "RegisterVenueCodeOnlineAsync", LegacyApiBaseUrl, Server.Service.RegistrationKey,
                                                                  KaraPlayer.DatabaseHelper.GetOrCreateKaraPlayerAppInstanceGuid(), KaraPlayer.DatabaseHelper.GetOrCreateVenueOnlineRequestGuid(Registered), "The Anchor")
                         Dim VenueCode = CStr(GetPrivate(Result, "VenueCode"))
                         KaraPlayer.DatabaseHelper.SaveServerIssuedVenueOnlineRequestCode(Registered, VenueCode, CInt(GetPrivate(Result, "OnlineVenueID")), "Active online", CStr(GetPrivate(Result, "PrivateApiKey")), 1)
                         KaraPlayer.DatabaseHelper.RenameVenue(Registered, "The Anchor and Hope")
                         Dim Unknown = KaraPlayer.DatabaseHelper.GetOrCreateVenue("The Bell")
                         KaraPlayer.DatabaseHelper.SaveServerIssuedVenueOnlineRequestCode(Unknown, "UNKNWN", 0, "Active online")

                         CallAsync(Of Object)(Presenter, "RepairOnlineVenueNamesFromLocalDatabaseAsync")
                         Assert.Equal("The Anchor and Hope", Server.Service.FindVenue(VenueCode).VenueName)
                         Assert.Equal("1", KaraPlayer.DatabaseHelper.GetSettingValue("OnlineVenueNameRepair_20260705_SuccessCount"))
                         Assert.Equal("1", KaraPlayer.DatabaseHelper.GetSettingValue("OnlineVenueNameRepair_20260705_FailureCount"))
                         Assert.StartsWith("UNKNWN: ", KaraPlayer.DatabaseHelper.GetSettingValue("OnlineVenueNameRepair_20260705_LastError"))
                         Assert.NotEqual("1", KaraPlayer.DatabaseHelper.GetSettingValue("OnlineVenueNameRepair_20260705_Done"))

                         ' Once every venue goes through, the repair is done for good.
                         KaraPlayer.DatabaseHelper.SoftResetVenueOnlineRequestSetup(Unknown, "UNKNWN")
                         KaraPlayer.DatabaseHelper.RenameVenue(Registered, "The Anchor")
                         CallAsync(Of Object)(Presenter, "RepairOnlineVenueNamesFromLocalDatabaseAsync")
                         Assert.Equal("The Anchor", Server.Service.FindVenue(VenueCode).VenueName)
                         Assert.Equal("1", KaraPlayer.DatabaseHelper.GetSettingValue("OnlineVenueNameRepair_20260705_Done"))
                         KaraPlayer.DatabaseHelper.RenameVenue(Registered, "The Anchor Inn")
                         CallAsync(Of Object)(Presenter, "RepairOnlineVenueNamesFromLocalDatabaseAsync")
                         Assert.Equal("The Anchor", Server.Service.FindVenue(VenueCode).VenueName)
                     End Using
                 End Sub)
    End Sub

    Private Shared Function Sha256Hex(Bytes As Byte()) As String
        Using Sha As SHA256 = SHA256.Create()
            Return BitConverter.ToString(Sha.ComputeHash(Bytes)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

End Class

Public Class OnlineSigningTests

    <Fact>
    Public Sub RequestsAreSignedOverTheCanonicalTextWithThisInstallationsKey()
        FreshDatabase()
        FreshIdentity()
        Dim Coordinator = Activator.CreateInstance(ProgramType("CommercialOnlineV4ServiceCoordinator"), True)
        Dim Runtime = GetPrivate(Coordinator, "_runtime")
        Dim Identity = GetPrivate(Runtime, "_identity")
        Dim Body = Encoding.UTF8.GetBytes("{""action"":""list""}")
        Dim Address As New Uri("https://www.karaplayer-online.example/karaplayer-v4/api/v4/venues.php")
        Using Request As New HttpRequestMessage(HttpMethod.Post, Address)
            CallPrivate(GetPrivate(Runtime, "_client"), "AddSignatureHeaders", Request, Address, Body)
            Dim Header = Function(Name As String) Request.Headers.GetValues(Name).Single()
            Dim InstallationGuid = GetPrivate(Coordinator, "InstallationGuid").ToString()
            Assert.Equal(InstallationGuid, Header("X-KaraPlayer-Installation"))
            Assert.InRange(CLng(Header("X-KaraPlayer-Timestamp")), DateTimeOffset.UtcNow.ToUnixTimeSeconds() - 5, DateTimeOffset.UtcNow.ToUnixTimeSeconds())
            Assert.Equal(43, Header("X-KaraPlayer-Nonce").Length)
            Dim Canonical = "POST" & vbLf & "/karaplayer-v4/api/v4/venues.php" & vbLf & Header("X-KaraPlayer-Timestamp") & vbLf & Header("X-KaraPlayer-Nonce") & vbLf &
                            Sha256Hex(Body) & vbLf & InstallationGuid
            Dim PublicKeyPem = CStr(CallPrivate(Identity, "ExportPublicKeyPem"))
            Assert.StartsWith("-----BEGIN PUBLIC KEY-----", PublicKeyPem)
            Assert.True(Verifies(PublicKeyPem, Canonical, Header("X-KaraPlayer-Signature")))
            Assert.False(Verifies(PublicKeyPem, Canonical.Replace("venues.php", "status.php"), Header("X-KaraPlayer-Signature")))
        End Using
        ' The key stays with the installation.
        Dim Reloaded = Activator.CreateInstance(ProgramType("CommercialOnlineV4ServiceCoordinator"), True)
        Assert.Equal(CStr(CallPrivate(Identity, "ExportPublicKeyPem")), CStr(CallPrivate(GetPrivate(GetPrivate(Reloaded, "_runtime"), "_identity"), "ExportPublicKeyPem")))
    End Sub

    <Fact>
    Public Sub RepliesFailVerificationOnAnotherKeyAStaleStampAnotherRequestOrAChangedStatus()
        FreshDatabase()
        FreshIdentity()
        Dim Coordinator = Activator.CreateInstance(ProgramType("CommercialOnlineV4ServiceCoordinator"), True)
        Dim ProgramClient = GetPrivate(GetPrivate(Coordinator, "_runtime"), "_client")
        Dim StandInClient = NewClient(Coordinator, OnlineServer.KeyID, Server.PublicKeyPem)
        Dim Now = DateTimeOffset.UtcNow.ToUnixTimeSeconds()

        Verify(StandInClient, "request-1", Now, 200, "request-1", 200)
        Assert.Throws(Of CryptographicException)(Sub() Verify(StandInClient, "request-1", Now, 200, "request-2", 200))
        Assert.Throws(Of CryptographicException)(Sub() Verify(StandInClient, "request-1", Now - 301, 200, "request-1", 200))
        Assert.Throws(Of CryptographicException)(Sub() Verify(StandInClient, "request-1", Now, 402, "request-1", 200))
        ' The program's own client trusts only its own key.
        Assert.Throws(Of CryptographicException)(Sub() Verify(ProgramClient, "request-1", Now, 200, "request-1", 200))
        ' A client trusting another key under the same name refuses the reply too.
        Dim Impostor = NewClient(Coordinator, OnlineServer.KeyID, New OnlineServer().PublicKeyPem)
        Assert.Throws(Of CryptographicException)(Sub() Verify(Impostor, "request-1", Now, 200, "request-1", 200))
    End Sub

    ''' <summary>Has the stand-in sign a reply, then checks it as the client would for the expected request and status.</summary>
    Private Shared Sub Verify(Client As Object, SignedRequestID As String, SignedAt As Long, SignedStatus As Integer, ExpectedRequestID As String, ActualStatus As Integer)
        Dim Body = Encoding.UTF8.GetBytes("{""success"":true}")
        Dim Reply As New HttpReply(SignedStatus, Body, "application/json")
        Server.SignReply(Reply, SignedRequestID, SignedAt)
        Using Response As New HttpResponseMessage(CType(ActualStatus, HttpStatusCode))
            For Each Item In Reply.Headers
                Response.Headers.TryAddWithoutValidation(Item.Key, Item.Value)
            Next
            CallPrivate(Client, "VerifyServerResponse", Response, Body, ExpectedRequestID)
        End Using
    End Sub

    <Fact>
    Public Sub EntitlementStateFollowsEachKindOfStatusReply()
        FreshDatabase()
        FreshIdentity()
        RunOnSta(Sub()
                     Using Presenter = LoadPresenter()
                         For Each Expected In {({"200", "{}", "Active"}),
                                               ({"402", "{""data"":{""error_code"":""SUBSCRIPTION_INACTIVE""}}", "Inactive"}),
                                               ({"401", "{""data"":{""error_code"":""subscription_inactive""}}", "Inactive"}),
                                               ({"401", "{""data"":{""error_code"":""INSTALLATION_UNKNOWN""}}", "AuthenticationRequired"}),
                                               ({"503", "{}", "Unavailable"})}
                             Dim Response = Activator.CreateInstance(ProgramType("CommercialOnlineV4Response"), Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing,
                                                                     {CType(CInt(Expected(0)), HttpStatusCode), JsonDocument.Parse(Expected(1))}, Nothing)
                             CallPrivate(Presenter, "UpdateCommercialOnlineV4EntitlementStateFromResponse", Response)
                             Assert.Equal(Expected(2), EntitlementState(Presenter))
                         Next
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub AccessIsUnavailableWhenTheServiceAnswersWithAKeyTheProgramDoesNotTrust()
        FreshDatabase()
        FreshIdentity()
        Dim Code As String = Nothing
        Dim Email = NewAccount(True, Code)
        RunOnSta(Sub()
                     Using Presenter = LoadPresenter()
                         Dim Coordinator = CallPrivate(Presenter, "GetCommercialOnlineV4Coordinator")
                         Dim ProgramClient = SwapClient(Coordinator, NewClient(Coordinator, OnlineServer.KeyID, Server.PublicKeyPem))
                         Assert.True(Activate(Presenter, Coordinator, Email, Code))
                         SwapClient(Coordinator, ProgramClient)

                         CallAsync(Of Object)(Presenter, "CheckCommercialOnlineV4SubscriptionAsync")
                         Assert.Equal("Unavailable", EntitlementState(Presenter))
                         Assert.False(CBool(CallPrivate(Presenter, "CommercialOnlineV4HostedFeaturesAvailable")))
                     End Using
                 End Sub)
    End Sub

    Private Shared Function Verifies(PublicKeyPem As String, Text As String, Signature As String) As Boolean
        Dim Key As ECPublicKeyParameters
        Using Reader As New StringReader(PublicKeyPem)
            Key = DirectCast(New PemReader(Reader).ReadObject(), ECPublicKeyParameters)
        End Using
        Dim Verifier = SignerUtilities.GetSigner("SHA-256withECDSA")
        Verifier.Init(False, Key)
        Dim Bytes = Encoding.UTF8.GetBytes(Text)
        Verifier.BlockUpdate(Bytes, 0, Bytes.Length)
        Dim Base64 = Signature.Replace("-"c, "+"c).Replace("_"c, "/"c)
        Return Verifier.VerifySignature(Convert.FromBase64String(Base64 & New String("="c, (4 - Base64.Length Mod 4) Mod 4)))
    End Function

    Private Shared Function Sha256Hex(Bytes As Byte()) As String
        Using Sha As SHA256 = SHA256.Create()
            Return BitConverter.ToString(Sha.ComputeHash(Bytes)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

End Class
