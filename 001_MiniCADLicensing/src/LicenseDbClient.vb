Imports System.Data.SqlClient

''' <summary>The customer's licence row, read straight from the licence table.</summary>
Public NotInheritable Class LicenseDbClient

    ''' <summary>
    ''' Only shared members; never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Nothing when the table holds no row for the customer.</summary>
    Public Shared Function FetchLicense(connectionString As String, tableName As String, codiceCliente As String) As LicenseRecord
        ' A table name cannot be a SQL parameter, so it is bracketed with any "]" doubled: "Lic]x"
        ' becomes [Lic]]x]. The customer code goes in as @cod.
        Dim sql = String.Format(
            "SELECT CodiceCliente, RagioneSociale, DataFineLicenza, NumeroLicenze, DataInserimento,
                    ModuloOfferteMenu, ModuloGraficoASOfferte, ModuloStampaOfferta, ModuloASofferteStandalone
               FROM [{0}] WHERE CodiceCliente = @cod", tableName.Replace("]", "]]"))
        Using cn As New SqlConnection(connectionString)
            cn.Open()
            Using cmd As New SqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@cod", codiceCliente)
                Using r = cmd.ExecuteReader()
                    ' Only the first row is read. With no ORDER BY, which duplicate wins is not
                    ' defined, and no row gives Nothing.
                    If Not r.Read() Then Return Nothing
                    ' Unlike the API client, the code is trimmed here and DataInserimento is read.
                    ' A DBNull in any column makes its cast throw.
                    Return New LicenseRecord With {
                        .CodiceCliente = CStr(r("CodiceCliente")).Trim(),
                        .RagioneSociale = CStr(r("RagioneSociale")),
                        .DataFineLicenza = CDate(r("DataFineLicenza")),
                        .NumeroLicenze = CInt(r("NumeroLicenze")),
                        .DataInserimento = CDate(r("DataInserimento")),
                        .ModuloOfferteMenu = CBool(r("ModuloOfferteMenu")),
                        .ModuloGraficoASOfferte = CBool(r("ModuloGraficoASOfferte")),
                        .ModuloStampaOfferta = CBool(r("ModuloStampaOfferta")),
                        .ModuloASofferteStandalone = CBool(r("ModuloASofferteStandalone"))
                    }
                End Using
            End Using
        End Using
    End Function

End Class

''' <summary>
''' The notices (avvisi) for a customer, read from the licence database: "[TableName]_Avvisi",
''' its recipients "[TableName]_AvvisiDestinatari" and its readings "[TableName]_AvvisiLetture".
''' </summary>
Public NotInheritable Class AvvisoClient

    ''' <summary>
    ''' Only shared members; never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Pending means addressed to everyone (TuttiIClienti = 1) or listed for this customer, and not
    ''' yet read by this exact customer, machine and user. A reading on one PC leaves the notice
    ''' pending for other machines or users. Results are oldest first, and no rows gives an empty
    ''' list.
    ''' </summary>
    Public Shared Function FetchPendingForClient(connectionString As String, tableName As String, codiceCliente As String,
                                                 machineName As String, userName As String) As List(Of AvvisoRecord)
        ' The name is escaped once and reused for all three tables, which are named by suffix.
        Dim t = tableName.Replace("]", "]]")
        Dim sql = String.Format(
            "SELECT a.AvvisoId, a.Messaggio, a.DataCreazione, a.TuttiIClienti FROM [{0}_Avvisi] a
              WHERE (a.TuttiIClienti = 1 OR EXISTS (SELECT 1 FROM [{0}_AvvisiDestinatari] d
                                                     WHERE d.AvvisoId = a.AvvisoId AND d.CodiceCliente = @cod))
                AND NOT EXISTS (SELECT 1 FROM [{0}_AvvisiLetture] l
                                 WHERE l.AvvisoId = a.AvvisoId AND l.CodiceCliente = @cod
                                   AND l.MachineName = @machine AND l.UserName = @user)
              ORDER BY a.DataCreazione", t)
        Dim result As New List(Of AvvisoRecord)
        Using cn As New SqlConnection(connectionString)
            cn.Open()
            Using cmd As New SqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@cod", codiceCliente)
                cmd.Parameters.AddWithValue("@machine", machineName)
                cmd.Parameters.AddWithValue("@user", userName)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        result.Add(New AvvisoRecord With {
                            .AvvisoId = CType(r("AvvisoId"), Guid),
                            .Messaggio = CStr(r("Messaggio")),
                            .DataCreazione = CDate(r("DataCreazione")),
                            .TuttiIClienti = CBool(r("TuttiIClienti"))
                        })
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Inserts one reading stamped with local DateTime.Now. Nothing checks for an earlier reading,
    ''' so a repeat call inserts another row unless a table constraint stops it. The NOT EXISTS in
    ''' FetchPendingForClient excludes the notice either way.
    ''' </summary>
    Public Shared Sub MarkAsRead(connectionString As String, tableName As String, avvisoId As Guid, codiceCliente As String,
                                 machineName As String, userName As String)
        Dim sql = String.Format(
            "INSERT INTO [{0}_AvvisiLetture] (AvvisoId, CodiceCliente, MachineName, UserName, DataLettura)
             VALUES (@id, @cod, @machine, @user, @now)", tableName.Replace("]", "]]"))
        Using cn As New SqlConnection(connectionString)
            cn.Open()
            Using cmd As New SqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@id", avvisoId)
                cmd.Parameters.AddWithValue("@cod", codiceCliente)
                cmd.Parameters.AddWithValue("@machine", machineName)
                cmd.Parameters.AddWithValue("@user", userName)
                cmd.Parameters.AddWithValue("@now", DateTime.Now)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Class
