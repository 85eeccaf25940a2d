Option Strict On
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

Namespace MiniCAD.Entities
''' <summary>
''' Serializable state for DYNAMIC blocks, persisted as XData on the block reference.
''' Captures the dynamic parameters and stretch actions so that the insertion can be
''' re-edited later.
''' Stretch targets are stored by handle and resolved to an EntityIndex relative to
''' BlockDefinition.Entities so subsequent stretches don't have to search.
''' </summary>
Public Class DynamicBlockState

    ''' <summary>XData string prefix used to detect dynamic-block XData records.</summary>
    Public Const DynamicXDataPrefix As String = "DYN:"

    ''' <summary>Max chars per XData chunk.</summary>
    Public Const XDataChunkLength As Integer = 200

    Public Property Parameters As List(Of DynLinearParameter) = New List(Of DynLinearParameter)
    Public Property StretchActions As List(Of DynStretchAction) = New List(Of DynStretchAction)
    Public Property Unsupported As List(Of String) = New List(Of String)

    ''' <summary>
    ''' Created once and shared by every serialize and deserialize call.
    ''' </summary>
    Private Shared ReadOnly _serializer As New XmlSerializer(GetType(DynamicBlockState))

    ''' <summary>Serialize to a compact XML string (no declaration, no namespaces).</summary>
    Public Function Serialize() As String
        Dim settings As New XmlWriterSettings() With {
            .Indent = False, .OmitXmlDeclaration = True, .NewLineHandling = NewLineHandling.Entitize
        }
        Dim sb As New StringBuilder()
        Using w As XmlWriter = XmlWriter.Create(sb, settings)
            ' Mapping the empty prefix to the empty namespace suppresses the xmlns attributes,
            ' which keeps the XData short.
            Dim ns As New XmlSerializerNamespaces() : ns.Add("", "")
            _serializer.Serialize(w, Me, ns)
        End Using
        Return sb.ToString()
    End Function

    Public Shared Function Deserialize(text As String) As DynamicBlockState
        ' Returns Nothing for blank or malformed text, so callers must handle a missing state.
        If String.IsNullOrWhiteSpace(text) Then Return Nothing
        Try
            Using r As New StringReader(text)
                Return CType(_serializer.Deserialize(r), DynamicBlockState)
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>Split serialized state into XData-compatible chunks (each starts with DynamicXDataPrefix).</summary>
    Public Function ToXDataChunks() As List(Of String)
        ' Base64 limits the chunk text to base64 characters. Example: 450 characters give chunks
        ' of 200, 200 and 50, each prefixed with "DYN:".
        Dim b64 = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Me.Serialize()))
        Dim result As New List(Of String)()
        For i = 0 To b64.Length - 1 Step XDataChunkLength
            result.Add(DynamicXDataPrefix & b64.Substring(i, Math.Min(XDataChunkLength, b64.Length - i)))
        Next
        Return result
    End Function

    ''' <summary>Reassemble a DynamicBlockState from XData chunks. Returns Nothing on parse failure.</summary>
    Public Shared Function FromXDataChunks(chunks As IEnumerable(Of String)) As DynamicBlockState
        Try
            ' The chunks must arrive in their original order. Any decode or parse failure yields
            ' Nothing rather than an exception.
            Dim b64 = String.Concat(chunks.Select(Function(c) If(c IsNot Nothing AndAlso c.StartsWith(DynamicXDataPrefix, StringComparison.Ordinal), c.Substring(DynamicXDataPrefix.Length), c))).Trim()
            If b64.Length = 0 Then Return Nothing
            Return Deserialize(System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(b64)))
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>Deep-copy via XML round-trip (simpler than a manual Clone chain).</summary>
    Public Function Clone() As DynamicBlockState
        ' Returns Nothing if the round trip fails.
        Return Deserialize(Serialize())
    End Function

    <System.Xml.Serialization.XmlIgnore>
    Public ReadOnly Property HasEditableParameters As Boolean
        Get
            Return Parameters.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Translates the entire DynamicBlockState (parameters and stretch actions) by the specified delta values.
    ''' </summary>
    Public Sub Translate(dx As Double, dy As Double)
        For Each p In Parameters
            p.BaseX += dx : p.BaseY += dy
            p.EndX += dx : p.EndY += dy
        Next
        For Each a In StretchActions
            ' Coordinates are stored as x,y pairs. A trailing unpaired value is skipped.
            For k = 0 To a.FramePoints.Count - 2 Step 2
                a.FramePoints(k) += dx
                a.FramePoints(k + 1) += dy
            Next
        Next
    End Sub

    ''' <summary>
    ''' Applies a stretch operation defined by a fence to all parameter points and frame points that lie inside it.
    ''' </summary>
    Public Sub Stretch(fence As StretchFence)
        For Each p In Parameters
            ' Base and end are tested separately. If both lie inside the fence the parameter is
            ' only translated; if just one does, its length changes.
            If fence.IsInside.Invoke(p.BaseX, p.BaseY) Then p.BaseX += fence.Dx : p.BaseY += fence.Dy
            If fence.IsInside.Invoke(p.EndX, p.EndY) Then p.EndX += fence.Dx : p.EndY += fence.Dy
        Next
        For Each a In StretchActions
            For k = 0 To a.FramePoints.Count - 2 Step 2
                If fence.IsInside.Invoke(a.FramePoints(k), a.FramePoints(k + 1)) Then
                    a.FramePoints(k) += fence.Dx
                    a.FramePoints(k + 1) += fence.Dy
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Read-only resolution pass: resolves the handle-based reference on each stretch target
    ''' to the current EntityIndex. Does NOT mutate the entity list.
    ''' </summary>
    Public Sub ResolveTargets(entities As List(Of EntityBase))
        For Each a In StretchActions
            For Each t In a.Targets
                ' Handles are compared case-insensitively, and the first match wins. Entities with
                ' an empty handle never match.
                Dim idx = entities.FindIndex(Function(e) (Not String.IsNullOrEmpty(e.Handle)) AndAlso String.Equals(e.Handle, t.Handle, StringComparison.OrdinalIgnoreCase))
                t.EntityIndex = idx
            Next
        Next
    End Sub

    ''' <summary>
    ''' Applies a new parameter value: moves the BASE and/or END point of the linear parameter
    ''' along the parameter's axis and stretches the targets and frame points of every
    ''' associated StretchAction accordingly. Parameters and frames are in local coordinates.
    ''' </summary>
    Public Sub ApplyValue(def As BlockDefinition, p As DynLinearParameter, newValue As Double)
        ' Compute the length change from the current BASE-END distance.
        ' BaseLocation = 1 (center): BASE and END move symmetrically.
        ' Only BASE-moving actions: BASE moves. Otherwise END moves.
        Dim oldValue = p.Value
        ' A zero-length parameter has no direction to divide by, and a non-positive target length
        ' is ignored, so the state is left untouched in both cases.
        If oldValue < 0.000000001 OrElse newValue <= 0 Then Exit Sub
        Dim deltaLen = newValue - oldValue
        If Math.Abs(deltaLen) < 0.000000001 Then Exit Sub

        ' unit direction (BASE -> END) in local coords.
        Dim unitX = (p.EndX - p.BaseX) / oldValue
        Dim unitY = (p.EndY - p.BaseY) / oldValue

        ' Stretch actions bound to this parameter.
        Dim baseMovers = StretchActions.Where(Function(a) a.ParamNodeId = p.NodeId).ToList()
        Dim hasBaseActions = baseMovers.Any(Function(a) a.MovesBasePoint)
        Dim hasEndActions = baseMovers.Any(Function(a) Not a.MovesBasePoint)

        Dim dBaseX As Double = 0, dBaseY As Double = 0, dEndX As Double = 0, dEndY As Double = 0
        ' Example: old value 10, new value 14 gives deltaLen 4, so BASE moves 2 back and END moves
        ' 2 forward along the axis. In every branch the new BASE-END distance equals newValue.
        If p.BaseLocation = 1 Then
            ' center, BASE and END scale symmetrically about the center.
            dBaseX = -unitX * deltaLen / 2 : dBaseY = -unitY * deltaLen / 2 : dEndX = unitX * deltaLen / 2 : dEndY = unitY * deltaLen / 2
        ElseIf hasBaseActions AndAlso Not hasEndActions Then
            ' Only BASE-movers -> BASE moves opposite to the parameter direction.
            dBaseX = -unitX * deltaLen : dBaseY = -unitY * deltaLen
        Else
            ' END-movers (or both) -> END moves along the parameter direction.
            dEndX = unitX * deltaLen : dEndY = unitY * deltaLen
        End If

        ' shift both action targets and frame points by the appropriate offset
        For Each a In baseMovers
            ' Each action moves by the offset of the point it is connected to, scaled by its
            ' multiplier. A multiplier of 0.5 with an END move of 4 shifts the targets by 2.
            Dim dxA = (If(a.MovesBasePoint, dBaseX, dEndX)) * a.DistanceMultiplier
            Dim dyA = (If(a.MovesBasePoint, dBaseY, dEndY)) * a.DistanceMultiplier
            If Not a.UsesX Then dxA = 0
            If Not a.UsesY Then dyA = 0
            ' When both offsets are zero, neither the targets nor the frame points of this action
            ' move.
            If dxA = 0 AndAlso dyA = 0 Then Continue For  ' nothing to move
            For Each t In a.Targets
                ' EntityIndex is -1 when ResolveTargets found no matching handle. Such targets,
                ' and indexes that are out of range, are skipped rather than thrown on.
                If t.EntityIndex >= 0 AndAlso t.EntityIndex < def.Entities.Count Then
                    StretchEntity(def.Entities(t.EntityIndex), t.Indexes, a, dxA, dyA)
                End If
            Next

            ' keep the action frame in sync with the moved geometry
            For kp = 0 To a.FramePoints.Count - 2 Step 2
                a.FramePoints(kp) += dxA
                a.FramePoints(kp + 1) += dyA
            Next
        Next
        ' Move parameter endpoints (so saved state and subsequent re-apply use the new param state).
        p.BaseX += dBaseX : p.BaseY += dBaseY : p.EndX += dEndX : p.EndY += dEndY

        ' Bump the entity list version so dependent caches are refreshed.
        def.EntityListVersion += 1
    End Sub

    ''' <summary>
    ''' Moves the parts of an entity selected by a stretch action: wire points inside the frame,
    ''' the listed polyline vertices or line endpoints, or otherwise the whole entity.
    ''' </summary>
    Private Shared Sub StretchEntity(ent As EntityBase, indexes As List(Of Integer), action As DynStretchAction, dx As Double, dy As Double)
        Dim wire As Wire3DEntity = TryCast(ent, Wire3DEntity)
        If wire IsNot Nothing Then
            ' For wires, the indexes list is ignored: the points to move are chosen by this
            ' action's frame.
            wire.StretchPoints(Function(x, y) action.IsInFrame(x, y), dx, dy)
            Exit Sub
        End If
        If indexes Is Nothing OrElse indexes.Count = 0 Then Exit Sub
        Dim pl = TryCast(ent, PolylineEntity)
        ' A polyline with a CircleCenter is not edited vertex by vertex. It falls through and is
        ' moved as a whole.
        If pl IsNot Nothing AndAlso Not pl.CircleCenter.HasValue Then
            ' Distinct keeps a vertex that is listed twice from being moved twice.
            For Each vi In indexes.Distinct()
                If vi >= 0 AndAlso vi < pl.Vertices.Count Then
                    Dim v = pl.Vertices(vi)
                    pl.SetVertex(vi, New PointF(CSng(v.X + dx), CSng(v.Y + dy)))
                End If
            Next
            Exit Sub
        End If
        Dim line = TryCast(ent, LineEntity)
        If line IsNot Nothing Then
            ' Index 0 means the start point and index 1 the end point. Any other index has no
            ' effect on a line.
            If indexes.Contains(0) Then line.StartPoint = New PointF(CSng(line.StartPoint.X + dx), CSng(line.StartPoint.Y + dy))
            If indexes.Contains(1) Then line.EndPoint = New PointF(CSng(line.EndPoint.X + dx), CSng(line.EndPoint.Y + dy))
            Exit Sub
        End If
        ent.Move(dx, dy)
    End Sub

End Class

Public Class DynLinearParameter
    Public Property Name As String = ""
    Public Property Label As String = ""
    Public Property Description As String = ""
    Public Property NodeId As Integer
    Public Property BaseX As Double
    Public Property BaseY As Double
    Public Property EndX As Double
    Public Property EndY As Double
    Public Property BaseLocation As Integer
    Public Property DefaultValue As Double
    Public Property Minimum As Double
    Public Property Maximum As Double
    Public Property Increment As Double

    Public Property ValueList As List(Of Double) = New List(Of Double)

    ''' <summary>Current value = length of BASE-END vector.</summary>
    <System.Xml.Serialization.XmlIgnore>
    Public ReadOnly Property Value As Double
        Get
            ' Example: BASE (0,0) and END (3,4) give a value of 5.
            Return Math.Sqrt((EndX - BaseX) ^ 2 + (EndY - BaseY) ^ 2)
        End Get
    End Property
End Class

Public Class DynStretchAction
    Public Property Name As String = ""
    Public Property ParamNodeId As Integer
    Public Property ConnNames As List(Of String) = New List(Of String)
    Public Property FramePoints As List(Of Double) = New List(Of Double)
    Public Property Targets As List(Of DynStretchTarget) = New List(Of DynStretchTarget)
    Public Property DistanceMultiplier As Double = 1.0
    Public Property AngleOffset As Double

    ''' <summary>
    ''' Determines whether the point (x, y) lies inside the frame defined by FramePoints.
    ''' Two vertices form a rectangle with 0.01 tolerance; otherwise the frame is a polygon,
    ''' and points within 0.01 of an edge count as inside.
    ''' </summary>
    Public Function IsInFrame(x As Double, y As Double) As Boolean
        ' Integer division drops a trailing unpaired coordinate.
        Dim n = FramePoints.Count \ 2   ' number of vertices stored as (x1,y1,x2,y2,...)
        If n < 2 Then Return False
        If n = 2 Then
            ' Example: corners (0,0) and (10,5) accept x from -0.01 to 10.01 and y from -0.01 to
            ' 5.01.
            Dim xMin As Double = Math.Min(FramePoints(0), FramePoints(2)) - 0.01
            Dim xMax As Double = Math.Max(FramePoints(0), FramePoints(2)) + 0.01
            Dim yMin As Double = Math.Min(FramePoints(1), FramePoints(3)) - 0.01
            Dim yMax As Double = Math.Max(FramePoints(1), FramePoints(3)) + 0.01
            Return x >= xMin AndAlso x <= xMax AndAlso y >= yMin AndAlso y <= yMax
        End If
        Dim inside As Boolean = False
        Dim j = n - 1
        For i = 0 To n - 1
            Dim xi = FramePoints(2 * i), yi = FramePoints(2 * i + 1)
            Dim xj = FramePoints(2 * j), yj = FramePoints(2 * j + 1)
            ' Points on or near an edge are accepted before the crossing test, so boundary points
            ' count as inside.
            If DistToSegment(x, y, xi, yi, xj, yj) <= 0.01 Then Return True
            ' Even-odd ray casting. The crossing test guarantees yi differs from yj, so the
            ' division cannot be by zero.
            If (yi > y) <> (yj > y) AndAlso x < (xj - xi) * (y - yi) / (yj - yi) + xi Then inside = Not inside
            j = i
        Next
        Return inside
    End Function

    Private Shared Function DistToSegment(px As Double, py As Double, ax As Double, ay As Double, bx As Double, by As Double) As Double
        Dim dx = bx - ax, dy = by - ay
        Dim lenSq = dx * dx + dy * dy
        ' A zero-length segment is treated as its start point. t is clamped to [0,1] so the
        ' nearest point stays on the segment.
        Dim t = If(lenSq = 0, 0, Math.Max(0, Math.Min(1, ((px - ax) * dx + (py - ay) * dy) / lenSq)))
        Dim ex = ax + t * dx - px, ey = ay + t * dy - py
        Return Math.Sqrt(ex * ex + ey * ey)
    End Function

    ''' <summary>True when any connection name refers to the BASE point.</summary>
    <System.Xml.Serialization.XmlIgnore>
    Public ReadOnly Property MovesBasePoint As Boolean
        Get
            ' A prefix test, so "BaseX" and "UpdatedBaseY" both count as BASE connections.
            Return ConnNames.Any(Function(n) n.StartsWith("Base", StringComparison.OrdinalIgnoreCase) OrElse n.StartsWith("UpdatedBase", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    ''' <summary>True when no connection names are set or any of them contains X.</summary>
    <System.Xml.Serialization.XmlIgnore>
    Public ReadOnly Property UsesX As Boolean
        Get
            ' The check is case-sensitive. An action with no connection names moves along both
            ' axes.
            Return ConnNames.Count = 0 OrElse ConnNames.Any(Function(n) n.IndexOf("X", StringComparison.Ordinal) >= 0)
        End Get
    End Property

    ''' <summary>True when no connection names are set or any of them contains Y.</summary>
    <System.Xml.Serialization.XmlIgnore>
    Public ReadOnly Property UsesY As Boolean
        Get
            Return ConnNames.Count = 0 OrElse ConnNames.Any(Function(n) n.IndexOf("Y", StringComparison.Ordinal) >= 0)
        End Get
    End Property

End Class

Public Class DynStretchTarget
    Public Property Handle As String = ""
    ''' <summary>
    ''' -1 marks a target that has not been resolved against the entity list.
    ''' </summary>
    Public Property EntityIndex As Integer = -1
    Public Property Indexes As List(Of Integer) = New List(Of Integer)
End Class
End Namespace
