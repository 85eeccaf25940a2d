' Links a drawing to an offer through a small text file beside it, with the same name and the
' extension ".offerta". The first line holds the offer index and the second the offer name. Save
' writes it, TryLoad reads it back, and both locate it through SidecarPath.
Imports System.IO

Namespace MiniCAD.Commands
    Friend Module OffertaLink
        Public Function SidecarPath(drawingFileName As String) As String
            If String.IsNullOrWhiteSpace(drawingFileName) Then Return ""
            ' "Pianta.dwg" becomes "Pianta.offerta" in the same folder; a blank name gives "" and
            ' both callers then do nothing.
            Return Path.ChangeExtension(drawingFileName, ".offerta")
        End Function

        Public Sub Save(drawingFileName As String, offerIdx As Integer, offerName As String)
            Dim filePath = SidecarPath(drawingFileName)
            If String.IsNullOrEmpty(filePath) Then Return
            File.WriteAllLines(filePath, {offerIdx.ToString(), If(offerName, "")})
        End Sub

        Public Function TryLoad(drawingFileName As String, ByRef offerIdx As Integer, ByRef offerName As String) As Boolean
            offerIdx = 0
            offerName = ""
            Dim filePath = SidecarPath(drawingFileName)
            If String.IsNullOrEmpty(filePath) OrElse Not File.Exists(filePath) Then Return False
            Dim lines = File.ReadAllLines(filePath)
            ' A missing or non-numeric first line returns False; the name line is optional.
            If lines.Length < 1 OrElse Not Integer.TryParse(lines(0).Trim(), offerIdx) Then Return False
            If lines.Length > 1 Then offerName = lines(1).Trim()
            Return True
        End Function
    End Module
End Namespace
