Imports System.Linq
Imports System.Reflection

''' <summary>
''' The panels of the lower bar: character sheet, inventory and belt, spell book, quest log and the
''' menu button. Taps are given in the game's 320x240 units and sent as the form sends them while
''' the timer is stopped: above MainTop to UpperClick, below it to LowerClick.
''' </summary>
Public Class PanelTests
    Private R As Short

    ' Lower bar buttons, the belt's first two slots, and the inventory's Drop and Use boxes.
    Private ReadOnly CharBtn As New Point(20, 185), QuestBtn As New Point(20, 197), MenuBtn As New Point(20, 230)
    Private ReadOnly InvBtn As New Point(290, 185), BookBtn As New Point(290, 197), SpellBtn As New Point(290, 220)
    Private ReadOnly Belt1 As New Point(108, 185), Belt2 As New Point(124, 185)
    Private ReadOnly Head As New Point(240, 15), Hand1 As New Point(180, 60), Hand2 As New Point(300, 60)
    Private ReadOnly DropBox As New Point(180, 18), UseBox As New Point(290, 18)

    Private Sub Start(ByVal Prefix As String)
        If Game.Form.Status = 12 Then Game.Form.Status = 0
        Game.Form.SpellOnly = False
        Game.NewGame(Prefix)
        GameMenus.CloseMenus()
        DiaMain.MainTimer.Enabled = False
        R = Game.Form.ResType
    End Sub

    Private Sub Tap(ByVal P As Point)
        If P.Y * R < Map.MainTop.Height Then
            GameMenus.UpperClick(CShort(P.X * R), CShort(P.Y * R))
        Else
            GameMenus.LowerClick(CShort(P.X * R), CShort(P.Y * R))
        End If
    End Sub

    Private Function Cell(ByVal X As Integer, ByVal Y As Integer) As Point
        Return New Point(175 + 15 * X, 119 + 14 * Y)
    End Function

    Private Function NewItem(ByVal ItType As String) As Short
        Dim i As Short = CShort(ItemList.Length)
        ReDim Preserve ItemList(i)
        ItemList(i).ItType = ItType
        Items.LoadItemDefaults(i)
        Return i
    End Function

    ''' <summary>Every quest at 0 except the given name, stage pairs.</summary>
    Private Sub SetQuests(ByVal ParamArray NameStage() As Object)
        Dim gv As ValueType = DiaMain.GameVars ' not Object, which Visual Basic would copy on every call
        For Each f As FieldInfo In GetType(DiaMain.GameInfo).GetFields()
            If f.Name.EndsWith("Quest") Then f.SetValue(gv, CByte(0))
        Next
        For i As Integer = 0 To NameStage.Length - 1 Step 2
            GetType(DiaMain.GameInfo).GetField(CStr(NameStage(i))).SetValue(gv, CByte(NameStage(i + 1)))
        Next
        DiaMain.GameVars = CType(gv, DiaMain.GameInfo)
    End Sub

    ''' <summary>True when the talk box shows the start of Dialogue.dia's line N.</summary>
    Private Function Says(ByVal N As Integer) As Boolean
        Dim lines = IO.File.ReadAllLines(Game.Form.MainLoc & "Data/Dialogue.dia").Where(Function(s) Not s.StartsWith("#")).ToList()
        Return DiaMain.TalkStrArr.Count > 0 AndAlso lines(N - 1).StartsWith(DiaMain.TalkStrArr(0))
    End Function

    Private Function Pic(ByVal Name As String) As Bitmap
        Return New Bitmap((Game.Form.ImgLoc & Name).Replace("\"c, "/"c))
    End Function

    Friend Shared Function Screen() As Bitmap
        Return CType(GetType(Drawing).GetField("DrScr", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Bitmap)
    End Function

    <Fact>
    Public Sub CharacterSheetSpendsPointsAndIgnoresOtherTaps()
        Start("w")
        CharVar.DisbPoints = 3
        CharVar.BaseMag = 50
        Dim str As Short = CharVar.BaseStr, vit As Short = CharVar.BaseVit, hp As Short = CharVar.CurrHP
        Tap(CharBtn)
        Assert.False(DiaMain.MainTimer.Enabled)
        Tap(New Point(75, 75))  ' strength
        Tap(New Point(75, 89))  ' magic, at the warrior's cap of 50
        Tap(New Point(75, 115)) ' vitality
        Assert.Equal(str + 1, CharVar.BaseStr)
        Assert.Equal(50, CInt(CharVar.BaseMag))
        Assert.Equal(vit + 1, CharVar.BaseVit)
        Assert.True(CharVar.CurrHP > hp)
        Assert.Equal(1, CInt(CharVar.DisbPoints))
        Tap(New Point(75, 75))
        ' No points left: taps on the sheet, where the spell book's icons would be, change nothing.
        Spells(2).SpellLvl = 1
        ActiveSpell = 2
        Tap(New Point(75, 75))
        Tap(New Point(10, 40))
        Assert.Equal(str + 2, CharVar.BaseStr)
        Assert.Equal(2, CInt(ActiveSpell))
        ActiveSpell = -1
        Tap(New Point(10, 30))
        Assert.Equal(-1, CInt(ActiveSpell))
        Assert.Equal(Color.SteelBlue, GameMenus.GetStatColour(10, 12))
        Assert.Equal(Color.Crimson, GameMenus.GetStatColour(12, 10))
        Assert.Equal(Color.White, GameMenus.GetStatColour(10, 10))
    End Sub

    <Fact>
    Public Sub InventoryPicksUpPlacesEquipsAndSwaps()
        Start("w")
        ReDim CharVar.InvCells(9, 3)
        Dim club As Short = NewItem("Club"), sword As Short = CharVar.ItHand1, buckler As Short = CharVar.ItHand2
        GameMenus.AddToInv(club)
        Tap(InvBtn)
        Tap(Cell(0, 1))                       ' any cell of the club lifts it
        Assert.Equal(0, CInt(CharVar.InvCells(0, 0)))
        Tap(Cell(4, 0))                       ' and puts it down with its top cell there
        Assert.Equal(club, CharVar.InvCells(4, 0))
        Assert.Equal(-club, CInt(CharVar.InvCells(4, 2)))
        Tap(Cell(4, 2))
        Tap(Hand1)                            ' swapped with the sword, which is now held
        Assert.Equal(club, CharVar.ItHand1)
        Tap(Head)                             ' a sword is no helmet
        Assert.Equal(0, CInt(CharVar.ItHead))
        Tap(Cell(6, 0))
        Assert.Equal(sword, CharVar.InvCells(6, 0))
        ' A two-handed sword needs 75 strength and both hands.
        Dim great As Short = NewItem("Great Sword")
        GameMenus.AddToInv(great)
        Tap(Cell(0, 0))
        Tap(Hand1)
        Assert.Equal(club, CharVar.ItHand1)
        CharVar.BaseStr = 100
        DiabChar.CalcStats()
        Tap(Hand1)
        Tap(Hand2)
        Assert.Equal(club, CharVar.ItHand1)
        Assert.Equal(buckler, CharVar.ItHand2)
        Tap(Cell(0, 0))
        Tap(Hand2)                            ' shield off
        Tap(Cell(8, 0))
        Tap(Cell(0, 0))
        Tap(Hand1)
        Assert.Equal(great, CharVar.ItHand1)
        Tap(Cell(0, 0))                       ' the club back into the pack
        Assert.Equal("s", CharVar.CharWeapPrefix)
        Tap(Hand2)                            ' the second hand's box holds the same sword
        Assert.Equal(0, CInt(CharVar.ItHand1))
        Tap(Hand1)
        GameMenus.CloseMenus()
        Assert.Equal(great, CharVar.ItHand1)
        Assert.Equal(1, CInt(Game.Form.Status))
    End Sub

    <Fact>
    Public Sub InventoryDropsUsesAndIdentifies()
        Start("w")
        ReDim CharVar.InvCells(9, 3)
        Dim x As Integer = DiaMain.GameVars.ScrLhsX + DiaMain.GameVars.CharX, y As Integer = DiaMain.GameVars.ScrTopY + DiaMain.GameVars.CharY
        Map.MapList(x, y).Treasure = 0
        Dim book As Short = NewItem("Book of Firebolt")
        GameMenus.AddToInv(book)
        Dim amulet As Short = NewItem("Ring"), ring As Short = NewItem("Ring")
        Dim pot As Short = NewItem("Potion of Healing"), elixir As Short = NewItem("Elixir of Strength"), scroll As Short = NewItem("Scroll of Identify")
        ItemList(ring).Identified = False
        For Each i As Short In {amulet, ring, pot, elixir, scroll}
            CharVar.InvCells(i - amulet, 3) = i
        Next
        Tap(InvBtn)
        Tap(Cell(0, 3))
        Tap(DropBox)                           ' onto the map at the hero's feet
        Assert.Equal(amulet, Map.MapList(x, y).Treasure)
        Dim str As Short = CharVar.BaseStr
        CharVar.CurrHP = 1
        Spells(1).SpellLvl = 0
        For Each c As Point In {Cell(2, 3), Cell(3, 3), Cell(0, 0), Cell(4, 3)}
            Tap(c)
            Tap(UseBox)
        Next
        Assert.True(CharVar.CurrHP > 1)
        Assert.Equal(str + 1, CharVar.BaseStr)
        Assert.Equal(1, CInt(Spells(1).SpellLvl))
        ' A fourth Fire Wall book lasts 40 s; a level 1 hero's fourth Healing book costs nothing.
        Spells(8).SpellLvl = 3 : Spells(4).SpellLvl = 3
        GameMenus.UseItem(NewItem("Book of Fire Wall"))
        GameMenus.UseItem(NewItem("Book of Healing"))
        Assert.Equal({40000, 0}, {Spells(8).Duration, CInt(Spells(4).ManaCost)})
        Tap(Cell(1, 3))                        ' identified by the scroll, and lifted
        Assert.True(ItemList(ring).Identified)
        GameMenus.CloseMenus()                 ' a held item falls to the map
        Assert.Equal(0, CInt(CharVar.InvCells(1, 3)))
        Assert.Contains(ring, Enumerable.Range(x - 1, 3).SelectMany(Function(cx) Enumerable.Range(y - 1, 3).Select(Function(cy) Map.MapList(cx, cy).Treasure)))
    End Sub

    <Fact>
    Public Sub GoldPilesMergeUpTo5000()
        Start("w")
        ReDim CharVar.InvCells(9, 3)
        Dim pile As Short = NewItem("Gold"), held As Short = NewItem("Gold"), more As Short = NewItem("Gold")
        ItemList(pile).Count = 4500
        ItemList(held).Count = 800
        ItemList(more).Count = 50
        CharVar.InvCells(0, 0) = pile
        Tap(InvBtn)
        GameMenus.AddToInv(more)               ' joins the pile
        Assert.Equal(4550L, GameMenus.CalcGold())
        CharVar.InvCells(5, 0) = held
        Tap(Cell(5, 0))
        Tap(Cell(0, 0))                        ' tops the pile up; the rest stays held
        Assert.Equal(5000, ItemList(pile).Count)
        Tap(Cell(1, 0))
        Assert.Equal(held, CharVar.InvCells(1, 0))
        Assert.Equal(5350L, GameMenus.CalcGold())
        ' A held sword is not swapped with a pile, and the pile stays as it was.
        Tap(Hand1)
        Tap(Cell(1, 0))
        Assert.Equal(held, CharVar.InvCells(1, 0))
        Assert.Equal(5350L, GameMenus.CalcGold())
    End Sub

    <Fact>
    Public Sub BeltUsesWhileRunningAndHoldsOnlyPotionsAndScrolls()
        Start("w")
        CharVar.Quick1 = NewItem("Potion of Healing")
        CharVar.CurrHP = 1
        DiaMain.MainTimer.Enabled = True
        Tap(Belt1)
        DiaMain.MainTimer.Enabled = False
        Assert.Equal(0, CInt(CharVar.Quick1))
        Assert.True(CharVar.CurrHP > 1)
        Dim scroll As Short = NewItem("Scroll of Town Portal")
        CharVar.Quick1 = scroll
        CharVar.Quick2 = 0
        Tap(InvBtn)
        Tap(Belt1)
        Tap(Belt2)
        Assert.Equal(0, CInt(CharVar.Quick1))
        Assert.Equal(scroll, CharVar.Quick2)
        Tap(Hand1)
        Tap(Belt1)
        Assert.Equal(0, CInt(CharVar.Quick1))
    End Sub

    <Fact>
    Public Sub SpellBookChoosesTheSpellAndTheSpellButtonCastsOrAims()
        Start("s")
        Magic.AddSpell("Firebolt")
        Magic.AddSpell("Healing")
        Magic.AddSpell("Lightning")
        Spells(10).SpellLvl = 12               ' its level reduction passes its cost
        ActiveSpell = -1
        Tap(BookBtn)
        Tap(New Point(10, 40))                 ' page 1, second row: Firebolt
        Assert.Equal(1, CInt(ActiveSpell))
        Tap(New Point(10, 30))                 ' between two rows
        Assert.Equal(1, CInt(ActiveSpell))
        Tap(New Point(10, 100))                ' Healing
        Assert.Equal(4, CInt(ActiveSpell))
        Tap(New Point(10, 125))                ' a spell not learned
        Assert.Equal(-1, CInt(ActiveSpell))
        Tap(New Point(10, 30))
        Assert.Equal(-1, CInt(ActiveSpell))
        Tap(New Point(60, 165))                ' page 2
        Tap(New Point(10, 80))                 ' Lightning
        Assert.Equal(10, CInt(ActiveSpell))
        Tap(SpellBtn)                          ' a missile spell aims: spell-only mode
        Assert.True(Game.Form.SpellOnly)
        Tap(SpellBtn)
        Assert.False(Game.Form.SpellOnly)
        ActiveSpell = 4
        Tap(SpellBtn)                          ' others are cast at once
        Assert.Equal(4, CInt(DiabChar.CharAction))
        GameMenus.CloseMenus()
        Assert.Equal(1, CInt(Game.Form.Status))
    End Sub

    <Fact>
    Public Sub QuestLogReplaysALineAndLeavesTheQuestAsItWas()
        Start("w")
        ' Each quest alone in the log; the sign quest at 9 is ready for its reward, not listed.
        Dim wrong As New List(Of String)
        For Each q In {("ButcherQuest", 2, 77), ("GharbadQuest", 2, 106), ("LeoricQuest", 2, 96), ("WaterQuest", 2, 86), ("RockQuest", 3, 122),
                       ("ValorQuest", 2, 132), ("BlindQuest", 2, 141), ("ZharQuest", 2, 160), ("BoneQuest", 2, 150)}
            SetQuests(q.Item1, q.Item2, "OgdenQuest", 9)
            Dim n As Integer = ItemList.Length
            Tap(QuestBtn)
            Tap(New Point(200, 30))
            If Not Says(q.Item3) OrElse CInt(GetType(DiaMain.GameInfo).GetField(q.Item1).GetValue(DiaMain.GameVars)) <> q.Item2 OrElse
               DiaMain.GameVars.OgdenQuest <> 9 OrElse ItemList.Length <> n OrElse Game.Form.Status <> 1 Then wrong.Add(q.Item1)
        Next
        Assert.Empty(wrong)
        ' The rows are those the log lists: Gharbad at 3 and Anvil at 2 are not listed, the
        ' mushroom at 5 is. A tap above the first row does nothing.
        SetQuests("GharbadQuest", 3, "WaterQuest", 2, "MushroomQuest", 5, "BoneQuest", 3)
        Tap(QuestBtn)
        Tap(New Point(200, 5))
        Tap(New Point(200, 30))
        Assert.True(Says(86))
        Tap(QuestBtn)
        Tap(New Point(200, 54))
        Assert.True(Says(150))
        Assert.Equal(3, CInt(DiaMain.GameVars.GharbadQuest))
        SetQuests("AnvilQuest", 2, "BoneQuest", 3)
        DiaMain.TalkStrArr.Clear()
        Tap(QuestBtn)
        Tap(New Point(200, 30))
        Assert.True(Says(150))
        ' Closed part-way through its scroll, the text replays from its first line.
        For i As Integer = 1 To 30
            DiaMain.DrawMain(1)
        Next
        DiaMain.TownClick(CShort(150 * R), CShort(125 * R))
        Assert.Equal(-1, CInt(DiaMain.PerTalk))
        Tap(QuestBtn)
        Tap(New Point(200, 30))
        Assert.InRange(CInt(DiaMain.TalkCounter), 0, 9)
    End Sub

    <Fact>
    Public Sub MenuButtonOpensTheInGameOptions()
        Start("w")
        Dim f As DiabloWM5.Diablo = Game.Form
        Tap(MenuBtn)
        Assert.Equal(4, CInt(f.Status))
        Assert.False(DiaMain.MainTimer.Enabled)
        f.StatusZeroClick(CShort(100 * R), CShort(95 * R), 1)   ' resume (after saving)
        Assert.Equal(1, CInt(f.Status))
        Assert.True(DiaMain.MainTimer.Enabled)
        DiaMain.MainTimer.Enabled = False
        Tap(MenuBtn)
        f.StatusZeroClick(CShort(100 * R), CShort(120 * R), 1)  ' load
        Assert.Equal(5, CInt(f.Status))
        f.Status = 1
    End Sub

    <Fact>
    Public Sub PanelPicturesLandOnScreenAt640x480()
        Start("w")
        Dim scr As Bitmap = Screen()
        Drawing.DrGr.Clear(Color.Black)
        ItemList(CharVar.ItHand1).CurrDurability = 2    ' a worn sword's icon, second row
        Magic.AddSpell("Firebolt")
        ActiveSpell = 1
        Game.Form.SpellOnly = True
        CharVar.CurrHP = CharVar.MaxHP
        CharVar.CurrMana = CharVar.MaxMana
        DiaMain.DrawMainBottom(True)
        DiaMain.DrawDurabilityIcons()
        Assert.Equal(CType(Items.DurIcons(1), Bitmap).GetPixel(8, 8).ToArgb(), scr.GetPixel(600, 100).ToArgb())
        Assert.Equal(Pic("Main/BulbTop0.bmp").GetPixel(30, 6).ToArgb(), scr.GetPixel(130, 347).ToArgb())
        Assert.Equal(Pic("Main/BulbTop1.bmp").GetPixel(30, 6).ToArgb(), scr.GetPixel(500, 347).ToArgb())
        Assert.Equal(Color.Gold.ToArgb(), scr.GetPixel(566, 440).ToArgb())
        Drawing.DrGr.Clear(Color.White)
        GameMenus.WriteItemInfo(CharVar.ItHand1)         ' its black box is 120 wide, right of the name
        Assert.Equal(Color.Black.ToArgb(), scr.GetPixel(416, 391).ToArgb())
        Game.Form.SpellOnly = False
        Tap(BookBtn)
        Assert.Equal(Pic("Main/Quest.gif").GetPixel(160, 300).ToArgb(), scr.GetPixel(480, 300).ToArgb())
    End Sub

    <Fact>
    Public Sub ItemsFitOnlyWhereEveryCellIsFree()
        Start("w")
        ReDim CharVar.InvCells(9, 3)
        Dim ring As Short = NewItem("Ring"), cap As Short = NewItem("Cap"), cap2 As Short = NewItem("Cap")
        CharVar.InvCells(1, 1) = ring
        Dim v As Items.ItemVar = ItemList(cap)
        Assert.True(GameMenus.TnAddToInv(v))   ' not over the ring at (1, 1)
        Assert.Equal(ItemList.Length - 1, CInt(CharVar.InvCells(2, 0)))
        ReDim CharVar.InvCells(9, 3)
        CharVar.InvCells(1, 1) = ring
        Assert.True(GameMenus.AddToInv(cap))
        Assert.Equal(cap, CharVar.InvCells(2, 0))
        Assert.Equal(ring, CharVar.InvCells(1, 1))
        CharVar.InvCells(8, 2) = cap2 : CharVar.InvCells(9, 2) = -cap2 : CharVar.InvCells(8, 3) = -cap2 : CharVar.InvCells(9, 3) = -cap2
        Tap(InvBtn)
        Tap(Cell(2, 0))
        Tap(Cell(0, 0))                        ' refused: the ring is in the way
        Assert.Equal(0, CInt(CharVar.InvCells(0, 0)))
        Assert.Equal(ring, CharVar.InvCells(1, 1))
        Tap(Cell(9, 3))                        ' refused swap: the other cap stays where it was
        Assert.Equal(cap2, CharVar.InvCells(8, 2))
        Assert.Equal(-cap2, CInt(CharVar.InvCells(9, 3)))
        Tap(Cell(2, 0))
        Assert.Equal(cap, CharVar.InvCells(2, 0))
    End Sub
End Class
