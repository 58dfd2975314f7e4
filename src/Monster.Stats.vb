Partial Public Module Monster
    ''' <summary>
    ''' Fills Mon1, Mon2 and MonU from a fixed table keyed on GameVars.LevelNo. The cases are 1 to
    ''' 16, then 30 to 38. There is no Case Else, so any other level number leaves all three records
    ''' exactly as the previous call left them. Every block writes the same thirteen fields. A new
    ''' case needs all thirteen, because any field it skips keeps the value from whichever level ran
    ''' before.
    ''' </summary>
    Public Sub LoadMonStats()
        ' Every value written below is a literal or a sum or product of literals, and nothing is
        ' read back from Mon1, Mon2 or MonU. A given level number, together with MonUType where a
        ' case checks it, therefore always writes the same values. Cases 1 to 14 read MonUType.
        ' Cases 15, 16 and 30 to 38 read only GameVars.LevelNo. Whatever reads the three records
        ' afterwards sees the last block each case wrote into them.
        Select Case GameVars.LevelNo
            ' From level 1 to 16, Mon1's XP rises at every step: 54, 102, 180, 200, 460 and on to
            ' 4644 at level 15 and 31666 at 16. Mon1's MonLevel does not rise at every step. Level
            ' 3's Devil Kin has 5 and level 4's Corpse Captain has 4, so XP is the field that
            ' keeps the Mon1 entries in level order, not MonLevel.
            Case 1
                ' Mon1 and Mon2 are the two regular types for the level, and MonU is the single
                ' unique.
                With Mon1
                    .MonName = "Zombie"
                    ' MonFolder and the four frame counts go together. Wherever a folder name
                    ' appears more than once in the table, the same walk, attack, death and hit
                    ' counts appear with it. The Unseen and Acid Beast folders share the counts
                    ' 64, 96, 24 and 16, so the counts alone do not identify which art a record
                    ' uses.
                    .MonFolder = "Zombie"
                    ' 192 is three times the 64 walk frames most folders use. The unique Rotfeast
                    ' writes the same value as 64 * 3.
                    .MWalkFrames = 192
                    .MAttFrames = 96
                    .MDeathFrames = 16
                    .MHitFrames = 12
                    ' Across the table a unique's MonLevel is never below that of the base whose
                    ' art it reuses. Some are equal, for example level 5's Bloodskin and level
                    ' 11's Chaoshowler.
                    .MonLevel = 1
                    .RangedType = 0
                    ' In most base and unique pairs, the unique copies its base's AC and ToHit
                    ' unchanged. Five uniques differ in one or both: Deathshade, Bloodskin, Baron
                    ' Sludge, Rustweaver and Steelskull. Each is noted at its own block.
                    .AC = 5
                    .ToHit = 10
                    ' Every entry keeps MinDam at or below MaxDam.
                    .MinDam = 3
                    .MaxDam = 10
                    .XP = 54

                End With
                ' Which slot a monster sits in says nothing about its strength. Mon2's MonLevel is
                ' above Mon1's on levels 4, 5, 7, 9, 10, 11 and 13. It is equal on 1, 3, 8, 12, 14
                ' and 16, and below only on 2, 6 and 15.
                With Mon2
                    .MonName = "Skeleton"
                    ' The Saxe folder is used only here and by the Boneripper unique built on this
                    ' Skeleton.
                    .MonFolder = "Saxe"
                    .MWalkFrames = 64
                    .MAttFrames = 104
                    .MDeathFrames = 17
                    .MHitFrames = 12
                    .MonLevel = 1
                    .RangedType = 0
                    .AC = 0
                    .ToHit = 20
                    .MinDam = 1
                    .MaxDam = 4
                    ' From level 1 to 16, Mon2's XP never falls: 64, 80, 210, 255 and on to 4968
                    ' at level 16. It holds at 2060 across levels 10 and 11, where the same Pit
                    ' Beast fills the slot.
                    .XP = 64
                End With
                ' MonUType = 3 picks the unique that reuses Mon1's art: the same MonFolder and the
                ' same four frame counts. Any other value, including 0, picks the unique built on
                ' Mon2's art. This split holds for levels 1 to 14. Level 15 sets MonU without
                ' looking at MonUType. Level 16 and the cases from 30 up do not set MonU's stats
                ' at all.
                If MonUType = 3 Then
                    With MonU
                        .MonName = "Rotfeast the Hungry"
                        .MonFolder = "Zombie"
                        ' 64 * 3 = 192, the same walk count as the Zombie in Mon1. The unique
                        ' reuses the Zombie folder, so all four of its frame counts match Mon1's.
                        ' If the Zombie art counts are edited, this block must follow by hand.
                        .MWalkFrames = 64 * 3
                        .MAttFrames = 96
                        .MDeathFrames = 16
                        .MHitFrames = 12
                        ' Both level 1 uniques get MonLevel 4, three above the MonLevel 1 that
                        ' both level 1 bases share.
                        .MonLevel = 4
                        .RangedType = 0

                        .AC = 5
                        .ToHit = 10
                        ' 4 to 12 against the Zombie's 3 to 10 is a gain of only 1 on MinDam and 2
                        ' on MaxDam.
                        .MinDam = 4
                        .MaxDam = 12
                        ' Unique XP is the base monster's XP doubled, here 54 * 2 = 108. The base
                        ' figure is a literal, not a reference to Mon1.XP, so changing the base XP
                        ' leaves this line unchanged.
                        .XP = 54 * 2
                    End With
                Else
                    With MonU
                        .MonName = "Boneripper"
                        .MonFolder = "Saxe"
                        .MWalkFrames = 64
                        .MAttFrames = 104
                        .MDeathFrames = 17
                        .MHitFrames = 12
                        .MonLevel = 4
                        .RangedType = 0

                        .AC = 0
                        .ToHit = 20
                        ' Boneripper's 6 to 15 is far above the Skeleton's 1 to 4, while Rotfeast
                        ' moves only by 1 and 2. The uniques on a level are not scaled from their
                        ' bases by any shared factor.
                        .MinDam = 6
                        .MaxDam = 15
                        ' 64 * 2 = 128 XP.
                        .XP = 64 * 2
                    End With
                End If
            Case 2
                With Mon1
                    .MonName = "Fiend"
                    .MonFolder = "Fiend"
                    .MWalkFrames = 104
                    .MAttFrames = 80
                    .MDeathFrames = 13
                    .MHitFrames = 18
                    .MonLevel = 3
                    .RangedType = 0
                    .AC = 0
                    ' ToHit 35 is the highest of levels 1 to 3, even though the Fiend's damage is
                    ' only 1 to 6.
                    .ToHit = 35
                    .MinDam = 1
                    .MaxDam = 6
                    .XP = 102
                End With
                With Mon2
                    .MonName = "Scavenger"
                    .MonFolder = "Scavenger"
                    .MWalkFrames = 64
                    .MAttFrames = 96
                    .MDeathFrames = 20
                    .MHitFrames = 16
                    .MonLevel = 2
                    .RangedType = 0
                    .AC = 10
                    .ToHit = 20
                    .MinDam = 1
                    .MaxDam = 5
                    .XP = 80
                End With
                If MonUType = 3 Then
                    With MonU
                        .MonName = "Wrathraven"
                        .MonFolder = "Fiend"
                        .MWalkFrames = 104
                        .MAttFrames = 80
                        .MDeathFrames = 13
                        .MHitFrames = 18
                        ' MonLevel 10 is seven above the Fiend's 3. That is the widest gap between
                        ' any unique and its base in the table.
                        .MonLevel = 10
                        .RangedType = 0
                        .AC = 0
                        .ToHit = 35
                        ' 1 * 9 = 9, so this unique deals 9 to 22 against the Fiend's 1 to 6.
                        .MinDam = 1 * 9
                        .MaxDam = 22
                        ' 102 * 2 = 204.
                        .XP = 102 * 2
                    End With
                Else
                    With MonU
                        .MonName = "Shadowbite"
                        .MonFolder = "Scavenger"
                        .MWalkFrames = 64
                        .MAttFrames = 96
                        .MDeathFrames = 20
                        .MHitFrames = 16
                        ' Shadowbite sits only two above the Scavenger's 2, while Wrathraven sits
                        ' at 10. On this level, MonUType alone moves MonU's MonLevel by 10 - 4 =
                        ' 6.
                        .MonLevel = 4
                        .RangedType = 0

                        .AC = 10
                        .ToHit = 20
                        .MinDam = 3
                        .MaxDam = 20
                        ' 80 * 2 = 160, with damage 3 to 20 against the Scavenger's 1 to 5.
                        .XP = 80 * 2
                    End With
                End If
            ' Both regular types share MonLevel 5. Even so, the Corpse Bow gives 210 XP against
            ' the Devil Kin's 180, and it carries RangedType 1 with the smallest damage on the
            ' level, 1 to 4.
            Case 3
                With Mon1
                    .MonName = "Devil Kin"
                    .MonFolder = "Fallen One Sw"
                    .MWalkFrames = 96
                    .MAttFrames = 104
                    .MDeathFrames = 14
                    .MHitFrames = 22
                    .MonLevel = 5
                    .RangedType = 0
                    .AC = 20
                    .ToHit = 25
                    .MinDam = 4
                    .MaxDam = 10
                    .XP = 180
                End With
                With Mon2
                    .MonName = "Corpse Bow"
                    .MonFolder = "SArcher"
                    .MWalkFrames = 64
                    .MAttFrames = 128
                    .MDeathFrames = 16
                    .MHitFrames = 10
                    .MonLevel = 5
                    ' RangedType is 0 for most entries. The archers use 1, the Pit Beasts 3, the
                    ' Succubus-folder monsters 4 and the Mage-folder monsters 5. Each unique
                    ' carries the same value as the base whose art it reuses.
                    .RangedType = 1
                    .AC = 0
                    .ToHit = 25
                    .MinDam = 1
                    .MaxDam = 4
                    .XP = 210
                End With
                If MonUType = 3 Then
                    With MonU
                        .MonName = "Gutshank the Quick"
                        .MonFolder = "Fallen One Sw"
                        .MWalkFrames = 96
                        .MAttFrames = 104
                        .MDeathFrames = 14
                        .MHitFrames = 22
                        ' Gutshank and Skullfire both sit one MonLevel above their bases' 5. That
                        ' is the smallest nonzero rise among the uniques, and Warpskull on level 7
                        ' shares it.
                        .MonLevel = 6
                        .RangedType = 0
                        .AC = 20
                        .ToHit = 25
                        .MinDam = 6
                        .MaxDam = 16
                        ' 180 * 2 = 360.
                        .XP = 180 * 2
                    End With
                Else
                    With MonU
                        .MonName = "Skullfire"
                        .MonFolder = "SArcher"
                        .MWalkFrames = 64
                        .MAttFrames = 128
                        .MDeathFrames = 16
                        .MHitFrames = 10
                        .MonLevel = 6
                        .RangedType = 1

                        .AC = 0
                        .ToHit = 25
                        ' Skullfire's 6 to 10 is narrower than Gutshank's 6 to 16, yet its XP is
                        ' higher, 420 against 360. Each unique doubles its own base's XP, 210 and
                        ' 180, and takes nothing from its damage.
                        .MinDam = 6
                        .MaxDam = 10
                        ' 210 * 2 = 420.
                        .XP = 210 * 2
                    End With
                End If
            ' The CCaptain art, with counts 64, 96, 15 and 14, appears in four places: this Corpse
            ' Captain, the Shadowdrinker unique below, the repeated Corpse Captain in case 31 and
            ' the Horror Captain in case 37.
            Case 4
                With Mon1
                    .MonName = "Corpse Captain"
                    .MonFolder = "CCaptain"
                    .MWalkFrames = 64
                    .MAttFrames = 96
                    .MDeathFrames = 15
                    .MHitFrames = 14
                    .MonLevel = 4
                    .RangedType = 0

                    .AC = 5
                    .ToHit = 30
                    .MinDam = 3
                    .MaxDam = 9
                    .XP = 200
                End With
                With Mon2
                    .MonName = "Dark One"
                    ' Folder names are shared across different monster names. Dark One uses the
                    ' Devil Kin art and repeats its four frame counts, 96, 104, 14 and 22.
                    .MonFolder = "Fallen One Sw"
                    .MWalkFrames = 96
                    .MAttFrames = 104
                    .MDeathFrames = 14
                    .MHitFrames = 22
                    ' MonLevel 7 is three above the Corpse Captain in Mon1, and the Dark One's XP
                    ' is 255 against 200.
                    .MonLevel = 7
                    .RangedType = 0

                    .AC = 15
                    .ToHit = 30
                    .MinDam = 4
                    .MaxDam = 8
                    .XP = 255
                End With
                If MonUType = 3 Then
                    With MonU
                        .MonName = "Shadowdrinker"
                        .MonFolder = "CCaptain"
                        .MWalkFrames = 64
                        .MAttFrames = 96
                        .MDeathFrames = 15
                        .MHitFrames = 14
                        ' MonLevel 10 is six above the Corpse Captain's 4. Shadowcrow, the other
                        ' pick on this level, reaches the same 10 from a base of 7.
                        .MonLevel = 10
                        .RangedType = 0

                        .AC = 5
                        .ToHit = 30
                        ' 9 * 2 = 18 and 13 * 2 = 26, against the Corpse Captain's 3 to 9.
                        .MinDam = 9 * 2
                        .MaxDam = 13 * 2
                        ' Written as a plain 400, which equals the Corpse Captain's 200 doubled.
                        ' It will not follow a change to that base value.
                        .XP = 400
                    End With
                Else
                    With MonU
                        .MonName = "Shadowcrow"
                        .MonFolder = "Fallen One Sw"
                        .MWalkFrames = 96
                        .MAttFrames = 104
                        .MDeathFrames = 14
                        .MHitFrames = 22
                        .MonLevel = 10
                        .RangedType = 0

                        .AC = 15
                        .ToHit = 30
                        ' 12 is three times the Dark One's MinDam of 4, and 25 is one more than
                        ' three times its MaxDam of 8.
                        .MinDam = 12
                        .MaxDam = 25
                        ' 255 * 2 = 510.
                        .XP = 255 * 2
                    End With
                End If
            ' Flesh Clan and Stone Clan Archer use the Goat Man and Goat Archer art. Those share
            ' the walk, death and hit counts 64, 20 and 12 and differ only in attack, 96 against
            ' 128.
            Case 5
                With Mon1
                    .MonName = "Flesh Clan"
                    .MonFolder = "Goat Man"
                    .MWalkFrames = 64
                    .MAttFrames = 96
                    .MDeathFrames = 20
                    .MHitFrames = 12
                    .MonLevel = 8
                    .RangedType = 0

                    .AC = 40
                    .ToHit = 50
                    .MinDam = 4
                    .MaxDam = 10
                    .XP = 460
                End With
                With Mon2
                    .MonName = "Stone Clan Archer"
                    .MonFolder = "Goat Archer"
                    .MWalkFrames = 64
                    .MAttFrames = 128
                    .MDeathFrames = 20
                    .MHitFrames = 12
                    ' The Stone Clan Archer has MonLevel 10 and XP 645. Case 32's Flesh Clan
                    ' Archer uses the same Goat Archer art at MonLevel 8, ToHit 35, damage 1 to 7
                    ' and XP 448.
                    .MonLevel = 10
                    .RangedType = 1
                    .AC = 35
                    .ToHit = 40
                    .MinDam = 2
                    .MaxDam = 9
                    .XP = 645
                End With
                If MonUType = 3 Then
                    With MonU
                        .MonName = "Deathshade Fleshmaul"
                        .MonFolder = "Goat Man"
                        .MWalkFrames = 64
                        .MAttFrames = 96
                        .MDeathFrames = 20
                        .MHitFrames = 12
                        ' MonLevel 12 is four above the Flesh Clan's 8.
                        .MonLevel = 12
                        .RangedType = 0

                        ' 40 + 6 = 46 armour and 50 + 5 = 55 to-hit, both above Flesh Clan's 40
                        ' and 50.
                        .AC = 40 + 6
                        .ToHit = 50 + 5
                        ' 4 * 3 = 12, so damage runs 12 to 24. XP is 460 * 2 = 920.
                        .MinDam = 4 * 3
                        .MaxDam = 24
                        .XP = 460 * 2
                    End With
                Else
                    With MonU
                        .MonName = "Bloodskin Darkbow"
                        .MonFolder = "Goat Archer"
                        .MWalkFrames = 64
                        .MAttFrames = 128
                        .MDeathFrames = 20
                        .MHitFrames = 12
                        .MonLevel = 10
                        .RangedType = 1

                        ' 50 + 5 = 55 armour, against 35 for the Stone Clan Archer base.
                        .AC = 50 + 5
                        .ToHit = 40
                        ' 3 to 16 against the Stone Clan Archer's 2 to 9. MinDam rises by 1 and
                        ' MaxDam by 7.
                        .MinDam = 3
                        .MaxDam = 16
                        ' 645 * 2 = 1290.
                        .XP = 645 * 2
                    End With
                End If
            ' The Overlord in Mon1 has lower damage than the Winged-Demon in Mon2, 6 to 12 against
            ' 10 to 16. It has higher AC and ToHit, 55 and 55 against 45 and 50, and lower XP, 635
            ' against 662.
            Case 6
                With Mon1
                    .MonName = "Overlord"
                    .MonFolder = "Overlord"
                    .MWalkFrames = 80
                    .MAttFrames = 120
                    .MDeathFrames = 16
                    .MHitFrames = 12
                    .MonLevel = 10
                    .RangedType = 0

                    .AC = 55
                    .ToHit = 55
                    .MinDam = 6
                    .MaxDam = 12
                    .XP = 635
                End With
                With Mon2
                    .MonName = "Winged-Demon"
                    .MonFolder = "Gargoyle"
                    ' The Gargoyle art has walk and attack counts of 112 each, as the Magma Demon
                    ' does on level 9. The two share a death count of 18 and differ only in hit
                    ' count, 20 against 14.
                    .MWalkFrames = 112
                    .MAttFrames = 112
                    .MDeathFrames = 18
                    .MHitFrames = 20
                    .MonLevel = 9
                    .RangedType = 0

                    .AC = 45
                    .ToHit = 50
                    .MinDam = 10
                    .MaxDam = 16
                    .XP = 662
                End With
                If MonUType = 3 Then
                    With MonU
                        .MonName = "Bilefroth the Pit Master"
                        .MonFolder = "Overlord"
                        .MWalkFrames = 80
                        .MAttFrames = 120
                        .MDeathFrames = 16
                        .MHitFrames = 12
                        ' MonLevel 12 is two above the Overlord's 10.
                        .MonLevel = 12
                        .RangedType = 0

                        .AC = 55
                        .ToHit = 55
                        ' 6 * 2 + 4 = 16 and 12 * 2 - 1 = 23, against the Overlord's 6 to 12. XP
                        ' is 635 * 2 = 1270.
                        .MinDam = 6 * 2 + 4
                        .MaxDam = 12 * 2 - 1
                        .XP = 635 * 2
                    End With
                Else
                    With MonU
                        .MonName = "Nightwing the Cold"
                        .MonFolder = "Gargoyle"
                        .MWalkFrames = 112
                        .MAttFrames = 112
                        .MDeathFrames = 18
                        .MHitFrames = 20
                        ' MonLevel 14 is five above the Winged-Demon's 9. On this level MonUType =
                        ' 3 gives the lower-level unique, 12, and any other value gives 14.
                        .MonLevel = 14
                        .RangedType = 0

                        .AC = 45
                        .ToHit = 50
                        .MinDam = 18
                        .MaxDam = 26
                        ' 662 * 2 = 1324.
                        .XP = 662 * 2
                    End With
                End If
            Case 7
                With Mon1
                    .MonName = "Unseen"
                    .MonFolder = "Unseen"
                    .MWalkFrames = 64
                    .MAttFrames = 96
                    .MDeathFrames = 24
                    .MHitFrames = 16
                    ' The Unseen's MonLevel 11 sits one below the Fire Clan in Mon2. Its XP is
                    ' higher, 935 against 906.
                    .MonLevel = 11
                    .RangedType = 0

                    .AC = 30
                    .ToHit = 45
                    .MinDam = 12
                    .MaxDam = 20
                    .XP = 935
                End With
                With Mon2
                    ' The Fire Clan reuses the Goat Man art from level 5 with larger numbers
                    ' throughout. Against the Flesh Clan it has MonLevel 12 against 8, AC 45
                    ' against 40, ToHit 70 against 50, damage 8 to 16 against 4 to 10 and XP 906
                    ' against 460.
                    .MonName = "Fire Clan"
                    .MonFolder = "Goat Man"
                    .MWalkFrames = 64
                    .MAttFrames = 96
                    .MDeathFrames = 20
                    .MHitFrames = 12
                    .MonLevel = 12
                    .RangedType = 0

                    .AC = 45
                    .ToHit = 70
                    .MinDam = 8
                    .MaxDam = 16
                    .XP = 906
                End With
                If MonUType = 3 Then
                    With MonU
                        .MonName = "Warpskull"
                        .MonFolder = "Unseen"
                        .MWalkFrames = 64
                        .MAttFrames = 96
                        .MDeathFrames = 24
                        .MHitFrames = 16
                        ' MonLevel 12 is one above the Unseen's 11.
                        .MonLevel = 12
                        .RangedType = 0

                        .AC = 30
                        .ToHit = 45
                        ' 12 * 2 + 4 = 28 and 20 * 2 - 2 = 38. XP is 935 * 2 = 1870.
                        .MinDam = 12 * 2 + 4
                        .MaxDam = 20 * 2 - 2
                        .XP = 935 * 2
                    End With
                Else
                    With MonU
                        .MonName = "Bloodgutter"
                        .MonFolder = "Goat Man"
                        .MWalkFrames = 64
                        .MAttFrames = 96
                        .MDeathFrames = 20
                        .MHitFrames = 12
                        ' This MonLevel equals the Fire Clan's 12, so on level 7 MonU has MonLevel
                        ' 12 whichever unique MonUType picks.
                        .MonLevel = 12
                        .RangedType = 0

                        .AC = 45
                        .ToHit = 70
                        ' 8 * 2 + 8 = 24 and 16 * 2 + 2 = 34. XP is 906 * 2 = 1812.
                        .MinDam = 8 * 2 + 8
                        .MaxDam = 16 * 2 + 2
                        .XP = 906 * 2
                    End With
                End If
            Case 8
                With Mon1
                    .MonName = "Mud Man"
                    ' Mud Man reuses the Overlord art, so its four frame counts are the Overlord's
                    ' 80, 120, 16 and 12.
                    .MonFolder = "Overlord"
                    .MWalkFrames = 80
                    .MAttFrames = 120
                    .MDeathFrames = 16
                    .MHitFrames = 12
                    ' Mud Man and Night Clan both have MonLevel 14. Mud Man uses the Overlord art
                    ' at AC 60, ToHit 60, damage 8 to 16 and XP 1165, against the level 6
                    ' Overlord's 55, 55, 6 to 12 and 635.
                    .MonLevel = 14
                    .RangedType = 0

                    .AC = 60
                    .ToHit = 60
                    .MinDam = 8
                    .MaxDam = 16
                    .XP = 1165
                End With
                With Mon2
                    .MonName = "Night Clan"
                    .MonFolder = "Goat Man"
                    .MWalkFrames = 64
                    .MAttFrames = 96
                    .MDeathFrames = 20
                    .MHitFrames = 12
                    .MonLevel = 14
                    .RangedType = 0

                    .AC = 50
                    ' Among the Goat Man entries that are not uniques (Flesh Clan, Fire Clan,
                    ' Gharbad and this Night Clan), ToHit 80, damage 10 to 20 and XP 1190 are all
                    ' the highest.
                    .ToHit = 80
                    .MinDam = 10
                    .MaxDam = 20
                    .XP = 1190
                End With
                If MonUType = 3 Then
                    With MonU
                        .MonName = "Baron Sludge"
                        .MonFolder = "Overlord"
                        .MWalkFrames = 80
                        .MAttFrames = 120
                        .MDeathFrames = 16
                        .MHitFrames = 12
                        ' MonLevel 16 is two above Mud Man's 14.
                        .MonLevel = 16
                        .RangedType = 0

                        ' 60 + 15 = 75 armour. Damage is 8 * 3 = 24 to 16 * 2 + 3 = 35, and XP is
                        ' 1165 * 2 = 2330.
                        .AC = 60 + 15
                        .ToHit = 60
                        .MinDam = 8 * 3
                        .MaxDam = 16 * 2 + 3
                        .XP = 1165 * 2
                    End With
                Else
                    With MonU
                        .MonName = "Blighthorn Steelmace"
                        .MonFolder = "Goat Man"
                        .MWalkFrames = 64
                        .MAttFrames = 96
                        .MDeathFrames = 20
                        .MHitFrames = 12
                        ' MonLevel 14 equals the Night Clan's, one of four uniques whose level
                        ' matches the base. The others are Bloodskin, Bloodgutter, Plaguewrath and
                        ' Chaoshowler.
                        .MonLevel = 14
                        .RangedType = 0

                        .AC = 50
                        .ToHit = 80
                        ' 10 * 2 = 20, so damage runs 20 to 28. XP is 1190 * 2 = 2380.
                        .MinDam = 10 * 2
                        .MaxDam = 28
                        .XP = 1190 * 2
                    End With
                End If
            Case 9
                With Mon1
                    .MonName = "Magma Demon"
                    .MonFolder = "Magma Demon"
                    .MWalkFrames = 112
                    .MAttFrames = 112
                    .MDeathFrames = 18
                    .MHitFrames = 14
                    ' MonLevel 14 matches level 8's Mud Man and Night Clan, while the Magma
                    ' Demon's XP of 1309 is higher than both. Mon1's XP keeps rising even where
                    ' MonLevel stands still.
                    .MonLevel = 14
                    .RangedType = 0

                    .AC = 45
                    .ToHit = 50
                    .MinDam = 2
                    .MaxDam = 12
                    .XP = 1309
                End With
                With Mon2
                    .MonName = "Mud Runner"
                    ' The Horned Demon folder and counts reappear in cases 35 and 37 for the
                    ' Horned Demon itself. That record has lower numbers than this Mud Runner:
                    ' MonLevel 13 against 15, AC 40 against 45, ToHit 60 against 70, damage 2 to
                    ' 16 against 6 to 18, and XP 1172 against 1404.
                    .MonFolder = "Horned Demon"
                    .MWalkFrames = 64
                    .MAttFrames = 112
                    .MDeathFrames = 16
                    .MHitFrames = 12
                    .MonLevel = 15
                    .RangedType = 0

                    .AC = 45
                    .ToHit = 70
                    .MinDam = 6
                    .MaxDam = 18
                    .XP = 1404
                End With
                If MonUType = 3 Then
                    With MonU
                        .MonName = "Firewound the Grim"
                        .MonFolder = "Magma Demon"
                        .MWalkFrames = 112
                        .MAttFrames = 112
                        .MDeathFrames = 18
                        .MHitFrames = 14
                        ' MonLevel 16 is two above the Magma Demon's 14.
                        .MonLevel = 16
                        .RangedType = 0

                        .AC = 45
                        .ToHit = 50
                        ' 2 * 4 + 10 = 18 and 12 * 2 - 2 = 22. XP is 1309 * 2 = 2618.
                        .MinDam = 2 * 4 + 10
                        .MaxDam = 12 * 2 - 2
                        .XP = 1309 * 2
                    End With
                Else
                    With MonU
                        .MonName = "Breakspine"
                        .MonFolder = "Horned Demon"
                        .MWalkFrames = 64
                        .MAttFrames = 112
                        .MDeathFrames = 16
                        .MHitFrames = 12
                        ' MonLevel 18 is three above the Mud Runner's 15, so on level 9 any
                        ' MonUType other than 3 gives the higher-level unique.
                        .MonLevel = 18
                        .RangedType = 0

                        .AC = 45
                        .ToHit = 70
                        ' 6 * 3 + 7 = 25 and 18 * 2 - 2 = 34. XP is 1404 * 2 = 2808.
                        .MinDam = 6 * 3 + 7
                        .MaxDam = 18 * 2 - 2
                        .XP = 1404 * 2
                    End With
                End If
            ' The Pit Beast in Mon2 has the higher MonLevel on this level, 21 against the Red
            ' Storm's 18, yet the lower XP, 2060 against 2160. XP within a level does not follow
            ' MonLevel.
            Case 10
                With Mon1
                    .MonName = "Red Storm"
                    .MonFolder = "Red Storm"
                    .MWalkFrames = 64
                    ' 144 attack frames is the largest attack count in the table apart from the
                    ' Mage folder's 160.
                    .MAttFrames = 144
                    .MDeathFrames = 17
                    ' A hit count of 8 is shared by the Red Storm and Black Knight folders. Only
                    ' the Balrog folder's 2 is lower.
                    .MHitFrames = 8
                    .MonLevel = 18
                    .RangedType = 0

                    .AC = 30
                    .ToHit = 80
                    .MinDam = 8
                    .MaxDam = 18
                    .XP = 2160
                End With
                With Mon2
                    .MonName = "Pit Beast"
                    .MonFolder = "Acid Beast"
                    .MWalkFrames = 64
                    .MAttFrames = 96
                    .MDeathFrames = 24
                    .MHitFrames = 16
                    .MonLevel = 21
                    .RangedType = 3

                    .AC = 35
                    .ToHit = 55
                    .MinDam = 8
                    .MaxDam = 18
                    .XP = 2060
                End With
                If MonUType = 3 Then
                    With MonU
                        .MonName = "The Flayer"
                        .MonFolder = "Red Storm"
                        .MWalkFrames = 64
                        .MAttFrames = 144
                        .MDeathFrames = 17
                        .MHitFrames = 8
                        ' MonLevel 20 is two above the Red Storm's 18.
                        .MonLevel = 20
                        .RangedType = 0

                        .AC = 30
                        .ToHit = 80
                        .MinDam = 20
                        .MaxDam = 35
                        ' 2160 * 2 = 4320.
                        .XP = 2160 * 2
                    End With
                Else
                    With MonU
                        .MonName = "Plaguewrath"
                        .MonFolder = "Acid Beast"
                        .MWalkFrames = 64
                        .MAttFrames = 96
                        .MDeathFrames = 24
                        .MHitFrames = 16
                        ' MonLevel 21 equals the Pit Beast's, so on level 10 MonUType = 3 gives
                        ' the lower MonLevel, 20.
                        .MonLevel = 21
                        .RangedType = 3

                        .AC = 35
                        .ToHit = 55
                        .MinDam = 20
                        .MaxDam = 30
                        ' 2060 * 2 = 4120.
                        .XP = 2060 * 2
                    End With
                End If
            ' The Slayer's XP of 2300 carries on Mon1's rise from level 10's 2160. Mon2's XP stays
            ' at 2060 because the Pit Beast record is repeated.
            Case 11
                With Mon1
                    .MonName = "Slayer"
                    .MonFolder = "Balrog"
                    ' 56 walk frames is the Balrog folder's count, shared by the Slayer, the
                    ' Guardian, Windspawn and Gorefeast.
                    .MWalkFrames = 56
                    .MAttFrames = 112
                    .MDeathFrames = 24
                    ' Every Balrog-folder entry uses 2 hit frames, the smallest count in the
                    ' table. Guardian and both Balrog uniques repeat it.
                    .MHitFrames = 2
                    .MonLevel = 20
                    .RangedType = 0

                    .AC = 60
                    .ToHit = 100
                    .MinDam = 12
                    .MaxDam = 20
                    .XP = 2300
                End With
                With Mon2
                    ' This is the same Pit Beast record as level 10's Mon2, written again as
                    ' literals. Editing one copy does not change the other.
                    .MonName = "Pit Beast"
                    .MonFolder = "Acid Beast"
                    .MWalkFrames = 64
                    .MAttFrames = 96
                    .MDeathFrames = 24
                    .MHitFrames = 16
                    .MonLevel = 21
                    .RangedType = 3

                    .AC = 35
                    .ToHit = 55
                    .MinDam = 8
                    .MaxDam = 18
                    .XP = 2060
                End With
                If MonUType = 3 Then
                    With MonU
                        .MonName = "Windspawn"
                        .MonFolder = "Balrog"
                        .MWalkFrames = 56
                        .MAttFrames = 112
                        .MDeathFrames = 24
                        .MHitFrames = 2
                        ' MonLevel 24 is four above the Slayer's 20.
                        .MonLevel = 24
                        .RangedType = 0

                        .AC = 60
                        .ToHit = 100
                        ' 35 to 40 against the Slayer's 12 to 20.
                        .MinDam = 35
                        .MaxDam = 40
                        ' 2300 * 2 = 4600.
                        .XP = 2300 * 2
                    End With
                Else
                    With MonU
                        ' Every field of Chaoshowler except the name equals level 10's
                        ' Plaguewrath. On levels 10 and 11, any MonUType other than 3 therefore
                        ' gives the same MonU stats under two different names.
                        .MonName = "Chaoshowler"
                        .MonFolder = "Acid Beast"
                        .MWalkFrames = 64
                        .MAttFrames = 96
                        .MDeathFrames = 24
                        .MHitFrames = 16
                        .MonLevel = 21
                        .RangedType = 3

                        .AC = 35
                        .ToHit = 55
                        .MinDam = 20
                        .MaxDam = 30
                        ' 2060 * 2 = 4120.
                        .XP = 2060 * 2
                    End With
                End If
            ' The Guardian and the Storm Lord both have MonLevel 22. The Storm Lord gives the
            ' higher XP, 2775 against 2714.
            Case 12
                With Mon1
                    .MonName = "Guardian"
                    .MonFolder = "Balrog"
                    .MWalkFrames = 56
                    .MAttFrames = 112
                    .MDeathFrames = 24
                    .MHitFrames = 2
                    .MonLevel = 22
                    .RangedType = 0

                    .AC = 65
                    ' From here on ToHit goes above 100, reaching 220 for Diablo. Nothing in this
                    ' table bounds it to 100.
                    .ToHit = 110
                    .MinDam = 14
                    .MaxDam = 22
                    .XP = 2714
                End With
                With Mon2
                    ' The Storm Lord reuses the Red Storm art from level 10 with larger numbers.
                    ' It has MonLevel 22 against 18, AC 35 against 30, ToHit 85 against 80, damage
                    ' 12 to 24 against 8 to 18 and XP 2775 against 2160.
                    .MonName = "Storm Lord"
                    .MonFolder = "Red Storm"
                    .MWalkFrames = 64
                    .MAttFrames = 144
                    .MDeathFrames = 17
                    .MHitFrames = 8
                    .MonLevel = 22
                    .RangedType = 0

                    .AC = 35
                    .ToHit = 85
                    .MinDam = 12
                    .MaxDam = 24
                    .XP = 2775
                End With
                If MonUType = 3 Then
                    With MonU
                        .MonName = "Gorefeast"
                        .MonFolder = "Balrog"
                        .MWalkFrames = 56
                        .MAttFrames = 112
                        .MDeathFrames = 24
                        .MHitFrames = 2
                        ' MonLevel 26 is four above the Guardian's 22. Doomcloud is also 26, so on
                        ' level 12 MonU's MonLevel does not depend on MonUType.
                        .MonLevel = 26
                        .RangedType = 0

                        .AC = 65
                        .ToHit = 110
                        ' 20 to 55 against the Guardian's 14 to 22.
                        .MinDam = 20
                        .MaxDam = 55
                        ' 2714 * 2 = 5428.
                        .XP = 2714 * 2
                    End With
                Else
                    With MonU
                        .MonName = "Doomcloud"
                        .MonFolder = "Red Storm"
                        .MWalkFrames = 64
                        .MAttFrames = 144
                        .MDeathFrames = 17
                        .MHitFrames = 8
                        .MonLevel = 26
                        .RangedType = 0

                        .AC = 35
                        .ToHit = 85
                        ' 1 to 60 is the widest damage spread among the uniques. The Rustweaver
                        ' uses the same range.
                        .MinDam = 1
                        .MaxDam = 60
                        ' 2775 * 2 = 5550.
                        .XP = 2775 * 2
                    End With
                End If
            Case 13
                With Mon1
                    .MonName = "Fire Drake"
                    ' The Viper folder, with its 88 walk frames, is used only by the Fire Drake
                    ' and by Fangskin below.
                    .MonFolder = "Viper"
                    .MWalkFrames = 88
                    .MAttFrames = 104
                    .MDeathFrames = 18
                    .MHitFrames = 12
                    .MonLevel = 23
                    .RangedType = 0

                    .AC = 65
                    .ToHit = 105
                    .MinDam = 12
                    .MaxDam = 24
                    .XP = 3139
                End With
                With Mon2
                    .MonName = "Black Knight"
                    .MonFolder = "Black Knight"
                    .MWalkFrames = 64
                    .MAttFrames = 128
                    .MDeathFrames = 24
                    .MHitFrames = 8
                    .MonLevel = 24
                    .RangedType = 0

                    .AC = 75
                    ' The Black Knight's AC 75 is above the Fire Drake's 65. Its damage is
                    ' narrower, 15 to 20 against 12 to 24.
                    .ToHit = 110
                    .MinDam = 15
                    .MaxDam = 20
                    .XP = 3360
                End With
                If MonUType = 3 Then
                    With MonU
                        .MonName = "Fangskin"
                        .MonFolder = "Viper"
                        .MWalkFrames = 88
                        .MAttFrames = 104
                        .MDeathFrames = 18
                        .MHitFrames = 12
                        ' MonLevel 28 is five above the Fire Drake's 23. Rustweaver, the other
                        ' pick, has 26, two above the Black Knight's 24.
                        .MonLevel = 28
                        .RangedType = 0

                        .AC = 65
                        .ToHit = 105
                        .MinDam = 15
                        .MaxDam = 50
                        ' 3139 * 2 = 6278.
                        .XP = 3139 * 2
                    End With
                Else
                    With MonU
                        .MonName = "Rustweaver"
                        .MonFolder = "Black Knight"
                        .MWalkFrames = 64
                        .MAttFrames = 128
                        .MDeathFrames = 24
                        .MHitFrames = 8
                        .MonLevel = 26
                        .RangedType = 0

                        .AC = 75
                        ' ToHit 130 is 20 above the Black Knight's 110. The XP is a plain 7300
                        ' rather than a multiple of the Black Knight's 3360, so a change to that
                        ' base XP does not reach it.
                        .ToHit = 130
                        .MinDam = 1
                        .MaxDam = 60
                        .XP = 7300
                    End With
                End If
            ' The Snow Witch and level 15's Soul Burner both use the Succubus art with RangedType
            ' 4. Both have MinDam 1, with MaxDam 24 here and 35 there.
            Case 14
                With Mon1
                    .MonName = "Snow Witch"
                    .MonFolder = "Succubus"
                    .MWalkFrames = 64
                    .MAttFrames = 128
                    .MDeathFrames = 24
                    .MHitFrames = 14
                    .MonLevel = 26
                    .RangedType = 4

                    .AC = 65
                    .ToHit = 110
                    .MinDam = 1
                    .MaxDam = 24
                    .XP = 4084
                End With
                With Mon2
                    ' The Doom Guard reuses the Black Knight art from level 13 with larger
                    ' numbers. It has MonLevel 26 against 24, the same AC of 75, ToHit 130 against
                    ' 110, damage 18 to 25 against 15 to 20 and XP 3650 against 3360.
                    .MonName = "Doom Guard"
                    .MonFolder = "Black Knight"
                    .MWalkFrames = 64
                    .MAttFrames = 128
                    .MDeathFrames = 24
                    .MHitFrames = 8
                    .MonLevel = 26
                    .RangedType = 0

                    .AC = 75
                    .ToHit = 130
                    .MinDam = 18
                    .MaxDam = 25
                    .XP = 3650
                End With
                If MonUType = 3 Then
                    With MonU
                        .MonName = "Stareye the Witch"
                        .MonFolder = "Succubus"
                        .MWalkFrames = 64
                        .MAttFrames = 128
                        .MDeathFrames = 24
                        .MHitFrames = 14
                        ' MonLevel 28 is two above the Snow Witch's 26. Steelskull also has 28, so
                        ' on level 14 MonU's MonLevel does not depend on MonUType.
                        .MonLevel = 28
                        .RangedType = 4

                        .AC = 65
                        .ToHit = 110
                        ' 30 to 50 against the Snow Witch's 1 to 24. Blackjade on level 15 has the
                        ' same range.
                        .MinDam = 30
                        .MaxDam = 50
                        ' 4084 * 2 = 8168.
                        .XP = 4084 * 2
                    End With
                Else
                    With MonU
                        .MonName = "Steelskull the Hunter"
                        .MonFolder = "Black Knight"
                        .MWalkFrames = 64
                        .MAttFrames = 128
                        .MDeathFrames = 24
                        .MHitFrames = 8
                        .MonLevel = 28
                        .RangedType = 0

                        ' 75 + 10 = 85 armour, against the Doom Guard's 75.
                        .AC = 75 + 10
                        ' ToHit 150 is the highest of any unique, against the Doom Guard's 130.
                        ' Its damage is 40 to 50 against 18 to 25. Unlike most uniques, its XP is
                        ' not its base's figure doubled: the Doom Guard has 3650, and the figure
                        ' doubled here is 4150.
                        .ToHit = 150
                        .MinDam = 40
                        .MaxDam = 50
                        ' 4150 * 2 = 8300.
                        .XP = 4150 * 2
                    End With
                End If
            ' MonUType is not read on this level. The Soul Burner reuses the Snow Witch's Succubus
            ' art with larger numbers: MonLevel 30 against 26, AC 85 against 65, ToHit 120 against
            ' 110, MaxDam 35 against 24 and XP 4644 against 4084.
            Case 15
                With Mon1
                    .MonName = "Soul Burner"
                    .MonFolder = "Succubus"
                    .MWalkFrames = 64
                    .MAttFrames = 128
                    .MDeathFrames = 24
                    .MHitFrames = 14
                    .MonLevel = 30
                    .RangedType = 4

                    .AC = 85
                    .ToHit = 120
                    .MinDam = 1
                    .MaxDam = 35
                    .XP = 4644
                End With
                With Mon2
                    .MonName = "Cabalist"
                    .MonFolder = "Mage"
                    ' The Mage folder has a walk count of 8 against 160 for attack. Every
                    ' Mage-folder entry repeats the same four counts: Cabalist, Advocate and Zhar
                    ' the Mad.
                    .MWalkFrames = 8
                    .MAttFrames = 160
                    .MDeathFrames = 28
                    .MHitFrames = 16
                    .MonLevel = 29
                    .RangedType = 5

                    ' All three Mage-folder entries (Cabalist, Advocate and Zhar the Mad) have AC
                    ' 0.
                    .AC = 0
                    .ToHit = 110
                    .MinDam = 14
                    .MaxDam = 30
                    .XP = 4929
                End With
                ' This unique is set unconditionally. It is always the Succubus-based Blackjade,
                ' whatever MonUType holds. XP is 4644 * 2 = 9288.
                With MonU
                    .MonName = "Blackjade"
                    .MonFolder = "Succubus"
                    .MWalkFrames = 64
                    .MAttFrames = 128
                    .MDeathFrames = 24
                    .MHitFrames = 14
                    ' MonLevel 33 is the highest in the table, above Diablo's 30, and three above
                    ' the Soul Burner's 30.
                    .MonLevel = 33
                    .RangedType = 4

                    .AC = 85
                    .ToHit = 120
                    .MinDam = 30
                    .MaxDam = 50
                    .XP = 4644 * 2
                End With
            ' Only Mon1 and Mon2 are written here. MonU keeps every field from the last level that
            ' set it, so its stats depend on the order in which levels were loaded.
            Case 16
                With Mon1
                    .MonName = "Diablo"
                    .MonFolder = "Diablo"
                    ' The Diablo folder, with 48 walk frames, is used only by this entry.
                    .MWalkFrames = 48
                    .MAttFrames = 128
                    .MDeathFrames = 16
                    .MHitFrames = 12
                    .MonLevel = 30
                    .RangedType = 0

                    .AC = 70
                    .ToHit = 220
                    .MinDam = 30
                    .MaxDam = 60
                    ' 31666 is more than six times the Soul Burner's 4644 from level 15, by far
                    ' the largest XP in the table.
                    .XP = 31666
                End With
                With Mon2
                    ' The Advocate reuses the Cabalist's Mage art with slightly larger numbers. It
                    ' has MonLevel 30 against 29, ToHit 120 against 110, damage 15 to 35 against
                    ' 14 to 30 and XP 4968 against 4929.
                    .MonName = "Advocate"
                    .MonFolder = "Mage"
                    .MWalkFrames = 8
                    .MAttFrames = 160
                    .MDeathFrames = 28
                    .MHitFrames = 16
                    .MonLevel = 30
                    .RangedType = 5

                    .AC = 0
                    .ToHit = 120
                    .MinDam = 15
                    .MaxDam = 35
                    .XP = 4968
                End With
            ' From case 30 on, Mon1 and Mon2 are filled as for the dungeon levels, but MonU is
            ' not. Here both slots hold the same Butcher record, so whichever slot is used yields
            ' the same monster.
            Case 30
                With Mon1
                    .MonName = "Butcher"
                    .MonFolder = "Butcher"
                    .MWalkFrames = 64
                    .MAttFrames = 96
                    .MDeathFrames = 16
                    .MHitFrames = 12
                    ' The Butcher's MonLevel 6 comes with AC 50 and XP 710. That XP is above level
                    ' 6's Overlord at 635, even though the Overlord's MonLevel is 10.
                    .MonLevel = 6
                    .RangedType = 0

                    .AC = 50
                    .ToHit = 50
                    .MinDam = 6
                    .MaxDam = 12
                    .XP = 710
                End With
                With Mon2
                    .MonName = "Butcher"
                    .MonFolder = "Butcher"
                    .MWalkFrames = 64
                    .MAttFrames = 96
                    .MDeathFrames = 16
                    .MHitFrames = 12
                    .MonLevel = 6
                    .RangedType = 0

                    .AC = 50
                    .ToHit = 50
                    .MinDam = 6
                    .MaxDam = 12
                    .XP = 710
                End With
            ' Mon1 repeats the level 4 Corpse Captain field for field. The two are separate
            ' literals, so an edit to one does not reach the other.
            Case 31
                With Mon1
                    .MonName = "Corpse Captain"
                    .MonFolder = "CCaptain"
                    .MWalkFrames = 64
                    .MAttFrames = 96
                    .MDeathFrames = 15
                    .MHitFrames = 14
                    .MonLevel = 4
                    .RangedType = 0

                    .AC = 5
                    .ToHit = 30
                    .MinDam = 3
                    .MaxDam = 9
                    .XP = 200
                End With
                ' Leoric appears only in this case. MonU is left as the last level that wrote it.
                With Mon2
                    .MonName = "Leoric"
                    .MonFolder = "Leoric"
                    .MWalkFrames = 64
                    .MAttFrames = 128
                    .MDeathFrames = 16
                    .MHitFrames = 12
                    ' Leoric has MonLevel 14 but XP 570, below the Butcher's 710 at MonLevel 6. In
                    ' these cases, too, XP does not follow MonLevel.
                    .MonLevel = 14
                    .RangedType = 0

                    .AC = 70
                    .ToHit = 60
                    .MinDam = 6
                    .MaxDam = 16
                    .XP = 570
                End With
            ' Mon1 is a literal copy of level 5's Flesh Clan.
            Case 32
                With Mon1
                    .MonName = "Flesh Clan"
                    .MonFolder = "Goat Man"
                    .MWalkFrames = 64
                    .MAttFrames = 96
                    .MDeathFrames = 20
                    .MHitFrames = 12
                    .MonLevel = 8
                    .RangedType = 0

                    .AC = 40
                    .ToHit = 50
                    .MinDam = 4
                    .MaxDam = 10
                    .XP = 460
                End With
                With Mon2
                    ' The Flesh Clan Archer's MonLevel 8 matches the Flesh Clan in Mon1. On level
                    ' 5, the Stone Clan Archer sits two levels above its Flesh Clan partner.
                    .MonName = "Flesh Clan Archer"
                    .MonFolder = "Goat Archer"
                    .MWalkFrames = 64
                    .MAttFrames = 128
                    .MDeathFrames = 20
                    .MHitFrames = 12
                    .MonLevel = 8
                    .RangedType = 1

                    .AC = 35
                    .ToHit = 35
                    .MinDam = 1
                    .MaxDam = 7
                    .XP = 448
                End With
            ' Both slots hold the same Gharbad record, so either slot gives the same monster.
            Case 33
                ' Gharbad uses the Goat Man art with the Flesh Clan's AC 40 and ToHit 50. Its
                ' damage is higher, 6 to 16 against 4 to 10, and its XP of 920 is the Flesh Clan's
                ' 460 doubled.
                With Mon1
                    .MonName = "Gharbad the Weak"
                    .MonFolder = "Goat Man"
                    .MWalkFrames = 64
                    .MAttFrames = 96
                    .MDeathFrames = 20
                    .MHitFrames = 12
                    .MonLevel = 8
                    .RangedType = 0

                    .AC = 40
                    .ToHit = 50
                    .MinDam = 6
                    .MaxDam = 16
                    .XP = 920
                End With
                With Mon2

                    .MonName = "Gharbad the Weak"
                    .MonFolder = "Goat Man"
                    .MWalkFrames = 64
                    .MAttFrames = 96
                    .MDeathFrames = 20
                    .MHitFrames = 12
                    .MonLevel = 8
                    .RangedType = 0

                    .AC = 40
                    .ToHit = 50
                    .MinDam = 6
                    .MaxDam = 16
                    .XP = 920
                End With
                ' Only MonU's level is changed for this case. Its name, folder, frame counts,
                ' armour, damage and XP stay as the last level that wrote MonU left them.
                MonU.MonLevel = 7
            ' Snotspill reuses the Devil Kin art with the same four frame counts, 96, 104, 14 and
            ' 22.
            Case 34
                With Mon1
                    .MonName = "Snotspill"
                    .MonFolder = "Fallen One Sw"
                    .MWalkFrames = 96
                    .MAttFrames = 104
                    .MDeathFrames = 14
                    .MHitFrames = 22
                    .MonLevel = 8
                    .RangedType = 0

                    .AC = 15
                    .ToHit = 30
                    ' Snotspill keeps the Dark One's AC 15 and ToHit 30. Its damage is 10 to 18
                    ' against 4 to 8, its MonLevel 8 against 7, and its XP of 510 is the Dark
                    ' One's 255 doubled.
                    .MinDam = 10
                    .MaxDam = 18
                    .XP = 510
                End With
                ' A literal copy of the level 5 and case 32 Flesh Clan.
                With Mon2
                    .MonName = "Flesh Clan"
                    .MonFolder = "Goat Man"
                    .MWalkFrames = 64
                    .MAttFrames = 96
                    .MDeathFrames = 20
                    .MHitFrames = 12
                    .MonLevel = 8
                    .RangedType = 0

                    .AC = 40
                    .ToHit = 50
                    .MinDam = 4
                    .MaxDam = 10
                    .XP = 460
                End With
            ' Both slots hold the same Horned Demon record. It is repeated again in case 37's
            ' Mon2.
            Case 35
                With Mon1
                    .MonName = "Horned Demon"
                    .MonFolder = "Horned Demon"
                    .MWalkFrames = 64
                    .MAttFrames = 112
                    .MDeathFrames = 16
                    .MHitFrames = 12
                    .MonLevel = 13
                    .RangedType = 0

                    .AC = 40
                    .ToHit = 60
                    .MinDam = 2
                    .MaxDam = 16
                    ' XP 1172 at MonLevel 13 is above level 8's Mud Man, which gives 1165 at
                    ' MonLevel 14.
                    .XP = 1172
                End With
                With Mon2

                    .MonName = "Horned Demon"
                    .MonFolder = "Horned Demon"
                    .MWalkFrames = 64
                    .MAttFrames = 112
                    .MDeathFrames = 16
                    .MHitFrames = 12
                    .MonLevel = 13
                    .RangedType = 0

                    .AC = 40
                    .ToHit = 60
                    .MinDam = 2
                    .MaxDam = 16
                    .XP = 1172
                End With
            ' Both slots hold the same Illusion Weaver record.
            Case 36
                With Mon1
                    .MonName = "Illusion Weaver"
                    .MonFolder = "Unseen"
                    .MWalkFrames = 64
                    .MAttFrames = 96
                    .MDeathFrames = 24
                    .MHitFrames = 16
                    .MonLevel = 13
                    .RangedType = 0

                    .AC = 30
                    ' The Illusion Weaver uses the Unseen art with the Unseen's AC of 30. It has
                    ' MonLevel 13 against 11, ToHit 60 against 45, damage 16 to 24 against 12 to
                    ' 20 and XP 1500 against 935.
                    .ToHit = 60
                    .MinDam = 16
                    .MaxDam = 24
                    .XP = 1500
                End With
                With Mon2
                    .MonName = "Illusion Weaver"
                    .MonFolder = "Unseen"
                    .MWalkFrames = 64
                    .MAttFrames = 96
                    .MDeathFrames = 24
                    .MHitFrames = 16
                    .MonLevel = 13
                    .RangedType = 0

                    .AC = 30
                    .ToHit = 60
                    .MinDam = 16
                    .MaxDam = 24
                    .XP = 1500
                End With
            ' The Horror Captain in Mon1 uses the CCaptain art with larger numbers than the Corpse
            ' Captain: MonLevel 8 against 4, AC 30 against 5, ToHit 40 against 30, damage 5 to 14
            ' against 3 to 9 and XP 604 against 200.
            Case 37
                With Mon1
                    .MonName = "Horror Captain"
                    .MonFolder = "CCaptain"
                    .MWalkFrames = 64
                    .MAttFrames = 96
                    .MDeathFrames = 15
                    .MHitFrames = 14
                    .MonLevel = 8
                    .RangedType = 0

                    .AC = 30
                    .ToHit = 40
                    .MinDam = 5
                    .MaxDam = 14
                    .XP = 604
                End With
                ' Same Horned Demon values as case 35, written again as literals.
                With Mon2
                    .MonName = "Horned Demon"
                    .MonFolder = "Horned Demon"
                    .MWalkFrames = 64
                    .MAttFrames = 112
                    .MDeathFrames = 16
                    .MHitFrames = 12
                    .MonLevel = 13
                    .RangedType = 0

                    .AC = 40
                    .ToHit = 60
                    .MinDam = 2
                    .MaxDam = 16
                    .XP = 1172
                End With
            ' Both slots hold the same Zhar record. Its Mage-folder frame counts and RangedType 5
            ' match the Cabalist and the Advocate.
            Case 38
                With Mon1
                    .MonName = "Zhar the Mad"
                    .MonFolder = "Mage"
                    .MWalkFrames = 8
                    .MAttFrames = 160
                    .MDeathFrames = 28
                    .MHitFrames = 16
                    .MonLevel = 16
                    .RangedType = 5

                    .AC = 0
                    .ToHit = 120
                    .MinDam = 16
                    .MaxDam = 40
                    ' 4968 equals the Advocate's XP on level 16, although Zhar's MonLevel is 16
                    ' against the Advocate's 30.
                    .XP = 4968
                End With
                With Mon2
                    .MonName = "Zhar the Mad"
                    .MonFolder = "Mage"
                    .MWalkFrames = 8
                    .MAttFrames = 160
                    .MDeathFrames = 28
                    .MHitFrames = 16
                    .MonLevel = 16
                    .RangedType = 5

                    .AC = 0
                    .ToHit = 120
                    .MinDam = 16
                    .MaxDam = 40
                    .XP = 4968
                End With
        End Select
    End Sub


End Module
