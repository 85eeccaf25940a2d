' Defines immutable material records for solid 3D rendering and a fixed catalogue of them. Each
' preset pairs a display name with a base colour and two lighting values, Specular and Shininess.
' The module creates every preset once as a read-only field and gathers them in the All array, in
' display order.
Namespace MiniCAD.Drawing
    ''' <summary>
    ''' Materiale per render solido 3D:
    ''' nome, colore, Specular e Shininess.
    ''' </summary>
    Public Structure MaterialPreset
        ''' <summary>
        ''' The fields are ReadOnly, so they are assigned only in the constructor and a preset
        ''' cannot change after it is created.
        ''' </summary>
        Public ReadOnly Name As String
        Public ReadOnly Col As Color
        ''' <summary>
        ''' Across the catalogue, Specular runs from 0.0 (Rubber) to 0.75 (Glass), and Shininess
        ''' runs from 1 to 90.
        ''' </summary>
        Public ReadOnly Specular As Double
        Public ReadOnly Shininess As Double

        Public Sub New(ByVal name As String, ByVal col As Color,
                        ByVal specular As Double, ByVal shininess As Double)
            ' The Me. qualifier is required because Visual Basic names are case-insensitive, so
            ' the parameters hide the fields of the same name.
            Me.Name = name : Me.Col = col
            Me.Specular = specular : Me.Shininess = shininess
        End Sub

        ''' <summary>
        ''' Returning Name means any text taken from ToString shows the readable material name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Structure

    ''' <summary>
    ''' Materiali predefiniti con colore,
    ''' Specular e Shininess.
    ''' </summary>
    Public Module MaterialPresets

        ' ── Metalli & lucidi ─────────────────────────────────────────────────
        Public ReadOnly StainlessSteel As New MaterialPreset(
        "Acciaio inox", Color.FromArgb(196, 199, 201), 0.55, 48)

        Public ReadOnly Aluminum As New MaterialPreset(
            "Alluminio", Color.FromArgb(210, 210, 214), 0.45, 36)

        ''' <summary>
        ''' Glass has the highest Specular and Shininess of all the presets.
        ''' </summary>
        Public ReadOnly Glass As New MaterialPreset(
            "Vetro", Color.FromArgb(215, 230, 235), 0.75, 90)

        ' ── Legno ────────────────────────────────────────────────────────────
        Public ReadOnly LightWood As New MaterialPreset(
            "Legno chiaro", Color.FromArgb(196, 160, 110), 0.12, 12)

        Public ReadOnly DarkWood As New MaterialPreset(
            "Legno scuro", Color.FromArgb(92, 64, 42), 0.12, 12)

        ' ── Opachi colorati ──────────────────────────────────────────────────
        Public ReadOnly WhiteLaminate As New MaterialPreset(
            "Laminato bianco", Color.FromArgb(240, 240, 238), 0.3, 24)

        Public ReadOnly BlackLaminate As New MaterialPreset(
            "Laminato nero", Color.FromArgb(35, 35, 38), 0.35, 28)

        Public ReadOnly Plastic As New MaterialPreset(
            "Plastica", Color.FromArgb(200, 60, 50), 0.25, 20)

        ''' <summary>
        ''' Rubber is the only preset with zero Specular.
        ''' </summary>
        Public ReadOnly Rubber As New MaterialPreset(
            "Gomma/opaco", Color.FromArgb(50, 50, 55), 0.0, 1)

        ''' <summary>Lista completa nell'ordine di visualizzazione consigliato.</summary>
        Public ReadOnly All As MaterialPreset() = {
        StainlessSteel,
        Aluminum,
        Glass,
        LightWood,
        DarkWood,
        WhiteLaminate,
        BlackLaminate,
        Plastic,
        Rubber
    }

    End Module
End Namespace
