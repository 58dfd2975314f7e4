''' <summary>
''' Module state for the in-game menus: cached panel pictures, which panels are open, the held item,
''' and the Sell, Repair and Identify modes.
''' </summary>
Public Module GameMenus

    Dim CharScr As Image
    Dim InvScr As Image
    Dim SpellScr As Image
    Dim QuestScr As Image
    Dim StatsUp As Image
    Public SpellBtns() As Image  ' array containing the spell buttons

    ' Menu status, True = Open
    Dim CharScrOpen As Boolean
    Dim InvScrOpen As Boolean
    Dim SpellScrOpen As Boolean
    Dim QuestScrOpen As Boolean

    ''' <summary>
    ''' Sell and repair modes change what the Drop box in InvClick does, and CloseMenus clears both.
    ''' </summary>
    Public SellItem As Boolean = False  ' True if selling an item
    Public RepairItem As Boolean = False
    ''' <summary>
    ''' UpperClick can select pages 1 to 4.
    ''' </summary>
    Dim SpellBookPage As Byte = 1
    ''' <summary>
    ''' Set by a Scroll of Identify. The next inventory click identifies its item and clears the
    ''' flag.
    ''' </summary>
    Dim IdentifyIt As Boolean = False

    ' Other variables
    Dim ReDrawVar As Boolean
    ''' <summary>
    ''' 0 means nothing is held. A held item sits in no cell or slot until it is placed, so
    ''' CloseMenus drops it on the floor.
    ''' </summary>
    Dim SelectedItem As Short  ' Item number of item currently picked up
    Dim CharPicPrefix As String
    Dim MagPicPrefix As String
    Dim MagRangedPic As String

    ''' <summary>
    ''' Loads once per session. A non-null CharScr means everything is already loaded, so the
    ''' class-specific InvScr is not picked again on later calls.
    ''' </summary>
    Public Sub LoadGameMenus()
        If Not CharScr Is Nothing Then Return
        ' Loads the pics for the game menus for optimom performance during the game

        CharScr = DiabGetImage("Main\Char.gif")
        InvScr = DiabGetImage("Main\Inv" & CharVar.CharPrefix & ".gif")
        SpellScr = DiabGetImage("Main\SpellBk.gif")
        QuestScr = DiabGetImage("Main\Quest.gif")
        StatsUp = DiabGetImage("Main\LvlButton.gif")

        CharScrOpen = False
        InvScrOpen = False
        SpellScrOpen = False
        QuestScrOpen = False

        ' Get spell button pictures
        ReDim SpellBtns(42)
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Dim B As Byte
        Dim SpBtnPic As Image = DiabGetImage("Main\sp.png")
        If Diablo.ResType = 1 Then
            ' The 42 icons sit in one strip. At ResType 1 the 18.5-pixel pitch is rounded by
            ' CShort, halves to even, so B = 1 starts at 18 and B = 3 at 56. ResType 2 uses a
            ' whole 37-pixel pitch.
            For B = 0 To 41
                SpellBtns(B) = GetPicSection(SpBtnPic, CShort(B * 18.5), 0, 19, 19)
            Next
        Else
            For B = 0 To 41
                SpellBtns(B) = GetPicSection(SpBtnPic, CShort(B * 37), 0, 37, 38)
            Next
        End If
        ' Only the sliced icons are kept; the strip is disposed, with collections forced around
        ' the load.
        SpBtnPic.Dispose()
        SpBtnPic = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    ''' <summary>
    ''' X and ActY are screen pixels, and every hit box is a base coordinate scaled by ResType. The
    ''' left panel always shows either the character sheet or the spell book, and the right panel
    ''' either the inventory or the quest log. The open and swap branches below keep exactly one of
    ''' each pair open, or none. DrawMenus and UpperClick depend on that pairing.
    ''' </summary>
    Public Sub LowerClick(ByVal X As Short, ByVal ActY As Short)
        ' Checks what was clicked on in the lower three buttons
        Dim PicY As Short

        ' Check user clicked on a button
        PicY = ActY - (MainTop.Height - 1)
        If X >= (3 * Diablo.ResType) And X < (41 * Diablo.ResType) Then
            ' Button 1
            If PicY >= (4 * Diablo.ResType) And PicY < (15 * Diablo.ResType) Then
                ' Check if menu is already open
                If CharScrOpen Then
                    CloseMenus()
                Else
                    ' Check if other menu is already open
                    If Not SpellScrOpen Then
                        ' Open menu
                        MainTimer.Enabled = False
                        ' Opening from closed pauses the game and pairs the sheet with the
                        ' inventory. When the spell book is open, its quest log stays and only the
                        ' left panel swaps; the timer is already stopped in that case.
                        CharScrOpen = True
                        InvScrOpen = True
                    Else
                        ' Other menu already open, just open extra bits
                        CharScrOpen = True
                        SpellScrOpen = False
                    End If
                    ' Snapshot of the current picture prefixes, taken once per menu session.
                    ' CloseMenus compares against it, so character and spell pictures are reloaded
                    ' only when equipment or the active spell changed. CloseMenus then clears it
                    ' to mark that no snapshot exists.
                    If CharPicPrefix = "" Then
                        CharPicPrefix = CharVar.CharArmPrefix & CharVar.CharWeapPrefix
                        MagPicPrefix = Magic.CharMagPrefix
                        MagRangedPic = Magic.MagRangedPic
                    End If
                    DrawMenus()
                End If
                ' Button 2
            ElseIf PicY >= (17 * Diablo.ResType) And PicY < (28 * Diablo.ResType) Then
                ' Check if menu is already open
                If QuestScrOpen Then
                    CloseMenus()
                Else
                    ' Check if other menu is already open
                    If Not InvScrOpen Then
                        ' Open menu
                        MainTimer.Enabled = False
                        QuestScrOpen = True
                        SpellScrOpen = True
                    Else
                        ' Other menu already open, just open extra bits
                        QuestScrOpen = True
                        InvScrOpen = False
                    End If
                    If CharPicPrefix = "" Then
                        CharPicPrefix = CharVar.CharArmPrefix & CharVar.CharWeapPrefix
                        MagPicPrefix = Magic.CharMagPrefix
                        MagRangedPic = Magic.MagRangedPic
                    End If
                    DrawMenus()
                End If
            ElseIf PicY >= (74 * Diablo.ResType) And PicY < (48 * Diablo.ResType) Then
                ' Button 3  - do nothing
            ElseIf PicY >= (50 * Diablo.ResType) And PicY < (61 * Diablo.ResType) Then
                ' Show the main menu
                MainTimer.Enabled = False
                ' Status 4 shows the main menu, and CloseMenus later sets it back to 1. The
                ' snapshot below still lets CloseMenus detect changed pictures.
                Diablo.Status = 4
                ' Centre the dialogue screen
                DrawOverlay(DrGr, New Rectangle(0, 0, Diablo.MainMenu.Width, Diablo.MainMenu.Height), Diablo.MainMenu, 96, 87)
                DrawToScreen()
                If CharPicPrefix = "" Then
                    CharPicPrefix = CharVar.CharArmPrefix & CharVar.CharWeapPrefix
                    MagPicPrefix = Magic.CharMagPrefix
                    MagRangedPic = Magic.MagRangedPic
                End If
            End If
        ElseIf X >= (279 * Diablo.ResType) And X < (316 * Diablo.ResType) Then
            ' Button 4
            If PicY >= (4 * Diablo.ResType) And PicY < (15 * Diablo.ResType) Then
                ' Check if menu is already open
                If InvScrOpen Then
                    CloseMenus()
                Else
                    ' Check if other menu is already open
                    If Not QuestScrOpen Then
                        ' Open menu
                        MainTimer.Enabled = False
                        InvScrOpen = True
                        CharScrOpen = True
                    Else
                        ' Other menu already open, just open extra bits
                        InvScrOpen = True
                        QuestScrOpen = False
                    End If
                    If CharPicPrefix = "" Then
                        CharPicPrefix = CharVar.CharArmPrefix & CharVar.CharWeapPrefix
                        MagPicPrefix = Magic.CharMagPrefix
                        MagRangedPic = Magic.MagRangedPic
                    End If
                    DrawMenus()
                End If
                ' Button 5
            ElseIf PicY >= (17 * Diablo.ResType) And PicY < (28 * Diablo.ResType) Then
                ' Check if menu is already open
                If SpellScrOpen Then
                    CloseMenus()
                Else
                    ' Check if other menu is already open
                    If Not CharScrOpen Then
                        ' Open menu
                        MainTimer.Enabled = False
                        SpellScrOpen = True
                        QuestScrOpen = True
                    Else
                        ' Other menu already open, just open extra bits
                        SpellScrOpen = True
                        CharScrOpen = False
                    End If
                    If CharPicPrefix = "" Then
                        CharPicPrefix = CharVar.CharArmPrefix & CharVar.CharWeapPrefix
                        MagPicPrefix = Magic.CharMagPrefix
                        MagRangedPic = Magic.MagRangedPic
                    End If
                    DrawMenus()
                End If
                ' Button 6
            ElseIf PicY >= (31 * Diablo.ResType) And PicY < (61 * Diablo.ResType) Then
                ' For these spell numbers the button toggles SpellOnly, redrawing the bar when
                ' turning it off. Any other spell clears SpellOnly and sets CharAction to 4.
                If ActiveSpell = 1 Or ActiveSpell = 2 Or ActiveSpell = 3 Or ActiveSpell = 6 Or ActiveSpell = 8 Or ActiveSpell = 10 Or ActiveSpell = 12 Or ActiveSpell = 13 Or ActiveSpell = 17 Then
                    If Diablo.SpellOnly Then
                        Diablo.SpellOnly = False
                        DrawMainBottom(True)
                    Else
                        Diablo.SpellOnly = True
                    End If
                Else
                    Diablo.SpellOnly = False
                    CharAction = 4
                End If
            End If
        ElseIf PicY >= (3 * Diablo.ResType) And PicY < (18 * Diablo.ResType) Then
            ' Clicked on belt
            ' Buttons 9 - 16
            If X >= (102 * Diablo.ResType) And X < (116 * Diablo.ResType) Then
                ' Button 9
                CharVar.Quick1 = BeltClick(CharVar.Quick1)
                DrawMainBottom(True)
                DrawToScreen()
            ElseIf X >= (117 * Diablo.ResType) And X < (131 * Diablo.ResType) Then
                ' Button 10
                CharVar.Quick2 = BeltClick(CharVar.Quick2)
                DrawMainBottom(True)
                DrawToScreen()
            ElseIf X >= (131 * Diablo.ResType) And X < (145 * Diablo.ResType) Then
                ' Button 11
                CharVar.Quick3 = BeltClick(CharVar.Quick3)
                DrawMainBottom(True)
                DrawToScreen()
            ElseIf X >= (146 * Diablo.ResType) And X < (160 * Diablo.ResType) Then
                ' Button 12
                CharVar.Quick4 = BeltClick(CharVar.Quick4)
                DrawMainBottom(True)
                DrawToScreen()
            ElseIf X >= (160 * Diablo.ResType) And X < (174 * Diablo.ResType) Then
                ' Button 13
                CharVar.Quick5 = BeltClick(CharVar.Quick5)
                DrawMainBottom(True)
                DrawToScreen()
            ElseIf X >= (175 * Diablo.ResType) And X < (189 * Diablo.ResType) Then
                ' Button 14
                CharVar.Quick6 = BeltClick(CharVar.Quick6)
                DrawMainBottom(True)
                DrawToScreen()
            ElseIf X >= (189 * Diablo.ResType) And X < (203 * Diablo.ResType) Then
                ' Button 15
                CharVar.Quick7 = BeltClick(CharVar.Quick7)
                DrawMainBottom(True)
                DrawToScreen()
            ElseIf X >= (204 * Diablo.ResType) And X < (218 * Diablo.ResType) Then
                ' Button 16
                CharVar.Quick8 = BeltClick(CharVar.Quick8)
                DrawMainBottom(True)
                DrawToScreen()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hit boxes are in base coordinates, so X and Y are divided by ResType first. An X beyond the
    ''' character sheet's width belongs to the right panel and is passed on relative to that panel.
    ''' Otherwise the click hits the left panel.
    ''' </summary>
    Public Sub UpperClick(ByVal X As Short, ByVal Y As Short)
        ' Checks if a button on the char, inv and spllbook screens has been pressed and acts accordingly
        Dim OldHP As Short
        Dim OldMana As Short
        Dim Clicked As Boolean = False

        ' CShort rounds halves to even: with ResType 2, X = 5 gives 2 and X = 7 gives 4.
        X = CShort(X / Diablo.ResType)
        Y = CShort(Y / Diablo.ResType)


        ' Check if inventory or charsheet was clicked on
        If X > (CharScr.Width / Diablo.ResType) Then
            ' Clicked on inventory, Check if inventory already open
            If InvScrOpen Then
                InvClick(CShort(X - (CharScr.Width / Diablo.ResType)), Y)
            Else
                ' Must be quest screen open, call Quest click
                QuestClick(CShort(X - (CharScr.Width / Diablo.ResType)), Y)
            End If
        ElseIf CharScrOpen And CharVar.DisbPoints > 0 Then
            ' Clicked on Char Screen
            ' Check if user clicked on 'Add skillpoint' buttons
            If (X >= 69 And X < 89) And (Y >= 69 And Y < 81) Then
                ' Strength
                If CharVar.CharPrefix = "w" And CharVar.BaseStr >= 250 Then
                    Clicked = False
                ElseIf CharVar.CharPrefix = "r" And CharVar.BaseStr >= 55 Then
                    Clicked = False
                ElseIf CharVar.CharPrefix = "s" And CharVar.BaseStr >= 45 Then
                    Clicked = False
                Else
                    CharVar.BaseStr += 1
                    CharVar.CurrStr += 1
                    Clicked = True
                End If
            ElseIf (X >= 69 And X < 89) And (Y >= 83 And Y < 95) Then
                ' Magic
                If CharVar.CharPrefix = "w" And CharVar.BaseMag >= 50 Then
                    Clicked = False
                ElseIf CharVar.CharPrefix = "r" And CharVar.BaseMag >= 70 Then
                    Clicked = False
                ElseIf CharVar.CharPrefix = "s" And CharVar.BaseMag >= 250 Then
                    Clicked = False
                Else
                    CharVar.BaseMag += 1
                    CharVar.CurrMag += 1
                    Clicked = True
                End If
            ElseIf (X >= 69 And X < 89) And (Y >= 97 And Y < 109) Then
                ' Dexterity
                If CharVar.CharPrefix = "w" And CharVar.BaseDex >= 60 Then
                    Clicked = False
                ElseIf CharVar.CharPrefix = "r" And CharVar.BaseDex >= 250 Then
                    Clicked = False
                ElseIf CharVar.CharPrefix = "s" And CharVar.BaseDex >= 85 Then
                    Clicked = False
                Else
                    CharVar.BaseDex += 1
                    CharVar.CurrDex += 1
                    Clicked = True
                End If
            ElseIf (X >= 69 And X < 89) And (Y >= 111 And Y < 123) Then
                ' Vitality
                If CharVar.CharPrefix = "w" And CharVar.BaseVit >= 100 Then
                    Clicked = False
                ElseIf CharVar.CharPrefix = "r" And CharVar.BaseVit >= 80 Then
                    Clicked = False
                ElseIf CharVar.CharPrefix = "s" And CharVar.BaseVit >= 80 Then
                    Clicked = False
                Else
                    CharVar.BaseVit += 1
                    CharVar.CurrVit += 1
                    Clicked = True
                End If
            End If
            If Clicked Then
                ' Lower no of remaining disb points by 1
                CharVar.DisbPoints -= 1
                Clicked = False

                ' Check if a vit increase has been put into effect. If it has, then adjust current hp and mana accordingly
                OldHP = CharVar.BaseHP
                OldMana = CharVar.BaseMana
                CalcHPMana()
                CharVar.CurrHP += CharVar.BaseHP - OldHP
                CharVar.CurrMana += CharVar.BaseMana - OldMana

                ' Recalculate character's stats
                CalcStats()
                CalcAC()
                CalcDam()

                ' Redraw screen
                DrawMenus()
                DrawMainBottom(True)
                WriteItemInfo(SelectedItem)
                DrawToScreen()
            End If
        ElseIf Not CharScrOpen Then
            ' Clicked on SpellBook
            ' Check for 'page flip' buttons
            If (X >= 4 And X < 41) And (Y >= 161 And Y < 174) Then
                ' Page 1
                SpellBookPage = 1
                Clicked = True
            ElseIf (X >= 42 And X < 79) And (Y >= 161 And Y < 174) Then
                ' Page 2
                SpellBookPage = 2
                Clicked = True
            ElseIf (X >= 80 And X < 117) And (Y >= 161 And Y < 174) Then
                ' Page 3
                SpellBookPage = 3
                Clicked = True
            ElseIf (X >= 118 And X < 155) And (Y >= 161 And Y < 174) Then
                ' Page 4
                SpellBookPage = 4
                Clicked = True
            ElseIf X >= 5 And X < 24 Then
                ' Spell X
                If Y >= 9 And Y < 29 Then
                    ' Check for spell buttons
                    ActiveSpell = CSByte(7 * (SpellBookPage - 1))
                ElseIf Y >= 31 And Y < 51 Then
                    ' Spell X
                    ActiveSpell = CSByte(1 + (7 * (SpellBookPage - 1)))
                ElseIf Y >= 52 And Y < 72 Then
                    ' Spell X
                    ActiveSpell = CSByte(2 + (7 * (SpellBookPage - 1)))
                ElseIf Y >= 74 And Y < 94 Then
                    ' Spell X
                    ActiveSpell = CSByte(3 + (7 * (SpellBookPage - 1)))
                ElseIf Y >= 95 And Y < 115 Then
                    ' Spell X
                    ActiveSpell = CSByte(4 + (7 * (SpellBookPage - 1)))
                ElseIf Y >= 117 And Y < 137 Then
                    ' Spell X
                    ActiveSpell = CSByte(5 + (7 * (SpellBookPage - 1)))
                ElseIf Y >= 138 And Y < 158 Then
                    ' Spell X
                    ActiveSpell = CSByte(6 + (7 * (SpellBookPage - 1)))
                End If
                ' If no row band matched, ActiveSpell keeps its previous value, -1 included. An
                ' unlearned spell (SpellLvl 0) is cleared to -1. A learned one switches the magic
                ' picture prefixes, which CloseMenus compares against its snapshot.
                Clicked = True
                If ActiveSpell = -1 OrElse Spells(ActiveSpell).SpellLvl = 0 Then
                    ActiveSpell = -1
                Else
                    Magic.CharMagPrefix = Spells(ActiveSpell).PicName
                    Magic.MagRangedPic = Spells(ActiveSpell).RangedPic
                End If
            End If

            If Clicked Then
                ' Redraw screen
                Clicked = False
                DrawMenus()
                DrawMainBottom(True)
                DrawToScreen()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Leaves every menu closed and the game running again. Stats are recalculated before the
    ''' ranged check and the picture reloads, because both depend on the equipment as it is now.
    ''' </summary>
    Public Sub CloseMenus()
        ' Closes all the menus
        CharScrOpen = False
        InvScrOpen = False
        SpellScrOpen = False
        QuestScrOpen = False
        SellItem = False
        RepairItem = False
        Diablo.Status = 1 ' This terminates the inventory lockups
        ' Make sure bonuses from new inv are applied
        CalcStats()
        CalcAC()
        CalcDam()
        ' Make sure right melee/ranged pics are used
        If FindItType(CharVar.ItHand1).ItemClass = "B" Then
            CharVar.IsRanged = True
        Else
            CharVar.IsRanged = False
        End If
        ' Remove leftover character pictures
        If CharPicPrefix <> CharVar.CharArmPrefix & CharVar.CharWeapPrefix Then LoadCharPics()
        CharPicPrefix = ""
        If MagPicPrefix <> Magic.CharMagPrefix Then LoadCharMagPics()
        MagPicPrefix = ""
        If MagRangedPic <> Magic.MagRangedPic Then LoadCharMagRangedPics()
        MagRangedPic = ""
        ' Drop any item still held
        If SelectedItem <> 0 Then
            AddTreasure(CByte(GameVars.ScrLhsX + GameVars.CharX), CByte(GameVars.ScrTopY + GameVars.CharY), SelectedItem)
            SelectedItem = 0
        End If
        ' Start up game again
        StartMainTimer()
        DrawMain(1)
    End Sub

    ''' <summary>
    ''' The left panel is the character sheet if open, otherwise the spell book. The right panel is
    ''' the inventory if open, otherwise the quest log. This relies on LowerClick keeping one panel
    ''' of each pair open.
    ''' </summary>
    Public Sub DrawMenus()
        ' Draws the screens, this is used if the screens contain objects that can change, for instance spell icons.

        ' Draw Char Screen if open
        If CharScrOpen Then
            ' Back Screen
            DiabDrawImage(CharScr, 0, 0)
            ' Char Name, centered on 42,8
            WriteGametext(CharVar.CharName, CShort(42 - (4 * (CharVar.CharName.Length / 2))), 8, 7, Color.White)
            ' Char Prefix
            If CharVar.CharPrefix = "r" Then
                WriteGametext("Rogue", 109, 8, 7, Color.White)
            ElseIf CharVar.CharPrefix = "w" Then
                WriteGametext("Warrior", 105, 8, 7, Color.White)
            ElseIf CharVar.CharPrefix = "s" Then
                WriteGametext("Sorceror", 101, 8, 7, Color.White)
            End If
            ' Character Level, centered on 40,27
            WriteGametext(CStr(CharVar.Level), 40, 27, 7, Color.White)
            ' Current Experience, centered on 129,27
            WriteGametext(CStr(CharVar.XP), CShort(129 - (4 * ((CStr(CharVar.XP)).Length / 2))), 27, 7, Color.White)
            ' XP Needed for next level, centered on 129,41
            WriteGametext(CStr(NextLevelXP()), CShort(129 - (4 * ((CStr(NextLevelXP())).Length / 2))), 41, 7, Color.White)
            Dim sx, sy As String
            sx = CStr(CharVar.BaseStr) : sy = CStr(CharVar.CurrStr)
            ' Strength, centered on 55,69
            WriteGametext(sx, CShort(55 - (4 * (sx.Length / 2))), 69, 7, Color.White)
            ' Current Strength, centered on 78,69
            WriteGametext(sy, CShort(78 - (4 * (sy.Length / 2))), 69, 7, GetStatColour(CharVar.BaseStr, CharVar.CurrStr))
            sx = CStr(CharVar.BaseMag) : sy = CStr(CharVar.CurrMag)
            ' Magic, centered on 55,83
            WriteGametext(sx, CShort(55 - (4 * (sx.Length / 2))), 83, 7, Color.White)
            ' Current Magic, centered on 78,83
            WriteGametext(sy, CShort(78 - (4 * (sy.Length / 2))), 83, 7, GetStatColour(CharVar.BaseMag, CharVar.CurrMag))
            sx = CStr(CharVar.BaseDex) : sy = CStr(CharVar.CurrDex)
            ' Dexterity, centered on 55,97
            WriteGametext(sx, CShort(55 - (4 * (sx.Length / 2))), 97, 7, Color.White)
            ' Current Dexterity, centered on 78,97
            WriteGametext(sy, CShort(78 - (4 * (sy.Length / 2))), 97, 7, GetStatColour(CharVar.BaseDex, CharVar.CurrDex))
            sx = CStr(CharVar.BaseVit) : sy = CStr(CharVar.CurrVit)
            ' Vitality, centered on 55,111
            WriteGametext(sx, CShort(55 - (4 * (sx.Length / 2))), 111, 7, Color.White)
            ' Current Vitality, centered on 78,111
            WriteGametext(sy, CShort(78 - (4 * (sy.Length / 2))), 111, 7, GetStatColour(CharVar.BaseVit, CharVar.CurrVit))
            ' Available Bonus Points, centered on 55,125
            sx = CStr(CharVar.DisbPoints)
            WriteGametext(sx, CShort(55 - (4 * (sx.Length / 2))), 125, 7, Color.White)
            sx = CStr(CharVar.MaxHP) : sy = CStr(CharVar.CurrHP)
            ' Max HP, centered on 55,144
            WriteGametext(sx, CShort(55 - (4 * (sx.Length / 2))), 144, 7, Color.White)
            ' Current HP, centered on 78,144
            WriteGametext(sy, CShort(78 - (4 * (sy.Length / 2))), 144, 7, GetStatColour(CharVar.MaxHP, CharVar.CurrHP))
            sx = CStr(CharVar.MaxMana) : sy = CStr(CharVar.CurrMana)
            ' Max Mana, centered on 55,158
            WriteGametext(sx, CShort(55 - (4 * (sx.Length / 2))), 158, 7, Color.White)
            ' Current Mana, centered on 78,158
            WriteGametext(sy, CShort(78 - (4 * (sy.Length / 2))), 158, 7, GetStatColour(CharVar.MaxMana, CharVar.CurrMana))
            ' Gold, centered on 129,65
            WriteGametext(CStr(CalcGold()), CShort(129 - (4 * ((CStr(CalcGold())).Length / 2))), 65, 7, Color.White)
            sx = CStr(CharVar.AC)
            ' Armor Class, centered on 139,83
            WriteGametext(sx, CShort(139 - (4 * (sx.Length / 2))), 83, 7, Color.White)
            ' The value is a Double: Dex 30 at level 5 gives 70, and Dex 31 gives 70.5.
            sx = CStr(50 + (CharVar.CurrDex / 2) + CharVar.Level)
            ' Chance to Hit Melee, centered on 139,97
            WriteGametext(sx, CShort(139 - (4 * (sx.Length / 2))), 97, 7, Color.White)
            ' Damage, centered on 139,111 (getting a little messy now)
            WriteGametext(CharVar.MinDam & " - " & CharVar.MaxDam, CShort(139 - (4 * ((CStr(CharVar.MinDam).Length + CStr(CharVar.MaxDam).Length + 3) / 2))), 111, 7, Color.White)
            sx = CStr(CharVar.ResMagic)
            ' Resist Magic, centered on 139,130
            WriteGametext(sx, CShort(139 - (4 * (sx.Length / 2))), 130, 7, Color.White)
            sx = CStr(CharVar.ResFire)
            ' Resist Fire, centered on 139,144
            WriteGametext(sx, CShort(139 - (4 * (sx.Length / 2))), 144, 7, Color.White)
            sx = CStr(CharVar.ResLgtning)
            ' Resist Lighning, centered on 139,158
            WriteGametext(sx, CShort(139 - (4 * (sx.Length / 2))), 158, 7, Color.White)
            ' The add buttons sit at the same X 69 and Y 69, 83, 97 and 111 that UpperClick tests,
            ' and appear only while points remain.
            If CharVar.DisbPoints > 0 Then
                DiabDrawImage(StatsUp, 69, 69)
                DiabDrawImage(StatsUp, 69, 83)
                DiabDrawImage(StatsUp, 69, 97)
                DiabDrawImage(StatsUp, 69, 111)
            End If
        Else
            DrawSpellBook()
        End If


        If InvScrOpen Then
            DrawInv()
        Else
            ' Back Screen
            DiabDrawImage(QuestScr, CShort(CharScr.Width / Diablo.ResType), 0)
            DrawQuest()
        End If

        ' Makes sure a snapshot exists for CloseMenus if DrawMenus runs before one was taken.
        If CharPicPrefix = "" Then CharPicPrefix = CharVar.CharArmPrefix & CharVar.CharWeapPrefix

        ' Redraw Magic Stuff
        DrawMainBottom(True)

        DrawToScreen()
    End Sub

    ''' <summary>
    ''' Steel blue when the current value is above the base, crimson when it is below, white when
    ''' they are equal.
    ''' </summary>
    Public Function GetStatColour(ByVal BaseStat As Short, ByVal CurrStat As Short) As System.Drawing.Color
        ' Returns the colour a stat should be displayed on the char screen as.
        If BaseStat < CurrStat Then
            Return Color.SteelBlue
        ElseIf BaseStat > CurrStat Then
            Return Color.Crimson
        Else
            Return Color.White
        End If
    End Function

    Public Sub DrawInv()
        ' Draws the inventory contents
        Dim X As Byte
        Dim Y As Byte
        Dim ItemPic As Short

        ' Inv backscreen
        DiabDrawImage(InvScr, CShort(CharScr.Width / Diablo.ResType), 0)

        ' Items in inv
        ' Head
        If CharVar.ItHead <> 0 Then
            ItemPic = FindItPicNo(CharVar.ItHead)
            ' Items with CurrDurability 0 are drawn through InvPicRed, which receives a clone and
            ' never the cached picture in Items.InvPics.
            If ItemList(CharVar.ItHead).CurrDurability = 0 Then
                DrawOverlay(DrGr, New Rectangle(0, 0, Items.InvPics(ItemPic).Width, Items.InvPics(ItemPic).Height), InvPicRed(CType(Items.InvPics(ItemPic).Clone(), Bitmap)), CShort((CharScr.Width / Diablo.ResType) + 67), 2)
            Else
                DrawOverlay(DrGr, New Rectangle(0, 0, Items.InvPics(ItemPic).Width, Items.InvPics(ItemPic).Height), Items.InvPics(ItemPic), CShort((CharScr.Width / Diablo.ResType) + 67), 2)
            End If
        End If
        ' Neck
        If CharVar.ItNeck <> 0 Then
            ItemPic = FindItPicNo(CharVar.ItNeck)
            DrawOverlay(DrGr, New Rectangle(0, 0, Items.InvPics(ItemPic).Width, Items.InvPics(ItemPic).Height), Items.InvPics(ItemPic), CShort((CharScr.Width / Diablo.ResType) + 104), 17)
        End If
        ' Body
        If CharVar.ItBody <> 0 Then
            ItemPic = FindItPicNo(CharVar.ItBody)
            If ItemList(CharVar.ItBody).CurrDurability = 0 Then
                DrawOverlay(DrGr, New Rectangle(0, 0, Items.InvPics(ItemPic).Width, Items.InvPics(ItemPic).Height), InvPicRed(CType(Items.InvPics(ItemPic).Clone(), Bitmap)), CShort((CharScr.Width / Diablo.ResType) + 67), 38)
            Else
                DrawOverlay(DrGr, New Rectangle(0, 0, Items.InvPics(ItemPic).Width, Items.InvPics(ItemPic).Height), Items.InvPics(ItemPic), CShort((CharScr.Width / Diablo.ResType) + 67), 38)
            End If
        End If
        ' Hand 1
        If CharVar.ItHand1 <> 0 Then
            ItemPic = FindItPicNo(CharVar.ItHand1)
            If ItemList(CharVar.ItHand1).CurrDurability = 0 Then
                DrawOverlay(DrGr, New Rectangle(0, 0, Items.InvPics(ItemPic).Width, Items.InvPics(ItemPic).Height), InvPicRed(CType(Items.InvPics(ItemPic).Clone(), Bitmap)), CShort((CharScr.Width / Diablo.ResType) + 10), 38)
            Else
                DrawOverlay(DrGr, New Rectangle(0, 0, Items.InvPics(ItemPic).Width, Items.InvPics(ItemPic).Height), Items.InvPics(ItemPic), CShort((CharScr.Width / Diablo.ResType) + 10), 38)
            End If
        End If
        ' Hand 2
        If FindItType(CharVar.ItHand1).TwoHanded Then
            DrawOverlay(DrGr, New Rectangle(0, 0, Items.InvPics(ItemPic).Width, Items.InvPics(ItemPic).Height), Items.InvPics(ItemPic), CShort((CharScr.Width / Diablo.ResType) + 125), 38)
        Else
            If CharVar.ItHand2 <> 0 Then
                ItemPic = FindItPicNo(CharVar.ItHand2)
                If ItemList(CharVar.ItHand2).CurrDurability = 0 Then
                    DrawOverlay(DrGr, New Rectangle(0, 0, Items.InvPics(ItemPic).Width, Items.InvPics(ItemPic).Height), InvPicRed(CType(Items.InvPics(ItemPic).Clone(), Bitmap)), CShort((CharScr.Width / Diablo.ResType) + 125), 38)
                Else
                    DrawOverlay(DrGr, New Rectangle(0, 0, Items.InvPics(ItemPic).Width, Items.InvPics(ItemPic).Height), Items.InvPics(ItemPic), CShort((CharScr.Width / Diablo.ResType) + 125), 38)
                End If
            End If
        End If

        ' Ring 1
        If CharVar.ItRing1 <> 0 Then
            ItemPic = FindItPicNo(CharVar.ItRing1)
            DrawOverlay(DrGr, New Rectangle(0, 0, Items.InvPics(ItemPic).Width, Items.InvPics(ItemPic).Height), Items.InvPics(ItemPic), CShort((CharScr.Width / Diablo.ResType) + 24), 89)
        End If
        ' Ring 2
        If CharVar.ItRing2 <> 0 Then
            ItemPic = FindItPicNo(CharVar.ItRing2)
            DrawOverlay(DrGr, New Rectangle(0, 0, Items.InvPics(ItemPic).Width, Items.InvPics(ItemPic).Height), Items.InvPics(ItemPic), CShort((CharScr.Width / Diablo.ResType) + 124), 89)
        End If

        ' Inventory cells
        For Y = 0 To 3
            For X = 0 To 9
                ' Only anchor cells (positive values) draw, so each item's picture appears once,
                ' at its top-left cell. Example: X = 4 gives an x offset of 8 + 56 + 2 = 66 inside
                ' the panel.
                If CharVar.InvCells(X, Y) <> 0 And CharVar.InvCells(X, Y) > 0 Then
                    ItemPic = FindItPicNo(CharVar.InvCells(X, Y))
                    If ItemList(CharVar.InvCells(X, Y)).CurrDurability = 0 Then
                        DrawOverlay(DrGr, New Rectangle(0, 0, Items.InvPics(ItemPic).Width, Items.InvPics(ItemPic).Height), InvPicRed(CType(Items.InvPics(ItemPic).Clone(), Bitmap)), CShort((CharScr.Width / Diablo.ResType) + 8 + (X * 14) + (1 * X / 2)), CShort(111 + (Y * 14) + (1 * 1)))
                    Else
                        DrawOverlay(DrGr, New Rectangle(0, 0, Items.InvPics(ItemPic).Width, Items.InvPics(ItemPic).Height), Items.InvPics(ItemPic), CShort((CharScr.Width / Diablo.ResType) + 8 + (X * 14) + (1 * X / 2)), CShort(111 + (Y * 14) + (1 * 1)))
                    End If
                End If
            Next
        Next

        ' DrGr works in device pixels, so this box is scaled by ResType.
        DrGr.DrawRectangle(New Pen(Color.LightYellow), CharScr.Width + (8 * Diablo.ResType), (10 * Diablo.ResType), (29 * Diablo.ResType), (16 * Diablo.ResType))
        ' The left button's label follows the mode InvClick will act on: Sell, Repair or Drop.
        If SellItem Then
            WriteGametext("Sell", CShort((CharScr.Width / Diablo.ResType) + 12), 13, 7, Color.White)
        ElseIf RepairItem Then
            WriteGametext("Repair", CShort((CharScr.Width / Diablo.ResType) + 8), 13, 7, Color.White)
        Else
            WriteGametext("Drop", CShort((CharScr.Width / Diablo.ResType) + 12), 13, 7, Color.White)
        End If
        DrGr.DrawRectangle(New Pen(Color.LightYellow), CharScr.Width + (124 * Diablo.ResType), (10 * Diablo.ResType), (29 * Diablo.ResType), (16 * Diablo.ResType))
        WriteGametext("Use", CShort((CharScr.Width / Diablo.ResType) + 130), 13, 7, Color.White)
    End Sub

    ''' <summary>
    ''' Icons go on the rows UpperClick maps to each spell number, with Y tops 9, 31, 52, 74, 95,
    ''' 117 and 138 for rows 0 to 6. The SpellBtns index picks an icon from the strip and is not the
    ''' spell number. A SpellBookPage outside 1 to 4 shows the last page.
    ''' </summary>
    Public Sub DrawSpellBook()
        ' Back Screen
        DiabDrawImage(SpellScr, 0, 0)

        If SpellBookPage = 1 Then
            ' 1st Page
            If Spells(1).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(0), CShort(5 * Diablo.ResType), CShort(31 * Diablo.ResType))
            End If
            If Spells(2).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(38), CShort(5 * Diablo.ResType), CShort(52 * Diablo.ResType))
            End If
            If Spells(3).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(41), CShort(5 * Diablo.ResType), CShort(74 * Diablo.ResType))
            End If
            If Spells(4).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(1), CShort(5 * Diablo.ResType), CShort(95 * Diablo.ResType))
            End If
            If Spells(6).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(14), CShort(5 * Diablo.ResType), CShort(138 * Diablo.ResType))
            End If
        ElseIf SpellBookPage = 2 Then
            ' 2nd Page
            If Spells(8).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(5), CShort(5 * Diablo.ResType), CShort(31 * Diablo.ResType))
            End If
            If Spells(9).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(39), CShort(5 * Diablo.ResType), CShort(52 * Diablo.ResType))
            End If
            If Spells(10).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(2), CShort(5 * Diablo.ResType), CShort(74 * Diablo.ResType))
            End If
            If Spells(11).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(6), CShort(5 * Diablo.ResType), CShort(95 * Diablo.ResType))
            End If
            If Spells(12).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(3), CShort(5 * Diablo.ResType), CShort(117 * Diablo.ResType))
            End If
            If Spells(13).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(7), CShort(5 * Diablo.ResType), CShort(138 * Diablo.ResType))
            End If
        ElseIf SpellBookPage = 3 Then
            ' 3rd Page
            If Spells(14).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(27), CShort(5 * Diablo.ResType), CShort(9 * Diablo.ResType))
            End If
            If Spells(15).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(12), CShort(5 * Diablo.ResType), CShort(31 * Diablo.ResType))
            End If
            If Spells(16).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(37), CShort(5 * Diablo.ResType), CShort(52 * Diablo.ResType))
            End If
            If Spells(17).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(11), CShort(5 * Diablo.ResType), CShort(74 * Diablo.ResType))
            End If
            If Spells(18).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(13), CShort(5 * Diablo.ResType), CShort(95 * Diablo.ResType))
            End If
            If Spells(19).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(15), CShort(5 * Diablo.ResType), CShort(117 * Diablo.ResType))
            End If
            If Spells(20).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(17), CShort(5 * Diablo.ResType), CShort(138 * Diablo.ResType))
            End If
        ElseIf SpellBookPage = 4 Then
            ' 4th Page
            If Spells(21).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(10), CShort(5 * Diablo.ResType), CShort(9 * Diablo.ResType))
            End If
            If Spells(22).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(20), CShort(5 * Diablo.ResType), CShort(31 * Diablo.ResType))
            End If
            If Spells(23).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(19), CShort(5 * Diablo.ResType), CShort(52 * Diablo.ResType))
            End If
            If Spells(24).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(11), CShort(5 * Diablo.ResType), CShort(74 * Diablo.ResType))
            End If
            If Spells(25).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(29), CShort(5 * Diablo.ResType), CShort(95 * Diablo.ResType))
            End If
            If Spells(26).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(35), CShort(5 * Diablo.ResType), CShort(117 * Diablo.ResType))
            End If
        Else
            ' 5th Page
            If Spells(27).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(11), CShort(5 * Diablo.ResType), CShort(9 * Diablo.ResType))
            End If
            If Spells(28).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(11), CShort(5 * Diablo.ResType), CShort(31 * Diablo.ResType))
            End If
            If Spells(29).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(11), CShort(5 * Diablo.ResType), CShort(52 * Diablo.ResType))
            End If
            If Spells(30).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(11), CShort(5 * Diablo.ResType), CShort(74 * Diablo.ResType))
            End If
            If Spells(31).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(11), CShort(5 * Diablo.ResType), CShort(95 * Diablo.ResType))
            End If
            If Spells(32).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(11), CShort(5 * Diablo.ResType), CShort(117 * Diablo.ResType))
            End If
            If Spells(33).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(11), CShort(5 * Diablo.ResType), CShort(138 * Diablo.ResType))
            End If
        End If

        WriteActiveSpellData()

    End Sub

    ''' <summary>
    ''' Lists the active quests top to bottom, 12 pixels apart, starting at Y 25. QuestClick counts
    ''' rows to find which quest was tapped, so any change to a condition or to the order here needs
    ''' the same change there.
    ''' </summary>
    Public Sub DrawQuest()
        ' Draws the quest screen
        Dim SCount As Byte = 0 ' This text counter good positoning of the text
        If GameVars.ButcherQuest = 2 Then
            WriteGametext("The Butcher", 218, 25, 8, Color.Gold)
            SCount += 1
        End If
        If GameVars.GharbadQuest = 2 Then
            WriteGametext("Gharbad the Weak", 204, CShort(25 + (SCount * 12)), 8, Color.Gold)
            SCount += 1
        End If
        If GameVars.OgdenQuest = 2 Then
            WriteGametext("Ogden's Sign", 216, CShort(25 + (SCount * 12)), 8, Color.Gold)
            SCount += 1
        End If
        If GameVars.LeoricQuest = 2 Then
            WriteGametext("The Curse of King Leoric", 188, CShort(25 + (SCount * 12)), 8, Color.Gold)
            SCount += 1
        End If
        If GameVars.WaterQuest = 2 Then
            WriteGametext("Poisoned Water Supply", 200, CShort(25 + (SCount * 12)), 8, Color.Gold)
            SCount += 1
        End If
        If GameVars.RockQuest = 3 Or GameVars.RockQuest = 4 Then
            WriteGametext("The Magic Rock", 212, CShort(25 + (SCount * 12)), 8, Color.Gold)
            SCount += 1
        End If
        If GameVars.ValorQuest = 2 Or GameVars.ValorQuest = 3 Then
            WriteGametext("Valor", 232, CShort(25 + (SCount * 12)), 8, Color.Gold)
            SCount += 1
        End If
        If GameVars.BlindQuest > 1 And GameVars.BlindQuest < 10 Then
            WriteGametext("Halls of the Blind", 204, CShort(25 + (SCount * 12)), 8, Color.Gold)
            SCount += 1
        End If
        If GameVars.ZharQuest > 1 And GameVars.ZharQuest < 9 Then
            WriteGametext("Zhar the Mad", 216, CShort(25 + (SCount * 12)), 8, Color.Gold)
            SCount += 1
        End If
        If GameVars.MushroomQuest > 3 And GameVars.MushroomQuest < 10 Then
            WriteGametext("Black Mushroom", 212, CShort(25 + (SCount * 12)), 8, Color.Gold)
            SCount += 1
        End If
        If GameVars.AnvilQuest > 3 And GameVars.AnvilQuest < 10 Then
            WriteGametext("Anvil of Fury", 216, CShort(25 + (SCount * 12)), 8, Color.Gold)
            SCount += 1
        End If
        If GameVars.WarlordQuest = 2 Then
            WriteGametext("Warlord of Blood", 208, CShort(25 + (SCount * 12)), 8, Color.Gold)
            SCount += 1
        End If
        If GameVars.LachdananQuest = 2 Then
            WriteGametext("Lachdanan", 208, CShort(25 + (SCount * 12)), 8, Color.Gold)
            SCount += 1
        End If
        If GameVars.BoneQuest > 1 And GameVars.BoneQuest < 10 Then
            WriteGametext("The Chamber of Bone", 202, CShort(25 + (SCount * 12)), 8, Color.Gold)
            SCount += 1
        End If
        If GameVars.LazarusQuest = 2 Then
            WriteGametext("Archbishop Lazarus", 204, CShort(25 + (SCount * 12)), 8, Color.Gold)
            SCount += 1
        End If

        If GameVars.DiabloQuest = 2 Then
            WriteGametext("Diablo", 228, CShort(25 + (SCount * 12)), 8, Color.Gold)
            SCount += 1
        End If
    End Sub

    ''' <summary>
    ''' Places an ItemList entry on the belt or in the 10 by 4 grid. Returns False, with a sound,
    ''' when nothing fits.
    ''' </summary>
    Public Function AddToInv(ByVal ItemNo As Short) As Boolean
        ' Adds an item to the inventoyr, can be called while game is running
        Dim X As Byte
        Dim Y As Byte
        Dim X1 As Byte ' X1 and Y1 used in loop to put code in all squares item is occupying
        Dim Y1 As Byte
        Dim ok As Boolean
        Dim xpossible As Boolean

        ' Auto place potions and scrolls in quick slots
        Dim iType As Char = FindItType(ItemNo).ItemClass
        ' Classes M and C go to the first empty belt slot, Quick1 to Quick8, and return before the
        ' quest and gold handling below. Only when the belt is full do they fall through to the
        ' grid.
        If iType = "M" Or iType = "C" Then
            If CharVar.Quick1 = 0 Then
                CharVar.Quick1 = ItemNo
                Return True
            ElseIf CharVar.Quick2 = 0 Then
                CharVar.Quick2 = ItemNo
                Return True
            ElseIf CharVar.Quick3 = 0 Then
                CharVar.Quick3 = ItemNo
                Return True
            ElseIf CharVar.Quick4 = 0 Then
                CharVar.Quick4 = ItemNo
                Return True
            ElseIf CharVar.Quick5 = 0 Then
                CharVar.Quick5 = ItemNo
                Return True
            ElseIf CharVar.Quick6 = 0 Then
                CharVar.Quick6 = ItemNo
                Return True
            ElseIf CharVar.Quick7 = 0 Then
                CharVar.Quick7 = ItemNo
                Return True
            ElseIf CharVar.Quick8 = 0 Then
                CharVar.Quick8 = ItemNo
                Return True
            End If
        End If

        ' Handle special cases
        If ItemList(ItemNo).ItType = "Gold" Then
            ' Add Gold to Inventory
            If AddInvGold(ItemNo, -1, -1) Then Return True
        ElseIf ItemList(ItemNo).ItType = "Magic Rock" Then
            If GameVars.RockQuest < 4 Then
                GameVars.RockQuest = 9  ' Set variable to 9 causing it to get a flag added in quest.ini
                SoundPlay(CharVar.SoundPrefix & "\Rock.wav")
            End If
        ElseIf ItemList(ItemNo).ItType = "Arkaine's Valor" Then
            If GameVars.ValorQuest < 10 Then
                GameVars.ValorQuest = 10 ' VarVal to 10 causing it to get a flag added in quest.ini
                SoundPlay(CharVar.SoundPrefix & "\ValorFin.wav")
            End If
        ElseIf ItemList(ItemNo).ItType = "Giant Mushroom" Then
            If GameVars.MushroomQuest = 4 Then
                GameVars.MushroomQuest = 5
                SoundPlay(CharVar.SoundPrefix & "\Mushroom.wav")
            End If
        End If

        ' Get item info
        Dim H As Byte = FindItType(ItemNo).InvHei
        Dim W As Byte = FindItType(ItemNo).InvWid

        ' Loop through all squares and see if item fits
        For Y = 0 To 3
            For X = 0 To 9
                ' Check if space to enter item
                ok = True
                xpossible = True
                ' Check if no problems fitting into space, each row across the item's width
                For Y1 = 0 To H - 1
                    If Y + Y1 > 3 Then
                        ok = False
                        Exit For
                    End If
                    For X1 = 0 To CByte(Math.Min(W - 1, 9 - X))
                        If CharVar.InvCells(X + X1, Y + Y1) <> 0 Then ok = False
                    Next
                Next

                ' Check if no problems fitting into space horizontally
                For X1 = 0 To W - 1
                    If X + X1 > 9 Then
                        xpossible = False
                        Exit For
                    ElseIf CharVar.InvCells(X + X1, Y) <> 0 Then
                        xpossible = False
                        Exit For
                    End If
                Next

                If ok And xpossible Then
                    ' Item Fits!, Write to inventory
                    For X1 = 0 To W - 1
                        For Y1 = 0 To H - 1
                            ' Every cell the item covers gets -ItemNo first, then the top-left
                            ' cell is overwritten with +ItemNo. Code elsewhere relies on this: a
                            ' positive cell is the item's anchor, a negative cell points back to
                            ' it and 0 is empty. Loops that test > 0 therefore see each item
                            ' exactly once.
                            CharVar.InvCells(X + X1, Y + Y1) = -1 * ItemNo
                        Next
                    Next
                    CharVar.InvCells(X, Y) = ItemNo
                    Return True
                End If
            Next
        Next

        ' No room in inventory box
        Dim Rnd As New Random
        SoundPlay(CharVar.SoundPrefix & "\CantCarry" & Rnd.Next(1, 4) & ".wav")
        Return False

    End Function

    ''' <summary>
    ''' Like AddToInv, but for an item not yet in ItemList. It is appended only once a place is
    ''' found, and its magic affects are copied over. There is no gold merging or quest handling
    ''' here.
    ''' </summary>
    Public Function TnAddToInv(ByVal IVar As Items.ItemVar) As Boolean
        ' Adds a tempitem to the inventory
        Dim X As Byte
        Dim Y As Byte

        Dim X1 As Byte ' X1 and Y1 used in loop to put code in all squares item is occupying
        Dim Y1 As Byte
        Dim ok As Boolean
        Dim xpossible As Boolean

        ' Handle potions/scrolls etc
        Dim iType As Char = TnFindItType(IVar).ItemClass
        If iType = "M" Or iType = "C" Then
            ' Auto place potions and scrolls in quick slots
            If CharVar.Quick1 = 0 Then
                ' Grows ItemList by one, and the new entry's index is the old Length. The entry is
                ' appended only once a belt slot or grid position is found, so a rejected item
                ' leaves ItemList unchanged.
                ReDim Preserve ItemList(ItemList.Length)
                ItemList(ItemList.Length - 1) = IVar
                CharVar.Quick1 = CShort(ItemList.Length - 1)
                DrawMainBottom(True)
                Return True
            ElseIf CharVar.Quick2 = 0 Then
                ReDim Preserve ItemList(ItemList.Length)
                ItemList(ItemList.Length - 1) = IVar
                CharVar.Quick2 = CShort(ItemList.Length - 1)
                DrawMainBottom(True)
                Return True
            ElseIf CharVar.Quick3 = 0 Then
                ReDim Preserve ItemList(ItemList.Length)
                ItemList(ItemList.Length - 1) = IVar
                CharVar.Quick3 = CShort(ItemList.Length - 1)
                DrawMainBottom(True)
                Return True
            ElseIf CharVar.Quick4 = 0 Then
                ReDim Preserve ItemList(ItemList.Length)
                ItemList(ItemList.Length - 1) = IVar
                CharVar.Quick4 = CShort(ItemList.Length - 1)
                DrawMainBottom(True)
                Return True
            ElseIf CharVar.Quick5 = 0 Then
                ReDim Preserve ItemList(ItemList.Length)
                ItemList(ItemList.Length - 1) = IVar
                CharVar.Quick5 = CShort(ItemList.Length - 1)
                DrawMainBottom(True)
                Return True
            ElseIf CharVar.Quick6 = 0 Then
                ReDim Preserve ItemList(ItemList.Length)
                ItemList(ItemList.Length - 1) = IVar
                CharVar.Quick6 = CShort(ItemList.Length - 1)
                DrawMainBottom(True)
                Return True
            ElseIf CharVar.Quick7 = 0 Then
                ReDim Preserve ItemList(ItemList.Length)
                ItemList(ItemList.Length - 1) = IVar
                CharVar.Quick7 = CShort(ItemList.Length - 1)
                DrawMainBottom(True)
                Return True
            ElseIf CharVar.Quick8 = 0 Then
                ReDim Preserve ItemList(ItemList.Length)
                ItemList(ItemList.Length - 1) = IVar
                CharVar.Quick8 = CShort(ItemList.Length - 1)
                DrawMainBottom(True)
                Return True
            End If
        End If

        ' Get item info
        Dim H As Byte = TnFindItType(IVar).InvHei
        Dim W As Byte = TnFindItType(IVar).InvWid

        ' Loop through all squares and see if item fits
        For Y = 0 To 3
            For X = 0 To 9
                ' Check if space to enter item
                ok = True
                xpossible = True
                ' Check if no problems fitting into space, each row across the item's width
                For Y1 = 0 To H - 1
                    If Y + Y1 > 3 Then
                        ok = False
                        Exit For
                    End If
                    For X1 = 0 To CByte(Math.Min(W - 1, 9 - X))
                        If CharVar.InvCells(X + X1, Y + Y1) <> 0 Then ok = False
                    Next
                Next

                ' Check if no problems fitting into space horizontally
                For X1 = 0 To W - 1
                    If X + X1 > 9 Then
                        xpossible = False
                        Exit For
                    ElseIf CharVar.InvCells(X + X1, Y) <> 0 Then
                        xpossible = False
                        Exit For
                    End If
                Next

                If ok And xpossible Then
                    ' Item Fits!, Write to inventory
                    ReDim Preserve ItemList(ItemList.Length)
                    ItemList(ItemList.Length - 1) = IVar
                    For X1 = 0 To W - 1
                        For Y1 = 0 To H - 1
                            CharVar.InvCells(X + X1, Y + Y1) = CShort(-1 * (ItemList.Length - 1))
                        Next
                    Next
                    CharVar.InvCells(X, Y) = CShort(ItemList.Length - 1)

                    ' Copy the item's magic affects, if it has any
                    If IVar.MagNo <> 0 Then
                        ' MagNo on the incoming item indexes TnItemAff. The affects are copied
                        ' into ItemAff and tagged with the new ItemList index, and MagNo is
                        ' rewritten to point at the ItemAff entry.
                        Dim Aff As Items.ItemAffects = TnItemAff(IVar.MagNo)
                        Aff.ItemListLocation = CShort(ItemList.Length - 1)
                        Dim AffNo As Short
                        If ItemAff.Length = 0 And ItemAff(0).ItemListLocation = 0 Then
                            AffNo = 0
                        Else
                            AffNo = CShort(ItemAff.Length)
                            ReDim Preserve ItemAff(AffNo)
                        End If
                        ItemAff(AffNo) = Aff
                        ItemList(ItemList.Length - 1).MagNo = AffNo
                    End If

                    Return True
                End If
            Next
        Next

        ' No room in inventory box
        Dim Rnd As New Random
        SoundPlay(CharVar.SoundPrefix & "\CantCarry" & Rnd.Next(1, 4) & ".wav")
        Return False

    End Function

    Public Sub QuestClick(ByVal X As Short, ByVal Y As Short)
        ' Refers to a click on the quest screen
        Dim SCount As Byte = 0 ' This text counter good positoning of the text
        ' Row index from Y. Example: Y = 50 gives (25 - 1) / 12 = 2, the third listed quest. Above
        ' Y 14 it is negative and matches no row.
        Dim ClickRow As SByte = CSByte(((Y - 25) - ((Y - 25) Mod 12)) / 12)
        Dim tmp As Byte
        ' SCount advances for every listed quest, clickable or not, so later rows keep their
        ' index.
        If GameVars.ButcherQuest = 2 Then
            If SCount = ClickRow Then
                DiaMain.PerTalk = 8
                DiaMain.TalkAction = 6
                DiaMain.TalkClick((85 * Diablo.ResType), (56 * Diablo.ResType))
                CloseMenus()
            End If
            SCount += 1
        End If
        If GameVars.GharbadQuest = 2 Then
            If SCount = ClickRow Then
                GameVars.GharbadQuest = 1
                DiaMain.PerTalk = 11
                DiaMain.TalkAction = 6
                DiaMain.TalkClick((85 * Diablo.ResType), (56 * Diablo.ResType))
                GameVars.GharbadQuest = 2
                CloseMenus()
            End If
            SCount += 1
        End If
        If GameVars.OgdenQuest = 2 Then
            SCount += 1
        End If
        If GameVars.LeoricQuest = 2 Then
            If SCount = ClickRow Then
                GameVars.LeoricQuest = 1
                DiaMain.PerTalk = 10
                DiaMain.TalkAction = 6
                DiaMain.TalkClick((85 * Diablo.ResType), (56 * Diablo.ResType))
                GameVars.LeoricQuest = 2
                CloseMenus()
            End If
            SCount += 1
        End If
        If GameVars.WaterQuest = 2 Then
            If SCount = ClickRow Then
                GameVars.WaterQuest = 1
                DiaMain.PerTalk = 9
                DiaMain.TalkAction = 6
                DiaMain.TalkClick((85 * Diablo.ResType), (56 * Diablo.ResType))
                GameVars.WaterQuest = 2
                CloseMenus()
            End If
            SCount += 1
        End If
        If GameVars.RockQuest = 3 Or GameVars.RockQuest = 4 Then
            If SCount = ClickRow Then
                ' TalkClick runs with the quest forced to the stage that speaks its line (1 for
                ' Gharbad, Leoric and Water, 2 for the others), and then the real stage
                ' is restored. Replaying the text from the log therefore leaves quest progress
                ' unchanged.
                tmp = GameVars.RockQuest
                GameVars.RockQuest = 2
                DiaMain.PerTalk = 13
                DiaMain.TalkAction = 6
                DiaMain.TalkClick((85 * Diablo.ResType), (56 * Diablo.ResType))
                GameVars.RockQuest = tmp
                CloseMenus()
            End If
            SCount += 1
        End If
        If GameVars.ValorQuest = 2 Or GameVars.ValorQuest = 3 Then
            If SCount = ClickRow Then
                tmp = GameVars.ValorQuest
                GameVars.ValorQuest = 2
                DiaMain.PerTalk = 14
                DiaMain.TalkAction = 6
                DiaMain.TalkClick((85 * Diablo.ResType), (56 * Diablo.ResType))
                GameVars.ValorQuest = tmp
                CloseMenus()
            End If
            SCount += 1
        End If
        If GameVars.BlindQuest >= 2 And GameVars.BlindQuest < 10 Then
            If SCount = ClickRow Then
                tmp = GameVars.BlindQuest
                GameVars.BlindQuest = 2
                DiaMain.PerTalk = 15
                DiaMain.TalkAction = 6
                DiaMain.TalkClick((85 * Diablo.ResType), (56 * Diablo.ResType))
                GameVars.BlindQuest = tmp
                CloseMenus()
            End If
            SCount += 1
        End If
        If GameVars.ZharQuest > 1 And GameVars.ZharQuest < 9 Then
            If SCount = ClickRow Then
                tmp = GameVars.ZharQuest
                GameVars.ZharQuest = 2
                DiaMain.PerTalk = 17
                DiaMain.TalkAction = 6
                DiaMain.TalkClick((85 * Diablo.ResType), (56 * Diablo.ResType))
                GameVars.ZharQuest = tmp
                CloseMenus()
            End If
            SCount += 1
        End If
        If GameVars.MushroomQuest > 3 And GameVars.MushroomQuest < 10 Then
            SCount += 1
        End If
        If GameVars.AnvilQuest > 3 And GameVars.AnvilQuest < 10 Then
            SCount += 1
        End If
        If GameVars.WarlordQuest = 2 Then
            SCount += 1
        End If
        If GameVars.LachdananQuest = 2 Then
            SCount += 1
        End If
        If GameVars.BoneQuest >= 2 And GameVars.BoneQuest < 10 Then
            If SCount = ClickRow Then
                tmp = GameVars.BoneQuest
                GameVars.BoneQuest = 2
                DiaMain.PerTalk = 16
                DiaMain.TalkAction = 6
                DiaMain.TalkClick((85 * Diablo.ResType), (56 * Diablo.ResType))
                GameVars.BoneQuest = tmp
                CloseMenus()
            End If
            SCount += 1
        End If
        If GameVars.LazarusQuest = 2 Then
            SCount += 1
        End If
        If GameVars.DiabloQuest = 2 Then
            SCount += 1
        End If
    End Sub

    ''' <summary>
    ''' X and Y are base coordinates relative to the inventory panel. Equipment boxes call
    ''' ItemClick, which returns the slot's new contents. While IdentifyIt is set, a slot click
    ''' identifies its item instead and clears the flag.
    ''' </summary>
    Public Sub InvClick(ByVal X As Short, ByVal Y As Short)
        ' Refers to a mouse click on the inventory screen
        ' The codes in the following if statements check which slot is clicked on and call 
        ' ItemClick with relevant info (if pointer clicked in inventory so NoTwoHanded
        ' is False)
        If (X >= 67 And X < 95) And (Y >= 2 And Y < 30) Then
            'Head
            If IdentifyIt Then
                ItemList(CharVar.ItHead).Identified = True
                IdentifyIt = False
            Else
                CharVar.ItHead = ItemClick(CharVar.ItHead, "H", 0)
            End If
        ElseIf (X >= 104 And X < 116) And (Y >= 17 And Y < 31) Then
            'Neck
            If IdentifyIt Then
                ItemList(CharVar.ItNeck).Identified = True
                IdentifyIt = False
            Else
                CharVar.ItNeck = ItemClick(CharVar.ItNeck, "N", 0)
            End If
        ElseIf (X >= 67 And X < 95) And (Y >= 38 And Y < 80) Then
            'Body
            If IdentifyIt Then
                ItemList(CharVar.ItBody).Identified = True
                IdentifyIt = False
            Else
                CharVar.ItBody = ItemClick(CharVar.ItBody, "A", 0)
                ' The picture prefixes are recomputed after every body or hand click.
                CharVar.CharArmPrefix = GetPrefix("A")
            End If
        ElseIf (X >= 10 And X < 37) And (Y >= 38 And Y < 80) Then
            'Hand1
            If IdentifyIt Then
                ItemList(CharVar.ItHand1).Identified = True
                IdentifyIt = False
            Else
                CharVar.ItHand1 = ItemClick(CharVar.ItHand1, "W", 1) '1 Means don't allow to place two-handed weapon (other than shields and quivers).
                CharVar.CharWeapPrefix = GetPrefix("W")
            End If
        ElseIf (X >= 125 And X < 153) And (Y >= 38 And Y < 80) Then
            'Hand 2 or two-handed weapons
            If IdentifyIt Then
                If FindItType(CharVar.ItHand1).TwoHanded Then
                    ItemList(CharVar.ItHand1).Identified = True
                Else
                    ItemList(CharVar.ItHand2).Identified = True
                End If
                IdentifyIt = False
            Else
                ' With a two-handed weapon equipped, the second hand box acts on ItHand1, since
                ' that is the only slot holding it.
                If FindItType(CharVar.ItHand1).TwoHanded Then
                    CharVar.ItHand1 = ItemClick(CharVar.ItHand1, "W", 1) '1 Means don't allow to place two-handed weapon (other than shields and quivers).
                Else
                    CharVar.ItHand2 = ItemClick(CharVar.ItHand2, "S", 2) '2 Means don't allow to place unhanded melee weapons.
                End If
                CharVar.CharWeapPrefix = GetPrefix("W")
            End If
        ElseIf (X >= 24 And X < 37) And (Y >= 89 And Y < 103) Then
            'Ring1
            If IdentifyIt Then
                ItemList(CharVar.ItRing1).Identified = True
                IdentifyIt = False
            Else
                CharVar.ItRing1 = ItemClick(CharVar.ItRing1, "R", 0)
            End If
        ElseIf (X >= 124 And X < 137) And (Y >= 89 And Y < 103) Then
            'Ring2
            If IdentifyIt Then
                ItemList(CharVar.ItRing2).Identified = True
                IdentifyIt = False
            Else
                CharVar.ItRing2 = ItemClick(CharVar.ItRing2, "R", 0)
            End If

        ElseIf (X >= 8 And X < 37) And (Y >= 10 And Y < 26) Then
            'Drop if not selling
            'Sell active
            Dim item As Items.ItemVar
            If SelectedItem <> 0 Then
                If SellItem Then
                    ' Selling turns a quarter of the value into a new gold entry, which is placed
                    ' through AddToInv, or dropped at the hero's feet when neither a pile nor the
                    ' grid has room for it. Example: Value 250 gives CInt(62.5) = 62, because halves
                    ' round to even. The sold entry is then blanked (Count 0, empty ItType) and
                    ' never removed from ItemList. It was held, so no cells need clearing.
                    item.ItType = "Gold"
                    item = LoadShopItemDefaults(item)
                    item.Count = CInt(ItemList(SelectedItem).Value / 4)
                    ReDim Preserve ItemList(ItemList.Length)
                    ItemList(ItemList.Length - 1) = item
                    If Not AddToInv(CShort(ItemList.Length - 1)) Then AddTreasure(CByte(GameVars.ScrLhsX + GameVars.CharX), CByte(GameVars.ScrTopY + GameVars.CharY), CShort(ItemList.Length - 1))
                    ItemList(SelectedItem).Count = 0
                    ItemList(SelectedItem).ItType = ""
                    DrawMenus()
                    SelectedItem = 0
                ElseIf RepairItem Then
                    If SelectedItem <> Nothing Then
                        ' Repair needs the full RepairCost in gold. Durability returns to the
                        ' type's maximum and the item stays held.
                        If CalcGold() >= RepairCost(ItemList(SelectedItem), SelectedItem) Then
                            RemInvGold(RepairCost(ItemList(SelectedItem), SelectedItem))
                            ItemList(SelectedItem).CurrDurability = FindItType(SelectedItem).Durability
                            SoundPlay("Misc\repair.wav")
                        End If
                    End If
                    DrawMenus()
                Else
                    AddTreasure(CByte(GameVars.ScrLhsX + GameVars.CharX), CByte(GameVars.ScrTopY + GameVars.CharY), SelectedItem)
                    SelectedItem = 0
                End If
            End If
        ElseIf (X >= 124 And X < 153) And (Y >= 10 And Y < 26) Then
            'Use
            If SelectedItem <> 0 Then
                SelectedItem = UseItem(SelectedItem)
            End If
        Else
            'Inventory item placing...
            Dim i As Byte
            Dim j As Byte
            For j = 0 To 3
                For i = 0 To 9
                    ' Cell i spans 15 pixels starting at 8 + 15 * i, and row j spans 112 + 14 * j
                    ' to 125 + 14 * j. Example: i = 3 covers X 53 to 67.
                    If (X >= (8 + (i * 14) + (1 * i)) And X < (8 + ((i + 1) * 14) + (1 * (i + 1)))) And (Y >= (111 + (j * 14) + (1 * 1)) And Y < (111 + ((j + 1) * 14) + (1 * 1))) Then
                        InvItClick(CharVar.InvCells(i, j), i, j)
                    End If
                Next i
            Next j
        End If
        ' ReDrawVar is set by ItemClick. Stats are recalculated once here, and the info box
        ' follows the held item.
        If ReDrawVar Then 'Something in inv has changed, re-draw screens needed.
            ReDrawVar = False
            CalcStats()
            CalcAC()
            CalcDam()
            DrawMenus()
            DrawMainBottom(True)
            WriteItemInfo(SelectedItem)
            DrawToScreen()
        End If
    End Sub

    ''' <summary>
    ''' Returns what the slot holds after the click. With an empty hand, a filled slot is picked up
    ''' and becomes 0. When an item is held, it is swapped in or placed if ClassCheck passes. A
    ''' refused item leaves the slot as it was and stays held. NoTwoHanded 1 refuses a two-handed
    ''' item while ItHand2 is filled; NoTwoHanded 2 refuses any two-handed item.
    ''' </summary>
    Public Function ItemClick(ByVal ItemNo As Short, ByVal ItemClass As String, ByVal NoTwoHanded As Byte) As Short
        'Sort out click on a inventory box with no sub-inventory
        If ItemNo <> Nothing Then
            If SelectedItem = Nothing Then 'No item selected, select ItemNo for later
                'Play the right sound
                SoundPlay("inv\invgrab.wav")
                SelectedItem = ItemNo
                ItemClick = 0
                ReDrawVar = True 'Redraw screen
            Else
                If ClassCheck(SelectedItem, ItemClass) = False Then 'If check returns false, then may not place item in that spot.
                    Return ItemNo 'Something is picked up, put same thing back.
                Else
                    If NoTwoHanded = 1 Then
                        If FindItType(SelectedItem).TwoHanded And Not CharVar.ItHand2 = Nothing Then Return ItemNo 'If item selected is two-handed and hand2 is full, do not swap.
                    ElseIf NoTwoHanded = 2 Then
                        If FindItType(SelectedItem).TwoHanded Then Return ItemNo 'If item selected is two-handed, do not place in hand2.
                    End If
                    Dim tmp As Short = SelectedItem
                    SelectedItem = ItemNo
                    ItemClick = tmp
                    PlayInvSound(tmp) 'Play the right sound according to the weapon put down
                    CalcStats() 'Recalculate stats
                    CalcAC()
                    CalcDam()
                    ReDrawVar = True 'Redraw screen
                End If
            End If
        ElseIf SelectedItem <> Nothing Then
            If ClassCheck(SelectedItem, ItemClass) = False Then 'If check returns false, then may not place item in that spot.
                Return ItemNo
            Else
                If NoTwoHanded = 1 Then
                    If FindItType(SelectedItem).TwoHanded And Not CharVar.ItHand2 = Nothing Then Return ItemNo 'If item selected is two-handed and hand2 is full, do not place.
                ElseIf NoTwoHanded = 2 Then
                    If FindItType(SelectedItem).TwoHanded Then Return ItemNo 'If item selected is two-handed, do not place in hand2.
                End If
                ItemClick = SelectedItem
                PlayInvSound(SelectedItem)                    'Play the right sound
                SelectedItem = Nothing
                CalcStats() 'Recalculate stats
                CalcAC()
                CalcDam()
                ReDrawVar = True 'Redraw screen
            End If
        End If
    End Function

    ''' <summary>
    ''' Handles clicks on the 10 by 4 grid: pick up, put down, or swap with the held item. Redraws
    ''' only when something moved.
    ''' </summary>
    Public Sub InvItClick(ByVal ItemNo As Short, ByVal InvX As Byte, ByVal InvY As Byte)
        ' Refers to a mouse click on an inventory cell on the inventory screen
        Dim Placed As Boolean
        Dim changed As Boolean = False 'If SelectedItem is placed in pack, redraw screens.
        ' Negative cells belong to an item whose anchor is elsewhere. Flipping the sign gives its
        ' ItemList index, so clicking any covered cell acts on the whole item.
        If ItemNo < 0 Then ItemNo *= -1 'If instance of neighbor box.
        If Not ItemNo = Nothing Then 'Find out if there is an item in that spot
            ' Identifying does not end the click; the item is still picked up or swapped below.
            If IdentifyIt Then
                ItemList(ItemNo).Identified = True
                IdentifyIt = False
            End If
            If SelectedItem = Nothing Then 'If nothing already selected, select this item
                SelectedItem = ItemNo
                SoundPlay("inv\invgrab.wav") 'Play pickup sound
                RemoveFromInv(ItemNo) ' Remove from pack
                changed = True
            Else
                Dim HeldItem As Short = SelectedItem
                Dim Cells(,) As Short = CType(CharVar.InvCells.Clone(), Short(,))
                SelectedItem = ItemNo
                ' A gold pile is never lifted by a swap. Only held gold can go there, merging
                ' through AddToInvCell, and if the pile reaches 5000 the rest stays held. Example:
                ' a pile of 4500 and 800 held gives a pile of 5000 with 300 still held.
                If ItemList(ItemNo).ItType = "Gold" Then 'If item already in pack is gold
                    Placed = AddToInvCell(HeldItem, InvX, InvY) 'Try to add the selected item to the same position
                    If Placed Then SelectedItem = Nothing 'Item has already been added to inven if true.
                Else
                    ' The clicked item leaves the grid first so the held item can take its place.
                    ' The held item is anchored at the clicked cell, not at the old anchor.
                    RemoveFromInv(ItemNo)
                    Placed = AddToInvCell(HeldItem, InvX, InvY) ' Try to add the selected item to the same position
                End If
                ' Placement failed, so the grid is put back as it was and the original item is held
                ' again.
                If Placed = False Then 'If inventory hasn't got space, put selected item back into inventory.
                    CharVar.InvCells = Cells
                    SelectedItem = HeldItem
                Else
                    changed = True 'Item put down.
                    PlayInvSound(HeldItem) 'Play the right sound
                End If
            End If
        ElseIf Not SelectedItem = Nothing Then 'No pack item here, but item selected
            Placed = AddToInvCell(SelectedItem, InvX, InvY) 'So add selected item
            If Placed = True Then
                PlayInvSound(SelectedItem)
                SelectedItem = Nothing 'Selected item is displaced in packet so no item is selected
                changed = True 'Screen redraw needed.
            End If
        End If
        If changed Then 'Inventory has been changed
            DrawInv() 'Re-draw screens
            DrawMainBottom(True)
            WriteItemInfo(SelectedItem)
            DrawToScreen()
        End If
    End Sub

    Public Sub RemoveFromInv(ByVal ItemNo As Short)
        ' Removes an item from the inventory
        Dim X1 As Byte
        Dim Y1 As Byte
        Dim X2 As Byte
        Dim Y2 As Byte

        ' Get size of item
        Dim H As Byte = FindItType(ItemNo).InvHei
        Dim W As Byte = FindItType(ItemNo).InvWid

        For Y2 = 0 To 3
            For X2 = 0 To 9
                ' Only the anchor cell holds +ItemNo, so the rectangle is cleared once. An item on
                ' the belt or in an equipment slot matches no cell and nothing changes. The
                ' ItemList entry is kept.
                If CharVar.InvCells(X2, Y2) = ItemNo Then
                    ' delete item
                    For X1 = 0 To W - 1
                        For Y1 = 0 To H - 1
                            CharVar.InvCells(X2 + X1, Y2 + Y1) = 0
                        Next
                    Next
                End If
            Next
        Next
    End Sub

    Public Sub RemoveFromInvType(ByVal ItType As String)
        ' Removes an item from the inventory of a certain type
        Dim X1 As Byte
        Dim Y1 As Byte
        Dim X2 As Byte
        Dim Y2 As Byte
        Dim ItemNo As Short

        For Y2 = 0 To 3
            For X2 = 0 To 9
                ' Only the first anchor with a matching ItType is cleared, then the sub exits;
                ' further items of that type stay.
                If CharVar.InvCells(X2, Y2) > 0 AndAlso ItemList(CharVar.InvCells(X2, Y2)).ItType = ItType Then
                    ' delete item
                    ItemNo = CharVar.InvCells(X2, Y2)

                    ' Get size of item
                    Dim H As Byte = FindItType(ItemNo).InvHei
                    Dim W As Byte = FindItType(ItemNo).InvWid

                    For X1 = 0 To W - 1
                        For Y1 = 0 To H - 1
                            CharVar.InvCells(X2 + X1, Y2 + Y1) = 0
                        Next
                    Next

                    Exit Sub
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Places ItemNo with its anchor at (InvX, InvY). Returns False when any tested cell is taken
    ''' or out of range.
    ''' </summary>
    Public Function AddToInvCell(ByVal ItemNo As Short, ByVal InvX As Byte, ByVal InvY As Byte) As Boolean
        ' Adds an item to the inventory of a certain cell, if empty
        Dim X1 As Byte
        Dim Y1 As Byte

        ' If item is gold add to gold
        If ItemList(ItemNo).ItType = "Gold" Then
            If AddInvGold(ItemNo, CSByte(InvX), CSByte(InvY)) Then Return True
        End If

        ' Get size of item
        Dim H As Byte = FindItType(ItemNo).InvHei
        Dim W As Byte = FindItType(ItemNo).InvWid

        ' Check if no problems fitting into space vertically
        Dim ok As Boolean = True
        Dim xfit As Boolean = True
        AddToInvCell = False
        ' Each of the H rows is tested across the W columns, as far as the grid reaches, and row
        ' InvY rightward for W columns. Cells are written only when both pass; otherwise the grid
        ' is left untouched.
        For Y1 = 0 To H - 1
            If InvY + Y1 > 3 Then
                ok = False
                Exit For
            End If
            For X1 = 0 To CByte(Math.Min(W - 1, 9 - InvX))
                If CharVar.InvCells(InvX + X1, InvY + Y1) <> 0 Then ok = False
            Next
        Next

        ' Check if no problems fitting into space horizontally
        For X1 = 0 To W - 1
            If InvX + X1 > 9 Then
                xfit = False
                Exit For
            ElseIf CharVar.InvCells(InvX + X1, InvY) <> 0 Then
                xfit = False
                Exit For
            End If
        Next

        If ok And xfit Then
            ' Item will fit, add to inv
            For X1 = 0 To W - 1
                For Y1 = 0 To H - 1
                    CharVar.InvCells(InvX + X1, InvY + Y1) = CShort(-1 * ItemNo)
                Next
            Next
            CharVar.InvCells(InvX, InvY) = ItemNo
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Slot eligibility comes from the type's GrPicNo picture name. The first hand is the exception
    ''' and takes anything with a nonzero MinDam. An allowed item must then pass RequirementsCheck
    ''' against the current stats.
    ''' </summary>
    Public Function ClassCheck(ByVal ItemNo As Short, ByVal ItemClass As String) As Boolean
        'Quickly check if the item selected is allowed to be placed in the given inventory spot.
        ClassCheck = False
        If ItemClass = "H" Then 'Head
            If FindItType(ItemNo).GrPicNo = "He012.gif" Or FindItType(ItemNo).GrPicNo = "Cr012.gif" Then
                ClassCheck = True
            End If
        ElseIf ItemClass = "N" Then 'Neck
            If FindItType(ItemNo).GrPicNo = "Am012.gif" Then ClassCheck = True
        ElseIf ItemClass = "A" Then 'Body
            If FindItType(ItemNo).GrPicNo = "La012.gif" Or FindItType(ItemNo).GrPicNo = "Ar014.gif" Then
                ClassCheck = True
            End If
        ElseIf ItemClass = "W" Or ItemClass = "B" Or ItemClass = "T" Then 'Hand 1
            If FindItType(ItemNo).MinDam <> Nothing Then
                ClassCheck = True
            End If
        ElseIf ItemClass = "S" Then 'Hand 2
            If FindItType(ItemNo).GrPicNo = "Ws012.gif" Or FindItType(ItemNo).GrPicNo = "Sh012.gif" Then
                ClassCheck = True
            End If
        ElseIf ItemClass = "R" Then 'Ring1 or Ring2
            If FindItType(ItemNo).GrPicNo = "Ri012.gif" Then ClassCheck = True
        End If
        If ClassCheck = True Then        'If item is allowed, check its requirements
            ClassCheck = RequirementsCheck(ItemNo)    'RequirementsCheck returns a boolean value
        End If
    End Function

    ''' <summary>
    ''' Each keyword reads the number just before it: the two characters before the keyword's space,
    ''' or three when no space precedes those two. Example: "30 STR 100 DEX" reads 30 for STR and
    ''' 100 for DEX. Every listed requirement must be met by CurrStr, CurrDex or CurrMag, and one
    ''' failure returns False.
    ''' </summary>
    Public Function RequirementsCheck(ByVal ItemNo As Short) As Boolean
        'This function simply checks the requirements of an item and make sure
        'the character's current stats qualify with the item.
        '.ToUpper is used on the string so that the case doesn't matter, as people may use
        'cAps when adding items to the txt file.
        Dim StartPos As Short
        Dim Requirements As String = FindItType(ItemNo).Requirements.ToUpper
        RequirementsCheck = False    'Assume false till later overruled.
        Dim ReqValue As Byte
        If Requirements = "" Then
            RequirementsCheck = True
        Else
            If Requirements.IndexOf("STR") > 0 Then
                StartPos = CShort(Requirements.IndexOf("STR") - 3)
                If StartPos = Nothing Then
                    ReqValue = CInt((Requirements.Substring(0, (Requirements.IndexOf("STR") - 1))))
                ElseIf Requirements.Substring((StartPos - 1), 1) = " " Then
                    ReqValue = CInt((Requirements.Substring((StartPos), Requirements.IndexOf("STR") - StartPos - 1)))
                Else
                    ReqValue = CInt((Requirements.Substring((StartPos - 1), Requirements.IndexOf("STR") - StartPos)))
                End If
                If ReqValue <= CharVar.CurrStr Then
                    RequirementsCheck = True
                Else
                    Return False
                End If
            End If
            If Requirements.IndexOf("DEX") > 0 Then
                StartPos = CShort(Requirements.IndexOf("DEX") - 3)
                If StartPos = Nothing Then
                    ReqValue = CInt((Requirements.Substring(0, (Requirements.IndexOf("DEX") - 1))))
                ElseIf Requirements.Substring((StartPos - 1), 1) = " " Then
                    ReqValue = CInt((Requirements.Substring((StartPos), Requirements.IndexOf("DEX") - StartPos - 1)))
                Else
                    ReqValue = CInt((Requirements.Substring((StartPos - 1), Requirements.IndexOf("DEX") - StartPos)))
                End If
                If ReqValue <= CharVar.CurrDex Then
                    RequirementsCheck = True
                Else
                    Return False
                End If
            End If
            If Requirements.IndexOf("MAG") > 0 Then
                StartPos = CShort(Requirements.IndexOf("MAG") - 3)
                If StartPos = Nothing Then
                    ReqValue = CInt((Requirements.Substring(0, (Requirements.IndexOf("MAG") - 1))))
                ElseIf Requirements.Substring((StartPos - 1), 1) = " " Then
                    ReqValue = CInt((Requirements.Substring((StartPos), Requirements.IndexOf("MAG") - StartPos - 1)))
                Else
                    ReqValue = CInt((Requirements.Substring((StartPos - 1), Requirements.IndexOf("MAG") - StartPos)))
                End If
                If ReqValue <= CharVar.CurrMag Then
                    RequirementsCheck = True
                Else
                    Return False
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Armor gives l, m or h from the body armor's type. Unique items, marked by "(U)" in the name,
    ''' are mapped by their own type list. Weapon gives n with both hands empty and u with only the
    ''' second hand filled. Ax012.gif gives a, Bo012.gif gives b and St012.gif gives t. Ma012.gif
    ''' gives m alone or h with the second hand filled, and anything else gives s alone or d. Each
    ''' weapon result also sets the attack frames through GetAttFrames.
    ''' </summary>
    Public Function GetPrefix(ByVal PrefixType As String) As String
        ' Returns the prefix used for the character picture
        ' If PrefixType = 'A' (armor) then it returns the armor 2 chars of the character
        ' picture name and works out the WeaponSound and prefix from that.
        ' If PrefixType = 'W' (weapon) then it returns the weapon 2 chars of the character picture name
        Dim ItType As String

        GetPrefix = ""

        If PrefixType = "A" Then
            ' Sort out picture/Sound prefix for Armor
            ItType = ItemList(CharVar.ItBody).ItType
            If ItemList(CharVar.ItBody).ItName.IndexOf("(U)") > 0 Then
                If ItType = "Sparking Mail" Or ItType = "Arkaine's Valor" Or ItType = "Bone Chain Armor" Then
                    GetPrefix = "m"
                ElseIf ItType = "Armor of Gloom" Or ItType = "Demon Plate Armor" Or ItType = "Naj's Light Plate" Then
                    GetPrefix = "h"
                Else
                    GetPrefix = "l"
                End If
            ElseIf ItType = "Ring Mail" Or ItType = "Chain Mail" Or ItType = "Scale Mail" Or ItType = "Splint Mail" Then
                GetPrefix = "m"
            ElseIf ItType = "Breast Plate" Or ItType = "Plate Mail" Or ItType = "Field Plate" Or ItType = "Gothic Plate" Or ItType = "Full Plate Mail" Then
                GetPrefix = "h"
            Else
                GetPrefix = "l"
            End If
        Else
            ' Sort out picture prefix for Weapon
            ItType = ItemList(CharVar.ItHand1).ItType
            Dim wep As String
            wep = FindItType(CharVar.ItHand1).GrPicNo
            If CharVar.ItHand1 = Nothing Then
                If CharVar.ItHand2 = Nothing Then
                    GetPrefix = "n"
                    GetAttFrames("n")
                Else
                    GetPrefix = "u"
                    GetAttFrames("u")
                End If
            ElseIf wep = "Ax012.gif" Then
                GetPrefix = "a"
                GetAttFrames("a")
            ElseIf wep = "Bo012.gif" Then
                GetPrefix = "b"
                GetAttFrames("b")
            ElseIf wep = "Ma012.gif" Then
                If CharVar.ItHand2 = Nothing Then
                    GetPrefix = "m"
                    GetAttFrames("m")
                Else
                    GetPrefix = "h"
                    GetAttFrames("h")
                End If
            ElseIf wep = "St012.gif" Then
                GetPrefix = "t"
                GetAttFrames("t")
            Else
                If CharVar.ItHand2 = Nothing Then
                    GetPrefix = "s"
                    GetAttFrames("s")
                Else
                    GetPrefix = "d"
                    GetAttFrames("d")
                End If
            End If
        End If
    End Function

    Public Sub WriteItemInfo(ByVal ItemNo As Short)
        ' Writes item info like name, damage, AC etc.
        Dim BoxTop As Short
        Dim ItTempVar As Items.ItemVar
        Dim ItemClass As String
        Dim SellCost As String = ""

        If ItemNo = Nothing Then Return
        ItTempVar = ItemList(ItemNo)
        ItemClass = FindItType(ItemNo).ItemClass
        If SellItem Then
            ' Same quarter-value price as the sale in InvClick; keep the two in step.
            SellCost = " (" & CShort(ItTempVar.Value / 4) & " gp)"
        ElseIf RepairItem Then
            SellCost = " (" & CInt(RepairCost(ItTempVar, ItemNo)) & " gp)"
        End If

        ' create black box background
        DrGr.FillRectangle(New SolidBrush(Color.Black), New Rectangle(150 * Diablo.ResType, 195 * Diablo.ResType, 60 * Diablo.ResType, 24 * Diablo.ResType))

        BoxTop = 195
        'Write item name centered on 161,'boxtop'
        If ItTempVar.Affects = "" Then
            WriteGametext(ItTempVar.ItName & SellCost, CShort(161 - (4 * ((ItTempVar.ItName.Length + SellCost.Length) / 2))), BoxTop, 7, Color.White)
        Else
            If Not ItTempVar.Identified Then
                If ItTempVar.ItName.IndexOf("(U)") > 0 Then
                    WriteGametext(ItTempVar.ItType & SellCost, CShort(161 - (4 * ((ItTempVar.ItName.Length + SellCost.Length) / 2))), BoxTop, 7, Color.Gold)
                Else
                    WriteGametext(ItTempVar.ItType & SellCost, CShort(161 - (4 * ((ItTempVar.ItName.Length + SellCost.Length) / 2))), BoxTop, 7, Color.SteelBlue)
                End If
            Else
                If ItTempVar.ItName.IndexOf("(U)") > 0 Then
                    WriteGametext(ItTempVar.ItName & SellCost, CShort(161 - (4 * ((ItTempVar.ItName.Length + SellCost.Length) / 2))), BoxTop, 7, Color.Gold)
                Else
                    WriteGametext(ItTempVar.ItName & SellCost, CShort(161 - (4 * ((ItTempVar.ItName.Length + SellCost.Length) / 2))), BoxTop, 7, Color.SteelBlue)
                End If
            End If
        End If

        BoxTop = CShort(BoxTop + 8)
        If ItemClass = "W" Or ItemClass = "T" Or ItemClass = "B" Then
            ' Show weapon damage
            WriteGametext("Damage :   " & ItTempVar.MinDam & " - " & ItTempVar.MaxDam, CShort(161 - (4 * Len("Damage :   " & ItTempVar.MinDam & " - " & ItTempVar.MaxDam) / 2)), BoxTop, 7, Color.White)
            BoxTop = CShort(BoxTop + 8)
        ElseIf ItemClass = "A" Or ItemClass = "S" Then
            ' Show AC
            WriteGametext("Armour Class :   " & ItTempVar.AC, CShort(161 - (4 * Len("Armour Class :   " & ItTempVar.AC) / 2)), BoxTop, 7, Color.White)
            BoxTop = CShort(BoxTop + 8)
        ElseIf ItemClass = "G" Then
            ' Show gold
            WriteGametext(CStr(ItTempVar.Count), CShort(161 - (4 * Len(CStr(ItTempVar.Count)) / 2)), BoxTop, 7, Color.White)
            BoxTop = CShort(BoxTop + 8)
        End If

        ' Dispay item durability
        If FindItType(ItemNo).Durability <> 999 Then
            WriteGametext("Durability :   " & ItTempVar.CurrDurability & "/" & FindItType(ItemNo).Durability, CShort(161 - (4 * Len("Durability :   " & ItTempVar.CurrDurability & "/" & FindItType(ItemNo).Durability) / 2)), BoxTop, 7, Color.White)
            BoxTop = CShort(BoxTop + 8)
        End If

        ' Display item requirements
        If FindItType(ItemNo).Requirements <> "" Then
            WriteGametext("Requirements :   " & FindItType(ItemNo).Requirements, CShort(161 - (4 * Len("Requirements :   " & FindItType(ItemNo).Requirements) / 2)), BoxTop, 7, Color.White)
            BoxTop = CShort(BoxTop + 8)
        End If
        If ItTempVar.Identified Then
            WriteGametext(ItTempVar.Affects, 120, BoxTop, 7, Color.White)
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 at full durability. Otherwise the cost is half the value (15 percent for items
    ''' with affects), scaled by the missing fraction. Example: Value 400 at 10/40 durability costs
    ''' 400 * 0.5 * 0.75 = 150, or 45 with affects.
    ''' </summary>
    Public Function RepairCost(ByRef TempIt As Items.ItemVar, ByRef ItemNo As Short) As Short
        ' Calcualtes the cost of repairing an item
        If TempIt.CurrDurability = FindItType(ItemNo).Durability Then Return Nothing
        If TempIt.Affects = "" Then
            'Damaged non-magical item
            Return CShort((TempIt.Value * 0.5) * (1 - (TempIt.CurrDurability / FindItType(ItemNo).Durability)))
        Else
            'Damaged magical item
            Return CShort((TempIt.Value * 0.15) * (1 - (TempIt.CurrDurability / FindItType(ItemNo).Durability)))
        End If
    End Function

    Public Sub PlayInvSound(ByVal ItemNo As Short)
        ' Play the right sound according to the weapon put down
        PlayBuyInvSound(ItemList(ItemNo).ItType, FindItType(ItemNo).ItemClass)
    End Sub

    Public Sub PlayBuyInvSound(ByVal IType As String, ByVal ItemClass As String)
        ' Play the right sound for buying an item from the shops
        If ItemClass = "H" Then
            SoundPlay("inv\invcap.wav")
        ElseIf ItemClass = "A" Then
            If IType = "Ring Mail" Or IType = "Chain Mail" Or IType = "Scale Mail" Or IType = "Splint Mail" Then
                SoundPlay("inv\invharm.wav")
            ElseIf IType = "Breast Plate" Or IType = "Plate Mail" Or IType = "Field Plate" Or IType = "Gothic Plate" Or IType = "Full Plate Mail" Then
                SoundPlay("inv\invharm.wav")
            Else
                SoundPlay("inv\invlarm.wav")
            End If
        ElseIf ItemClass = "W" Then
            If IType = "Small Axe" Or IType = "Axe" Or IType = "Large Axe" Or IType = "Broad Axe" Or IType = "Battle Axe" Or IType = "Great Axe" Then
                SoundPlay("inv\invaxe.wav")
            ElseIf IType = "Club" Or IType = "Spiked Club" Or IType = "Mace" Or IType = "Morning Star" Or IType = "Flail" Or IType = "War Hammer" Or IType = "Maul" Then
                SoundPlay("inv\invstaf.wav")
            Else
                SoundPlay("inv\invsword.wav")
            End If
        ElseIf ItemClass = "B" Then
            SoundPlay("inv\invbow.wav")
        ElseIf ItemClass = "T" Then
            SoundPlay("inv\invstaf.wav")
        ElseIf ItemClass = "S" Then
            SoundPlay("inv\invshiel.wav")
        ElseIf ItemClass = "J" Then
            SoundPlay("inv\invring.wav")
        ElseIf ItemClass = "M" Then
            SoundPlay("inv\invpot.wav")
        ElseIf ItemClass = "G" Then
            SoundPlay("inv\gold.wav")
        ElseIf ItemClass = "O" Then
            SoundPlay("inv\invbook.wav")
        ElseIf ItemClass = "C" Then
            SoundPlay("inv\invscrol.wav")
        End If
    End Sub

    ''' <summary>
    ''' Returns the slot's new contents. A dead character changes nothing, and while the game runs a
    ''' click uses the item. With the menus open, a click picks up, swaps or places the item like an
    ''' equipment slot, but only classes M and C may go on the belt.
    ''' </summary>
    Public Function BeltClick(ByVal ItemNo As Short) As Short
        Dim item As Short
        ' Sort out clicking on the belt
        ' Check if dead
        If CharVar.CurrHP <= Nothing Then Return ItemNo

        ' Check if game timer running
        If MainTimer.Enabled Then
            Return UseItem(ItemNo)
        End If

        ' Check if item there
        If ItemNo <> Nothing Then
            ' If nothing already selected, select this item
            If SelectedItem = Nothing Then
                SelectedItem = ItemNo
                WriteItemInfo(SelectedItem)
                Return Nothing
            Else
                If Not FindItType(SelectedItem).ItemClass = "M" And Not FindItType(SelectedItem).ItemClass = "C" Then
                    Return ItemNo
                Else
                    item = SelectedItem
                    SelectedItem = ItemNo
                    BeltClick = item
                    WriteItemInfo(SelectedItem)
                End If
            End If
        ElseIf SelectedItem <> Nothing Then
            ' Check if the item can go on the belt
            If FindItType(SelectedItem).ItemClass = "M" Or FindItType(SelectedItem).ItemClass = "C" Then
                BeltClick = SelectedItem
                SelectedItem = Nothing
            Else
                Return ItemNo
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns what should stay in the slot: 0 when the item was used up, and ItemNo when it can't
    ''' be used or a stat is capped.
    ''' </summary>
    Public Function UseItem(ByVal ItemNo As Short) As Short
        ' Use the selected item
        Dim ClassScale As Double
        Dim rnd As New Random


        ' Check if healing or mana pot
        If ItemList(ItemNo).ItType = "Healing Potion" Or ItemList(ItemNo).ItType = "Potion of Healing" Or ItemList(ItemNo).ItType = "Scroll of Healing" Then
            ' Healing scales by class (warrior 2, rogue 1.5, sorcerer 1), and mana uses the
            ' reverse. ClassScale stays 0 for any other prefix. Random.Next excludes its upper
            ' bound, hence the + 1. Example: a warrior with MaxHP 80 rolls Next(20, 61), so 20 to
            ' 60, then clamps to MaxHP.
            If CharVar.CharPrefix = "w" Then
                ClassScale = 2
            ElseIf CharVar.CharPrefix = "r" Then
                ClassScale = 1.5
            ElseIf CharVar.CharPrefix = "s" Then
                ClassScale = 1
            End If

            CharVar.CurrHP += CShort(rnd.Next(CInt(ClassScale * (CharVar.MaxHP / 8)), CInt(ClassScale * ((3 * (CharVar.MaxHP / 8))) + 1)))
            If CharVar.CurrHP > CharVar.MaxHP Then CharVar.CurrHP = CharVar.MaxHP
            UseItem = Nothing
            ' Replace Health flask in bottom of screeen
            DrawMainBottom(True)
        ElseIf ItemList(ItemNo).ItType = "Mana Potion" Or ItemList(ItemNo).ItType = "Potion of Mana" Then
            ' Mana potion
            If CharVar.CharPrefix = "w" Then
                ClassScale = 1
            ElseIf CharVar.CharPrefix = "r" Then
                ClassScale = 1.5
            ElseIf CharVar.CharPrefix = "s" Then
                ClassScale = 2
            End If
            CharVar.CurrMana += CShort(rnd.Next(CInt(ClassScale * (CharVar.MaxMana / 8)), CInt(ClassScale * ((3 * (CharVar.MaxMana / 8))) + 1)))

            If CharVar.CurrMana > CharVar.MaxMana Then CharVar.CurrMana = CharVar.MaxMana
            UseItem = Nothing
            ' Replace Mana flask in bottom of screeen
            DrawMainBottom(True)
        ElseIf ItemList(ItemNo).ItType = "Potion of Rejuvenation" Then
            ' Potion of rejuvenation
            If CharVar.CharPrefix = "w" Then
                ClassScale = 2
            ElseIf CharVar.CharPrefix = "r" Then
                ClassScale = 1.5
            ElseIf CharVar.CharPrefix = "s" Then
                ClassScale = 1
            End If

            CharVar.CurrHP += CShort(rnd.Next(CInt(ClassScale * (CharVar.MaxHP / 8)), CInt(ClassScale * ((3 * (CharVar.MaxHP / 8))) + 1)))
            If CharVar.CurrHP > CharVar.MaxHP Then CharVar.CurrHP = CharVar.MaxHP

            If CharVar.CharPrefix = "w" Then
                ClassScale = 1
            ElseIf CharVar.CharPrefix = "r" Then
                ClassScale = 1.5
            ElseIf CharVar.CharPrefix = "s" Then
                ClassScale = 2
            End If
            CharVar.CurrMana += CShort(rnd.Next(CInt(ClassScale * (CharVar.MaxMana / 8)), CInt(ClassScale * ((3 * (CharVar.MaxMana / 8))) + 1)))

            If CharVar.CurrMana > CharVar.MaxMana Then CharVar.CurrMana = CharVar.MaxMana
            UseItem = Nothing
            ' Replace Mana/Health flask in bottom of screeen
            DrawMainBottom(True)
        ElseIf ItemList(ItemNo).ItType = "Potion of Full Rejuvenation" Then
            CharVar.CurrHP = CharVar.MaxHP
            CharVar.CurrMana = CharVar.MaxMana
            UseItem = Nothing
            ' Replace Mana/Health flask in bottom of screeen
            DrawMainBottom(True)
        ElseIf ItemList(ItemNo).ItType = "Potion of Full Healing" Then
            CharVar.CurrHP = CharVar.MaxHP
            UseItem = Nothing
            ' Replace Mana/Health flask in bottom of screeen
            DrawMainBottom(True)
        ElseIf ItemList(ItemNo).ItType = "Potion of Full Mana" Then
            CharVar.CurrMana = CharVar.MaxMana
            UseItem = Nothing
            ' Replace Mana/Health flask in bottom of screeen
            DrawMainBottom(True)
            ' Elixir of Strength
        ElseIf ItemList(ItemNo).ItType = "Elixir of Strength" Then
            ' Same caps as the stat buttons in UpperClick. At the cap the elixir stays in the
            ' slot.
            If CharVar.CharPrefix = "w" And CharVar.BaseStr >= 250 Then
                Return ItemNo
            ElseIf CharVar.CharPrefix = "r" And CharVar.BaseStr >= 55 Then
                Return ItemNo
            ElseIf CharVar.CharPrefix = "s" And CharVar.BaseStr >= 45 Then
                Return ItemNo
            End If

            CharVar.BaseStr += 1
            CharVar.CurrStr += 1
            UseItem = Nothing

            ' Recalculate character's stats
            CalcStats()
            CalcAC()
            CalcDam()

            ' Redraw screen
            If CharScrOpen Then DrawMenus()
            DrawMainBottom(True)
            ' Elixir of Magic
        ElseIf ItemList(ItemNo).ItType = "Elixir of Magic" Then
            If CharVar.CharPrefix = "w" And CharVar.BaseMag >= 50 Then
                Return ItemNo
            ElseIf CharVar.CharPrefix = "r" And CharVar.BaseMag >= 70 Then
                Return ItemNo
            ElseIf CharVar.CharPrefix = "s" And CharVar.BaseMag >= 250 Then
                Return ItemNo
            End If

            CharVar.BaseMag += 1
            CharVar.CurrMag += 1
            UseItem = Nothing

            ' Recalculate character's stats
            CalcStats()
            CalcAC()
            CalcDam()
            ' Raising magic refills mana, and the vitality elixir likewise refills HP.
            CharVar.CurrMana = CharVar.MaxMana

            ' Redraw screen
            If CharScrOpen Then DrawMenus()
            DrawMainBottom(True)
            ' Elixir of Dexterity
        ElseIf ItemList(ItemNo).ItType = "Elixir of Dexterity" Then
            If CharVar.CharPrefix = "w" And CharVar.BaseDex >= 60 Then
                Return ItemNo
            ElseIf CharVar.CharPrefix = "r" And CharVar.BaseDex >= 250 Then
                Return ItemNo
            ElseIf CharVar.CharPrefix = "s" And CharVar.BaseDex >= 85 Then
                Return ItemNo
            End If

            CharVar.BaseDex += 1
            CharVar.CurrDex += 1
            UseItem = Nothing

            ' Recalculate character's stats
            CalcStats()
            CalcAC()
            CalcDam()

            ' Redraw screen
            If CharScrOpen Then DrawMenus()
            DrawMainBottom(True)
            ' Elixir of Vitality
        ElseIf ItemList(ItemNo).ItType = "Elixir of Vitality" Then
            If CharVar.CharPrefix = "w" And CharVar.BaseVit >= 100 Then
                Return ItemNo
            ElseIf CharVar.CharPrefix = "r" And CharVar.BaseVit >= 80 Then
                Return ItemNo
            ElseIf CharVar.CharPrefix = "s" And CharVar.BaseVit >= 80 Then
                Return ItemNo
            End If

            CharVar.BaseVit += 1
            CharVar.CurrVit += 1
            UseItem = Nothing

            ' Recalculate character's stats
            CalcStats()
            CalcAC()
            CalcDam()
            CharVar.CurrHP = CharVar.MaxHP

            ' Redraw screen
            If CharScrOpen Then DrawMenus()
            DrawMainBottom(True)
            ' Spectral Elixir
        ElseIf ItemList(ItemNo).ItType = "Spectral Elixir" And GameVars.MushroomQuest = 10 Then
            If CharVar.CharPrefix = "w" Then
                If CharVar.BaseStr < 250 Then CharVar.BaseStr += 3
                If CharVar.BaseMag < 50 Then CharVar.BaseMag += 3
                If CharVar.BaseDex < 60 Then CharVar.BaseDex += 3
                If CharVar.BaseVit < 100 Then CharVar.BaseVit += 3
            ElseIf CharVar.CharPrefix = "r" Then
                If CharVar.BaseStr < 55 Then CharVar.BaseStr += 3
                If CharVar.BaseMag < 70 Then CharVar.BaseMag += 3
                If CharVar.BaseDex < 250 Then CharVar.BaseDex += 3
                If CharVar.BaseVit < 80 Then CharVar.BaseVit += 3
            ElseIf CharVar.CharPrefix = "s" Then
                If CharVar.BaseStr < 45 Then CharVar.BaseStr += 3
                If CharVar.BaseMag < 250 Then CharVar.BaseMag += 3
                If CharVar.BaseDex < 85 Then CharVar.BaseDex += 3
                If CharVar.BaseVit < 80 Then CharVar.BaseVit += 3
            End If
            UseItem = Nothing

            ' Recalculate character's stats
            CalcStats()
            CalcAC()
            CalcDam()
            CharVar.CurrHP = CharVar.MaxHP

            ' Redraw screen
            If CharScrOpen Then DrawMenus()
            DrawMainBottom(True)
            ' Spell Book
        ElseIf FindItType(ItemNo).ItemClass = "O" Then
            ' UseItem is not assigned on this path or on the town portal path, so it returns 0 and
            ' the slot empties.
            ReadBook(ItemNo)
        ElseIf ItemList(ItemNo).ItType = "Scroll of Identify" Then
            ' The next inventory click identifies an item instead of moving it, or, in the grid,
            ' as well as moving it.
            IdentifyIt = True
            UseItem = Nothing
        ElseIf ItemList(ItemNo).ItType = "Scroll of Town Portal" Then
            Dim Loc As DiaMain.CellLoc
            Loc = AddPortal(CSByte(GameVars.CharX + GameVars.ScrLhsX), CSByte(GameVars.CharY + GameVars.ScrTopY))
            SoundPlay("obj\portal.wav")
            ' Add portal to list of objects holding recently created portals (not for point creation)
            If SarcObj.Length = 1 And SarcObj(0).x = -1 Then
                SarcObj(0).x = Loc.x
                SarcObj(0).y = Loc.y
            Else
                ReDim Preserve SarcObj(SarcObj.Length)
                SarcObj(SarcObj.Length - 1).x = Loc.x
                SarcObj(SarcObj.Length - 1).y = Loc.y
            End If
            GameVars.TPortalX = CByte(Loc.x)
            GameVars.TPortalY = CByte(Loc.y)
            GameVars.TPortalLvl = GameVars.LevelNo
            If MainTimer.Enabled Then DrawMain(1)
        Else
            UseItem = ItemNo
        End If

        ' Redraw screen if game timer disabled
        If Not MainTimer.Enabled Then DrawMainBottom(True)
    End Function

    ''' <summary>
    ''' CharAttSpeed is the class and weapon total divided by the number of frames shown, CAttFrames
    ''' / FrameSkip. Example: a rogue with "a" and FrameSkip 2 gives 650 / 11 = 59. CStandFrames
    ''' resets to 8 on every call, so an unlisted weapon letter keeps the old attack values but gets
    ''' the default stand frames. Block frames are nonzero only for d, h and u.
    ''' </summary>
    Public Sub GetAttFrames(ByVal Weapon As String)
        ' This gets the number of attack and hit frames based on type of weapon
        ' First the stand frames are changed if needed (from default)
        ' Second the attack frame
        ' Third the hit frame

        ' Default is 8
        CharVar.CStandFrames = 8
        If CharVar.CharPrefix = "r" Then
            If Weapon = "a" Then
                CharVar.CAttFrames = 22
                CharVar.CharAttSpeed = CByte(650 / (CharVar.CAttFrames / Diablo.FrameSkip))
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "b" Then
                CharVar.CAttFrames = 12
                CharVar.CharAttSpeed = CByte(350 / (CharVar.CAttFrames / Diablo.FrameSkip))
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "d" Then
                CharVar.CAttFrames = 18
                CharVar.CharAttSpeed = CByte(500 / (CharVar.CAttFrames / Diablo.FrameSkip))
                CharVar.CBlockFrames = 4
            ElseIf Weapon = "h" Then
                CharVar.CAttFrames = 18
                CharVar.CharAttSpeed = CByte(500 / (CharVar.CAttFrames / Diablo.FrameSkip))
                CharVar.CBlockFrames = 4
            ElseIf Weapon = "m" Then
                CharVar.CAttFrames = 18
                CharVar.CharAttSpeed = CByte(500 / (CharVar.CAttFrames / Diablo.FrameSkip))
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "n" Then
                CharVar.CAttFrames = 18
                CharVar.CharAttSpeed = CByte(500 / (CharVar.CAttFrames / Diablo.FrameSkip))
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "s" Then
                CharVar.CAttFrames = 18
                CharVar.CharAttSpeed = CByte(500 / (CharVar.CAttFrames / Diablo.FrameSkip))
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "t" Then
                ' The staff timing reads CharArmPrefix as it is at this call.
                If CharVar.CharArmPrefix = "l" Then
                    CharVar.CAttFrames = 16
                    CharVar.CharAttSpeed = CByte(550 / (CharVar.CAttFrames / Diablo.FrameSkip))
                Else
                    CharVar.CAttFrames = 18
                    CharVar.CharAttSpeed = CByte(550 / (CharVar.CAttFrames / Diablo.FrameSkip))
                End If
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "u" Then
                CharVar.CAttFrames = 18
                CharVar.CharAttSpeed = CByte(500 / (CharVar.CAttFrames / Diablo.FrameSkip))
                CharVar.CBlockFrames = 4
            End If
            CharVar.CHitFrames = 7
        ElseIf CharVar.CharPrefix = "w" Then

            If Weapon = "a" Then
                CharVar.CAttFrames = 20
                CharVar.CStandFrames = 10
                CharVar.CharAttSpeed = CByte(500 / (CharVar.CAttFrames / Diablo.FrameSkip))
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "b" Then
                CharVar.CAttFrames = 16
                CharVar.CharAttSpeed = CByte(550 / (CharVar.CAttFrames / Diablo.FrameSkip))
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "d" Then
                CharVar.CAttFrames = 16
                CharVar.CStandFrames = 10
                CharVar.CharAttSpeed = CByte(450 / (CharVar.CAttFrames / Diablo.FrameSkip))
                CharVar.CBlockFrames = 2
            ElseIf Weapon = "h" Then
                CharVar.CAttFrames = 16
                CharVar.CStandFrames = 10
                CharVar.CharAttSpeed = CByte(450 / (CharVar.CAttFrames / Diablo.FrameSkip))
                CharVar.CBlockFrames = 2
            ElseIf Weapon = "m" Then
                CharVar.CStandFrames = 10
                If CharVar.CharArmPrefix = "h" Then
                    CharVar.CAttFrames = 17
                    CharVar.CharAttSpeed = CByte(450 / (CharVar.CAttFrames / Diablo.FrameSkip))
                Else
                    CharVar.CAttFrames = 16
                    CharVar.CharAttSpeed = CByte(450 / (CharVar.CAttFrames / Diablo.FrameSkip))
                End If
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "n" Then
                CharVar.CStandFrames = 10
                CharVar.CAttFrames = 16
                CharVar.CharAttSpeed = CByte(450 / (CharVar.CAttFrames / Diablo.FrameSkip))
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "s" Then
                CharVar.CStandFrames = 10
                CharVar.CAttFrames = 16
                CharVar.CharAttSpeed = CByte(450 / (CharVar.CAttFrames / Diablo.FrameSkip))
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "t" Then
                CharVar.CStandFrames = 10
                CharVar.CAttFrames = 16
                CharVar.CharAttSpeed = CByte(550 / (CharVar.CAttFrames / Diablo.FrameSkip))
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "u" Then
                CharVar.CStandFrames = 10
                CharVar.CAttFrames = 16
                CharVar.CharAttSpeed = CByte(450 / (CharVar.CAttFrames / Diablo.FrameSkip))
                CharVar.CBlockFrames = 2
            End If
            CharVar.CHitFrames = 6
        Else    ' Char is Sorceror
            If Weapon = "a" Then
                CharVar.CAttFrames = 24
                CharVar.CharAttSpeed = CByte(800 / (CharVar.CAttFrames / Diablo.FrameSkip))
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "b" Then
                CharVar.CAttFrames = 20
                CharVar.CharAttSpeed = CByte(800 / (CharVar.CAttFrames / Diablo.FrameSkip))
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "d" Then
                CharVar.CAttFrames = 16
                CharVar.CharAttSpeed = CByte(600 / (CharVar.CAttFrames / Diablo.FrameSkip))
                CharVar.CBlockFrames = 6
            ElseIf Weapon = "h" Then
                CharVar.CAttFrames = 16
                CharVar.CharAttSpeed = CByte(600 / (CharVar.CAttFrames / Diablo.FrameSkip))
                CharVar.CBlockFrames = 6
            ElseIf Weapon = "m" Then
                CharVar.CAttFrames = 16
                CharVar.CharAttSpeed = CByte(600 / (CharVar.CAttFrames / Diablo.FrameSkip))
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "n" Then
                CharVar.CAttFrames = 20
                CharVar.CharAttSpeed = CByte(450 / (CharVar.CAttFrames / Diablo.FrameSkip))
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "s" Then
                CharVar.CAttFrames = 16
                CharVar.CharAttSpeed = CByte(600 / (CharVar.CAttFrames / Diablo.FrameSkip))
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "t" Then
                CharVar.CAttFrames = 16
                CharVar.CharAttSpeed = CByte(600 / (CharVar.CAttFrames / Diablo.FrameSkip))
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "u" Then
                CharVar.CAttFrames = 16
                CharVar.CharAttSpeed = CByte(450 / (CharVar.CAttFrames / Diablo.FrameSkip))
                CharVar.CBlockFrames = 6
            End If
            CharVar.CHitFrames = 8
        End If
    End Sub

    ''' <summary>
    ''' Sums gold piles by their anchor cells only, so each pile counts once.
    ''' </summary>
    Public Function CalcGold() As Long
        ' Calculates how much gold the character has
        Dim X As Byte
        Dim Y As Byte
        CalcGold = 0

        For Y = 0 To 3
            For X = 0 To 9
                If CharVar.InvCells(X, Y) > 0 AndAlso ItemList(CharVar.InvCells(X, Y)).ItType = "Gold" Then
                    CalcGold += ItemList(CharVar.InvCells(X, Y)).Count
                End If
            Next
        Next
    End Function

    ''' <summary>
    ''' A pile holds at most 5000, and counts of 0 or less are raised to 1 first. With AddX and AddY
    ''' given, only that cell is tried, and it must be a pile's anchor. Example: a pile of 4800 plus
    ''' 500 leaves the pile at 5000 and 300 still in ItemNo. Returns True only when nothing remains,
    ''' after which ItemNo is blanked with Count 0 and an empty ItType.
    ''' </summary>
    Public Function AddInvGold(ByVal ItemNo As Short, ByVal AddX As SByte, ByVal AddY As SByte) As Boolean
        ' Adds the gold in ItemNo to the inventory specified by AddX and AddY
        ' If AddX and AddY = -1 then search through inv for best place to add item
        Dim ItX As Byte
        Dim ItY As Byte

        AddInvGold = False

        ' Make sure there is some gold to add
        If ItemList(ItemNo).Count <= Nothing Then
            ItemList(ItemNo).Count = 1
        End If

        For ItY = 0 To 3
            If ItY = AddY Or AddY = -1 Then
                For ItX = 0 To 9
                    If ItX = AddX Or AddX = -1 Then
                        ' Look for a gold pile with room to add the gold to
                        If CharVar.InvCells(ItX, ItY) > 0 AndAlso ItemList(CharVar.InvCells(ItX, ItY)).ItType = "Gold" AndAlso ItemList(CharVar.InvCells(ItX, ItY)).Count < 5000 AndAlso ItemList(ItemNo).Count > 0 Then
                            ItemList(CharVar.InvCells(ItX, ItY)).Count += ItemList(ItemNo).Count
                            If ItemList(CharVar.InvCells(ItX, ItY)).Count > 5000 Then
                                ' More gold than space for the gold to fit on the one inv slot, add gold to next spot
                                ItemList(ItemNo).Count = ItemList(CharVar.InvCells(ItX, ItY)).Count - 5000
                                ItemList(CharVar.InvCells(ItX, ItY)).Count = 5000

                            Else
                                ' All gold is added successfully
                                ItemList(ItemNo).Count = Nothing
                                ItemList(ItemNo).ItType = ""
                                Return True
                            End If
                        End If
                    End If
                Next
            End If
        Next
        ' If gold is still remaining then return false
        If ItemList(ItemNo).Count > Nothing Then Return False
    End Function

    ''' <summary>
    ''' Takes gold pile by pile in scan order, clearing the anchor cell of each pile it empties.
    ''' Returns True once the amount is paid; when the gold is short it takes nothing and returns
    ''' False.
    ''' </summary>
    Public Function RemInvGold(ByVal Amount As Long) As Boolean
        ' Remove gold from player's inventory
        ' If total amount of gold is removed then return true.  else false
        Dim ItX As Byte
        Dim ItY As Byte

        RemInvGold = False
        If CalcGold() < Amount Then Return False
        ' Loop through all slots on inventory until runs out of gold
        For ItY = 0 To 3
            For ItX = 0 To 9
                If CharVar.InvCells(ItX, ItY) > 0 AndAlso ItemList(CharVar.InvCells(ItX, ItY)).ItType = "Gold" Then
                    If ItemList(CharVar.InvCells(ItX, ItY)).Count <= Amount Then
                        ' Gold pile empty
                        Amount -= ItemList(CharVar.InvCells(ItX, ItY)).Count
                        ItemList(CharVar.InvCells(ItX, ItY)).Count = Nothing
                        ItemList(CharVar.InvCells(ItX, ItY)).ItType = ""
                        CharVar.InvCells(ItX, ItY) = Nothing
                        If Amount = 0 Then Return True
                    Else
                        ' Gold is only part way through the pile
                        ItemList(CharVar.InvCells(ItX, ItY)).Count -= CInt(Amount)
                        If ItemList(CharVar.InvCells(ItX, ItY)).Count = Nothing Then
                            ItemList(CharVar.InvCells(ItX, ItY)).ItType = ""
                        End If
                        Return True
                    End If
                End If
            Next
        Next
    End Function

    ''' <summary>
    ''' Tests anchor cells only, so covered cells never count twice.
    ''' </summary>
    Public Function InInv(ByVal ItType As String) As Boolean
        ' Checks if an item is in the inventory 
        Dim ItX As Byte
        Dim ItY As Byte

        For ItY = 0 To 3
            For ItX = 0 To 9
                If CharVar.InvCells(ItX, ItY) > 0 AndAlso ItemList(CharVar.InvCells(ItX, ItY)).ItType = ItType Then
                    Return True
                End If
            Next
        Next
        Return False
    End Function
End Module
