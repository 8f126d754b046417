Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

''' <summary>
''' This is the identity of one installation for one Windows user profile. It pairs a stored JSON
''' record with a named, persisted ECDSA P-256 key held by the software key storage provider.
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

            ' The record alone is not enough, because the private key exists only in this
            ' machine's key store. A copied installation.json without its key is rejected.
            If Not System.Security.Cryptography.CngKey.Exists(stored.KeyName, System.Security.Cryptography.CngProvider.MicrosoftSoftwareKeyStorageProvider, System.Security.Cryptography.CngKeyOpenOptions.None) Then
                Throw New CryptographicException("The KaraPlayer Online private installation key is missing. This computer must be reactivated; a restored identity cannot be cloned.")
            End If

            Return New CommercialOnlineV4Identity(stored, identityPath)
        End If

        Dim installationGuid As Guid = Guid.NewGuid()
        ' The "N" format gives 32 hex digits with no hyphens, so every installation gets its own
        ' key name.
        Dim keyName As String = KeyNamePrefix & installationGuid.ToString("N")
        Dim keyParameters As New CngKeyCreationParameters()

        keyParameters.Provider = CngProvider.MicrosoftSoftwareKeyStorageProvider
        keyParameters.KeyUsage = CngKeyUsages.Signing
        ' The private key cannot be exported. Only the public half ever leaves the key store,
        ' through ExportPublicKeyPem.
        keyParameters.ExportPolicy = CngExportPolicies.None
        keyParameters.KeyCreationOptions = CngKeyCreationOptions.None

        ' Disposing only releases the handle. The named key stays persisted, and OpenSigner opens
        ' it later by name.
        Using createdKey As CngKey = CngKey.Create(CngAlgorithm.ECDsaP256, keyName, keyParameters)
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
        Using ecdsa As ECDsa = OpenSigner()
            ' This produces a SubjectPublicKeyInfo PEM with the "BEGIN PUBLIC KEY" header.
            Return ecdsa.ExportSubjectPublicKeyInfoPem()
        End Using
    End Function

    Friend Function SignCanonicalText(ByVal canonicalText As String) As Byte()
        Using ecdsa As ECDsa = OpenSigner()
            ' The signature covers the exact UTF-8 bytes of canonicalText hashed with SHA-256, so
            ' the verifier must rebuild the same text. The output is a variable-length DER
            ' sequence, not a fixed 64-byte r||s pair.
            Return ecdsa.SignData(Encoding.UTF8.GetBytes(canonicalText), HashAlgorithmName.SHA256, DSASignatureFormat.Rfc3279DerSequence)
        End Using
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

    Private Function OpenSigner() As ECDsa
        ' Each call opens a new handle, and the caller owns and disposes the returned ECDsa.
        Return New ECDsaCng(CngKey.Open(_record.KeyName, CngProvider.MicrosoftSoftwareKeyStorageProvider, CngKeyOpenOptions.None))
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
        ' on the next save.
        IO.File.Move(temporaryPath, identityPath, True)
    End Sub

    Private NotInheritable Class IdentityRecord

        Public Property InstallationGuid As String
        Public Property KeyName As String
        Public Property AccountEmail As String
        Public Property ServerInstallationID As Long

    End Class

End Class
