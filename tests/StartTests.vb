Imports System.IO

Public Class StartTests
    <Fact>
    Public Sub OwnershipCheckThenTitleMenuReachesClassChoice()
        Dim f As DiabloWM5.Diablo = Game.Form
        Assert.False(File.Exists(f.MainLoc & "diabloui.dll"))
        Assert.Equal(2, CInt(f.ResType))
        ' Without the player's diabloui.dll the form shows its error screen.
        If f.Status <> 1 Then Assert.Equal(12, CInt(f.Status))
        f.Status = 0
        f.StatusZeroClick(100 * f.ResType, 90 * f.ResType, 0)
        Assert.Equal(2, CInt(f.Status))
    End Sub
End Class
