' Holds named layer-visibility presets and stores them as a JSON list in the application settings.
' Load reads the stored JSON and falls back to Defaults when it is blank, unreadable or
' deserializes to null; Save writes the whole list back. Each LayerPreset's Apply sets the
' IsVisible flag of the layers passed in, and Clone gives an independent copy for editing.
Imports MiniCAD.Localization
Imports Newtonsoft.Json

Namespace MiniCAD.Drawing
    Public Class LayerPreset
        Public Property Name As String = ""
        Public Property LayersOn As New List(Of String)
        Public Property LayersOff As New List(Of String)
        Public Property OthersOff As Boolean = False

        ''' <summary>
        ''' LayersOn is checked first, so a name in both lists ends up visible. A layer in neither
        ''' list keeps its current visibility unless OthersOff is set, and then it is hidden: with
        ''' LayersOn {"Layout"} and OthersOff True, layers Layout and Foo end up shown and hidden.
        ''' </summary>
        Public Sub Apply(layers As Dictionary(Of String, LayerInfo))
            For Each layer In layers.Values
                If Contains(LayersOn, layer.Name) Then
                    layer.IsVisible = True
                ElseIf OthersOff OrElse Contains(LayersOff, layer.Name) Then
                    layer.IsVisible = False
                End If
            Next
        End Sub

        ''' <summary>
        ''' Names match without regard to case, so "quote" matches "Quote".
        ''' </summary>
        Private Shared Function Contains(list As List(Of String), name As String) As Boolean
            Return list.Exists(Function(n) n.Equals(name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' The lists are copied, so adding or removing names on the clone leaves this preset's
        ''' lists untouched.
        ''' </summary>
        Public Function Clone() As LayerPreset
            Return New LayerPreset With {
                .Name = Me.Name,
                .LayersOn = New List(Of String)(Me.LayersOn),
                .LayersOff = New List(Of String)(Me.LayersOff),
                .OthersOff = Me.OthersOff
            }
        End Function
    End Class

    Public Module LayerPresets
        Public Function Load() As List(Of LayerPreset)
            Dim json = AppSettings.LayerPresetsJson
            If Not String.IsNullOrWhiteSpace(json) Then
                ' Any deserialization error is swallowed and handled the same way as missing
                ' settings.
                Try
                    Dim loaded = JsonConvert.DeserializeObject(Of List(Of LayerPreset))(json)
                    If loaded IsNot Nothing Then Return loaded
                Catch
                End Try
            End If
            Return Defaults()
        End Function

        Public Sub Save(list As List(Of LayerPreset))
            AppSettings.SaveLayerPresetsJson(JsonConvert.SerializeObject(list))
        End Sub

        ''' <summary>
        ''' Builds a fresh list on every call, with the preset names localized at the time of the
        ''' call.
        ''' </summary>
        Public Function Defaults() As List(Of LayerPreset)
            Return New List(Of LayerPreset) From {
                New LayerPreset With {
                    .Name = Loc.T("MainForm_LayerMgr_BtnLayout"),
                    .LayersOn = New List(Of String) From {"Layout", "2D-Wire", "10", "Quote"},
                    .OthersOff = True
                },
                New LayerPreset With {
                    .Name = Loc.T("LayerPresets_Name3D"),
                    .LayersOn = New List(Of String) From {"Layout", "3D-Wire", "10", "Quote"},
                    .OthersOff = True
                },
                New LayerPreset With {
                    .Name = Loc.T("MainForm_LayerMgr_BtnElectrical"),
                    .LayersOn = New List(Of String) From {"Elettrico", "Quote"},
                    .LayersOff = New List(Of String) From {"Idraulico", "Gas"}
                },
                New LayerPreset With {
                    .Name = Loc.T("MainForm_LayerMgr_BtnHydraulicGas"),
                    .LayersOn = New List(Of String) From {"Idraulico", "Gas", "Quote"},
                    .LayersOff = New List(Of String) From {"Elettrico"}
                },
                New LayerPreset With {
                    .Name = Loc.T("MainForm_LayerMgr_BtnAllSystems"),
                    .LayersOn = New List(Of String) From {"Elettrico", "Idraulico", "Gas", "Quote"}
                }
            }
        End Function
    End Module
End Namespace
