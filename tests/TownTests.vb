Imports System.IO

''' <summary>
''' The town: map taps (DiaMain.TownClick, as the form sends them), the talk box, the shops,
''' identify, the stairs and the townspeople's animation. Each test begins behind the ownership
''' check with a new game in town; taps inside the talk box go through TownClick, which hands them
''' to TalkClick, and taps on the open panels go through GameMenus.UpperClick.
''' </summary>
Public Class TownTests
    Private Shared Sub NewTown()
        Game.Form.Status = 0
        Game.NewGame("w")
        With DiaMain.GameVars
            .ButcherQuest = 0 : .GharbadQuest = 0 : .OgdenQuest = 0 : .LeoricQuest = 0
            .WaterQuest = 0 : .RockQuest = 0 : .ValorQuest = 0 : .BlindQuest = 0
            .ZharQuest = 0 : .MushroomQuest = 0 : .AnvilQuest = 0 : .WarlordQuest = 0
            .LachdananQuest = 0 : .BoneQuest = 0 : .LazarusQuest = 0 : .DiabloQuest = 0
        End With
    End Sub

    ''' <summary>Puts the hero at screen cell (0, 5), one cell -X of map cell (mx, my).</summary>
    Private Shared Sub StandBeside(ByVal mx As Integer, ByVal my As Integer)
        DiaMain.GameVars.ScrLhsX = mx - 1 : DiaMain.GameVars.ScrTopY = my - 5
        DiaMain.GameVars.CharX = 0 : DiaMain.GameVars.CharY = 5
        DiaMain.GameVars.DestX = 0 : DiaMain.GameVars.DestY = 5
        DiaMain.DrawMain(1)
    End Sub

    ''' <summary>Taps the centre of map cell (mx, my).</summary>
    Private Shared Sub TapCell(ByVal mx As Integer, ByVal my As Integer)
        Dim sx As Integer = mx - DiaMain.GameVars.ScrLhsX, sy As Integer = my - DiaMain.GameVars.ScrTopY
        Dim x As Short = (sx + sy) * Game.Form.wid \ 2, y As Short = (sy - sx) * Game.Form.hei \ 2
        Assert.Equal(sx, CInt(DiaMain.ClickCell(x, y).x))
        DiaMain.TownClick(x, y)
    End Sub

    ''' <summary>Taps the talk box row at unscaled y.</summary>
    Private Shared Sub TapBox(ByVal y As Integer)
        DiaMain.TownClick(150 * Game.Form.ResType, y * Game.Form.ResType)
    End Sub

    ''' <summary>Taps the open panels at unscaled (x, y) of the right-hand (inventory) panel.</summary>
    Private Shared Sub TapInv(ByVal x As Integer, ByVal y As Integer)
        GameMenus.UpperClick(320 + x * Game.Form.ResType, y * Game.Form.ResType)
    End Sub

    Private Shared Sub Tick()
        DiaMain.OnTownTimer(Nothing, Nothing)
    End Sub

    Private Shared Sub AddGold(ByVal n As Integer)
        Dim g As Items.ItemVar
        g.ItType = "Gold"
        g = Items.LoadShopItemDefaults(g)
        g.Count = n
        ReDim Preserve Items.ItemList(Items.ItemList.Length)
        Items.ItemList(Items.ItemList.Length - 1) = g
        Assert.True(GameMenus.AddToInv(CShort(Items.ItemList.Length - 1)))
    End Sub

    Private Shared Function InInv(ByVal ItemNo As Integer) As Boolean
        For Each c As Short In DiabChar.CharVar.InvCells
            If c = ItemNo Then Return True
        Next
        With DiabChar.CharVar
            Return ItemNo = .Quick1 Or ItemNo = .Quick2 Or ItemNo = .Quick3 Or ItemNo = .Quick4 Or ItemNo = .Quick5 Or ItemNo = .Quick6 Or ItemNo = .Quick7 Or ItemNo = .Quick8
        End With
    End Function

    ''' <summary>Line n of Dialogue.dia, counting the lines that do not start with #.</summary>
    Private Shared Function DialogueLine(ByVal n As Integer) As String
        Dim p As Integer = 0
        For Each l As String In File.ReadAllLines(Game.Form.MainLoc & "\Data\Dialogue.dia")
            If Not l.StartsWith("#") Then p += 1
            If p = n Then Return l
        Next
        Return Nothing
    End Function

    Private Shared Function Spoken() As String
        Return String.Join(" ", DiaMain.TalkStrArr)
    End Function

    ' ---- Issue "Map taps", town side ----

    <Fact>
    Public Sub TapWalksTheHeroToTheTappedCell()
        NewTown()
        Assert.Equal(10, DiaMain.GameVars.ScrLhsX + DiaMain.GameVars.CharX)
        TapCell(12, 28)
        Assert.Equal(2, CInt(DiaMain.GameVars.DestX))
        Assert.Equal(3, CInt(DiaMain.GameVars.DestY))
        For i As Integer = 1 To 3000
            Tick()
            If DiaMain.GameVars.ScrLhsX + DiaMain.GameVars.CharX = 12 And DiaMain.GameVars.ScrTopY + DiaMain.GameVars.CharY = 28 Then Exit For
        Next
        Assert.Equal(12, DiaMain.GameVars.ScrLhsX + DiaMain.GameVars.CharX)
        Assert.Equal(28, DiaMain.GameVars.ScrTopY + DiaMain.GameVars.CharY)
    End Sub

    <Fact>
    Public Sub TapOnEachTownspersonOpensTheirTalkAndCloseEndsIt()
        Dim Cells(,) As Integer = {{11, 19}, {11, 14}, {11, 23}, {7, 24}, {5, 20}, {1, 26}, {28, 30}, {18, 2}}
        NewTown()
        For i As Integer = 0 To 7
            StandBeside(Cells(i, 0), Cells(i, 1))
            TapCell(Cells(i, 0), Cells(i, 1))
            Assert.Equal(i, CInt(DiaMain.PerTalk))
            Assert.Equal(0, CInt(DiaMain.TalkAction))
            TapBox(125)
            Assert.Equal(-1, CInt(DiaMain.PerTalk))
            Assert.Equal(0, CInt(DiaMain.GameVars.DestX))
        Next
    End Sub

    <Fact>
    Public Sub TapOnAnAdjacentItemPicksItUp()
        NewTown()
        Dim i As Short = Items.ItemList.Length
        ReDim Preserve Items.ItemList(i)
        Items.ItemList(i).ItType = "Buckler"
        Items.LoadItemDefaults(i)
        Map.AddTreasure(9, 30, i)
        Assert.Equal(i, Map.MapList(9, 30).Treasure)
        TapCell(9, 30)
        Assert.Equal(0, CInt(Map.MapList(9, 30).Treasure))
        Assert.True(InInv(i))
        Assert.Equal(0, CInt(DiaMain.GameVars.DestX))
    End Sub

    ' ---- Issue "Town" ----

    <Fact>
    Public Sub GossipSpeaksAWholeLineOfTheTownspersonsOwn()
        NewTown()
        StandBeside(11, 19)
        TapCell(11, 19)
        TapBox(60)
        Assert.Equal(6, CInt(DiaMain.TalkAction))
        TapBox(60)
        Assert.Equal(7, CInt(DiaMain.TalkAction))
        ' Ogden's gossip lines are 50 to 57, and the box shows the whole line.
        Dim Lines As New List(Of String)
        For n As Integer = 50 To 57
            Lines.Add(DialogueLine(n))
        Next
        Assert.Contains(Spoken(), Lines)
        TapBox(125)
        Assert.Equal(0, CInt(DiaMain.TalkAction))
        Assert.Equal(0, CInt(DiaMain.PerTalk))
    End Sub

    ''' <summary>Opens the gossip list and taps its first quest row.</summary>
    Private Shared Sub AssertFirstQuestRowSpeaks(ByVal Line As Integer)
        TapBox(60)
        TapBox(70)
        Assert.Equal(DialogueLine(Line), Spoken())
        TapBox(125)
    End Sub

    <Fact>
    Public Sub QuestRowPlaysTheQuestDrawnOnIt()
        NewTown()
        StandBeside(11, 19)
        TapCell(11, 19)
        ' Each time the first quest drawn is the second one set; the first one set draws no row.
        With DiaMain.GameVars
            .GharbadQuest = 2 : .LeoricQuest = 2
            AssertFirstQuestRowSpeaks(97)
            .GharbadQuest = 0 : .OgdenQuest = 3
            AssertFirstQuestRowSpeaks(97)
            .OgdenQuest = 0 : .LeoricQuest = 0 : .ZharQuest = 2 : .MushroomQuest = 3
            AssertFirstQuestRowSpeaks(162)
            .ZharQuest = 0 : .MushroomQuest = 0 : .AnvilQuest = 2 : .BoneQuest = 2
            AssertFirstQuestRowSpeaks(151)
        End With
    End Sub

    <Fact>
    Public Sub QuestTalkWoundedTownsmanAndPepinsWater()
        NewTown()
        DiaMain.GameVars.ButcherQuest = 1
        StandBeside(27, 6)
        TapCell(27, 6)
        Assert.Equal(8, CInt(DiaMain.PerTalk))
        Assert.Equal(2, CInt(DiaMain.GameVars.ButcherQuest))
        Assert.Equal(DialogueLine(77), Spoken())
        TapBox(125)
        Assert.Equal(-1, CInt(DiaMain.PerTalk))
        DiaMain.GameVars.WaterQuest = 1
        StandBeside(5, 20)
        TapCell(5, 20)
        Assert.Equal(9, CInt(DiaMain.PerTalk))
        Assert.Equal(2, CInt(DiaMain.GameVars.WaterQuest))
        Assert.Equal(DialogueLine(86), Spoken())
        TapBox(125)
        ' The spring cleansed, Pepin drops his reward beside him.
        DiaMain.GameVars.WaterQuest = 9
        TapCell(5, 20)
        Assert.Equal(10, CInt(DiaMain.GameVars.WaterQuest))
        Assert.Equal(DialogueLine(95), Spoken())
        Assert.Equal("Ring of Truth", Items.ItemList(Map.MapList(5, 21).Treasure).ItType)
    End Sub

    <Fact>
    Public Sub BuyingFromGriswoldMovesGoldAndItem()
        NewTown()
        AddGold(5000)
        StandBeside(11, 23)
        TapCell(11, 23)
        TapBox(70)
        Assert.Equal(2, CInt(DiaMain.TalkAction))
        Dim It As Items.ItemVar = Items.GriswIt(0)
        Dim Gold As Long = GameMenus.CalcGold()
        Dim n As Integer = Items.ItemList.Length
        Dim Stock As Integer = Items.GriswIt.Count
        TapBox(60)
        Assert.Equal(Gold - It.Value, GameMenus.CalcGold())
        Assert.Equal(It.ItType, Items.ItemList(n).ItType)
        Assert.True(InInv(n))
        Assert.Equal(Stock - 1, Items.GriswIt.Count)
    End Sub

    <Fact>
    Public Sub SellingAndRepairingThroughGriswold()
        NewTown()
        StandBeside(11, 23)
        ' Sell: the inventory opens in sell mode; the club (value 20) is lifted and sold for 5.
        TapCell(11, 23)
        TapBox(90)
        Assert.Equal(-1, CInt(DiaMain.PerTalk))
        Assert.True(GameMenus.SellItem)
        Assert.Equal(5, CInt(DiabChar.CharVar.InvCells(2, 0)))
        TapInv(45, 118)
        TapInv(20, 18)
        Assert.Equal(0, CInt(DiabChar.CharVar.InvCells(2, 0)))
        Assert.Equal(105, GameMenus.CalcGold())
        GameMenus.CloseMenus()
        ' Repair: the sword, worn down to 2, comes back to its type's full durability.
        Dim Sword As Short = DiabChar.CharVar.ItHand1
        Items.ItemList(Sword).CurrDurability = 2
        Dim Cost As Short = GameMenus.RepairCost(Items.ItemList(Sword), Sword)
        Assert.True(Cost > 0)
        TapCell(11, 23)
        TapBox(100)
        Assert.True(GameMenus.RepairItem)
        TapInv(20, 50)
        TapInv(20, 18)
        Assert.Equal(Items.FindItType(Sword).Durability, Items.ItemList(Sword).CurrDurability)
        Assert.Equal(105 - Cost, GameMenus.CalcGold())
        TapInv(20, 50)
        Assert.Equal(Sword, DiabChar.CharVar.ItHand1)
        GameMenus.CloseMenus()
        ' Sold with no room for its gold, the pile full and every cell taken: the gold falls at
        ' the hero's feet.
        For Each c As Short In DiabChar.CharVar.InvCells
            If c > 0 AndAlso Items.ItemList(c).ItType = "Gold" Then Items.ItemList(c).Count = 5000
        Next
        For i As Integer = 0 To 9
            For j As Integer = 0 To 3
                If DiabChar.CharVar.InvCells(i, j) = 0 Then
                    ReDim Preserve Items.ItemList(Items.ItemList.Length)
                    Items.ItemList(Items.ItemList.Length - 1).ItType = "Ring"
                    Items.LoadItemDefaults(CShort(Items.ItemList.Length - 1))
                    DiabChar.CharVar.InvCells(i, j) = CShort(Items.ItemList.Length - 1)
                End If
            Next
        Next
        Dim Gold As Long = GameMenus.CalcGold(), Pay As Integer = CInt(Items.ItemList(Sword).Value / 4)
        TapCell(11, 23)
        TapBox(90)
        TapInv(20, 50)
        TapInv(20, 18)
        Assert.Equal(0, CInt(DiabChar.CharVar.ItHand1))
        Assert.Equal(Gold, GameMenus.CalcGold())
        Dim Dropped As Short = CShort(Items.ItemList.Length - 1)
        Assert.Equal(Pay, Items.ItemList(Dropped).Count)
        Dim OnGround As Boolean = False
        For Each c As Map.MapCell In Map.MapList
            OnGround = OnGround Or c.Treasure = Dropped
        Next
        Assert.True(OnGround)
        GameMenus.CloseMenus()
    End Sub

    <Fact>
    Public Sub CainIdentifiesForAHundredGoldAndRefusesLess()
        NewTown()
        Dim Club As Short = DiabChar.CharVar.InvCells(2, 0)
        Items.ItemList(Club).Identified = False
        StandBeside(7, 24)
        TapCell(7, 24)
        ' The new hero's 100 gold pays exactly.
        Assert.Equal(100, GameMenus.CalcGold())
        TapBox(70)
        Assert.True(Items.ItemList(Club).Identified)
        Assert.Equal(0, GameMenus.CalcGold())
        Items.ItemList(Club).Identified = False
        AddGold(60)
        TapBox(70)
        Assert.False(Items.ItemList(Club).Identified)
        Assert.Equal(60, GameMenus.CalcGold())
    End Sub

    <Fact>
    Public Sub WirtShowsHisItemForFiftyGold()
        NewTown()
        StandBeside(18, 2)
        TapCell(18, 2)
        TapBox(70)
        Assert.Equal(5, CInt(DiaMain.TalkAction))
        Assert.Equal(50, GameMenus.CalcGold())
        ' His item costs far more than the 50 left: nothing changes hands.
        Dim n As Integer = Items.ItemList.Length
        TapBox(60)
        Assert.Equal(n, Items.ItemList.Length)
        Assert.Equal(50, GameMenus.CalcGold())
        ' The last 50 pay exactly for another look.
        TapBox(125)
        TapBox(70)
        Assert.Equal(5, CInt(DiaMain.TalkAction))
        Assert.Equal(0, GameMenus.CalcGold())
    End Sub

    <Fact>
    Public Sub StairsLeadToLevelOneAndBackToFreshStock()
        NewTown()
        StandBeside(29, 6)
        TapCell(29, 6)
        For i As Integer = 1 To 3000
            If DiaMain.GameVars.LevelNo <> 0 Then Exit For
            Tick()
        Next
        DiaMain.MainTimer.Enabled = False
        Assert.Equal(1, CInt(DiaMain.GameVars.LevelNo))
        Assert.Equal(DiaMain.GameVars.MapEntryX - 1, DiaMain.GameVars.ScrLhsX + DiaMain.GameVars.CharX)
        ' Up the stairs again: town, with Griswold's stock made anew rather than added to.
        DiaMain.GameVars.DestX = 1
        For i As Integer = 1 To 3000
            If DiaMain.GameVars.LevelNo = 0 Then Exit For
            DiaMain.OnMainTimer(Nothing, Nothing)
        Next
        DiaMain.MainTimer.Enabled = False
        Assert.Equal(0, CInt(DiaMain.GameVars.LevelNo))
        Assert.Equal(6, Items.GriswPrIt.Count)
        Assert.InRange(Items.GriswIt.Count, 11, 20)
        ' A shop's "sharp" is priced within its own span, 50 to 160; durability suffixes read
        ' with the sign of what they do.
        Dim IVar As Items.ItemVar
        IVar.ItType = "Dagger"
        IVar = Items.TnDefaultMagicItem(Items.LoadShopItemDefaults(IVar))
        IVar.Value = 0
        IVar = Items.TnAddPrefixInfo(IVar, "sharp")
        Assert.InRange(IVar.Value, 50, 160)
        IVar.Affects = ""
        IVar = Items.TnAddSuffixInfo(IVar, "sturdiness")
        Assert.Matches("^\+\d+% Durability$", IVar.Affects)
        IVar.Affects = ""
        IVar = Items.TnAddSuffixInfo(IVar, "fragility")
        Assert.Matches("^-\d+% Durability$", IVar.Affects)
    End Sub

    <Fact>
    Public Sub TownspeopleIdleAnimationsLoop()
        NewTown()
        ' From (10, 19) the first five townspeople are on screen.
        StandBeside(11, 19)
        Dim Folk As Array = GetType(Monster).GetField("MonList", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
        Dim Seen(4) As HashSet(Of Integer)
        For i As Integer = 0 To 4
            Seen(i) = New HashSet(Of Integer)
        Next
        For t As Integer = 1 To 400
            Tick()
            ' Drawing each frame fails if a counter leaves its picture strip.
            DiaMain.DrawMain(2)
            For i As Integer = 0 To 4
                Seen(i).Add(CInt(CObj(Folk.GetValue(i)).MonActCounter))
            Next
        Next
        For i As Integer = 0 To 4
            Assert.True(Seen(i).Count > 1)
        Next
    End Sub
End Class
