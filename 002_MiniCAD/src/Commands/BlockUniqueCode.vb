' Gives a block reference a lasting identifier kept in its attribute at index 2. EnsureCode
' creates a prefixed GUID the first time it is asked and returns the stored value after that.
' GetCode only reads it back. The prefix records whether the block came from the catalog, so
' IsCatalogSourced can tell the two kinds apart from the code alone.
Namespace MiniCAD.Commands
    Friend Module BlockUniqueCode
        Public Const AttributeIndex As Integer = 2

        Private Const CatalogPrefix As String = "C-"
        Private Const ManualPrefix As String = "M-"

        Public Function EnsureCode(br As Entities.BlockReference, isCatalogSourced As Boolean) As String
            ' Returns "" when there is no reference, no attribute array, or fewer than three
            ' slots, and leaves the reference untouched.
            If br?.Attributes Is Nothing OrElse br.Attributes.Length <= AttributeIndex Then Return ""
            If String.IsNullOrWhiteSpace(br.Attributes(AttributeIndex)) Then
                Dim prefix = If(isCatalogSourced, CatalogPrefix, ManualPrefix)
                ' With the "N" format the GUID is 32 hex digits with no hyphens, so a catalog code
                ' is "C-" followed by 32 characters.
                br.Attributes(AttributeIndex) = prefix & Guid.NewGuid().ToString("N")
            End If
            Return br.Attributes(AttributeIndex)
        End Function

        Public Function GetCode(br As Entities.BlockReference) As String
            If br?.Attributes Is Nothing OrElse br.Attributes.Length <= AttributeIndex Then Return ""
            ' A Nothing slot reads as "", so IsCatalogSourced can call StartsWith without a null
            ' check.
            Return If(br.Attributes(AttributeIndex), "")
        End Function

        Public Function IsCatalogSourced(br As Entities.BlockReference) As Boolean
            Return GetCode(br).StartsWith(CatalogPrefix, StringComparison.Ordinal)
        End Function
    End Module
End Namespace
