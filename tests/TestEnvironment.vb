

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Points the program's data folders at a private temporary home before anything opens the
''' database, and gives each test a fresh database.
''' </summary>
Friend Module TestEnvironment

    Friend ReadOnly Root As String = CreateRoot()

    Private Function CreateRoot() As String
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "KaraPlayerTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Folder, "data"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Folder, "config"))
        Return Folder
    End Function

    Friend ReadOnly Property DatabasePath As String
        Get
            Return Path.Combine(Root, "data", "KaraPlayer", "KaraPlayer.db")
        End Get
    End Property

    ''' <summary>Deletes the database and its journal files, then lets the program create it.</summary>
    Friend Sub FreshDatabase()
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
        For Each Suffix In {"", "-wal", "-shm"}
            If File.Exists(DatabasePath & Suffix) Then File.Delete(DatabasePath & Suffix)
        Next
        KaraPlayer.DatabaseHelper.InitialiseDatabase()
    End Sub

    Friend Function NewFolder(Name As String) As String
        Dim Folder As String = Path.Combine(Root, Name & "-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    ''' <summary>Calls a private member of an object or type, as the program does internally.</summary>
    Friend Function CallPrivate(Target As Object, Name As String, ParamArray Arguments As Object()) As Object
        Dim TargetType As Type = If(TypeOf Target Is Type, DirectCast(Target, Type), Target.GetType())
        Dim Flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public
        Dim Method = TargetType.GetMethods(Flags).First(Function(m) m.Name = Name AndAlso m.GetParameters().Length = Arguments.Length)
        Try
            Return Method.Invoke(If(TypeOf Target Is Type, Nothing, Target), Arguments)
        Catch ex As Reflection.TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Friend Function GetPrivate(Target As Object, Name As String) As Object
        Dim Flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public
        Dim Field = Target.GetType().GetField(Name, Flags)
        If Field IsNot Nothing Then Return Field.GetValue(Target)
        Return Target.GetType().GetProperty(Name, Flags).GetValue(Target)
    End Function

    Friend Function QueryScalar(Sql As String) As Object
        Using Connection = KaraPlayer.DatabaseHelper.GetConnection()
            Connection.Open()
            Using Command = Connection.CreateCommand()
                Command.CommandText = Sql
                Return Command.ExecuteScalar()
            End Using
        End Using
    End Function

End Module

Friend Module FormRunner

    ''' <summary>Runs the work on a single-threaded apartment thread, as the program's UI runs.</summary>
    Friend Sub RunOnSta(Work As Action)
        Dim Failure As Exception = Nothing
        Dim Worker As New Threading.Thread(Sub()
                                               Try
                                                   Work()
                                               Catch ex As Exception
                                                   Failure = ex
                                               End Try
                                           End Sub)
        Worker.SetApartmentState(Threading.ApartmentState.STA)
        Worker.Start()
        Worker.Join()
        If Failure IsNot Nothing Then Throw New Exception(Failure.ToString(), Failure)
    End Sub

    ''' <summary>
    ''' Mono's WindowsFormsSynchronizationContext posts every await continuation through one
    ''' static control made on the first UI thread of the process, which in a test run is an
    ''' earlier test's finished thread. This points it at the given control and returns the one it
    ''' had.
    ''' </summary>
    Friend Function PostAwaitsTo(Target As Windows.Forms.Control) As Object
        Dim PostingControl = GetType(Windows.Forms.WindowsFormsSynchronizationContext).GetField("invoke_control", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        If PostingControl Is Nothing Then Return Nothing
        Dim Previous = PostingControl.GetValue(Nothing)
        PostingControl.SetValue(Nothing, Target)
        Return Previous
    End Function

    ''' <summary>Creates the main window and runs its Load handler, as the first Show would.</summary>
    Friend Function LoadPresenter() As KaraPlayer.frmPresenter
        Dim Presenter As New KaraPlayer.frmPresenter()
        Dim Handle As IntPtr = Presenter.Handle
        CallPrivate(Presenter, "frmPresenter_Load", Presenter, EventArgs.Empty)
        Return Presenter
    End Function

End Module
