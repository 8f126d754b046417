Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports Org.BouncyCastle.Asn1.Sec
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.OpenSsl
Imports Org.BouncyCastle.Security

''' <summary>
''' This is the identity of one installation for one user profile. It pairs a stored JSON record
''' with a named, persisted ECDSA P-256 key kept in a PKCS#8 PEM file beside the record, as there is
''' no key store here. BouncyCastle does the ECDSA work, as Mono has no CNG.
''' </summary>
Friend NotInheritable Class CommercialOnlineV4Identity

    Private Const IdentityFolderName As String = "CommercialOnlineV4"
    Private Const IdentityFileName As String = "installation.json"
    Private Const KeyNamePrefix As String = "KaraPlayer-Online-v4-"

    Private ReadOnly _record As IdentityRecord
    Private ReadOnly _identityPath As String

    Private Sub New(ByVal record As IdentityRecord, ByVal identityPath As String)
        _record = record
        _identityPath = identityPath
    End Sub

    Friend ReadOnly Property InstallationGuid As Guid
        Get
            Return Guid.Parse(_record.InstallationGuid)
        End Get
    End Property

    Friend ReadOnly Property AccountEmail As String
        Get
            Return If(_record.AccountEmail, String.Empty)
        End Get
    End Property

    Friend ReadOnly Property ServerInstallationID As Long
        Get
            Return _record.ServerInstallationID
        End Get
    End Property

    ''' <summary>
    ''' An existing record is never replaced. If the record is corrupt or its key is missing, this
    ''' throws CryptographicException rather than creating a new identity. Malformed JSON throws
    ''' from Deserialize.
    ''' </summary>
    Friend Shared Function LoadOrCreate() As CommercialOnlineV4Identity
        Dim directoryPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "KaraPlayer", IdentityFolderName)
        IO.Directory.CreateDirectory(directoryPath)

        Dim identityPath As String = IO.Path.Combine(directoryPath, IdentityFileName)
        If IO.File.Exists(identityPath) Then
            Dim stored As IdentityRecord = JsonSerializer.Deserialize(Of IdentityRecord)(IO.File.ReadAllText(identityPath, Encoding.UTF8))

            If stored Is Nothing OrElse
                    Not Guid.TryParse(stored.InstallationGuid, Nothing) OrElse
                    String.IsNullOrWhiteSpace(stored.KeyName) Then

                Throw New CryptographicException("The KaraPlayer Online installation identity is invalid.")
            End If

            ' The record alone is not enough, because the private key exists only in its own
            ' file. A copied installation.json without its key is rejected.
            If Not IO.File.Exists(GetKeyPath(identityPath, stored.KeyName)) Then
                Throw New CryptographicException("The KaraPlayer Online private installation key is missing. This computer must be reactivated; a restored identity cannot be cloned.")
            End If

            Return New CommercialOnlineV4Identity(stored, identityPath)
        End If

        Dim installationGuid As Guid = Guid.NewGuid()
        ' The "N" format gives 32 hex digits with no hyphens, so every installation gets its own
        ' key name.
        Dim keyName As String = KeyNamePrefix & installationGuid.ToString("N")
        Dim keyGenerator As New ECKeyPairGenerator("ECDSA")
        keyGenerator.Init(New ECKeyGenerationParameters(SecObjectIdentifiers.SecP256r1, New SecureRandom()))
        Dim createdKey = keyGenerator.GenerateKeyPair()

        ' Only the public half ever leaves the key file, through ExportPublicKeyPem. CreateNew
        ' means an existing key file is never replaced, and OpenSigner reads it later by name.
        Using keyText As New IO.StringWriter()
            Dim keyPem As New PemWriter(keyText)
            keyPem.WriteObject(New Pkcs8Generator(createdKey.Private))
            keyPem.Writer.Flush()
            Using keyFile As New IO.FileStream(GetKeyPath(identityPath, keyName), IO.FileMode.CreateNew, IO.FileAccess.Write)
                Dim keyBytes = New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False).GetBytes(keyText.ToString())
                keyFile.Write(keyBytes, 0, keyBytes.Length)
            End Using
        End Using

        Dim record As New IdentityRecord() With {
            .InstallationGuid = installationGuid.ToString("D").ToLowerInvariant(),
            .KeyName = keyName,
            .AccountEmail = String.Empty,
            .ServerInstallationID = 0
        }

        SaveRecordAtomically(identityPath, record)
        Return New CommercialOnlineV4Identity(record, identityPath)
    End Function

    Friend Function ExportPublicKeyPem() As String
        Dim privateKey As ECPrivateKeyParameters = OpenSigner()
        ' The public point is d*G on the key's named curve, so the PEM names P-256 by its OID.
        Dim publicKey As New ECPublicKeyParameters("EC", privateKey.Parameters.G.Multiply(privateKey.D).Normalize(), privateKey.PublicKeyParamSet)
        ' This produces a SubjectPublicKeyInfo PEM with the "BEGIN PUBLIC KEY" header, LF line
        ' ends and no final line end.
        Using publicText As New IO.StringWriter() With {.NewLine = vbLf}
            Dim publicPem As New PemWriter(publicText)
            publicPem.WriteObject(publicKey)
            publicPem.Writer.Flush()
            Return publicText.ToString().TrimEnd(ControlChars.Lf)
        End Using
    End Function

    Friend Function SignCanonicalText(ByVal canonicalText As String) As Byte()
        Dim signer = SignerUtilities.GetSigner("SHA-256withECDSA")
        signer.Init(True, OpenSigner())
        ' The signature covers the exact UTF-8 bytes of canonicalText hashed with SHA-256, so
        ' the verifier must rebuild the same text. The output is a variable-length DER
        ' sequence, not a fixed 64-byte r||s pair.
        Dim canonicalBytes = Encoding.UTF8.GetBytes(canonicalText)
        signer.BlockUpdate(canonicalBytes, 0, canonicalBytes.Length)
        Return signer.GenerateSignature()
    End Function

    ''' <summary>
    ''' accountEmail must not be Nothing. It is stored trimmed and lower-cased so that differences
    ''' in case or spacing match the same account.
    ''' </summary>
    Friend Sub MarkActivated(ByVal accountEmail As String, ByVal serverInstallationID As Long)
        _record.AccountEmail = accountEmail.Trim().ToLowerInvariant()
        _record.ServerInstallationID = serverInstallationID
        SaveRecordAtomically(_identityPath, _record)
    End Sub

    Private Function OpenSigner() As ECPrivateKeyParameters
        ' Each call reads the key file again, so a missing or damaged file fails here.
        Dim privateKey As ECPrivateKeyParameters
        Using keyText As New IO.StringReader(IO.File.ReadAllText(GetKeyPath(_identityPath, _record.KeyName), Encoding.UTF8))
            privateKey = TryCast(New PemReader(keyText).ReadObject(), ECPrivateKeyParameters)
        End Using
        If privateKey Is Nothing Then
            Throw New CryptographicException("The KaraPlayer Online private installation key is invalid.")
        End If
        Return privateKey
    End Function

    Private Shared Function GetKeyPath(ByVal identityPath As String, ByVal keyName As String) As String
        ' The key file sits beside installation.json and is named after the record's KeyName.
        Return IO.Path.Combine(IO.Path.GetDirectoryName(identityPath), keyName & ".pem")
    End Function

    Private Shared Sub SaveRecordAtomically(ByVal identityPath As String, ByVal record As IdentityRecord)
        Dim temporaryPath As String = identityPath & ".new"
        Dim serialized As String = JsonSerializer.Serialize(record, New JsonSerializerOptions() With {
            .WriteIndented = True
        })
        ' The file is written without a BOM. Reading it back with Encoding.UTF8 accepts either
        ' form.
        IO.File.WriteAllText(temporaryPath, serialized, New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False))
        ' Writing to a side file and then moving it over the original means readers see either the
        ' old record or the new one, never a partial file. A leftover ".new" file is overwritten
        ' on the next save. Mono's File.Move cannot overwrite, so an existing record is replaced.
        If IO.File.Exists(identityPath) Then
            IO.File.Replace(temporaryPath, identityPath, Nothing)
        Else
            IO.File.Move(temporaryPath, identityPath)
        End If
    End Sub

    Private NotInheritable Class IdentityRecord

        Public Property InstallationGuid As String
        Public Property KeyName As String
        Public Property AccountEmail As String
        Public Property ServerInstallationID As Long

    End Class

End Class
