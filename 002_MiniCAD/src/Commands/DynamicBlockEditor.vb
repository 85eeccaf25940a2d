Imports MiniCAD.DXF
Imports MiniCAD.Entities
Imports MiniCAD.Localization

Namespace MiniCAD.Commands

''' <summary>
''' Blocchi dinamici (parametri "Stretch"), funzioni condivise.
''' <br/>
''' • Importazione: prende lo stato che l'importatore DXF ha gia' letto
'''   (<c>DwgImporter.DynamicBlocks</c>).
''' • Editor (menu contestuale): il dialogo e' <see cref="Drawing.DynamicBlockDialog"/>;
'''   qui si salvano i valori e si applicano su una copia della definizione.
''' </summary>
Public Module DynamicBlockEditor

    ''' <summary>
    ''' Tolerance for ValuesDiffer: a value that moves by no more than 0.000001 counts as unchanged,
    ''' so no undo point or new definition is created for it.
    ''' </summary>
    Private Const EPS As Double = 0.000001

#Region "Importazione automatica"

    ''' <summary>
    ''' Prepara (e restituisce) il blocco dinamico da applicare a una definizione
    ''' importata, leggendolo dallo stato salvato dall'importatore e spostandolo
    ''' degli offset indicati.
    ''' </summary>
    Public Function PrepareInsertedBlock(importer As DwgImporter, def As BlockDefinition,
                                          Optional offsetX As Double = 0,
                                          Optional offsetY As Double = 0) As DynamicBlockState
        Return TakeImportedState(importer, def, offsetX, offsetY)
    End Function

    ''' <summary>
    ''' Variante 3D: dopo aver preso il blocco dinamico importato applica alla
    ''' definizione i valori dei parametri con lo stesso nome del blocco 2D
    ''' corrispondente. I parametri 3D senza controparte 2D mantengono il valore
    ''' predefinito. Restituisce lo stato da applicare alla definizione 3D.
    ''' </summary>
    Public Function Prepare3DBlock(importer As DwgImporter, def As BlockDefinition,
                                   br2D As BlockReference,
                                   offsetX As Double, offsetY As Double) As DynamicBlockState
        Dim st = TakeImportedState(importer, def, offsetX, offsetY)
        If st Is Nothing Then Return Nothing
        ' Parameters are matched to the 2D block by name, ignoring case. Any 3D parameter with no
        ' 2D match, or all of them when br2D or its state is Nothing, keeps its own current value.
        ApplyValues(def, st, FillDefaults(st, ProposedValues(br2D?.DynamicState, st)))
        Return st
    End Function

#End Region

#Region "Editor"

    ''' <summary>
    ''' Apre il dialogo di editing per un riferimento (menu contestuale).
    ''' Applica i valori e lo "stretch" su QUESTO riferimento; se esiste il blocco
    ''' corrispondente della coppia 2D/3D, apre un secondo dialogo con i valori
    ''' proposti per applicarli anche a quello. Restituisce True se qualcosa
    ''' e' stato cambiato.
    ''' </summary>
    Public Function EditReference(doc As Drawing.DrawingDocument, br As BlockReference,
                                  owner As IWin32Window) As Boolean
        If br Is Nothing OrElse br.DynamicState Is Nothing OrElse br.Definition Is Nothing Then _
            Return False

        ' The dialog works on a clone, so Cancel or an unchanged result leaves the reference's
        ' live state untouched.
        Dim state = br.DynamicState.Clone()
        If state Is Nothing Then Return False

        Dim values As List(Of Double)
        Using dlg As New Drawing.DynamicBlockDialog(br.BlockName, state, Nothing, Nothing)
            If dlg.ShowDialog(owner) <> DialogResult.OK Then Return False
            values = dlg.Values
        End Using
        ' Edits within EPS return False before SaveUndoState, so a no-op edit leaves no empty undo
        ' step.
        If Not ValuesDiffer(state, values) Then Return False

        ' Un solo punto di annullamento, anche per l'eventuale blocco corrispondente.
        doc.SaveUndoState()

        ' Stato corrente del riferimento aggiornato con i nuovi valori.
        ApplyToReference(doc, br, state, values)

        ' Blocco corrispondente: dialogo con i valori proposti dal riferimento appena
        ' modificato. Senza OK o senza cambiamenti resta intatto.
        Dim twin = Populate3DBlocksCommand.FindCounterpart(doc, br)
        If twin IsNot Nothing AndAlso twin.DynamicState IsNot Nothing AndAlso twin.Definition IsNot Nothing Then
            Dim tState = twin.DynamicState.Clone()
            ' br.DynamicState is already the new state assigned by ApplyToReference, so the
            ' proposals carry the values just entered, not the old ones.
            Dim tValues = ProposedValues(br.DynamicState, tState)
            ' The second dialog opens only if at least one twin parameter has a name that matches
            ' one in br.
            If tState IsNot Nothing AndAlso tValues.Any(Function(v) Not Double.IsNaN(v)) Then
                Using d As New Drawing.DynamicBlockDialog(twin.BlockName, tState, tValues,
                             Loc.T("DynamicBlock_IntroTwin", twin.BlockName))
                    If d.ShowDialog(owner) = DialogResult.OK AndAlso ValuesDiffer(tState, d.Values) Then
                        ApplyToReference(doc, twin, tState, d.Values)
                    End If
                End Using
            End If
        End If

        doc.IsModified = True
        Return True
    End Function

#End Region

#Region "Utility condivise"

    ''' <summary>Prende lo stato salvato dall'importatore per il "*Model_Space";
    ''' lo clona, lo sposta di <paramref name="offsetX"/>/<paramref name="offsetY"/>
    ''' e lo collega agli elementi della definizione.</summary>
    Private Function TakeImportedState(importer As DwgImporter, def As BlockDefinition,
                                        offsetX As Double, offsetY As Double) As DynamicBlockState
        Dim src As DynamicBlockState = Nothing
        ' Only the "*Model_Space" entry is read, whatever def is passed. A missing entry or one
        ' without editable parameters gives Nothing.
        If importer Is Nothing OrElse Not importer.DynamicBlocks.TryGetValue("*Model_Space", src) _
           OrElse src Is Nothing OrElse Not src.HasEditableParameters Then Return Nothing
        Dim ns = src.Clone()
        ' A zero offset on both axes skips the translation.
        If offsetX <> 0 OrElse offsetY <> 0 Then ns.Translate(offsetX, offsetY)
        ns.ResolveTargets(def.Entities)
        Return ns
    End Function

    Private Function ProposedValues(source As DynamicBlockState, target As DynamicBlockState) As List(Of Double)
        Dim res As New List(Of Double)()
        For Each tp In target.Parameters
            ' The first parameter with the same name wins when names repeat. A Nothing source
            ' yields NaN for every entry.
            Dim q = source?.Parameters.FirstOrDefault(Function(w) String.Equals(w.Name, tp.Name, StringComparison.OrdinalIgnoreCase))
            ' NaN marks "no counterpart". The list always has one entry per target parameter, in
            ' the same order, because callers pair by index.
            res.Add(If(q?.Value, Double.NaN))
        Next
        Return res
    End Function

    Private Function FillDefaults(state As DynamicBlockState, proposed As List(Of Double)) As List(Of Double)
        Dim res As New List(Of Double)()
        For i As Integer = 0 To state.Parameters.Count - 1
            ' Example: proposed [5, NaN] with current values [2, 3] gives [5, 3]. Indices past the
            ' end of proposed also keep the current value.
            res.Add(If(i < proposed.Count AndAlso Not Double.IsNaN(proposed(i)), proposed(i), state.Parameters(i).Value))
        Next
        Return res
    End Function

    Private Function ValuesDiffer(state As DynamicBlockState, values As List(Of Double)) As Boolean
        ' Only the overlapping indices are compared, so an empty values list reports no change.
        For i As Integer = 0 To Math.Min(values.Count, state.Parameters.Count) - 1
            If Math.Abs(state.Parameters(i).Value - values(i)) > EPS Then Return True
        Next
        Return False
    End Function

    ''' <summary>Riscrive i valori del riferimento: li applica a una COPIA propria
    ''' della definizione (cosi' le modifiche non passano agli altri riferimenti che
    ''' condividono quella stessa definizione) e assegna il nuovo stato.</summary>
    Private Sub ApplyToReference(doc As Drawing.DrawingDocument, br As BlockReference,
                                  newState As DynamicBlockState, values As List(Of Double))
        ' Every applied edit makes a new definition. The previous one stays in doc.Blocks.
        Dim newDef = CopyDefinition(br.Definition, br.BlockName)
        ApplyValues(newDef, newState, values)
        AdoptDefinition(doc, br, newDef)
        br.DynamicState = newState
    End Sub

    ''' <summary>Registra la nuova definizione con un nome libero derivato da quello
    ''' del riferimento (senza il suffisso numerico) e la collega al riferimento;
    ''' aggiorna anche il primo attributo se conteneva il vecchio nome.</summary>
    Public Sub AdoptDefinition(doc As Drawing.DrawingDocument, br As BlockReference,
                                newDef As BlockDefinition)
        Dim oldName = br.BlockName
        ' The name is chosen before AddBlock, while doc.Blocks does not yet hold the copy.
        newDef.Name = UniqueName(doc, oldName)
        doc.AddBlock(newDef)
        If br.Attributes IsNot Nothing AndAlso br.Attributes.Length > 0 Then
            ' Only the first attribute is renamed, and only when it equals the old block name,
            ' ignoring case. A Nothing attribute is compared as "".
            If String.Equals(If(br.Attributes(0), ""), oldName, StringComparison.OrdinalIgnoreCase) Then
                br.Attributes(0) = newDef.Name
            End If
        End If
        br.BlockName = newDef.Name
        br.Definition = newDef
    End Sub

    ''' <summary>Scrive i primi <paramref name="values"/>.Count parametri di
    ''' <paramref name="state"/> su <paramref name="def"/>.</summary>
    Private Sub ApplyValues(def As BlockDefinition, state As DynamicBlockState,
                             values As List(Of Double))
        For i As Integer = 0 To Math.Min(values.Count, state.Parameters.Count) - 1
            state.ApplyValue(def, state.Parameters(i), values(i))
        Next
    End Sub

    Private Function CopyDefinition(src As BlockDefinition, name As String) As BlockDefinition
        Dim def As New BlockDefinition(name) With {.BasePoint = src.BasePoint, .Description = src.Description}
        For Each ent In src.Entities
            def.AddEntity(ent.Clone())
        Next
        Return def
    End Function

    ''' <summary>Nome libero per una nuova definizione di <paramref name="current"/>:
    ''' la versione senza il suffisso numerico (se presente), poi _1, _2, ...</summary>
    Private Function UniqueName(doc As Drawing.DrawingDocument, current As String) As String
        ' Example: "Door_3" loses its suffix, then "Door_1" is tried, then "Door_2", and so on.
        ' The bare base name is never returned, and a Nothing name gives "_1", "_2", ...
        Dim baseName = System.Text.RegularExpressions.Regex.Replace(If(current, ""), "_\d+$", "")
        Dim i As Integer = 1
        Dim candidate = baseName & "_" & i.ToString()
        Do While doc.Blocks.ContainsKey(candidate)
            i += 1
            candidate = baseName & "_" & i.ToString()
        Loop
        Return candidate
    End Function

#End Region

End Module

End Namespace
