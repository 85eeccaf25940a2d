' Plain data holder pairing a preset's display name with the text of its prompt.
Namespace MiniCAD.Forms

    Friend Class AIPromptPreset
        Public Property Name As String = ""
        Public Property PromptText As String = ""
    End Class
End Namespace
