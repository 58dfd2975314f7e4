Imports System.IO

''' <summary>
''' One .wav file, played without waiting. Nothing is heard while config.txt turns sounds off
''' (Diablo.PlaySounds), and a missing file plays nothing.
''' </summary>
Public Class Sound
    Private SoundLoc As String

    Public Sub New(ByVal FileLoc As String)
        SoundLoc = FileLoc
    End Sub

    Public Sub DiabPlaySnd()
        If Not Diablo.PlaySounds OrElse Not File.Exists(SoundLoc) Then Exit Sub
        Dim Player As New System.Media.SoundPlayer(SoundLoc)
        Player.Play()
    End Sub
End Class
