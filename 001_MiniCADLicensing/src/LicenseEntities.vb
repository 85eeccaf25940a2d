''' <summary>
''' Two plain data holders for licensing. LicensePayload carries connection details (a database
''' connection string and table name, or an API base URL and key) plus customer, expiry, seat count
''' and module flags. LicenseRecord holds the same customer, key and module fields, plus an
''' insertion date.
''' </summary>
Public Class LicensePayload
    Public Property ConnectionString As String = ""
    Public Property TableName As String = "Licenze"
    Public Property CodiceCliente As String = ""
    Public Property DataFineLicenza As Date
    Public Property NumeroLicenze As Integer
    Public Property RagioneSociale As String = ""
    Public Property ApiBaseUrl As String = ""
    Public Property ApiKey As String = ""
    ''' <summary>
    ''' True whenever ApiBaseUrl is neither null nor empty, so a whitespace-only URL still counts as
    ''' API mode.
    ''' </summary>
    Public ReadOnly Property UsesApi As Boolean
        Get
            Return Not String.IsNullOrEmpty(Me.ApiBaseUrl)
        End Get
    End Property
    Public Property ModuloOfferteMenu As Boolean = True
    Public Property ModuloGraficoASOfferte As Boolean = True
    Public Property ModuloStampaOfferta As Boolean = True
    ''' <summary>
    ''' A new payload enables the three offer modules and leaves standalone mode off.
    ''' </summary>
    Public Property ModuloASofferteStandalone As Boolean = False
End Class

Public Class LicenseRecord
    Public Property CodiceCliente As String = ""
    Public Property RagioneSociale As String = ""
    Public Property DataFineLicenza As Date
    Public Property NumeroLicenze As Integer
    Public Property DataInserimento As Date
    Public Property ApiKey As String = ""
    Public Property ModuloOfferteMenu As Boolean = True
    Public Property ModuloGraficoASOfferte As Boolean = True
    Public Property ModuloStampaOfferta As Boolean = True
    Public Property ModuloASofferteStandalone As Boolean = False
End Class
