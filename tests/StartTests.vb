Imports System.IO

Public Class StartTests
    <Fact>
    Public Sub OwnershipCheckThenTitleMenuReachesClassChoice()
        Dim f As DiabloWM5.Diablo = Game.NewForm()
        Assert.False(File.Exists(f.MainLoc & "diabloui.dll"))
        Assert.Equal(2, CInt(f.ResType))
        ' Without the player's diabloui.dll the form shows its error screen.
        Assert.Equal(12, CInt(f.Status))
        ' Forcing status 0 skips the error screen so the title menu's tap handler can be tested
        ' directly.
        f.Status = 0
        ' Taps are unscaled coordinates times ResType, so with ResType 2 this one lands at (200,
        ' 180) and should move the form to status 2.
        f.StatusZeroClick(100 * f.ResType, 90 * f.ResType, 0)
        Assert.Equal(2, CInt(f.Status))
    End Sub

    ''' <summary>
    ''' A class picked, then Back and another class: the new hero carries nothing of the first.
    ''' </summary>
    <Fact>
    Public Sub ClassPickedAgainAfterBackStartsClean()
        Dim f As DiabloWM5.Diablo = Game.NewForm()
        f.Status = 0
        f.StatusZeroClick(100 * f.ResType, 90 * f.ResType, 0)
        f.StatusTwoClick(50 * f.ResType, 40 * f.ResType)
        ' Setting Status back to 2 returns to the class choice, so the next tap is read as a new
        ' pick.
        f.Status = 2
        f.StatusTwoClick(50 * f.ResType, 80 * f.ResType)
        Assert.Equal("b", DiabChar.CharVar.CharWeapPrefix)
        Assert.Equal(0, CInt(DiabChar.CharVar.ItHand2))
        Assert.Equal(0, CInt(DiabChar.CharVar.InvCells(2, 1)))
    End Sub
End Class

''' <summary>
''' The ground rules that drops and portals rest on.
''' </summary>
Public Class GroundTests
    <Fact>
    Public Sub AddTreasureKeepsOneItemACellAndSkipsNoDrop()
        Game.NewGame("w")
        ' Clearing the 5 by 5 block around (22, 22) means any treasure found later was placed by
        ' this test.
        For x As Short = 20 To 24
            For y As Short = 20 To 24
                Map.MapList(x, y).Treasure = 0
            Next
        Next
        Map.AddTreasure(22, 22, 0)
        Assert.Equal(0, CInt(Map.MapList(22, 22).Treasure))
        Map.AddTreasure(22, 22, 1)
        ' This second drop lands on an occupied cell, so it must go to a neighbour, which the 3 by
        ' 3 scan below finds.
        Map.AddTreasure(22, 22, 2)
        Assert.Equal(1, CInt(Map.MapList(22, 22).Treasure))
        Dim Moved As Integer = 0
        For x As Short = 21 To 23
            For y As Short = 21 To 23
                If Map.MapList(x, y).Treasure = 2 Then
                    Moved += 1
                    ' A displaced item must sit on a walkable cell.
                    Assert.True(DiabChar.WalkCell(x, y))
                End If
            Next
        Next
        Assert.Equal(1, Moved)
    End Sub

    <Fact>
    Public Sub AddPortalOpensOneCellPlusX()
        Game.NewGame("w")
        ' HasObject is cleared first so the 16 asserted below can only come from AddPortal.
        Map.MapList(22, 22).HasObject = 0
        Dim Loc As DiaMain.CellLoc = Map.AddPortal(21, 22)
        Assert.Equal(22, CInt(Loc.x))
        Assert.Equal(22, CInt(Loc.y))
        Assert.Equal(16, CInt(Map.MapList(22, 22).HasObject))
    End Sub
End Class
