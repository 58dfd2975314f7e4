Imports System.IO
Imports System.Reflection

''' <summary>
''' Dungeon play, begun behind the ownership check: a new game in town, then the town's stairs
''' (ExitLevel(1), as ChangeCharCell calls it on CellBg 9), then the game's own handlers: map taps
''' through DiaMain.MainClick and timer ticks through DiaMain.OnMainTimer.
''' </summary>
Public Class DungeonTests
    Private Shared Function Field(ByVal Name As String) As Object
        Return GetType(Monster).GetField(Name, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
    End Function

    ''' <summary>The level's monsters, as the monster module holds them.</summary>
    Private Shared Function Mons() As Monster.Mon_Individual()
        Return CType(Field("MonList"), Monster.Mon_Individual())
    End Function

    ''' <summary>A new game in town (after Load, Status 0, the title menu's item types), then down the stairs.</summary>
    Private Shared Sub Dungeon(ByVal Prefix As String, Optional ByVal Levels As Integer = 1, Optional ByVal Town As Boolean = False)
        Game.Form.Status = 0
        Game.NewGame(Prefix)
        Magic.ActiveSpell = -1 : Game.Form.SpellOnly = False : Game.Form.SwingOnly = False
        If Town Then Exit Sub
        For i As Integer = 1 To Levels
            DiaMain.ExitLevel(1)
        Next
        DiaMain.MainTimer.Enabled = False
    End Sub

    ''' <summary>Puts the hero on map cell (X, Y) the way ExitLevel places him, at screen cell (0, 5).</summary>
    Private Shared Sub PlaceHero(ByVal X As Integer, ByVal Y As Integer)
        DiaMain.GameVars.ScrLhsX = CSByte(X) : DiaMain.GameVars.ScrTopY = CSByte(Y - 5)
        DiaMain.GameVars.CharX = 0 : DiaMain.GameVars.CharY = 5
        DiaMain.GameVars.DestX = 0 : DiaMain.GameVars.DestY = 5
        DiabChar.CharAction = 1
        DiaMain.DrawMain(1)
    End Sub

    ''' <summary>Leaves on the level only the first monster of at least MinType, moved to (X, Y); returns its index.</summary>
    Private Shared Function OneMonster(ByVal X As Integer, ByVal Y As Integer, Optional ByVal MinType As Byte = 1) As Integer
        Dim m As Monster.Mon_Individual() = Mons()
        Dim k As Integer = -1
        For i As Integer = 0 To m.Length - 1
            If k = -1 And m(i).MonType >= MinType And X >= 0 Then
                k = i
                m(i).X = CSByte(X) : m(i).Y = CSByte(Y) : m(i).MonAction = 1 : m(i).MonActCounter = 0
            Else
                m(i).MonDead = True
            End If
        Next
        For i As Integer = 0 To 31
            For j As Integer = 0 To 31
                Map.MapList(i, j).HasMonster = (k <> -1 And i = X And j = Y)
            Next
        Next
        DiaMain.DrawMain(1)
        Return k
    End Function

    Private Shared Function Floor(ByVal X As Integer, ByVal Y As Integer) As Boolean
        Return X > 0 And Y > 0 And X < 31 And Y < 31 AndAlso DiabChar.WalkCell(X, Y) And Map.MapList(X, Y).Treasure = 0 And Map.MapList(X, Y).HasObject = 0 And Map.MapList(X, Y).CellBg <> 6 And Map.MapList(X, Y).CellBg <> 8 And Map.MapList(X, Y).CellBg <> 9
    End Function

    ''' <summary>A step (dx, dy) from the hero whose cells at 1 .. Reach steps are all floor.</summary>
    Private Shared Function FreeLine(ByVal Reach As Integer, Optional ByVal Diagonal As Boolean = False, Optional ByVal Axis As Boolean = False) As Point
        For Each d As Point In {New Point(1, 0), New Point(0, 1), New Point(-1, 0), New Point(0, -1), New Point(1, 1), New Point(-1, -1), New Point(1, -1), New Point(-1, 1)}
            If Diagonal And (d.X = 0 Or d.Y = 0) Or Axis And d.X <> 0 And d.Y <> 0 Then Continue For
            Dim ok As Boolean = True
            For r As Integer = 1 To Reach
                ok = ok AndAlso Floor(HeroX() + r * d.X, HeroY() + r * d.Y)
            Next
            If ok Then Return d
        Next
        Throw New Exception("no free line from the hero")
    End Function

    ''' <summary>Taps map cell (X, Y) at the centre pixel of its screen cell, as DrawChar places a cell.</summary>
    Private Shared Sub Tap(ByVal X As Integer, ByVal Y As Integer)
        Dim f As DiabloWM5.Diablo = Game.Form
        Dim sx As Integer = X - DiaMain.GameVars.ScrLhsX, sy As Integer = Y - DiaMain.GameVars.ScrTopY
        Dim p As New Point((sx + sy) * (f.wid \ 2), (sy - sx) * (f.hei \ 2))
        Dim c As DiaMain.CellLoc = DiaMain.ClickCell(CShort(p.X), CShort(p.Y))
        Assert.Equal(sx, CInt(c.x)) : Assert.Equal(sy, CInt(c.y))
        DiaMain.MainClick(CShort(p.X), CShort(p.Y))
    End Sub

    ''' <summary>Runs the dungeon timer until Done holds, at most Max ticks.</summary>
    Private Shared Function Ticks(ByVal Done As Func(Of Boolean), Optional ByVal Max As Integer = 3000) As Boolean
        For i As Integer = 1 To Max
            If Done() Then Return True
            DiaMain.OnMainTimer(Nothing, Nothing)
        Next
        Return Done()
    End Function

    Private Shared Function HeroX() As Integer
        Return DiaMain.GameVars.ScrLhsX + DiaMain.GameVars.CharX
    End Function
    Private Shared Function HeroY() As Integer
        Return DiaMain.GameVars.ScrTopY + DiaMain.GameVars.CharY
    End Function

    ''' <summary>In the inventory or on the belt.</summary>
    Private Shared Function InInventory(ByVal ItemNo As Short) As Boolean
        With DiabChar.CharVar
            For Each c As Short In .InvCells
                If c = ItemNo Then Return True
            Next
            Return Array.IndexOf({.Quick1, .Quick2, .Quick3, .Quick4, .Quick5, .Quick6, .Quick7, .Quick8}, ItemNo) >= 0
        End With
    End Function

    ''' <summary>A new item in ItemList, made the way the game makes its quest drops.</summary>
    Private Shared Function NewItem(ByVal ItType As String, Optional ByVal IsUnique As Boolean = False) As Short
        Dim n As Short = CShort(Items.ItemList.Length)
        ReDim Preserve Items.ItemList(n)
        Items.ItemList(n).ItType = ItType
        If IsUnique Then
            Items.ItemList(n).MagNo = Items.DefaultMagicItem(n)
            Items.GetItUnique(n, 1, ItType)
        Else
            Items.LoadItemDefaults(n)
            Items.ItemList(n).ItName = ItType
        End If
        Return n
    End Function

    ''' <summary>Reads the spell's book and makes it the active spell, as the spell book and CloseMenus do.</summary>
    Private Shared Sub LearnAndChoose(ByVal Spell As SByte)
        Magic.ReadBook(NewItem("Book of " & Magic.Spells(Spell).SpellName))
        Magic.ActiveSpell = Spell
        Magic.CharMagPrefix = Magic.Spells(Spell).PicName
        Magic.MagRangedPic = Magic.Spells(Spell).RangedPic
        Magic.LoadCharMagPics()
        Magic.LoadCharMagRangedPics()
    End Sub

    ''' <summary>Every frame of the level's two monster kinds shows its sheet at its centre, none the empty space past a sheet's edge.</summary>
    Private Shared Sub FramesInsideTheirSheets()
        For Each kind As String In {"Mon1", "Mon2"}
            Dim m As Object = Field(kind)
            For Each frames As List(Of Image) In {m.MonWalk, m.MonAttack, m.MonDeath, m.MonHit}
                For Each fr As Bitmap In frames
                    Assert.Equal(255, CInt(fr.GetPixel(fr.Width \ 2, fr.Height \ 2).A))
                Next
            Next
        Next
    End Sub

    ' ---- The jobs ----

    <Fact>
    Public Sub WalkAndStairsDownToLevel2AndBackUp()
        Dungeon("w")
        Assert.Equal(1, CInt(DiaMain.GameVars.LevelNo))
        OneMonster(-1, -1)
        ' A tap two cells away walks there, even while the hero is being hit.
        Dim d As Point = FreeLine(2, True)
        Dim tx As Integer = HeroX() + 2 * d.X, ty As Integer = HeroY() + 2 * d.Y
        DiabChar.CharAction = 6
        Tap(tx, ty)
        Assert.True(Ticks(Function() HeroX() = tx And HeroY() = ty))
        ' The stairs down (CellBg 9) lead to level 2, beside its stairs up.
        Dim ex As Integer = DiaMain.GameVars.MapExitX, ey As Integer = DiaMain.GameVars.MapExitY
        PlaceHero(ex - 1, ey)
        Tap(ex, ey)
        Assert.True(Ticks(Function() DiaMain.GameVars.LevelNo = 2))
        Assert.Equal(DiaMain.GameVars.MapEntryX - 1, HeroX())
        ' The stairs up (CellBg 8) lead back to level 1 as it was left: beside its stairs down,
        ' its monsters still gone.
        Tap(DiaMain.GameVars.MapEntryX, DiaMain.GameVars.MapEntryY)
        Assert.True(Ticks(Function() DiaMain.GameVars.LevelNo = 1))
        Assert.Equal(ex - 1, HeroX()) : Assert.Equal(ey, HeroY())
        Assert.All(Mons(), Sub(m) Assert.True(m.MonDead Or m.MonType = 0))
    End Sub

    <Fact>
    Public Sub TapOpensADoorAChestABookshelfAndAStand()
        Dungeon("w")
        OneMonster(-1, -1)
        Dim opened As Boolean = False
        For x As Integer = 1 To 30
            For y As Integer = 1 To 30
                If Not opened And Map.MapList(x, y).CellBg = 5 And Floor(x - 1, y) Then
                    PlaceHero(x - 1, y)
                    Tap(x, y)
                    Assert.Equal(6, CInt(Map.MapList(x, y).CellBg))
                    Assert.True(DiabChar.WalkCell(x, y))
                    opened = True
                End If
            Next
        Next
        Assert.True(opened)
        ' A chest (HasObject 1) set beside the hero opens and gives at least one item or gold.
        Dim d As Point = FreeLine(1)
        Dim cx As Integer = HeroX() + d.X, cy As Integer = HeroY() + d.Y
        Map.MapList(cx, cy).HasObject = 1
        Tap(cx, cy)
        Assert.Equal(2, CInt(Map.MapList(cx, cy).HasObject))
        Assert.NotEqual(0, CInt(Map.MapList(cx, cy).Treasure))
        ' A bookshelf (9) and a stand (11) on the same cell each give their item once.
        For Each Obj As Short In {9, 11}
            Map.MapList(cx, cy).Treasure = 0
            Map.MapList(cx, cy).HasObject = Obj
            Tap(cx, cy)
            Assert.Equal(Obj + 1, CInt(Map.MapList(cx, cy).HasObject))
            Assert.NotEqual(0, CInt(Map.MapList(cx, cy).Treasure))
        Next
        ' A sarcophagus (CellBg 11) opens, and its next frame is drawn on its own cell.
        Map.MapList(cx, cy).Treasure = 0
        Map.MapList(cx, cy).HasObject = 0
        Map.MapList(cx, cy).CellBg = 11
        Map.SarcObj = {New DiaMain.CellLoc With {.x = CShort(cx), .y = CShort(cy)}}
        Tap(cx, cy)
        Assert.Equal(13, CInt(Map.MapList(cx, cy).HasObject))
        Dim sx As Integer = cx - DiaMain.GameVars.ScrLhsX, sy As Integer = cy - DiaMain.GameVars.ScrTopY
        Dim px As Integer = (sx + sy) * (Game.Form.wid \ 2), py As Integer = (sy - sx) * (Game.Form.hei \ 2)
        Using g As Graphics = Graphics.FromImage(Map.MainTop)
            g.FillRectangle(Brushes.Magenta, px - 4, py - 4, 8, 8)
        End Using
        DiaMain.OnMainTimer(Nothing, Nothing)
        Assert.Equal(14, CInt(Map.MapList(cx, cy).HasObject))
        Dim frame As New Bitmap((Game.Form.ImgLoc & "Objects\Obj013.gif").Replace("\"c, "/"c))
        Assert.Equal(frame.GetPixel(frame.Width \ 2, frame.Height \ 2), CType(Map.MainTop, Bitmap).GetPixel(px, py))
    End Sub

    <Fact>
    Public Sub TapOnAnAdjacentMonsterKillsItThenATapPicksUpItsDrop()
        Dungeon("w")
        Dim d As Point = FreeLine(1)
        Dim mx As Integer = HeroX() + d.X, my As Integer = HeroY() + d.Y
        ' The level's unique: its drop is always an item.
        Dim k As Integer = OneMonster(mx, my, 3)
        Mons()(k).CurrHP = 3
        ' Its black info box is as wide as its text, 4 pixels a character doubled at 640x480.
        Drawing.DrGr.Clear(Color.White)
        Monster.WriteMonsterInfo(CByte(mx), CByte(my))
        Assert.Equal(Color.Black.ToArgb(), PanelTests.Screen().GetPixel(380, 436).ToArgb())
        Tap(mx, my)
        Assert.Equal(3, CInt(DiabChar.CharAction))
        Assert.True(Ticks(Function() Mons()(k).MonDead))
        Assert.True(DiabChar.CharVar.XP > 0)
        Assert.NotEqual(0, CInt(Map.MapList(mx, my).HasCorpse))
        Dim it As Short = Map.MapList(mx, my).Treasure
        Assert.NotEqual(0, CInt(it))
        Tap(mx, my)
        Assert.Equal(0, CInt(Map.MapList(mx, my).Treasure))
        Assert.True(InInventory(it))
        ' Drops made magical: a cursed affix divides the price, leaving it above 0.
        For i As Integer = 1 To 300
            it = NewItem("Short Sword")
            Items.ItemList(it).MagNo = Items.DefaultMagicItem(it)
            Items.GetItMagic(it, 1, True)
            If Items.ItemList(it).ItType = "Short Sword" Then Assert.True(Items.ItemList(it).Value > 0, Items.ItemList(it).ItName)
        Next
        ' "sharp" rolls its damage from "sharpd" and is priced within its own span, 50 to 160; a
        ' sturdy suffix reads as more durability.
        it = NewItem("Dagger")
        Items.ItemList(it).MagNo = Items.DefaultMagicItem(it)
        Items.ItemList(it).Value = 0
        Items.AddPrefixInfo(it, "sharp")
        Assert.InRange(Items.ItemList(it).Value, 50, 160)
        Items.AddSuffixInfo(it, "sturdiness")
        Assert.Matches("% Dmg\+\d+% Durability$", Items.ItemList(it).Affects)
        ' An elixir, like a potion, takes no affix.
        it = NewItem("Elixir of Strength")
        Items.ItemList(it).MagNo = Items.DefaultMagicItem(it)
        Items.GetItMagic(it, 9, False)
        Assert.Equal("Elixir of Strength", Items.ItemList(it).ItName)
        Assert.Equal("", Items.ItemList(it).Affects)
    End Sub

    <Fact>
    Public Sub AnArrowAndASpellFlyAndHitAMonster()
        For Each cls As String In {"r", "s"}
            Dungeon(cls)
            If cls = "s" Then
                LearnAndChoose(1)
                ' At level 15 its level reduction (7) passes its cost (6): it costs its floor, 3.
                Magic.Spells(1).SpellLvl = 15
                Game.Form.SpellOnly = True
            End If
            ' The monster stands one cell along a map axis, a slope of 1:2 on the screen.
            Dim d As Point = FreeLine(1, Axis:=True)
            Dim mx As Integer = HeroX() + d.X, my As Integer = HeroY() + d.Y
            Dim k As Integer = OneMonster(mx, my)
            Mons()(k).CurrHP = 300
            Dim mana As Short = DiabChar.CharVar.CurrMana
            ' As a player does, tap the monster again where it now is until a shot lands.
            Dim hit As Boolean = False
            For i As Integer = 1 To 30
                Tap(Mons()(k).X, Mons()(k).Y)
                If i = 1 Then Assert.Equal(If(cls = "r", 3, 4), CInt(DiabChar.CharAction))
                hit = Ticks(Function() Mons()(k).CurrHP < 300, 100)
                If hit Then Exit For
            Next
            Assert.True(hit, cls)
            If cls = "s" Then Assert.True(DiabChar.CharVar.CurrMana < mana)
        Next
    End Sub

    <Fact>
    Public Sub StoneCurseHoldsAMonsterForItsDuration()
        Dungeon("s")
        LearnAndChoose(13)
        Game.Form.SpellOnly = True
        Dim d As Point = FreeLine(3)
        Dim mx As Integer = HeroX() + 3 * d.X, my As Integer = HeroY() + 3 * d.Y
        Dim k As Integer = OneMonster(mx, my)
        ' It may step out of the curse's reach during the cast: as a player does, tap it again.
        Dim held As Boolean = False
        For i As Integer = 1 To 5
            DiabChar.CharVar.CurrMana = DiabChar.CharVar.MaxMana
            Tap(Mons()(k).X, Mons()(k).Y)
            held = Ticks(Function() Mons()(k).MonAction = 5, 100)
            If held Then Exit For
        Next
        Assert.True(held)
        ' From here it stays put.
        mx = Mons()(k).X : my = Mons()(k).Y
        ' 5600 ms at spell level 1: the monster stays put for 4 s and wakes within 7 s.
        Ticks(Function() False, 400)
        Assert.Equal(5, CInt(Mons()(k).MonAction))
        Assert.Equal(mx, CInt(Mons()(k).X)) : Assert.Equal(my, CInt(Mons()(k).Y))
        Assert.True(Ticks(Function() Mons()(k).MonAction <> 5, 300))
        ' The curse's grey, as the cursed monster is drawn, reaches every row of a frame whose
        ' rows are padded: 5 pixels give 15 bytes in a row of 16.
        Dim frame As New Bitmap(5, 3, Imaging.PixelFormat.Format24bppRgb)
        For x As Integer = 0 To 4
            For y As Integer = 0 To 2
                frame.SetPixel(x, y, Color.FromArgb(30, 80, 200))
            Next
        Next
        Drawing.UpdateMonsterColour(frame, 0, -90)
        For x As Integer = 0 To 4
            For y As Integer = 0 To 2
                Assert.Equal(Color.FromArgb(200, 200, 200).ToArgb(), frame.GetPixel(x, y).ToArgb())
            Next
        Next
        ' The mid-tone grey (mode 4) leaves the transparency key as it is.
        frame.SetPixel(4, 2, Color.FromArgb(202, 206, 234))
        Drawing.UpdateMonsterColour(frame, 4, 0)
        Assert.Equal(Color.FromArgb(202, 206, 234).ToArgb(), frame.GetPixel(4, 2).ToArgb())
        Assert.Equal(Color.FromArgb(209, 209, 209).ToArgb(), frame.GetPixel(0, 0).ToArgb())
    End Sub

    <Fact>
    Public Sub AKillPastTheXPMarkRaisesTheLevelAndItsButtonOpensTheCharacterSheet()
        Dungeon("w")
        ' Arkaine's Valor (+10 Vit) worn: its Vit counts once, at the warrior's 2 HP a point.
        DiabChar.CharVar.ItBody = NewItem("Arkaine's Valor", True)
        DiabChar.CalcStats()
        Assert.Equal(90, CInt(DiabChar.CharVar.MaxHP))
        Dim d As Point = FreeLine(1)
        Dim k As Integer = OneMonster(HeroX() + d.X, HeroY() + d.Y)
        Mons()(k).CurrHP = 1
        DiabChar.CharVar.XP = 1999
        Tap(HeroX() + d.X, HeroY() + d.Y)
        Assert.True(Ticks(Function() DiabChar.CharVar.Level = 2))
        Assert.Equal(5, CInt(DiabChar.CharVar.DisbPoints))
        Assert.Equal(72, CInt(DiabChar.CharVar.BaseHP))
        Assert.Equal(92, CInt(DiabChar.CharVar.MaxHP))
        ' The level-up button, drawn at the panel's right edge, opens the character sheet.
        DiaMain.MainTimer.Enabled = True
        DiaMain.MainClick(590, 40)
        Assert.False(DiaMain.MainTimer.Enabled)
        GameMenus.CloseMenus()
        DiaMain.MainTimer.Enabled = False
        ' Diablo (31666 XP, level 30) killed by a hero far below his level: the scaled XP, well
        ' past what a Short holds, is all added.
        Dungeon("w", 0, True)
        ' The town's shortcut to level 13, then on to level 16.
        PlaceHero(1, 15)
        For i As Integer = 1 To 4
            DiaMain.ExitLevel(1)
        Next
        DiaMain.MainTimer.Enabled = False
        Assert.Equal(16, CInt(DiaMain.GameVars.LevelNo))
        d = FreeLine(1)
        k = OneMonster(HeroX() + d.X, HeroY() + d.Y)
        Mons()(k).CurrHP = 1
        DiabChar.CharVar.CurrDex = 200 : DiabChar.CharVar.CurrHP = 30000
        Tap(HeroX() + d.X, HeroY() + d.Y)
        Assert.True(Ticks(Function() Mons()(k).MonDead))
        Assert.True(DiabChar.CharVar.XP > 100000)
    End Sub

    <Fact>
    Public Sub AMonsterKillsTheHeroWithAHugeHitAndTheOptionsShow()
        Dungeon("w")
        Dim d As Point = FreeLine(1)
        OneMonster(HeroX() + d.X, HeroY() + d.Y)
        DiabChar.CharVar.CurrHP = 1
        ' A cursed "damage taken" makes the killing blow far larger than the hero's HP.
        DiabChar.CharVar.LessDmgTaken = -80
        Assert.True(Ticks(Function() Game.Form.Status = 4))
        Assert.True(DiabChar.CharVar.CurrHP < -45)
        Assert.False(DiaMain.MainTimer.Enabled)
        ' A dead hero cannot resume from the in-game options.
        Game.Form.StatusZeroClick(100 * Game.Form.ResType, 90 * Game.Form.ResType, 1)
        Assert.Equal(4, CInt(Game.Form.Status))
        Game.Form.Status = 1
    End Sub


    ' ---- The rules the jobs rest on ----

    <Fact>
    Public Sub SpellsWithoutMissileArtAreCastAndNoSpellMeansMelee()
        Dungeon("s")
        ' Telekinesis (no missile art) in spell-only mode takes an item three cells away.
        LearnAndChoose(9)
        ' At level 9 its level reduction (16) passes its cost (15): it costs its floor, 8.
        Magic.Spells(9).SpellLvl = 9
        Game.Form.SpellOnly = True
        Dim d As Point = FreeLine(3)
        Dim ix As Integer = HeroX() + 3 * d.X, iy As Integer = HeroY() + 3 * d.Y
        Dim it As Short = NewItem("Potion of Healing")
        Map.MapList(ix, iy).Treasure = it
        Dim mana As Short = DiabChar.CharVar.CurrMana
        Tap(ix, iy)
        Assert.True(Ticks(Function() Map.MapList(ix, iy).Treasure = 0, 300))
        Assert.True(InInventory(it))
        Assert.Equal(mana - 8, CInt(DiabChar.CharVar.CurrMana))
        ' The spell book clears ActiveSpell for a spell not learned; spell-only mode stays on, and a
        ' tap on a monster is then a plain attack.
        Magic.ActiveSpell = -1
        d = FreeLine(1)
        Dim k As Integer = OneMonster(HeroX() + d.X, HeroY() + d.Y)
        Mons()(k).CurrHP = 300
        Tap(HeroX() + d.X, HeroY() + d.Y)
        Assert.True(Ticks(Function() Mons()(k).CurrHP < 300))
    End Sub

    <Fact>
    Public Sub AnArrowShotOffTheMapsEdgeFliesOut()
        Dungeon("r")
        OneMonster(-1, -1)
        PlaceHero(2, 10)
        ' Floor from the hero to the map's edge at (0, 8), along the screen's horizontal.
        For Each c As Point In {New Point(2, 10), New Point(1, 10), New Point(1, 9), New Point(0, 9), New Point(0, 8)}
            Map.MapList(c.X, c.Y).CellBg = 1
        Next
        ' Swinging in place (the Enter key), a tap aims the bow at the edge; arrows fly on past it.
        Game.Form.SwingOnly = True : DiabChar.CharAction = 3
        Tap(0, 8)
        Ticks(Function() False, 300)
        Assert.Equal(3, CInt(DiabChar.CharAction))
    End Sub

    <Fact>
    Public Sub ANegativeResistanceBringsItToZero()
        Dungeon("w", 0, True)
        DiabChar.CharVar.ItBody = NewItem("Armor of Gloom", True)
        DiabChar.CalcStats()
        Assert.Equal(0, CInt(DiabChar.CharVar.ResFire))
        Assert.Equal(0, CInt(DiabChar.CharVar.ResMagic))
        ' Stormshield in the other hand takes 4 off each hit.
        DiabChar.CharVar.ItHand2 = NewItem("Stormshield", True)
        DiabChar.CalcStats()
        Assert.Equal(4, CInt(DiabChar.CharVar.LessDmgTaken))
    End Sub

    <Fact>
    Public Sub TheLevel5EntranceToLevel35NeedsTheValorQuest()
        Dungeon("w", 0, True)
        ' The town's shortcut to level 5, as ChangeCharCell's stairs take it.
        PlaceHero(28, 18)
        DiaMain.ExitLevel(1)
        Assert.Equal(5, CInt(DiaMain.GameVars.LevelNo))
        OneMonster(-1, -1)
        DiaMain.GameVars.ValorQuest = 0
        Dim d As Point = FreeLine(1)
        Dim qx As Integer = HeroX() + d.X, qy As Integer = HeroY() + d.Y
        Map.MapList(qx, qy).CellBg = 15
        Tap(qx, qy)
        Assert.True(Ticks(Function() HeroX() = qx And HeroY() = qy, 300))
        Ticks(Function() False, 50)
        Assert.Equal(5, CInt(DiaMain.GameVars.LevelNo))
        ' A cell with no picture of its own (CellBg 12) draws as the catacomb's filler.
        Map.MapList(HeroX() + 2, HeroY()).CellBg = 12
        Map.MapList(HeroX() + 2, HeroY()).PicNo = Map.GetMapBackGroundString(CByte(HeroX() + 2), CByte(HeroY()))
        DiaMain.DrawMain(1)
    End Sub

    <Fact>
    Public Sub WalkingAroundAWallNeverStepsIntoOne()
        Dungeon("w")
        OneMonster(-1, -1)
        PlaceHero(12, 12)
        ' Heading (-1, +1): that cell and the first three ways round are walls, (+1, -1) is floor,
        ' (+1, +1) is a wall.
        For Each w As Point In {New Point(-1, 1), New Point(-1, 0), New Point(0, 1), New Point(-1, -1), New Point(1, 1)}
            Map.MapList(12 + w.X, 12 + w.Y).CellBg = 2
        Next
        Map.MapList(13, 11).CellBg = 1
        Tap(11, 13)
        Ticks(Function() False, 200)
        Assert.True(DiabChar.WalkCell(HeroX(), HeroY()) Or (HeroX() = 12 And HeroY() = 12))
        Assert.False(HeroX() = 13 And HeroY() = 13)
        ' The same for a monster at (15, 9) heading to the hero: it stops rather than face the wall.
        For Each w As Point In {New Point(-1, 1), New Point(-1, 0), New Point(0, 1), New Point(-1, -1), New Point(1, 1)}
            Map.MapList(15 + w.X, 9 + w.Y).CellBg = 2
        Next
        Map.MapList(16, 8).CellBg = 1
        Dim m As New Monster.Mon_Individual With {.X = 15, .Y = 9, .MonAction = 2, .Facing = 1, .MonType = 1}
        m = Monster.GetMonMoveDir(m)
        Assert.Equal(1, CInt(m.MonAction))
        Assert.Equal(1, CInt(m.Facing))
    End Sub

    <Fact>
    Public Sub ARangedMonsterIsInRangeOnlyWhenNear()
        Dungeon("w")
        PlaceHero(12, 12)
        Dim k As Integer = OneMonster(14, 13)
        Assert.True(Monster.RangeMonDistToChar(CByte(k)))
        Mons()(k).X = 18 : Mons()(k).Y = 18
        Assert.False(Monster.RangeMonDistToChar(CByte(k)))
        Mons()(k).X = 20 : Mons()(k).Y = 4
        Assert.False(Monster.RangeMonDistToChar(CByte(k)))
    End Sub

    <Fact>
    Public Sub AHitMageTeleports()
        Dungeon("w", 0, True)
        ' The town's shortcut to level 13, then on to level 15, whose second kind is the mage.
        PlaceHero(1, 15)
        DiaMain.ExitLevel(1) : DiaMain.ExitLevel(1) : DiaMain.ExitLevel(1)
        DiaMain.MainTimer.Enabled = False
        Assert.Equal(15, CInt(DiaMain.GameVars.LevelNo))
        Dim d As Point = FreeLine(1)
        Dim k As Integer = OneMonster(HeroX() + d.X, HeroY() + d.Y, 2)
        Assert.Equal(2, CInt(Mons()(k).MonType))
        Mons()(k).CurrHP = 30000
        Dim x0 As Integer = Mons()(k).X, y0 As Integer = Mons()(k).Y
        For i As Integer = 1 To 200
            If Mons()(k).X <> x0 Or Mons()(k).Y <> y0 Then Exit For
            Monster.HitMon(CByte(x0), CByte(y0), -1)
        Next
        Assert.False(Mons()(k).X = x0 And Mons()(k).Y = y0)
    End Sub

    <Fact>
    Public Sub CastMonsterAndUniqueAnimationsUseTheirWholeSheets()
        Dungeon("w")
        Dim f As DiabloWM5.Diablo = Game.Form
        ' The cast frames cover all eight facings of the hero's magic sheet.
        Dim sheet As Image = Drawing.DiabGetImage(DiabChar.CharVar.FolderPrefix & "\Mag\" & DiabChar.CharVar.CharPrefix & DiabChar.CharVar.CharArmPrefix & Magic.CharMagPrefix & ".png")
        Assert.Equal(sheet.Width \ (48 * f.ResType), Magic.CharMagic.Length * f.FrameSkip)
        ' The unique's walk frames follow its kind's: with the kinds' walk sheets ending in a second
        ' colour, the unique's last frame has it and its first does not.
        Dim tmp As String = Path.Combine(Path.GetTempPath(), "dungeon_tests_images") & Path.DirectorySeparatorChar
        For Each kind As String In {"Mon1", "Mon2"}
            Dim folder As String = CStr(Field(kind).MonFolder)
            Dim dest As String = Path.Combine(tmp, "Monsters", folder)
            Directory.CreateDirectory(dest)
            For Each p As String In Directory.GetFiles(Path.Combine(f.ImgLoc.Replace("\"c, Path.DirectorySeparatorChar), "Monsters", folder))
                Dim img As New Bitmap(p)
                Dim two As Boolean = File.Exists(Path.Combine(Path.GetDirectoryName(p), "W2.png"))
                Using g As Graphics = Graphics.FromImage(img)
                    If Path.GetFileName(p) = "W.png" Then
                        g.Clear(Color.Green)
                        If Not two Then g.FillRectangle(Brushes.White, img.Width * 3 \ 4, 0, img.Width, img.Height)
                    ElseIf Path.GetFileName(p) = "W2.png" Then
                        g.Clear(Color.White)
                    End If
                End Using
                img.Save(Path.Combine(dest, Path.GetFileName(p)), Imaging.ImageFormat.Png)
                img.Dispose()
            Next
        Next
        Dim keep As String = f.ImgLoc
        f.ImgLoc = tmp
        Try
            Monster.LoadMonPics()
        Finally
            f.ImgLoc = keep
        End Try
        Dim walk As List(Of Image) = Field("MonU").MonWalk
        Dim first As Bitmap = walk(0), last As Bitmap = walk(walk.Count - 1)
        Assert.NotEqual(first.GetPixel(first.Width \ 2, first.Height \ 2), last.GetPixel(last.Width \ 2, last.Height \ 2))
        ' Level 12's unique tint raises greys by 110, and white stays white.
        Dim grey As New Bitmap(2, 1, Imaging.PixelFormat.Format24bppRgb)
        grey.SetPixel(0, 0, Color.FromArgb(120, 120, 120))
        grey.SetPixel(1, 0, Color.White)
        Drawing.BlackToGray(grey, False)
        Assert.Equal(Color.FromArgb(230, 230, 230).ToArgb(), grey.GetPixel(0, 0).ToArgb())
        Assert.Equal(Color.White.ToArgb(), grey.GetPixel(1, 0).ToArgb())
        Monster.LoadMonPics()
        ' Each kind's frames lie inside their sheets, the last one appended to an animation split
        ' over two sheets too: level 1's walk of 192 frames here, level 6's walk and attack of 112
        ' below.
        FramesInsideTheirSheets()
        ' With unique colours off the unique shares its kind's frames; a later load with them on
        ' gives it copies of its own and leaves the kinds' frames as they were.
        f.UniqueCells = False
        Monster.LoadMonPics()
        Dim counts As Integer() = {Field("Mon1").MonWalk.Count, Field("Mon2").MonWalk.Count}
        f.UniqueCells = True
        Monster.LoadMonPics()
        Assert.Equal(counts, {Field("Mon1").MonWalk.Count, Field("Mon2").MonWalk.Count})
        ' Level 6, by the town's shortcut to level 5.
        Dungeon("w", 0, True)
        PlaceHero(28, 18)
        DiaMain.ExitLevel(1) : DiaMain.ExitLevel(1)
        DiaMain.MainTimer.Enabled = False
        Assert.Equal(6, CInt(DiaMain.GameVars.LevelNo))
        FramesInsideTheirSheets()
    End Sub

    <Fact>
    Public Sub AShotStraightUpOrStraightRightFliesThatWay()
        Dungeon("r")
        Dim p As DiaMain.CellLoc = DiaMain.GetPixelCellLoc(DiaMain.GameVars.CharX, DiaMain.GameVars.CharY)
        Dim RList As FieldInfo = GetType(Ranged).GetField("RList", BindingFlags.NonPublic Or BindingFlags.Static)
        For Each shot In {(0, -60, 8), (60, 0, 12)}
            Ranged.FireRanged("c", 1, DiaMain.GameVars.CharX, DiaMain.GameVars.CharY, CShort(p.x + shot.Item1), CShort(p.y + shot.Item2))
            Dim l As Ranged.RangedList() = CType(RList.GetValue(Nothing), Ranged.RangedList())
            Assert.Equal(shot.Item3, CInt(l(l.Length - 1).MissPic))
        Next
        ' Charged Bolt's extra bolts start where its first one does.
        LearnAndChoose(2)
        Ranged.FireRanged("c", 2, DiaMain.GameVars.CharX, DiaMain.GameVars.CharY, CShort(p.x + 60), p.y)
        Dim bolts As Ranged.RangedList() = CType(RList.GetValue(Nothing), Ranged.RangedList()).Where(Function(b) b.SpellNum = 2).ToArray()
        Assert.True(bolts.Length > 1)
        Assert.All(bolts, Sub(b) Assert.Equal({bolts(0).ActX, bolts(0).ActY}, {b.ActX, b.ActY}))
    End Sub

    <Fact>
    Public Sub AScrollOfTownPortalReadBesideTheStairsLeadsToTownAndBackOntoFloor()
        Dungeon("w", 2)
        ' The stairs are +X of the hero; a monster stands -X of the next cell the portal may take.
        Dim hx As Integer = HeroX(), hy As Integer = HeroY()
        OneMonster(If(Floor(hx - 1, hy + 1), hx - 1, -1), hy + 1)
        GameMenus.UseItem(NewItem("Scroll of Town Portal"))
        Dim px As Integer = DiaMain.GameVars.TPortalX, py As Integer = DiaMain.GameVars.TPortalY
        Assert.Equal(16, CInt(Map.MapList(px, py).HasObject))
        Assert.True(DiabChar.WalkCell(px - 1, py))
        Tap(px, py)
        Assert.True(Ticks(Function() DiaMain.GameVars.LevelNo <> 2))
        Assert.Equal(0, CInt(DiaMain.GameVars.LevelNo))
        Tap(23, 22)
        Assert.True(Ticks(Function() DiaMain.GameVars.LevelNo = 2))
        Assert.Equal({px - 1, py}, {HeroX(), HeroY()})
    End Sub

    <Fact>
    Public Sub NewGameKeepsTheBoneLecterns_ATapOnOneSpeaksAndMovesTheQuestOn()
        Dungeon("w", 0, True)
        ' The town stairs at cell (28, 18) lead to level 5; level 6's side passage leads to 37.
        DiaMain.GameVars.ScrLhsX = 28 : DiaMain.GameVars.ScrTopY = 13
        DiaMain.ExitLevel(1)
        DiaMain.ExitLevel(1)
        DiaMain.ExitLevel(2)
        DiaMain.MainTimer.Enabled = False
        Assert.Equal(37, CInt(DiaMain.GameVars.LevelNo))
        Assert.Equal({22, 22, 24, 24}, {Map.MapList(15, 28).HasObject, Map.MapList(16, 9).HasObject, Map.MapList(12, 13).HasObject, Map.MapList(19, 13).HasObject})
        Assert.Equal(2, CInt(DiaMain.GameVars.BoneQuest))
        PlaceHero(14, 28)
        DiaMain.TalkStrArr.Clear()
        Tap(15, 28)
        Assert.Equal(16, CInt(DiaMain.PerTalk))
        Assert.NotEmpty(DiaMain.TalkStrArr)
        Assert.Equal(4, CInt(DiaMain.GameVars.BoneQuest))
    End Sub

    ''' <summary>Down to level 4, then its side level: 33 in a game with Gharbad, 34 (Ogden's sign) without.</summary>
    Private Shared Sub SideLevel(ByVal Gharbad As Boolean)
        For i As Integer = 1 To 40
            Dungeon("w", 0, True)
            If (DiaMain.GameVars.GharbadQuest > 0) = Gharbad Then Exit For
        Next
        For i As Integer = 1 To 4
            DiaMain.ExitLevel(1)
        Next
        DiaMain.ExitLevel(2)
        DiaMain.MainTimer.Enabled = False
        Assert.Equal(If(Gharbad, 33, 34), CInt(DiaMain.GameVars.LevelNo))
    End Sub

    <Fact>
    Public Sub GharbadsDropCarriesItsOwnBonuses()
        SideLevel(True)
        ' Gharbad has turned on the hero (talk stage 4 sets 10).
        DiaMain.GameVars.GharbadQuest = 10
        Dim d As Point = FreeLine(1)
        Dim mx As Integer = HeroX() + d.X, my As Integer = HeroY() + d.Y
        Dim k As Integer = OneMonster(mx, my)
        Mons()(k).CurrHP = 1
        Tap(mx, my)
        Assert.True(Ticks(Function() Mons()(k).MonDead))
        Dim it As Short = Map.MapList(mx, my).Treasure
        Assert.NotEqual(0, CInt(it))
        Assert.Equal(it, Items.ItemAff(Items.ItemList(it).MagNo).ItemListLocation)
    End Sub

    <Fact>
    Public Sub OnTheOgdenLevelOnlySnotspillWaitsForTheQuest()
        SideLevel(False)
        DiaMain.GameVars.OgdenQuest = 1
        PlaceHero(12, 10)
        Dim m0 As Monster.Mon_Individual() = CType(Mons().Clone(), Monster.Mon_Individual())
        Ticks(Function() False, 300)
        Assert.Equal(m0(0).X, Mons()(0).X) : Assert.Equal(m0(0).Y, Mons()(0).Y)
        Dim moved As Boolean = False
        For i As Integer = 1 To m0.Length - 1
            moved = moved Or m0(i).X <> Mons()(i).X Or m0(i).Y <> Mons()(i).Y
        Next
        Assert.True(moved)
    End Sub
End Class
