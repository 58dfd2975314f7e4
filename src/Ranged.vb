''' <summary>
''' Tracks every live projectile, from player arrows and spells to monster missiles, in one growable
''' array and carries each one through firing, stepping, hit testing and drawing. FireRanged appends
''' entries (a charged bolt or fire wall appends several), MoveRanged advances the living ones and
''' calls MissileHit on each, and DrawRanged paints them while recording the area each one covered.
''' DrawRangedBG later repaints that area from Map.MainTop so the old image is erased. An empty list
''' is one entry whose ActX is -1. LoadRanged sets that up along with the arrow images and sound, so
''' it must run before anything is fired, and ResetRangedList returns to that state once every entry
''' is dead.
''' </summary>
Public Module Ranged
    ''' <summary>
    ''' One projectile. ActX and ActY are its pixel position on the Map.MainTop surface, and DestX
    ''' and DestY are the point it was aimed at. In RBounds, XL and YT hold the left and top of the
    ''' last drawn area, while XR and YB hold its width and height, since DrawRangedBG adds them to
    ''' XL and YT.
    ''' </summary>
    Public Structure RangedList
        Public ActX As Short
        Public ActY As Short
        Public DestX As Short
        Public DestY As Short

        '0 - melee
        '1 - missiles
        '2 - spells
        '3 - monster melee
        '4 - monster ranged
        '5 - monster spell
        Public MissType As Byte
        ''' <summary>
        ''' Index into Spells for MissType 2; it is set to 0 for every other type. Spells 2, 6, 8,
        ''' 10, 12 and 13 get their own handling in this module, and any other spell flies like an
        ''' arrow.
        ''' </summary>
        Public SpellNum As SByte
        ''' <summary>
        ''' "c" marks the player; any other value is handed to Monster.MonHitCharRanged as the
        ''' shooter.
        ''' </summary>
        Public FiredBy As String
        Public MoveSpeed As Short
        ''' <summary>
        ''' For arrows and most spells this is a direction from 0 to 15 as returned by
        ''' GetMissilePic. For charged bolts it is direction times ActSpellPics.Length plus frame.
        ''' For spells 6, 8 and 12 it is an animation frame.
        ''' </summary>
        Public MissPic As Byte
        ''' <summary>
        ''' Set when the missile hits, leaves the map, runs out of time or is removed by RemSpells.
        ''' Dead entries stay in RList until ResetRangedList clears the whole list.
        ''' </summary>
        Public MissDead As Boolean
        ''' <summary>
        ''' Spells 6 and 8 add Diablo.TimerInt per step and die once past the spell's Duration;
        ''' spell 10 counts steps, which DrawLightning caps at 4.
        ''' </summary>
        Public MissTimer As Integer
        Public RBounds As Map.RedrawBounds
    End Structure

    ''' <summary>
    ''' Monster missile images indexed by MissPic. DrawRanged uses MonRangedPics2 for MissType 5 and
    ''' MonRangedPics for the other monster types.
    ''' </summary>
    Public MonRangedPics As List(Of System.Drawing.Image)
    Public MonRangedPics2 As List(Of System.Drawing.Image)

    Private ArrowSound As Sound

    ''' <summary>
    ''' Holds all projectiles, living and dead. Indices stay stable until ResetRangedList rebuilds
    ''' the array, which it does only when nothing is alive.
    ''' </summary>
    Private RList(0) As RangedList

    ''' <summary>
    ''' Sixteen arrow images, one per direction from GetMissilePic. Their widths and heights also
    ''' set how far any directional missile moves per step in MoveRanged.
    ''' </summary>
    Private RangedPics(15) As System.Drawing.Image

    'load the ranged pics
    Public Sub LoadRanged()
        Dim c As Integer
        ' Marks the list as empty; FireRanged and MoveRanged test for length 1 with ActX -1.
        RList(0).ActX = -1

        For c = 0 To 15
            ' Pads the index to three digits: 7 loads Arrow007.png and 12 loads Arrow012.png.
            If c < 10 Then
                RangedPics(c) = Drawing.DiabGetImage("Missiles\Arrows\Arrow00" & c & ".png")
            Else
                RangedPics(c) = Drawing.DiabGetImage("Missiles\Arrows\Arrow0" & c & ".png")
            End If
        Next

        'sounds
        ArrowSound = New Sound(Diablo.MainLoc & "Sounds\FireArrow.wav")
    End Sub

    'fires a ranged object
    Public Sub FireRanged(ByVal FiredBy As String, ByVal RangedType As Byte, ByVal StartX As Short, ByVal StartY As Short, ByVal DestX As Short, ByVal DestY As Short)
        'check if char death
        If GameVars.LevelNo = 0 Then Exit Sub

        Dim c As Short
        ' MCost is a Byte, so each fractional result assigned to it below is rounded to a whole
        ' number.
        Dim MCost As Byte

        'if spell then check for mana
        If RangedType = 2 Then
            'start with mana cost
            MCost = Spells(ActiveSpell).ManaCost
            'dec the mana cost for spell level
            MCost = Math.Max(0, MCost - Spells(ActiveSpell).ManaSLvlDec * (Spells(ActiveSpell).SpellLvl - 1))

            'semi warriors use 3/4 mama, warriors 1/2 mana
            If CharVar.CharPrefix = "r" Then
                ' Stored back into a Byte, 7 * 0.75 = 5.25 becomes 5.
                MCost = MCost * 0.75
            ElseIf CharVar.CharPrefix = "s" Then
                ' 7 * 0.5 = 3.5 becomes 4, because Visual Basic rounds halves to the even number.
                MCost = MCost * 0.5
            End If

            'mana cost is at least the min mana cost
            If MCost < Spells(ActiveSpell).MinManaCost Then MCost = Spells(ActiveSpell).MinManaCost

            ' Mana is only checked here; it is taken in the spell setup below, after the entry has
            ' been created.
            If MCost > CharVar.CurrMana Then
                'play no mana sound
                SoundPlay(CharVar.SoundPrefix & "\NoMana.wav")
                Exit Sub
            End If
        End If

        'setup rangedlist
        If RList.Length = 1 And RList(0).ActX = -1 Then
            c = 0
        Else
            ' Setting the upper bound to the old length adds exactly one slot at the end, and that
            ' slot becomes the new entry.
            ReDim Preserve RList(RList.Length)
            c = RList.Length - 1
        End If

        'get the actx and acty
        Dim PCellLoc As CellLoc
        ' The converted start point becomes the first position; spells shift it further below.
        PCellLoc = DiaMain.GetPixelCellLoc(StartX, StartY)

        RList(c).ActX = PCellLoc.X
        RList(c).ActY = PCellLoc.Y
        RList(c).DestX = DestX
        RList(c).DestY = DestY
        RList(c).MissType = RangedType
        RList(c).FiredBy = FiredBy
        RList(c).MoveSpeed = 1
        RList(c).MissDead = False

        'spells need differenet handling
        If RangedType = 2 Then
            ' Spells start half of Diablo.wid and Diablo.hei up and left of the converted point;
            ' spells 6, 8 and 12 then move it again.
            RList(c).ActX -= Diablo.wid / 2
            RList(c).ActY -= Diablo.hei / 2
            RList(c).SpellNum = ActiveSpell
            'decrease players mana
            CharVar.CurrMana -= MCost
            DrawMainBottom(False)

            If RList(c).SpellNum = 2 Then
                ' For charged bolt, MissPic packs direction and frame as direction *
                ' ActSpellPics.Length + frame. With 8 frames, direction 3 starts at 24.
                RList(c).MissPic = GetMissilePic(c) * ActSpellPics.Length

                ' One generator serves all the extra bolts of this cast.
                Dim r As New Random
                'setup multiple charged bolts
                For i As Integer = 2 To Math.Round(4 + Spells(2).SpellLvl / 2)
                    ReDim Preserve RList(RList.Length)

                    RList(RList.Length - 1).ActX = PCellLoc.X - Diablo.wid / 2
                    RList(RList.Length - 1).ActY = PCellLoc.Y - Diablo.hei / 2
                    RList(RList.Length - 1).MissType = RangedType
                    RList(RList.Length - 1).FiredBy = FiredBy
                    RList(RList.Length - 1).MoveSpeed = 1
                    RList(RList.Length - 1).MissDead = False
                    RList(RList.Length - 1).SpellNum = ActiveSpell
                    'set missle pic to random pic
                    RList(RList.Length - 1).MissPic = r.Next(0, 16) * ActSpellPics.Length
                Next

            ElseIf RList(c).SpellNum = 6 Then
                ' Spell 6 does not travel. It sits at the target shifted by half of Diablo.wid and
                ' Diablo.hei and animates until MoveRanged finds its Duration spent.
                RList(c).MissPic = 0
                RList(c).MissTimer = 0
                RList(c).ActX = DestX - Diablo.wid / 2
                RList(c).ActY = DestY - Diablo.hei / 2
            ElseIf RList(c).SpellNum = 8 Then
                ' FireWall reads the direction from the start point set above, then moves entry c
                ' to the target and appends the wall segments.
                FireWall(c, DestX, DestY)
            ElseIf RList(c).SpellNum = 12 Then
                RList(c).MissPic = 0
                ' Adding back the half of Diablo.wid taken off above leaves ActX at the converted
                ' point minus half the first spell image's width, so the flash image is centred on
                ' the start point.
                RList(c).ActX += Diablo.wid / 2 - ActSpellPics(0).Width / 2
                RList(c).ActY += Diablo.hei / 2 - ActSpellPics(0).Height / 2
            ElseIf RList(c).SpellNum = 13 Then
                ' StoneCurse marks this entry dead at once, so it is never moved or drawn; it only
                ' picks a monster to stone.
                StoneCurse(c)
            Else
                ' Any other spell gets a direction and flies like an arrow in MoveRanged.
                RList(c).MissPic = GetMissilePic(c)
            End If
        Else
            RList(c).SpellNum = 0
            'get first missle pic
            RList(c).MissPic = GetMissilePic(c)
            'remove 1 dura
            If FiredBy = "c" Then
                ' Only player shots wear an item, through Items.RemDurability with "O"c.
                Items.RemDurability("O"c)
            End If
        End If

        'play sounds
        If RangedType = 1 Then
            ' Only arrows (type 1) play a sound here.
            ArrowSound.DiabPlaySnd()
        ElseIf RangedType = 3 Then

        ElseIf RangedType = 4 Then

        ElseIf RangedType = 5 Then

        End If
    End Sub

    ''' <summary>
    ''' Turns the vector from ActX,ActY to DestX,DestY into one of 16 directions: 0 is straight down
    ''' (+Y), 4 is left, 8 is up and 12 is right, matching the steps in MoveRanged. Each quadrant
    ''' measures the angle from the vertical axis and cuts it at 27, 50, 66 and 78 degrees. Example:
    ''' xx = -10, yy = 10 gives 45 degrees, which is at most 50, so the result is 1; xx = -30, yy =
    ''' 10 gives about 71.6 degrees, so the result is 3.
    ''' </summary>
    Public Function GetMissilePic(ByVal c As Short)
        Dim xx, yy As Short
        Dim ang As Double

        xx = RList(c).DestX - RList(c).ActX
        yy = RList(c).DestY - RList(c).ActY

        GetMissilePic = 0

        ' Left and down. With yy = 0 the division gives infinity, which is 90 degrees and so 4.
        ' With start equal to target it gives NaN, every test fails, and the result is also 4.
        If xx <= 0 And yy >= 0 Then
            '1
            ang = Math.Atan(xx * -1 / yy) * 180 / Math.PI
            If ang <= 27 Then
                GetMissilePic = 0
            ElseIf ang <= 50 Then
                GetMissilePic = 1
            ElseIf ang <= 66 Then
                GetMissilePic = 2
            ElseIf ang <= 78 Then
                GetMissilePic = 3
            Else
                GetMissilePic = 4
            End If
        ElseIf xx <= 0 And yy < 0 Then
            '2
            ang = Math.Atan(xx * -1 / (yy * -1)) * 180 / Math.PI
            If ang <= 27 Then
                GetMissilePic = 8
            ElseIf ang <= 50 Then
                GetMissilePic = 7
            ElseIf ang <= 66 Then
                GetMissilePic = 6
            ElseIf ang <= 78 Then
                GetMissilePic = 5
            Else
                GetMissilePic = 4
            End If
        ElseIf xx > 0 And yy <= 0 Then
            '3
            ang = Math.Atan(xx / (yy * -1)) * 180 / Math.PI
            If ang <= 27 Then
                GetMissilePic = 8
            ElseIf ang <= 50 Then
                GetMissilePic = 9
            ElseIf ang <= 66 Then
                GetMissilePic = 10
            ElseIf ang <= 78 Then
                GetMissilePic = 11
            Else
                GetMissilePic = 12
            End If
        ElseIf xx > 0 And yy > 0 Then
            '4
            ang = Math.Atan(xx / yy) * 180 / Math.PI
            If ang <= 27 Then
                GetMissilePic = 0
            ElseIf ang <= 50 Then
                GetMissilePic = 15
            ElseIf ang <= 66 Then
                GetMissilePic = 14
            ElseIf ang <= 78 Then
                GetMissilePic = 13
            Else
                GetMissilePic = 12
            End If
        End If
    End Function

    ''' <summary>
    ''' Diablo.TimerInt accumulated since the last step; Nothing is 0 for a Short.
    ''' </summary>
    Private RangedTick As Short = Nothing
    Public Function MoveRanged() As Boolean
        RangedTick += Diablo.TimerInt

        ' The remainder is dropped, not carried over. With TimerInt 20 the total reads 20, 40,
        ' then 60, which triggers a step and resets to 0, so one call in three moves the missiles.
        If RangedTick >= 50 Then
            RangedTick = Nothing
        Else
            ' Leaving here returns the default False, the same value as for an empty list.
            Exit Function
        End If

        Dim c As Short
        ' Collapsing a fully dead list first lets the empty check below return False once the last
        ' missile is gone.
        ResetRangedList()
        'return false if no ranged defined in the maain procsub
        If RList.Length = 1 And RList(0).ActX = -1 Then
            MoveRanged = False
            Exit Function
        End If

        MoveRanged = True

        Dim typ As Byte
        Dim SingleMoveTerm As Boolean
        For c = 0 To RList.Length - 1
            If RList(c).MissDead = False Then
                ' For arrows and directional spells, MissPic is the direction used by the step
                ' table below.
                typ = RList(c).MissPic

                If RList(c).SpellNum = 2 Then
                    'if charged bolt then handle differently
                    If typ Mod ActSpellPics.Length = ActSpellPics.Length - 1 Then
                        typ \= ActSpellPics.Length
                        SingleMoveTerm = True
                        RList(c).MissPic -= ActSpellPics.Length - 1
                    ElseIf typ Mod ActSpellPics.Length = CInt(ActSpellPics.Length / 2) Then
                        typ \= ActSpellPics.Length
                        SingleMoveTerm = True
                    Else
                        SingleMoveTerm = False
                    End If
                    RList(c).MissPic += 1
                ElseIf RList(c).SpellNum = 6 Or RList(c).SpellNum = 8 Then
                    SingleMoveTerm = False
                    RList(c).MissPic += 1

                    'reset a up spell
                    If RList(c).MissPic > Spells(RList(c).SpellNum).SpellFrames Then
                        If RList(c).SpellNum = 6 Then
                            RList(c).MissPic = 0
                        Else
                            RList(c).MissPic -= 3
                        End If
                    End If
                    'up the misstimer and if over the spells duration then dead
                    RList(c).MissTimer += Diablo.TimerInt
                    If RList(c).MissTimer > Spells(RList(c).SpellNum).Duration Then
                        RList(c).MissDead = True
                        ' Erase the last drawn image, because DrawRanged skips dead entries.
                        DrawRangedBG(c)
                    End If
                ElseIf RList(c).SpellNum = 12 Then
                    SingleMoveTerm = False
                    RList(c).MissPic += 1

                    ' Spell 12 plays its frames once and then dies.
                    If RList(c).MissPic > Spells(RList(c).SpellNum).SpellFrames Then
                        RList(c).MissDead = True
                        DrawRangedBG(c)
                    End If
                Else
                    SingleMoveTerm = True

                    ' Lightning counts its steps; DrawLightning draws one more segment per step,
                    ' up to five.
                    If RList(c).SpellNum = 10 Then
                        RList(c).MissTimer += 1
                    End If
                End If

                ' Each step moves one arrow image along the direction's axes, using RangedPics
                ' sizes even for spells. Diagonals 1 to 3 all move a full width and height, so
                ' direction 2 goes left by Width and down by Height.
                If SingleMoveTerm Then
                    If typ = 0 Then
                        '0
                        RList(c).ActY += RangedPics(typ).Height
                    ElseIf typ = 1 Or typ = 2 Or typ = 3 Then
                        '1,2,3
                        RList(c).ActX -= RangedPics(typ).Width
                        RList(c).ActY += RangedPics(typ).Height
                    ElseIf typ = 4 Then
                        '4
                        RList(c).ActX -= RangedPics(typ).Width
                    ElseIf typ = 5 Or typ = 6 Or typ = 7 Then
                        '5,6,7
                        RList(c).ActX -= RangedPics(typ).Width
                        RList(c).ActY -= RangedPics(typ).Height
                    ElseIf typ = 8 Then
                        '8
                        RList(c).ActY -= RangedPics(typ).Height
                    ElseIf typ = 9 Or typ = 10 Or typ = 11 Then
                        '9,10,11
                        RList(c).ActX += RangedPics(typ).Width
                        RList(c).ActY -= RangedPics(typ).Height
                    ElseIf typ = 12 Then
                        '12
                        RList(c).ActX += RangedPics(typ).Width
                    ElseIf typ = 13 Or typ = 14 Or typ = 15 Then
                        '13,14,15
                        RList(c).ActX += RangedPics(typ).Width
                        RList(c).ActY += RangedPics(typ).Height
                    End If
                End If

                'check for a hit
                MissileHit(c)

                'check for a out of boundsdead
                If RList(c).ActX < 0 Or RList(c).ActX >= Map.MainTop.Width Or RList(c).ActY < 0 Or RList(c).ActY >= Map.MainTop.Height Then
                    RList(c).MissDead = True
                    DrawRangedBG(c)
                End If
            End If
        Next
    End Function

    'removes any missles in the rangedlist that have hit
    Public Sub ResetRangedList()
        Dim c As Short
        Dim AnyAlive As Boolean

        For c = 0 To RList.Length - 1
            If RList(c).MissDead = False Then
                AnyAlive = True
            End If
        Next

        ' The fresh marker has MissDead False, so it counts as alive on later calls, and the list
        ' is left alone until FireRanged takes its slot.
        If AnyAlive = False Then
            ReDim RList(0)
            RList(0).ActX = -1
        End If
    End Sub

    'draw the ranged
    Public Sub DrawRanged()
        Dim c As Short
        Dim typ As Byte

        For c = 0 To RList.Length - 1
            If RList(c).MissDead = False Then
                'draw the rangedbg
                DrawRangedBG(c)

                'draw the ranged pic
                If RList(c).MissType = 1 Then
                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, RangedPics(RList(c).MissPic).Width, RangedPics(RList(c).MissPic).Height), RangedPics(RList(c).MissPic), RList(c).ActX / Diablo.ResType, RList(c).ActY / Diablo.ResType)
                    'set the rangedbg for redraw
                    RList(c).RBounds.XL = RList(c).ActX
                    RList(c).RBounds.XR = RangedPics(RList(c).MissPic).Width
                    RList(c).RBounds.YT = RList(c).ActY
                    RList(c).RBounds.YB = RangedPics(RList(c).MissPic).Height
                ElseIf RList(c).MissType = 2 Then
                    typ = RList(c).MissPic
                    If RList(c).SpellNum = 2 Then
                        ' A charged bolt's frame is the remainder after removing its packed
                        ' direction.
                        typ = typ Mod ActSpellPics.Length
                    End If

                    ' Wrap indices beyond the spell's frame count: with SpellFrames 10, index 13
                    ' becomes 3.
                    If typ > Spells(RList(c).SpellNum).SpellFrames Then
                        typ = typ Mod Spells(RList(c).SpellNum).SpellFrames
                    End If

                    If RList(c).SpellNum = 10 Then
                        DrawLightning(c)
                    Else
                        Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, ActSpellPics(typ).Width, ActSpellPics(typ).Height), ActSpellPics(typ), RList(c).ActX / Diablo.ResType, RList(c).ActY / Diablo.ResType)
                        'set the rangedbg for redraw
                        RList(c).RBounds.XL = RList(c).ActX
                        RList(c).RBounds.XR = ActSpellPics(typ).Width
                        RList(c).RBounds.YT = RList(c).ActY
                        RList(c).RBounds.YB = ActSpellPics(typ).Height

                        If RList(c).SpellNum = 12 Then
                            'redraw char over the flash spell
                            DrawChar()
                        End If
                    End If
                ElseIf RList(c).MissType = 0 Then

                ElseIf RList(c).MissType = 5 Then
                    ' MissType 5 draws from MonRangedPics2, while type 0 above draws nothing.
                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, MonRangedPics2(RList(c).MissPic).Width, MonRangedPics2(RList(c).MissPic).Height), MonRangedPics2(RList(c).MissPic), RList(c).ActX / Diablo.ResType, RList(c).ActY / Diablo.ResType)
                    'set the rangedbg for redraw
                    RList(c).RBounds.XL = RList(c).ActX
                    RList(c).RBounds.XR = MonRangedPics2(RList(c).MissPic).Width
                    RList(c).RBounds.YT = RList(c).ActY
                    RList(c).RBounds.YB = MonRangedPics2(RList(c).MissPic).Height
                Else
                    ' Monster types 3 and 4, and any other type, fall here.
                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, MonRangedPics(RList(c).MissPic).Width, MonRangedPics(RList(c).MissPic).Height), MonRangedPics(RList(c).MissPic), RList(c).ActX / Diablo.ResType, RList(c).ActY / Diablo.ResType)
                    'set the rangedbg for redraw
                    RList(c).RBounds.XL = RList(c).ActX
                    RList(c).RBounds.XR = MonRangedPics(RList(c).MissPic).Width
                    RList(c).RBounds.YT = RList(c).ActY
                    RList(c).RBounds.YB = MonRangedPics(RList(c).MissPic).Height
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Repaints the area a missile last covered by copying the same rectangle of Map.MainTop back
    ''' in place. Entries never drawn have all four bounds at 0 and are skipped. The copy happens
    ''' only when the area reaches outside Map.RDBounds on some side, where RDBounds' XR and YB are
    ''' right and bottom edges. For example, XL 100 with width 32 ends at 132, past an RDBounds.XR
    ''' of 120, so it is repainted.
    ''' </summary>
    Public Sub DrawRangedBG(ByVal c As Short)
        If Not (RList(c).RBounds.XL = Nothing And RList(c).RBounds.XR = Nothing And RList(c).RBounds.YT = Nothing And RList(c).RBounds.YB = Nothing) Then
            'check to see if the char has redrawn over the overly
            If RList(c).RBounds.XL < Map.RDBounds.XL Or RList(c).RBounds.XL + RList(c).RBounds.XR > Map.RDBounds.XR Or RList(c).RBounds.YT < Map.RDBounds.YT Or RList(c).RBounds.YT + RList(c).RBounds.YB > Map.RDBounds.YB Then
                'char has redrawn over overly or part. so redraw from bg
                Drawing.DiabDrawImagePart(Map.MainTop, RList(c).RBounds.XL, RList(c).RBounds.YT, New Rectangle(RList(c).RBounds.XL, RList(c).RBounds.YT, RList(c).RBounds.XR, RList(c).RBounds.YB))
            End If
        End If
    End Sub

    'check the missile hit
    Public Sub MissileHit(ByVal c As Short)
        If RList(c).MissDead = True Then Exit Sub

        Dim sqtyp, typ As Byte
        typ = RList(c).MissPic

        Dim CellHit As Boolean

        If RList(c).SpellNum = 2 Then
            'the charged bolt's frame within its direction
            typ = typ Mod ActSpellPics.Length
        ElseIf RList(c).SpellNum = 12 Then
            ' Flash damages around itself every step and does not die on a hit; MoveRanged ends it
            ' after its last frame.
            FlashHit(c)
            Exit Sub
        End If

        'hit missles
        Dim dMissleCell As DiaMain.CellLoc

        ' Spells centre on their ActSpellPics frame; every other type, monster missiles included,
        ' centres on the arrow image for MissPic. ClickCell gives a screen cell, and adding
        ' ScrLhsX and ScrTopY below turns it into a map cell.
        If RList(c).MissType = 2 Then
            'spell
            If typ > Spells(RList(c).SpellNum).SpellFrames Then
                typ = typ Mod Spells(RList(c).SpellNum).SpellFrames
            End If
            'get the dmisselcell based upon spell gfx width and height
            dMissleCell = DiaMain.ClickCell(RList(c).ActX + ActSpellPics(typ).Width / 2, RList(c).ActY + ActSpellPics(typ).Height / 2)
        Else
            'arrow
            'get the dmisselcell based upon arrow gfx width and height
            dMissleCell = DiaMain.ClickCell(RList(c).ActX + RangedPics(typ).Width / 2, RList(c).ActY + RangedPics(typ).Height / 2)
        End If


        If RList(c).FiredBy = "c" Then
            'by the player
            If RList(c).MissType = 1 Then
                ' A player arrow passes -1 as the spell; other player shots pass their SpellNum.
                CellHit = Monster.HitMon(GameVars.ScrLhsX + dMissleCell.X, GameVars.ScrTopY + dMissleCell.Y, -1)
            Else
                CellHit = Monster.HitMon(GameVars.ScrLhsX + dMissleCell.X, GameVars.ScrTopY + dMissleCell.Y, RList(c).SpellNum)
            End If
        Else
            'by the monster
            If RList(c).MissType = 1 Or RList(c).MissType = 3 Then
                ' Monster types 1 and 3 pass -1, and an exception from MonHitCharRanged counts as
                ' a miss.
                Try
                    CellHit = Monster.MonHitCharRanged(GameVars.ScrLhsX + dMissleCell.X, GameVars.ScrTopY + dMissleCell.Y, -1, RList(c).FiredBy)
                Catch
                    CellHit = False
                End Try
            Else
                Try
                    CellHit = Monster.MonHitCharRanged(GameVars.ScrLhsX + dMissleCell.X, GameVars.ScrTopY + dMissleCell.Y, RList(c).SpellNum, RList(c).FiredBy)
                Catch
                    CellHit = False
                End Try
            End If
        End If


        'set the hit to this rangedlist
        RList(c).MissDead = CellHit

        'check if the cell is in the correct typ e.g 1=isopenspace
        If RList(c).MissDead = False Then
            ' Backgrounds 1, 3 and 6 to 13 let the missile pass; any other kills it and erases its
            ' image.
            sqtyp = Map.GetMapSquare(GameVars.ScrLhsX + dMissleCell.X, GameVars.ScrTopY + dMissleCell.Y).CellBg

            If sqtyp <> 1 And sqtyp <> 3 And sqtyp <> 6 And sqtyp <> 8 And sqtyp <> 9 And sqtyp <> 12 And sqtyp <> 13 And sqtyp <> 10 And sqtyp <> 11 And sqtyp <> 7 Then
                RList(c).MissDead = True
                DrawRangedBG(c)
            End If
        End If
    End Sub

    'removes the spells from the screen
    Public Sub RemSpells()
        Dim c As Short

        For c = 0 To RList.Length - 1
            If RList(c).MissType = 2 And RList(c).SpellNum <> ActiveSpell Then
                RList(c).MissDead = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a wall across the line of fire. GetMissilePic gives the direction from start to
    ''' target, and lhs and top pick a step perpendicular to it in image widths and heights. Entry c
    ''' is centred on the target, then up to five segments go each way, giving at most 11 entries.
    ''' Example: direction 0 (down) gives lhs 1 and top 0, so with 64-pixel images the segments sit
    ''' at ActX +64 to +320 and -64 to -320 on the same row.
    ''' </summary>
    Public Sub FireWall(ByVal c As Short, ByVal DestX As Short, ByVal DestY As Short)
        Dim typ As Byte
        Dim dMissleCell As DiaMain.CellLoc

        typ = GetMissilePic(c)

        Dim top, lhs As Double

        ' Direction 4 (left) gives a vertical wall of 3/4-height steps, while 2 or 10 and 6 or 14
        ' give the two diagonals.
        If typ = 0 Or typ = 1 Or typ = 15 Or typ = 7 Or typ = 8 Or typ = 9 Then
            lhs = 1
            top = 0
        ElseIf typ = 2 Or typ = 10 Then
            lhs = 1 / 2
            top = 1 / 2
        ElseIf typ = 3 Or typ = 4 Or typ = 5 Or typ = 11 Or typ = 12 Or typ = 13 Then
            lhs = 0
            top = 3 / 4
        ElseIf typ = 6 Or typ = 14 Then
            lhs = 1 / 2
            top = -1 / 2
        End If

        RList(c).MissPic = 0
        RList(c).MissTimer = 0
        ' Centre the first image on the target; later segments are placed from here.
        RList(c).ActX = DestX - ActSpellPics(0).Width / 2
        RList(c).ActY = DestY - ActSpellPics(0).Height / 2

        Dim d As Byte
        For d = 1 To 5
            ' Stops before placing a segment outside Map.MainTop.
            If RList(c).ActX + lhs * d * ActSpellPics(0).Width < 0 Or RList(c).ActX + lhs * d * ActSpellPics(0).Width > Map.MainTop.Width Or RList(c).ActY + top * d * ActSpellPics(0).Height < 0 Or RList(c).ActY + top * d * ActSpellPics(0).Height > Map.MainTop.Height Then
                Exit For
            End If

            dMissleCell = DiaMain.ClickCell(RList(c).ActX + lhs * d * ActSpellPics(0).Width, RList(c).ActY + top * d * ActSpellPics(0).Height)

            ReDim Preserve RList(RList.Length)

            RList(RList.Length - 1).ActX = RList(c).ActX + lhs * d * ActSpellPics(0).Width
            RList(RList.Length - 1).ActY = RList(c).ActY + top * d * ActSpellPics(0).Height
            RList(RList.Length - 1).MissType = 2
            RList(RList.Length - 1).FiredBy = "c"
            RList(RList.Length - 1).MoveSpeed = 1
            RList(RList.Length - 1).MissDead = False
            RList(RList.Length - 1).SpellNum = ActiveSpell
            RList(RList.Length - 1).MissPic = 0

            ' The segment on a cell that WalkCell rejects is still added, and then this side ends.
            If DiabChar.WalkCell(GameVars.ScrLhsX + dMissleCell.X, GameVars.ScrTopY + dMissleCell.Y) = False Then
                Exit For
            End If
        Next

        For d = 1 To 5
            ' Mirrored side: probes a point shifted right by half an image width and ends on
            ' walkability only.
            dMissleCell = DiaMain.ClickCell(RList(c).ActX - lhs * d * ActSpellPics(0).Width + ActSpellPics(0).Width / 2, RList(c).ActY - top * d * ActSpellPics(0).Height)

            ReDim Preserve RList(RList.Length)

            RList(RList.Length - 1).ActX = RList(c).ActX - lhs * d * ActSpellPics(0).Width
            RList(RList.Length - 1).ActY = RList(c).ActY - top * d * ActSpellPics(0).Height
            RList(RList.Length - 1).MissType = 2
            RList(RList.Length - 1).FiredBy = "c"
            RList(RList.Length - 1).MoveSpeed = 1
            RList(RList.Length - 1).MissDead = False
            RList(RList.Length - 1).SpellNum = ActiveSpell
            RList(RList.Length - 1).MissPic = 0

            If DiabChar.WalkCell(GameVars.ScrLhsX + dMissleCell.X, GameVars.ScrTopY + dMissleCell.Y) = False Then
                Exit For
            End If
        Next
    End Sub
    'draw the lightning spell
    Public Sub DrawLightning(ByVal c As Short)
        Dim typ As Byte
        Dim o As Byte

        'x and y mod for the pictures
        Dim StepX, StepY As Double
        Dim hi As Short = Nothing, wi As Short = Nothing

        typ = RList(c).MissPic
        If typ = 0 Then
            StepX = 0
            StepY = -1 / 4
        ElseIf typ = 1 Then
            StepX = 1 / 4
            StepY = -1 / 4
        ElseIf typ = 2 Then
            StepX = 1 / 2
            StepY = -1 / 4
        ElseIf typ = 3 Then
            StepX = 1 / 2
            StepY = -1 / 8
        ElseIf typ = 4 Then
            StepX = 1 / 2
            StepY = 0
        ElseIf typ = 5 Then
            StepX = 1 / 2
            StepY = 1 / 8
        ElseIf typ = 6 Then
            StepX = 1 / 2
            StepY = 1 / 4
        ElseIf typ = 7 Then
            StepX = 1 / 4
            StepY = 1 / 4
        ElseIf typ = 8 Then
            StepX = 0
            StepY = 1 / 4
        ElseIf typ = 9 Then
            StepX = -1 / 4
            StepY = 1 / 4
        ElseIf typ = 10 Then
            StepX = -1 / 2
            StepY = 1 / 4
        ElseIf typ = 11 Then
            StepX = -1 / 2
            StepY = 1 / 8
        ElseIf typ = 12 Then
            StepX = -1 / 2
            StepY = 0
        ElseIf typ = 13 Then
            StepX = -1 / 2
            StepY = -1 / 8
        ElseIf typ = 14 Then
            StepX = -1 / 2
            StepY = -1 / 4
        ElseIf typ = 15 Then
            StepX = -1 / 4
            StepY = -1 / 4
        End If

        ' The direction was read before this wrap, so the step still follows MissPic when the
        ' image index wraps.
        If typ > Spells(RList(c).SpellNum).SpellFrames Then
            typ = typ Mod Spells(RList(c).SpellNum).SpellFrames
        End If

        hi = ActSpellPics(typ).Height
        wi = ActSpellPics(typ).Width

        ' Capping the entry itself keeps later draws at five copies.
        If RList(c).MissTimer > 4 Then RList(c).MissTimer = 4

        For o = 0 To RList(c).MissTimer
            Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, wi, hi), ActSpellPics(typ), (RList(c).ActX + o * StepX * wi) / Diablo.ResType, (RList(c).ActY + o * StepY * hi) / Diablo.ResType)
        Next

        'set the rangedbg for redraw
        If StepX <= 0 Then
            RList(c).RBounds.XL = RList(c).ActX + StepX * wi * 4
        Else
            RList(c).RBounds.XL = RList(c).ActX
        End If
        RList(c).RBounds.XR = wi + Math.Abs(StepX * wi * 4)
        If StepY <= 0 Then
            RList(c).RBounds.YT = RList(c).ActY + StepY * hi * 4
        Else
            RList(c).RBounds.YT = RList(c).ActY
        End If
        RList(c).RBounds.YB = hi + Math.Abs(StepY * hi * 4)
    End Sub

    'flash the monsters arround you
    Public Sub FlashHit(ByVal c As Short)
        Dim dMissleCell As DiaMain.CellLoc
        dMissleCell = DiaMain.ClickCell(RList(c).ActX + ActSpellPics(0).Width / 2, RList(c).ActY + ActSpellPics(0).Height / 2)

        Monster.HitMon(GameVars.ScrLhsX + dMissleCell.X, GameVars.ScrTopY + dMissleCell.Y, 12)
        Monster.HitMon(GameVars.ScrLhsX + dMissleCell.X + 1, GameVars.ScrTopY + dMissleCell.Y - 1, 12)
        Monster.HitMon(GameVars.ScrLhsX + dMissleCell.X + 1, GameVars.ScrTopY + dMissleCell.Y, 12)
        Monster.HitMon(GameVars.ScrLhsX + dMissleCell.X + 1, GameVars.ScrTopY + dMissleCell.Y + 1, 12)
        Monster.HitMon(GameVars.ScrLhsX + dMissleCell.X - 1, GameVars.ScrTopY + dMissleCell.Y - 1, 12)
        Monster.HitMon(GameVars.ScrLhsX + dMissleCell.X - 1, GameVars.ScrTopY + dMissleCell.Y, 12)
        Monster.HitMon(GameVars.ScrLhsX + dMissleCell.X - 1, GameVars.ScrTopY + dMissleCell.Y + 1, 12)
        Monster.HitMon(GameVars.ScrLhsX + dMissleCell.X, GameVars.ScrTopY + dMissleCell.Y + 1, 12)
        Monster.HitMon(GameVars.ScrLhsX + dMissleCell.X, GameVars.ScrTopY + dMissleCell.Y - 1, 12)
    End Sub

    'stone curse
    Public Sub StoneCurse(ByVal c As Short)
        RList(c).MissDead = True
        Dim Target As DiaMain.CellLoc
        'get the monster at the destx and the desty
        Target = DiaMain.ClickCell(RList(c).DestX, RList(c).DestY)

        Dim ofsX, ofsY, mX, mY As Short

        If Map.GetMapSquare(GameVars.ScrLhsX + Target.X, GameVars.ScrTopY + Target.Y).HasMonster Then
            mX = Target.X
            mY = Target.Y
        Else
            'get the ofset
            If GameVars.CharX < RList(c).DestX Then
                ofsX = -1
            ElseIf GameVars.CharX > RList(c).DestX Then
                ofsX = 1
            Else
                ofsX = 0
            End If
            If GameVars.CharY < RList(c).DestY Then
                ofsY = -1
            ElseIf GameVars.CharY > RList(c).DestY Then
                ofsY = 1
            Else
                ofsY = 0
            End If

            If Map.GetMapSquare(GameVars.ScrLhsX + Target.X + ofsX, GameVars.ScrTopY + Target.Y + ofsY).HasMonster Then
                mX = Target.X + ofsX
                mY = Target.Y + ofsY
            ElseIf Map.GetMapSquare(GameVars.ScrLhsX + Target.X + 1, GameVars.ScrTopY + Target.Y + 1).HasMonster Then
                mX = Target.X + 1
                mY = Target.Y + 1
            ElseIf Map.GetMapSquare(GameVars.ScrLhsX + Target.X + 1, GameVars.ScrTopY + Target.Y).HasMonster Then
                mX = Target.X + 1
                mY = Target.Y
            ElseIf Map.GetMapSquare(GameVars.ScrLhsX + Target.X + 1, GameVars.ScrTopY + Target.Y - 1).HasMonster Then
                mX = Target.X + 1
                mY = Target.Y - 1
            ElseIf Map.GetMapSquare(GameVars.ScrLhsX + Target.X - 1, GameVars.ScrTopY + Target.Y + 1).HasMonster Then
                mX = Target.X - 1
                mY = Target.Y + 1
            ElseIf Map.GetMapSquare(GameVars.ScrLhsX + Target.X - 1, GameVars.ScrTopY + Target.Y).HasMonster Then
                mX = Target.X - 1
                mY = Target.Y
            ElseIf Map.GetMapSquare(GameVars.ScrLhsX + Target.X - 1, GameVars.ScrTopY + Target.Y - 1).HasMonster Then
                mX = Target.X - 1
                mY = Target.Y - 1
            ElseIf Map.GetMapSquare(GameVars.ScrLhsX + Target.X, GameVars.ScrTopY + Target.Y + 1).HasMonster Then
                mX = Target.X
                mY = Target.Y + 1
            ElseIf Map.GetMapSquare(GameVars.ScrLhsX + Target.X, GameVars.ScrTopY + Target.Y - 1).HasMonster Then
                mX = Target.X
                mY = Target.Y - 1
            Else
                ' Short.MinValue in both coordinates marks that no monster was found.
                mX = Short.MinValue
                mY = Short.MinValue
            End If
        End If

        'no monster was found at or around the target cell
        If mX = Short.MinValue And mY = Short.MinValue Then Exit Sub

        ' Cell coordinates become map coordinates again before the monster lookup.
        Monster.StoneMon(Monster.FindMonsterScr(GameVars.ScrLhsX + mX, GameVars.ScrTopY + mY))
    End Sub
End Module
