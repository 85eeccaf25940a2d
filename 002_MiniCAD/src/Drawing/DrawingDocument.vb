Imports System.Drawing
Imports MiniCAD.Entities

Namespace MiniCAD.Drawing
Public Class DrawingDocument
    Public Property Entities As New List(Of EntityBase)
    ' Blocks e Layers usano comparer case-insensitive (stesso comportamento del Document VB).
    Public Property Blocks As New Dictionary(Of String, MiniCAD.Entities.BlockDefinition)(StringComparer.OrdinalIgnoreCase)
    Public Property Layers As New Dictionary(Of String, LayerInfo)(StringComparer.OrdinalIgnoreCase)
    Public Property CurrentLayer As String = "Layout"
    Public Property CurrentColor As Color = Color.White
    Public Property CurrentLineType As String = "CONTINUOUS"
    Public Property CurrentLineWeight As Double = 0.25
    Public Property CurrentElevation As Double = 0.0
    Public Property Units As DrawingUnits = DrawingUnits.Centimeters
    Public Property DrawingScale As Double = 1.0
    Public Property FileName As String = ""
    Public Property IsModified As Boolean = False
    Public Property InsertionBase As PointF = PointF.Empty

    ' Versione della lista entità: incrementata ad ogni aggiunta/rimozione.
    ' Usata da GetBoundingBox come chiave di cache.
    Public Property EntityListVersion As Integer = 0

    Private _handleCounter As Integer = 1

    ' Cache per GetBoundingBox(): invalidata quando cambia EntityListVersion
    Private _bbCacheVer As Integer = -1
    Private _bbCache As RectangleF? = Nothing

    ' ── UNDO / REDO ──────────────────────────────────────────────────────────
    ' Stack di snapshot: ogni entry è una copia profonda delle entità prima
    ' della modifica. Il chiamante deve chiamare SaveUndoState() PRIMA di
    ' qualsiasi operazione distruttiva (spostamento, cancellazione, creazione).
    ' Le coppie vertice-triangolo dei pannelli traslano insieme automaticamente
    ' perché ogni entità viene clonata al suo stato attuale prima di modificare.
    Private ReadOnly _undoStack As New Stack(Of List(Of EntityBase))
    Private ReadOnly _redoStack As New Stack(Of List(Of EntityBase))
    Private Const MaxUndoLevels As Integer = 50

    Public ReadOnly Property CanUndo As Boolean
        Get
            Return _undoStack.Count > 0
        End Get
    End Property
    Public ReadOnly Property CanRedo As Boolean
        Get
            Return _redoStack.Count > 0
        End Get
    End Property

    ''' <summary>Salva uno snapshot delle entità attuali nell'undo stack.
    ''' Chiamare PRIMA di un’operazione “distruttiva” (move/delete/fine-comando).</summary>
    Public Sub SaveUndoState()
        ' The snapshot holds the state before the edit. Pushing it clears redo, so a new edit
        ' after an undo drops the redo branch.
        _undoStack.Push(CloneEntities(Me.Entities))
        _redoStack.Clear()
        ' Limita la profondità
        If _undoStack.Count > MaxUndoLevels Then
            ' ToArray returns the newest snapshot first. Re-pushing from the second-to-last index
            ' down to 0 drops only the oldest and keeps the order. With 51 entries, 50 are kept.
            Dim old = _undoStack.ToArray()
            _undoStack.Clear()
            ' Reinserisce gli ultimi (MaxUndoLevels-1) in ordine
            For k = old.Length - 2 To 0 Step -1
                _undoStack.Push(old(k))
            Next
        End If
    End Sub

    ''' <summary>Rimuove l'ultimo snapshot dall'undo stack senza ripristinarlo.</summary>
    Public Sub DiscardLastUndoState()
        If _undoStack.Count > 0 Then _undoStack.Pop()
    End Sub

    ''' <summary>Ripristina lo stato precedente. Salva lo stato corrente in redo.</summary>
    Public Function Undo() As Boolean
        If _undoStack.Count = 0 Then Return False
        ' The live state is cloned before the pop so that Redo can return to it. The popped
        ' snapshot becomes the live list itself.
        _redoStack.Push(CloneEntities(Me.Entities))
        Me.Entities = _undoStack.Pop()
        AfterUndoRedoRestore()
        Return True
    End Function

    ''' <summary>Annulla l'ultimo undo. Salva lo stato corrente in undo.</summary>
    Public Function Redo() As Boolean
        If _redoStack.Count = 0 Then Return False
        _undoStack.Push(CloneEntities(Me.Entities))
        Me.Entities = _redoStack.Pop()
        AfterUndoRedoRestore()
        Return True
    End Function

    Private Sub AfterUndoRedoRestore()
        ' Restored entities always start unselected.
        For Each e In Me.Entities : e.IsSelected = False : Next
        ' Points every BlockReference at the definition currently stored in Blocks under its name.
        ResolveBlocks()
        IsModified = True
        ' The whole list was replaced, so the version bump is what invalidates the cached bounding
        ' box.
        EntityListVersion += 1
    End Sub

    Private Shared Function CloneEntities(src As List(Of EntityBase)) As List(Of EntityBase)
        Dim result As New List(Of EntityBase)(src.Count)
        ' Each entry is the entity's Clone() in a new list, so adding to or removing from the live
        ' list does not change a snapshot's membership.
        For Each e In src : result.Add(e.Clone()) : Next
        Return result
    End Function

    Public Sub New()
        InitDefaultLayers()
        ' Both space blocks exist after construction and after Clear.
        Dim ms As New MiniCAD.Entities.BlockDefinition("*Model_Space")
        Blocks("*Model_Space") = ms
        Blocks("*Paper_Space") = New MiniCAD.Entities.BlockDefinition("*Paper_Space")
    End Sub

    Private Sub InitDefaultLayers()
        ' Layer "0": creato e disattivato alla prima apertura
        ' (lo stile nativo lo nasconde in Layer Manager).
        ' Accessibile dal comando _ADDLAYER.
        Layers("0") = New LayerInfo("0") With {.IsVisible = False, .Color = Color.White}
        Layers("Layout") = New LayerInfo("Layout") With {.IsVisible = True, .Color = Color.Yellow}
        Layers("Quote") = New LayerInfo("Quote") With {.IsVisible = True, .Color = Color.LightCyan}
        Layers("Elettrico") = New LayerInfo("Elettrico") With {.IsVisible = False, .Color = Color.Red}
        Layers("Idraulico") = New LayerInfo("Idraulico") With {.IsVisible = False, .Color = Color.DodgerBlue}
        Layers("Gas") = New LayerInfo("Gas") With {.IsVisible = False, .Color = Color.Orange}
        Layers("Scarico") = New LayerInfo("Scarico") With {.IsVisible = False, .Color = Color.Cyan}
        Layers("2D-Wire") = New LayerInfo("2D-Wire") With {.IsVisible = True, .Color = Color.LimeGreen}
        Layers("3D-Wire") = New LayerInfo("3D-Wire") With {.IsVisible = False, .Color = Color.MediumPurple}
        Layers("Wall-2D") = New LayerInfo("Wall-2D") With {.IsVisible = True, .Color = Color.SandyBrown}
        Layers("Wall-3D") = New LayerInfo("Wall-3D") With {.IsVisible = False, .Color = Color.Peru}
        Layers("Locali") = New LayerInfo("Locali") With {.IsVisible = False, .Color = Color.Magenta}
        CurrentLayer = "Layout"
    End Sub

    ''' <summary>
    ''' Handles are the counter in uppercase hex, starting at 1: 1 gives "1", 10 gives "A", 255
    ''' gives "FF".
    ''' </summary>
    Public Function NewHandle() As String
        ' Usa hex (coerente con il sistema documento VB e Visual CAD)
        Dim h = _handleCounter.ToString("X")
        _handleCounter += 1
        Return h
    End Function

    ''' <summary>Sincronizza _handleCounter con il massimo handle già assegnato.</summary>
    Public Sub ResyncHandleCounter()
        ' The counter starts from its own value, so a resync never moves it backward.
        Dim maxVal = _handleCounter - 1
        Dim tryParse = Sub(hs As String)
                           Dim v As Integer
                           ' Empty or non-hex handles are skipped.
                           If Not String.IsNullOrEmpty(hs) AndAlso
                              Integer.TryParse(hs, Globalization.NumberStyles.HexNumber,
                                               Globalization.CultureInfo.InvariantCulture, v) Then
                               maxVal = Math.Max(maxVal, v)
                           End If
                       End Sub
        For Each e In Me.Entities : tryParse(e.Handle) : Next
        For Each bd In Blocks.Values
            ' Block contents are scanned too, so a handle already used inside a block is not
            ' issued again.
            For Each e In bd.Entities : tryParse(e.Handle) : Next
        Next
        _handleCounter = maxVal + 1
    End Sub

    Public Sub AddEntity(e As EntityBase)
        ' Assicura campi documento coerenti prima dell'aggiunta
        If String.IsNullOrEmpty(e.Handle) Then e.Handle = NewHandle()
        If String.IsNullOrEmpty(e.Layer) Then e.Layer = CurrentLayer
        ' White is treated as "no color set". An entity that is explicitly white takes
        ' CurrentColor whenever CurrentColor is not white.
        If e.EntityColor = Color.White AndAlso CurrentColor <> Color.White Then
            e.EntityColor = CurrentColor
        End If
        ' Applica elevazione corrente (la Z delle entità)
        ApplyCurrentElevation(e)
        Me.Entities.Add(e)
        IsModified = True
        EntityListVersion += 1
    End Sub

    Private Sub ApplyCurrentElevation(e As EntityBase)
        ' Se CurrentElevation è 0 non alteriamo nulla (disegno 2D classico)
        If CurrentElevation = 0.0 Then Return
        ' Imposta Z sui vertici a descrizione parametrica per entità che la supportano
        Select Case True
            Case TypeOf e Is LineEntity
                Dim ln = DirectCast(e, LineEntity)
                ln.StartZ = CurrentElevation
                ln.EndZ = CurrentElevation
            Case TypeOf e Is CircleEntity
                DirectCast(e, CircleEntity).CenterZ = CurrentElevation
            Case TypeOf e Is ArcEntity
                DirectCast(e, ArcEntity).CenterZ = CurrentElevation
            Case TypeOf e Is EllipseEntity
                DirectCast(e, EllipseEntity).CenterZ = CurrentElevation
            Case TypeOf e Is PointEntity
                DirectCast(e, PointEntity).LocationZ = CurrentElevation
            Case TypeOf e Is BlockReference
                DirectCast(e, BlockReference).InsertionZ = CurrentElevation
                ' TextEntity: InsertionPoint è 2D in .NET → nessuna Z
        End Select
    End Sub

    Public Sub RemoveEntity(e As EntityBase)
        ' Only the first occurrence is removed. The version is bumped even when e was not in the
        ' list.
        Me.Entities.Remove(e)
        IsModified = True
        EntityListVersion += 1
    End Sub

    ''' <summary>Rimuove più entità in singola O(n).</summary>
    Public Sub RemoveEntities(ents As IEnumerable(Of EntityBase))
        ' The hash set keeps each lookup cheap, so removing k of n entities costs O(n) rather than
        ' O(n·k). Empty input leaves IsModified and the version unchanged.
        Dim toRemove As New HashSet(Of EntityBase)(ents)
        If toRemove.Count = 0 Then Return
        Me.Entities.RemoveAll(Function(e) toRemove.Contains(e))
        IsModified = True
        EntityListVersion += 1
    End Sub

    Public Function FindByHandle(handle As String) As EntityBase
        ' Only top-level entities are searched. The result is Nothing when no handle matches.
        Return Me.Entities.FirstOrDefault(Function(e) e.Handle = handle)
    End Function

    Public Sub EnsureLayer(name As String)
        ' The dictionary is case-insensitive, so "layout" reuses the "Layout" layer.
        If Not Layers.ContainsKey(name) Then Layers(name) = New LayerInfo(name)
    End Sub

    Public Function AddLayer(name As String) As LayerInfo
        EnsureLayer(name)
        Return Layers(name)
    End Function


    Public Sub AddBlock(block As MiniCAD.Entities.BlockDefinition)
        ' Gli handle interni al blocco non devono coincidere con handle del doc.
        ' Li inizializziamo vuoti; si assegneranno al primo BLOCKREF/INSERT.
        For Each be In block.Entities : be.Handle = "" : Next
        ' References already linked keep their old Definition until ResolveBlocks runs.
        Blocks(block.Name) = block   ' sovrascrive senza errore se già esiste
    End Sub


    ''' <summary>
    ''' Returns the number of references linked. A reference whose name is not in Blocks keeps
    ''' whatever Definition it had.
    ''' </summary>
    Public Function ResolveBlocks() As Integer
        Dim resolved As Integer = 0
        For Each e In Me.Entities
            If TypeOf e Is BlockReference Then
                Dim bref = DirectCast(e, BlockReference)
                If Blocks.ContainsKey(bref.BlockName) Then
                    bref.Definition = Blocks(bref.BlockName)
                    resolved += 1
                End If
            End If
        Next
        ' References nested inside block definitions are linked as well.
        For Each bd In Me.Blocks.Values
            For Each e In bd.Entities
                If TypeOf e Is BlockReference Then
                    Dim bref = DirectCast(e, BlockReference)
                    If Blocks.ContainsKey(bref.BlockName) Then
                        bref.Definition = Blocks(bref.BlockName)
                        resolved += 1
                    End If
                End If
            Next
        Next
        Return resolved
    End Function

    Public Function GetBoundingBox() As RectangleF?
        ' Ritorna la bounding box con cache: ricalcola solo quando EntityListVersion cambia.
        If _bbCacheVer = EntityListVersion Then Return _bbCache
        Dim bb As RectangleF? = Nothing
        For Each e In Me.Entities
            bb = EntityBase.UnionBounds(bb, e.GetBoundingBox())
        Next
        _bbCache = bb
        _bbCacheVer = EntityListVersion
        Return bb
    End Function

    Public Function GetZRange() As (zMin As Double, zMax As Double)?
        ' These are sentinels: any real Z replaces them. found tells "no entity has a Z" apart
        ' from a real range.
        Dim gMin = Double.MaxValue : Dim gMax = Double.MinValue : Dim found = False
        For Each e In Me.Entities
            Dim r = e.GetZRange()
            If r IsNot Nothing Then
                found = True : gMin = Math.Min(gMin, r.Value.Item1) : gMax = Math.Max(gMax, r.Value.Item2)
            End If
        Next
        If Not found Then Return Nothing
        Return (gMin, gMax)
    End Function

    Public Function GetEntitiesInRect(worldRect As RectangleF) As List(Of EntityBase)
        Dim result As New List(Of EntityBase)
        For Each e In Me.Entities
            Dim bb = e.GetBoundingBox()
            ' Only entities lying wholly inside worldRect are picked. An entity without bounds is
            ' never picked.
            If bb.HasValue AndAlso worldRect.Contains(bb.Value) Then result.Add(e)
        Next
        Return result
    End Function

    Public Sub Clear()
        Me.Entities.Clear()
        Blocks.Clear()
        Layers.Clear()
        InitDefaultLayers()
        Blocks("*Model_Space") = New MiniCAD.Entities.BlockDefinition("*Model_Space")
        Blocks("*Paper_Space") = New MiniCAD.Entities.BlockDefinition("*Paper_Space")
        CurrentColor = Color.White
        ' Restarting at 1 cannot collide, because every entity and block was just removed.
        _handleCounter = 1
        IsModified = False
        FileName = ""
        ' The version is incremented, not reset, so a box cached before Clear can never match
        ' again.
        EntityListVersion += 1
        ' Svuota stack undo/redo
        _undoStack.Clear()
        _redoStack.Clear()
    End Sub
End Class
End Namespace
