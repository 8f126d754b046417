Imports Microsoft.Data.Sqlite
Imports System.Data
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Text.Json

Partial Public Class DatabaseHelper

    Public Class SingerMergePreview
        Public Property SourceSingerID As Integer
        Public Property SourceDisplayName As String
        Public Property TargetSingerID As Integer
        Public Property TargetDisplayName As String
        Public Property TableRows As New List(Of SingerMergeTablePreview)()
        Public Property ActiveQueueCount As Integer
        Public Property CanMerge As Boolean
        Public Property WarningText As String
    End Class

    Public Class SingerMergeTablePreview
        Public Property TableName As String
        Public Property SourceRows As Integer
        Public Property TargetRows As Integer
    End Class

    Private Class SingerMergeForeignKeyReference
        Public Property TableName As String
        Public Property ColumnName As String
    End Class

    Partial Public Class SingerRepertoireTrackSummary
        Public Property TrackID As Integer
        Public Property DiscCode As String
        ''' <summary>
        ''' MediaType reads "MP3G" unless whoever fills the summary assigns another value.
        ''' </summary>
        Public Property MediaType As String = "MP3G"
        Public Property Artist As String
        Public Property Title As String
        Public Property TimesSung As Integer
        Public Property LastSung As String
        Public Property LastKeyChange As Integer
        Public Property LastTempoChange As Integer
        Public Property PreferenceFound As Boolean
    End Class

    ''' <summary>
    ''' Reports problems through the returned result instead of throwing. Success is set only after
    ''' the commit, Message always carries text for the user, and DeletedRowCount adds up rows that
    ''' were updated as well as rows that were deleted, across every table touched. A CurrentShowID
    ''' of 0 or less means only shows marked Active can block the delete.
    ''' </summary>
    Public Shared Function DeleteSingerCompletely(SingerID As Integer, CurrentShowID As Integer) As SingerDeleteResult
        Dim Result As New SingerDeleteResult With {
        .Success = False,
        .Message = "",
        .DeletedRowCount = 0
    }

        ' Rejected before the write gate is entered, so this return needs no matching
        ' ExitDatabaseWriteGate.
        If SingerID <= 0 Then
            Result.Message = "No singer has been selected."
            Return Result
        End If

        ' Held until the Finally below, which also runs on each early Return inside the
        ' transaction.
        EnterDatabaseWriteGate("")

        Try
            Using connection As SqliteConnection = GetConnection()
                Using transaction As SqliteTransaction = connection.BeginTransaction()
                    Try
                        ' A blank or missing display name is treated as a missing singer; nothing
                        ' has been written yet, so the rollback only ends the transaction.
                        Dim SingerName As String = GetSingerDisplayNameForMerge(connection, transaction, SingerID)

                        If String.IsNullOrWhiteSpace(SingerName) Then
                            transaction.Rollback()
                            Result.Message = "The selected singer could not be found."
                            Return Result
                        End If

                        ' Any waiting, playing or interrupted entry in an active or current show
                        ' blocks the whole delete before any row changes.
                        Dim ActiveQueueCount As Integer = CountActiveQueueEntriesForSingerDelete(connection, transaction, SingerID, CurrentShowID)

                        If ActiveQueueCount > 0 Then
                            transaction.Rollback()
                            Result.Message = "Singer deletion was blocked because '" & SingerName & "' is still in the active queue/live show." & Environment.NewLine & Environment.NewLine &
                        "Remove or finish their active queue entries first, then try again."
                            Return Result
                        End If

                        ' The tables are found at run time, so every table that has a SingerID
                        ' column when this runs is included without a list kept in code.
                        Dim Tables As List(Of String) = GetTablesContainingColumnForMerge(connection, transaction, "SingerID")

                        For Each tableName As String In Tables

                            ' Singers is skipped here so its own row is removed last by
                            ' DeleteSingerRecordForDelete, after the rows that point to it have
                            ' been handled.
                            If String.Equals(tableName, "Singers", StringComparison.OrdinalIgnoreCase) Then
                                Continue For
                            End If

                            ' Queue and performance tables keep their rows with SingerID set to
                            ' NULL, so show and history records survive; every other table loses
                            ' the singer's rows outright.
                            If SingerDeleteShouldDetachTable(tableName) Then
                                Result.DeletedRowCount += DetachSingerRowsFromTableForDelete(connection, transaction, tableName, SingerID)
                            Else
                                Result.DeletedRowCount += DeleteSingerRowsFromTableForDelete(connection, transaction, tableName, SingerID)
                            End If
                        Next

                        ' Queues refer to the singer through OwnerSingerID, which is handled here
                        ' apart from the SingerID scan above.
                        Result.DeletedRowCount += DetachSingerOwnedQueuesForDelete(connection, transaction, SingerID)

                        Dim deletedSingerRows As Integer = DeleteSingerRecordForDelete(connection, transaction, SingerID)

                        ' Zero rows means the singer was gone by now, and more than one means the
                        ' ID was not unique; either way the throw sends control to the Catch,
                        ' which rolls back every earlier change.
                        If deletedSingerRows <> 1 Then
                            Throw New InvalidOperationException("The selected singer record could not be deleted.")
                        End If

                        Result.DeletedRowCount += deletedSingerRows
                        ' Other connections see none of the changes above until this commit, so a
                        ' failure before it leaves the database as it was.
                        transaction.Commit()

                        Result.Success = True
                        Result.Message = "Singer deleted: " & SingerName & Environment.NewLine &
                        Environment.NewLine &
                        "Updated/deleted local database rows: " & Result.DeletedRowCount.ToString() & Environment.NewLine &
                        Environment.NewLine &
                        "No karaoke library tracks were deleted."

                        Return Result

                    Catch ex As Exception
                        ' Rollback can itself throw, so its error is swallowed to keep the user
                        ' message about the exception that caused the failure.
                        Try
                            transaction.Rollback()
                        Catch
                        End Try

                        Result.Success = False
                        Result.Message = "Singer deletion failed. No changes were saved." & Environment.NewLine &
                        Environment.NewLine &
                        ex.Message
                        Return Result
                    End Try
                End Using
            End Using
        Finally
            ' Runs after the Using blocks have disposed the connection, whether the delete
            ' succeeded, was blocked or failed.
            ExitDatabaseWriteGate()
        End Try
    End Function

    ''' <summary>
    ''' Counts entries in Waiting, Playing or Interrupted status whose show is Active or, when
    ''' CurrentShowID is positive, is that show. The LEFT JOIN keeps entries whose ShowID has no
    ''' Shows row; those count only through the current-show clause. With CurrentShowID 0 the
    ''' condition closes as just "(Shows.Status = 'Active' )".
    ''' </summary>
    Private Shared Function CountActiveQueueEntriesForSingerDelete(Connection As SqliteConnection,
                                                                   Transaction As SqliteTransaction,
                                                                   SingerID As Integer,
                                                                   CurrentShowID As Integer) As Integer
        If SingerID <= 0 Then Return 0
        Using countCommand As SqliteCommand = Connection.CreateCommand()
            countCommand.Transaction = Transaction
            countCommand.CommandText =
        "SELECT COUNT(*) " &
        "FROM QueueEntries " &
        "LEFT JOIN Shows ON Shows.ShowID = QueueEntries.ShowID " &
        "WHERE QueueEntries.SingerID = $SingerID " &
        "AND QueueEntries.Status IN ('Waiting', 'Playing', 'Interrupted') " &
        "AND (Shows.Status = 'Active' " &
        If(CurrentShowID > 0, "OR QueueEntries.ShowID = $ShowID ", "") &
        ");"
            ' The $ShowID parameter is added only when the SQL built above mentions it.
            If CurrentShowID > 0 Then countCommand.Parameters.AddWithValue("$ShowID", CurrentShowID)
            countCommand.Parameters.AddWithValue("$SingerID", SingerID)
            Return Convert.ToInt32(countCommand.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Names compare case-insensitively, so "queueentries" also matches; only these three tables
    ''' keep their rows during a singer delete.
    ''' </summary>
    Private Shared Function SingerDeleteShouldDetachTable(TableName As String) As Boolean
        Return String.Equals(TableName, "QueueEntries", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(TableName, "PerformanceHistory", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(TableName, "QueueItems", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns the number of Queues rows whose owner was cleared, which is 0 when the singer owned
    ''' none.
    ''' </summary>
    Private Shared Function DetachSingerOwnedQueuesForDelete(Connection As SqliteConnection,
                                                             Transaction As SqliteTransaction,
                                                             SingerID As Integer) As Integer
        Using updateCommand As SqliteCommand = Connection.CreateCommand()
            updateCommand.Transaction = Transaction
            updateCommand.CommandText =
        "UPDATE Queues " &
        "SET OwnerSingerID = NULL " &
        "WHERE OwnerSingerID = $SingerID;"

            updateCommand.Parameters.AddWithValue("$SingerID", SingerID)
            Return updateCommand.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' A table name cannot be bound as a parameter, so it is spliced in through
    ''' QuoteSQLiteIdentifierForMerge while the ID stays a bound parameter. Returns the number of
    ''' rows changed, which the caller adds to DeletedRowCount.
    ''' </summary>
    Private Shared Function DetachSingerRowsFromTableForDelete(Connection As SqliteConnection,
                                                              Transaction As SqliteTransaction,
                                                              TableName As String,
                                                              SingerID As Integer) As Integer
        Using updateCommand As SqliteCommand = Connection.CreateCommand()
            updateCommand.Transaction = Transaction
            updateCommand.CommandText =
        "UPDATE " & QuoteSQLiteIdentifierForMerge(TableName) &
        " SET SingerID = NULL WHERE SingerID = $SingerID;"
            updateCommand.Parameters.AddWithValue("$SingerID", SingerID)
            Return updateCommand.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Same pattern as the detach, but the matching rows are removed; returns the number deleted.
    ''' </summary>
    Private Shared Function DeleteSingerRowsFromTableForDelete(Connection As SqliteConnection,
                                                          Transaction As SqliteTransaction,
                                                          TableName As String,
                                                          SingerID As Integer) As Integer
        Using deleteCommand As SqliteCommand = Connection.CreateCommand()
            deleteCommand.Transaction = Transaction
            deleteCommand.CommandText =
            "DELETE FROM " & QuoteSQLiteIdentifierForMerge(TableName) &
            " WHERE SingerID = $SingerID;"
            deleteCommand.Parameters.AddWithValue("$SingerID", SingerID)
            Return deleteCommand.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Returns the rows deleted: 1 for an existing singer and 0 when the ID is absent, which the
    ''' caller turns into a failure.
    ''' </summary>
    Private Shared Function DeleteSingerRecordForDelete(Connection As SqliteConnection,
                                                        Transaction As SqliteTransaction,
                                                        SingerID As Integer) As Integer
        Using deleteCommand As SqliteCommand = Connection.CreateCommand()
            deleteCommand.Transaction = Transaction
            deleteCommand.CommandText =
            "DELETE FROM Singers " &
            "WHERE SingerID = $SingerID;"
            deleteCommand.Parameters.AddWithValue("$SingerID", SingerID)
            Return deleteCommand.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Reads the fixed 128-byte ID3v1 block at the end of the file. Artist and Title are cleared
    ''' first, so they are empty on every False return. Errors from opening the file are not caught
    ''' here and reach the caller.
    ''' </summary>
    Private Shared Function TryReadId3V1ArtistTitle(FilePath As String,
                                                    ByRef Artist As String,
                                                    ByRef Title As String) As Boolean
        Artist = ""
        Title = ""

        ' FileShare.ReadWrite lets the file be read while another process holds it open for
        ' writing.
        Using stream As New FileStream(FilePath, System.IO.FileMode.Open, System.IO.FileAccess.Read, FileShare.ReadWrite)

            ' A shorter file cannot hold the block, and Seek(-128) would go before its start.
            If stream.Length < 128 Then
                Return False
            End If

            stream.Seek(-128, SeekOrigin.End)

            Dim tagBytes(127) As Byte
            Dim bytesRead As Integer = stream.Read(tagBytes, 0, tagBytes.Length)

            ' A short read is treated as no tag rather than decoding part of a block.
            If bytesRead <> tagBytes.Length Then
                Return False
            End If

            ' The block must begin with the ASCII letters T, A, G.
            If tagBytes(0) <> AscW("T"c) OrElse
           tagBytes(1) <> AscW("A"c) OrElse
           tagBytes(2) <> AscW("G"c) Then
                Return False
            End If

            ' Title fills bytes 3 to 32 and artist bytes 33 to 62 of the block, each 30
            ' single-byte characters whose null or space padding CleanDecodedId3Text removes.
            Title = DecodeId3SingleByteText(tagBytes, 3, 30)
            Artist = DecodeId3SingleByteText(tagBytes, 33, 30)
        End Using

        ' A tag with both fields blank counts as absent; one non-blank field is enough for True.
        Return Not String.IsNullOrWhiteSpace(Artist) OrElse
           Not String.IsNullOrWhiteSpace(Title)
    End Function

    ''' <summary>
    ''' Decodes an ID3v2 text frame body: the first byte selects the encoding and the remaining
    ''' bytes are text. Length is cut back to the end of Data, and a body of one byte or less gives
    ''' "".
    ''' </summary>
    Private Shared Function DecodeId3TextFrame(Data() As Byte,
                                               Offset As Integer,
                                               Length As Integer) As String

        If Data Is Nothing Then Return ""
        If Length <= 1 Then Return ""
        If Offset < 0 OrElse Offset >= Data.Length Then Return ""

        If Offset + Length > Data.Length Then
            Length = Data.Length - Offset
        End If

        ' Example: the body 03 41 42 has encoding byte 3, and its content 41 42 decodes as UTF-8
        ' to "AB".
        Dim EncodingByte As Integer = Data(Offset)
        Dim ContentLength As Integer = Length - 1

        If ContentLength <= 0 Then Return ""

        Dim ContentBytes(ContentLength - 1) As Byte
        Array.Copy(Data, Offset + 1, ContentBytes, 0, ContentBytes.Length)

        Dim Text As String = ""

        Select Case EncodingByte

            ' Encoding 0 is ISO-8859-1 (code page 28591), one byte per character.
            Case 0
                Text = System.Text.Encoding.GetEncoding(28591).GetString(ContentBytes)

            ' Encoding 1 is UTF-16 with a byte order mark: FE FF means big-endian and FF FE
            ' little-endian, and the two mark bytes are skipped. Content without a mark is read as
            ' little-endian.
            Case 1
                If ContentBytes.Length >= 2 AndAlso
               ContentBytes(0) = &HFE AndAlso
               ContentBytes(1) = &HFF Then
                    Text = System.Text.Encoding.BigEndianUnicode.GetString(
                    ContentBytes, 2, ContentBytes.Length - 2)

                ElseIf ContentBytes.Length >= 2 AndAlso
                   ContentBytes(0) = &HFF AndAlso
                   ContentBytes(1) = &HFE Then
                    Text = System.Text.Encoding.Unicode.GetString(
                    ContentBytes, 2, ContentBytes.Length - 2)

                Else
                    Text = System.Text.Encoding.Unicode.GetString(ContentBytes)
                End If

            ' Encoding 2 is big-endian UTF-16 without a mark and 3 is UTF-8; any other value is
            ' also read as UTF-8.
            Case 2
                Text = System.Text.Encoding.BigEndianUnicode.GetString(ContentBytes)

            Case 3
                Text = System.Text.Encoding.UTF8.GetString(ContentBytes)

            Case Else
                Text = System.Text.Encoding.UTF8.GetString(ContentBytes)

        End Select

        Return CleanDecodedId3Text(Text)
    End Function

    ''' <summary>
    ''' Decodes a fixed-width single-byte field such as an ID3v1 title. An out-of-range offset or a
    ''' non-positive length gives "", and a length running past the end is cut to the bytes that
    ''' remain.
    ''' </summary>
    Private Shared Function DecodeId3SingleByteText(Data() As Byte,
                                                    Offset As Integer,
                                                    Length As Integer) As String
        If Data Is Nothing Then Return ""
        If Offset < 0 OrElse Length <= 0 OrElse Offset >= Data.Length Then Return ""
        If Offset + Length > Data.Length Then Length = Data.Length - Offset

        Return CleanDecodedId3Text(
        System.Text.Encoding.GetEncoding(28591).GetString(Data, Offset, Length)
    )
    End Function

    ''' <summary>
    ''' Example: "Song" followed by two nulls becomes "Song  " and then "Song" after trimming; "A
    ''' B" becomes "A B"; Nothing becomes "".
    ''' </summary>
    Private Shared Function CleanDecodedId3Text(DecodedText As String) As String
        Dim value As String = If(DecodedText, "")

        value = value.Replace(vbNullChar, " ")
        value = value.Trim()

        ' One Replace pass turns three spaces into two, so it repeats until no double space
        ' remains.
        Do While value.Contains("  ")
            value = value.Replace("  ", " ")
        Loop

        Return value
    End Function

    ''' <summary>
    ''' Reads a 28-bit synchsafe integer: four bytes, most significant first, each adding only its
    ''' low 7 bits. Example: 00 00 02 01 gives (2 &lt;&lt; 7) Or 1 = 257. Returns 0 unless four
    ''' bytes are available from Offset.
    ''' </summary>
    Private Shared Function ReadSynchsafeInteger(Data() As Byte,
                                                 Offset As Integer) As Integer
        If Data Is Nothing OrElse Offset < 0 OrElse Offset + 3 >= Data.Length Then
            Return 0
        End If

        Return ((Data(Offset) And &H7F) << 21) Or
           ((Data(Offset + 1) And &H7F) << 14) Or
           ((Data(Offset + 2) And &H7F) << 7) Or
           (Data(Offset + 3) And &H7F)
    End Function

    ''' <summary>
    ''' Three bytes, most significant first; for example 01 02 03 gives &amp;H010203 = 66051.
    ''' Returns 0 unless three bytes are available from Offset.
    ''' </summary>
    Private Shared Function ReadBigEndian24(Data() As Byte,
                                            Offset As Integer) As Integer
        If Data Is Nothing OrElse Offset < 0 OrElse Offset + 2 >= Data.Length Then
            Return 0
        End If

        Return (CInt(Data(Offset)) << 16) Or
           (CInt(Data(Offset + 1)) << 8) Or
           Data(Offset + 2)
    End Function

    ''' <summary>
    ''' Four bytes, most significant first; a first byte of &amp;H80 or above gives a negative
    ''' Integer. Returns 0 unless four bytes are available from Offset.
    ''' </summary>
    Private Shared Function ReadBigEndian32(Data() As Byte,
                                            Offset As Integer) As Integer
        If Data Is Nothing OrElse Offset < 0 OrElse Offset + 3 >= Data.Length Then
            Return 0
        End If

        Return (CInt(Data(Offset)) << 24) Or
           (CInt(Data(Offset + 1)) << 16) Or
           (CInt(Data(Offset + 2)) << 8) Or
           Data(Offset + 3)
    End Function

    ''' <summary>
    ''' Returns how many bytes at the start of TagData belong to the extended header, clamped to 0
    ''' through TagData.Length. Version 4 stores a synchsafe size that already covers its own four
    ''' bytes; other versions store a plain 32-bit size without them, hence the + 4. Example:
    ''' version 3 with size bytes 00 00 00 06 gives 10. Fewer than four bytes give 0.
    ''' </summary>
    Private Shared Function SkipId3V2ExtendedHeader(TagData() As Byte,
                                                    MajorVersion As Integer) As Integer
        If TagData Is Nothing OrElse TagData.Length < 4 Then Return 0

        Dim ExtendedHeaderSize As Integer = 0

        If MajorVersion = 4 Then
            ExtendedHeaderSize = ReadSynchsafeInteger(TagData, 0)
            Return Math.Max(0, Math.Min(TagData.Length, ExtendedHeaderSize))
        Else
            ExtendedHeaderSize = ReadBigEndian32(TagData, 0)
            Return Math.Max(0, Math.Min(TagData.Length, ExtendedHeaderSize + 4))
        End If

    End Function

    ''' <summary>
    ''' Archived inverts into IsActive: True stores 0 and False stores 1. An ID with no Venues row
    ''' updates nothing and raises no error.
    ''' </summary>
    Public Shared Sub SetVenueArchived(VenueID As Integer,
                                   Archived As Boolean)
        ' Thrown before the gate is entered, so no release is needed.
        If VenueID <= 0 Then Throw New ArgumentException("Select a venue first.")
        EnterDatabaseWriteGate("")
        Try
            Using connection As SqliteConnection = GetConnection()
                Using command As SqliteCommand = connection.CreateCommand()
                    command.CommandText =
                "UPDATE Venues SET IsActive = $IsActive WHERE VenueID = $VenueID;"
                    command.Parameters.AddWithValue("$VenueID", VenueID)
                    command.Parameters.AddWithValue("$IsActive",
                        If(Archived, 0, 1))
                    command.ExecuteNonQuery()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Creates the marker table if it is missing; each timing method here calls this on its own
    ''' connection before touching the table.
    ''' </summary>
    Private Shared Sub EnsureTimingTable(c As SqliteConnection)
        Using m = c.CreateCommand() : m.CommandText = "CREATE TABLE IF NOT EXISTS TrackTimingMarkers (TrackLocationID INTEGER PRIMARY KEY, Payload BLOB NOT NULL, AnalysedUtc TEXT NOT NULL);" : m.ExecuteNonQuery() : End Using
    End Sub
    ''' <summary>
    ''' Builds one TrackTimingJob per available location of the library whose files resolve under
    ''' folder. A trackID above 0 limits the result to that track, and relativeFile limits it to one
    ''' MP3 path inside folder. Absolute paths are rebuilt from the drive root of folder plus the
    ''' stored relative folder and file.
    ''' </summary>
    Friend Shared Function TimingJobs(folder As String, libraryKey As String, Optional trackID As Integer = 0, Optional relativeFile As String = Nothing) As List(Of TrackTimingJob)
        Dim jobs As New List(Of TrackTimingJob)
        Dim root = LibraryMarkerHelper.GetDriveRoot(Path.GetFullPath(folder))
        ' The trailing separator stops a folder such as C:\Karaoke from accepting paths under
        ' C:\Karaoke2.
        Dim folderPrefix = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Using c = GetConnection() : EnsureTimingTable(c)
            Using cmd = c.CreateCommand() : cmd.CommandText = "SELECT l.TrackLocationID,f.RelativeFolderPath,l.RelativeMp3Path,l.RelativeCdgPath,l.MediaType FROM TrackLocations l JOIN LibraryFolders f ON f.LibraryFolderID=l.LibraryFolderID JOIN Libraries b ON b.LibraryID=f.LibraryID WHERE l.IsAvailable=1 AND b.LibraryKey=$key;" : cmd.Parameters.AddWithValue("$key", libraryKey)
                If trackID > 0 Then
                    ' Each filter drops the final semicolon and appends its AND clause with a new
                    ' one, so either or both filters can apply.
                    cmd.CommandText = cmd.CommandText.TrimEnd(";"c) & " AND l.TrackID=$track;"
                    cmd.Parameters.AddWithValue("$track", trackID)
                End If
                ' Stored paths use backslashes, so forward slashes in relativeFile are converted;
                ' file and folder both compare case-insensitively.
                If relativeFile IsNot Nothing Then cmd.CommandText = cmd.CommandText.TrimEnd(";"c) & " AND l.RelativeMp3Path=$file COLLATE NOCASE AND f.RelativeFolderPath=$folder COLLATE NOCASE;" : cmd.Parameters.AddWithValue("$file", relativeFile.Replace("/"c, "\"c)) : cmd.Parameters.AddWithValue("$folder", LibraryMarkerHelper.NormaliseRelativeFolder(Path.GetRelativePath(root, folder)))
                Using r = cmd.ExecuteReader()
                    Do While r.Read()
                        Dim absoluteFolder As String = Path.GetFullPath(Path.Combine(root, r.GetString(1)))
                        Dim zip As String = Path.GetFullPath(Path.Combine(absoluteFolder, r.GetString(2)))
                        ' Rows that resolve outside the requested folder, such as those from
                        ' another folder of the same library, are skipped.
                        If Not zip.StartsWith(folderPrefix, StringComparison.OrdinalIgnoreCase) Then Continue Do
                        ' The graphics path is resolved only for a loose .mp3; for any other file
                        ' it stays "".
                        Dim audioPath As String = If(String.Equals(Path.GetExtension(zip), ".mp3", StringComparison.OrdinalIgnoreCase), Path.GetFullPath(Path.Combine(absoluteFolder, r.GetString(3))), "")
                        ' A loose pair is supported only when the MP3 is paired with a .cdg path
                        ' that also resolves under the folder.
                        Dim supported As Boolean = String.Equals(Path.GetExtension(zip), ".mp3", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(Path.GetExtension(audioPath), ".cdg", StringComparison.OrdinalIgnoreCase) AndAlso audioPath.StartsWith(folderPrefix, StringComparison.OrdinalIgnoreCase)
                        Dim parts As String() = r.GetString(3).Split("|"c)
                        ' For an archive, RelativeCdgPath holds "entry.mp3|entry.cdg". Example:
                        ' RelativeMp3Path "Song.zip" with RelativeCdgPath "Song.mp3|Song.cdg"
                        ' gives Audio as the zip's full path, Graphics "", AudioEntry "Song.mp3",
                        ' GraphicsEntry "Song.cdg" and Supported True.
                        Dim archiveSupported As Boolean = String.Equals(Path.GetExtension(zip), ".zip", StringComparison.OrdinalIgnoreCase) AndAlso parts.Length = 2 AndAlso String.Equals(Path.GetExtension(parts(0)), ".mp3", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(Path.GetExtension(parts(1)), ".cdg", StringComparison.OrdinalIgnoreCase)
                        ' Unsupported locations are still returned, with Supported False, so
                        ' callers can count or skip them.
                        jobs.Add(New TrackTimingJob With {.LocationID = r.GetInt32(0), .Audio = zip, .Graphics = audioPath, .Supported = If(supported, True, archiveSupported), .AudioEntry = If(archiveSupported, parts(0), ""), .GraphicsEntry = If(archiveSupported, parts(1), "")})
                    Loop
                End Using
            End Using
        End Using : Return jobs
    End Function

    ''' <summary>
    ''' Returns Nothing when the location has no saved row. Otherwise the payload is gunzipped and
    ''' deserialised, and corrupt data throws to the caller.
    ''' </summary>
    Friend Shared Function ReadTiming(locationID As Integer) As TrackTimingMarkers
        Using c = GetConnection() : EnsureTimingTable(c)
            Using cmd = c.CreateCommand() : cmd.CommandText = "SELECT Payload FROM TrackTimingMarkers WHERE TrackLocationID=$id;" : cmd.Parameters.AddWithValue("$id", locationID)
                Dim data = TryCast(cmd.ExecuteScalar(), Byte())
                If data Is Nothing Then Return Nothing
                Using m As New MemoryStream(data), g As New GZipStream(m, CompressionMode.Decompress) : Return JsonSerializer.Deserialize(Of TrackTimingMarkers)(g)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Serialising and compressing happen before the write gate, so the gate is held only for the
    ''' upsert.
    ''' </summary>
    Friend Shared Sub SaveTiming(locationID As Integer, markers As TrackTimingMarkers)
        Dim data As Byte()
        Using m As New MemoryStream()
            ' Disposing the GZipStream writes its final compressed block, and leaveOpen True keeps
            ' m open afterwards so ToArray returns the complete stream.
            Using g As New GZipStream(m, CompressionLevel.Fastest, True) : JsonSerializer.Serialize(g, markers) : End Using
            data = m.ToArray()
        End Using

        EnterDatabaseWriteGate("")
        Try
            ' A new location is inserted and an existing one has Payload and AnalysedUtc replaced;
            ' the time is UTC in the round-trip "O" format.
            Using c = GetConnection() : EnsureTimingTable(c) : Using cmd = c.CreateCommand() : cmd.CommandText = "INSERT INTO TrackTimingMarkers VALUES($id,$data,$utc) ON CONFLICT(TrackLocationID) DO UPDATE SET Payload=$data,AnalysedUtc=$utc;" : cmd.Parameters.AddWithValue("$id", locationID) : cmd.Parameters.AddWithValue("$data", data) : cmd.Parameters.AddWithValue("$utc", DateTime.UtcNow.ToString("O")) : cmd.ExecuteNonQuery() : End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Looks up markers for a file about to play, where audio must lie inside the active library
    ''' folder and, for an archive, audioEntry and graphicsEntry name the pair inside it. Returns
    ''' Nothing when the folder setting is blank, no location with saved markers matches, or the
    ''' markers fail their match check against the files.
    ''' </summary>
    Friend Shared Function TimingForPlayback(audio As String, Optional audioEntry As String = Nothing, Optional graphicsEntry As String = Nothing) As TrackTimingMarkers
        Dim folder = GetSettingValue("ActiveLibraryFolderPath") : If String.IsNullOrWhiteSpace(folder) Then Return Nothing
        ' A path starting with ".." lies above the folder, and a rooted result means audio is on
        ' another drive, where no relative path exists.
        Dim relativeFile = Path.GetRelativePath(folder, audio) : If relativeFile.StartsWith("..") OrElse Path.IsPathRooted(relativeFile) Then Return Nothing
        Dim trackID As Integer
        Using c = GetConnection() : EnsureTimingTable(c)
            ' The inner join on TrackTimingMarkers limits the result to locations that already
            ' have saved markers.
            Using cmd = c.CreateCommand() : cmd.CommandText = "SELECT l.TrackLocationID FROM TrackLocations l JOIN LibraryFolders f ON f.LibraryFolderID=l.LibraryFolderID JOIN Libraries b ON b.LibraryID=f.LibraryID JOIN TrackTimingMarkers t ON t.TrackLocationID=l.TrackLocationID WHERE l.RelativeMp3Path=$path AND b.LibraryKey=$key AND f.RelativeFolderPath=$folder LIMIT 1;"
                ' The pair condition is inserted before LIMIT 1 and is rebuilt in the stored
                ' "mp3|cdg" form, so an archive must also match on its entries.
                If audioEntry IsNot Nothing Then cmd.CommandText = cmd.CommandText.Replace(" LIMIT 1", " AND l.RelativeCdgPath=$pair COLLATE NOCASE LIMIT 1") : cmd.Parameters.AddWithValue("$pair", audioEntry & "|" & graphicsEntry)
                ' The folder is taken relative to the active folder's drive root, the same way
                ' TimingJobs does it, so both reach the same LibraryFolders row. ExecuteScalar
                ' gives Nothing when no row matches, and Convert.ToInt32 turns that into 0.
                cmd.Parameters.AddWithValue("$path", relativeFile.Replace("/"c, "\"c)) : cmd.Parameters.AddWithValue("$key", GetSettingValue("ActiveLibraryKey")) : Dim activeRoot = LibraryMarkerHelper.GetDriveRoot(folder) : cmd.Parameters.AddWithValue("$folder", LibraryMarkerHelper.NormaliseRelativeFolder(Path.GetRelativePath(activeRoot, folder))) : trackID = Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
        If trackID <= 0 Then Return Nothing
        ' trackID holds the TrackLocationID selected above, which is the key ReadTiming expects.
        Dim markers = ReadTiming(trackID)
        ' Loose files are checked against audio and the .cdg of the same name beside it, archives
        ' against the entry pair; markers that fail the check are dropped rather than returned.
        Return If(markers IsNot Nothing AndAlso If(audioEntry IsNot Nothing, markers.MatchesArchive(audio, audioEntry, graphicsEntry), markers.Matches(audio, Path.ChangeExtension(audio, ".cdg"))), markers, Nothing)
    End Function

    ''' <summary>
    ''' Intensive-scan estimation data per library and mode, keyed "libraryKey|reanalyseAll":
    ''' element 0 counts the supported MP3+G locations and element 1 those still to analyse.
    ''' Filled by PrepareOfflineTimingEstimationData and cleared whenever a scan result is saved.
    ''' </summary>
    Private Shared ReadOnly OfflineTimingEstimates As New Dictionary(Of String, Integer())(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Highest timing version saved with a scan result. Data prepared under an older version
    ''' describes the catalogue before that result and is not kept.
    ''' </summary>
    Private Shared OfflineTimingLatestVersion As Integer

    Private Shared Sub EnsureTimingScanTable(c As SqliteConnection)
        ' One row per location: the outcome and duration of its latest intensive-scan analysis.
        Using m = c.CreateCommand() : m.CommandText = "CREATE TABLE IF NOT EXISTS TrackTimingScanResults (TrackLocationID INTEGER PRIMARY KEY, Succeeded INTEGER NOT NULL, ElapsedSeconds REAL NOT NULL, AnalysedUtc TEXT NOT NULL);" : m.ExecuteNonQuery() : End Using
    End Sub

    ''' <summary>
    ''' The supported locations of the library whose saved markers do not match their files, or
    ''' every supported location when reanalyseAll is set. The order is shuffled by LocationID, so
    ''' it is the same on every call and the first tracks analysed are a fair sample.
    ''' </summary>
    Friend Shared Function OfflineTimingJobs(folder As String, libraryKey As String, reanalyseAll As Boolean, ByRef supportedCount As Integer, token As System.Threading.CancellationToken) As List(Of TrackTimingJob)
        Dim pending As New List(Of TrackTimingJob)
        supportedCount = 0
        ' Loads every available job of the library with no track or file filter, and checks for
        ' cancellation once per job.
        For Each job In TimingJobs(folder, libraryKey)
            token.ThrowIfCancellationRequested()
            ' MP4 and incomplete locations are excluded from the scan and from the counts.
            If Not job.Supported Then Continue For
            supportedCount += 1
            Dim saved As TrackTimingMarkers = Nothing
            If Not reanalyseAll Then
                ' Markers that cannot be read count as missing, so the track is analysed again.
                Try
                    saved = ReadTiming(job.LocationID)
                Catch
                End Try
            End If
            ' With reanalyseAll the saved markers are never read; otherwise saved stays Nothing
            ' for a missing or unreadable row and is passed to job.Matches as it is.
            If reanalyseAll OrElse Not job.Matches(saved) Then pending.Add(job)
        Next
        ' Each sort key comes from a fresh Random seeded with the job's LocationID, so it depends
        ' only on that ID and not on query order or on the other jobs.
        Return pending.OrderBy(Function(j) New Random(j.LocationID).Next()).ToList()
    End Function

    ''' <summary>
    ''' Counts the work left in the active library folder, which may take a while on a large
    ''' catalogue. movable receives the number of locations still to analyse.
    ''' </summary>
    Friend Shared Sub PrepareOfflineTimingEstimationData(libraryKey As String, reanalyseAll As Boolean, ByRef movable As Integer, timingVersion As Integer)
        ' movable is reset first, so it reads 0 when the folder setting is blank or the folder is
        ' gone; nothing is cached then, and TryGetOfflineTimingEstimationData keeps returning
        ' False.
        movable = 0
        Dim folder = GetSettingValue("ActiveLibraryFolderPath")
        If String.IsNullOrWhiteSpace(folder) OrElse Not Directory.Exists(folder) Then Return
        Dim supported As Integer
        ' The slow count runs outside the lock, so readers are not blocked while the catalogue is
        ' walked; CancellationToken.None means this count cannot be cancelled.
        movable = OfflineTimingJobs(folder, libraryKey, reanalyseAll, supported, System.Threading.CancellationToken.None).Count
        SyncLock OfflineTimingEstimates
            ' Boolean.ToString gives "True" or "False", so library "Main" counted with
            ' reanalyseAll False is stored under "Main|False".
            If timingVersion >= OfflineTimingLatestVersion Then OfflineTimingEstimates(libraryKey & "|" & reanalyseAll.ToString()) = {supported, movable}
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns False until PrepareOfflineTimingEstimationData has counted the library for this
    ''' mode. analysed, unreadable and elapsedSeconds describe the analyses measured by intensive
    ''' scans, so elapsedSeconds / (analysed + unreadable) is the time per track.
    ''' </summary>
    Friend Shared Function TryGetOfflineTimingEstimationData(libraryKey As String, reanalyseAll As Boolean, ByRef analysed As Integer, ByRef unreadable As Integer, ByRef totalMovable As Integer, ByRef elapsedSeconds As Double, ByRef total As Integer) As Boolean
        Dim prepared As Integer() = Nothing
        SyncLock OfflineTimingEstimates
            ' The lock guards only the lookup, and the Return inside SyncLock releases it.
            If Not OfflineTimingEstimates.TryGetValue(libraryKey & "|" & reanalyseAll.ToString(), prepared) Then Return False
        End SyncLock
        total = prepared(0)
        totalMovable = prepared(1)
        Using c = GetConnection() : EnsureTimingScanTable(c)
            Using cmd = c.CreateCommand()
                ' Scan results are summed over every available location of the library whatever
                ' the mode, so both modes share one measurement; COALESCE gives 0 instead of NULL
                ' when there are no results.
                cmd.CommandText = "SELECT COALESCE(SUM(s.Succeeded),0), COUNT(s.TrackLocationID), COALESCE(SUM(s.ElapsedSeconds),0) FROM TrackTimingScanResults s JOIN TrackLocations l ON l.TrackLocationID=s.TrackLocationID JOIN LibraryFolders f ON f.LibraryFolderID=l.LibraryFolderID JOIN Libraries b ON b.LibraryID=f.LibraryID WHERE l.IsAvailable=1 AND b.LibraryKey=$key;"
                cmd.Parameters.AddWithValue("$key", libraryKey)
                Using r = cmd.ExecuteReader()
                    r.Read()
                    analysed = Convert.ToInt32(r.GetValue(0))
                    ' Succeeded is stored as 1 or 0, so its sum counts successes and the remaining
                    ' rows are failures. Example: 40 rows with 35 successes give analysed 35 and
                    ' unreadable 5.
                    unreadable = Convert.ToInt32(r.GetValue(1)) - analysed
                    elapsedSeconds = Convert.ToDouble(r.GetValue(2))
                End Using
            End Using
        End Using
        ' Results for locations that have since left the supported set are not counted past the
        ' total, so analysed + unreadable never exceeds it.
        analysed = Math.Min(analysed, total)
        ' Example: total 100 with analysed 90 and unreadable 15 gives unreadable Min(15, 10) = 10;
        ' analysed 120 is capped at 100 and leaves unreadable 0.
        unreadable = Math.Max(0, Math.Min(unreadable, total - analysed))
        Return True
    End Function

    ''' <summary>
    ''' Records one intensive-scan analysis. Prepared estimation data no longer describes the
    ''' catalogue afterwards, so it is dropped.
    ''' </summary>
    Friend Shared Sub SaveOfflineTimingResult(locationID As Integer, succeeded As Boolean, elapsedSeconds As Double, timingVersion As Integer)
        EnterDatabaseWriteGate("")
        Try
            Using c = GetConnection() : EnsureTimingScanTable(c)
                Using cmd = c.CreateCommand()
                    ' One row per location, so a later scan of the same location replaces its
                    ' outcome and time and each location counts once in the sums.
                    cmd.CommandText = "INSERT INTO TrackTimingScanResults VALUES($id,$ok,$seconds,$utc) ON CONFLICT(TrackLocationID) DO UPDATE SET Succeeded=$ok,ElapsedSeconds=$seconds,AnalysedUtc=$utc;"
                    cmd.Parameters.AddWithValue("$id", locationID)
                    cmd.Parameters.AddWithValue("$ok", If(succeeded, 1, 0))
                    cmd.Parameters.AddWithValue("$seconds", elapsedSeconds)
                    cmd.Parameters.AddWithValue("$utc", DateTime.UtcNow.ToString("O"))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
        ' Reached only after the write succeeded, since an exception skips past it, and after the
        ' gate is released; Math.Max keeps the version from ever going down.
        SyncLock OfflineTimingEstimates
            OfflineTimingLatestVersion = Math.Max(OfflineTimingLatestVersion, timingVersion)
            OfflineTimingEstimates.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' For example, 5,000 tracks with 300 left and 600 s measured over 100 of them give "Estimated
    ''' remaining: 30 minutes". Hours and minutes are shown from one hour up.
    ''' </summary>
    Friend Shared Function FormatOfflineTimingEstimate(analysed As Integer, unreadable As Integer, totalMovable As Integer, elapsedSeconds As Double, total As Integer) As String
        ' measured includes failed analyses because their ElapsedSeconds are part of the summed
        ' time.
        Dim measured As Integer = analysed + unreadable
        Dim summary As String = $"MP3+G tracks in the catalogue: {total:N0}; still to analyse: {totalMovable:N0}." & vbCrLf &
            $"Measured by intensive scans: {analysed:N0} analysed, {unreadable:N0} unreadable."
        ' Checked first, so a finished library reports no work even when nothing has been
        ' measured.
        If totalMovable = 0 Then Return summary & vbCrLf & "No analysis required."
        ' Guards the division below against a zero divisor and against an estimate built from no
        ' time at all.
        If measured = 0 OrElse elapsedSeconds <= 0 Then Return summary & vbCrLf & "Start the scan to measure a sample; the estimate is available after the first tracks."
        ' The average seconds per measured track times the tracks still to analyse.
        Dim remaining = TimeSpan.FromSeconds(elapsedSeconds / measured * totalMovable)
        ' Example: 600 s over 100 tracks with 1,000 left gives 6,000 s, TotalHours 1.67 and "1h
        ' 40m"; 61 s gives 1.02 minutes, rounded up to "2 minutes". N0 and N1 use the current
        ' culture's separators.
        Return summary & vbCrLf & "Estimated remaining: " &
            If(remaining.TotalHours >= 1, $"{Math.Floor(remaining.TotalHours):N0}h {remaining.Minutes}m", $"{Math.Ceiling(remaining.TotalMinutes):N0} minutes") &
            $" (about {elapsedSeconds / measured:N1} s per track). Drive speed and track lengths vary."
    End Function
End Class
