' Defines plain tenant and database records and a container that gathers both; new tenants start
' active.
Imports System.Collections.Generic

Public Class OfferteWebTenant
    Public Property CodiceCliente As String = ""
    Public Property DatabaseName As String = ""
    Public Property ImagesPath As String = ""
    Public Property Attivo As Boolean = True
End Class

Public Class OfferteWebDatabase
    Public Property Name As String = ""
    Public Property HasAsOfferte As Boolean
End Class

Public Class OfferteWebInfo
    ''' <summary>
    ''' Both lists exist from construction and are read-only properties, so callers add items but
    ''' cannot replace them.
    ''' </summary>
    Public ReadOnly Property Tenants As New List(Of OfferteWebTenant)
    Public ReadOnly Property Databases As New List(Of OfferteWebDatabase)
End Class
