' Tracks concurrent licence sessions per customer code in a SQL Server table whose name is passed
' to every call. EnsureTable creates the table once. TryAcquireSession grants a session only while
' the customer's live sessions stay under its licence limit. Heartbeat keeps a session live, and
' ReleaseSession or DeleteSessionsForCustomer remove rows. A session stops counting once its last
' heartbeat is older than StaleMinutes, so holders must heartbeat more often than that.
Imports System.Data.SqlClient

''' <summary>
''' Accesso alla tabella delle sessioni attive.
''' </summary>
Public NotInheritable Class LicenseSessionClient

    ''' <summary>
    ''' A session whose last heartbeat is older than this many minutes is purged by
    ''' TryAcquireSession before it counts.
    ''' </summary>
    Private Const StaleMinutes As Integer = 6

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Creates the table and its customer-code index only when sys.tables lists no table with that
    ''' name, in any schema.
    ''' </summary>
    Public Shared Sub EnsureTable(connectionString As String, sessionTableName As String)
        Using cn As New SqlConnection(connectionString)
            cn.Open()
            Dim exists As Boolean
            Using cmd As New SqlCommand(
                "SELECT COUNT(*) FROM sys.tables WHERE name = @tbl", cn)
                cmd.Parameters.AddWithValue("@tbl", sessionTableName)
                exists = CInt(cmd.ExecuteScalar()) > 0
            End Using
            ' An existing table is left as is, and the index step is skipped too.
            If exists Then Return

            Dim ddl As String = String.Format(
                "CREATE TABLE [{0}] (
                        SessionId UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
                        CodiceCliente NCHAR(6) NOT NULL,
                        MachineName NVARCHAR(100) NOT NULL,
                        UserName NVARCHAR(100) NOT NULL,
                        StartedAt DATETIME NOT NULL,
                        LastHeartbeat DATETIME NOT NULL
                    )",
                EscapeIdent(sessionTableName))
            Using cmd As New SqlCommand(ddl, cn)
                cmd.ExecuteNonQuery()
            End Using
            Dim idx As String = String.Format(
                "CREATE INDEX IX_Sessioni_Codice ON [{0}](CodiceCliente)",
                EscapeIdent(sessionTableName))
            Using cmd As New SqlCommand(idx, cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns a new session id when the customer had fewer live sessions than numeroLicenzeMax, or
    ''' Nothing otherwise. activeCount gets the count taken before the insert. For example, with a
    ''' limit of 3 and 2 live rows the row is inserted and activeCount is 2. With 3 live rows
    ''' nothing is inserted and Nothing is returned.
    ''' </summary>
    Public Shared Function TryAcquireSession(
        connectionString As String, sessionTableName As String,
        codiceCliente As String, numeroLicenzeMax As Integer,
        machineName As String, userName As String,
        ByRef activeCount As Integer) As Guid?

        ' Purge, count and conditional insert run in one transaction. UPDLOCK with HOLDLOCK keeps
        ' update and range locks until commit, so a concurrent acquisition for the same customer
        ' waits instead of counting the same rows.
        Dim sql As String = String.Format(
            "
                SET NOCOUNT ON;
                BEGIN TRANSACTION;
                DELETE FROM [{0}] WITH (UPDLOCK, HOLDLOCK)
                    WHERE CodiceCliente = @cod AND LastHeartbeat < @stale;
                DECLARE @cnt INT;
                SELECT @cnt = COUNT(*) FROM [{1}] WITH (UPDLOCK, HOLDLOCK)
                    WHERE CodiceCliente = @cod;
                IF @cnt < @maxlic
                BEGIN
                    INSERT INTO [{2}] (SessionId, CodiceCliente, MachineName, UserName, StartedAt, LastHeartbeat)
                        VALUES (@sid, @cod, @machine, @user, @now, @now);
                END
                SELECT @cnt AS ActiveCount;
                COMMIT TRANSACTION;",
            EscapeIdent(sessionTableName),
            EscapeIdent(sessionTableName),
            EscapeIdent(sessionTableName))
        Dim sid As Guid = Guid.NewGuid()
        Using cn As New SqlConnection(connectionString)
            cn.Open()
            Using cmd As New SqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@cod", codiceCliente)
                ' The cutoff is the local time StaleMinutes ago; rows for this customer with an
                ' earlier LastHeartbeat are deleted.
                cmd.Parameters.AddWithValue("@stale", DateTime.Now.AddMinutes(-StaleMinutes))
                cmd.Parameters.AddWithValue("@maxlic", numeroLicenzeMax)
                cmd.Parameters.AddWithValue("@sid", sid)
                cmd.Parameters.AddWithValue("@machine", machineName)
                cmd.Parameters.AddWithValue("@user", userName)
                cmd.Parameters.AddWithValue("@now", DateTime.Now)
                Dim obj As Object = cmd.ExecuteScalar()
                ' The batch's final SELECT yields the pre-insert count; a missing or null result
                ' reads as 0.
                activeCount = If(obj Is Nothing OrElse obj Is DBNull.Value, 0, CInt(obj))
            End Using
        End Using
        ' Repeats the SQL test @cnt < @maxlic, so a returned id always means its row was inserted;
        ' a limit of 0 or less never grants one.
        If activeCount < numeroLicenzeMax Then Return sid
        Return Nothing
    End Function

    ''' <summary>
    ''' Updates only the row matching both id and customer; a row already purged as stale is not
    ''' recreated and no error is raised.
    ''' </summary>
    Public Shared Sub Heartbeat(
        connectionString As String, sessionTableName As String,
        sessionId As Guid, codiceCliente As String)
        Dim sql As String = String.Format(
            "UPDATE [{0}] SET LastHeartbeat = @now
                   WHERE SessionId = @sid AND CodiceCliente = @cod",
            EscapeIdent(sessionTableName))
        Using cn As New SqlConnection(connectionString)
            cn.Open()
            Using cmd As New SqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@now", DateTime.Now)
                cmd.Parameters.AddWithValue("@sid", sessionId)
                cmd.Parameters.AddWithValue("@cod", codiceCliente)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Shared Sub ReleaseSession(
        connectionString As String, sessionTableName As String,
        sessionId As Guid, codiceCliente As String)
        Dim sql As String = String.Format(
            "DELETE FROM [{0}] WHERE SessionId = @sid AND CodiceCliente = @cod",
            EscapeIdent(sessionTableName))
        Using cn As New SqlConnection(connectionString)
            cn.Open()
            Using cmd As New SqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@sid", sessionId)
                cmd.Parameters.AddWithValue("@cod", codiceCliente)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Deletes every session of the customer regardless of heartbeat age.
    ''' </summary>
    Public Shared Sub DeleteSessionsForCustomer(
        connectionString As String, sessionTableName As String,
        codiceCliente As String)
        Dim sql As String = String.Format(
            "DELETE FROM [{0}] WHERE CodiceCliente = @cod",
            EscapeIdent(sessionTableName))
        Using cn As New SqlConnection(connectionString)
            cn.Open()
            Using cmd As New SqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@cod", codiceCliente)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Doubles closing brackets so the name stays one bracketed identifier, e.g. a]b becomes
    ''' [a]]b].
    ''' </summary>
    Private Shared Function EscapeIdent(name As String) As String
        Return name.Replace("]", "]]")
    End Function

End Class
