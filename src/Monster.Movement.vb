' Draws monster corpses, picks the animation frame for each living monster, steers a monster
' toward the player one cell at a time, works out a walking monster's pixel offset between cells,
' and settles the player's weapon or spell hits on monsters. All of it reads the shared MonList
' array of monster records and the Mon1, Mon2 and MonU type records. It also reads MonScrList,
' whose used entries end at the first MonNo of -1. GetMonMoveDir sets a monster's Facing,
' ChangeMonCell moves it one cell along that Facing while its action is MonPrepare, and GetMonPic
' and MonMoveOffset use Facing and MonActCounter to draw it. HitMon changes HP, action and
' position in MonList and can replace a MonScrList entry.
Partial Public Module Monster

#Region "Monster graphics"
    ''' <summary>
    ''' Draws the last death frame of each corpse on map cell (x, y). HasCorpse 1 draws the Mon1
    ''' corpse, 2 draws the Mon2 corpse, and 3 draws both, Mon1 first.
    ''' </summary>
    Public Sub DrawDeadMonsters(ByVal TopGr As Graphics, ByVal x As Short, ByVal y As Short)
        Dim xx As Short, yy As Short, CorpseNo As Short
        Dim DeadMonFrame As Byte
        ' Any other HasCorpse value matches neither block below, so nothing is drawn.
        CorpseNo = Map.GetMapSquare(CSByte(x), CSByte(y)).HasCorpse
        If CorpseNo = 1 Or CorpseNo = 3 Then
            ' Isometric projection relative to the screen origin: xx = (dy + dx - 1) * wid / 2 and
            ' yy = (dy - dx - 1) * hei / 2. For example, a cell 2 columns right of ScrLhsX and 3
            ' rows below ScrTopY gives xx = 4 * wid / 2 and yy = 0.
            xx = CShort((y - DiaMain.GameVars.ScrTopY + (x - DiaMain.GameVars.ScrLhsX) - 1) * (Diablo.wid / 2))
            yy = CShort((y - DiaMain.GameVars.ScrTopY - (x - DiaMain.GameVars.ScrLhsX) - 1) * (Diablo.hei / 2))
            'Draw monster 1 dead
            DeadMonFrame = CByte(Mon1.MonDeath.Count - 1)
            ' Lifts the sprite by its height beyond one cell, so a frame taller than hei still has
            ' its bottom edge on the cell's bottom edge.
            yy = CShort(yy - (Mon1.MonDeath.Item(DeadMonFrame).Height - Diablo.hei))
            ' Clips a frame that would run past the bottom of MainTop. For example, a 100-pixel
            ' frame at yy 450 on a 500-pixel surface overflows by 50, so only its top 50 rows are
            ' drawn.
            If yy + Mon1.MonDeath.Item(DeadMonFrame).Height > Map.MainTop.Height Then
                ' Positions are computed at base resolution and divided by ResType only when
                ' drawing.
                DrawOverlay(TopGr, New Rectangle(0, 0, Mon1.MonDeath.Item(DeadMonFrame).Width, Mon1.MonDeath.Item(DeadMonFrame).Height - (yy + Mon1.MonDeath.Item(DeadMonFrame).Height - Map.MainTop.Height)), Mon1.MonDeath.Item(DeadMonFrame), CShort(xx / Diablo.ResType), CShort(yy / Diablo.ResType))
            Else
                DrawOverlay(TopGr, New Rectangle(0, 0, Mon1.MonDeath.Item(DeadMonFrame).Width, Mon1.MonDeath.Item(DeadMonFrame).Height), Mon1.MonDeath.Item(DeadMonFrame), CShort(xx / Diablo.ResType), CShort(yy / Diablo.ResType))
            End If
        End If
        If CorpseNo = 2 Or CorpseNo = 3 Then
            ' Same projection and clipping as the Mon1 block, using the Mon2 death frames.
            xx = CShort((y - DiaMain.GameVars.ScrTopY + (x - DiaMain.GameVars.ScrLhsX) - 1) * (Diablo.wid / 2))
            yy = CShort((y - DiaMain.GameVars.ScrTopY - (x - DiaMain.GameVars.ScrLhsX) - 1) * (Diablo.hei / 2))
            'Draw monster 2 dead
            DeadMonFrame = CByte(Mon2.MonDeath.Count - 1)
            yy = CShort(yy - (Mon2.MonDeath.Item(DeadMonFrame).Height - Diablo.hei))
            If yy + Mon2.MonDeath.Item(DeadMonFrame).Height > Map.MainTop.Height Then
                DrawOverlay(TopGr, New Rectangle(0, 0, Mon2.MonDeath.Item(DeadMonFrame).Width, Mon2.MonDeath.Item(DeadMonFrame).Height - (yy + Mon2.MonDeath.Item(DeadMonFrame).Height - Map.MainTop.Height)), Mon2.MonDeath.Item(DeadMonFrame), CShort(xx / Diablo.ResType), CShort(yy / Diablo.ResType))
            Else
                DrawOverlay(TopGr, New Rectangle(0, 0, Mon2.MonDeath.Item(DeadMonFrame).Width, Mon2.MonDeath.Item(DeadMonFrame).Height), Mon2.MonDeath.Item(DeadMonFrame), CShort(xx / Diablo.ResType), CShort(yy / Diablo.ResType))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the MonList index of the first monster in MonScrList order that stands on (X, Y) and
    ''' is not MonDead. Mo starts at 0, so 0 is also returned when no entry matches.
    ''' </summary>
    Public Function FindMonsterScr(ByVal X As Byte, ByVal Y As Byte) As Byte
        Dim i As Byte, m As SByte
        Dim Mo As Byte
        For i = 0 To MonScrList.Count - 1
            m = MonScrList.Item(i).MonNo
            ' A MonNo of -1 marks the end of the used entries.
            If m = -1 Then Exit For
            If MonList(m).X = X And MonList(m).Y = Y And Not MonList(m).MonDead Then
                Mo = CByte(m)
                Exit For
            End If
        Next
        Return Mo
    End Function
    ''' <summary>
    ''' Turns a monster's action, facing and counter into a frame index for its type's sprite set.
    ''' MonType 1 and 3 read Mon1, and every other type reads Mon2. Each facing owns a block of
    ''' MWalkFrames / 8 / FrameSkip frames. For example, 64 walk frames with FrameSkip 2 and facing
    ''' 3 start at frame 3 * 8 / 2 = 12.
    ''' </summary>
    Public Function GetMonPic(ByVal Monster As Byte) As Byte
        'Generic function to find which monster to draw a frame for
        If MonList(Monster).MonType = 1 Or MonList(Monster).MonType = 3 Then
            'This monster is type one, so base draw on info from Mon1
            If MonList(Monster).MonAction = 1 Then
                ' Action 1 shows only the first frame of the facing's block, with no counter
                ' added.
                Return CByte(MonList(Monster).Facing * (Mon1.MWalkFrames / 8) / Diablo.FrameSkip)
            ElseIf MonList(Monster).MonAction = DiaMain.GameConsts.MonPrepare Or MonList(Monster).MonAction = 5 Then
                ' Only the block start is divided by FrameSkip. MonActCounter is added as it
                ' stands, so it must already count skipped frames.
                Return CByte(MonList(Monster).MonActCounter + MonList(Monster).Facing * (Mon1.MWalkFrames / 8) / Diablo.FrameSkip)
            ElseIf MonList(Monster).MonAction = 3 Then
                ' Action 3 indexes the attack strip, whose blocks are MAttFrames / 8 long.
                Return CByte(MonList(Monster).MonActCounter + MonList(Monster).Facing * (Mon1.MAttFrames / 8) / Diablo.FrameSkip)
            ElseIf MonList(Monster).MonAction = DiaMain.GameConsts.MonHitTaken Then
                ' The hit strip holds two halves rather than eight blocks. Facings 3 to 6 use the
                ' second half and 0, 1, 2 and 7 use the first. A facing outside 0 to 7 matches no
                ' case and returns 0.
                Select Case MonList(Monster).Facing
                    Case 0 : Return MonList(Monster).MonActCounter
                    Case 1 : Return MonList(Monster).MonActCounter
                    Case 2 : Return MonList(Monster).MonActCounter
                    Case 3 : Return CByte(Mon1.MHitFrames / 2 / Diablo.FrameSkip + MonList(Monster).MonActCounter)
                    Case 4 : Return CByte(Mon1.MHitFrames / 2 / Diablo.FrameSkip + MonList(Monster).MonActCounter)
                    Case 5 : Return CByte(Mon1.MHitFrames / 2 / Diablo.FrameSkip + MonList(Monster).MonActCounter)
                    Case 6 : Return CByte(Mon1.MHitFrames / 2 / Diablo.FrameSkip + MonList(Monster).MonActCounter)
                    Case 7 : Return MonList(Monster).MonActCounter
                End Select
            Else
                ' Every other action, death included, uses the counter directly with no per-facing
                ' block.
                Return MonList(Monster).MonActCounter
            End If
        Else
            'Monster is type two, (mostly Mage)
            If MonList(Monster).MonAction = 1 Then
                Return CByte(MonList(Monster).Facing * (Mon2.MWalkFrames / 8) / Diablo.FrameSkip)
            ElseIf MonList(Monster).MonAction = DiaMain.GameConsts.MonPrepare Or MonList(Monster).MonAction = 5 Then
                Return CByte(MonList(Monster).MonActCounter + MonList(Monster).Facing * (Mon2.MWalkFrames / 8) / Diablo.FrameSkip)
            ElseIf MonList(Monster).MonAction = 3 Then
                Return CByte(MonList(Monster).MonActCounter + MonList(Monster).Facing * (Mon2.MAttFrames / 8) / Diablo.FrameSkip)
            ElseIf MonList(Monster).MonAction = DiaMain.GameConsts.MonHitTaken Then
                Select Case MonList(Monster).Facing
                    Case 0 : Return MonList(Monster).MonActCounter
                    Case 1 : Return MonList(Monster).MonActCounter
                    Case 2 : Return MonList(Monster).MonActCounter
                    Case 3 : Return CByte(Mon2.MHitFrames / 2 / Diablo.FrameSkip + MonList(Monster).MonActCounter)
                    Case 4 : Return CByte(Mon2.MHitFrames / 2 / Diablo.FrameSkip + MonList(Monster).MonActCounter)
                    Case 5 : Return CByte(Mon2.MHitFrames / 2 / Diablo.FrameSkip + MonList(Monster).MonActCounter)
                    Case 6 : Return CByte(Mon2.MHitFrames / 2 / Diablo.FrameSkip + MonList(Monster).MonActCounter)
                    Case 7 : Return MonList(Monster).MonActCounter
                End Select
            Else
                Return MonList(Monster).MonActCounter
            End If
        End If
    End Function
#End Region


#Region "Monster movement"
    ''' <summary>
    ''' Aims the monster at the player's map cell (screen origin plus CharX/CharY) and sets Facing
    ''' for a one-cell step. It returns the updated monster, so callers must store the result. Each
    ''' axis step is the sign of the remaining distance.
    ''' </summary>
    Public Function GetMonMoveDir(ByVal Monster As Mon_Individual) As Mon_Individual
        Monster.DestX = CSByte(DiaMain.GameVars.ScrLhsX + DiaMain.GameVars.CharX)
        Monster.DestY = CSByte(DiaMain.GameVars.ScrTopY + DiaMain.GameVars.CharY)

        Dim dX, dY As SByte
        If Monster.X > Monster.DestX Then
            dX = -1
        ElseIf Monster.X < Monster.DestX Then
            dX = 1
        Else
            dX = 0
        End If

        If Monster.Y > Monster.DestY Then
            dY = -1
        ElseIf Monster.Y < Monster.DestY Then
            dY = 1
        Else
            dY = 0
        End If
        ' When the direct cell is blocked, a diagonal wish tries its two straight parts first,
        ' then the two diagonals beside it. A straight wish tries the two diagonals beside it. The
        ' first walkable cell wins, and if none is walkable the monster stays put.
        If Not WalkCell(CSByte(Monster.X + dX), CSByte(Monster.Y + dY)) Then
            'If we couldn't walk into the cell we wanted, try the other cells
            'If New Destination is SW
            If dX = -1 And dY = 1 Then
                If WalkCell(CSByte(Monster.X - 1), Monster.Y) Then
                    dY = 0
                ElseIf WalkCell(Monster.X, CSByte(Monster.Y + 1)) Then
                    dX = 0
                ElseIf WalkCell(CSByte(Monster.X - 1), CSByte(Monster.Y - 1)) Then
                    dY = -1
                ElseIf WalkCell(CSByte(Monster.X + 1), CSByte(Monster.Y + 1)) Then
                    dX = +1
                Else
                    dX = 0 : dY = 0
                End If

            ElseIf dX = -1 And dY = 0 Then
                If WalkCell(CSByte(Monster.X - 1), CSByte(Monster.Y + 1)) Then
                    dY = +1
                ElseIf WalkCell(CSByte(Monster.X - 1), CSByte(Monster.Y - 1)) Then
                    dY = -1
                Else
                    dX = 0 : dY = 0
                End If

            ElseIf dX = -1 And dY = -1 Then
                If WalkCell(CSByte(Monster.X - 1), Monster.Y) Then
                    dY = 0
                ElseIf WalkCell(Monster.X, CSByte(Monster.Y - 1)) Then
                    dX = 0
                ElseIf WalkCell(CSByte(Monster.X - 1), CSByte(Monster.Y + 1)) Then
                    dY = +1
                ElseIf WalkCell(CSByte(Monster.X + 1), CSByte(Monster.Y - 1)) Then
                    dX = +1
                Else
                    dX = 0 : dY = 0
                End If

            ElseIf dX = 0 And dY = -1 Then
                If WalkCell(CSByte(Monster.X + 1), CSByte(Monster.Y - 1)) Then
                    dX = +1
                ElseIf WalkCell(CSByte(Monster.X - 1), CSByte(Monster.Y - 1)) Then
                    dX = -1
                Else
                    dX = 0 : dY = 0
                End If
            ElseIf dX = 1 And dY = -1 Then
                If WalkCell(CSByte(Monster.X + 1), Monster.Y) Then
                    dY = 0
                ElseIf WalkCell(Monster.X, CSByte(Monster.Y - 1)) Then
                    dX = 0
                ElseIf WalkCell(CSByte(Monster.X + 1), CSByte(Monster.Y + 1)) Then
                    dY = +1
                ElseIf WalkCell(CSByte(Monster.X - 1), CSByte(Monster.Y - 1)) Then
                    dX = -1
                Else
                    dX = 0 : dY = 0
                End If

            ElseIf dX = 1 And dY = 0 Then
                If WalkCell(CSByte(Monster.X + 1), CSByte(Monster.Y + 1)) Then
                    dY = +1
                ElseIf WalkCell(CSByte(Monster.X + 1), CSByte(Monster.Y - 1)) Then
                    dY = -1
                Else
                    dX = 0 : dY = 0
                End If

            ElseIf dX = 1 And dY = 1 Then
                If WalkCell(CSByte(Monster.X + 1), Monster.Y) Then
                    dY = 0
                ElseIf WalkCell(Monster.X, CSByte(Monster.Y + 1)) Then
                    dX = 0
                ElseIf WalkCell(CSByte(Monster.X + 1), CSByte(Monster.Y - 1)) Then
                    dY = -1
                ElseIf WalkCell(CSByte(Monster.X - 1), CSByte(Monster.Y + 1)) Then
                    dX = -1
                Else
                    dX = 0 : dY = 0
                End If

            ElseIf dX = 0 And dY = 1 Then
                If WalkCell(CSByte(Monster.X + 1), CSByte(Monster.Y + 1)) Then
                    dX = +1
                ElseIf WalkCell(CSByte(Monster.X - 1), CSByte(Monster.Y + 1)) Then
                    dX = -1
                Else
                    dX = 0 : dY = 0
                End If
            End If
        End If


        ' dX and dY are both 0 when the monster is on the target or every fallback was blocked.
        ' Facing is then left as it was, and action 1 makes GetMonPic show the standing frame.
        If dX = 0 And dY = 0 Then
            'Already there
            Monster.DestX = Monster.X
            Monster.DestY = Monster.Y
            Monster.MonAction = 1

        ElseIf dX = -1 And dY = 1 Then
            Monster.Facing = DiaMain.GameConsts.FaceSW
        ElseIf dX = -1 And dY = 0 Then
            Monster.Facing = DiaMain.GameConsts.FaceW
        ElseIf dX = -1 And dY = -1 Then
            Monster.Facing = DiaMain.GameConsts.FaceNW
        ElseIf dX = 0 And dY = -1 Then
            Monster.Facing = DiaMain.GameConsts.FaceN
        ElseIf dX = 1 And dY = -1 Then
            Monster.Facing = DiaMain.GameConsts.FaceNE
        ElseIf dX = 1 And dY = 0 Then
            Monster.Facing = DiaMain.GameConsts.FaceE
        ElseIf dX = 1 And dY = 1 Then
            Monster.Facing = DiaMain.GameConsts.FaceSE
        ElseIf dX = 0 And dY = 1 Then
            Monster.Facing = DiaMain.GameConsts.FaceS
        End If
        Return Monster
    End Function
    ''' <summary>
    ''' Only acts while MonAction is MonPrepare. It then moves the monster one cell along Facing and
    ''' moves the HasMonster flag with it. When MonCheckValid rejects the target, the early exit
    ''' returns the value saved on entry, so X and Y are unchanged.
    ''' </summary>
    Public Function ChangeMonCell(ByVal Monster As Mon_Individual) As Mon_Individual
        ChangeMonCell = Monster
        'Sub to change the monster x,y if it is moving and if we have movement to new cell
        'Used for MonMove and screen moving Monsters

        UpdateHasMonster()
        If Monster.MonAction = DiaMain.GameConsts.MonPrepare Then
            'Set Monsters X,Y to the destination if the monster is about to move next cycle
            Map.MapList(Monster.X, Monster.Y).HasMonster = False
            If Monster.Facing = DiaMain.GameConsts.FaceSW Then
                If Not Map.MonCheckValid(CSByte(Monster.X - 1), CSByte(Monster.Y + 1)) Then
                    Exit Function
                Else
                    Monster.X -= 1 : Monster.Y += 1
                End If

            ElseIf Monster.Facing = DiaMain.GameConsts.FaceW Then
                If Not Map.MonCheckValid(CSByte(Monster.X - 1), Monster.Y) Then
                    Exit Function
                Else
                    Monster.X -= 1
                End If

            ElseIf Monster.Facing = DiaMain.GameConsts.FaceNW Then
                If Not Map.MonCheckValid(CSByte(Monster.X - 1), CSByte(Monster.Y - 1)) Then
                    Exit Function
                Else
                    Monster.X -= 1 : Monster.Y -= 1
                End If

            ElseIf Monster.Facing = DiaMain.GameConsts.FaceN Then
                If Not Map.MonCheckValid(Monster.X, CSByte(Monster.Y - 1)) Then
                    Exit Function
                Else
                    Monster.Y -= 1
                End If

            ElseIf Monster.Facing = DiaMain.GameConsts.FaceNE Then
                If Not Map.MonCheckValid(CSByte(Monster.X + 1), CSByte(Monster.Y - 1)) Then
                    Exit Function
                Else
                    Monster.X += 1 : Monster.Y -= 1
                End If

            ElseIf Monster.Facing = DiaMain.GameConsts.FaceE Then
                If Not Map.MonCheckValid(CSByte(Monster.X + 1), Monster.Y) Then
                    Exit Function
                Else
                    Monster.X += 1
                End If

            ElseIf Monster.Facing = DiaMain.GameConsts.FaceSE Then
                If Not Map.MonCheckValid(CSByte(Monster.X + 1), CSByte(Monster.Y + 1)) Then
                    Exit Function
                Else
                    Monster.X += 1 : Monster.Y += 1
                End If

            ElseIf Monster.Facing = DiaMain.GameConsts.FaceS Then
                If Not Map.MonCheckValid(Monster.X, CSByte(Monster.Y + 1)) Then
                    Exit Function
                Else
                    Monster.Y += 1
                End If
            End If

            ' A Facing that matches none of the eight branches re-flags the same cell.
            Map.MapList(Monster.X, Monster.Y).HasMonster = True
        End If
        ChangeMonCell = Monster
    End Function

    ''' <summary>
    ''' Pixel offset of a walking monster (action 2) from its cell. DirType "x" gives the horizontal
    ''' offset and any other string the vertical one. Offsets are 0 when the monster is not walking
    ''' or LevelNo is 0.
    ''' </summary>
    Public Function MonMoveOffset(ByVal DirType As String, ByVal Monster As Mon_Individual) As Short

        Dim Adj As Byte, DivideNo As Short
        If Monster.MonAction <> 2 Then
            Return 0
        End If
        If DiaMain.GameVars.LevelNo = 0 Then
            Return 0
        End If
        If Monster.MonType = 1 Or Monster.MonType = 3 Then
            'All normal monsters
            DivideNo = CShort(Mon1.MWalkFrames / 8 / Diablo.FrameSkip)

        Else
            'Skeletal mage data change
            If Mon2.MonFolder = "Mage" Then
                'Mage is weird - even though walk frames = 16, only has first frame of 9 on image
                DivideNo = 1
            Else
                DivideNo = CShort(Mon2.MWalkFrames / 8 / Diablo.FrameSkip)
            End If
        End If

        Dim walkcnt As Short 'walk counter
        ' With DivideNo 8, counters 0 to 7 give walkcnt 0, -1, -2, -3, 3, 2, 1, 0. The sign flips
        ' halfway through the step, and the offset shrinks back to 0 at its end.
        If Monster.MonActCounter < DivideNo / 2 Then
            walkcnt = CShort(Monster.MonActCounter * -1) 'First half of counter, do negative x/yoffset values (away from square we were on)
        Else
            walkcnt = CShort(DivideNo - 1 - Monster.MonActCounter)  ' get the value of monsterstep on a positive scale (1 less than divideno)
        End If

        ' A DivideNo of 0 would divide by zero in the offsets below, so the offset is 0 instead.
        If DivideNo = 0 Then Return 0
        If DirType = "x" Then
            ' Adj is half a cell in pixels. Straight moves step Adj / DivideNo per count. The
            ' diagonal that moves along this axis steps twice as fast, and the other diagonal does
            ' not move on it. For example, with an Adj of 32 and a DivideNo of 8, NW at walkcnt -3
            ' gives 32 / 4 * -3 = -24.
            Adj = CByte(Diablo.wid / 2)
            If Monster.Facing = DiaMain.GameConsts.FaceSW Then
                MonMoveOffset = 0
            ElseIf Monster.Facing = DiaMain.GameConsts.FaceW Then
                MonMoveOffset = CShort((Adj / DivideNo) * walkcnt)
            ElseIf Monster.Facing = DiaMain.GameConsts.FaceNW Then
                MonMoveOffset = CShort((Adj / (DivideNo / 2)) * walkcnt)
            ElseIf Monster.Facing = DiaMain.GameConsts.FaceN Then
                MonMoveOffset = CShort((Adj / DivideNo) * walkcnt)
            ElseIf Monster.Facing = DiaMain.GameConsts.FaceNE Then
                MonMoveOffset = 0
            ElseIf Monster.Facing = DiaMain.GameConsts.FaceE Then
                MonMoveOffset = CShort((Adj / DivideNo) * walkcnt * -1)
            ElseIf Monster.Facing = DiaMain.GameConsts.FaceSE Then
                MonMoveOffset = CShort((Adj / (DivideNo / 2)) * walkcnt * -1)
            ElseIf Monster.Facing = DiaMain.GameConsts.FaceS Then
                MonMoveOffset = CShort((Adj / DivideNo) * walkcnt * -1)
            End If
        Else
            ' Same scheme for the vertical axis, with Adj taken from hei. SW and NE move fastest
            ' here, and NW and SE do not move at all.
            Adj = CByte(Diablo.hei / 2)
            If Monster.Facing = DiaMain.GameConsts.FaceSW Then
                MonMoveOffset = CShort((Adj / (DivideNo / 2)) * walkcnt * -1)

            ElseIf Monster.Facing = DiaMain.GameConsts.FaceW Then
                MonMoveOffset = CShort((Adj / DivideNo) * walkcnt * -1)

            ElseIf Monster.Facing = DiaMain.GameConsts.FaceNW Then
                MonMoveOffset = 0

            ElseIf Monster.Facing = DiaMain.GameConsts.FaceN Then
                MonMoveOffset = CShort((Adj / DivideNo) * walkcnt)

            ElseIf Monster.Facing = DiaMain.GameConsts.FaceNE Then
                MonMoveOffset = CShort((Adj / (DivideNo / 2)) * walkcnt)

            ElseIf Monster.Facing = DiaMain.GameConsts.FaceE Then
                MonMoveOffset = CShort((Adj / DivideNo) * walkcnt)

            ElseIf Monster.Facing = DiaMain.GameConsts.FaceSE Then
                MonMoveOffset = 0

            ElseIf Monster.Facing = DiaMain.GameConsts.FaceS Then
                MonMoveOffset = CShort((Adj / DivideNo) * walkcnt * -1)
            End If
        End If

        'Cap the moveoffset to ensure monster doesn't go into the other cell
        If Monster.Facing = DiaMain.GameConsts.FaceW Or Monster.Facing = DiaMain.GameConsts.FaceN Or Monster.Facing = DiaMain.GameConsts.FaceE Or Monster.Facing = DiaMain.GameConsts.FaceS Then
            If MonMoveOffset > Adj / 2 Then MonMoveOffset = CShort(Adj / 2)
            If MonMoveOffset < Adj / 2 * -1 Then MonMoveOffset = CShort(Adj / 2 * -1)
        Else
            If MonMoveOffset > Adj Then MonMoveOffset = Adj
            If MonMoveOffset < (Adj * -1) Then MonMoveOffset = CShort(Adj * -1)
        End If
    End Function
#End Region


    ''' <summary>
    ''' SpellOrWeap -1 means a weapon attack, and any other value is a spell number. Returns True
    ''' only when the attack lands. X and Y may lie off the map, where a missile that flew past its
    ''' edge is: no monster is there.
    ''' </summary>
    Public Function HitMon(ByVal X As Short, ByVal Y As Short, ByVal SpellOrWeap As SByte) As Boolean
        Dim Dam As Short, AC As Short
        Dim Mo As SByte
        Dim Hit As Boolean = False
        Dim BonusToHit As Byte = 0
        ' The early exits below return HitMon as it stands. The Mage jump's exits come after a
        ' landed hit, so they still return True.
        HitMon = False
        Dim I As Byte
        Dim MonLev As Byte
        Dim rand As New Random
        ' A MonScrList with no entries has no monster to hit, so the attack misses.
        If MonScrList.Count = 0 Then
            'No monsters to hit
            Return HitMon
        End If
        'Locate monster in mon list known to be there and not dead
        For I = 0 To MonScrList.Count - 1
            Mo = MonScrList.Item(I).MonNo
            If Mo = -1 Then
                Return HitMon
            End If

            ' Mo keeps the last index read, so it is only valid when Hit is True.
            If MonList(Mo).X = X And MonList(Mo).Y = Y Then
                If Not MonList(Mo).MonDead And MonList(Mo).MonAction <> DiaMain.GameConsts.MonDeath Then
                    Hit = True
                    Exit For
                End If
            End If
        Next

        If Hit Then

            ' AC and level come from the type record. MonType 1 uses Mon1, 2 uses Mon2, and any
            ' other type uses MonU.
            If MonList(Mo).MonType = 1 Then
                AC = Mon1.AC
                MonLev = CByte(Mon1.MonLevel)
            ElseIf MonList(Mo).MonType = 2 Then
                AC = Mon2.AC
                MonLev = CByte(Mon2.MonLevel)
            Else
                AC = MonU.AC
                MonLev = CByte(MonU.MonLevel)
            End If

            'Add Bonus to hit for type of char
            If DiabChar.CharVar.CharPrefix = "r" Then
                If DiabChar.CharVar.IsRanged And SpellOrWeap = -1 Then BonusToHit = 20
            ElseIf DiabChar.CharVar.CharPrefix = "w" Then
                If DiabChar.CharVar.IsRanged And SpellOrWeap = -1 Then
                    BonusToHit = 10
                Else
                    BonusToHit = 20
                End If
            ElseIf DiabChar.CharVar.CharPrefix = "s" Then
                If SpellOrWeap <> -1 Then BonusToHit = 20
            End If

            If SpellOrWeap = -1 Then
                ' Hit chance in percent is 50 + Dex / 2 + Level - AC + bonus. For example, Dex 30,
                ' level 5, AC 10 and bonus 20 give a roll of 1 to 100 needing 80 or less.
                If rand.Next(1, 101) <= 50 + DiabChar.CharVar.CurrDex / 2 + DiabChar.CharVar.Level - AC + BonusToHit Then
                    'Display wav files
                    If MonList(Mo).MonType = 1 Or MonList(Mo).MonType = 3 Then
                        ' rand.Next(1, 3) yields 1 or 2, picking one of two hit sounds.
                        DiaMain.SoundPlay(Mon1.MonFolder & "\" & "h" & rand.Next(1, 3) & ".wav")
                    Else
                        DiaMain.SoundPlay(Mon2.MonFolder & "\" & "h" & rand.Next(1, 3) & ".wav")
                    End If
                    ' The upper bound of Random.Next is exclusive, hence the +1 that makes MaxDam
                    ' reachable.
                    Dam = CShort(rand.Next(DiabChar.CharVar.MinDam, DiabChar.CharVar.MaxDam + 1))
                    'Weapon Attack - allow bonus damage at char creation
                    Dam += DiabChar.CharVar.FireDam + DiabChar.CharVar.LightningDam
                    MonList(Mo).CurrHP -= Dam
                    HitMon = True
                    ' Only a melee weapon hit calls RemDurability, with the argument 'W'.
                    If Not DiabChar.CharVar.IsRanged Then Items.RemDurability("W"c)
                End If
            Else
                If rand.Next(1, 101) <= 50 + DiabChar.CharVar.CurrDex / 2 + DiabChar.CharVar.Level - AC + BonusToHit Then
                    'Display wav files
                    If MonList(Mo).MonType = 1 Or MonList(Mo).MonType = 3 Then
                        DiaMain.SoundPlay(Mon1.MonFolder & "\" & "h" & rand.Next(1, 3) & ".wav")
                    Else
                        DiaMain.SoundPlay(Mon2.MonFolder & "\" & "h" & rand.Next(1, 3) & ".wav")
                    End If
                    ' Spell damage is rolled between the spell's minimum and maximum, both
                    ' inclusive, and gets no fire or lightning bonus.
                    Dam = CShort(rand.Next(Magic.GetSpellMin(CByte(SpellOrWeap)), Magic.GetSpellMax(CByte(SpellOrWeap)) + 1))
                    MonList(Mo).CurrHP -= Dam
                    HitMon = True
                End If
            End If
            If HitMon Then
                'Monster knocked backwards
                If Dam >= MonLev + 3 Then
                    MonList(Mo).MonAction = DiaMain.GameConsts.MonHitTaken
                    MonList(Mo).MonActCounter = 0
                End If
                'Players stealing life
                If DiabChar.CharVar.PercentStealLife > 0 Then
                    ' The player heals by PercentStealLife percent of the damage, capped at MaxHP.
                    ' For example, 20 damage at 10 percent gives 2 HP.
                    DiabChar.CharVar.CurrHP += CShort(Dam * DiabChar.CharVar.PercentStealLife) / 100
                    If DiabChar.CharVar.CurrHP > DiabChar.CharVar.MaxHP Then DiabChar.CharVar.CurrHP = DiabChar.CharVar.MaxHP
                End If
                'Player stealing mana
                If DiabChar.CharVar.PercentStealMana > 0 Then
                    ' Mana is drained the same way, as a percentage of the damage, capped at
                    ' MaxMana.
                    DiabChar.CharVar.CurrMana += (Dam / 100 * DiabChar.CharVar.PercentStealMana)
                    If DiabChar.CharVar.CurrMana > DiabChar.CharVar.MaxMana Then DiabChar.CharVar.CurrMana = DiabChar.CharVar.MaxMana
                End If
            End If

            ' A monster at 0 HP or below enters its death action and the player gains XP. The XP
            ' is scaled by 10 percent per level the monster is above or below the player.
            If MonList(Mo).CurrHP <= 0 Then
                MonList(Mo).MonAction = DiaMain.GameConsts.MonDeath
                MonList(Mo).MonActCounter = 0
                'Update the players XP for killing the monster
                If MonList(Mo).MonType = 1 Then
                    ' For example, 100 XP from a level 5 monster to a level 3 player gives 100 *
                    ' 1.2 = 120. At 10 levels below the player the factor reaches 0.
                    DiabChar.AddXP(CLng(Mon1.XP * (1 + 0.1 * (Mon1.MonLevel - DiabChar.CharVar.Level))))
                    DiaMain.SoundPlay(Mon1.MonFolder & "\" & "d" & rand.Next(1, 3) & ".wav")
                ElseIf MonList(Mo).MonType = 2 Then
                    DiabChar.AddXP(CLng(Mon2.XP * (1 + 0.1 * (Mon2.MonLevel - DiabChar.CharVar.Level))))
                    DiaMain.SoundPlay(Mon2.MonFolder & "\" & "d" & rand.Next(1, 3) & ".wav")
                Else
                    DiabChar.AddXP(CLng(MonU.XP * (1 + 0.1 * (MonU.MonLevel - DiabChar.CharVar.Level))))
                    DiaMain.SoundPlay(MonU.MonFolder & "\" & "d" & rand.Next(1, 3) & ".wav")
                End If
            ElseIf (MonList(Mo).MonType = 1 And Mon1.MonFolder = "Mage") Or (MonList(Mo).MonType = 2 And Mon2.MonFolder = "Mage") Then
                ' Values 50 to 99 pass, so the jump is tried half the time.
                If rand.Next(0, 100) > 49 Then
                    Dim JumpX, JumpY As SByte
                    Dim NewScr As Mon_Screen
                    ' Each offset is drawn from -3 to 3, since the upper bound of Random.Next is
                    ' exclusive.
                    JumpX = CSByte(rand.Next(-3, 4))
                    JumpY = CSByte(rand.Next(-3, 4))
                    ' The jump is dropped when the target cell fails MonCheckValid or already
                    ' holds a monster.
                    If Not Map.MonCheckValid(CSByte(X + JumpX), CSByte(Y + JumpY)) Then Exit Function
                    If Map.MapList(X + JumpX, Y + JumpY).HasMonster Then Exit Function
                    MonList(Mo).X = CSByte(X + JumpX)
                    MonList(Mo).Y = CSByte(Y + JumpY)
                    NewScr.MonNo = Mo
                    NewScr.MonLos = LineOfSight(CByte(Mo))
                    ' Replaces the same MonScrList entry found in the scan and refreshes its line
                    ' of sight from the new cell.
                    MonScrList.Item(I) = NewScr
                End If
            End If
        End If
        Return HitMon
    End Function
End Module
