''' <summary>
''' Keeps the player character's state in one shared structure and drives its drawing, grid
''' movement, melee attacks, stat recalculation, levelling and save-file round trip. Per-frame code
''' reads CharAction, GameVars.Facing and DiaMain.CharActCounter. DrawChar picks a sprite frame from
''' lists filled by LoadCharPics and shifts it with CharMoveOffset. ChangeCharCell asks GetMoveDir
''' for a walkable step, then either moves the character's cell or scrolls the view when GetBoundary
''' flags a screen edge, and finally tests the new map cell for exits. Stats are rebuilt in a fixed
''' order: CalcHPMana sets the base pools from base attributes and level, CalcStats adds equipped
''' items, and CalcAC and CalcDam then read the boosted attributes. LoadCharPics builds its paths
''' from FolderPrefix, which among these procedures only LoadDefaults sets, and SaveChar writes
''' fields in the exact order LoadChar reads them back.
''' </summary>
Public Module DiabChar
    ''' <summary>
    ''' Edge flags for a prospective next cell, filled by GetBoundary: each field is 1 when the cell
    ''' lies on that edge of the visible area and 0 otherwise, and a corner cell can carry two flags
    ''' at once.
    ''' </summary>
    Public Structure ScrBoundary
        Dim Top As Short
        Dim Bottom As Short
        Dim Left As Short
        Dim Right As Short
    End Structure
    ''' <summary>
    ''' One record for the player character. SaveChar writes more than the fields marked as
    ''' persisted: it also writes CharPrefix, CharArmPrefix, CharWeapPrefix, CAttFrames,
    ''' CStandFrames, IsRanged and the six modifiers from IncSpellLvl to LightningDam. FolderPrefix,
    ''' SoundPrefix, the two speeds, CHitFrames, CBlockFrames and CharHit are not written, so after
    ''' LoadChar they keep whatever they held before.
    ''' </summary>
    Public Structure DiabloCharacter
        Dim CharName As String 'Persisted chars
        Dim Level As Byte 'Persisted chars
        ''' <summary>
        ''' A running total compared against NextLevelXP's cumulative thresholds; it is never reset
        ''' when a level is gained.
        ''' </summary>
        Dim XP As Long 'Persisted chars
        Dim BaseStr As Short 'Persisted chars
        Dim CurrStr As Short 'Persisted chars
        Dim BaseMag As Short 'Persisted chars
        Dim CurrMag As Short 'Persisted chars
        Dim BaseDex As Short 'Persisted chars
        Dim CurrDex As Short 'Persisted chars
        Dim BaseVit As Short 'Persisted chars
        Dim CurrVit As Short 'Persisted chars
        ''' <summary>
        ''' Unspent attribute points; AddXP adds five for each level gained.
        ''' </summary>
        Dim DisbPoints As Byte 'Persisted chars
        Dim CurrHP As Short 'Persisted chars
        Dim MaxHP As Short 'Persisted chars
        Dim BaseHP As Short 'Persisted chars
        Dim CurrMana As Short 'Persisted chars
        Dim MaxMana As Short 'Persisted chars
        Dim BaseMana As Short 'Persisted chars
        Dim AC As Short 'Persisted chars
        Dim ToHit As Short 'Persisted chars
        Dim MinDam As Short 'Persisted chars
        Dim MaxDam As Short 'Persisted chars
        Dim ResMagic As Byte 'Persisted chars
        Dim ResFire As Byte 'Persisted chars
        Dim ResLgtning As Byte 'Persisted chars
        ''' <summary>
        ''' The equipment slots hold indexes into Items.ItemList, not item data. CalcAC, CalcDam and
        ''' CalcStats walk these seven slots, and an index whose item has zero durability adds
        ''' nothing.
        ''' </summary>
        Dim ItHead As Short 'Persisted chars
        Dim ItNeck As Short 'Persisted chars
        Dim ItBody As Short 'Persisted chars
        Dim ItRing1 As Short 'Persisted chars
        Dim ItRing2 As Short 'Persisted chars
        Dim ItHand1 As Short 'Persisted chars
        Dim ItHand2 As Short 'Persisted chars
        ''' <summary>
        ''' The quick slots are only stored and restored here, with LoadChar and SaveChar copying
        ''' them in order from Quick1 to Quick8.
        ''' </summary>
        Dim Quick1 As Short 'Persisted chars
        Dim Quick2 As Short 'Persisted chars
        Dim Quick3 As Short 'Persisted chars
        Dim Quick4 As Short 'Persisted chars
        Dim Quick5 As Short 'Persisted chars
        Dim Quick6 As Short 'Persisted chars
        Dim Quick7 As Short 'Persisted chars
        Dim Quick8 As Short 'Persisted chars
        ''' <summary>
        ''' Inventory grid with indexes 0..9 by 0..3. SaveChar writes each of the four second-index
        ''' rows as one text line of ten values.
        ''' </summary>
        Dim InvCells(,) As Short 'Persisted chars
        Dim FolderPrefix As String
        Dim SoundPrefix As String
        Dim CharPrefix As String
        Dim CharArmPrefix As String
        Dim CharWeapPrefix As String
        ''' <summary>
        ''' LoadDefaults sets this to 50 for each of the three classes.
        ''' </summary>
        Dim CharWalkSpeed As Byte
        Dim CharAttSpeed As Byte
        ''' <summary>
        ''' These are frame counts per facing. LoadCharPics cuts CAttFrames*8 attack frames and
        ''' CStandFrames*8 standing frames, but only CHitFrames*2 hit frames and CBlockFrames*2
        ''' block frames, and GetBlockHitPic chooses among those with two facing groups.
        ''' </summary>
        Dim CAttFrames As Byte
        Dim CStandFrames As Byte
        Dim CHitFrames As Byte
        Dim CBlockFrames As Byte
        Dim CharHit As Sound
        Dim IsRanged As Boolean
        ''' <summary>
        ''' Item-driven modifiers. CalcStats zeroes them and UpdateStats adds each equipped item's
        ''' share back in, so after a recalculation they match the current equipment. The SByte
        ''' fields hold -128..127.
        ''' </summary>
        Dim IncSpellLvl As SByte
        Dim LessDmgTaken As SByte
        Dim PercentStealLife As SByte
        Dim PercentStealMana As SByte
        Dim FireDam As Short
        Dim LightningDam As Short
    End Structure
    ''' <summary>
    ''' The single character record that every procedure here reads and writes. NewGame clears it
    ''' wholesale with Nothing, while LoadChar overwrites it field by field without clearing it.
    ''' </summary>
    Public CharVar As DiabloCharacter
#Region "Character Graphics"
    ''' <summary>
    ''' Sprite frames cut from sheets by LoadCharPics, grouped per facing so that DrawChar can index
    ''' them as counter plus facing offset. This CharHit is the image list and is separate from the
    ''' CharVar.CharHit field.
    ''' </summary>
    Private CharStand, CharWalk, CharAttack, CharHit, CharBlock As List(Of Image)
#End Region
    ''' <summary>
    ''' Beyond the listed codes: GetMoveDir and GetAttDir drop it to 1 when there is no step, and
    ''' ChangeCharCell and CharMoveOffset act only on 2. AttackMonster acts only on 3 or 4, and
    ''' DrawChar renders 0, 4, 7 and any unlisted code with the magic frames.
    ''' </summary>
    Public CharAction As Byte '0 = dead, 1=standing 2=walking 3=attacking 4=ranged 5=blocking 6=getting hit 7=casting a spell
#Region "Character"
    ''' <summary>
    ''' Draws the sprite for the current action and frame. The grid cell maps to pixels
    ''' isometrically: X = (CharY + CharX - 1) * wid/2 and Y = (CharY - CharX - 1) * hei/2. So CharX
    ''' 2 and CharY 5 give X = 3 * wid and Y = hei, before the walk offset is added. Each branch
    ''' raises the sprite by the amount its frame is taller than a tile, draws it at coordinates
    ''' divided by Diablo.ResType, and records the undivided box in RDBounds.
    ''' </summary>
    Public Sub DrawChar()
        'Facing 0 is south-west, then clockwise: SW, W, NW, N, NE, E, SE, S (GameConsts.FaceSW to FaceS)
        Dim PicNo As Byte
        Dim YOffset As SByte = 0
        Dim XOffset As SByte = 0
        XOffset = CharMoveOffset("x") 'as char is always in centre of screen - need this to compensate for movement from center to centre
        YOffset = CharMoveOffset("y")
        'picture piece coords RELATIVE to start of screen edge
        Dim Xcoord As Short = ((GameVars.CharY + GameVars.CharX) - 1) * (Diablo.wid / 2) + XOffset
        Dim Ycoord As Short = ((GameVars.CharY - GameVars.CharX) - 1) * (Diablo.hei / 2) + YOffset
        If CharAction = 1 Then 'standing
            ' Frames for each facing sit side by side, CStandFrames/FrameSkip of them, because
            ' LoadCharPics keeps every FrameSkip-th frame. With CStandFrames 10, FrameSkip 2,
            ' facing 3 and counter 4, PicNo = 4 + 30/2 = 19. The quotient is a Double rounded into
            ' the Byte.
            PicNo = CharActCounter + ((GameVars.Facing * CharVar.CStandFrames) / Diablo.FrameSkip)
            ' Anchors the sprite's bottom to the tile: a frame 40 pixels taller than hei is drawn
            ' 40 pixels higher.
            Ycoord = Ycoord - ((CharStand(PicNo).Height) - Diablo.hei)
            Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, CharStand(PicNo).Width, CharStand(PicNo).Height), CharStand(PicNo), (Xcoord / Diablo.ResType), (Ycoord / Diablo.ResType))
            RDBounds.XL = Xcoord : RDBounds.XR = Xcoord + CharStand(PicNo).Width : RDBounds.YT = Ycoord : RDBounds.YB = Ycoord + CharStand(PicNo).Height
        ElseIf CharAction = 2 Then 'walking
            ' Walking always uses eight frames per facing, matching the 64-frame walk sheet that
            ' LoadCharPics cuts; with FrameSkip 2, facing 5 starts at 5*8/2 = 20.
            PicNo = CharActCounter + ((GameVars.Facing * 8) / Diablo.FrameSkip)
            Ycoord = Ycoord - ((CharWalk(PicNo).Height) - Diablo.hei)
            Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, CharWalk(PicNo).Width, CharWalk(PicNo).Height), CharWalk(PicNo), (Xcoord / Diablo.ResType), (Ycoord / Diablo.ResType))
            RDBounds.XL = Xcoord : RDBounds.XR = Xcoord + CharWalk(PicNo).Width : RDBounds.YT = Ycoord : RDBounds.YB = Ycoord + CharWalk(PicNo).Height
        ElseIf CharAction = 3 Then 'attacking
            ' There are CAttFrames/FrameSkip attack frames per facing, cut from the sheet in the
            ' weapon-specific folder.
            PicNo = CharActCounter + ((GameVars.Facing * CharVar.CAttFrames) / Diablo.FrameSkip)
            Ycoord = Ycoord - ((CharAttack(PicNo).Height) - Diablo.hei)
            Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, CharAttack(PicNo).Width, CharAttack(PicNo).Height), CharAttack(PicNo), (Xcoord / Diablo.ResType), (Ycoord / Diablo.ResType))
            RDBounds.XL = Xcoord : RDBounds.XR = Xcoord + CharAttack(PicNo).Width : RDBounds.YT = Ycoord : RDBounds.YB = Ycoord + CharAttack(PicNo).Height
        ElseIf CharAction = 5 Then 'blocking
            ' Block and hit sheets hold only two sets of frames, so their index comes from
            ' GetBlockHitPic rather than from the facing-times-count formula.
            PicNo = GetBlockHitPic()
            Ycoord = Ycoord - ((CharBlock(PicNo).Height) - Diablo.hei)
            Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, CharBlock(PicNo).Width, CharBlock(PicNo).Height), CharBlock(PicNo), (Xcoord / Diablo.ResType), (Ycoord / Diablo.ResType))
            RDBounds.XL = Xcoord : RDBounds.XR = Xcoord + CharBlock(PicNo).Width : RDBounds.YT = Ycoord : RDBounds.YB = Ycoord + CharBlock(PicNo).Height
        ElseIf CharAction = 6 Then 'hit
            PicNo = GetBlockHitPic()
            Ycoord = Ycoord - ((CharHit(PicNo).Height) - Diablo.hei)
            Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, CharHit(PicNo).Width, CharHit(PicNo).Height), CharHit(PicNo), (Xcoord / Diablo.ResType), (Ycoord / Diablo.ResType))
            RDBounds.XL = Xcoord : RDBounds.XR = Xcoord + CharHit(PicNo).Width : RDBounds.YT = Ycoord : RDBounds.YB = Ycoord + CharHit(PicNo).Height
        Else
            ' Every other action, including dead (0), ranged (4) and casting (7), uses the frames
            ' in Magic.CharMagic, indexed per facing by Magic.CharMagFrames.
            PicNo = CharActCounter + ((GameVars.Facing * Magic.CharMagFrames) / Diablo.FrameSkip)
            Ycoord = Ycoord - ((Magic.CharMagic(PicNo).Height) - Diablo.hei)
            Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Magic.CharMagic(PicNo).Width, Magic.CharMagic(PicNo).Height), Magic.CharMagic(PicNo), (Xcoord / Diablo.ResType), (Ycoord / Diablo.ResType))
            RDBounds.XL = Xcoord : RDBounds.XR = Xcoord + Magic.CharMagic(PicNo).Width : RDBounds.YT = Ycoord : RDBounds.YB = Ycoord + Magic.CharMagic(PicNo).Height
        End If
    End Sub
    ''' <summary>
    ''' Picks the frame for blocking or getting hit. Facings 3 to 6 (N, NE, E, SE) are offset by
    ''' AdjNo, which is half the action's frame count divided by FrameSkip; facings 0, 1, 2 and 7
    ''' start at 0. With CBlockFrames 6 and FrameSkip 1, AdjNo is 3, so facing E at counter 1 gives
    ''' 4 and facing W gives 1. When CharAction is neither 5 nor 6, AdjNo stays 0, and a facing
    ''' outside 0..7 returns 0.
    ''' </summary>
    Public Function GetBlockHitPic() As Byte
        Dim PicNo As Byte
        Dim AdjNo As Byte
        If CharAction = 5 Then
            AdjNo = (CharVar.CBlockFrames / 2) / Diablo.FrameSkip
        ElseIf CharAction = 6 Then
            AdjNo = (CharVar.CHitFrames / 2) / Diablo.FrameSkip
        End If
        Select Case GameVars.Facing
            Case 0
                PicNo = CharActCounter
            Case 1
                PicNo = CharActCounter
            Case 2
                PicNo = CharActCounter
            Case 3
                PicNo = AdjNo + CharActCounter
            Case 4
                PicNo = AdjNo + CharActCounter
            Case 5
                PicNo = AdjNo + CharActCounter
            Case 6
                PicNo = AdjNo + CharActCounter
            Case 7
                PicNo = CharActCounter
        End Select
        Return PicNo
    End Function
    ''' <summary>
    ''' Chooses the facing for the next walking step toward DestX, DestY, and stops the walk when
    ''' there is no step. Each axis steps by the sign of the difference, and the step is tested with
    ''' WalkCell in map coordinates. A blocked step is replaced by the first walkable alternative in
    ''' a fixed order. The result maps to a facing: (-1,1) SW, (-1,0) W, (-1,-1) NW, (0,-1) N,
    ''' (1,-1) NE, (1,0) E, (1,1) SE, (0,1) S.
    ''' </summary>
    Public Function GetMoveDir() As Byte
        '------------------------------------------------
        'algorithm to allow target drive on say an X axis and the character backtracks to find a valid cell while still persisting with the target dir
        'but, if no valid X is to be found, tries Y (TargX, TargY) (last ? = 1 vs 2 ???)
        '------------------------------------------------
        Dim CalcDir As Byte
        Dim IncX As SByte
        Dim IncY As SByte
        Dim ScrX As SByte
        Dim ScrY As SByte
        ' DestX, DestY and CharX, CharY share the same screen-relative frame, which is why
        ' ChangeCharCell shifts Dest when it scrolls. For example, CharX 2 and DestX 5 give IncX
        ' 1.
        If GameVars.CharX > GameVars.DestX Then
            IncX = -1
        ElseIf GameVars.CharX < GameVars.DestX Then
            IncX = 1
        Else
            IncX = 0
        End If
        If GameVars.CharY > GameVars.DestY Then
            IncY = -1
        ElseIf GameVars.CharY < GameVars.DestY Then
            IncY = 1
        Else
            IncY = 0
        End If
        ' Adding the screen origin turns the screen-relative cell into the map cell that WalkCell
        ' expects. The sums must fit an SByte, -128 to 127, or the assignment throws
        ' OverflowException.
        ScrX = GameVars.ScrLhsX + GameVars.CharX
        ScrY = GameVars.ScrTopY + GameVars.CharY
        ' For a blocked diagonal, the two single-axis steps are tried first (keeping the X step
        ' first), then the two diagonals either side. For a blocked straight step, only the two
        ' diagonals sharing its axis are tried. Heading SW (-1,1) into a wall tries W (-1,0), then
        ' S (0,1), then NW (-1,-1), then SE (1,1). If none is walkable, both increments become 0.
        If WalkCell((ScrX + IncX), (ScrY + IncY)) = False Then
            If IncX = -1 And IncY = 1 Then
                If WalkCell(ScrX - 1, ScrY) = True Then
                    IncY = 0
                ElseIf WalkCell(ScrX, ScrY + 1) = True Then
                    IncX = 0
                ElseIf WalkCell(ScrX - 1, ScrY - 1) = True Then
                    IncY = -1
                ElseIf WalkCell(ScrX + 1, ScrY + 1) = True Then
                    IncX = 1
                Else
                    IncX = 0
                    IncY = 0
                End If
            ElseIf IncX = -1 And IncY = 0 Then
                If WalkCell(ScrX - 1, ScrY + 1) = True Then
                    IncY = 1
                ElseIf WalkCell(ScrX - 1, ScrY - 1) = True Then
                    IncY = -1
                Else
                    IncX = 0
                    IncY = 0
                End If
            ElseIf IncX = -1 And IncY = -1 Then
                If WalkCell(ScrX - 1, ScrY) = True Then
                    IncY = 0
                ElseIf WalkCell(ScrX, ScrY - 1) = True Then
                    IncX = 0
                ElseIf WalkCell(ScrX - 1, ScrY + 1) = True Then
                    IncY = 1
                ElseIf WalkCell(ScrX + 1, ScrY - 1) = True Then
                    IncX = 1
                Else
                    IncX = 0
                    IncY = 0
                End If
            ElseIf IncX = 0 And IncY = -1 Then
                If WalkCell(ScrX + 1, ScrY - 1) = True Then
                    IncX = 1
                ElseIf WalkCell(ScrX - 1, ScrY - 1) = True Then
                    IncX = -1
                Else
                    IncX = 0
                    IncY = 0
                End If
            ElseIf IncX = 1 And IncY = -1 Then
                If WalkCell(ScrX + 1, ScrY) = True Then
                    IncY = 0
                ElseIf WalkCell(ScrX, ScrY - 1) = True Then
                    IncX = 0
                ElseIf WalkCell(ScrX + 1, ScrY + 1) = True Then
                    IncY = 1
                ElseIf WalkCell(ScrX - 1, ScrY - 1) = True Then
                    IncX = -1
                Else
                    IncX = 0
                    IncY = 0
                End If
            ElseIf IncX = 1 And IncY = 0 Then
                If WalkCell(ScrX + 1, ScrY + 1) = True Then
                    IncY = 1
                ElseIf WalkCell(ScrX + 1, ScrY - 1) = True Then
                    IncY = -1
                Else
                    IncX = 0
                    IncY = 0
                End If
            ElseIf IncX = 1 And IncY = 1 Then
                If WalkCell(ScrX + 1, ScrY) = True Then
                    IncY = 0
                ElseIf WalkCell(ScrX, ScrY + 1) = True Then
                    IncX = 0
                ElseIf WalkCell(ScrX + 1, ScrY - 1) = True Then
                    IncY = -1
                ElseIf WalkCell(ScrX - 1, ScrY + 1) = True Then
                    IncX = -1
                Else
                    IncX = 0
                    IncY = 0
                End If
            ElseIf IncX = 0 And IncY = 1 Then
                If WalkCell((ScrX + 1), (ScrY + 1)) = True Then
                    IncX = 1
                ElseIf WalkCell((ScrX - 1), (ScrY + 1)) = True Then
                    IncX = -1
                Else
                    IncX = 0
                    IncY = 0
                End If
            End If
        End If
        ' SwingOnly keeps the current facing and bypasses the stop below, so Dest and CharAction
        ' are left unchanged. Otherwise a zero step clears the destination to the current cell and
        ' sets standing, which ends a walk both on arrival and when every way is blocked.
        If Diablo.SwingOnly Then
            CalcDir = GameVars.Facing
        ElseIf IncX = 0 And IncY = 0 Then
            CalcDir = GameVars.Facing 'not moving
            GameVars.DestX = GameVars.CharX
            GameVars.DestY = GameVars.CharY
            CharAction = 1
        ElseIf IncX = -1 And IncY = 1 Then
            CalcDir = GameConsts.FaceSW
        ElseIf IncX = -1 And IncY = 0 Then
            CalcDir = GameConsts.FaceW
        ElseIf IncX = -1 And IncY = -1 Then
            CalcDir = GameConsts.FaceNW
        ElseIf IncX = 0 And IncY = -1 Then
            CalcDir = GameConsts.FaceN
        ElseIf IncX = 1 And IncY = -1 Then
            CalcDir = GameConsts.FaceNE
        ElseIf IncX = 1 And IncY = 0 Then
            CalcDir = GameConsts.FaceE
        ElseIf IncX = 1 And IncY = 1 Then
            CalcDir = GameConsts.FaceSE
        ElseIf IncX = 0 And IncY = 1 Then
            CalcDir = GameConsts.FaceS
        End If
        Return CalcDir
    End Function
    ''' <summary>
    ''' Uses the same sign-of-difference mapping as GetMoveDir, but with no walkability test and no
    ''' SwingOnly override, so the character can face a target cell it cannot enter. A zero
    ''' difference likewise resets Dest and sets standing.
    ''' </summary>
    Public Function GetAttDir() As Byte 'tmparily for now
        Dim CalcDir As Byte
        Dim IncX As SByte
        Dim IncY As SByte
        If GameVars.CharX > GameVars.DestX Then
            IncX = -1
        ElseIf GameVars.CharX < GameVars.DestX Then
            IncX = 1
        Else
            IncX = 0
        End If
        If GameVars.CharY > GameVars.DestY Then
            IncY = -1
        ElseIf GameVars.CharY < GameVars.DestY Then
            IncY = 1
        Else
            IncY = 0
        End If
        If IncX = 0 And IncY = 0 Then
            CalcDir = GameVars.Facing 'not attacking
            GameVars.DestX = GameVars.CharX
            GameVars.DestY = GameVars.CharY
            CharAction = 1
        ElseIf IncX = -1 And IncY = 1 Then
            CalcDir = GameConsts.FaceSW
        ElseIf IncX = -1 And IncY = 0 Then
            CalcDir = GameConsts.FaceW
        ElseIf IncX = -1 And IncY = -1 Then
            CalcDir = GameConsts.FaceNW
        ElseIf IncX = 0 And IncY = -1 Then
            CalcDir = GameConsts.FaceN
        ElseIf IncX = 1 And IncY = -1 Then
            CalcDir = GameConsts.FaceNE
        ElseIf IncX = 1 And IncY = 0 Then
            CalcDir = GameConsts.FaceE
        ElseIf IncX = 1 And IncY = 1 Then
            CalcDir = GameConsts.FaceSE
        ElseIf IncX = 0 And IncY = 1 Then
            CalcDir = GameConsts.FaceS
        End If
        Return CalcDir
    End Function
    ''' <summary>
    ''' Advances a walking character by one cell in the direction from GetMoveDir. When GetBoundary
    ''' flags the screen-relative target cell as an edge of the view, the screen origin moves
    ''' instead of CharX/CharY. The sprite then stays put while the map position (origin plus
    ''' CharX/CharY) changes by the same step. Either way, the map cell now under the character is
    ''' then checked for exits and portals.
    ''' </summary>
    Public Sub ChangeCharCell()
        ' This runs before the action test: if GetMoveDir finds no step it sets CharAction to 1
        ' and the whole move below is skipped, though Facing is still updated.
        GameVars.Facing = GetMoveDir()
        Dim Edge As ScrBoundary
        If CharAction = 2 Then
            Select Case GameVars.Facing
                Case GameConsts.FaceSW
                    Edge = GetBoundary(GameVars.CharX - 1, GameVars.CharY + 1)
                    ' Scrolling SW shifts the origin by (-1, +1). With ContWalk 0, the
                    ' screen-relative Dest is shifted the opposite way so it still names the same
                    ' map cell; otherwise it keeps its screen spot and the walk carries on with
                    ' the view. Example: origin (10, 4) with Dest (1, 6) becomes origin (9, 5)
                    ' with Dest (2, 5), still map cell (11, 10).
                    If Edge.Bottom = 1 Then
                        GameVars.ScrLhsX = GameVars.ScrLhsX - 1
                        GameVars.ScrTopY = GameVars.ScrTopY + 1
                        If Diablo.ContWalk = 0 Then
                            GameVars.DestX = GameVars.DestX + 1
                            GameVars.DestY = GameVars.DestY - 1
                        End If
                        DiaMain.DrawMain(1)
                    Else
                        ' Away from the edges only the screen-relative position changes and
                        ' Monster.UpdateLoS runs; the scrolling branches call DiaMain.DrawMain(1)
                        ' instead.
                        GameVars.CharX = GameVars.CharX - 1
                        GameVars.CharY = GameVars.CharY + 1
                        Monster.UpdateLoS()
                    End If
                Case GameConsts.FaceW
                    Edge = GetBoundary(GameVars.CharX - 1, GameVars.CharY)
                    ' West counts as an edge when the target is flagged Bottom or Left. N, E and S
                    ' likewise accept either of two flags (Left or Top, Top or Right, Bottom or
                    ' Right), while each diagonal tests a single flag.
                    If Edge.Bottom = 1 Or Edge.Left = 1 Then
                        GameVars.ScrLhsX = GameVars.ScrLhsX - 1
                        DiaMain.DrawMain(1)
                        If Diablo.ContWalk = 0 Then
                            GameVars.DestX = GameVars.DestX + 1
                        End If
                    Else
                        GameVars.CharX = GameVars.CharX - 1
                        Monster.UpdateLoS()
                    End If
                Case GameConsts.FaceNW
                    Edge = GetBoundary(GameVars.CharX - 1, GameVars.CharY - 1)
                    If Edge.Left = 1 Then
                        GameVars.ScrLhsX = GameVars.ScrLhsX - 1
                        GameVars.ScrTopY = GameVars.ScrTopY - 1
                        If Diablo.ContWalk = 0 Then
                            GameVars.DestX = GameVars.DestX + 1
                            GameVars.DestY = GameVars.DestY + 1
                        End If
                        DiaMain.DrawMain(1)
                    Else
                        GameVars.CharX = GameVars.CharX - 1
                        GameVars.CharY = GameVars.CharY - 1
                        Monster.UpdateLoS()
                    End If
                Case GameConsts.FaceN
                    Edge = GetBoundary(GameVars.CharX, GameVars.CharY - 1)
                    If Edge.Left = 1 Or Edge.Top = 1 Then
                        GameVars.ScrTopY = GameVars.ScrTopY - 1
                        If Diablo.ContWalk = 0 Then
                            GameVars.DestY = GameVars.DestY + 1
                        End If
                        DiaMain.DrawMain(1)
                    Else
                        GameVars.CharY = GameVars.CharY - 1
                        Monster.UpdateLoS()
                    End If
                Case GameConsts.FaceNE
                    Edge = GetBoundary(GameVars.CharX + 1, GameVars.CharY - 1)
                    If Edge.Top = 1 Then
                        GameVars.ScrLhsX = GameVars.ScrLhsX + 1
                        GameVars.ScrTopY = GameVars.ScrTopY - 1
                        If Diablo.ContWalk = 0 Then
                            GameVars.DestX = GameVars.DestX - 1
                            GameVars.DestY = GameVars.DestY + 1
                        End If
                        DiaMain.DrawMain(1)
                    Else
                        GameVars.CharX = GameVars.CharX + 1
                        GameVars.CharY = GameVars.CharY - 1
                        Monster.UpdateLoS()
                    End If
                Case GameConsts.FaceE
                    Edge = GetBoundary(GameVars.CharX + 1, GameVars.CharY)
                    If Edge.Top = 1 Or Edge.Right = 1 Then
                        GameVars.ScrLhsX = GameVars.ScrLhsX + 1
                        If Diablo.ContWalk = 0 Then
                            GameVars.DestX = GameVars.DestX - 1
                        End If
                        DiaMain.DrawMain(1)
                    Else
                        GameVars.CharX = GameVars.CharX + 1
                        Monster.UpdateLoS()
                    End If
                Case GameConsts.FaceSE
                    Edge = GetBoundary(GameVars.CharX + 1, GameVars.CharY + 1)
                    If Edge.Right = 1 Then
                        GameVars.ScrLhsX = GameVars.ScrLhsX + 1
                        GameVars.ScrTopY = GameVars.ScrTopY + 1
                        If Diablo.ContWalk = 0 Then
                            GameVars.DestX = GameVars.DestX - 1
                            GameVars.DestY = GameVars.DestY - 1
                        End If
                        DiaMain.DrawMain(1)
                    Else
                        GameVars.CharX = GameVars.CharX + 1
                        GameVars.CharY = GameVars.CharY + 1
                        Monster.UpdateLoS()
                    End If
                Case GameConsts.FaceS
                    Edge = GetBoundary(GameVars.CharX, GameVars.CharY + 1)
                    If Edge.Bottom = 1 Or Edge.Right = 1 Then
                        GameVars.ScrTopY = GameVars.ScrTopY + 1
                        If Diablo.ContWalk = 0 Then
                            GameVars.DestY = GameVars.DestY - 1
                        End If
                        DiaMain.DrawMain(1)
                    Else
                        GameVars.CharY = GameVars.CharY + 1
                        Monster.UpdateLoS()
                    End If
            End Select
            'ok always check if at exit cell - for now
            Dim cell As Map.MapCell
            ' Map coordinates are again origin plus screen position. The tests run in order and at
            ' most one exit fires: background 8, then 9, then object 16, 17 or 18, then the two
            ' quest backgrounds. Each re-read fetches the same cell, since nothing changes between
            ' them.
            cell = Map.GetMapSquare((GameVars.ScrLhsX + GameVars.CharX), (GameVars.ScrTopY + GameVars.CharY))
            If cell.CellBg = 8 Then
                DiaMain.ExitLevel(0) 'exit to previous level (move down)
            Else
                cell = Map.GetMapSquare((GameVars.ScrLhsX + GameVars.CharX), (GameVars.ScrTopY + GameVars.CharY))
                If cell.CellBg = 9 Then
                    DiaMain.ExitLevel(1) 'exit to next lvl
                Else
                    cell = Map.GetMapSquare((GameVars.ScrLhsX + GameVars.CharX), (GameVars.ScrTopY + GameVars.CharY))
                    If cell.HasObject = 16 Or Map.GetMapSquare((GameVars.ScrLhsX + GameVars.CharX), (GameVars.ScrTopY + GameVars.CharY)).HasObject = 17 Or Map.GetMapSquare((GameVars.ScrLhsX + GameVars.CharX), (GameVars.ScrTopY + GameVars.CharY)).HasObject = 18 Then 'a portal
                        DiaMain.ExitLevelPortal()
                    Else
                        cell = Map.GetMapSquare((GameVars.ScrLhsX + GameVars.CharX), (GameVars.ScrTopY + GameVars.CharY))
                        ' On background 14 the level number decides: levels 5, 9 and 13 take
                        ' ExitLevel(3), and elsewhere ExitLevel(2) requires Map.QuestExit. If
                        ' neither holds, nothing happens and the character just stands on the
                        ' tile.
                        If cell.CellBg = 14 Then 'a quest tile
                            If GameVars.LevelNo = 5 Or GameVars.LevelNo = 9 Or GameVars.LevelNo = 13 Then 'next lvl
                                DiaMain.ExitLevel(3) 'exit to next lvl
                            ElseIf Map.QuestExit Then 'from Wyrm
                                DiaMain.ExitLevel(2) 'from Wyrm
                            End If
                        Else
                            cell = Map.GetMapSquare((GameVars.ScrLhsX + GameVars.CharX), (GameVars.ScrTopY + GameVars.CharY))
                            ' Background 15 acts only on level 5 with ValorQuest above 0; on any
                            ' other level it is an ordinary tile that WalkCell lets the character
                            ' enter.
                            If cell.CellBg = 15 Then 'a quest tile
                                If GameVars.LevelNo = 5 And GameVars.ValorQuest > 0 Then 'to Wyrm
                                    DiaMain.ExitLevel(2) 'exit to Wyrm
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the pixel shift that slides the walking sprite between cells, along x when DirType
    ''' is exactly lowercase "x" and along y otherwise; outside walking it returns 0. XY ramps with
    ''' the frame counter and flips sign halfway. The shift is XY times a step of
    ''' incr/(8/FrameSkip), or incr/(4/FrameSkip) on a screen axis the direction moves along alone,
    ''' with the sign set by the facing.
    ''' </summary>
    Public Function CharMoveOffset(ByVal DirType As String) As SByte
        If CharAction = 2 Then
            Dim incr As Byte
            Dim XY As Short
            ' With FrameSkip 1, counters 0..3 give XY 0, -1, -2, -3 and counters 4..7 give 3, 2,
            ' 1, 0. With FrameSkip 2, counters 0 and 1 give 0 and -1, while counters 2 and 3 give
            ' 3.5-2 = 1.5 and 0.5, which round into the Short as 2 and 0.
            If DiaMain.CharActCounter < (4 / Diablo.FrameSkip) Then
                XY = DiaMain.CharActCounter * -1
            Else
                XY = ((7 / Diablo.FrameSkip) - DiaMain.CharActCounter)
            End If
            If DirType = "x" Then
                incr = Diablo.wid / 2
                ' Facings 0 (SW) and 4 (NE) move straight down or up the screen, so their x shift
                ' is 0. Facings 2 (NW) and 6 (SE) move straight sideways and take the doubled
                ' step, and the other four are screen diagonals at half that step. Example with
                ' wid 64 and FrameSkip 1: facing NW at counter 2 gives 32/4 * -2 = -16 pixels.
                Select Case GameVars.Facing
                    Case 0
                        Return 0
                    Case 1
                        Return ((incr / (8 / Diablo.FrameSkip)) * XY)
                    Case 2
                        Return ((incr / (4 / Diablo.FrameSkip)) * XY)
                    Case 3
                        Return ((incr / (8 / Diablo.FrameSkip)) * XY)
                    Case 4
                        Return 0
                    Case 5
                        Return (((incr / (8 / Diablo.FrameSkip)) * XY) * -1)
                    Case 6
                        Return (((incr / (4 / Diablo.FrameSkip)) * XY) * -1)
                    Case 7
                        Return (((incr / (8 / Diablo.FrameSkip)) * XY) * -1)
                End Select
            Else
                incr = Diablo.hei / 2
                ' Vertically the roles swap: SW and NE take the doubled step, while NW and SE
                ' return 0. The result is an SByte, so every step times XY must stay within
                ' -128..127.
                Select Case GameVars.Facing
                    Case 0
                        Return (((incr / (4 / Diablo.FrameSkip)) * XY) * -1)
                    Case 1
                        Return (((incr / (8 / Diablo.FrameSkip)) * XY) * -1)
                    Case 2
                        Return 0
                    Case 3
                        Return ((incr / (8 / Diablo.FrameSkip)) * XY)
                    Case 4
                        Return ((incr / (4 / Diablo.FrameSkip)) * XY)
                    Case 5
                        Return ((incr / (8 / Diablo.FrameSkip)) * XY)
                    Case 6
                        Return 0
                    Case 7
                        Return (((incr / (8 / Diablo.FrameSkip)) * XY) * -1)
                End Select
            End If
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Flags which edges of the visible area a screen-relative cell lies on by matching fixed cell
    ''' lists. The listed Top cells have NextY - NextX from 1 to 3 and Bottom cells 9 or 10; Left
    ''' cells have NextX + NextY from 1 to 3 and Right cells 7 to 9. In DrawChar's pixel formulas
    ''' these are the top and bottom rows and the left and right columns. For (2, 3), only Top is
    ''' set, while (0, 2) is both Top and Left.
    ''' </summary>
    Public Function GetBoundary(ByVal NextX As SByte, ByVal NextY As SByte) As ScrBoundary
        ' Every flag starts at 0, so a cell on no list returns all zeros and ChangeCharCell moves
        ' the character instead of scrolling.
        GetBoundary.Top = 0
        GetBoundary.Bottom = 0
        GetBoundary.Left = 0
        GetBoundary.Right = 0
        If (NextX = 0 And NextY = 2) Or (NextX = 1 And NextY = 3) Or (NextX = 2 And NextY = 4) Or (NextX = 3 And NextY = 5) Or (NextX = 0 And NextY = 3) Or (NextX = 1 And NextY = 4) Or (NextX = 2 And NextY = 5) Or (NextX = 3 And NextY = 6) Or (NextX = 0 And NextY = 1) Or _
        (NextX = 1 And NextY = 2) Or (NextX = 2 And NextY = 3) Or (NextX = 3 And NextY = 4) Or (NextX = 4 And NextY = 5) Then
            GetBoundary.Top = 1
        End If
        If (NextX = -4 And NextY = 5) Or (NextX = -3 And NextY = 6) Or (NextX = -2 And NextY = 7) Or (NextX = -1 And NextY = 8) Or (NextX = 0 And NextY = 9) Or _
            (NextX = -4 And NextY = 6) Or (NextX = -3 And NextY = 7) Or (NextX = -2 And NextY = 8) Or (NextX = -1 And NextY = 9) Then
            GetBoundary.Bottom = 1
        End If
        If (NextX = 0 And NextY = 2) Or (NextX = -1 And NextY = 3) Or (NextX = -2 And NextY = 4) Or (NextX = -3 And NextY = 5) Or _
            (NextX = 1 And NextY = 2) Or (NextX = 0 And NextY = 3) Or (NextX = -1 And NextY = 4) Or (NextX = -2 And NextY = 5) Or (NextX = -3 And NextY = 6) Or _
            (NextX = 0 And NextY = 1) Or (NextX = -1 And NextY = 2) Or (NextX = -2 And NextY = 3) Or (NextX = -3 And NextY = 4) Or (NextX = -4 And NextY = 5) Then
            GetBoundary.Left = 1
        End If
        If (NextX = 0 And NextY = 8) Or (NextX = 1 And NextY = 7) Or (NextX = 2 And NextY = 6) Or (NextX = 3 And NextY = 5) Or (NextX = -1 And NextY = 8) Or _
            (NextX = 0 And NextY = 7) Or (NextX = 1 And NextY = 6) Or (NextX = 2 And NextY = 5) Or (NextX = 3 And NextY = 4) Or (NextX = 0 And NextY = 9) Or _
            (NextX = 1 And NextY = 8) Or (NextX = 2 And NextY = 7) Or (NextX = 3 And NextY = 6) Or (NextX = 4 And NextY = 5) Then
            GetBoundary.Right = 1
        End If
    End Function
    ''' <summary>
    ''' Decides whether the map cell at X, Y can be entered: its background must be 1, 3, 6, 8, 9,
    ''' 12, 13, 14 or 15, and no monster may stand on it. In Visual Basic And binds tighter than Or,
    ''' so an occupied cell is refused whatever its background. The exit and quest backgrounds are
    ''' in the list, which lets ChangeCharCell step onto them and fire their exits.
    ''' </summary>
    Public Function WalkCell(ByVal X As SByte, ByVal Y As SByte) As Boolean
        Dim BGno As Byte
        BGno = Map.GetMapSquare(X, Y).CellBg
        If BGno <> 1 And BGno <> 3 And BGno <> 6 And BGno <> 8 And BGno <> 9 And BGno <> 12 And BGno <> 13 And BGno <> 14 And BGno <> 15 Or Map.GetMapSquare(X, Y).HasMonster = True Then 'passing over 15 = quest tile
            Return False
        ElseIf BGno = 22 Then 'water, only if madly swimming lol
            If GameVars.Facing = 6 Or GameVars.Facing = 5 Or GameVars.Facing = 4 Then Return True Else Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Acts only while attacking (3) or in a ranged action (4). SpellOnly, with a spell chosen, takes
    ''' precedence over a ranged weapon. A melee attack hits the one neighbouring map cell in the
    ''' facing direction.
    ''' </summary>
    Public Sub AttackMonster()
        If CharAction = 3 Or CharAction = 4 Then
            ' Both firing branches shoot from the character's CharX, CharY toward
            ' GameVars.RangedX, RangedY, and the spell branch is checked before the weapon's
            ' IsRanged.
            If Diablo.SpellOnly = True And ActiveSpell <> -1 Then
                Ranged.FireRanged("c", 2, GameVars.CharX, GameVars.CharY, GameVars.RangedX, GameVars.RangedY) 'NOTE changed tempsound - 2 = direct cell attack
            ElseIf CharVar.IsRanged Then
                Ranged.FireRanged("c", 1, GameVars.CharX, GameVars.CharY, GameVars.RangedX, GameVars.RangedY) 'NOTE changed tempsound
            Else
                ' Melee targets the neighbour in the facing direction, using GetMoveDir's offsets
                ' in map coordinates: facing 0 (SW) hits (x-1, y+1), facing 3 (N) hits (x, y-1)
                ' and facing 6 (SE) hits (x+1, y+1). CByte requires each coordinate to lie in
                ' 0..255, and a facing outside 0..7 hits nothing.
                Select Case GameVars.Facing
                    Case 0
                        Monster.HitMon(CByte((GameVars.ScrLhsX + GameVars.CharX) - 1), CByte((GameVars.ScrTopY + GameVars.CharY) + 1), -1)
                    Case 1
                        Monster.HitMon(CByte((GameVars.ScrLhsX + GameVars.CharX) - 1), CByte((GameVars.ScrTopY + GameVars.CharY)), -1)
                    Case 2
                        Monster.HitMon(CByte((GameVars.ScrLhsX + GameVars.CharX) - 1), CByte((GameVars.ScrTopY + GameVars.CharY) - 1), -1)
                    Case 3
                        Monster.HitMon(CByte((GameVars.ScrLhsX + GameVars.CharX)), CByte((GameVars.ScrTopY + GameVars.CharY) - 1), -1)
                    Case 4
                        Monster.HitMon(CByte((GameVars.ScrLhsX + GameVars.CharX) + 1), CByte((GameVars.ScrTopY + GameVars.CharY) - 1), -1)
                    Case 5
                        Monster.HitMon(CByte((GameVars.ScrLhsX + GameVars.CharX) + 1), CByte((GameVars.ScrTopY + GameVars.CharY)), -1)
                    Case 6
                        Monster.HitMon(CByte((GameVars.ScrLhsX + GameVars.CharX) + 1), CByte((GameVars.ScrTopY + GameVars.CharY) + 1), -1)
                    Case 7
                        Monster.HitMon(CByte((GameVars.ScrLhsX + GameVars.CharX)), CByte((GameVars.ScrTopY + GameVars.CharY) + 1), -1)
                End Select
            End If
        End If
    End Sub
#End Region
#Region "Char Stats"
    ''' <summary>
    ''' Sets level-1 stats for class code "w", "r" or "s". The HP and mana figures equal what
    ''' CalcHPMana gives at level 1: for example, rogue HP is 20 + 2 + 23 = 45 and sorcerer mana
    ''' is 2*35 + 2 - 2 = 70. Any other code leaves the stats as they were but still sizes the
    ''' inventory and asks Items for a default item list.
    ''' </summary>
    Public Sub NewGame(ByVal CharType As String)
        ' A class picked before Back on the class choice leaves nothing behind.
        CharVar = Nothing
        ' Assigning Nothing gives every field its default: numbers become 0, Booleans False, and
        ' strings and InvCells Nothing, so each equipment slot index and XP start at 0.
        If CharType = "w" Then
            ' The armor and weapon letters become part of the sprite folder name that LoadCharPics
            ' builds. CharPrefix and FolderPrefix are not set here; they come from LoadDefaults.
            CharVar.CharArmPrefix = "l"
            CharVar.CharWeapPrefix = "d"
            CharVar.IsRanged = False
            CharVar.Level = 1
            CharVar.BaseStr = 30
            CharVar.CurrStr = 30
            CharVar.BaseMag = 10
            CharVar.CurrMag = 10
            CharVar.BaseDex = 20
            CharVar.CurrDex = 20
            CharVar.BaseVit = 25
            CharVar.CurrVit = 25
            ' The warrior's level-1 pools equal CalcHPMana's: HP 2*25 + 2*1 + 18 = 70 and mana 10
            ' + 1 - 1 = 10.
            CharVar.MaxHP = 70
            CharVar.CurrHP = 70
            CharVar.BaseHP = 70
            CharVar.MaxMana = 10
            CharVar.CurrMana = 10
            CharVar.BaseMana = 10
            CharVar.ResMagic = 0
            CharVar.ResFire = 0
            CharVar.ResLgtning = 0
        ElseIf CharType = "r" Then
            CharVar.CharArmPrefix = "l"
            CharVar.CharWeapPrefix = "b"
            ' IsRanged True makes CalcDam use the ranged bonus and makes AttackMonster fire
            ' instead of striking a neighbour.
            CharVar.IsRanged = True
            CharVar.Level = 1
            CharVar.BaseStr = 20
            CharVar.CurrStr = 20
            CharVar.BaseMag = 15
            CharVar.CurrMag = 15
            CharVar.BaseDex = 30
            CharVar.CurrDex = 30
            CharVar.BaseVit = 20
            CharVar.CurrVit = 20
            CharVar.MaxHP = 45
            CharVar.CurrHP = 45
            CharVar.BaseHP = 45
            ' Rogue mana follows CalcHPMana: 15 + 2*1 + 5 = 22.
            CharVar.MaxMana = 22
            CharVar.CurrMana = 22
            CharVar.BaseMana = 22
            CharVar.ResMagic = 0
            CharVar.ResFire = 0
            CharVar.ResLgtning = 0
        ElseIf CharType = "s" Then
            CharVar.CharArmPrefix = "l"
            CharVar.CharWeapPrefix = "t"
            CharVar.IsRanged = False
            CharVar.Level = 1
            CharVar.BaseStr = 15
            CharVar.CurrStr = 15
            CharVar.BaseMag = 35
            CharVar.CurrMag = 35
            CharVar.BaseDex = 15
            CharVar.CurrDex = 15
            CharVar.BaseVit = 20
            CharVar.CurrVit = 20
            ' Sorcerer HP follows CalcHPMana: 20 + 1*1 + 9 = 30.
            CharVar.MaxHP = 30
            CharVar.CurrHP = 30
            CharVar.BaseHP = 30
            CharVar.MaxMana = 70
            CharVar.CurrMana = 70
            CharVar.BaseMana = 70
            CharVar.ResMagic = 0
            CharVar.ResFire = 0
            CharVar.ResLgtning = 0
        End If
        'common to all chars
        ReDim Preserve CharVar.InvCells(9, 3)
        Items.DefaultCharItemList(CharType)
    End Sub
    ''' <summary>
    ''' Sets per-class asset names and walk speed, and loads attack frame counts for the weapon
    ''' letter NewGame or LoadChar set. It then rebuilds stats. CalcStats must run first because
    ''' CalcAC reads CurrDex and CalcDam reads CurrStr and CurrDex.
    ''' </summary>
    Public Sub LoadDefaults(ByVal CharType As String) 'load settings for char type - also remove previous items
        ' An existing grid of the same bounds keeps its contents, and a Nothing one becomes a
        ' fresh zero grid.
        ReDim Preserve CharVar.InvCells(9, 3)
        If CharType = "w" Then
            ' FolderPrefix names the sprite root that LoadCharPics reads from, and CharPrefix
            ' selects the class formulas in CalcDam, CalcStats and CalcHPMana.
            CharVar.CharPrefix = "w" : CharVar.FolderPrefix = "WarriorGIF" : CharVar.CharWalkSpeed = 50
            GameMenus.GetAttFrames(CharVar.CharWeapPrefix)
            CharVar.SoundPrefix = "Warrior"
        ElseIf CharType = "r" Then
            CharVar.CharPrefix = "r" : CharVar.FolderPrefix = "RogueGIF" : CharVar.CharWalkSpeed = 50
            GameMenus.GetAttFrames(CharVar.CharWeapPrefix)
            CharVar.SoundPrefix = "Rogue"
        ElseIf CharType = "s" Then
            CharVar.CharPrefix = "s" : CharVar.FolderPrefix = "SorcererGIF" : CharVar.CharWalkSpeed = 50
            GameMenus.GetAttFrames(CharVar.CharWeapPrefix)
            CharVar.SoundPrefix = "Sorcerer"
        End If
        CalcStats()
        CalcAC()
        CalcDam()
    End Sub
    ''' <summary>
    ''' Base AC is CurrDex/5 rounded to the nearest whole number with halves to even, so Dex 22
    ''' gives 4 and Dex 23 gives 5. Each of the seven slots then adds its share through UpdateAC.
    ''' Unlike CalcDam and CalcStats, there is no early exit here.
    ''' </summary>
    Public Sub CalcAC() 'do master ac section
        CharVar.AC = (CharVar.CurrDex / 5)
        UpdateAC(CharVar.ItHead)
        UpdateAC(CharVar.ItNeck)
        UpdateAC(CharVar.ItBody)
        UpdateAC(CharVar.ItHand1)
        UpdateAC(CharVar.ItHand2)
        UpdateAC(CharVar.ItRing1)
        UpdateAC(CharVar.ItRing2)
    End Sub
    ''' <summary>
    ''' A broken item adds nothing. Otherwise its AC is added, and if it has affixes the PercentAC
    ''' from Items.FindItAffects adds that share of the item's own AC again, rounded into the Short:
    ''' AC 10 with PercentAC 50 adds 10 + 5 = 15.
    ''' </summary>
    Public Sub UpdateAC(ByVal ItemNo As Short)
        If Items.ItemList(ItemNo).CurrDurability = 0 Then Exit Sub
        CharVar.AC += Items.ItemList(ItemNo).AC
        If (Items.ItemList(ItemNo).Affects = "") Then Exit Sub
        Dim temp As Items.ItemAffects = Items.FindItAffects(ItemNo)
        CharVar.AC += Items.ItemList(ItemNo).AC * (temp.PercentAC / 100)
    End Sub
    ''' <summary>
    ''' Starts from the main-hand weapon's damage range, or 1 to 1 when it is broken, then adds a
    ''' class bonus scaled by level and the per-item affixes. Each bonus is a Double rounded into
    ''' the Short, so small ones vanish: a level-1 warrior with Str 30 adds 0.3, rounded to 0, while
    ''' level 10 with Str 60 adds 6. Rogues use (Str + Dex) * Level / 200 in both modes, and
    ''' warriors and sorcerers go from /100 to /200 when ranged.
    ''' </summary>
    Public Sub CalcDam()
        If Items.ItemList(CharVar.ItHand1).CurrDurability > 0 Then
            CharVar.MinDam = Items.ItemList(CharVar.ItHand1).MinDam
            CharVar.MaxDam = Items.ItemList(CharVar.ItHand1).MaxDam
        Else
            CharVar.MinDam = 1
            CharVar.MaxDam = 1
        End If
        If CharVar.IsRanged = False Then
            If CharVar.CharPrefix = "w" Then
                CharVar.MinDam += ((CharVar.CurrStr * CharVar.Level) / 100)
                CharVar.MaxDam += ((CharVar.CurrStr * CharVar.Level) / 100)
            ElseIf CharVar.CharPrefix = "r" Then
                CharVar.MinDam += ((((CharVar.CurrStr + CharVar.CurrDex)) * CharVar.Level) / 200)
                CharVar.MaxDam += ((((CharVar.CurrStr + CharVar.CurrDex)) * CharVar.Level) / 200)
            ElseIf CharVar.CharPrefix = "s" Then
                CharVar.MinDam += ((CharVar.CurrStr * CharVar.Level) / 100)
                CharVar.MaxDam += ((CharVar.CurrStr * CharVar.Level) / 100)
            End If
        Else
            If CharVar.CharPrefix = "w" Then
                CharVar.MinDam += ((CharVar.CurrStr * CharVar.Level) / 200)
                CharVar.MaxDam += ((CharVar.CurrStr * CharVar.Level) / 200)
            ElseIf CharVar.CharPrefix = "r" Then
                CharVar.MinDam += ((((CharVar.CurrStr + CharVar.CurrDex)) * CharVar.Level) / 200)
                CharVar.MaxDam += ((((CharVar.CurrStr + CharVar.CurrDex)) * CharVar.Level) / 200)
            ElseIf CharVar.CharPrefix = "s" Then
                CharVar.MinDam += ((CharVar.CurrStr * CharVar.Level) / 200)
                CharVar.MaxDam += ((CharVar.CurrStr * CharVar.Level) / 200)
            End If
        End If
        ' When Items.ItemAff holds just one entry and its ItemListLocation is 0, the item passes
        ' are skipped; CalcStats makes the same test.
        If Items.ItemAff.Length = 1 And Items.ItemAff(0).ItemListLocation = 0 Then Exit Sub
        UpdateDam(CharVar.ItHead)
        UpdateDam(CharVar.ItNeck)
        UpdateDam(CharVar.ItBody)
        UpdateDam(CharVar.ItHand1)
        UpdateDam(CharVar.ItHand2)
        UpdateDam(CharVar.ItRing1)
        UpdateDam(CharVar.ItRing2)
    End Sub
    ''' <summary>
    ''' The flat IncDamage is added first, then PercentDamage scales the running total, which
    ''' already includes the weapon, the class bonus and earlier slots, so slot order matters.
    ''' MinDam 4 with IncDamage 2 and PercentDamage 50 becomes 6, then 6 + 3 = 9.
    ''' </summary>
    Public Sub UpdateDam(ByVal ItemNo As Short)
        If Items.ItemList(ItemNo).Affects = "" Or Items.ItemList(ItemNo).CurrDurability = 0 Then Exit Sub
        Dim temp As Items.ItemAffects = Items.FindItAffects(ItemNo)
        CharVar.MinDam += temp.IncDamage 'if weap is a sword that right now has "s14" in affects then chardam = chardam + 14
        CharVar.MaxDam += temp.IncDamage
        CharVar.MinDam += CharVar.MinDam * (temp.PercentDamage / 100)
        CharVar.MaxDam += CharVar.MaxDam * (temp.PercentDamage / 100)
    End Sub
    ''' <summary>
    ''' Rebuilds the current attributes, maximum pools and modifiers from the base values plus every
    ''' equipped item, leaving CurrHP and CurrMana untouched. Each point of Vit or Mag the items
    ''' added, counted as Curr minus Base, raises the pools by a class rate: warrior 2 HP and 1
    ''' mana, rogue 1.5 and 1.5, sorcerer 1 and 2. A rogue with MaxHP 45 and +3 Vit gets 49.5,
    ''' stored as 50 because halves round to even.
    ''' </summary>
    Public Sub CalcStats() 'call this AFTER calc statsHPmana - just increase all stats by the increment given
        CharVar.CurrStr = CharVar.BaseStr
        CharVar.CurrMag = CharVar.BaseMag
        CharVar.CurrDex = CharVar.BaseDex
        CharVar.CurrVit = CharVar.BaseVit
        CharVar.MaxHP = CharVar.BaseHP
        CharVar.MaxMana = CharVar.BaseMana
        CharVar.ResFire = 0
        CharVar.ResLgtning = 0
        CharVar.ResMagic = 0
        CharVar.IncSpellLvl = 0
        CharVar.LessDmgTaken = 0
        CharVar.PercentStealLife = 0
        CharVar.PercentStealMana = 0
        CharVar.FireDam = 0
        CharVar.LightningDam = 0
        ' The early exit also skips the class step, which would add 0 anyway, since without an
        ' item pass Curr equals Base.
        If Items.ItemAff.Length = 1 And Items.ItemAff(0).ItemListLocation = 0 Then Exit Sub
        UpdateStats(CharVar.ItHead)
        UpdateStats(CharVar.ItNeck)
        UpdateStats(CharVar.ItBody)
        UpdateStats(CharVar.ItHand1)
        UpdateStats(CharVar.ItHand2)
        UpdateStats(CharVar.ItRing1)
        UpdateStats(CharVar.ItRing2)
        If CharVar.CharPrefix = "w" Then
            CharVar.MaxHP += ((2 * (CharVar.CurrVit - CharVar.BaseVit)))
            CharVar.MaxMana += ((1 * (CharVar.CurrMag - CharVar.BaseMag)))
        ElseIf CharVar.CharPrefix = "r" Then
            CharVar.MaxHP += ((1.5 * (CharVar.CurrVit - CharVar.BaseVit)))
            CharVar.MaxMana += ((1.5 * (CharVar.CurrMag - CharVar.BaseMag)))
        ElseIf CharVar.CharPrefix = "s" Then
            CharVar.MaxHP += ((1 * (CharVar.CurrVit - CharVar.BaseVit)))
            CharVar.MaxMana += (2 * (CharVar.CurrMag - CharVar.BaseMag))
        End If
    End Sub
    ''' <summary>
    ''' Built from BaseVit and BaseMag only: item bonuses are CalcStats' part. A warrior reaching
    ''' level 2 with Vit 25 gets 50 + 4 + 18 = 72. MaxHP and MaxMana are reset to the base here, so
    ''' CalcStats must follow to re-add items.
    ''' </summary>
    Public Sub CalcHPMana() 'calc BASE HP and base Mana to start each lvl of character with starting at current BaseVit and BaseMag
        ' Any other prefix leaves BaseHP and BaseMana as they were, but the two assignments after
        ' the branch still reset the maximums to them.
        If CharVar.CharPrefix = "w" Then
            CharVar.BaseHP = ((2 * CharVar.BaseVit) + (2 * CharVar.Level) + 18) '+18 total starting at level 1
            CharVar.BaseMana = ((1 * CharVar.BaseMag) + (1 * CharVar.Level) - 1) '=10+0...+1=11
        ElseIf CharVar.CharPrefix = "r" Then
            ' A rogue at level 3 with Vit 20 and Mag 15 gets HP 20 + 6 + 23 = 49 and mana 15 + 6 +
            ' 5 = 26.
            CharVar.BaseHP = ((1 * CharVar.BaseVit) + (2 * CharVar.Level) + 23)
            CharVar.BaseMana = ((1 * CharVar.BaseMag) + (2 * CharVar.Level) + 5)
        ElseIf CharVar.CharPrefix = "s" Then
            CharVar.BaseHP = ((1 * CharVar.BaseVit) + (1 * CharVar.Level) + 9)
            CharVar.BaseMana = ((2 * CharVar.BaseMag) + (2 * CharVar.Level) - 2)
        End If
        CharVar.MaxHP = CharVar.BaseHP
        CharVar.MaxMana = CharVar.BaseMana
    End Sub
    Public Sub UpdateStats(ByVal ItemNo As Short)
        ' A broken item, or one with empty Affects, contributes nothing. Resistances are Bytes: a
        ' negative one (Armor of Gloom's -100, "All Res = 0") brings the total down to 0 at most.
        ' The percentage fields are SBytes, so totals outside -128..127 throw OverflowException.
        If Items.ItemList(ItemNo).Affects = "" Or Items.ItemList(ItemNo).CurrDurability = 0 Then Exit Sub
        Dim temp As Items.ItemAffects = Items.FindItAffects(ItemNo)
        CharVar.CurrStr += temp.IncStr
        CharVar.CurrMag += temp.IncMag
        CharVar.CurrDex += temp.IncDex
        CharVar.CurrVit += temp.IncVit
        CharVar.MaxHP += temp.IncLife
        CharVar.MaxMana += temp.IncMana
        CharVar.ResFire = Math.Max(0, CharVar.ResFire + temp.FireRes)
        CharVar.ResLgtning = Math.Max(0, CharVar.ResLgtning + temp.LightningRes)
        CharVar.ResMagic = Math.Max(0, CharVar.ResMagic + temp.MagicRes)
        CharVar.IncSpellLvl += temp.IncSpellLvl
        CharVar.LessDmgTaken += temp.LessDmgTaken
        CharVar.PercentStealLife += temp.PercentStealLife
        CharVar.PercentStealMana += temp.PercentStealMana
        CharVar.FireDam += temp.FireDam
        CharVar.LightningDam += temp.LightningDam
    End Sub
    ''' <summary>
    ''' Adds experience and raises the level by at most one per call. NextLevelXP returns a
    ''' cumulative total compared with the whole XP, and when it returns 0 the XP is not added at
    ''' all. Example: at level 1 with 1500 XP, gaining 3500 makes 5000, past 2000, so level 2 is
    ''' reached; 5000 also passes 4620, but level 3 waits for the next call.
    ''' </summary>
    Public Sub AddXP(ByVal XP As Long)
        If XP < 0 Then XP = 0
        Dim NextLvlXP As Long = NextLevelXP()
        If NextLvlXP <> 0 Then
            CharVar.XP += XP
            If CharVar.XP >= NextLvlXP Then
                CharVar.DisbPoints += 5
                CharVar.Level += 1
                DiaMain.SoundPlay("titlslct.wav")
                ' CalcHPMana sets the base pools for the new level, and both current pools are
                ' refilled to those base values. CalcStats then adds item bonuses to the maximums,
                ' and CalcAC and CalcDam use the new attributes, with CalcDam also using the new
                ' Level.
                CalcHPMana()
                CharVar.CurrHP = CharVar.BaseHP
                CharVar.MaxHP = CharVar.BaseHP
                CharVar.CurrMana = CharVar.BaseMana
                CharVar.MaxMana = CharVar.BaseMana
                CalcStats()
                CalcAC()
                CalcDam()
                DiaMain.DrawMainBottom(True)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the cumulative XP total that ends the current level, for levels 1 to 50. Any other
    ''' level, including 0, gets 0, which AddXP treats as no further levels.
    ''' </summary>
    Public Function NextLevelXP() As Long
        If CharVar.Level = 1 Then
            Return 2000
        ElseIf CharVar.Level = 2 Then
            Return 4620
        ElseIf CharVar.Level = 3 Then
            Return 8040
        ElseIf CharVar.Level = 4 Then
            Return 12489
        ElseIf CharVar.Level = 5 Then
            Return 18258
        ElseIf CharVar.Level = 6 Then
            Return 25712
        ElseIf CharVar.Level = 7 Then
            Return 35309
        ElseIf CharVar.Level = 8 Then
            Return 47622
        ElseIf CharVar.Level = 9 Then
            Return 63364
        ElseIf CharVar.Level = 10 Then
            Return 83419
        ElseIf CharVar.Level = 11 Then
            Return 108879
        ElseIf CharVar.Level = 12 Then
            Return 141086
        ElseIf CharVar.Level = 13 Then
            Return 181683
        ElseIf CharVar.Level = 14 Then
            Return 231075
        ElseIf CharVar.Level = 15 Then
            Return 313656
        ElseIf CharVar.Level = 16 Then
            Return 424067
        ElseIf CharVar.Level = 17 Then
            Return 571190
        ElseIf CharVar.Level = 18 Then
            Return 766569
        ElseIf CharVar.Level = 19 Then
            Return 1025154
        ElseIf CharVar.Level = 20 Then
            Return 1366227
        ElseIf CharVar.Level = 21 Then
            Return 1814568
        ElseIf CharVar.Level = 22 Then
            Return 2401895
        ElseIf CharVar.Level = 23 Then
            Return 3168651
        ElseIf CharVar.Level = 24 Then
            Return 4166200
        ElseIf CharVar.Level = 25 Then
            Return 5459523
        ElseIf CharVar.Level = 26 Then
            Return 7130496
        ElseIf CharVar.Level = 27 Then
            Return 9281874
        ElseIf CharVar.Level = 28 Then
            Return 12042092
        ElseIf CharVar.Level = 29 Then
            Return 15571031
        ElseIf CharVar.Level = 30 Then
            Return 20066900
        ElseIf CharVar.Level = 31 Then
            Return 25774405
        ElseIf CharVar.Level = 32 Then
            Return 32994399
        ElseIf CharVar.Level = 33 Then
            Return 42095202
        ElseIf CharVar.Level = 34 Then
            Return 53525811
        ElseIf CharVar.Level = 35 Then
            Return 67831218
        ElseIf CharVar.Level = 36 Then
            Return 85670061
        ElseIf CharVar.Level = 37 Then
            Return 107834823
        ElseIf CharVar.Level = 38 Then
            Return 135274799
        ElseIf CharVar.Level = 39 Then
            Return 169122009
        ElseIf CharVar.Level = 40 Then
            Return 210720231
        ElseIf CharVar.Level = 41 Then
            Return 261657253
        ElseIf CharVar.Level = 42 Then
            Return 323800420
        ElseIf CharVar.Level = 43 Then
            Return 399335440
        ElseIf CharVar.Level = 44 Then
            Return 490808349
        ElseIf CharVar.Level = 45 Then
            Return 601170414
        ElseIf CharVar.Level = 46 Then
            Return 733825617
        ElseIf CharVar.Level = 47 Then
            Return 892680222
        ElseIf CharVar.Level = 48 Then
            Return 1082908612
        ElseIf CharVar.Level = 49 Then
            Return 1310707109
        ElseIf CharVar.Level = 50 Then
            Return 1583495809
        Else
            Return 0
        End If
    End Function
#End Region
#Region "Load and save"
    ''' <summary>
    ''' Cuts the sprite sheets into per-frame images. Each sheet is one horizontal strip holding
    ''' every facing's frames in a row, and frame ctr is taken at x = ctr * width. Only every
    ''' FrameSkip-th frame is kept, so DrawChar's indexes divide by FrameSkip too. A warrior with
    ''' letters l and d reads its attack sheet from WarriorGIF\wld\at.png.
    ''' </summary>
    Public Sub LoadCharPics() 'each char type gets 8 pics (north, north west etc)
        'get all attack pics
        Dim ctr As Byte
        Dim tmpImg As Image
        Dim CurrLoc As String
        CurrLoc = CharVar.FolderPrefix & "\" & CharVar.CharPrefix & CharVar.CharArmPrefix & CharVar.CharWeapPrefix & "\"
        ' Existing lists are emptied and reused rather than replaced.
        If IsNothing(CharStand) = False Then
            CharStand.Clear() : CharWalk.Clear() : CharAttack.Clear() : CharHit.Clear() : CharBlock.Clear()
        Else
            CharStand = New List(Of Image)
            CharWalk = New List(Of Image)
            CharAttack = New List(Of Image)
            CharHit = New List(Of Image)
            CharBlock = New List(Of Image)
        End If
        ' GC.Collect followed by WaitForPendingFinalizers forces released frames and sheets to be
        ' collected before the next large sheet is decoded.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        tmpImg = Drawing.DiabGetImage(CurrLoc & "at.png")
        ' Attack frames are 64 * ResType pixels wide, with CAttFrames per facing times 8 facings.
        ' With CAttFrames 16 and FrameSkip 2, ctr runs 0, 2, ..., 126 and gives 64 images, 8 per
        ' facing, matching DrawChar's Facing * 16 / 2 step.
        For ctr = 0 To ((CharVar.CAttFrames * 8) - 1) Step Diablo.FrameSkip
            CharAttack.Add(Drawing.GetPicSection(tmpImg, ((ctr * (64 * Diablo.ResType))), 0, (64 * Diablo.ResType), tmpImg.Height))
        Next
        tmpImg.Dispose()
        tmpImg = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Diablo.ShowProgBar(40)
        tmpImg = Drawing.DiabGetImage(CurrLoc & "aw.png")
        ' The walk sheet always holds 64 frames, eight per facing, each 48 * ResType wide,
        ' matching DrawChar's fixed Facing * 8 walk step.
        For ctr = 0 To 63 Step Diablo.FrameSkip
            CharWalk.Add(Drawing.GetPicSection(tmpImg, ((ctr * (48 * Diablo.ResType))), 0, (48 * Diablo.ResType), tmpImg.Height))
        Next
        tmpImg.Dispose()
        tmpImg = Nothing
        Diablo.ShowProgBar(50)
        tmpImg = Drawing.DiabGetImage(CurrLoc & "as.png")
        ' The standing sheet holds CStandFrames * 8 frames, each 48 * ResType wide.
        For ctr = 0 To ((CharVar.CStandFrames * 8) - 1) Step Diablo.FrameSkip
            CharStand.Add(Drawing.GetPicSection(tmpImg, ((ctr * (48 * Diablo.ResType))), 0, (48 * Diablo.ResType), tmpImg.Height))
        Next
        tmpImg.Dispose()
        tmpImg = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        ' Hit and block sheets come from the class folder's Mag subfolder and depend on the armor
        ' letter, not the weapon. Each holds two sets of frames, CHitFrames * 2 or CBlockFrames *
        ' 2, which GetBlockHitPic chooses between by facing.
        tmpImg = Drawing.DiabGetImage(CharVar.FolderPrefix & "\Mag\" & CharVar.CharArmPrefix & "ht.png")
        For ctr = 0 To ((CharVar.CHitFrames * 2) - 1) Step Diablo.FrameSkip
            CharHit.Add(Drawing.GetPicSection(tmpImg, ((ctr * (48 * Diablo.ResType))), 0, (48 * Diablo.ResType), tmpImg.Height))
        Next
        tmpImg.Dispose()
        tmpImg = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        ' With CBlockFrames 0, no block sheet is read and CharBlock is left empty.
        If CharVar.CBlockFrames > 0 Then
            tmpImg = Drawing.DiabGetImage(CharVar.FolderPrefix & "\Mag\" & CharVar.CharArmPrefix & "bl.png")
            For ctr = 0 To ((CharVar.CBlockFrames * 2) - 1) Step Diablo.FrameSkip
                CharBlock.Add(Drawing.GetPicSection(tmpImg, ((ctr * (48 * Diablo.ResType))), 0, (48 * Diablo.ResType), tmpImg.Height))
            Next
            tmpImg.Dispose()
            tmpImg = Nothing
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End If
    End Sub
    ''' <summary>
    ''' Reads Char.dia, with the name appended directly to Diablo.MainLoc. The file holds one
    ''' comma-separated line of character fields in SaveChar's order, then four lines of ten
    ''' inventory values. Fields go straight into CharVar, which is not cleared first, so fields the
    ''' file lacks keep their previous values.
    ''' </summary>
    Public Sub LoadChar()
        '-------------------------------
        Dim sr As System.IO.StreamReader
        sr = New System.IO.StreamReader(Diablo.MainLoc & "Char.dia")
        Dim lin As String
        Dim PrevPos As Short
        Dim StringPos As Short
        lin = sr.ReadLine()
        PrevPos = 0
        'READ CHAR CHANGEABLES
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.CharName = lin.Substring(PrevPos, (StringPos - PrevPos) - 1) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        ' CByte, CShort and CLng throw when the text is not a number or is out of the target
        ' range, such as a Level above 255.
        CharVar.Level = CByte(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.XP = CLng(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.BaseStr = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.CurrStr = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        '~~~
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.BaseMag = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.CurrMag = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        '~~~
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.BaseDex = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.CurrDex = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        '~~~
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.BaseVit = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.CurrVit = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.DisbPoints = CByte(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.CurrHP = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.MaxHP = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.BaseHP = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        '~~~
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.CurrMana = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.MaxMana = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.BaseMana = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        '~~~
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.AC = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.ToHit = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.MinDam = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.MaxDam = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.ResMagic = CByte(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.ResFire = CByte(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.ResLgtning = CByte(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        '~~~
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.ItHead = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.ItNeck = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.ItBody = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.ItRing1 = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.ItRing2 = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        '~~~
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.ItHand1 = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.ItHand2 = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        'READ STATIC THAT SHOULD NOT CHANGE
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.CharPrefix = lin.Substring(PrevPos, (StringPos - PrevPos) - 1) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.CharArmPrefix = lin.Substring(PrevPos, (StringPos - PrevPos) - 1) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.CharWeapPrefix = lin.Substring(PrevPos, (StringPos - PrevPos) - 1) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.CAttFrames = CByte(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.CStandFrames = CByte(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        ' SaveChar writes this Boolean as True or False, while "0" and "1" are also accepted; any
        ' other text goes through CBool.
        If lin.Substring(PrevPos, (StringPos - PrevPos) - 1) = "0" Then
            CharVar.IsRanged = False
        ElseIf lin.Substring(PrevPos, (StringPos - PrevPos) - 1) = "1" Then
            CharVar.IsRanged = True
        Else
            CharVar.IsRanged = CBool(lin.Substring(PrevPos, (StringPos - PrevPos) - 1))
        End If
        PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.Quick1 = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.Quick2 = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.Quick3 = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.Quick4 = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.Quick5 = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.Quick6 = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        StringPos = InStr(PrevPos + 1, lin, ",")
        CharVar.Quick7 = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
        If InStr(PrevPos + 1, lin, ",") = 0 Then 'no comma to read to so this is the last value in char - need to do this allows me to change the character sheet itself and previous char file remains compatible
            StringPos = Len(lin)
            CharVar.Quick8 = CShort(lin.Substring(PrevPos, (StringPos - PrevPos)))
            ' A line in the shorter layout has no modifier fields, so all six are set to 0.
            CharVar.IncSpellLvl = 0
            CharVar.LessDmgTaken = 0
            CharVar.PercentStealLife = 0 'temp
            CharVar.PercentStealMana = 0
            CharVar.FireDam = 0 'temp
            CharVar.LightningDam = 0
        Else
            ' The longer layout has six more fields after Quick8, and the last of them is read to
            ' the end of the line because no comma follows it.
            StringPos = InStr(PrevPos + 1, lin, ",")
            CharVar.Quick8 = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
            StringPos = InStr(PrevPos + 1, lin, ",")
            CharVar.IncSpellLvl = CSByte(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
            StringPos = InStr(PrevPos + 1, lin, ",")
            CharVar.LessDmgTaken = CSByte(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
            StringPos = InStr(PrevPos + 1, lin, ",")
            CharVar.PercentStealLife = CSByte(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
            StringPos = InStr(PrevPos + 1, lin, ",")
            CharVar.PercentStealMana = CSByte(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
            StringPos = InStr(PrevPos + 1, lin, ",")
            CharVar.FireDam = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
            StringPos = Len(lin)
            CharVar.LightningDam = CShort(lin.Substring(PrevPos, (StringPos - PrevPos)))
        End If
        'read items
        ReDim CharVar.InvCells(9, 3)
        Dim ctr As Byte
        For ctr = 0 To 3
            lin = sr.ReadLine()
            PrevPos = 0
            StringPos = InStr(PrevPos + 1, lin, ",")
            CharVar.InvCells(0, ctr) = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
            StringPos = InStr(PrevPos + 1, lin, ",")
            CharVar.InvCells(1, ctr) = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
            StringPos = InStr(PrevPos + 1, lin, ",")
            CharVar.InvCells(2, ctr) = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
            StringPos = InStr(PrevPos + 1, lin, ",")
            CharVar.InvCells(3, ctr) = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
            StringPos = InStr(PrevPos + 1, lin, ",")
            CharVar.InvCells(4, ctr) = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
            StringPos = InStr(PrevPos + 1, lin, ",")
            CharVar.InvCells(5, ctr) = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
            StringPos = InStr(PrevPos + 1, lin, ",")
            CharVar.InvCells(6, ctr) = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
            StringPos = InStr(PrevPos + 1, lin, ",")
            CharVar.InvCells(7, ctr) = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
            StringPos = InStr(PrevPos + 1, lin, ",")
            CharVar.InvCells(8, ctr) = CShort(lin.Substring(PrevPos, (StringPos - PrevPos) - 1)) : PrevPos = StringPos
            ' The tenth value is read from after the ninth comma to the end of the line.
            StringPos = Len(lin)
            CharVar.InvCells(9, ctr) = CShort(lin.Substring(PrevPos, (StringPos - PrevPos)))
        Next
        sr.Close()
    End Sub
    ''' <summary>
    ''' Writes Char.dia, replacing any previous file, as one comma-separated line of CharVar fields
    ''' followed by four inventory lines. LoadChar reads purely by position, so the field order here
    ''' must stay in step with it. Values are joined with bare commas and no quoting, which is what
    ''' lets LoadChar split them with InStr alone.
    ''' </summary>
    Public Sub SaveChar()
        '---------------------------------
        Dim sw As System.IO.StreamWriter
        sw = New System.IO.StreamWriter(Diablo.MainLoc & "Char.dia", False)
        Dim linToWrite As String
        linToWrite = CharVar.CharName & ","
        linToWrite &= CharVar.Level & ","
        linToWrite &= CharVar.XP & ","
        linToWrite &= CharVar.BaseStr & ","
        linToWrite &= CharVar.CurrStr & ","
        '~~~
        linToWrite &= CharVar.BaseMag & ","
        linToWrite &= CharVar.CurrMag & ","
        '~~~
        linToWrite &= CharVar.BaseDex & ","
        linToWrite &= CharVar.CurrDex & ","
        '~~~
        linToWrite &= CharVar.BaseVit & ","
        linToWrite &= CharVar.CurrVit & ","
        linToWrite &= CharVar.DisbPoints & ","
        linToWrite &= CharVar.CurrHP & ","
        linToWrite &= CharVar.MaxHP & ","
        linToWrite &= CharVar.BaseHP & ","
        '~~~
        linToWrite &= CharVar.CurrMana & ","
        linToWrite &= CharVar.MaxMana & ","
        linToWrite &= CharVar.BaseMana & ","
        '~~~
        linToWrite &= CharVar.AC & ","
        linToWrite &= CharVar.ToHit & ","
        linToWrite &= CharVar.MinDam & ","
        linToWrite &= CharVar.MaxDam & ","
        linToWrite &= CharVar.ResMagic & ","
        linToWrite &= CharVar.ResFire & ","
        linToWrite &= CharVar.ResLgtning & ","
        '~~~
        linToWrite &= CharVar.ItHead & ","
        linToWrite &= CharVar.ItNeck & ","
        linToWrite &= CharVar.ItBody & ","
        linToWrite &= CharVar.ItRing1 & ","
        linToWrite &= CharVar.ItRing2 & ","
        '~~~
        linToWrite &= CharVar.ItHand1 & ","
        linToWrite &= CharVar.ItHand2 & ","
        'Live read and write string ends here
        'write static that needs to remain same value
        linToWrite &= CharVar.CharPrefix & ","
        linToWrite &= CharVar.CharArmPrefix & ","
        linToWrite &= CharVar.CharWeapPrefix & ","
        '~~~
        linToWrite &= CharVar.CAttFrames & ","
        linToWrite &= CharVar.CStandFrames & ","
        ' Concatenating a Boolean yields "True" or "False", which LoadChar's CBool branch reads
        ' back.
        linToWrite &= CharVar.IsRanged & ","
        linToWrite &= CharVar.Quick1 & ","
        linToWrite &= CharVar.Quick2 & ","
        linToWrite &= CharVar.Quick3 & ","
        linToWrite &= CharVar.Quick4 & ","
        linToWrite &= CharVar.Quick5 & ","
        linToWrite &= CharVar.Quick6 & ","
        linToWrite &= CharVar.Quick7 & ","
        linToWrite &= CharVar.Quick8 & ","
        ' These six close the line with no trailing comma, so LoadChar finds a comma after Quick8
        ' and takes its longer-layout branch.
        linToWrite &= CharVar.IncSpellLvl & ","
        linToWrite &= CharVar.LessDmgTaken & ","
        linToWrite &= CharVar.PercentStealLife & ","
        linToWrite &= CharVar.PercentStealMana & ","
        linToWrite &= CharVar.FireDam & ","
        linToWrite &= CharVar.LightningDam
        sw.Write(linToWrite)
        ' The line end is written explicitly as carriage return plus line feed, which ReadLine
        ' treats as one break.
        sw.Write(Chr(13) & Chr(10))
        Dim ctr As Byte
        Dim linct As Byte
        linToWrite = ""
        ' Each inventory line holds InvCells(0..9, row) for one row, with every value followed by
        ' a comma.
        For ctr = 0 To 3
            For linct = 0 To 9
                linToWrite &= CharVar.InvCells(linct, ctr) & ","
            Next
            sw.Write(linToWrite & Chr(13) & Chr(10))
            linToWrite = ""
        Next
        sw.Close()
    End Sub
#End Region
End Module
