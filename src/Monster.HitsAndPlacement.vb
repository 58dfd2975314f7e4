' Resolves monster attacks on the hero, shows monster stats on screen and builds each level's
' monster list. MonHitChar and MonHitCharRanged use the same sequence. It rolls a percent chance
' to hit from the attacker's stats against the hero's level and armour, then a block roll while
' the hero is blocking, then damage, stagger and a death check that stops the main timer.
' CreateMapMonsterList resets MonList, loads the map, places fixed or random monsters through
' CreateMonster and saves map and list. CreateMonster draws hit points from GetMonHP for
' GameVars.LevelNo, so the level number must be set before any monster is made. Mon1, Mon2 and
' MonU supply the stats for type 1, type 2 and every other type.
Partial Public Module Monster
#Region "Hitting"
    ''' <summary>
    ''' Melee attack of monster MonNo on the hero, reading Mon1 for type 1, Mon2 for type 2 and MonU
    ''' for any other type. The hero's HP, CharAction and CharActCounter are changed in place, and
    ''' HP at or below zero ends play.
    ''' </summary>
    Public Sub MonHitChar(ByVal MonNo As Byte)
        Dim BlockBonus As Byte
        Dim DamMon As Short
        Dim toHit As Short
        Dim rand As Random
        Dim BlockChance As Short
        Dim monlev As SByte

        rand = New Random
        If MonList(MonNo).MonType = 1 Then
            toHit = Mon1.ToHit
            monlev = Mon1.MonLevel
        ElseIf MonList(MonNo).MonType = 2 Then
            toHit = Mon2.ToHit
            monlev = Mon2.MonLevel
        Else
            toHit = MonU.ToHit
            monlev = MonU.MonLevel
        End If

        ' Hit chance in percent is base ToHit plus 30, plus 2 per level the monster is above the
        ' hero, minus hero armour. Example: ToHit 40, monster level 3, hero level 5 and AC 20 give
        ' 40 + 30 - 4 - 20 = 46.
        toHit += 30 + (monlev - CharVar.Level) * 2
        toHit -= CharVar.AC

        ' Floors keep some chance to hit against high armour: 15 everywhere, raised to 20, 25 and
        ' 30 on levels 14, 15 and 16. Example: a sum of -4 becomes 15, or 30 on level 16.
        If toHit < 15 Then toHit = 15
        If GameVars.LevelNo = 14 Then
            If toHit < 20 Then toHit = 20
        ElseIf GameVars.LevelNo = 15 Then
            If toHit < 25 Then toHit = 25
        ElseIf GameVars.LevelNo = 16 Then
            If toHit < 30 Then toHit = 30
        End If
        ' Next(1, 101) yields 1 to 100, so toHit is the percent chance and a value of 100 or more
        ' always hits.
        If (rand.Next(1, 101) <= toHit) Then
            ' A block is rolled only while CBlockFrames is positive and the hero is in action 2 or
            ' 3.
            If CharVar.CBlockFrames > 0 And (CharAction = 2 Or CharAction = 3) Then
                If CharVar.CharPrefix = "r" Then
                    BlockBonus = 20
                ElseIf CharVar.CharPrefix = "w" Then
                    BlockBonus = 30
                ElseIf CharVar.CharPrefix = "s" Then
                    BlockBonus = 10
                End If
                ' Block chance in percent is dexterity, plus 2 per level the hero is above the
                ' monster, plus a class bonus. A prefix other than r, w or s leaves BlockBonus at 0.
                ' Example: dexterity 25, hero level 5 against monster level 3, prefix w gives 25 +
                ' 4 + 30 = 59 percent.
                BlockChance = CharVar.CurrDex + ((CharVar.Level - monlev) * 2) + BlockBonus
                If rand.Next(1, 101) <= BlockChance Then
                    ' A block restarts the hero in action 5 and wears durability with 'S'. Leaving
                    ' here skips damage and the death check, which is fine because HP has not
                    ' changed.
                    CharActCounter = 0
                    CharAction = 5
                    RemDurability("S"c)
                    Exit Sub
                End If
            End If

            ' Plays Hit1 or Hit2 from the hero's sound folder, since Next(1, 3) gives 1 or 2.
            SoundPlay(CharVar.SoundPrefix + "\Hit" & rand.Next(1, 3) & ".wav")
            ' MaxDam + 1 makes the upper bound inclusive, so damage runs from MinDam to MaxDam.
            If MonList(MonNo).MonType = 1 Then
                DamMon = rand.Next(Mon1.MinDam, Mon1.MaxDam + 1)
            ElseIf MonList(MonNo).MonType = 2 Then
                DamMon = rand.Next(Mon2.MinDam, Mon2.MaxDam + 1)
            Else
                DamMon = rand.Next(MonU.MinDam, MonU.MaxDam + 1)
            End If
            ' LessDmgTaken is subtracted first, and a result of zero or less costs no HP.
            DamMon -= CharVar.LessDmgTaken
            If DamMon > 0 Then CharVar.CurrHP -= DamMon
            ' Damage at least equal to the hero's level staggers the hero into action 6 and wears
            ' durability with 'B'. Example: a level 8 hero taking 10 - 3 = 7 is not staggered, but
            ' taking 9 is.
            If DamMon >= CharVar.Level Then
                CharActCounter = 0
                CharAction = 6
                RemDurability("B"c)
            End If
        Else
            ' On a miss the monster's attack sound plays from the Mon1 folder for types 1 and 3,
            ' and from the Mon2 folder for every other type.
            If MonList(MonNo).MonType = 1 Or MonList(MonNo).MonType = 3 Then
                SoundPlay(Mon1.MonFolder + "\a" & rand.Next(1, 3) & ".wav")
            Else
                SoundPlay(Mon2.MonFolder + "\a" & rand.Next(1, 3) & ".wav")
            End If
        End If

        'check for death
        If CharVar.CurrHP <= 0 Then
            ' Runs after a miss as well, so HP already at or below zero also ends play. The main
            ' timer is stopped first so no further tick runs. The frame is then drawn in mode 3,
            ' Status is set to 4 and the main menu image is laid over it before showing.
            SoundPlay(CharVar.SoundPrefix + "\Death.wav")
            MainTimer.Enabled = False
            DrawMain(3)
            Diablo.Status = 4
            DrawOverlay(DrGr, New Rectangle(0, 0, Diablo.MainMenu.Width, Diablo.MainMenu.Height), Diablo.MainMenu, 96, 87)
            DrawToScreen()
        End If
    End Sub
    ''' <summary>
    ''' Shot arriving at map cell X, Y. It acts only when that cell, shifted by the scroll offsets,
    ''' is the hero's screen cell. FiredBy "1" or "2" picks Mon1 or Mon2 stats, and anything else
    ''' picks MonU. Returns True only when the shot hits and is not blocked; a miss, a block or
    ''' another cell returns False.
    ''' </summary>
    Public Function MonHitCharRanged(ByVal X As Byte, ByVal Y As Byte, ByVal SpellOrWeap As SByte, ByVal FiredBy As String) As Boolean
        Dim BlockBonus As Byte
        Dim DamMon As Short
        Dim toHit As Short
        Dim rand As Random
        Dim BlockChance As Short
        Dim monlev As SByte

        rand = New Random
        MonHitCharRanged = False
        If (X - GameVars.ScrLhsX = GameVars.CharX And Y - GameVars.ScrTopY = GameVars.CharY) Then
            If FiredBy = "1" Then
                monlev = Mon1.MonLevel
                toHit = Mon1.ToHit
            ElseIf FiredBy = "2" Then
                monlev = Mon2.MonLevel
                toHit = Mon2.ToHit
            Else
                monlev = MonU.MonLevel
                toHit = MonU.ToHit
            End If

            ' Unlike melee, the level floors of 20, 25 and 30 apply to the base ToHit before the
            ' level and armour terms, and the final floor is 10. Example: base 15 on level 16
            ' becomes 30, then 30 + 30 + 0 - 70 armour gives -10, which is floored to 10.
            If GameVars.LevelNo = 14 Then
                If toHit < 20 Then toHit = 20
            ElseIf GameVars.LevelNo = 15 Then
                If toHit < 25 Then toHit = 25
            ElseIf GameVars.LevelNo = 16 Then
                If toHit < 30 Then toHit = 30
            End If
            toHit += 30 + ((monlev - CharVar.Level) * 2)
            toHit -= CharVar.AC

            If toHit < 10 Then toHit = 10
            If (rand.Next(1, 101) <= toHit) Then
                If CharVar.CBlockFrames > 0 And (CharAction = 2 Or CharAction = 3) Then
                    If CharVar.CharPrefix = "r" Then
                        BlockBonus = 20
                    ElseIf CharVar.CharPrefix = "w" Then
                        BlockBonus = 30
                    ElseIf CharVar.CharPrefix = "s" Then
                        BlockBonus = 10
                    End If
                    BlockChance = CharVar.CurrDex + ((CharVar.Level - monlev) * 2) + BlockBonus
                    If rand.Next(1, 101) <= BlockChance Then
                        ' Same block roll and class bonuses as melee; a block ends the call with
                        ' the result still False.
                        CharActCounter = 0
                        CharAction = 5
                        RemDurability("S"c)
                        Exit Function
                    End If
                End If

                SoundPlay(CharVar.SoundPrefix + "\Hit" & rand.Next(1, 3) & ".wav")
                If FiredBy = "1" Then
                    DamMon = rand.Next(Mon1.MinDam, Mon1.MaxDam + 1)
                ElseIf FiredBy = "2" Then
                    DamMon = rand.Next(Mon2.MinDam, Mon2.MaxDam + 1)
                Else
                    DamMon = rand.Next(MonU.MinDam, MonU.MaxDam + 1)
                End If
                DamMon -= CharVar.LessDmgTaken
                If DamMon > 0 Then CharVar.CurrHP -= DamMon
                If DamMon >= CharVar.Level Then
                    CharActCounter = 0
                    CharAction = 6
                    RemDurability("B"c)
                End If
                ' Set only after damage lands, so callers can tell a hit from a miss or a block.
                MonHitCharRanged = True
            End If

            'check for death
            If CharVar.CurrHP <= 0 Then
                ' The death check sits inside the cell test, so a shot at another cell never ends
                ' play.
                SoundPlay(CharVar.SoundPrefix + "\Death.wav")
                MainTimer.Enabled = False
                DrawMain(3)
                Diablo.Status = 4
                DrawOverlay(DrGr, New Rectangle(0, 0, Diablo.MainMenu.Width, Diablo.MainMenu.Height), Diablo.MainMenu, 96, 87)
                DrawToScreen()
            End If
        End If
    End Function
#End Region
#Region "Info"
    ''' <summary>
    ''' True when monster MonNo is within 4 steps of the hero, counting the column difference plus
    ''' the row difference in screen cells. Example: hero at screen 5, 5 and monster at screen 7, 8
    ''' give 2 + 3 = 5, so False.
    ''' </summary>
    Public Function RangeMonDistToChar(ByVal MonNo As Byte) As Boolean
        Dim distfromchar As SByte
        'Is monster in range??
        distfromchar = Math.Abs(GameVars.CharX - (MonList(MonNo).X - GameVars.ScrLhsX)) + Math.Abs(GameVars.CharY - (MonList(MonNo).Y - GameVars.ScrTopY))

        If distfromchar > 4 Then
            RangeMonDistToChar = False
        Else
            RangeMonDistToChar = True
        End If
    End Function
    ''' <summary>
    ''' Draws a three-line stat box for the monster on map cell X, Y: its name, then damage range
    ''' and armour class. With no monster there, it shows the cell's treasure instead, and only
    ''' while the main timer runs.
    ''' </summary>
    Public Sub WriteMonsterInfo(ByVal X As Byte, ByVal Y As Byte)
        Dim writey As Short
        Dim thisMon As Mon_Generic
        Dim isuni As Boolean
        Dim BoxX As Short

        If GetMapSquare(X, Y).HasMonster = False Then
            If GetMapSquare(X, Y).Treasure <> 0 And MainTimer.Enabled = True Then WriteItemInfo(GetMapSquare(X, Y).Treasure)
            Exit Sub
        End If

        ' FindMonsterScr turns the cell into a MonList index. Types other than 1 and 2 use MonU
        ' and have their name drawn in gold.
        If MonList(FindMonsterScr(X, Y)).MonType = 1 Then
            thisMon = Mon1
            isuni = False
        ElseIf MonList(FindMonsterScr(X, Y)).MonType = 2 Then
            thisMon = Mon2
            isuni = False
        Else
            thisMon = MonU
            isuni = True
        End If

        ' Text is centred on x 161 at 4 units per character, and the black backing box is sized to
        ' the armour line and scaled by ResType. Example: AC 12 makes a 19 character line, so
        ' before scaling the box is 76 wide and starts at 161 - 38 = 123.
        BoxX = (161 - 4 * Len("Armour Class :   " & thisMon.AC) / 2) * Diablo.ResType
        ' A height of 24 units covers the three rows written at 195, 203 and 211.
        DrGr.FillRectangle(New SolidBrush(Color.Black), New Rectangle(BoxX, 195 * Diablo.ResType, 4 * Len("Armour Class :   " & thisMon.AC) * Diablo.ResType, 24 * Diablo.ResType))
        writey = 195
        If isuni Then
            WriteGametext(thisMon.MonName, 161 - (4 * (thisMon.MonName.Length / 2)), writey, 7, Color.Gold)
        Else
            WriteGametext(thisMon.MonName, 161 - (4 * (thisMon.MonName.Length / 2)), writey, 7, Color.White)
        End If
        writey += 8
        WriteGametext("Damage :   " & thisMon.MinDam & " - " & thisMon.MaxDam, 161 - (4 * (Len("Damage :   " & thisMon.MinDam & " - " & thisMon.MaxDam) / 2)), writey, 7, Color.White)
        writey += 8
        WriteGametext("Armour Class :   " & thisMon.AC, 161 - (4 * Len("Armour Class :   " & thisMon.AC) / 2), writey, 7, Color.White)
        writey += 8
    End Sub
#End Region
#Region "Control"
    ''' <summary>
    ''' Appends a monster of the given type at map cell X, Y, facing 1, in action 2, with zeroed
    ''' counters. A one-slot list holding type 0 is the empty list that ReDim MonList(0) leaves, so
    ''' that slot is reused; otherwise ReDim Preserve MonList(Length) grows the array by one.
    ''' </summary>
    Public Sub CreateMonster(ByVal MonType As Byte, ByVal X As Byte, ByVal Y As Byte)
        If (MonList.Length = 1 And MonList(0).MonType = 0) Then ReDim Preserve MonList(0) Else ReDim Preserve MonList(MonList.Length)
        MonList(MonList.Length - 1).MonType = MonType
        MonList(MonList.Length - 1).X = X
        MonList(MonList.Length - 1).Y = Y
        MonList(MonList.Length - 1).Facing = 1
        ' Hit points come from GameVars.LevelNo rather than a parameter, so the level must already
        ' be set.
        MonList(MonList.Length - 1).CurrHP = GetMonHP(GameVars.LevelNo, MonType)
        MonList(MonList.Length - 1).MonAction = 2
        MonList(MonList.Length - 1).MonActCounter = 0
        MonList(MonList.Length - 1).MonTimerTick = 0
    End Sub
    ''' <summary>
    ''' Rebuilds MonList for a level and saves it. Levels 30, 31 and 33 to 38 get fixed placements.
    ''' Level 16 gets one type 1 at 16, 16 plus random type 2s. Every other level gets random types
    ''' 1 and 2 plus one unique.
    ''' </summary>
    Public Sub CreateMapMonsterList(ByVal LevelNo As Byte)
        Dim numofmons As Byte
        Dim moncounter As Byte
        Dim MonCells As New List(Of CellLoc)
        Dim rand As New Random
        Dim tCell As New CellLoc

        ' Resets the list to a single type 0 slot, which CreateMonster treats as empty.
        ReDim MonList(0)
        ' Gives 75 to 93 monsters, because Next excludes its upper bound.
        numofmons = rand.Next(75, 94)
        ' Set before Load_Map and before any CreateMonster call, since CreateMonster reads it for
        ' hit points.
        GameVars.LevelNo = LevelNo
        ' The map is loaded before WalkCell is asked about any cell below.
        Load_Map(False)

        If LevelNo = 30 Then
            CreateMonster(1, 14, 17)
        ElseIf LevelNo = 31 Then
            CreateMonster(2, 17, 15)
            CreateMonster(1, 14, 17)
            CreateMonster(1, 15, 17)
            CreateMonster(1, 14, 16)
            CreateMonster(1, 15, 16)
            CreateMonster(1, 14, 15)
            CreateMonster(1, 15, 15)
        ElseIf LevelNo = 33 Then
            CreateMonster(1, 17, 14)
        ElseIf LevelNo = 34 Then
            CreateMonster(1, 17, 14)
            CreateMonster(2, 9, 9)
            CreateMonster(2, 9, 8)
            CreateMonster(2, 8, 9)
            CreateMonster(2, 8, 8)
            CreateMonster(2, 9, 7)
        ElseIf LevelNo = 35 Then
            CreateMonster(1, 11, 7)
            CreateMonster(1, 11, 9)
            CreateMonster(1, 17, 7)
            CreateMonster(1, 17, 9)
            CreateMonster(1, 14, 2)
            CreateMonster(1, 15, 2)
            CreateMonster(1, 15, 3)
            CreateMonster(1, 16, 4)
            CreateMonster(1, 13, 4)
        ElseIf LevelNo = 36 Then
            CreateMonster(1, 16, 22)
            CreateMonster(1, 21, 16)
            CreateMonster(1, 15, 24)
            CreateMonster(1, 15, 25)
            CreateMonster(1, 16, 24)
            CreateMonster(1, 16, 25)
            CreateMonster(1, 17, 24)
            CreateMonster(1, 18, 25)
            CreateMonster(1, 18, 18)
            CreateMonster(1, 18, 19)
            CreateMonster(1, 19, 18)
            CreateMonster(1, 19, 19)
            CreateMonster(1, 20, 13)
            CreateMonster(1, 20, 14)
            CreateMonster(1, 21, 13)
            CreateMonster(1, 21, 14)
            CreateMonster(1, 22, 13)
            CreateMonster(1, 22, 14)
        ElseIf LevelNo = 37 Then
            CreateMonster(1, 14, 16)
            CreateMonster(1, 15, 16)
            CreateMonster(1, 16, 16)
            CreateMonster(1, 14, 17)
            CreateMonster(1, 15, 17)
            CreateMonster(1, 16, 17)
            CreateMonster(1, 14, 18)
            CreateMonster(1, 15, 18)
            CreateMonster(1, 16, 18)
            CreateMonster(1, 14, 19)
            CreateMonster(1, 16, 19)
            CreateMonster(1, 14, 22)
            CreateMonster(1, 15, 22)
            CreateMonster(1, 16, 22)
            CreateMonster(1, 11, 25)
            CreateMonster(1, 19, 25)
            CreateMonster(2, 8, 17)
            CreateMonster(2, 8, 19)
            CreateMonster(2, 22, 17)
            CreateMonster(2, 22, 19)
            CreateMonster(2, 11, 15)
            CreateMonster(2, 12, 15)
            CreateMonster(2, 11, 18)
            CreateMonster(2, 12, 18)
            CreateMonster(2, 18, 15)
            CreateMonster(2, 19, 15)
            CreateMonster(2, 18, 18)
            CreateMonster(2, 19, 18)
        ElseIf LevelNo = 38 Then
            CreateMonster(1, 15, 14)
        ElseIf LevelNo = 16 Then
            CreateMonster(1, 16, 16)
            ' The fixed type 1 counts toward numofmons, so the loop adds numofmons - 1 type 2
            ' monsters.
            moncounter += 1
            Do Until moncounter >= numofmons
                ' Cells are drawn from 0 to 31 on each axis.
                tCell.x = rand.Next(0, 32)
                tCell.y = rand.Next(0, 32)

                'Only allow walkable cells to have monsters on them
                If Not MonCells.Contains(tCell) AndAlso WalkCell(tCell.x, tCell.y) Then

                    'Filters player start cell from having monster on it
                    If Not ((tCell.x > GameVars.MapEntryX - 5) And (tCell.x < GameVars.MapEntryX + 5) And (tCell.y > GameVars.MapEntryY - 5) And (tCell.y < GameVars.MapEntryY + 5)) Then
                        ' MonCells records taken cells so Contains rejects a second monster on one
                        ' cell. The entry test rejects cells strictly within 4 of the entry on
                        ' both axes, a 9 by 9 square; for example, entry 10, 10 rejects x and y
                        ' from 6 to 14. Drawing repeats until enough monsters are placed, so the
                        ' map needs at least that many free walkable cells outside the square.
                        MonCells.Add(tCell)
                        CreateMonster(2, tCell.x, tCell.y)
                        moncounter += 1
                    End If
                End If
            Loop
        Else
            ' Level 32 gets 17 to 21 monsters instead, and below it gets no unique.
            If LevelNo = 32 Then numofmons = rand.Next(17, 22)

            Do Until moncounter >= numofmons
                tCell.x = rand.Next(0, 32)
                tCell.y = rand.Next(0, 32)

                'Only allow walkable cells to have monsters on them
                If Not MonCells.Contains(tCell) AndAlso WalkCell(tCell.x, tCell.y) Then

                    'Filters player start cell from having monster on it
                    If Not ((tCell.x > GameVars.MapEntryX - 5) And (tCell.x < GameVars.MapEntryX + 5) And (tCell.y > GameVars.MapEntryY - 5) And (tCell.y < GameVars.MapEntryY + 5)) Then
                        MonCells.Add(tCell)
                        ' Next(1, 3) picks type 1 or 2 with equal odds.
                        CreateMonster(rand.Next(1, 3), tCell.x, tCell.y)
                        moncounter += 1
                    End If
                End If
            Loop
            ' The loop ends right after a placement, so tCell still holds the last regular
            ' monster's cell. The unique monster, type 3 or 4, gets a free cell of its own.
            Do While MonCells.Contains(tCell) OrElse Not WalkCell(tCell.x, tCell.y) OrElse ((tCell.x > GameVars.MapEntryX - 5) And (tCell.x < GameVars.MapEntryX + 5) And (tCell.y > GameVars.MapEntryY - 5) And (tCell.y < GameVars.MapEntryY + 5))
                ' Redraws until the cell passes the same three tests the regular monsters had to
                ' pass.
                tCell.x = rand.Next(0, 32)
                tCell.y = rand.Next(0, 32)
            Loop
            ' Next(3, 5) picks unique type 3 or 4. Levels 32 and 15 skip this line, and level 15
            ' gets type 3 on the same cell instead.
            If Not (LevelNo = 32) And Not (LevelNo = 15) Then CreateMonster(rand.Next(3, 5), tCell.x, tCell.y)

            'Specifically for maze level in "The Chamber of Boneshade"
            If LevelNo = 15 Then CreateMonster(3, tCell.x, tCell.y)
        End If
        ' Load_Map placed this level's quest items and objects, so the map is saved with them.
        SaveMap()
        ' The list is saved after the map, so both are stored for this level.
        SaveMon()
    End Sub
    ''' <summary>
    ''' Puts monster MonNo into action 5 and restarts its timer tick so the action begins fresh. Its
    ''' action counter and HP are left as they were.
    ''' </summary>
    Public Sub StoneMon(ByVal MonNo As Byte)
        MonList(MonNo).MonAction = 5
        MonList(MonNo).MonTimerTick = 0
    End Sub
    ' GetMonHP's one generator: a Random made per call takes its seed from the clock on the
    ' phone, so the level builder's monsters, made within one tick, would get equal hit points.
    Private HPRnd As New Random
    ''' <summary>
    ''' Hit points for a monster type on a level, drawn from HPRnd. Next excludes its upper bound,
    ''' so Next(4, 8) gives 4 to 7, while equal bounds such as Next(85, 85) return that value. A
    ''' level or type with no branch returns 0, the Short default. This covers level 15 type 4 and
    ''' level 16 types 3 and 4, none of which the builder places.
    ''' </summary>
    Public Function GetMonHP(ByVal LevelNo As Byte, ByVal MonType As Byte) As Short
        Dim a As Random

        a = HPRnd
        Select Case LevelNo
            Case 1
                If MonType = 1 Then
                    GetMonHP = a.Next(4, 8)
                ElseIf MonType = 2 Then
                    GetMonHP = a.Next(2, 5)
                ElseIf MonType = 3 Then
                    GetMonHP = a.Next(85, 85)
                ElseIf MonType = 4 Then
                    GetMonHP = a.Next(54, 54)
                End If
            Case 2
                If MonType = 1 Then
                    GetMonHP = a.Next(3, 7)
                ElseIf MonType = 2 Then
                    GetMonHP = a.Next(3, 7)
                ElseIf MonType = 3 Then
                    GetMonHP = a.Next(135, 135)
                ElseIf MonType = 4 Then
                    GetMonHP = a.Next(60, 60)
                End If
            Case 3
                If MonType = 1 Then
                    GetMonHP = a.Next(16, 25)
                ElseIf MonType = 2 Then
                    GetMonHP = a.Next(8, 17)
                ElseIf MonType = 3 Then
                    GetMonHP = a.Next(66, 66)
                ElseIf MonType = 4 Then
                    GetMonHP = a.Next(125, 125)
                End If
            Case 4
                If MonType = 1 Then
                    GetMonHP = a.Next(12, 21)
                ElseIf MonType = 2 Then
                    GetMonHP = a.Next(20, 37)
                ElseIf MonType = 3 Then
                    GetMonHP = a.Next(220, 220)
                ElseIf MonType = 4 Then
                    GetMonHP = a.Next(220, 220)
                End If
            Case 5
                If MonType = 1 Then
                    GetMonHP = a.Next(30, 46)
                ElseIf MonType = 2 Then
                    GetMonHP = a.Next(30, 41)
                ElseIf MonType = 3 Then
                    GetMonHP = a.Next(276, 276)
                ElseIf MonType = 4 Then
                    GetMonHP = a.Next(207, 207)
                End If
            Case 6
                If MonType = 1 Then
                    GetMonHP = a.Next(60, 80)
                ElseIf MonType = 2 Then
                    GetMonHP = a.Next(45, 60)
                ElseIf MonType = 3 Then
                    GetMonHP = a.Next(210, 210)
                ElseIf MonType = 4 Then
                    GetMonHP = a.Next(342, 342)
                End If
            Case 7
                If MonType = 1 Then
                    GetMonHP = a.Next(35, 50)
                ElseIf MonType = 2 Then
                    GetMonHP = a.Next(50, 65)
                ElseIf MonType = 3 Then
                    GetMonHP = a.Next(234, 234)
                ElseIf MonType = 4 Then
                    GetMonHP = a.Next(315, 315)
                End If
            Case 8
                If MonType = 1 Then
                    GetMonHP = a.Next(100, 125)
                ElseIf MonType = 2 Then
                    GetMonHP = a.Next(55, 70)
                ElseIf MonType = 3 Then
                    GetMonHP = a.Next(315, 315)
                ElseIf MonType = 4 Then
                    GetMonHP = a.Next(250, 250)
                End If
            Case 9
                If MonType = 1 Then
                    GetMonHP = a.Next(55, 75)
                ElseIf MonType = 2 Then
                    GetMonHP = a.Next(50, 90)
                ElseIf MonType = 3 Then
                    GetMonHP = a.Next(303, 303)
                ElseIf MonType = 4 Then
                    GetMonHP = a.Next(351, 351)
                End If
            Case 10
                If MonType = 1 Then
                    GetMonHP = a.Next(55, 110)
                ElseIf MonType = 2 Then
                    GetMonHP = a.Next(80, 110)
                ElseIf MonType = 3 Then
                    GetMonHP = a.Next(501, 501)
                ElseIf MonType = 4 Then
                    GetMonHP = a.Next(450, 450)
                End If
            Case 11
                If MonType = 1 Then
                    GetMonHP = a.Next(120, 140)
                ElseIf MonType = 2 Then
                    GetMonHP = a.Next(80, 110)
                ElseIf MonType = 3 Then
                    GetMonHP = a.Next(711, 711)
                ElseIf MonType = 4 Then
                    GetMonHP = a.Next(450, 450)
                End If
            Case 12
                If MonType = 1 Then
                    GetMonHP = a.Next(140, 160)
                ElseIf MonType = 2 Then
                    GetMonHP = a.Next(75, 135)
                ElseIf MonType = 3 Then
                    GetMonHP = a.Next(771, 771)
                ElseIf MonType = 4 Then
                    GetMonHP = a.Next(612, 612)
                End If
            Case 13
                If MonType = 1 Then
                    GetMonHP = a.Next(120, 170)
                ElseIf MonType = 2 Then
                    GetMonHP = a.Next(150, 150)
                ElseIf MonType = 3 Then
                    GetMonHP = a.Next(681, 681)
                ElseIf MonType = 4 Then
                    GetMonHP = a.Next(400, 400)
                End If
            Case 14
                If MonType = 1 Then
                    GetMonHP = a.Next(135, 175)
                ElseIf MonType = 2 Then
                    GetMonHP = a.Next(165, 165)
                ElseIf MonType = 3 Then
                    GetMonHP = a.Next(726, 726)
                ElseIf MonType = 4 Then
                    GetMonHP = a.Next(831, 831)
                End If
            Case 15
                If MonType = 1 Then
                    GetMonHP = a.Next(140, 225)
                ElseIf MonType = 2 Then
                    GetMonHP = a.Next(120, 120)
                ElseIf MonType = 3 Then
                    GetMonHP = a.Next(400, 400)
                End If
            Case 16
                If MonType = 1 Then
                    ' Level 16's single type 1 always gets 1666, which fits in the Short result.
                    GetMonHP = a.Next(1666, 1666)
                ElseIf MonType = 2 Then
                    GetMonHP = a.Next(145, 145)
                End If
            Case 30
                If MonType = 1 Then
                    GetMonHP = a.Next(220, 220)
                ElseIf MonType = 2 Then
                    ' Next(0, 0) returns 0; levels 30 and 33 place only type 1.
                    GetMonHP = a.Next(0, 0)
                End If
            Case 31
                If MonType = 1 Then
                    GetMonHP = a.Next(12, 21)
                ElseIf MonType = 2 Then
                    GetMonHP = a.Next(240, 240)
                End If
            Case 32
                If MonType = 1 Then
                    GetMonHP = a.Next(30, 46)
                ElseIf MonType = 2 Then
                    GetMonHP = a.Next(20, 36)
                End If
            Case 33
                If MonType = 1 Then
                    GetMonHP = a.Next(120, 120)
                ElseIf MonType = 2 Then
                    GetMonHP = a.Next(0, 0)
                End If
            Case 34
                If MonType = 1 Then
                    GetMonHP = a.Next(220, 220)
                ElseIf MonType = 2 Then
                    GetMonHP = a.Next(30, 46)
                End If
            Case 35
                If MonType = 1 Then
                    GetMonHP = a.Next(40, 80)
                ElseIf MonType = 2 Then
                    GetMonHP = a.Next(40, 80)
                End If
            Case 36
                If MonType = 1 Then
                    GetMonHP = a.Next(40, 60)
                ElseIf MonType = 2 Then
                    GetMonHP = a.Next(40, 60)
                End If
            Case 37
                If MonType = 1 Then
                    GetMonHP = a.Next(35, 50)
                ElseIf MonType = 2 Then
                    GetMonHP = a.Next(40, 80)
                End If
            Case 38
                If MonType = 1 Then
                    ' Level 38 places one type 1, fixed at 360 hit points.
                    GetMonHP = a.Next(360, 360)
                ElseIf MonType = 2 Then
                    GetMonHP = a.Next(360, 360)
                End If
        End Select
    End Function
#End Region

End Module
