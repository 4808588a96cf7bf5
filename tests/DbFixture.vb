Imports Npgsql
Imports Xunit

''' <summary> A fresh database built from src/db/schema.sql and sample.sql, shared by the tests </summary>
Public Class DbFixture

    Public ReadOnly ConnectionString As String

    Public Sub New()
        ' The connection string comes only from SYTAVAN_DB; without it the fixture fails at
        ' construction, so every test in the collection fails too.
        ConnectionString = Environment.GetEnvironmentVariable("SYTAVAN_DB")
        If String.IsNullOrEmpty(ConnectionString) Then Throw New InvalidOperationException("SYTAVAN_DB is not set")
        Dim strDir As String = AppContext.BaseDirectory
        ' Walks up from the test binaries' folder until a folder holding src/db/schema.sql is
        ' found; at the file system root GetDirectoryName returns Nothing and the next Combine
        ' throws.
        Do Until IO.File.Exists(IO.Path.Combine(strDir, "src", "db", "schema.sql"))
            strDir = IO.Path.GetDirectoryName(strDir.TrimEnd(IO.Path.DirectorySeparatorChar))
        Loop
        ' Dropping and recreating schema public wipes everything first; then schema.sql runs
        ' before sample.sql, since the sample rows need the tables.
        Esegui("DROP SCHEMA public CASCADE; CREATE SCHEMA public;")
        Esegui(IO.File.ReadAllText(IO.Path.Combine(strDir, "src", "db", "schema.sql")))
        Esegui(IO.File.ReadAllText(IO.Path.Combine(strDir, "src", "db", "sample.sql")))
    End Sub

    ''' <summary>
    ''' Each call opens its own connection and commits on its own; one string may hold several
    ''' statements separated by semicolons.
    ''' </summary>
    Public Sub Esegui(ByVal strSQL As String)
        Using dbConn As New NpgsqlConnection(ConnectionString)
            dbConn.Open()
            Using dbCmd As New NpgsqlCommand(strSQL, dbConn)
                dbCmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when no row comes back.
    ''' </summary>
    Public Function Valore(ByVal strSQL As String) As Object
        Using dbConn As New NpgsqlConnection(ConnectionString)
            dbConn.Open()
            Using dbCmd As New NpgsqlCommand(strSQL, dbConn)
                Return dbCmd.ExecuteScalar()
            End Using
        End Using
    End Function
End Class

''' <summary>
''' xUnit builds one DbFixture for all classes in collection db, so they share the database and
''' their tests do not run in parallel.
''' </summary>
<CollectionDefinition("db")>
Public Class DbCollection
    Implements ICollectionFixture(Of DbFixture)
End Class

''' <summary> The host's part: starts the entity as a form would, records its messages and answers its questions </summary>
<Collection("db")>
Public MustInherit Class EntityTest

    Protected ReadOnly Db As DbFixture
    Protected ReadOnly Messaggi As New List(Of String)
    ''' <summary> Answers given to the next questions, in order ("YES" when none is left) </summary>
    Protected ReadOnly Risposte As New Queue(Of String)

    Protected Sub New(ByVal db As DbFixture)
        Me.Db = db
    End Sub

    Protected Function NuovaEntity() As CLEORGSOR
        ' Each entity gets its own application object on company PROVA and the fixture's database.
        Dim oApp As New CLE__APP With {.Ditta = "PROVA", .ConnectionString = Db.ConnectionString}
        oApp.User.Nome = "tester"
        Dim oEnt As New CLEORGSOR
        ' The recording handler is attached before Init, so messages raised during start-up are
        ' caught too.
        AddHandler oEnt.RemoteEvent, AddressOf Evento
        Dim oMenu As Object = New CLELBMENU(oApp)
        oEnt.Init(oApp, Nothing, oMenu, "", False, "", "")
        oEnt.InitExt()
        Return oEnt
    End Function

    Private Sub Evento(ByVal sender As Object, ByVal e As NTSEventArgs)
        Messaggi.Add(e.strMsg)
        ' Only yes/no questions are answered, with YES once the queue is empty; every message,
        ' question or not, is appended to Messaggi, which tests read from the end.
        If e.strTipo.StartsWith("MSG_YESNO") Or e.strTipo.StartsWith("MSG_NOYES") Then
            e.RetValue = If(Risposte.Count > 0, Risposte.Dequeue(), "YES")
        End If
    End Sub
End Class
