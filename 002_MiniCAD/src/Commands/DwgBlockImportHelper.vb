' Turns a DWG file into a block definition in the current drawing. The file is imported into a
' throwaway document, and the code takes its top-level entities, or the entities of its
' model-space block. Block definitions the current drawing lacks are copied over. Each entity is
' then cloned into a new definition named after the file, with its base point at the upper-left
' corner of the line-type geometry. Nothing is returned when the path is missing, the import
' fails, or there are no entities.
Imports System.IO
Imports MiniCAD.Drawing
Imports MiniCAD.Entities

Namespace MiniCAD.Commands
    Friend Module DwgBlockImportHelper

        Public Function BuildBlockDefinition(doc As DrawingDocument, dwgPath As String) As BlockDefinition
            ' A blank or nonexistent path returns Nothing before any import work starts.
            If String.IsNullOrWhiteSpace(dwgPath) OrElse Not IO.File.Exists(dwgPath) Then Return Nothing

            Dim secondaryDoc As New DrawingDocument()
            Dim dwg As New MiniCAD.DXF.DwgImporter With {
                .Allow3DEntities = True
            }

            If Not dwg.Import(dwgPath, secondaryDoc, Nothing) Then Return Nothing

            Dim rawEntities = secondaryDoc.Entities
            ' When the file leaves the top-level entity list empty, the code falls back to the
            ' contents of the *Model_Space block.
            If rawEntities.Count = 0 Then
                For Each kvp In secondaryDoc.Blocks
                    If kvp.Key.Equals("*Model_Space", StringComparison.OrdinalIgnoreCase) Then
                        rawEntities = kvp.Value.Entities
                        Exit For
                    End If
                Next
            End If
            If rawEntities.Count = 0 Then Return Nothing

            ' Copies nested definitions, skipping the two layout blocks. A name the drawing
            ' already has keeps its existing definition, and the imported one is dropped.
            For Each kvp In secondaryDoc.Blocks
                If Not kvp.Key.Equals("*Model_Space", StringComparison.OrdinalIgnoreCase) AndAlso
                   Not kvp.Key.Equals("*Paper_Space", StringComparison.OrdinalIgnoreCase) Then
                    If Not doc.Blocks.ContainsKey(kvp.Key) Then
                        doc.AddBlock(kvp.Value)
                    End If
                End If
            Next

            ' The name comes from the file, for example "b2D_Sedia.dwg" becomes "Sedia", or
            ' "Sedia_1" if "Sedia" is taken.
            Dim blockName = StripArchivePrefix(IO.Path.GetFileNameWithoutExtension(dwgPath))
            Dim uniqueName = UniqueBlockName(doc, blockName)
            Dim basePt = CalcBoundingUpperLeft(rawEntities)
            Dim newDef As New BlockDefinition(uniqueName) With {.BasePoint = basePt}

            For Each ent In rawEntities
                ' Cloned so the new definition does not share entity objects with secondaryDoc.
                Dim cloned = ent.Clone()
                If TypeOf cloned Is BlockReference Then
                    Dim brClone = DirectCast(cloned, BlockReference)
                    ' Only references left unresolved by the import are linked here; ones that
                    ' already have a definition keep it.
                    If brClone.Definition Is Nothing Then
                        Dim brName = brClone.BlockName
                        ' A same-named definition already in doc wins over the imported file's own
                        ' one.
                        If doc.Blocks.ContainsKey(brName) Then
                            brClone.Definition = doc.Blocks(brName)
                        ElseIf secondaryDoc.Blocks.ContainsKey(brName) Then
                            brClone.Definition = secondaryDoc.Blocks(brName)
                        End If
                    End If
                End If
                newDef.AddEntity(cloned)
            Next

            ' Registered in doc before being returned, so callers can insert it by name.
            doc.AddBlock(newDef)
            Return newDef
        End Function

        ''' <summary>
        ''' Both prefixes are four characters and matched case-insensitively; any other name is
        ''' returned unchanged.
        ''' </summary>
        Public Function StripArchivePrefix(name As String) As String
            If name.StartsWith("b2D_", StringComparison.OrdinalIgnoreCase) OrElse
               name.StartsWith("b3D_", StringComparison.OrdinalIgnoreCase) Then
                Return name.Substring(4)
            End If
            Return name
        End Function


        ''' <summary>
        ''' Tries suffixes from 1 upward until a free name is found; with "Sedia" and "Sedia_1"
        ''' taken, the result is "Sedia_2".
        ''' </summary>
        Private Function UniqueBlockName(doc As DrawingDocument, baseName As String) As String
            If Not doc.Blocks.ContainsKey(baseName) Then Return baseName
            Dim i As Integer = 1
            Do
                Dim candidate = baseName & "_" & i.ToString()
                If Not doc.Blocks.ContainsKey(candidate) Then Return candidate
                i += 1
            Loop
        End Function

        ''' <summary>
        ''' Calcola l'angolo superiore sinistro dello Boundingbox considerando solo
        ''' LINE, CIRCLE, ARC e LWPOLYLINE. TEXT, ATTDEF SOLID, 3DFACE, HATCH ed
        ''' ELLIPSE sono esclusi perché rappresentano codici, descrizioni o
        ''' elementi 3D che potrebbero sforare in coordinate errate.
        ''' </summary>
        Private Function CalcBoundingUpperLeft(entityList As List(Of EntityBase)) As PointF
            Dim bounds As RectangleF? = Nothing
            For Each ent In entityList
                Select Case ent.EntityType()
                    Case "LINE", "CIRCLE", "ARC", "LWPOLYLINE"
                        ' Grows one rectangle across the accepted types; bounds stays Nothing if
                        ' none are present.
                        bounds = EntityBase.UnionBounds(bounds, ent.GetBoundingBox())
                End Select
            Next
            If bounds.HasValue Then
                ' Takes the left edge and Y + Height. For example, X=10, Y=20, Height=30 gives
                ' (10, 50).
                Return New PointF(bounds.Value.X, bounds.Value.Y + bounds.Value.Height)
            End If
            ' Falls back to the origin when no LINE, CIRCLE, ARC or LWPOLYLINE is present.
            Return New PointF(0, 0)
        End Function

    End Module
End Namespace
