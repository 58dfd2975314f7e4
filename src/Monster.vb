Partial Public Module Monster

    Private Mon1 As Mon_Generic
    Private Mon2 As Mon_Generic
    Private MonU As Mon_Generic
    Private MonUType As Byte
    Private MonList() As Mon_Individual
    Private MonScrList As List(Of Mon_Screen)
    Private MonTimer As Short
    Private RunMon As Short = 0

    ''' <summary>
    ''' The town's MonList slots, named after the sprite each slot animates.
    ''' </summary>
    Public Enum MonNumType
        Fallen = 0
        Cain = 1
        Gillian = 2
        Pepin = 3
        Griswold = 4
        Ogden = 5
        Adria = 6
        Lester = 7
        Isaac = 8
    End Enum

    ''' <summary>
    ''' Item level for the unique monster is four above Mon1's level when MonUType is 3, and
    ''' four above Mon2's otherwise.
    ''' </summary>
    Public Function GetMonUItLvl()
        If MonUType = 3 Then
            Return Mon1.MonLevel + 4
        Else
            Return Mon2.MonLevel + 4
        End If
    End Function

    ''' <summary>
    ''' Rebuilds HasMonster from scratch. Every map flag is cleared, then the cell of each live
    ''' monster in MonScrList is marked, up to the -1 end marker.
    ''' </summary>
    Public Sub UpdateHasMonster()
        ResetMapHasMon()

        If MonScrList.Count = 0 Then
            Return
        End If

        Dim I As Byte, MonNo As SByte

        For I = 0 To MonScrList.Count - 1
            MonNo = MonScrList(I).MonNo

            If MonNo = -1 Then Exit For

            If MonList(MonNo).MonDead = False Then
                MapList(MonList(MonNo).X, MonList(MonNo).Y).HasMonster = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each monster in MonScrList moves through its action states: 1 idle, 2 walking, 3
    ''' attacking, 4 dying, 5 held, 6 recovering from a hit before range is checked again.
    ''' </summary>
    Public Function MonTimerUpdate() As Boolean

        '## Returns true if a monster is updated (returning false will prevent stats and/or map being updated)

        If MonScrList.Count = 0 Then
            MonTimerUpdate = False
            Exit Function
        End If

        ' On levels 33 and 38 nothing updates until the quest reaches the stage tested. GoTo
        ' MDone leaves the result False.
        If GameVars.LevelNo = 33 Then                                    'Not on gharbad level until quest active
            If GameVars.GharbadQuest < 10 Then
                GoTo MDone
            End If
        ElseIf GameVars.LevelNo = 38 Then
            If GameVars.ZharQuest < 9 Then
                ' While Zhar's quest is not yet active, monster 0 is moved from walking to
                ' attacking, so it is in the attack state once the quest starts.
                If MonList(0).MonAction = 2 Then
                    MonList(0).MonAction = 3
                End If
                GoTo MDone
            End If
        End If

        ' Adds up elapsed timer intervals, and monsters update only once the total reaches
        ' MonTimer. Any overshoot is dropped on reset: with TimerInt 40 and MonTimer 100,
        ' monsters update every third tick.
        RunMon += My.Forms.Diablo.TimerInt

        If RunMon >= MonTimer Then
            RunMon = 0
        Else
            MonTimerUpdate = False
            Exit Function
        End If

        Dim I As Byte, MonNo As SByte
        Dim MonScrItem As Mon_Screen

        Dim MAttFr, MHitFr As Byte                              'Variables to store data from monster type of monster being updated
        Dim RangTy As Byte
        Dim MWalkFr As Byte

        For I = 0 To MonScrList.Count - 1
            ' The For bound is fixed when the loop starts, so this stops the pass if
            ' MonScrList shrank during it.
            If I > MonScrList.Count - 1 Then Exit For
            MonNo = MonScrList(I).MonNo

            ' A MonNo of -1 marks the end of the used entries in MonScrList. The result stays as
            ' the monsters before it left it.
            If MonNo = -1 Then                                     'Exit loop if end of list
                Exit For
            End If

            If MonList(MonNo).MonDead = True Then Continue For

            'First, work out which monster type the monster being updated is
            If MonList(MonNo).MonType = 1 Or MonList(MonNo).MonType = 3 Then  'Either a normal type 1, or an OOS type 3
                MAttFr = Mon1.MAttFrames
                MWalkFr = Mon1.MWalkFrames
                MHitFr = Mon1.MHitFrames
                RangTy = Mon1.RangedType

                If GameVars.LevelNo = 34 Then            'Ogden not valid until quest active
                    ' Only this monster waits; the others on the level go on.
                    If GameVars.OgdenQuest < 8 Then Continue For
                End If
            Else

                '(must be a type 2 or 4, use Mon2 counts)
                MAttFr = Mon2.MAttFrames
                MWalkFr = Mon2.MWalkFrames
                MHitFr = Mon2.MHitFrames
                RangTy = Mon2.RangedType

            End If

            MonList(MonNo).MonActCounter += 1 'Increment monster counter

            If MonList(MonNo).MonAction = 3 Then
                '### 3 = Attacking ### 3
                If MonList(MonNo).MonActCounter >= (MAttFr / 8) / My.Forms.Diablo.FrameSkip Then     'Reached end of attack animation
                    MonList(MonNo).MonActCounter = 0                           'Set to start of animation

                    If IsAdjacent(MonList(MonNo).X, MonList(MonNo).Y, GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY) = False And _
                        (((MonList(MonNo).MonType = 1 Or MonList(MonNo).MonType = 3) And Mon1.RangedType = 0) Or _
                        ((MonList(MonNo).MonType = 2 Or MonList(MonNo).MonType = 4) And Mon2.RangedType = 0)) Then
                        MonList(MonNo).MonAction = 2                           'Switch back to walking type if meele and distance from character is great enough
                    ElseIf ((MonList(MonNo).MonType = 1 Or MonList(MonNo).MonType = 3) And Mon1.RangedType > 0) Or _
                        ((MonList(MonNo).MonType = 2 Or MonList(MonNo).MonType = 4) And Mon2.RangedType > 0) Then
                        If RangeMonDistToChar(MonNo) = False Or MonScrList(I).MonLos = False Then
                            MonList(MonNo).MonAction = 2
                        End If
                    End If
                ElseIf MonList(MonNo).MonActCounter = CInt((MAttFr / 8) / 3 * 2 / My.Forms.Diablo.FrameSkip) Then    'If 2/3rds of a cycle, attack character
                    If ((MonList(MonNo).MonType = 1 Or MonList(MonNo).MonType = 3) And Mon1.RangedType > 0) Or _
                        ((MonList(MonNo).MonType = 2 Or MonList(MonNo).MonType = 4) And Mon2.RangedType > 0) Then

                        '## Type is a ranged type! Call fireranged sub to fire projectile ###
                        Dim tx As Short = ((GameVars.CharY + GameVars.CharX) - 1) * (My.Forms.Diablo.wid / 2)
                        Dim ty As Short = ((GameVars.CharY - GameVars.CharX) - 1) * (My.Forms.Diablo.hei / 2)
                        FireRanged(MonList(MonNo).MonType, RangTy, MonList(MonNo).X - GameVars.ScrLhsX, MonList(MonNo).Y - GameVars.ScrTopY, tx, ty)
                    Else
                        '###Type is meele, do normal attack###
                        MonHitChar(MonNo)
                    End If
                End If
            ElseIf MonList(MonNo).MonAction = 2 Then
                '### 2 = Moving ### 2
                If MonList(MonNo).MonActCounter >= (MWalkFr / 8) / My.Forms.Diablo.FrameSkip Then    'Reached end of walk animation
                    MonList(MonNo).MonActCounter = 0                           'Set to start of animation

                    ' GetMonMoveDir and ChangeMonCell return an updated monster, so the result
                    ' must be written back into MonList.
                    MonList(MonNo) = GetMonMoveDir(MonList(MonNo))                'Get new direction
                    ' Applies to ranged monsters as well as melee ones.
                    If IsAdjacent(MonList(MonNo).X, MonList(MonNo).Y, GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY) = True Then
                        MonList(MonNo).MonAction = 3                           'Stop moving and attack when close, meele only
                    ElseIf ((MonList(MonNo).MonType = 1 Or MonList(MonNo).MonType = 3) And Mon1.RangedType > 0) Or _
                        ((MonList(MonNo).MonType = 2 Or MonList(MonNo).MonType = 4) And Mon2.RangedType > 0) Then   'For ranged, attack when in range
                        ' Ranged monsters need both range and line of sight before they
                        ' attack.
                        If RangeMonDistToChar(MonNo) = True And MonScrList(I).MonLos = True Then
                            MonList(MonNo).MonAction = 3
                        End If
                    End If
                ElseIf MonList(MonNo).MonActCounter = CInt((MWalkFr / 8) / 2 / My.Forms.Diablo.FrameSkip + 0.1) Then 'Half way, change position
                    If IsAdjacent(MonList(MonNo).X, MonList(MonNo).Y, GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY) = True Then
                        MonList(MonNo).MonAction = 3                           'Stop moving and attack when close, meele only
                    Else
                        MonList(MonNo) = ChangeMonCell(MonList(MonNo))                    'Change position
                        ' MonLos is recomputed only after a cell change, and the whole entry
                        ' is written back to MonScrList.
                        With MonScrItem
                            .MonNo = MonNo
                            .MonLos = LineOfSight(MonNo)
                        End With
                        MonScrList(I) = MonScrItem
                    End If
                End If
            ElseIf MonList(MonNo).MonAction = GameConsts.MonHitTaken Then
                '## 6 = Hit taken ###
                If MonList(MonNo).MonActCounter >= MHitFr / 2 / My.Forms.Diablo.FrameSkip Then
                    MonList(MonNo).MonActCounter = 0

                    MonList(MonNo) = GetMonMoveDir(MonList(MonNo))                'Get new direction
                    If IsAdjacent(MonList(MonNo).X, MonList(MonNo).Y, GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY) = True Then
                        MonList(MonNo).MonAction = 3                           'Attack character
                    ElseIf ((MonList(MonNo).MonType = 1 Or MonList(MonNo).MonType = 3) And Mon1.RangedType > 0) Or _
                        ((MonList(MonNo).MonType = 2 Or MonList(MonNo).MonType = 4) And Mon2.RangedType > 0) Then   'For ranged, attack when in range
                        ' Unlike walking, line of sight is not checked here. A ranged monster
                        ' out of range keeps action 6 and repeats this wait.
                        If RangeMonDistToChar(MonNo) = True Then
                            MonList(MonNo).MonAction = 3
                        End If
                    Else
                        MonList(MonNo).MonAction = 2                           'No longer in attacking range, go back to walking
                    End If
                End If
            ElseIf MonList(MonNo).MonAction = GameConsts.MonDeath Then
                '## 4 = Dying ## 4
                Dim MonMaxCount As Integer, MonLevel As Byte

                ' Types 3 and 4 take death frames and level from MonU. The death length has no
                ' division by 8, unlike the other animations.
                If MonList(MonNo).MonType = 1 Then
                    MonMaxCount = Mon1.MDeathFrames / My.Forms.Diablo.FrameSkip
                    MonLevel = Mon1.MonLevel
                ElseIf MonList(MonNo).MonType = 2 Then
                    MonMaxCount = Mon2.MDeathFrames / My.Forms.Diablo.FrameSkip
                    MonLevel = Mon2.MonLevel
                Else
                    MonMaxCount = MonU.MDeathFrames / My.Forms.Diablo.FrameSkip
                    MonLevel = MonU.MonLevel
                End If

                If MonList(MonNo).MonActCounter >= MonMaxCount Then       'Stop rendering
                    ' MonDead is set before the all-dead scans below, so those scans count
                    ' this monster as dead.
                    MonList(MonNo).MonDead = True

                    MapList(MonList(MonNo).X, MonList(MonNo).Y).HasMonster = False    'Monster is dead, set MaplistItem to false

                    ' Type 3 stores 3, type 4 stores 2, and types 1 and 2 store their own
                    ' type. A value of 3 also marks a cell with mixed corpses.
                    If MapList(MonList(MonNo).X, MonList(MonNo).Y).HasCorpse = 0 Then
                        'No corpse there, set item
                        If MonList(MonNo).MonType = 3 Then
                            MapList(MonList(MonNo).X, MonList(MonNo).Y).HasCorpse = 3
                        ElseIf MonList(MonNo).MonType = 4 Then
                            MapList(MonList(MonNo).X, MonList(MonNo).Y).HasCorpse = 2
                        Else
                            MapList(MonList(MonNo).X, MonList(MonNo).Y).HasCorpse = MonList(MonNo).MonType 'This is a normal type
                        End If
                    ElseIf MapList(MonList(MonNo).X, MonList(MonNo).Y).HasCorpse <> If(MonList(MonNo).MonType = 4, 2, MonList(MonNo).MonType) Then
                        'A different type of corpse is already there, set to multiple
                        MapList(MonList(MonNo).X, MonList(MonNo).Y).HasCorpse = 3
                    End If

                    Dim ItNo As Short

                    If GameVars.LevelNo = 30 Then
                        'Killed equarious, create Butcher's cleaver
                        ItNo = ItemList.Length
                        ReDim Preserve ItemList(ItNo)
                        ItemList(ItNo).ItType = "The Butcher's Cleaver"
                        ItemList(ItNo).MagNo = DefaultMagicItem(ItNo)
                        GetItUnique(ItNo, 1, "The Butcher's Cleaver")
                        ItemList(ItNo).Identified = False
                        AddTreasure(MonList(MonNo).X, MonList(MonNo).Y, ItNo)

                        ' The two extra drops go one cell either side of the body.
                        AddTreasure(CByte(MonList(MonNo).X + 1), MonList(MonNo).Y, GenerateMonItem(4, False))     'Add the oil to around butcher
                        AddTreasure(CByte(MonList(MonNo).X - 1), MonList(MonNo).Y, GenerateMonItem(4, False))

                        GameVars.ButcherQuest = 10
                        SoundPlay(CharVar.SoundPrefix & "\ButcherDead.wav")
                    ElseIf GameVars.LevelNo = 31 Then
                        If MonList(MonNo).MonType = 2 Then
                            'Killed leoric, create Undead crown and magic book
                            ItNo = ItemList.Length
                            ReDim Preserve ItemList(ItNo)
                            ItemList(ItNo).ItType = "The Undead Crown"
                            ItemList(ItNo).MagNo = DefaultMagicItem(ItNo)
                            GetItUnique(ItNo, 1, "The Undead Crown")
                            ItemList(ItNo).Identified = False

                            AddTreasure(MonList(MonNo).X, MonList(MonNo).Y, ItNo)

                            AddTreasure(CByte(MonList(MonNo).X + 1), MonList(MonNo).Y, GenerateMonItem(9, False))
                            AddTreasure(CByte(MonList(MonNo).X - 1), MonList(MonNo).Y, GenerateMonItem(9, False))

                            GameVars.LeoricQuest = 9
                            SoundPlay(CharVar.SoundPrefix & "\LeoricDead.wav")

                        Else
                            If GameVars.LeoricQuest < 9 Then
                                CreateMonster(1, 17, 15)    'Not quest created leoric, create a new leoric
                                AddTreasure(MonList(MonNo).X, MonList(MonNo).Y, GenerateMonItem(MonLevel, False))
                            End If
                        End If
                    ElseIf GameVars.LevelNo = 32 Then
                        AddTreasure(MonList(MonNo).X, MonList(MonNo).Y, GenerateMonItem(MonLevel, False))
                        ' Every monster in MonList is scanned, not just those in MonScrList.
                        Dim AllDead As Boolean = True
                        For J As Byte = 0 To CByte(MonList.Length - 1)
                            If MonList(J).MonDead = False Then AllDead = False
                        Next


                        If AllDead = True Then
                            SoundPlay(CharVar.SoundPrefix & "\Water.wav")
                            GameVars.WaterQuest = 9
                        End If
                    ElseIf GameVars.LevelNo = 33 Then
                        'Killed Gharbad, add his staff
                        ItNo = ItemList.Length
                        ReDim Preserve ItemList(ItNo)
                        ItemList(ItNo).MagNo = DefaultMagicItem(ItNo)
                        GetItUnique(ItNo, 7, "")
                        AddTreasure(MonList(MonNo).X, MonList(MonNo).Y, ItNo)

                        GameVars.GharbadQuest = 10
                        SoundPlay(CharVar.SoundPrefix & "\Gharbad.wav")
                    ElseIf GameVars.LevelNo = 34 Then
                        If MonList(MonNo).MonType = 1 Then
                            'Killed Ogden
                            AddTreasure(MonList(MonNo).X, MonList(MonNo).Y, GenerateMonItem(MonLevel, True))
                            GameVars.OgdenQuest = 9
                        Else
                            If GameVars.OgdenQuest <= 3 Then
                                'Not killed Ogden yet, add sign to the killed monster
                                ItNo = ItemList.Length
                                ReDim Preserve ItemList(ItNo)
                                ItemList(ItNo).ItType = "Ogden's Sign"
                                LoadItemDefaults(ItNo)
                                AddTreasure(MonList(MonNo).X, MonList(MonNo).Y, ItNo)

                                ' The sign drops only once, because the quest moves to 4 and
                                ' later kills drop normal loot.
                                GameVars.OgdenQuest = 4
                            Else
                                AddTreasure(MonList(MonNo).X, MonList(MonNo).Y, GenerateMonItem(MonLevel, False))
                            End If
                        End If
                    ElseIf GameVars.LevelNo = 36 Then
                        'Add item to every monster killed on blind level, check all dead then create quest item
                        AddTreasure(MonList(MonNo).X, MonList(MonNo).Y, GenerateMonItem(MonLevel, False))
                        Dim AllDead As Boolean = True
                        For J As Byte = 0 To CByte(MonList.Length - 1)
                            If MonList(J).MonDead = False Then AllDead = False
                        Next

                        If AllDead = True Then
                            ItNo = ItemList.Length
                            ReDim Preserve ItemList(ItNo)
                            ItemList(ItNo).ItType = "Optic Amulet"
                            ItemList(ItNo).MagNo = DefaultMagicItem(ItNo)
                            GetItUnique(ItNo, 1, "Optic Amulet")
                            ItemList(ItNo).Identified = False
                            AddTreasure(MonList(MonNo).X, MonList(MonNo).Y, ItNo)

                            GameVars.BlindQuest = 10

                        End If
                    ElseIf GameVars.LevelNo = 38 Then
                        'Killed zhar, add item to monster cell
                        AddTreasure(MonList(MonNo).X, MonList(MonNo).Y, GenerateMonItem(MonLevel, True))
                        GameVars.ZharQuest = 10
                        SoundPlay(CharVar.SoundPrefix & "\Zhar.wav")
                    ElseIf GameVars.MushroomQuest = 6 Then
                        ItNo = ItemList.Length
                        ReDim Preserve ItemList(ItNo)
                        ItemList(ItNo).ItType = "Demon's Brain"
                        LoadItemDefaults(ItNo)
                        AddTreasure(MonList(MonNo).X, MonList(MonNo).Y, ItNo)

                        GameVars.MushroomQuest = 7
                    Else
                        'Add a random item to the killed monster
                        If MonList(MonNo).MonType > 2 Then
                            AddTreasure(MonList(MonNo).X, MonList(MonNo).Y, GenerateMonItem(MonLevel, True))
                        Else
                            AddTreasure(MonList(MonNo).X, MonList(MonNo).Y, GenerateMonItem(MonLevel, False))
                        End If
                    End If


                    DrawMain(1)

                End If
            ElseIf MonList(MonNo).MonAction = 5 Then
                '#### monster is held #### 5
                MonList(MonNo).MonActCounter -= 1
                ' Adds about one timer period per pass. With MonTimer 100 and a Duration of
                ' 3000, the monster wakes on the 31st pass, since 31 x 99 = 3069.
                MonList(MonNo).MonTimerTick += MonTimer - 1
                If MonList(MonNo).MonTimerTick >= Spells(ScrMagic.Hold).Duration Then      'Wake up monster
                    MonList(MonNo).MonTimerTick = 0
                    MonList(MonNo).MonAction = 2
                End If
            Else
                '###Monster is stood still (1)
                MonList(MonNo).MonActCounter = 0
                MonList(MonNo).MonAction = 2   'Start walking
            End If
            ' Set to True once any live monster has been processed in this pass.
            MonTimerUpdate = True
        Next
MDone:
    End Function

    ''' <summary>
    ''' Animates the town characters, and each one loops its own frame range.
    ''' </summary>
    Public Function TownTimerUpdate() As Boolean

        '## Returns true if a monster is updated (returning false will prevent stats and/or map being updated)

        If MonScrList.Count = 0 Then
            TownTimerUpdate = False
            Exit Function
        End If


        ' RunMon and MonTimer are shared with MonTimerUpdate.
        RunMon += My.Forms.Diablo.TimerInt

        If RunMon >= MonTimer Then
            RunMon = 0
        Else
            TownTimerUpdate = False
            Exit Function
        End If

        Dim I As Byte, MonNo As SByte

        For I = 0 To MonScrList.Count - 1
            If I > MonScrList.Count - 1 Then Exit For
            MonNo = MonScrList(I).MonNo

            If MonNo = -1 Then                                     'Exit loop if end of list
                Exit For
            End If

            If MonList(MonNo).MonDead = True Then Continue For


            'These actions occur to all town characters
            MonList(MonNo).MonActCounter += 1 'Increment monster counter
            ' The MonList index identifies each town character, so MonNumType values must
            ' match their slots.
            Select Case MonNo

                Case MonNumType.Fallen
                    ' Thresholds divide by FrameSkip without rounding, so 15/2 is 7.5 and the
                    ' counter wraps at 8.
                    If MonList(MonNo).MonActCounter >= 15 / My.Forms.Diablo.FrameSkip Then
                        MonList(MonNo).MonActCounter = 0
                    End If
                Case MonNumType.Cain
                    ' Cain's loop restarts at frame 16, not 0. With FrameSkip 2 the counter
                    ' runs up to 17, then drops back to 8.
                    If MonList(MonNo).MonActCounter >= 33 / My.Forms.Diablo.FrameSkip Then
                        MonList(MonNo).MonActCounter = CInt(16 / My.Forms.Diablo.FrameSkip)
                    End If
                Case MonNumType.Gillian
                    If MonList(MonNo).MonActCounter >= 15 / My.Forms.Diablo.FrameSkip Then
                        MonList(MonNo).MonActCounter = 0
                    End If
                Case MonNumType.Pepin
                    If MonList(MonNo).MonActCounter >= 24 / My.Forms.Diablo.FrameSkip Then
                        MonList(MonNo).MonActCounter = 0
                    End If
                Case MonNumType.Griswold
                    If MonList(MonNo).MonActCounter >= 19 / My.Forms.Diablo.FrameSkip Then
                        MonList(MonNo).MonActCounter = 0
                    End If
                Case MonNumType.Ogden
                    ' Ogden and Lester also loop back to frame 20 rather than 0.
                    If MonList(MonNo).MonActCounter >= 37 / My.Forms.Diablo.FrameSkip Then
                        MonList(MonNo).MonActCounter = CInt(20 / My.Forms.Diablo.FrameSkip)
                    End If
                Case MonNumType.Adria
                    If MonList(MonNo).MonActCounter >= 19 / My.Forms.Diablo.FrameSkip Then
                        MonList(MonNo).MonActCounter = 0
                    End If
                Case MonNumType.Lester
                    If MonList(MonNo).MonActCounter >= 39 / My.Forms.Diablo.FrameSkip Then
                        MonList(MonNo).MonActCounter = CInt(20 / My.Forms.Diablo.FrameSkip)
                    End If
                Case MonNumType.Isaac 'Stand still
                    If MonList(MonNo).MonActCounter >= 7 / My.Forms.Diablo.FrameSkip Then
                        MonList(MonNo).MonActCounter = 0
                    End If
            End Select
            TownTimerUpdate = True

        Next

    End Function

End Module
