' Defines the SQLite schema that the rest of DatabaseHelper stores its data in, and checks that a
' database file has it. The table builders, column upgrades and index builders all run on a
' connection and transaction that the caller supplies, so one caller can apply the whole schema in
' a single transaction and commit or roll it back as a unit. Each table and index statement uses
' IF NOT EXISTS, and each backfill UPDATE only touches rows that match its WHERE clause, so the
' steps can be run again on every start. Indexes must come after the tables they name.
' GetDatabaseTestReport opens its own connection, lists the tables, tries a write that it rolls
' back, and returns a text report instead of throwing.
Imports System.IO
Imports Microsoft.Data.Sqlite

Partial Public Class DatabaseHelper

    '----------------------------------------------------------------------
    ' DATABASE UPGRADE HELPERS
    '----------------------------------------------------------------------

    ' Saves a setting inside an existing transaction.
    Private Shared Sub SaveSetting(Connection As SqliteConnection, Transaction As SqliteTransaction, SettingName As String, SettingValue As String)
        ' Upserts one row in the Settings table. ON CONFLICT(SettingName) works because
        ' SettingName is the primary key of Settings, and excluded.SettingValue refers to the
        ' value from the row being inserted. Saving "Theme"="Dark" and then "Theme"="Light" leaves
        ' one row holding "Light". The values are bound as parameters rather than concatenated
        ' into the SQL, so quotes inside them need no escaping.
        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.Transaction = Transaction
            ' Nothing is written until the caller commits Transaction, and a rollback discards the
            ' setting along with the other schema work.
            Command.CommandText = "INSERT INTO Settings (SettingName, SettingValue) VALUES ($SettingName, $SettingValue) ON CONFLICT(SettingName) DO UPDATE SET SettingValue = excluded.SettingValue;"
            Command.Parameters.AddWithValue("$SettingName", SettingName)
            Command.Parameters.AddWithValue("$SettingValue", SettingValue)
            Command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Each library folder belongs to one library, and the unique index
    ''' UX_LibraryFolders_LibraryFolder allows each RelativeFolderPath only once per LibraryID. The
    ''' empty-string default therefore counts as a path, so a library can have only one row with an
    ''' empty path.
    ''' </summary>
    Private Shared Sub CreateLibraryFoldersTable(Connection As SqliteConnection, Transaction As SqliteTransaction)
        Dim SQL As String

        ' SQLite does not check foreign keys declared in CREATE TABLE against tables that exist at
        ' that moment, so this table can be created before or after Libraries. The references are
        ' only enforced on writes, and only if foreign keys are switched on for the connection.
        ' LastScanned stays NULL until something writes a value to it.
        SQL = "CREATE TABLE IF NOT EXISTS LibraryFolders (" &
              "LibraryFolderID INTEGER PRIMARY KEY AUTOINCREMENT, " &
              "LibraryID INTEGER NOT NULL, " &
              "RelativeFolderPath TEXT NOT NULL DEFAULT '', " &
              "IsActive INTEGER NOT NULL DEFAULT 1, " &
              "LastScanned TEXT NULL, " &
              "FOREIGN KEY (LibraryID) REFERENCES Libraries(LibraryID)" &
              ");"
        ExecuteNonQuery(Connection, Transaction, SQL)
    End Sub

    ''' <summary>
    ''' Holds one row per track. The Normalised* columns sit beside the display values and are what
    ''' the IX_Tracks_NormalisedSearch indexes cover. AUTOINCREMENT means a TrackID is never reused,
    ''' even after the row with the highest ID is deleted, so other tables' old references cannot
    ''' end up pointing at a new track.
    ''' </summary>
    Private Shared Sub CreateTracksTable(Connection As SqliteConnection, Transaction As SqliteTransaction)
        Dim SQL As String

        ' CURRENT_TIMESTAMP defaults are stored as UTC text in the form YYYY-MM-DD HH:MM:SS. Only
        ' DateAdded and LastUpdated get a value automatically, and only when the insert leaves
        ' them out.
        SQL = "CREATE TABLE IF NOT EXISTS Tracks (" &
              "TrackID INTEGER PRIMARY KEY AUTOINCREMENT, " &
              "DiscCode TEXT NOT NULL DEFAULT '', " &
              "Artist TEXT NOT NULL DEFAULT '', " &
              "Title TEXT NOT NULL DEFAULT '', " &
              "MediaType TEXT NOT NULL DEFAULT 'MP3G', " &
              "OriginalFilename TEXT NOT NULL DEFAULT '', " &
              "NormalisedDiscCode TEXT NOT NULL DEFAULT '', " &
              "NormalisedArtist TEXT NOT NULL DEFAULT '', " &
              "NormalisedTitle TEXT NOT NULL DEFAULT '', " &
              "IsActive INTEGER NOT NULL DEFAULT 1, " &
              "DateAdded TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
              "LastUpdated TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP" &
              ");"
        ExecuteNonQuery(Connection, Transaction, SQL)
    End Sub

    ''' <summary>
    ''' Upgrade step for databases whose Tracks table was created without MediaType. It passes
    ''' EnsureColumnExists the same definition that CreateTracksTable uses, so old and new databases
    ''' end up with the same column.
    ''' </summary>
    Private Shared Sub EnsureTracksColumns(Connection As SqliteConnection, Transaction As SqliteTransaction)
        EnsureColumnExists(Connection, Transaction, "Tracks", "MediaType", "TEXT NOT NULL DEFAULT 'MP3G'")
    End Sub

    ''' <summary>
    ''' Brings an older TrackLocations table up to the current column set, using the same
    ''' definitions as CreateTrackLocationsTable. Rows that already exist get the stated defaults:
    ''' 'MP3G', a duration of 0 and 0 ticks.
    ''' </summary>
    Private Shared Sub EnsureTrackLocationsColumns(Connection As SqliteConnection, Transaction As SqliteTransaction)
        EnsureColumnExists(Connection, Transaction, "TrackLocations", "MediaType", "TEXT NOT NULL DEFAULT 'MP3G'")
        EnsureColumnExists(Connection, Transaction, "TrackLocations", "DurationSeconds", "INTEGER NOT NULL DEFAULT 0")
        EnsureColumnExists(Connection, Transaction, "TrackLocations", "MediaLastWriteUtcTicks", "INTEGER NOT NULL DEFAULT 0")
    End Sub

    ''' <summary>
    ''' Each row links a Tracks row to a file pair inside one library folder.
    ''' UX_TrackLocations_FolderPath keeps RelativeMp3Path unique within a LibraryFolderID, so the
    ''' same track can be recorded in several folders but a path appears only once in each folder.
    ''' </summary>
    Private Shared Sub CreateTrackLocationsTable(Connection As SqliteConnection, Transaction As SqliteTransaction)
        Dim SQL As String

        ' RelativeMp3Path and RelativeCdgPath have no default, so every insert has to supply both.
        ' The size, duration and tick columns default to 0, and IsAvailable defaults to 1.
        SQL = "CREATE TABLE IF NOT EXISTS TrackLocations (" &
              "TrackLocationID INTEGER PRIMARY KEY AUTOINCREMENT, " &
              "TrackID INTEGER NOT NULL, " &
              "LibraryFolderID INTEGER NOT NULL, " &
              "MediaType TEXT NOT NULL DEFAULT 'MP3G', " &
              "RelativeMp3Path TEXT NOT NULL, " &
              "RelativeCdgPath TEXT NOT NULL, " &
              "Mp3FileSize INTEGER NOT NULL DEFAULT 0, " &
              "CdgFileSize INTEGER NOT NULL DEFAULT 0, " &
              "DurationSeconds INTEGER NOT NULL DEFAULT 0, " &
              "MediaLastWriteUtcTicks INTEGER NOT NULL DEFAULT 0, " &
              "IsAvailable INTEGER NOT NULL DEFAULT 1, " &
              "LastSeen TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
              "FOREIGN KEY (TrackID) REFERENCES Tracks(TrackID), " &
              "FOREIGN KEY (LibraryFolderID) REFERENCES LibraryFolders(LibraryFolderID)" &
              ");"
        ExecuteNonQuery(Connection, Transaction, SQL)
    End Sub

    '----------------------------------------------------------------------
    ' VENUES AND SINGER PREFERENCES TABLES
    '----------------------------------------------------------------------

    Private Shared Sub CreateVenuesTable(Connection As SqliteConnection, Transaction As SqliteTransaction)
        ' Venues are identified by NormalisedVenueName. The unique index
        ' UX_Venues_NormalisedVenueName makes an insert fail with a constraint error when another
        ' venue already has the same normalised name, even if the VenueName spelling differs.
        Dim SQL As String

        ' LastUsed is nullable, so a venue that has never been used keeps NULL there rather than a
        ' timestamp.
        SQL = "CREATE TABLE IF NOT EXISTS Venues (" &
              "VenueID INTEGER PRIMARY KEY AUTOINCREMENT, " &
              "VenueName TEXT NOT NULL, " &
              "NormalisedVenueName TEXT NOT NULL, " &
              "Notes TEXT NOT NULL DEFAULT '', " &
              "IsActive INTEGER NOT NULL DEFAULT 1, " &
              "DateCreated TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
              "LastUsed TEXT NULL" &
              ");"
        ExecuteNonQuery(Connection, Transaction, SQL)
    End Sub

    ''' <summary>
    ''' Link table between singers and venues. UX_SingerVenues_SingerVenue allows only one row per
    ''' (SingerID, VenueID) pair, so repeat visits have to update TimesUsed and LastUsed on the
    ''' existing row instead of inserting a new one.
    ''' </summary>
    Private Shared Sub CreateSingerVenuesTable(Connection As SqliteConnection, Transaction As SqliteTransaction)
        Dim SQL As String

        ' TimesUsed starts at 0 and LastUsed starts as NULL, and nothing in these statements
        ' changes either of them.
        SQL = "CREATE TABLE IF NOT EXISTS SingerVenues (" &
              "SingerVenueID INTEGER PRIMARY KEY AUTOINCREMENT, " &
              "SingerID INTEGER NOT NULL, " &
              "VenueID INTEGER NOT NULL, " &
              "TimesUsed INTEGER NOT NULL DEFAULT 0, " &
              "LastUsed TEXT NULL, " &
              "Notes TEXT NOT NULL DEFAULT '', " &
              "FOREIGN KEY (SingerID) REFERENCES Singers(SingerID), " &
              "FOREIGN KEY (VenueID) REFERENCES Venues(VenueID)" &
              ");"
        ExecuteNonQuery(Connection, Transaction, SQL)
    End Sub

    ''' <summary>
    ''' Column layout for new databases. Databases created before NormalisedDisplayName and the
    ''' manufacturer columns existed are brought level by EnsureSingersColumns.
    ''' </summary>
    Private Shared Sub CreateSingersTable(Connection As SqliteConnection, Transaction As SqliteTransaction)
        Dim SQL As String

        ' DisplayName is NOT NULL with no default, so every insert must supply it. The other
        ' columns fall back to empty text, 0 or CURRENT_TIMESTAMP.
        SQL = "CREATE TABLE IF NOT EXISTS Singers (" &
              "SingerID INTEGER PRIMARY KEY AUTOINCREMENT, " &
              "DisplayName TEXT NOT NULL, " &
              "NormalisedDisplayName TEXT NOT NULL DEFAULT '', " &
              "PreferredManufacturer TEXT NOT NULL DEFAULT '', " &
              "ManufacturerPreferenceMode INTEGER NOT NULL DEFAULT 0, " &
              "Notes TEXT NOT NULL DEFAULT '', " &
              "DateCreated TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
              "LastUsed TEXT NULL" &
              ");"
        ExecuteNonQuery(Connection, Transaction, SQL)
    End Sub

    ''' <summary>
    ''' Adds any of the three newer Singers columns that are missing, then runs two UPDATE
    ''' statements over the existing rows. The columns have to exist before the UPDATEs run, because
    ''' SQLite rejects an UPDATE that names an unknown column.
    ''' </summary>
    Private Shared Sub EnsureSingersColumns(Connection As SqliteConnection, Transaction As SqliteTransaction)
        ' NOT NULL is paired with a default here because existing rows need a value for the new
        ' column. SQLite's ALTER TABLE ADD COLUMN refuses a NOT NULL column that has no non-null
        ' default.
        EnsureColumnExists(Connection, Transaction, "Singers", "NormalisedDisplayName", "TEXT NOT NULL DEFAULT ''")
        EnsureColumnExists(Connection, Transaction, "Singers", "PreferredManufacturer", "TEXT NOT NULL DEFAULT ''")
        EnsureColumnExists(Connection, Transaction, "Singers", "ManufacturerPreferenceMode", "INTEGER NOT NULL DEFAULT 0")

        ' Backfills only rows whose normalised name is empty or NULL, so values already stored are
        ' left alone. For example, DisplayName '  Amy Lee ' becomes 'AMY LEE'. SQLite's built-in
        ' UPPER only changes ASCII letters, so accented characters keep their case.
        ExecuteNonQuery(Connection, Transaction, "UPDATE Singers SET NormalisedDisplayName = UPPER(TRIM(DisplayName)) WHERE NormalisedDisplayName IS NULL OR NormalisedDisplayName = '';")
        ' Runs on every pass and returns PreferredManufacturer to '' and
        ' ManufacturerPreferenceMode to 0 on any row where either one differs from its default.
        ' Any value written to these two columns is therefore cleared the next time this method
        ' runs.
        ExecuteNonQuery(Connection, Transaction, "UPDATE Singers SET PreferredManufacturer = '', ManufacturerPreferenceMode = 0 WHERE PreferredManufacturer <> '' OR ManufacturerPreferenceMode <> 0;")
    End Sub

    ''' <summary>
    ''' Extra names a singer can be found under. The ON DELETE CASCADE removes a singer's aliases
    ''' when the singer is deleted, but only if foreign keys are enabled for the connection.
    ''' </summary>
    Private Shared Sub CreateSingerAliasesTable(Connection As SqliteConnection, Transaction As SqliteTransaction)
        Dim SQL As String

        ' UX_SingerAliases_SingerAlias makes NormalisedAliasText unique per singer only. Two
        ' different singers can share an alias, and IX_SingerAliases_NormalisedAliasText supports
        ' looking up all owners of one alias.
        SQL = "CREATE TABLE IF NOT EXISTS SingerAliases (" &
              "SingerAliasID INTEGER PRIMARY KEY AUTOINCREMENT, " &
              "SingerID INTEGER NOT NULL, " &
              "AliasText TEXT NOT NULL, " &
              "NormalisedAliasText TEXT NOT NULL, " &
              "DateCreated TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
              "FOREIGN KEY (SingerID) REFERENCES Singers(SingerID) ON DELETE CASCADE" &
              ");"
        ExecuteNonQuery(Connection, Transaction, SQL)
    End Sub

    ''' <summary>
    ''' Stores per-singer settings for a song, keyed by normalised artist and title instead of by
    ''' track. The unique index UX_SingerSongPreferences_SingerSong allows one row per (SingerID,
    ''' NormalisedArtist, NormalisedTitle).
    ''' </summary>
    Private Shared Sub CreateSingerSongPreferencesTable(Connection As SqliteConnection, Transaction As SqliteTransaction)
        Dim SQL As String

        ' PreferredTrackID is the only nullable reference in this table. The key and tempo columns
        ' default to 0.
        SQL = "CREATE TABLE IF NOT EXISTS SingerSongPreferences (" &
              "SingerSongPreferenceID INTEGER PRIMARY KEY AUTOINCREMENT, " &
              "SingerID INTEGER NOT NULL, " &
              "NormalisedArtist TEXT NOT NULL, " &
              "NormalisedTitle TEXT NOT NULL, " &
              "PreferredTrackID INTEGER NULL, " &
              "PreferredKeyChange INTEGER NOT NULL DEFAULT 0, " &
              "PreferredTempoChange INTEGER NOT NULL DEFAULT 0, " &
              "Notes TEXT NOT NULL DEFAULT '', " &
              "DateCreated TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
              "LastUpdated TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
              "FOREIGN KEY (SingerID) REFERENCES Singers(SingerID) ON DELETE CASCADE, " &
              "FOREIGN KEY (PreferredTrackID) REFERENCES Tracks(TrackID)" &
              ");"
        ExecuteNonQuery(Connection, Transaction, SQL)

        ' Runs each time this method runs, whether or not the table was just created, and sets
        ' every non-NULL PreferredTrackID back to NULL. A preferred track stored in one session is
        ' therefore gone after the next schema pass, while the key, tempo and notes columns are
        ' kept.
        ExecuteNonQuery(Connection, Transaction, "UPDATE SingerSongPreferences SET PreferredTrackID = NULL WHERE PreferredTrackID IS NOT NULL;")
    End Sub

    '----------------------------------------------------------------------
    ' SHOW QUEUE TABLES
    '----------------------------------------------------------------------

    Private Shared Sub CreateShowsTable(Connection As SqliteConnection, Transaction As SqliteTransaction)
        ' A show can point to a Venues row through VenueID and also carries its own Venue text.
        ' VenueID is nullable, so a show can exist without a Venues row.
        Dim SQL As String

        ' Status starts as 'Active' and DateEnded starts as NULL. Apart from the column defaults,
        ' nothing here sets either of them.
        SQL = "CREATE TABLE IF NOT EXISTS Shows (" &
              "ShowID INTEGER PRIMARY KEY AUTOINCREMENT, " &
              "VenueID INTEGER NULL, " &
              "ShowDate TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
              "Venue TEXT NOT NULL DEFAULT '', " &
              "Notes TEXT NOT NULL DEFAULT '', " &
              "Status TEXT NOT NULL DEFAULT 'Active', " &
              "DateEnded TEXT NULL, " &
              "LastUpdated TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
              "FOREIGN KEY (VenueID) REFERENCES Venues(VenueID)" &
              ");"
        ExecuteNonQuery(Connection, Transaction, SQL)
    End Sub

    ''' <summary>
    ''' Upgrades older Shows tables. It must run after CreateShowsTable and before the
    ''' IX_Shows_VenueID index is built, because that index needs the VenueID column.
    ''' </summary>
    Private Shared Sub EnsureShowsColumns(Connection As SqliteConnection, Transaction As SqliteTransaction)
        EnsureColumnExists(Connection, Transaction, "Shows", "VenueID", "INTEGER NULL")
        EnsureColumnExists(Connection, Transaction, "Shows", "Status", "TEXT NOT NULL DEFAULT 'Active'")
        EnsureColumnExists(Connection, Transaction, "Shows", "DateEnded", "TEXT NULL")
        ' The column is added with a constant '' default instead of CURRENT_TIMESTAMP, because
        ' SQLite's ALTER TABLE ADD COLUMN does not accept a default that is not constant. The next
        ' UPDATE then fills in a real timestamp.
        EnsureColumnExists(Connection, Transaction, "Shows", "LastUpdated", "TEXT NOT NULL DEFAULT ''")
        ' Sets a timestamp on rows whose LastUpdated is blank. Older rows all get the time this
        ' runs rather than their real edit time, and rows that already hold a value are left as
        ' they are.
        ExecuteNonQuery(Connection, Transaction, "UPDATE Shows SET LastUpdated = CURRENT_TIMESTAMP WHERE LastUpdated IS NULL OR LastUpdated = '';")
    End Sub

    ''' <summary>
    ''' Each row is a singer and track waiting in a show. SingerID and ShowID are nullable, but
    ''' SingerName and QueuePosition must always be supplied.
    ''' </summary>
    Private Shared Sub CreateQueueEntriesTable(Connection As SqliteConnection, Transaction As SqliteTransaction)
        Dim SQL As String

        ' Status and CallStatus both start as 'Waiting'. The two flag columns are 0/1 integers,
        ' because SQLite has no boolean type.
        SQL = "CREATE TABLE IF NOT EXISTS QueueEntries (" &
              "QueueEntryID INTEGER PRIMARY KEY AUTOINCREMENT, " &
              "ShowID INTEGER NULL, " &
              "TrackID INTEGER NOT NULL, " &
              "SingerID INTEGER NULL, " &
              "SingerName TEXT NOT NULL, " &
              "QueuePosition INTEGER NOT NULL, " &
              "KeyChange INTEGER NOT NULL DEFAULT 0, " &
              "TempoChange INTEGER NOT NULL DEFAULT 0, " &
              "Status TEXT NOT NULL DEFAULT 'Waiting', " &
              "CallStatus TEXT NOT NULL DEFAULT 'Waiting', " &
              "IsSingerPlaceholder INTEGER NOT NULL DEFAULT 0, " &
              "KeepSingerInQueue INTEGER NOT NULL DEFAULT 0, " &
              "DateAdded TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
              "DateStarted TEXT NULL, " &
              "FOREIGN KEY (ShowID) REFERENCES Shows(ShowID), " &
              "FOREIGN KEY (TrackID) REFERENCES Tracks(TrackID), " &
              "FOREIGN KEY (SingerID) REFERENCES Singers(SingerID)" &
              ");"
        ExecuteNonQuery(Connection, Transaction, SQL)
    End Sub

    ''' <summary>
    ''' Brings an older QueueEntries table up to the current column set, using the same definitions
    ''' as CreateQueueEntriesTable. Existing rows get default 0 values and 'Waiting' statuses.
    ''' </summary>
    Private Shared Sub EnsureQueueEntriesColumns(Connection As SqliteConnection, Transaction As SqliteTransaction)
        EnsureColumnExists(Connection, Transaction, "QueueEntries", "ShowID", "INTEGER NULL")
        EnsureColumnExists(Connection, Transaction, "QueueEntries", "KeyChange", "INTEGER NOT NULL DEFAULT 0")
        EnsureColumnExists(Connection, Transaction, "QueueEntries", "TempoChange", "INTEGER NOT NULL DEFAULT 0")
        EnsureColumnExists(Connection, Transaction, "QueueEntries", "Status", "TEXT NOT NULL DEFAULT 'Waiting'")
        EnsureColumnExists(Connection, Transaction, "QueueEntries", "CallStatus", "TEXT NOT NULL DEFAULT 'Waiting'")
        EnsureColumnExists(Connection, Transaction, "QueueEntries", "IsSingerPlaceholder", "INTEGER NOT NULL DEFAULT 0")
        EnsureColumnExists(Connection, Transaction, "QueueEntries", "KeepSingerInQueue", "INTEGER NOT NULL DEFAULT 0")
    End Sub

    ''' <summary>
    ''' Songs held under one queue entry, ordered by QueuePosition.
    ''' IX_SingerQueueSongs_QueueEntryPosition matches reading one entry's songs in order.
    ''' </summary>
    Private Shared Sub CreateSingerQueueSongsTable(Connection As SqliteConnection, Transaction As SqliteTransaction)
        Dim SQL As String

        ' QueuePosition has no default, so callers must assign it. Nothing in the schema stops two
        ' songs under the same entry from sharing a position.
        SQL = "CREATE TABLE IF NOT EXISTS SingerQueueSongs (" &
              "SingerQueueSongID INTEGER PRIMARY KEY AUTOINCREMENT, " &
              "QueueEntryID INTEGER NOT NULL, " &
              "TrackID INTEGER NOT NULL, " &
              "QueuePosition INTEGER NOT NULL, " &
              "KeyChange INTEGER NOT NULL DEFAULT 0, " &
              "TempoChange INTEGER NOT NULL DEFAULT 0, " &
              "DateAdded TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
              "FOREIGN KEY (QueueEntryID) REFERENCES QueueEntries(QueueEntryID), " &
              "FOREIGN KEY (TrackID) REFERENCES Tracks(TrackID)" &
              ");"
        ExecuteNonQuery(Connection, Transaction, SQL)
    End Sub

    ''' <summary>
    ''' A show can have several queues, told apart by QueueType. The partial unique indexes allow
    ''' one 'Main' queue per show and one 'Singer' queue per owning queue entry. Other QueueType
    ''' values have no uniqueness rule.
    ''' </summary>
    Private Shared Sub CreateQueuesTable(Connection As SqliteConnection, Transaction As SqliteTransaction)
        Dim SQL As String

        ' Only ShowID and QueueType are required. The two owner columns are nullable, and in a
        ' unique index SQLite treats NULLs as distinct, so several 'Singer' queues with a NULL
        ' OwnerQueueEntryID can exist side by side.
        SQL = "CREATE TABLE IF NOT EXISTS Queues (" &
              "QueueID INTEGER PRIMARY KEY AUTOINCREMENT, " &
              "ShowID INTEGER NOT NULL, " &
              "QueueType TEXT NOT NULL, " &
              "OwnerSingerID INTEGER NULL, " &
              "OwnerQueueEntryID INTEGER NULL, " &
              "IsActive INTEGER NOT NULL DEFAULT 1, " &
              "DateCreated TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
              "LastUpdated TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
              "FOREIGN KEY (ShowID) REFERENCES Shows(ShowID), " &
              "FOREIGN KEY (OwnerSingerID) REFERENCES Singers(SingerID), " &
              "FOREIGN KEY (OwnerQueueEntryID) REFERENCES QueueEntries(QueueEntryID)" &
              ");"
        ExecuteNonQuery(Connection, Transaction, SQL)
    End Sub

    ''' <summary>
    ''' Items inside a Queues row. ParentQueueItemID points back into this same table, so items can
    ''' nest. The Source* columns record the QueueEntries or SingerQueueSongs row an item came from.
    ''' </summary>
    Private Shared Sub CreateQueueItemsTable(Connection As SqliteConnection, Transaction As SqliteTransaction)
        Dim SQL As String

        ' TrackID and SingerID are nullable here, unlike in QueueEntries, so an item can exist
        ' without a track. SourceType defaults to '' and SourceID has no foreign key.
        SQL = "CREATE TABLE IF NOT EXISTS QueueItems (" &
              "QueueItemID INTEGER PRIMARY KEY AUTOINCREMENT, " &
              "QueueID INTEGER NOT NULL, " &
              "ParentQueueItemID INTEGER NULL, " &
              "SourceQueueEntryID INTEGER NULL, " &
              "SourceSingerQueueSongID INTEGER NULL, " &
              "SingerID INTEGER NULL, " &
              "SingerName TEXT NOT NULL DEFAULT '', " &
              "TrackID INTEGER NULL, " &
              "QueuePosition INTEGER NOT NULL, " &
              "KeyChange INTEGER NOT NULL DEFAULT 0, " &
              "TempoChange INTEGER NOT NULL DEFAULT 0, " &
              "Status TEXT NOT NULL DEFAULT 'Waiting', " &
              "CallStatus TEXT NOT NULL DEFAULT 'Waiting', " &
              "SourceType TEXT NOT NULL DEFAULT '', " &
              "SourceID INTEGER NULL, " &
              "DateAdded TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
              "DateStarted TEXT NULL, " &
              "LastUpdated TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
              "FOREIGN KEY (QueueID) REFERENCES Queues(QueueID), " &
              "FOREIGN KEY (ParentQueueItemID) REFERENCES QueueItems(QueueItemID), " &
              "FOREIGN KEY (SourceQueueEntryID) REFERENCES QueueEntries(QueueEntryID), " &
              "FOREIGN KEY (SourceSingerQueueSongID) REFERENCES SingerQueueSongs(SingerQueueSongID), " &
              "FOREIGN KEY (SingerID) REFERENCES Singers(SingerID), " &
              "FOREIGN KEY (TrackID) REFERENCES Tracks(TrackID)" &
              ");"
        ExecuteNonQuery(Connection, Transaction, SQL)
    End Sub

    ''' <summary>
    ''' Records one row per performance. TrackID and SingerName are required, while the links to a
    ''' queue entry, singer and show are optional.
    ''' </summary>
    Private Shared Sub CreatePerformanceHistoryTable(Connection As SqliteConnection, Transaction As SqliteTransaction)
        Dim SQL As String

        ' PerformedDate defaults to the insert time in UTC. IX_PerformanceHistory_PerformedDate
        ' supports date-ordered history reads.
        SQL = "CREATE TABLE IF NOT EXISTS PerformanceHistory (" &
              "HistoryID INTEGER PRIMARY KEY AUTOINCREMENT, " &
              "QueueEntryID INTEGER NULL, " &
              "TrackID INTEGER NOT NULL, " &
              "SingerID INTEGER NULL, " &
              "SingerName TEXT NOT NULL, " &
              "ShowID INTEGER NULL, " &
              "KeyChange INTEGER NOT NULL DEFAULT 0, " &
              "TempoChange INTEGER NOT NULL DEFAULT 0, " &
              "PerformedDate TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
              "Notes TEXT NOT NULL DEFAULT '', " &
              "FOREIGN KEY (QueueEntryID) REFERENCES QueueEntries(QueueEntryID), " &
              "FOREIGN KEY (TrackID) REFERENCES Tracks(TrackID), " &
              "FOREIGN KEY (SingerID) REFERENCES Singers(SingerID), " &
              "FOREIGN KEY (ShowID) REFERENCES Shows(ShowID)" &
              ");"
        ExecuteNonQuery(Connection, Transaction, SQL)
    End Sub

    ''' <summary>
    ''' Adds the three newer PerformanceHistory columns when they are missing. It must run before
    ''' CreateIndexes, because IX_PerformanceHistory_QueueEntryID needs QueueEntryID to exist.
    ''' </summary>
    Private Shared Sub EnsurePerformanceHistoryColumns(Connection As SqliteConnection, Transaction As SqliteTransaction)
        EnsureColumnExists(Connection, Transaction, "PerformanceHistory", "QueueEntryID", "INTEGER NULL")
        EnsureColumnExists(Connection, Transaction, "PerformanceHistory", "KeyChange", "INTEGER NOT NULL DEFAULT 0")
        EnsureColumnExists(Connection, Transaction, "PerformanceHistory", "TempoChange", "INTEGER NOT NULL DEFAULT 0")
    End Sub

    ''' <summary>
    ''' Key/value store used by SaveSetting and TestDatabaseWriteAccess. Making SettingName the
    ''' primary key is what lets their ON CONFLICT(SettingName) upserts work.
    ''' </summary>
    Private Shared Sub CreateSettingsTable(Connection As SqliteConnection, Transaction As SqliteTransaction)
        Dim SQL As String

        SQL = "CREATE TABLE IF NOT EXISTS Settings (" &
              "SettingName TEXT PRIMARY KEY, " &
              "SettingValue TEXT NOT NULL DEFAULT ''" &
              ");"
        ExecuteNonQuery(Connection, Transaction, SQL)
    End Sub

    '----------------------------------------------------------------------
    ' INDEXES
    '----------------------------------------------------------------------

    Private Shared Sub CreateIndexes(Connection As SqliteConnection, Transaction As SqliteTransaction)
        ' In VB the bound 24 is the highest index, so the array holds 25 statements, 0 through 24.
        ' Adding another entry means raising this bound, otherwise the assignment throws
        ' IndexOutOfRangeException.
        Dim SQLList(24) As String
        Dim i As Integer

        ' Every index needs its table, and any columns added by the Ensure steps, to exist
        ' already. SQLite raises an error for an index on a missing table or column. That includes
        ' Libraries, AudienceMessages and the FillMusic tables named further down.
        SQLList(0) = "CREATE UNIQUE INDEX IF NOT EXISTS UX_Libraries_LibraryKey ON Libraries(LibraryKey);"
        SQLList(1) = "CREATE UNIQUE INDEX IF NOT EXISTS UX_LibraryFolders_LibraryFolder ON LibraryFolders(LibraryID, RelativeFolderPath);"
        SQLList(2) = "CREATE UNIQUE INDEX IF NOT EXISTS UX_TrackLocations_FolderPath ON TrackLocations(LibraryFolderID, RelativeMp3Path);"
        SQLList(3) = "CREATE INDEX IF NOT EXISTS IX_TrackLocations_TrackIDAvailable ON TrackLocations(TrackID, IsAvailable);"
        SQLList(4) = "CREATE INDEX IF NOT EXISTS IX_TrackLocations_MediaType ON TrackLocations(MediaType);"
        SQLList(5) = "CREATE UNIQUE INDEX IF NOT EXISTS UX_Venues_NormalisedVenueName ON Venues(NormalisedVenueName);"
        SQLList(6) = "CREATE INDEX IF NOT EXISTS IX_Venues_VenueName ON Venues(VenueName);"
        SQLList(7) = "CREATE INDEX IF NOT EXISTS IX_Singers_DisplayName ON Singers(DisplayName);"
        SQLList(8) = "CREATE INDEX IF NOT EXISTS IX_Singers_NormalisedDisplayName ON Singers(NormalisedDisplayName);"
        SQLList(9) = "CREATE UNIQUE INDEX IF NOT EXISTS UX_SingerAliases_SingerAlias ON SingerAliases(SingerID, NormalisedAliasText);"
        SQLList(10) = "CREATE INDEX IF NOT EXISTS IX_SingerAliases_NormalisedAliasText ON SingerAliases(NormalisedAliasText);"
        SQLList(11) = "CREATE UNIQUE INDEX IF NOT EXISTS UX_SingerSongPreferences_SingerSong ON SingerSongPreferences(SingerID, NormalisedArtist, NormalisedTitle);"
        SQLList(12) = "CREATE INDEX IF NOT EXISTS IX_SingerSongPreferences_PreferredTrackID ON SingerSongPreferences(PreferredTrackID);"
        SQLList(13) = "CREATE UNIQUE INDEX IF NOT EXISTS UX_SingerVenues_SingerVenue ON SingerVenues(SingerID, VenueID);"
        SQLList(14) = "CREATE INDEX IF NOT EXISTS IX_SingerVenues_VenueID ON SingerVenues(VenueID);"
        SQLList(15) = "CREATE INDEX IF NOT EXISTS IX_SingerVenues_SingerID ON SingerVenues(SingerID);"
        SQLList(16) = "CREATE INDEX IF NOT EXISTS IX_Shows_VenueID ON Shows(VenueID);"
        SQLList(17) = "CREATE INDEX IF NOT EXISTS IX_QueueEntries_ShowID ON QueueEntries(ShowID);"
        SQLList(18) = "CREATE INDEX IF NOT EXISTS IX_SingerQueueSongs_QueueEntryPosition ON SingerQueueSongs(QueueEntryID, QueuePosition);"
        SQLList(19) = "CREATE INDEX IF NOT EXISTS IX_SingerQueueSongs_TrackID ON SingerQueueSongs(TrackID);"
        ' Partial unique index: only rows with QueueType 'Main' take part, so each ShowID can have
        ' at most one Main queue. For example, a second insert of (ShowID 5, 'Main') fails, while
        ' (5, 'Singer') is not checked by this index.
        SQLList(20) = "CREATE UNIQUE INDEX IF NOT EXISTS UX_Queues_MainShow ON Queues(ShowID, QueueType) WHERE QueueType = 'Main';"
        ' Allows one 'Singer' queue per OwnerQueueEntryID. Rows where OwnerQueueEntryID is NULL
        ' never clash with each other.
        SQLList(21) = "CREATE UNIQUE INDEX IF NOT EXISTS UX_Queues_SingerOwnerEntry ON Queues(OwnerQueueEntryID, QueueType) WHERE QueueType = 'Singer';"
        SQLList(22) = "CREATE INDEX IF NOT EXISTS IX_Queues_ShowType ON Queues(ShowID, QueueType, IsActive);"
        ' Covers only items that came straight from a queue entry. Items with SourceQueueEntryID 7
        ' and SourceSingerQueueSongID 3 and NULL can coexist, but a second item with 7 and NULL
        ' fails.
        SQLList(23) = "CREATE UNIQUE INDEX IF NOT EXISTS UX_QueueItems_SourceQueueEntry ON QueueItems(SourceQueueEntryID) WHERE SourceQueueEntryID IS NOT NULL AND SourceSingerQueueSongID IS NULL;"
        ' Each SingerQueueSongs row can be the source of at most one QueueItems row.
        SQLList(24) = "CREATE UNIQUE INDEX IF NOT EXISTS UX_QueueItems_SourceSingerQueueSong ON QueueItems(SourceSingerQueueSongID) WHERE SourceSingerQueueSongID IS NOT NULL;"

        ' Runs the 25 statements in array order inside the caller's transaction. The first failure
        ' throws and stops the loop, and the indexes that were already created are only kept if
        ' the caller commits.
        For i = 0 To SQLList.Length - 1
            ExecuteNonQuery(Connection, Transaction, SQLList(i))
        Next

        ' The remaining indexes are run one by one instead of through SQLList. This index matches
        ' reading a queue's items by status in position order, with QueueItemID as a tie-breaker.
        ExecuteNonQuery(Connection, Transaction, "CREATE INDEX IF NOT EXISTS IX_QueueItems_QueuePosition ON QueueItems(QueueID, Status, QueuePosition, QueueItemID);")
        ExecuteNonQuery(Connection, Transaction, "CREATE INDEX IF NOT EXISTS IX_QueueItems_SingerTrack ON QueueItems(SingerID, TrackID);")
        ExecuteNonQuery(Connection, Transaction, "CREATE INDEX IF NOT EXISTS IX_Tracks_Artist ON Tracks(Artist);")
        ExecuteNonQuery(Connection, Transaction, "CREATE INDEX IF NOT EXISTS IX_Tracks_Title ON Tracks(Title);")
        ExecuteNonQuery(Connection, Transaction, "CREATE INDEX IF NOT EXISTS IX_Tracks_DiscCode ON Tracks(DiscCode);")
        ExecuteNonQuery(Connection, Transaction, "CREATE INDEX IF NOT EXISTS IX_Tracks_MediaType ON Tracks(MediaType);")
        ExecuteNonQuery(Connection, Transaction, "CREATE INDEX IF NOT EXISTS IX_Tracks_NormalisedSearch ON Tracks(NormalisedArtist, NormalisedTitle);")
        ExecuteNonQuery(Connection, Transaction, "CREATE INDEX IF NOT EXISTS IX_Tracks_NormalisedSearchMediaType ON Tracks(NormalisedArtist, NormalisedTitle, NormalisedDiscCode, MediaType);")
        ExecuteNonQuery(Connection, Transaction, "CREATE INDEX IF NOT EXISTS IX_QueueEntries_QueuePosition ON QueueEntries(QueuePosition);")
        ExecuteNonQuery(Connection, Transaction, "CREATE INDEX IF NOT EXISTS IX_PerformanceHistory_SingerID ON PerformanceHistory(SingerID);")
        ExecuteNonQuery(Connection, Transaction, "CREATE INDEX IF NOT EXISTS IX_PerformanceHistory_TrackID ON PerformanceHistory(TrackID);")
        ExecuteNonQuery(Connection, Transaction, "CREATE INDEX IF NOT EXISTS IX_PerformanceHistory_QueueEntryID ON PerformanceHistory(QueueEntryID);")
        ExecuteNonQuery(Connection, Transaction, "CREATE INDEX IF NOT EXISTS IX_PerformanceHistory_PerformedDate ON PerformanceHistory(PerformedDate);")
        ExecuteNonQuery(Connection, Transaction, "CREATE INDEX IF NOT EXISTS IX_AudienceMessages_SortOrder ON AudienceMessages(IsActive, SortOrder, AudienceMessageID);")
        ' The unique index compares FilePath with SQLite's default BINARY collation, so 'C:\A.mp3'
        ' and 'c:\a.mp3' count as different paths. The NOCASE index after it serves
        ' case-insensitive lookups and does not enforce uniqueness.
        ExecuteNonQuery(Connection, Transaction, "CREATE UNIQUE INDEX IF NOT EXISTS UX_FillMusicTracks_FilePath ON FillMusicTracks(FilePath);")
        ' COLLATE NOCASE only folds ASCII letters, and SQLite only uses this index for queries
        ' that compare FilePath with the same NOCASE collation.
        ExecuteNonQuery(Connection, Transaction, "CREATE INDEX IF NOT EXISTS IX_FillMusicTracks_FilePath_NoCase ON FillMusicTracks(FilePath COLLATE NOCASE);")
        ExecuteNonQuery(Connection, Transaction, "CREATE INDEX IF NOT EXISTS IX_FillMusicTracks_Active ON FillMusicTracks(IsActive, Title, Artist);")
        ExecuteNonQuery(Connection, Transaction, "CREATE UNIQUE INDEX IF NOT EXISTS UX_FillMusicPlaylists_Name ON FillMusicPlaylists(PlaylistName);")
        ExecuteNonQuery(Connection, Transaction, "CREATE INDEX IF NOT EXISTS IX_FillMusicPlaylists_Active ON FillMusicPlaylists(IsActive, SortOrder, PlaylistName);")
        ExecuteNonQuery(Connection, Transaction, "CREATE UNIQUE INDEX IF NOT EXISTS UX_FillMusicPlaylistTracks_PlaylistTrack ON FillMusicPlaylistTracks(FillMusicPlaylistID, FillMusicTrackID);")
        ExecuteNonQuery(Connection, Transaction, "CREATE INDEX IF NOT EXISTS IX_FillMusicPlaylistTracks_PlaylistOrder ON FillMusicPlaylistTracks(FillMusicPlaylistID, IsActive, SortOrder);")
    End Sub

    '----------------------------------------------------------------------
    ' COMMAND HELPERS
    '----------------------------------------------------------------------

    Private Shared Sub ExecuteNonQuery(Connection As SqliteConnection, Transaction As SqliteTransaction, Sql As String)
        ' Shared runner for all the DDL and UPDATE statements in this class. It creates a new
        ' command for each statement and disposes it at once.
        Using Command As SqliteCommand = Connection.CreateCommand()
            ' Microsoft.Data.Sqlite requires a command's Transaction to be the connection's active
            ' transaction, and throws InvalidOperationException otherwise. Passing the caller's
            ' transaction through makes each statement part of it.
            Command.Transaction = Transaction
            Command.CommandText = Sql
            Command.ExecuteNonQuery()
        End Using
    End Sub

    '----------------------------------------------------------------------
    ' DATABASE TEST
    '----------------------------------------------------------------------

    Public Shared Function GetDatabaseTestReport() As String
        Dim RequiredTables() As String
        Dim ExistingTables As New List(Of String)
        Dim Report As System.Text.StringBuilder
        Dim i As Integer
        Dim tableName As String
        Dim missingCount As Integer

        ' The tables the report checks for by name. A table that exists but is not on this list is
        ' not reported, and only table names are compared, not their columns.
        RequiredTables = New String() {
            "Libraries",
            "LibraryFolders",
            "Tracks",
            "TrackLocations",
            "Venues",
            "Singers",
            "SingerAliases",
            "SingerSongPreferences",
            "SingerVenues",
            "Shows",
            "QueueEntries",
            "SingerQueueSongs",
            "PerformanceHistory",
            "AudienceMessages",
            "FillMusicTracks",
            "FillMusicPlaylists",
            "FillMusicPlaylistTracks",
            "Settings"
        }

        ' Every failure, whether opening the connection, listing tables or the write test, is
        ' caught below and turned into a failure message, so callers always get a string back.
        Try
            Using Connection As SqliteConnection = GetConnection()
                Using Command As SqliteCommand = Connection.CreateCommand()
                    ' sqlite_master also lists internal tables such as sqlite_sequence, which
                    ' AUTOINCREMENT creates. They land in ExistingTables but no required name
                    ' matches them.
                    Command.CommandText = "SELECT name FROM sqlite_master WHERE type = 'table' ORDER BY name;"
                    Using Reader As SqliteDataReader = Command.ExecuteReader()
                        While Reader.Read()
                            ExistingTables.Add(Reader.GetString(0))
                        End While
                    End Using
                End Using

                ' Runs while the connection is still open and before the report is built. If the
                ' write fails, the exception skips all report text and ends up in the Catch block.
                TestDatabaseWriteAccess(Connection)
            End Using

            ' The connection has been closed by this point; only the collected table names and
            ' DatabasePath are used from here on.
            Report = New System.Text.StringBuilder()
            Report.AppendLine("Database connection successful.")
            Report.AppendLine()
            Report.AppendLine("Database file:")
            Report.AppendLine(DatabasePath)
            Report.AppendLine()
            Report.AppendLine("Required tables:")

            missingCount = 0
            For i = 0 To RequiredTables.Length - 1
                tableName = RequiredTables(i)
                ' The comparison ignores case because SQLite table names are case-insensitive, so
                ' a table created as 'settings' still counts as 'Settings'.
                If ExistingTables.Any(Function(Name) String.Equals(Name, tableName, StringComparison.OrdinalIgnoreCase)) Then
                    Report.AppendLine("✓ " & tableName)
                Else
                    Report.AppendLine("✗ MISSING: " & tableName)
                    missingCount += 1
                End If
            Next i

            Report.AppendLine()
            ' This line is only reached when TestDatabaseWriteAccess returned without throwing, so
            ' the message always reflects a real insert attempt.
            Report.AppendLine("Write test successful.")
            Report.AppendLine()

            ' Missing tables do not throw. With two tables absent, the report ends "Database test
            ' failed: 2 required table(s) are missing." while still reporting that the connection
            ' and write succeeded.
            If missingCount = 0 Then
                Report.AppendLine("Database test passed.")
            Else
                Report.AppendLine("Database test failed: " & missingCount.ToString() & " required table(s) are missing.")
            End If

            Return Report.ToString()

        Catch ex As Exception
            ' Only ex.Message is returned. Inner exceptions and the stack trace are not included
            ' in the report.
            Return "Database test failed." & System.Environment.NewLine & System.Environment.NewLine & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Checks that the database file accepts writes by running a real upsert into Settings and then
    ''' rolling it back. A missing Settings table, a read-only file or a locked database makes the
    ''' insert throw, and the exception goes to the caller.
    ''' </summary>
    Private Shared Sub TestDatabaseWriteAccess(Connection As SqliteConnection)
        ' Starting a transaction lets the insert take SQLite's write lock without leaving a
        ' 'DatabaseTest' row behind. If the insert throws, disposing the transaction rolls it
        ' back.
        Using Transaction As SqliteTransaction = Connection.BeginTransaction()
            Using Command As SqliteCommand = Connection.CreateCommand()
                Command.Transaction = Transaction
                ' The upsert form means an existing 'DatabaseTest' row does not cause a
                ' primary-key error, so the test behaves the same whether or not that row exists.
                Command.CommandText = "INSERT INTO Settings (SettingName, SettingValue) VALUES ('DatabaseTest', 'Passed') ON CONFLICT(SettingName) DO UPDATE SET SettingValue = excluded.SettingValue;"
                Command.ExecuteNonQuery()
            End Using
            ' The rollback discards the insert, so a successful test leaves Settings exactly as it
            ' was.
            Transaction.Rollback()
        End Using
    End Sub

End Class
