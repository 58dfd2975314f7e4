' Runs the main game screen. A timer tick moves the hero through a small state machine held in
' CharAction, updates monsters and missiles, and redraws the parts that changed. Map taps are
' turned into screen cells by ClickCell and GetClickCell, then into talk, attacks, spells,
' pickups, door and chest actions, or walking. Talking is a second state machine: PerTalk holds
' the speaker, TalkAction holds the box mode, and TalkClick maps tap bands to buy lists, gossip
' and quest steps, whose lines LoadTalkString reads and wraps. ExitLevel and ExitLevelPortal stop
' the timer, save the current map and monsters, load the next map, put the hero at screen cell (0,
' 5) and restart the timer. GameVars carries position, map numbers and quest stages, and the Save,
' Load and Delete routines move its files between the game folder and a per-character folder.
Imports System.IO

Public Module DiaMain

''' <summary>
''' Holds a cell position in two ways. ClickCell and GetClickCell return screen-cell offsets, which
''' callers add to ScrLhsX and ScrTopY to get map cells. GetPixelCellLoc returns a pixel offset in
''' the same pair.
''' </summary>
Public Structure CellLoc
    Dim x As Short
    Dim y As Short
End Structure

''' <summary>
''' Facing numbers (0 = south-west, then clockwise) and the MonAction values that the monster code
''' names.
''' </summary>
Public Enum GameConsts As Byte
    FaceSW = 0
    FaceW = 1
    FaceNW = 2
    FaceN = 3
    FaceNE = 4
    FaceE = 5
    FaceSE = 6
    FaceS = 7
    ''' <summary>
    ''' MonPrepare, MonDeath and MonHitTaken reuse the values 2, 4 and 6 of FaceNW, FaceNE and
    ''' FaceSE. A stored GameConsts value alone therefore cannot tell which of the two meanings it
    ''' carries.
    ''' </summary>
    MonPrepare = 2
    MonDeath = 4
    MonHitTaken = 6
End Enum

''' <summary>
''' Holds the state that follows the game across levels and saves. SaveGameVars writes the fields in
''' its own order, not this declaration order, and LoadGameVars reads them back in that same order;
''' the six MapEntry, MapExit and MapQExit fields are not written. Quest fields hold a stage:
''' QuestGen gives 0 to quests left out of this game and 1 to the others, TalkClick moves them on,
''' and the final talk step of each quest speaker sets 10.
''' </summary>
Public Structure GameInfo
    Dim LevelNo As Byte
    ''' <summary>
    ''' ScrLhsX and ScrTopY are the map cell shown at screen cell (0, 0). Adding a screen cell to
    ''' them gives its map cell, as TownClick and MainClick do. The signed type allows the negative
    ''' value that ExitLevel uses for one town landing.
    ''' </summary>
    Dim ScrLhsX As SByte
    Dim ScrTopY As SByte
    ''' <summary>
    ''' CharX, CharY, DestX and DestY are screen cells, not map cells. The hero stands while the two
    ''' pairs are equal. The timer handlers start a walk when the pairs differ and stop it once the
    ''' hero's cell reaches the destination.
    ''' </summary>
    Dim CharX As SByte
    Dim CharY As SByte
    Dim DestX As SByte
    Dim DestY As SByte
    ''' <summary>
    ''' Raw tap position in screen pixels, stored by MainClick before any branch is chosen. That is
    ''' why these two are Short rather than SByte.
    ''' </summary>
    Dim RangedX As Short
    Dim RangedY As Short
    Dim Facing As Byte
    ''' <summary>
    ''' Each MapNNo is the number N in the working file names MapN.dia and MonN.dia for that map.
    ''' SaveAllFiles, LoadAllFiles and DeleteAllFiles build their file names from these, and
    ''' LoadGameVars fills in fixed numbers when a saved value is 0 or missing.
    ''' </summary>
    Dim Map1No As Byte
    Dim Map2No As Byte
    Dim Map3No As Byte
    Dim Map4No As Byte
    Dim Map5No As Byte
    Dim Map6No As Byte
    Dim Map7No As Byte
    Dim Map8No As Byte
    Dim Map9No As Byte
    Dim Map10No As Byte
    Dim Map11No As Byte
    Dim Map12No As Byte
    Dim Map13No As Byte
    Dim Map14No As Byte
    Dim Map15No As Byte
    Dim Map16No As Byte
    ''' <summary>
    ''' Only BeenChurch is read in this module. It is a condition for one OgdenQuest step in
    ''' TalkClick and in TownClick.
    ''' </summary>
    Dim BeenChurch As Boolean
    Dim BeenCatacomb As Boolean
    Dim BeenCaves As Boolean
    Dim BeenHell As Boolean
    ''' <summary>
    ''' Map cell and level of the open town portal, all 0 when there is none. ExitLevelPortal fills
    ''' them when leaving a dungeon level and clears them on the way back.
    ''' </summary>
    Dim TPortalX As Byte
    Dim TPortalY As Byte
    Dim TPortalLvl As Byte
    Dim ButcherQuest As Byte
    Dim GharbadQuest As Byte
    Dim OgdenQuest As Byte
    Dim LeoricQuest As Byte
    Dim WaterQuest As Byte
    Dim RockQuest As Byte
    Dim ValorQuest As Byte
    Dim BlindQuest As Byte
    Dim ZharQuest As Byte
    Dim MushroomQuest As Byte
    Dim AnvilQuest As Byte
    Dim WarlordQuest As Byte
    Dim LachdananQuest As Byte
    Dim BoneQuest As Byte
    Dim LazarusQuest As Byte
    Dim DiabloQuest As Byte
    ''' <summary>
    ''' Landing points read by ExitLevel. With the hero placed at screen cell (0, 5), the hero ends
    ''' one cell left of the stored X, on the stored Y row.
    ''' </summary>
    Dim MapEntryX As Byte
    Dim MapEntryY As Byte
    Dim MapExitX As Byte
    Dim MapExitY As Byte
    Dim MapQExitX As Byte
    Dim MapQExitY As Byte
End Structure

''' <summary>
''' The one shared GameInfo value. Because it is a structure, it is changed field by field in place;
''' a copy taken into a local would not see later changes.
''' </summary>
Public GameVars As GameInfo

''' <summary>
''' Panel pictures loaded once by Load_Main and kept for the whole run. DrawMain and LevelUpClick
''' both use LevelUp's size, to place the level-up button and to hit-test it.
''' </summary>
Dim MainBottom As Image
Dim HBulbTop As Image
Dim MBulbTop As Image
Dim HBulbEmpty As Image
Dim MBulbEmpty As Image
Dim LevelUp As Image
''' <summary>
''' StartMainTimer replaces this timer rather than reusing it, so only one Tick handler is attached
''' at a time.
''' </summary>
Public MainTimer As New Timer
''' <summary>
''' Milliseconds gathered since the hero's last frame step. Each tick adds MainTimer.Interval until
''' the current action's speed is reached. As a Byte, the action speeds and Interval must keep it
''' within 255.
''' </summary>
Dim TimerTick As Byte
''' <summary>
''' Frame index of the hero's current action, counted in steps of FrameSkip frames. It is set to 0
''' whenever CharAction is changed here.
''' </summary>
Public CharActCounter As Byte = 0
''' <summary>
''' Talk-box mode. 0 is the speaker's menu; 1 to 5 are buy lists (AdriaIt, GriswIt, GriswPrIt,
''' PepinIt, or a one-item list); 6 is the gossip list; 7 shows a spoken line from TalkStrArr.
''' </summary>
Public TalkAction As Byte = 0
''' <summary>
''' Page of the open buy list, five items per page. It is reset whenever a talk is opened or left.
''' </summary>
Public TalkCounter As Short = 0
''' <summary>
''' The speaker, or -1 when no talk box is open. 0 to 7 are the townspeople in TownClick's order. 8
''' and above are quest speakers, whose line and sound come from their Case in TalkClick.
''' </summary>
Public PerTalk As SByte = -1
''' <summary>
''' Rows of at most 33 characters, filled by LoadTalkString from the line numbered TalkString.
''' </summary>
Public TalkStrArr As New List(Of String)
''' <summary>
''' While True, every dungeon tick does the full DrawMain(1) redraw instead of the partial one.
''' OnMainTimer reads this flag but does not reset it.
''' </summary>
Public ObjRedraw As Boolean = False

''' <summary>
''' Number of the spoken line among the non-# lines of Dialogue.dia, counting from 1. The same
''' number also names the Goss sound files.
''' </summary>
Dim TalkString As Byte = 0
''' <summary>
''' Set during a tick and read at its end to decide how much of the screen to draw.
''' </summary>
Dim CharRedraw As Boolean = False
Dim MonRedraw As Boolean = False
Dim RangedRedraw As Boolean = False

Public Sub Load_Main()
    ' MainBottom stands for all six pictures, because they are loaded together. A second call
    ' therefore only resets the hero to standing and restarts the timer.
    If MainBottom Is Nothing Then
        MainBottom = DiabGetImage("Main\ScrMain.gif")
        HBulbTop = DiabGetImage("Main\BulbTop0.bmp")
        MBulbTop = DiabGetImage("Main\BulbTop1.bmp")
        HBulbEmpty = DiabGetImage("Main\bulbs0.gif")
        MBulbEmpty = DiabGetImage("Main\bulbs1.gif")
        ' The level-up picture is enlarged by 1.1. DrawMain and LevelUpClick both use the scaled
        ' size, so drawing and hit-testing stay in step.
        LevelUp = PicScale(1.1, DiabGetImage("Main\LvlButton.gif"))
    End If
    ' CharAction 1 is standing, the state in which the timer looks for a new destination.
    CharAction = 1

    StartMainTimer()
End Sub

Public Sub StartMainTimer()
    ' The old timer is disposed and a fresh one is built, so the Tick handler added for the
    ' previous level is not carried over. MainTimer starts as a New Timer, so the first call also
    ' has something to dispose.
    MainTimer.Dispose()
    MainTimer = Nothing
    MainTimer = New Timer()
    MainTimer.Interval = Diablo.TimerInt
    ' LevelNo must already hold the level being entered. Level 0 gets the town handler, which
    ' knows only walking and standing; every other level gets the full handler.
    If GameVars.LevelNo = 0 Then
        AddHandler MainTimer.Tick, AddressOf OnTownTimer
    Else
        AddHandler MainTimer.Tick, AddressOf OnMainTimer
    End If

    MainTimer.Enabled = True
End Sub

''' <summary>
''' Runs each dungeon tick and advances the hero's animation. CharAction 2 walks, 3 attacks, 4
''' casts, and 5 and 6 play CBlockFrames and CHitFrames; 1 and any value not listed use the standing
''' branch. In each state TimerTick gathers milliseconds until that state's speed, then the frame
''' counter moves one step and the mid-action effect fires on its set frame. Monster, missile and
''' container updates run on every tick, and a single draw call at the end covers everything that
''' changed.
''' </summary>
Public Sub OnMainTimer(ByVal source As Object, ByVal e As EventArgs)
    'Handle the character movement
    If CharAction = 3 Then
        If TimerTick >= CharVar.CharAttSpeed Then
            TimerTick = 0
            CharActCounter = CharActCounter + 1
            ' Attack frames run from 0 to (CAttFrames - 1) / FrameSkip and then wrap to 0 while
            ' CharAction stays 3. The hero therefore keeps swinging until a tap changes the
            ' action. With 16 frames and FrameSkip 1, the counter wraps after 15.
            If CharActCounter > (CharVar.CAttFrames - 1) / Diablo.FrameSkip Then
                CharActCounter = 0
            ElseIf CharActCounter = CInt(CharVar.CAttFrames / 3) * 2 / Diablo.FrameSkip Then
                AttackMonster()
            End If
            CharRedraw = True
        Else
            ' Below the speed, the tick only adds time and the frame stays as it is. The monster
            ' and missile updates below still run.
            TimerTick = TimerTick + MainTimer.Interval
        End If
    ElseIf CharAction = 4 Then
        If TimerTick >= CharVar.CharAttSpeed Then
            TimerTick = 0
            CharActCounter = CharActCounter + 1
            ' Casting plays once; after its last frame the hero goes back to standing.
            If CharActCounter > (CharMagFrames - 1) / Diablo.FrameSkip Then
                CharActCounter = 0
                CharAction = 1
            ElseIf CharActCounter = CInt(CharMagFrames / 3) * 2 / Diablo.FrameSkip Then
                ' These spell numbers go through AttackMonster at the two-thirds frame. Every
                ' other spell number goes through CastSpell.
                If ActiveSpell = 1 Or _
                ActiveSpell = 2 Or _
                ActiveSpell = 3 Or _
                ActiveSpell = 6 Or _
                ActiveSpell = 8 Or _
                ActiveSpell = 10 Or _
                ActiveSpell = 12 Or _
                ActiveSpell = 13 Or _
                ActiveSpell = 17 Then
                    AttackMonster()
                Else
                    CastSpell()
                End If
            End If
            CharRedraw = True
        Else
            TimerTick = TimerTick + MainTimer.Interval
        End If
    ElseIf CharAction = 2 Then
        If TimerTick >= CharVar.CharWalkSpeed Then
            TimerTick = 0
            CharActCounter = CharActCounter + 1
            ' A step is 8 frames at FrameSkip 1, with the counter running 0 to 7. At FrameSkip 2
            ' the limit is 7 / 2 = 3.5, so the counter wraps when it reaches 4.
            If CharActCounter > 7 / Diablo.FrameSkip Then
                'Reset character movement counter and see if destination is the path is blocked and adjust accordingly
                CharActCounter = 0
                ' The destination is checked only after a whole step, so a walk always finishes
                ' the step it is in.
                If GameVars.DestX = GameVars.CharX And GameVars.DestY = GameVars.CharY Then CharAction = 1
            ElseIf CharActCounter = 4 / Diablo.FrameSkip Then
                ChangeCharCell()
            End If
            CharRedraw = True
        Else
            TimerTick = TimerTick + MainTimer.Interval
        End If
    ElseIf CharAction = 5 Then
        If TimerTick >= CharVar.CharAttSpeed Then
            TimerTick = 0
            CharActCounter = CharActCounter + 1
            ' Actions 5 and 6 each play once and then hand over to the attack state 3, not to
            ' standing.
            If CharActCounter > (CharVar.CBlockFrames - 1) / Diablo.FrameSkip Then
                CharActCounter = 0
                CharAction = 3
            End If
            CharRedraw = True
        Else
            TimerTick = TimerTick + MainTimer.Interval
        End If
    ElseIf CharAction = 6 Then
        If TimerTick >= CharVar.CharAttSpeed Then
            TimerTick = 0
            CharActCounter = CharActCounter + 1
            If CharActCounter > (CharVar.CHitFrames - 1) / Diablo.FrameSkip Then
                CharActCounter = 0
                CharAction = 3
            End If
            CharRedraw = True
        Else
            TimerTick = TimerTick + MainTimer.Interval
        End If
    Else
        ' Standing uses a fixed 60 ms per frame instead of one of the hero's speeds.
        If TimerTick >= 60 Then
            TimerTick = 0
            CharActCounter = CharActCounter + 1
            If CharActCounter > (CharVar.CStandFrames - 1) / Diablo.FrameSkip Then
                CharActCounter = 0
            Else
                ' A new destination set by a tap starts the walk on the next standing frame step.
                ' The wrap frame skips this test, so the walk can wait one more step.
                If GameVars.DestX <> GameVars.CharX Or GameVars.DestY <> GameVars.CharY Then
                    CharActCounter = 0
                    CharAction = 2
                End If
            End If
            CharRedraw = True
        Else
            TimerTick = TimerTick + MainTimer.Interval
        End If
    End If

    ' These updates run on every tick, whatever the hero is doing. The first two report whether
    ' their part of the screen needs drawing.
    MonRedraw = MonTimerUpdate()
    RangedRedraw = MoveRanged()
    UpdateContainer()

    ' Only one draw happens per tick, largest first. ObjRedraw forces the full redraw, hero or
    ' monster changes get the partial one, and a missile-only change redraws just the missiles.
    ' The Enabled tests skip the last two once the timer has been switched off, as ExitLevel and
    ' ExitLevelPortal do before loading a level.
    If ObjRedraw = True Then
        DrawMain(1)
        CharRedraw = False
    ElseIf (CharRedraw = True Or MonRedraw = True) And MainTimer.Enabled = True Then
        DrawMain(2)
        CharRedraw = False
    ElseIf RangedRedraw = True And MainTimer.Enabled = True Then
        DrawRanged()
    End If
End Sub

''' <summary>
''' Runs each town tick, using the same walking and standing logic as OnMainTimer. TownTimerUpdate
''' replaces the monster, missile and container updates.
''' </summary>
Public Sub OnTownTimer(ByVal source As Object, ByVal e As EventArgs)
    If CharAction = 2 Then
        If TimerTick >= CharVar.CharWalkSpeed Then
            TimerTick = 0
            CharActCounter = CharActCounter + 1
            If CharActCounter > 7 / Diablo.FrameSkip Then
                'Reset character movement counter and see if destination is the path is blocked and adjust accordingly
                CharActCounter = 0
                If GameVars.DestX = GameVars.CharX And GameVars.DestY = GameVars.CharY Then CharAction = 1
            ElseIf CharActCounter = 4 / Diablo.FrameSkip Then
                ChangeCharCell()
            End If
            CharRedraw = True
        Else
            TimerTick = TimerTick + MainTimer.Interval
        End If
    ElseIf CharAction = 1 Then
        If TimerTick >= 60 Then
            TimerTick = 0
            CharActCounter = CharActCounter + 1
            If CharActCounter > (CharVar.CStandFrames - 1) / Diablo.FrameSkip Then
                CharActCounter = 0
            Else
                If GameVars.DestX <> GameVars.CharX Or GameVars.DestY <> GameVars.CharY Then
                    CharActCounter = 0
                    CharAction = 2
                End If
            End If
            CharRedraw = True
        Else
            TimerTick = TimerTick + MainTimer.Interval
        End If
    Else
        ' Attack, spell and other actions have no town branch, so no hero redraw is requested for
        ' them.
        CharRedraw = False
    End If
    MonRedraw = TownTimerUpdate()

    ' Town has no ObjRedraw or missile path; only hero or townspeople changes cause a partial
    ' DrawMain(2).
    If (CharRedraw = True Or MonRedraw = True) And MainTimer.Enabled = True Then
        DrawMain(2)
        CharRedraw = False
    End If
End Sub

''' <summary>
''' Type picks how much is drawn. Type 1 draws the whole screen with MainTop and a rebuilt list of
''' on-screen monsters; type 2 draws the map area for animation; type 3 follows a door or chest
''' change, adding the red top-screen update and leaving out the talk box. Drawing order decides
''' what lies on top: map, hero, monsters, missiles, talk box, panel, then the level-up button and
''' durability icons, with DrawToScreen last to show the result. Any other Type draws only those
''' last three parts.
''' </summary>
Public Sub DrawMain(ByVal Type As Byte)
    If Type = 1 Then
        DrawMapBackGround(1)
        'Update the Top Screen Image
        DiabDrawImage(MainTop, 0, 0)
        DrawChar()
        ' LoadMonScrList runs only on the full redraw; types 2 and 3 draw from the list built
        ' then.
        LoadMonScrList()
        DrawMonsters()
        DrawRanged()
        If PerTalk <> -1 Then DrawTalkBox()
        DrawMainBottom(True)
    ElseIf Type = 2 Then
        ' The partial redraw skips MainTop and the panel picture and redraws only what animates.
        DrawMapBackGround(0)
        DrawChar()
        DrawMonsters()
        DrawRanged()
        If PerTalk <> -1 Then DrawTalkBox()
        DrawMainBottom(False)
    ElseIf Type = 3 Then 'Open/Close Doors/chests etc
        DrawMapBackGround(0)
        DrawChar()
        DrawMonsters()
        DrawRanged()
        ' UpdateTopScreenRed runs only for type 3, which draws no talk box.
        UpdateTopScreenRed()
        DrawMainBottom(True)
    End If
    ' The button shows while unspent points remain, and its x is in unscaled units. With a
    ' 640-pixel panel, a 44-pixel button and ResType 2, x = (640 - 44) / 2 - 10 = 288.
    ' LevelUpClick turns this back into 576 screen pixels.
    If CharVar.DisbPoints > 0 Then
        DiabDrawImage(LevelUp, CShort((MainBottom.Width - LevelUp.Width) / Diablo.ResType - 10), 15)
    End If
    DrawDurabilityIcons()
    DrawToScreen()
End Sub

''' <summary>
''' Shows a warning icon for each equipped item at durability 6 or below. Icons 0–7 are used at 3 or
''' below, and the same icon + 8 at 4–6. Rows stack below the level-up button in this order:
''' ItHand2, ItHand1, ItBody, ItHead. Every icon is placed and cut using DurIcons(0)'s size. The
''' picture sizes are screen pixels, so they are divided by ResType before DrawOverlay doubles them.
''' </summary>
Public Sub DrawDurabilityIcons()
    ' A slot value of 0 means nothing is equipped there. Durability of 3 or less, including 0 and
    ' below, takes the first test, so only values 4 to 6 reach the +8 icons.
    If CharVar.ItHand2 > 0 Then
        If ItemList(CharVar.ItHand2).CurrDurability <= 3 Then
            ' Row 0 sits right under the level-up button, at y = 15 + LevelUp.Height / ResType.
            DrawOverlay(DrGr, New Rectangle(0, 0, DurIcons(0).Width, DurIcons(0).Height), DurIcons(0), CShort((MainBottom.Width - DurIcons(0).Width) / Diablo.ResType - 10), CShort(15 + LevelUp.Height / Diablo.ResType))
        ElseIf ItemList(CharVar.ItHand2).CurrDurability <= 6 Then
            DrawOverlay(DrGr, New Rectangle(0, 0, DurIcons(0).Width, DurIcons(0).Height), DurIcons(8), CShort((MainBottom.Width - DurIcons(0).Width) / Diablo.ResType - 10), CShort(15 + LevelUp.Height / Diablo.ResType))
        End If
    End If
    If CharVar.ItHand1 > 0 Then
        If ItemList(CharVar.ItHand1).CurrDurability <= 3 Then
            ' The hand-1 icon depends on the weapon's picture file. Each of the five names has its
            ' own icon, and a weapon with any other picture shows no icon.
            If FindItType(CharVar.ItHand1).GrPicNo = "Sw012.gif" Then
                DrawOverlay(DrGr, New Rectangle(0, 0, DurIcons(0).Width, DurIcons(0).Height), DurIcons(1), CShort((MainBottom.Width - DurIcons(0).Width) / Diablo.ResType - 10), CShort(15 + (LevelUp.Height + DurIcons(0).Height) / Diablo.ResType))
            ElseIf FindItType(CharVar.ItHand1).GrPicNo = "Ma012.gif" Then
                DrawOverlay(DrGr, New Rectangle(0, 0, DurIcons(0).Width, DurIcons(0).Height), DurIcons(4), CShort((MainBottom.Width - DurIcons(0).Width) / Diablo.ResType - 10), CShort(15 + (LevelUp.Height + DurIcons(0).Height) / Diablo.ResType))
            ElseIf FindItType(CharVar.ItHand1).GrPicNo = "Ax012.gif" Then
                DrawOverlay(DrGr, New Rectangle(0, 0, DurIcons(0).Width, DurIcons(0).Height), DurIcons(5), CShort((MainBottom.Width - DurIcons(0).Width) / Diablo.ResType - 10), CShort(15 + (LevelUp.Height + DurIcons(0).Height) / Diablo.ResType))
            ElseIf FindItType(CharVar.ItHand1).GrPicNo = "Bo012.gif" Then
                DrawOverlay(DrGr, New Rectangle(0, 0, DurIcons(0).Width, DurIcons(0).Height), DurIcons(6), CShort((MainBottom.Width - DurIcons(0).Width) / Diablo.ResType - 10), CShort(15 + (LevelUp.Height + DurIcons(0).Height) / Diablo.ResType))
            ElseIf FindItType(CharVar.ItHand1).GrPicNo = "St012.gif" Then
                DrawOverlay(DrGr, New Rectangle(0, 0, DurIcons(0).Width, DurIcons(0).Height), DurIcons(7), CShort((MainBottom.Width - DurIcons(0).Width) / Diablo.ResType - 10), CShort(15 + (LevelUp.Height + DurIcons(0).Height) / Diablo.ResType))
            End If
        ElseIf ItemList(CharVar.ItHand1).CurrDurability <= 6 Then
            If FindItType(CharVar.ItHand1).GrPicNo = "Sw012.gif" Then
                DrawOverlay(DrGr, New Rectangle(0, 0, DurIcons(0).Width, DurIcons(0).Height), DurIcons(9), CShort((MainBottom.Width - DurIcons(0).Width) / Diablo.ResType - 10), CShort(15 + (LevelUp.Height + DurIcons(0).Height) / Diablo.ResType))
            ElseIf FindItType(CharVar.ItHand1).GrPicNo = "Ma012.gif" Then
                DrawOverlay(DrGr, New Rectangle(0, 0, DurIcons(0).Width, DurIcons(0).Height), DurIcons(12), CShort((MainBottom.Width - DurIcons(0).Width) / Diablo.ResType - 10), CShort(15 + (LevelUp.Height + DurIcons(0).Height) / Diablo.ResType))
            ElseIf FindItType(CharVar.ItHand1).GrPicNo = "Ax012.gif" Then
                DrawOverlay(DrGr, New Rectangle(0, 0, DurIcons(0).Width, DurIcons(0).Height), DurIcons(13), CShort((MainBottom.Width - DurIcons(0).Width) / Diablo.ResType - 10), CShort(15 + (LevelUp.Height + DurIcons(0).Height) / Diablo.ResType))
            ElseIf FindItType(CharVar.ItHand1).GrPicNo = "Bo012.gif" Then
                DrawOverlay(DrGr, New Rectangle(0, 0, DurIcons(0).Width, DurIcons(0).Height), DurIcons(14), CShort((MainBottom.Width - DurIcons(0).Width) / Diablo.ResType - 10), CShort(15 + (LevelUp.Height + DurIcons(0).Height) / Diablo.ResType))
            ElseIf FindItType(CharVar.ItHand1).GrPicNo = "St012.gif" Then
                DrawOverlay(DrGr, New Rectangle(0, 0, DurIcons(0).Width, DurIcons(0).Height), DurIcons(15), CShort((MainBottom.Width - DurIcons(0).Width) / Diablo.ResType - 10), CShort(15 + (LevelUp.Height + DurIcons(0).Height) / Diablo.ResType))
            End If
        End If
    End If
    If CharVar.ItBody > 0 Then
        If ItemList(CharVar.ItBody).CurrDurability <= 3 Then
            ' Each row adds icon heights before dividing. With a 40-pixel button, 32-pixel icons
            ' and ResType 2, the body row is at 15 + (40 + 64) / 2 = 67.
            DrawOverlay(DrGr, New Rectangle(0, 0, DurIcons(0).Width, DurIcons(0).Height), DurIcons(2), CShort((MainBottom.Width - DurIcons(0).Width) / Diablo.ResType - 10), CShort(15 + (LevelUp.Height + DurIcons(0).Height * 2) / Diablo.ResType))
        ElseIf ItemList(CharVar.ItBody).CurrDurability <= 6 Then
            DrawOverlay(DrGr, New Rectangle(0, 0, DurIcons(0).Width, DurIcons(0).Height), DurIcons(10), CShort((MainBottom.Width - DurIcons(0).Width) / Diablo.ResType - 10), CShort(15 + (LevelUp.Height + DurIcons(0).Height * 2) / Diablo.ResType))
        End If
    End If
    If CharVar.ItHead > 0 Then
        If ItemList(CharVar.ItHead).CurrDurability <= 3 Then
            DrawOverlay(DrGr, New Rectangle(0, 0, DurIcons(0).Width, DurIcons(0).Height), DurIcons(3), CShort((MainBottom.Width - DurIcons(0).Width) / Diablo.ResType - 10), CShort(15 + (LevelUp.Height + DurIcons(0).Height * 3) / Diablo.ResType))
        ElseIf ItemList(CharVar.ItHead).CurrDurability <= 6 Then
            DrawOverlay(DrGr, New Rectangle(0, 0, DurIcons(0).Width, DurIcons(0).Height), DurIcons(11), CShort((MainBottom.Width - DurIcons(0).Width) / Diablo.ResType - 10), CShort(15 + (LevelUp.Height + DurIcons(0).Height * 3) / Diablo.ResType))
        End If
    End If
End Sub

''' <summary>
''' Tap check for the quest speaker on level 33. It returns False when the tap hit map cell (17, 14)
''' while GharbadQuest is below 10, after running the next talk step. Returning True tells MainClick
''' to carry on with its usual tap handling.
''' </summary>
Public Function GharbadClick(ByVal x As Short, ByVal y As Short)
    If GameVars.ScrLhsX + x = 17 And GameVars.ScrTopY + y = 14 And GameVars.GharbadQuest < 10 Then
        PerTalk = 11
        TalkAction = 6
        ' The point (85, 56) in unscaled units lies in the first row of the gossip list. With
        ' TalkAction 6, TalkClick therefore runs this speaker's Case for the next quest step.
        TalkClick(85 * Diablo.ResType, 56 * Diablo.ResType)
        Return False
    End If
    Return True
End Function

''' <summary>
''' Same check for level 34 at cell (17, 14), while OgdenQuest is below 9.
''' </summary>
Public Function OgdenClick(ByVal x As Short, ByVal y As Short)
    If GameVars.ScrLhsX + x = 17 And GameVars.ScrTopY + y = 14 And GameVars.OgdenQuest < 9 Then
        PerTalk = 12
        TalkAction = 6
        TalkClick(85 * Diablo.ResType, 56 * Diablo.ResType)
        Return False
    End If
    Return True
End Function

''' <summary>
''' Same check for level 38 at cell (15, 14), while ZharQuest is below 9.
''' </summary>
Public Function ZharClick(ByVal x As Short, ByVal y As Short)
    If GameVars.ScrLhsX + x = 15 And GameVars.ScrTopY + y = 14 And GameVars.ZharQuest < 9 Then
        PerTalk = 17
        TalkAction = 6
        TalkClick(85 * Diablo.ResType, 56 * Diablo.ResType)
        Return False
    End If
    Return True
End Function

''' <summary>
''' Handles a tap while a talk box is open, in screen pixels. Each band is an unscaled range times
''' ResType with both ends excluded, so a tap exactly on a band edge, such as y = 65 * ResType,
''' matches no row. Taps outside x 84 to 237 are ignored. TalkAction chooses between the menu, a buy
''' list, the gossip list and a spoken line.
''' </summary>
Public Sub TalkClick(ByVal x As Integer, ByVal y As Integer)
    If x > 84 * Diablo.ResType And x < 237 * Diablo.ResType Then
        ' Menu rows for TalkAction 0. The bottom row closes the box, the first row opens the
        ' gossip list, and the rows below depend on who is speaking.
        If TalkAction = 0 Then
            ' Closing clears PerTalk and redraws everything, which removes the box.
            If y > 120 * Diablo.ResType And y < 131 * Diablo.ResType Then
                PerTalk = -1
                TalkAction = 0
                DrawMain(1)
            ElseIf y > 55 * Diablo.ResType And y < 65 * Diablo.ResType Then
                TalkAction = 6
            ElseIf y > 65 * Diablo.ResType And y < 75 * Diablo.ResType Then
                ' Second menu row. PerTalk 2, 4 and 6 open buy lists 2, 4 and 1, and PerTalk 7
                ' opens the one-item list 5 after taking 50 gold. PerTalk 3 identifies items for
                ' 100 gold and stays in the menu. When RemInvGold returns False, nothing else
                ' happens.
                Select Case PerTalk
                    Case 2
                        TalkAction = 2
                    Case 3
                        If RemInvGold(100) Then
                            SoundPlay("Misc\cast9.wav")
                            ' The inventory grid is 10 columns by 4 rows, and a cell value above 0
                            ' is an index into ItemList.
                            For i1 As Byte = 0 To 3
                                For i2 As Byte = 0 To 9
                                    If CharVar.InvCells(i2, i1) > 0 Then
                                        ItemList(CharVar.InvCells(i2, i1)).Identified = True
                                    End If
                                Next
                            Next
                            ' The seven equipment slots are identified the same way, using
                            ' whatever ItemList index each slot holds.
                            ItemList(CharVar.ItBody).Identified = True
                            ItemList(CharVar.ItHand1).Identified = True
                            ItemList(CharVar.ItHand2).Identified = True
                            ItemList(CharVar.ItHead).Identified = True
                            ItemList(CharVar.ItNeck).Identified = True
                            ItemList(CharVar.ItRing1).Identified = True
                            ItemList(CharVar.ItRing2).Identified = True
                        End If
                    Case 4
                        TalkAction = 4
                    Case 5
                    Case 7
                        If RemInvGold(50) Then TalkAction = 5
                    Case 6
                        TalkAction = 1
                End Select
            ElseIf y > 75 * Diablo.ResType And y < 85 * Diablo.ResType Then
                ' Only PerTalk 2 has a third row, which opens buy list 3.
                Select Case PerTalk
                    Case 2
                        TalkAction = 3
                    Case Else
                End Select
            ElseIf y > 85 * Diablo.ResType And y < 95 * Diablo.ResType Then
                ' For PerTalk 2 and 6 this row closes the talk and sets SellItem. LowerClick is
                ' then called with a fixed point below MainTop, so the flag is already set when
                ' that tap is handled.
                Select Case PerTalk
                    Case 6
                        PerTalk = -1
                        TalkAction = 0
                        SellItem = True
                        LowerClick(280 * Diablo.ResType, 5 * Diablo.ResType + MainTop.Height)
                    Case 2
                        PerTalk = -1
                        TalkAction = 0
                        SellItem = True
                        LowerClick(280 * Diablo.ResType, 5 * Diablo.ResType + MainTop.Height)
                    Case Else
                End Select
            ElseIf y > 95 * Diablo.ResType And y < 105 * Diablo.ResType Then
                ' Repair works the same way through RepairItem, for PerTalk 2 only.
                Select Case PerTalk
                    Case 2
                        PerTalk = -1
                        TalkAction = 0
                        RepairItem = True
                        LowerClick(280 * Diablo.ResType, 5 * Diablo.ResType + MainTop.Height)
                    Case Else
                End Select
            End If
        Else
            If y > 120 * Diablo.ResType And y < 131 * Diablo.ResType Then
                ' Quest speakers (8 and above) close the box. Townspeople go back to their menu,
                ' with the spoken line reset. Both reset the paging or scroll line.
                If PerTalk >= 8 Then
                    PerTalk = -1
                Else
                    TalkString = 0
                End If
                TalkCounter = 0
                TalkAction = 0
                DrawMain(1)
            ElseIf TalkAction <= 5 Then
                ' TalkAction 1 to 5 is a buy list. The row under the items pages through the list,
                ' and the five item rows buy that row of the current page.
                If y > 110 * Diablo.ResType And y < 120 * Diablo.ResType Then
                    Dim ItCount As Byte
                    Select Case TalkAction
                        Case 1
                            ItCount = AdriaIt.Count
                        Case 2
                            ItCount = GriswIt.Count
                        Case 3
                            ItCount = GriswPrIt.Count
                        Case 4
                            ItCount = PepinIt.Count
                        Case 5
                            ItCount = 1
                    End Select
                    ' Paging wraps after the last page. With 12 items, counters 0 and 1 move on
                    ' because 5 and 10 are not above 12, while counter 2 gives 15 and goes back to
                    ' page 0. ItCount is a Byte, so list counts must stay below 256.
                    If TalkCounter * 5 + 5 > ItCount Then
                        TalkCounter = 0
                    Else
                        TalkCounter = TalkCounter + 1
                    End If
                ElseIf y > 55 * Diablo.ResType And y < 65 * Diablo.ResType Then
                    ' BuyItem gets the row on the current page, 0 to 4.
                    BuyItem(0)
                ElseIf y > 65 * Diablo.ResType And y < 75 * Diablo.ResType Then
                    BuyItem(1)
                ElseIf y > 75 * Diablo.ResType And y < 85 * Diablo.ResType Then
                    BuyItem(2)
                ElseIf y > 85 * Diablo.ResType And y < 95 * Diablo.ResType Then
                    BuyItem(3)
                ElseIf y > 95 * Diablo.ResType And y < 105 * Diablo.ResType Then
                    BuyItem(4)
                End If
            ElseIf TalkAction = 6 Then
                ' First row of the gossip list: the speaker's own line. Townspeople get a random
                ' line from their range; Random.Next excludes its upper bound, so PerTalk 0 gives
                ' 50 to 57. Quest speakers move their quest on by one stage per tap.
                If y > 55 * Diablo.ResType And y < 65 * Diablo.ResType Then
                    Dim r As New Random
                    Select Case PerTalk
                        Case 0
                            TalkString = r.Next(50, 58)
                            SoundPlay("Town\Ogden\Goss" & TalkString & ".wav")
                        Case 1
                            TalkString = r.Next(58, 66)
                            SoundPlay("Town\Gillian\Goss" & TalkString & ".wav")
                        Case 2
                            TalkString = r.Next(21, 32)
                            SoundPlay("Town\Griswald\Goss" & TalkString & ".wav")
                        Case 3
                            TalkString = r.Next(1, 10)
                            SoundPlay("Town\Cain\Goss" & TalkString & ".wav")
                        Case 4
                            TalkString = r.Next(41, 50)
                            SoundPlay("Town\Pepin\Goss" & TalkString & ".wav")
                        Case 5
                            TalkString = r.Next(66, 76)
                            SoundPlay("Town\Farnham\Goss" & TalkString & ".wav")
                        Case 6
                            TalkString = r.Next(10, 21)
                            SoundPlay("Town\Adria\Goss" & TalkString & ".wav")
                        Case 7
                            TalkString = r.Next(32, 41)
                            SoundPlay("Town\Wirt\Goss" & TalkString & ".wav")
                        Case 8
                            TalkString = 77
                            SoundPlay("Town\wound01.wav")
                        Case 9
                            ' TownClick opens this speaker when WaterQuest is 1 or 9. Stage 1
                            ' moves to 2; any other stage gives the reward and ends the quest at
                            ' 10.
                            If GameVars.WaterQuest = 1 Then
                                TalkString = 86
                                SoundPlay("Town\Pepin\Goss86.wav")
                                GameVars.WaterQuest = 2
                            Else
                                TalkString = 95
                                GameVars.WaterQuest = 10
                                ' The reward item is appended to ItemList. Length is the next free
                                ' index, and ReDim Preserve to that index adds exactly one entry,
                                ' so with 40 items i is 40 and the array grows to 41. AddTreasure
                                ' then places the item on map cell (5, 21).
                                Dim i As Short = ItemList.Length
                                ReDim Preserve ItemList(i)
                                ItemList(i).ItType = "Ring of Truth"
                                ItemList(i).MagNo = DefaultMagicItem(i)
                                GetItUnique(i, 1, "Ring of Truth")
                                ItemList(i).Identified = False
                                AddTreasure(5, 21, i)
                                SoundPlay("Town\Pepin\Goss95.wav")
                            End If
                        Case 10
                            ' ElseIf order allows one step per tap, and LeoricQuest steps are
                            ' tried before OgdenQuest steps. This matches the conditions TownClick
                            ' checks for PerTalk 0.
                            If GameVars.LeoricQuest = 1 Then
                                TalkString = 96
                                SoundPlay("Town\Ogden\Goss96.wav")
                                GameVars.LeoricQuest = 2
                            ElseIf GameVars.LeoricQuest = 9 Then
                                TalkString = 105
                                SoundPlay("Town\Ogden\Goss105.wav")
                                GameVars.LeoricQuest = 10
                            ElseIf GameVars.OgdenQuest = 1 And GameVars.BeenChurch = True Then
                                TalkString = 110
                                SoundPlay("Town\Ogden\Goss110.wav")
                                GameVars.OgdenQuest = 2
                            ElseIf GameVars.OgdenQuest = 9 Then
                                TalkString = 121
                                GameVars.OgdenQuest = 10
                                ' The sign is taken out of the inventory before the reward is
                                ' created and placed on cell (11, 18).
                                RemoveFromInvType("Ogden's Sign")
                                Dim i As Short = ItemList.Length
                                ReDim Preserve ItemList(i)
                                ItemList(i).ItType = "Harlequin Crest"
                                ItemList(i).MagNo = DefaultMagicItem(i)
                                GetItUnique(i, 1, "Harlequin Crest")
                                ItemList(i).Identified = False
                                AddTreasure(11, 18, i)
                                SoundPlay("Town\Ogden\Goss121.wav")
                            End If
                        Case 11
                            ' Four taps take GharbadQuest from 1 to 10. The second tap also drops
                            ' a level-7 monster item on cell (18, 14).
                            If GameVars.GharbadQuest = 1 Then
                                TalkString = 106
                                SoundPlay("Gharbad\garbud01.wav")
                                GameVars.GharbadQuest = 2
                            ElseIf GameVars.GharbadQuest = 2 Then
                                AddTreasure(18, 14, GenerateMonItem(7, True))
                                TalkString = 107
                                SoundPlay("Gharbad\garbud02.wav")
                                GameVars.GharbadQuest = 3
                            ElseIf GameVars.GharbadQuest = 3 Then
                                TalkString = 108
                                SoundPlay("Gharbad\garbud03.wav")
                                GameVars.GharbadQuest = 4
                            ElseIf GameVars.GharbadQuest = 4 Then
                                TalkString = 109
                                SoundPlay("Gharbad\garbud04.wav")
                                GameVars.GharbadQuest = 10
                            End If
                        Case 12
                            ' Stage 3 or 4 moves to 8 only when the sign is in the inventory.
                            ' Without it, TalkString 119 plays and the stage stays.
                            If GameVars.OgdenQuest < 3 Then
                                TalkString = 118
                                SoundPlay("Snotspill\snot01.wav")
                                GameVars.OgdenQuest = 3
                            ElseIf GameVars.OgdenQuest = 3 Or GameVars.OgdenQuest = 4 Then
                                If Not InInv("Ogden's Sign") Then
                                    TalkString = 119
                                    SoundPlay("Snotspill\snot02.wav")
                                Else
                                    TalkString = 120
                                    SoundPlay("Snotspill\snot03.wav")
                                    GameVars.OgdenQuest = 8
                                End If
                            End If
                        Case 13
                            ' RockQuest 2 moves to 3 with TalkString 122. Stage 9 takes the rock,
                            ' ends the quest at 10 and places the reward on cell (11, 22).
                            If GameVars.RockQuest = 2 Then
                                TalkString = 122
                                SoundPlay("Town\Griswald\Goss122.wav")
                                GameVars.RockQuest = 3
                            ElseIf GameVars.RockQuest = 9 Then
                                TalkString = 131
                                GameVars.RockQuest = 10
                                RemoveFromInvType("Magic Rock")
                                Dim i As Short = ItemList.Length
                                ReDim Preserve ItemList(i)
                                ItemList(i).ItType = "Empyrean Band"
                                ItemList(i).MagNo = DefaultMagicItem(i)
                                GetItUnique(i, 1, "Empyrean Band")
                                ItemList(i).Identified = False
                                AddTreasure(11, 22, i)
                                SoundPlay("Town\Griswald\Goss131.wav")
                            End If
                        Case 14
                            ' Speakers 14 to 16 are opened from MainClick by HasObject 22 on
                            ' levels 35 to 37. Their lines play from the hero's own sound folder,
                            ' CharVar.SoundPrefix.
                            TalkString = 132
                            SoundPlay(CharVar.SoundPrefix & "\Valor.wav")
                            GameVars.ValorQuest = 3
                        Case 15
                            TalkString = 141
                            SoundPlay(CharVar.SoundPrefix & "\Blind.wav")
                            GameVars.BlindQuest = 3
                        Case 16
                            ' BoneQuest 2 jumps to 4, and stage 9 ends the quest at 10 and clears
                            ' PerTalk.
                            If GameVars.BoneQuest = 2 Then
                                TalkString = 150
                                SoundPlay(CharVar.SoundPrefix & "\Bone.wav")
                                GameVars.BoneQuest = 4
                            ElseIf GameVars.BoneQuest = 9 Then
                                GameVars.BoneQuest = 10
                                PerTalk = -1
                                TalkAction = 0
                            End If
                        Case 17
                            ' ZharQuest steps at stages 1, 2 and 9. The first drops a level-16
                            ' book on cell (16, 14), and stage 9 ends the quest at 10 and clears
                            ' PerTalk.
                            If GameVars.ZharQuest = 1 Then
                                AddTreasure(16, 14, GenerateBookItem(16, "Shelf"))
                                TalkString = 159
                                SoundPlay("Zhar\Zhar01.wav")
                                GameVars.ZharQuest = 2
                            ElseIf GameVars.ZharQuest = 2 Then
                                TalkString = 160
                                SoundPlay("Zhar\Zhar02.wav")
                                GameVars.ZharQuest = 9
                            ElseIf GameVars.ZharQuest = 9 Then
                                GameVars.ZharQuest = 10
                                SoundPlay(CharVar.SoundPrefix & "\Zhar.wav")
                                PerTalk = -1
                                TalkAction = 0
                            End If
                        Case 18
                            ' Each MushroomQuest step needs both the stage and the named item, and
                            ' the item is removed as the stage moves on. Stages 3, 4 and 6 have no
                            ' step here.
                            If GameVars.MushroomQuest = 2 And InInv("Fungal Tome") Then
                                TalkString = 161
                                SoundPlay("Town\Adria\Goss161.wav")
                                GameVars.MushroomQuest = 3
                                RemoveFromInvType("Fungal Tome")
                            ElseIf GameVars.MushroomQuest = 5 And InInv("Giant Mushroom") Then
                                TalkString = 170
                                SoundPlay("Town\Adria\Goss170.wav")
                                GameVars.MushroomQuest = 6
                                RemoveFromInvType("Giant Mushroom")
                            ElseIf GameVars.MushroomQuest = 7 And InInv("Demon's Brain") Then
                                ' Unlike the other rewards, this item gets LoadItemDefaults
                                ' instead of the unique-item setup, and it lands on cell (5, 21).
                                Dim i As Short = ItemList.Length
                                ReDim Preserve ItemList(i)
                                ItemList(i).ItType = "Spectral Elixir"
                                LoadItemDefaults(i)
                                AddTreasure(5, 21, i)
                                TalkString = 171
                                SoundPlay("Town\Pepin\Goss171.wav")
                                GameVars.MushroomQuest = 8
                                RemoveFromInvType("Demon's Brain")
                            ElseIf GameVars.MushroomQuest = 8 And InInv("Spectral Elixir") Then
                                TalkString = 172
                                SoundPlay("Town\Adria\Goss172.wav")
                                GameVars.MushroomQuest = 10
                                PerTalk = -1
                                TalkAction = 0
                            End If
                    End Select
                    ' Whatever the Case did, the box then loads TalkString's line and switches to
                    ' TalkAction 7.
                    LoadTalkString()
                    TalkAction = 7
                ElseIf y > 66 * Diablo.ResType And y < 132 * Diablo.ResType Then
                    ' Row is the floor of (y / ResType - 66) / 11. For example, with ResType 2 and
                    ' y 161: 80.5 - 66 = 14.5, 14.5 Mod 11 = 3.5, and (14.5 - 3.5) / 11 = 1.
                    Dim Row As Byte = ((y / Diablo.ResType) - 66 - ((y / Diablo.ResType) - 66) Mod 11) / 11
                    ' Only townspeople 0 to 7 have a Case here. The row picks the quest line, and
                    ' the sound comes from that speaker's folder.
                    Select Case PerTalk
                        Case 0
                            TalkString = GetQuestGossTalkString(Row)
                            SoundPlay("Town\Ogden\Goss" & TalkString & ".wav")
                        Case 1
                            TalkString = GetQuestGossTalkString(Row)
                            SoundPlay("Town\Gillian\Goss" & TalkString & ".wav")
                        Case 2
                            TalkString = GetQuestGossTalkString(Row)
                            SoundPlay("Town\Griswald\Goss" & TalkString & ".wav")
                        Case 3
                            TalkString = GetQuestGossTalkString(Row)
                            SoundPlay("Town\Cain\Goss" & TalkString & ".wav")
                        Case 4
                            TalkString = GetQuestGossTalkString(Row)
                            SoundPlay("Town\Pepin\Goss" & TalkString & ".wav")
                        Case 5
                            TalkString = GetQuestGossTalkString(Row)
                            SoundPlay("Town\Farnham\Goss" & TalkString & ".wav")
                        Case 6
                            TalkString = GetQuestGossTalkString(Row)
                            SoundPlay("Town\Adria\Goss" & TalkString & ".wav")
                        Case 7
                            TalkString = GetQuestGossTalkString(Row)
                            SoundPlay("Town\Wirt\Goss" & TalkString & ".wav")
                    End Select
                    LoadTalkString()
                    TalkAction = 7
                End If
            End If
        End If
    End If
End Sub

''' <summary>
''' Map taps in town. The townspeople stand at fixed cells, listed in PerTalk order 0–7; the
''' wounded townsman (PerTalk 8) stands at (27, 6) while ButcherQuest is 1.
''' </summary>
Public Sub TownClick(ByVal x As Short, ByVal y As Short)
    ' LevelUpClick takes the tap first when the talk box is open or the level-up button was hit.
    If LevelUpClick(x, y) Then Exit Sub
    Dim c As CellLoc = ClickCell(x, y)
    Dim MapX As Short = GameVars.ScrLhsX + c.x
    Dim MapY As Short = GameVars.ScrTopY + c.y
    ' TownX(i) and TownY(i) give the map cell of townsperson i. For example, a tap on map cell
    ' (11, 14) opens PerTalk 1.
    Dim TownX() As Short = {11, 11, 11, 7, 5, 1, 28, 18}
    Dim TownY() As Short = {19, 14, 23, 24, 20, 26, 30, 2}
    For i As SByte = 0 To 7
        If MapX = TownX(i) And MapY = TownY(i) Then
            TalkCounter = 0
            TalkAction = 0
            PerTalk = i
            ' A pending quest step is spoken at once, through its quest speaker's Case in TalkClick.
            If i = 0 And (GameVars.LeoricQuest = 1 Or GameVars.LeoricQuest = 9 Or (GameVars.OgdenQuest = 1 And GameVars.BeenChurch) Or GameVars.OgdenQuest = 9) Then
                QuestTalk(10)
            ElseIf i = 2 And (GameVars.RockQuest = 2 Or GameVars.RockQuest = 9) Then
                QuestTalk(13)
            ElseIf i = 4 And (GameVars.WaterQuest = 1 Or GameVars.WaterQuest = 9) Then
                QuestTalk(9)
            ElseIf (i = 4 And GameVars.MushroomQuest = 7 And InInv("Demon's Brain")) Or (i = 6 And ((GameVars.MushroomQuest = 2 And InInv("Fungal Tome")) Or (GameVars.MushroomQuest = 5 And InInv("Giant Mushroom")) Or (GameVars.MushroomQuest = 8 And InInv("Spectral Elixir")))) Then
                QuestTalk(18)
            Else
                TownMeetSound(i)
            End If
            DrawMain(1)
            Exit Sub
        End If
    Next
    ' The wounded townsman moves ButcherQuest from 1 to 2 as the talk opens.
    If MapX = 27 And MapY = 6 And GameVars.ButcherQuest = 1 Then
        GameVars.ButcherQuest = 2
        TalkCounter = 0
        QuestTalk(8)
        DrawMain(1)
    ElseIf Not PickUpItem(MapX, MapY) Then
        GameVars.DestX = c.x
        GameVars.DestY = c.y
    End If
End Sub

''' <summary>
''' Map taps in the dungeon: quest speakers, then spells, attacks, adjacent items and objects, and
''' otherwise a walk to the tapped cell.
''' </summary>
Public Sub MainClick(ByVal x As Short, ByVal y As Short)
    If LevelUpClick(x, y) Then Exit Sub
    Dim c As CellLoc = ClickCell(x, y)
    ' On the three quest-speaker levels, the speaker's tap check runs first and ends the tap if it
    ' started a talk.
    If GameVars.LevelNo = 33 Then
        If Not GharbadClick(c.x, c.y) Then Exit Sub
    ElseIf GameVars.LevelNo = 34 Then
        If Not OgdenClick(c.x, c.y) Then Exit Sub
    ElseIf GameVars.LevelNo = 38 Then
        If Not ZharClick(c.x, c.y) Then Exit Sub
    End If
    Dim MapX As Short = GameVars.ScrLhsX + c.x
    Dim MapY As Short = GameVars.ScrTopY + c.y
    ' The map is 32 by 32 cells, so monster info is written only for a tap inside 0 to 31.
    If MapX >= 0 And MapY >= 0 And MapX <= 31 And MapY <= 31 Then WriteMonsterInfo(MapX, MapY)
    ' The raw tap in pixels is kept in RangedX and RangedY for the ranged code.
    GameVars.RangedX = x
    GameVars.RangedY = y
    Dim Cell As MapCell = GetMapSquare(MapX, MapY)
    ' Adjacent means at most one cell away on each axis from the hero's map cell, with the hero's
    ' own cell included.
    Dim Adjacent As Boolean = IsAdjacent(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY, MapX, MapY)
    ' The SpellOnly and SwingOnly modes act on any tap, and the hero turns to the tapped cell. In
    ' SpellOnly mode with a spell chosen, the cast starts. With SwingOnly set the hero only turns,
    ' and CharAction is not changed here.
    If (Diablo.SpellOnly And ActiveSpell <> -1) Or Diablo.SwingOnly Then
        FaceCell(c)
        If Not Diablo.SwingOnly Then
            CharActCounter = 0
            CharAction = 4
        End If
    ElseIf Cell.HasMonster Then
        ' A ranged hero attacks any monster cell. A melee hero attacks only when next to the
        ' monster and otherwise walks to the tapped cell.
        If CharVar.IsRanged Or Adjacent Then
            FaceCell(c)
            CharActCounter = 0
            CharAction = 3
        Else
            GameVars.DestX = c.x
            GameVars.DestY = c.y
        End If
    ElseIf PickUpItem(MapX, MapY) Then
    ElseIf Adjacent And Not (c.x = GameVars.CharX And c.y = GameVars.CharY) And (Cell.CellBg = 5 Or Cell.CellBg = 6 Or Cell.CellBg = 11 Or Cell.HasObject = 1 Or Cell.HasObject = 3 Or Cell.HasObject = 5 Or Cell.HasObject = 9 Or Cell.HasObject = 11) Then
        ' Reached only for a neighbouring cell other than the hero's own. CellBg 5 and 6 are
        ' doors, opened and closed; CellBg 11 is the "Sarc" container; HasObject 9 and 11 are the
        ' "Shelf" and "Stand" sources; 1, 3 and 5 are chests. For chests and book sources, adding
        ' 1 to HasObject moves it off these values, so the same cell does not open twice.
        If Cell.CellBg = 5 Then
            SoundPlay("obj\dooropen.wav")
            OpenDoor(MapX, MapY)
        ElseIf Cell.CellBg = 6 Then
            SoundPlay("obj\doorclos.wav")
            CloseDoor(MapX, MapY)
        ElseIf Cell.CellBg = 11 Then
            SoundPlay("obj\sarc.wav")
            MapList(MapX, MapY).HasObject = 13
            ' The "Sarc" item level is twice LevelNo, converted to a Byte.
            AddTreasure(MapX, MapY, GenerateContainerItem(CByte(GameVars.LevelNo * 2), "Sarc", MapX, MapY))
        ElseIf Cell.HasObject = 9 Or Cell.HasObject = 11 Then
            SoundPlay(If(Cell.HasObject = 9, "obj\flipbook.wav", "obj\flipscrl.wav"))
            MapList(MapX, MapY).HasObject += 1
            AddTreasure(MapX, MapY, GenerateBookItem(GameVars.LevelNo, If(Cell.HasObject = 9, "Shelf", "Stand")))
        Else
            SoundPlay("obj\chest.wav")
            MapList(MapX, MapY).HasObject += 1
            Dim Rnd As New Random
            ' The loop bound is inclusive, so a chest yields GetChestItemCount + 1 items: a count
            ' of 0 still gives one item, and 2 gives three. The roll passed in is 1 to 1000.
            For i As Byte = 0 To GetChestItemCount(CShort(Rnd.Next(1, 1001)), MapX, MapY)
                AddTreasure(MapX, MapY, GenerateContainerItem(GameVars.LevelNo, "Chest", MapX, MapY))
            Next
        End If
        DrawMain(1)
    ElseIf Cell.HasObject = 22 And GameVars.LevelNo >= 35 And GameVars.LevelNo <= 37 Then
        ' HasObject 22 on levels 35, 36 and 37 opens quest speakers 14, 15 and 16, since the
        ' speaker is LevelNo - 21.
        QuestTalk(GameVars.LevelNo - 21)
        DrawMain(1)
    Else
        ' A plain walk. Actions 3, 5 and 6 are cut to standing. The standing branch of OnMainTimer
        ' then starts the walk, because the destination now differs from the hero's cell.
        GameVars.DestX = c.x
        GameVars.DestY = c.y
        If CharAction = 3 Or CharAction = 5 Or CharAction = 6 Then
            CharAction = 1
            CharActCounter = 0
        End If
    End If
End Sub

''' <summary>
''' Shared first steps of both map taps: a tap while the talk box is open goes to TalkClick, and a
''' tap on the level-up button opens the character panel as the lower panel's button does.
''' </summary>
Private Function LevelUpClick(ByVal x As Short, ByVal y As Short) As Boolean
    If PerTalk <> -1 Then
        TalkClick(x, y)
        Return True
    End If
    ' The button's left edge in screen pixels, matching DrawMain's placement. For the same sizes
    ' and ResType 2, it is 640 - 44 - 2 * 10 = 576.
    Dim lx As Short = MainBottom.Width - LevelUp.Width - 10 * Diablo.ResType
    If CharVar.DisbPoints > 0 And x >= lx And x < lx + LevelUp.Width And y >= 15 * Diablo.ResType And y < 15 * Diablo.ResType + LevelUp.Height Then
        LowerClick(5 * Diablo.ResType, 5 * Diablo.ResType + MainTop.Height)
        Return True
    End If
    Return False
End Function

''' <summary>
''' Opens a quest speaker's talk and plays its next step, as GharbadClick does.
''' </summary>
Private Sub QuestTalk(ByVal Speaker As SByte)
    ' The fixed point (85, 56) times ResType lies inside x 84 to 237 and inside the first row
    ' band, so with TalkAction 6 TalkClick runs the speaker's Case.
    PerTalk = Speaker
    TalkAction = 6
    TalkClick(85 * Diablo.ResType, 56 * Diablo.ResType)
End Sub

''' <summary>
''' Turns the hero towards screen cell c without walking there.
''' </summary>
Private Sub FaceCell(ByVal c As CellLoc)
    ' The facing is taken while DestX and DestY hold the tapped cell. Putting them back on the
    ' hero's cell afterwards stops the standing branch of the timer from starting a walk.
    GameVars.DestX = c.x
    GameVars.DestY = c.y
    GameVars.Facing = GetAttDir()
    GameVars.DestX = GameVars.CharX
    GameVars.DestY = GameVars.CharY
End Sub

''' <summary>
''' Takes the item on map cell MapX, MapY into the inventory when it lies next to the hero.
''' </summary>
Private Function PickUpItem(ByVal MapX As Short, ByVal MapY As Short) As Boolean
    ' Treasure 0 means there is no item on the cell. The adjacency test includes the hero's own
    ' cell.
    If GetMapSquare(MapX, MapY).Treasure = 0 Or Not IsAdjacent(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY, MapX, MapY) Then Return False
    ' If AddToInv refuses the item, it stays on the map. True is still returned, so the caller
    ' treats the tap as handled.
    If AddToInv(MapList(MapX, MapY).Treasure) Then
        MapList(MapX, MapY).Treasure = 0
        DrawMain(1)
    End If
    Return True
End Function

''' <summary>
''' Loads line TalkString of Data\Dialogue.dia and word-wraps it into TalkStrArr. The file is read
''' from the start on every call.
''' </summary>
Public Sub LoadTalkString()
    Dim i, p As Short
    Dim str As String = ""
    p = 0
    Dim sr As New StreamReader(Diablo.MainLoc & "\Data\Dialogue.dia")
    Do Until sr.EndOfStream
        str = sr.ReadLine()
        ' Lines starting with # are not counted. With the lines "#a", "x", "#b", "y", TalkString 2
        ' selects "y". If TalkString is beyond the counted lines, the loop stops at end of file
        ' with str holding the last line read.
        If str.Substring(0, 1) <> "#" Then
            p = p + 1
            If p = TalkString Then
                Exit Do
            End If
        End If
    Loop
    sr.Close()
    TalkStrArr.Clear()
    i = 0
    ' From position i, the search starts 33 characters on and steps back to the nearest space,
    ' which ends the row; the space itself is skipped. A remainder shorter than 33 becomes the
    ' last row. For 50 characters with spaces at 30 and 40, the rows are characters 0 to 29 and 31
    ' to 49.
    While (i < str.Length)
        p = 33
        While (True)
            If i + p >= str.Length Then
                p = str.Length - i
                Exit While
            ElseIf str.Substring(i + p, 1) = " " Then
                Exit While
            End If
            p = p - 1
        End While
        TalkStrArr.Add(str.Substring(i, p))
        i = i + (p + 1)
    End While
End Sub

''' <summary>
''' Maps a quest-list row to a line number. Each active quest takes one row, in the order and under
''' the conditions of Map.QuestGossip, which draws the rows. A quest's lines for townspeople 0–7
''' are consecutive from its base, e.g. 78 + PerTalk.
''' </summary>
Public Function GetQuestGossTalkString(ByVal target As Byte) As Byte
    ' i counts active quests in row order, and target is the row that was tapped.
    Dim i As Byte = 0
    Dim LineNo As Byte
    ' Example: ButcherQuest 2 and LeoricQuest 2, with no other quest at an active stage, PerTalk 3
    ' and target 1. The ButcherQuest row is 0 and the LeoricQuest row is 1, so LineNo = 97 + 3 =
    ' 100.
    If GameVars.ButcherQuest = 2 Then
        If i = target Then
            ' Only the row that matches target sets LineNo. Every active quest still advances i.
            LineNo = 78 + PerTalk
        End If
        i = i + 1
    End If
    If GameVars.OgdenQuest = 2 Then
        If i = target Then
            LineNo = 110 + PerTalk
        End If
        i = i + 1
    End If
    If GameVars.LeoricQuest = 2 Then
        If i = target Then
            LineNo = 97 + PerTalk
        End If
        i = i + 1
    End If
    If GameVars.WaterQuest = 2 Then
        If i = target Then
            LineNo = 87 + PerTalk
        End If
        i = i + 1
    End If
    If GameVars.RockQuest = 3 Or GameVars.RockQuest = 4 Then
        If i = target Then
            LineNo = 123 + PerTalk
        End If
        i = i + 1
    End If
    If GameVars.ValorQuest = 2 Or GameVars.ValorQuest = 3 Then
        If i = target Then
            LineNo = 133 + PerTalk
        End If
        i = i + 1
    End If
    If GameVars.BlindQuest = 2 Or GameVars.BlindQuest = 3 Then
        If i = target Then
            LineNo = 142 + PerTalk
        End If
        i = i + 1
    End If
    If GameVars.MushroomQuest > 2 And GameVars.MushroomQuest < 10 Then
        If i = target Then
            LineNo = 162 + PerTalk
        End If
        i = i + 1
    End If
    ' These quests take a row but have no lines. Tapping their row, or any row past the last
    ' active quest, returns LineNo's initial 0.
    If GameVars.AnvilQuest > 2 And GameVars.AnvilQuest < 10 Then
        i = i + 1
    End If
    If GameVars.WarlordQuest = 2 Then
        i = i + 1
    End If
    If GameVars.LachdananQuest = 2 Then
        i = i + 1
    End If
    If GameVars.BoneQuest = 2 Or GameVars.BoneQuest = 3 Then
        If i = target Then
            LineNo = 151 + PerTalk
        End If
        i = i + 1
    End If
    If GameVars.LazarusQuest = 2 Then
        i = i + 1
    End If
    If GameVars.DiabloQuest = 2 Then
        i = i + 1
    End If
    Return LineNo
End Function

''' <summary>
''' Turns a tap in screen pixels into a screen cell. The screen is split into half-cells wid / 2
''' wide and hei / 2 high, 10 columns by 11 rows. Each half-cell is cut by one diagonal, and the
''' side of the diagonal the tap falls on chooses between two cells in GetClickCell.
''' </summary>
Public Function ClickCell(ByVal x As Short, ByVal y As Short) As CellLoc
    Dim p0, Col, Row As Byte
    ' Col and Row are the 1-based column and row, or 0 when x or y lies outside the grid.
    p0 = 1
    Do
        If x >= (p0 - 1) * (Diablo.wid / 2) And x < p0 * (Diablo.wid / 2) Then
            Col = p0
            Exit Do
        End If
        p0 = p0 + 1
    Loop Until p0 > 10
    p0 = 1
    Do
        If y >= (p0 - 1) * (Diablo.hei / 2) And y < p0 * (Diablo.hei / 2) Then
            Row = p0
            Exit Do
        End If
        p0 = p0 + 1
    Loop Until p0 > 11
    ' The nested loops walk the half-cell's pixels until they reach (x, y); i - left and i2 - top
    ' are then the tap's offsets within the half-cell, and p0 = 1 stops both loops. A tap right of
    ' or below the grid leaves Col or Row 0, the scan finds nothing, and the default CellLoc (0,
    ' 0) is returned.
    p0 = 0
    Dim i1 As Short = (Row - 1) * (Diablo.hei / 2)
    For i2 As Short = i1 To Row * (Diablo.hei / 2) - 1
        Dim i0 As Short = (Col - 1) * (Diablo.wid / 2)
        For i As Short = i0 To Col * (Diablo.wid / 2) - 1
            If i = x And i2 = y Then
                ' When Col and Row have the same parity, the diagonal runs from top right to
                ' bottom left, and a point is on the left when its local x is at most w - 2 *
                ' local y - 1. Otherwise the diagonal runs from top left to bottom right, and the
                ' test is local x at most 2 * local y + 1. The factor 2 suits a half-cell twice as
                ' wide as it is high.
                If Col Mod 2 = 1 And Row Mod 2 = 1 Or Col Mod 2 = 0 And Row Mod 2 = 0 Then
                    If (i - (Col - 1) * (Diablo.wid / 2)) <= (Diablo.wid / 2 - (i2 - (Row - 1) * (Diablo.hei / 2)) * 2) - 1 Then
                        ClickCell = GetClickCell(Col, Row, True, True)
                    Else
                        ClickCell = GetClickCell(Col, Row, False, True)
                    End If
                Else
                    ' Example with wid 64 and hei 32: a tap at (40, 5) is in Col 2, Row 1, and the
                    ' parities differ. Its local offset is (8, 5), and 8 <= 11 puts it on the
                    ' left, so the result is GetClickCell(2, 1, True, False) = (0, 1).
                    If (i - (Col - 1) * (Diablo.wid / 2)) <= ((i2 - (Row - 1) * (Diablo.hei / 2)) * 2) + 1 Then
                        ClickCell = GetClickCell(Col, Row, True, False)
                    Else
                        ClickCell = GetClickCell(Col, Row, False, False)
                    End If
                End If
                p0 = 1
            End If
            If p0 = 1 Then Exit For
        Next
        If p0 = 1 Then Exit For
    Next
End Function

''' <summary>
''' Maps a 1-based half-cell (CellX, CellY) and a diagonal side to a screen cell. Odd and even rows
''' are offset by half a cell, so each parity has its own formulas. The parity rule in ClickCell
''' makes every division here come out whole, so no rounding happens when the Double results are
''' stored in Short.
''' </summary>
Public Function GetClickCell(ByVal CellX As Byte, ByVal CellY As Byte, ByVal LorR As Boolean, ByVal SplitAngle As Boolean) As CellLoc
    Dim p As CellLoc
    If CellY Mod 2 = 1 Then
        If SplitAngle = True Then
            If LorR = True Then
                ' Example: Col 3, Row 1, left side gives (1 - 0, 1 + 0) = (1, 1). The right side
                ' adds 1 to y, giving (1, 2).
                p.x = (CellX - 1) / 2 - (CellY - 1) / 2
                p.y = (CellX - 1) / 2 + (CellY - 1) / 2
            Else
                p.x = (CellX - 1) / 2 - (CellY - 1) / 2
                p.y = (CellX - 1) / 2 + (CellY - 1) / 2 + 1
            End If
        Else
            If LorR = True Then
                p.x = (CellX / 2) - ((CellY - 1) / 2) - 1
                p.y = (CellX / 2) + ((CellY - 1) / 2)
            Else
                p.x = (CellX / 2) - ((CellY - 1) / 2)
                p.y = (CellX / 2) + ((CellY - 1) / 2)
            End If
        End If
    Else
        If SplitAngle = True Then
            If LorR = True Then
                ' Example: Col 2, Row 2, left side gives x = 1 - 1 = 0 and y = 0 + 1 = 1.
                p.x = (CellX / 2) - (CellY / 2)
                p.y = (CellX - 2) / 2 + (CellY / 2)
            Else
                p.x = (CellX / 2) - (CellY / 2)
                p.y = (CellX - 2) / 2 + (CellY / 2) + 1
            End If
        Else
            If LorR = True Then
                p.x = ((CellX - 1) / 2) - ((CellY - 2) / 2) - 1
                p.y = ((CellX - 1) / 2) + (CellY / 2)
            Else
                p.x = ((CellX - 1) / 2) - ((CellY - 2) / 2)
                p.y = ((CellX - 1) / 2) + (CellY / 2)
            End If
        End If
    End If
    Return p
End Function

''' <summary>
''' True when both coordinates differ by at most 1, so the eight neighbours and the same cell all
''' count.
''' </summary>
Public Function IsAdjacent(ByVal X As SByte, ByVal Y As SByte, ByVal DestX As SByte, ByVal DestY As SByte) As Boolean
    If (X = DestX Or X = DestX + 1 Or X = DestX - 1) And _
       (Y = DestY Or Y = DestY + 1 Or Y = DestY - 1) Then
        IsAdjacent = True
    Else
        IsAdjacent = False
    End If
End Function

''' <summary>
''' Pixel offset of a cell: x = (CellX + CellY) * wid / 2 and y = (CellY - CellX) * hei / 2. The
''' first two branches are this same formula for CellX = CellY and for CellX = -CellY. Example with
''' wid 64 and hei 32: cell (1, 3) gives (128, 32).
''' </summary>
Public Function GetPixelCellLoc(ByVal CellX As SByte, ByVal CellY As SByte) As CellLoc
    Dim p As CellLoc
    If CellX = CellY Then
        p.x = Diablo.wid * CellX
        p.y = 0
    ElseIf CellX * (-1) = CellY Then
        p.x = 0
        p.y = Diablo.hei * CellY
    Else
        p.x = (CellY + CellX) * (Diablo.wid / 2)
        p.y = (CellY - CellX) * (Diablo.hei / 2)
    End If
    Return p
End Function

''' <summary>
''' Draws the lower panel: the active spell icon and the health and mana bulbs. When RedrawMain is
''' True it also draws the panel picture and the eight belt items. Positions given to the image
''' draws are in unscaled units, as in DrawMain, while DrGr.DrawRectangle takes screen pixels, hence
''' the ResType factors there.
''' </summary>
Public Sub DrawMainBottom(ByVal RedrawMain As Boolean)
    Dim p As SByte
    Dim SpellIcon As Bitmap
    ' 41 * ResType is the bulb height in screen pixels. As an SByte it must not exceed 127, so
    ' ResType 1 to 3 fit.
    Dim CharHgt As SByte = 41 * Diablo.ResType

    If RedrawMain = True Then DiabDrawImage(MainBottom, 0, 175)
    'Redraw the spell image
    If ActiveSpell <> -1 Then
        ' The spell button picture is cut by 1 pixel on every side before drawing, and the cut
        ' bitmap is disposed after use.
        SpellIcon = GetPicSection(SpellBtns(Spells(ActiveSpell).SpellPic), 1, 1, SpellBtns(Spells(ActiveSpell).SpellPic).Width - 2, SpellBtns(Spells(ActiveSpell).SpellPic).Height - 2)
        DiabDrawImage(SpellIcon, 288, CShort(38 + (MainTop.Height / Diablo.ResType - 1)))
        SpellIcon.Dispose()
        If Diablo.SpellOnly = True Then
            DrGr.DrawRectangle(New Pen(Color.Gold), 283 * Diablo.ResType, CInt(32 * Diablo.ResType + MainTop.Height), 29 * Diablo.ResType, 29 * Diablo.ResType)
        End If
    End If
    'Hmn bar
    If (CharVar.CurrHP / CharVar.MaxHP) > CShort(CharHgt - HBulbTop.Height) / CharHgt Then
        p = CSByte(HBulbTop.Height * (((CharVar.CurrHP / CharVar.MaxHP) - (CShort(CharHgt - HBulbTop.Height) / CharHgt)) * 10))

        ' A zero height is skipped, because a section 0 rows high has nothing to draw.
        If p <> 0 Then
            DrawOverlay(DrGr, New Rectangle(0, HBulbTop.Height - p, HBulbTop.Width, p), HBulbTop, 55, CShort((MainTop.Height - p) / Diablo.ResType))
        End If
    Else
        ' Below the threshold, the empty-bulb picture covers the missing part from the top. At 50%
        ' health that is 82 - 41 - 8 = 33 rows. Negative health counts as 0, so a dead hero gets
        ' 82 - 8 = 74 rows.
        p = CSByte(CharHgt - (CharHgt * (Math.Max(CharVar.CurrHP, 0) / CharVar.MaxHP)) - HBulbTop.Height)
        If p <> 0 Then
            Dim Hb As Bitmap = GetPicSection(HBulbEmpty, 0, 0, HBulbEmpty.Width, p)
            DiabDrawImage(Hb, 48, 175)
            Hb.Dispose()
        End If
    End If
    'Mana bar
    If (CharVar.CurrMana / CharVar.MaxMana) > CShort(CharHgt - MBulbTop.Height) / CharHgt Then
        p = CSByte(MBulbTop.Height * (((CharVar.CurrMana / CharVar.MaxMana) - (CShort(CharHgt - MBulbTop.Height) / CharHgt)) * 10))

        If p <> 0 Then
            DrawOverlay(DrGr, New Rectangle(0, MBulbTop.Height - p, MBulbTop.Width, p), MBulbTop, 238, CShort((MainTop.Height - p) / Diablo.ResType))
        End If
    Else
        ' Mana uses the same sums, drawn at x 238 and 232.
        p = CSByte(CharHgt - (CharHgt * (CharVar.CurrMana / CharVar.MaxMana)) - MBulbTop.Height)
        If p <> 0 Then
            Dim Mb As Bitmap = GetPicSection(MBulbEmpty, 0, 0, MBulbEmpty.Width, p)
            DiabDrawImage(Mb, 232, 175)
            Mb.Dispose()
        End If
    End If


    'Quick spell loader
    If RedrawMain = True Then
        Dim i As Short
        ' Belt slots 1 to 8 sit at x 102 to 204, about 14 or 15 units apart, and a slot value of 0
        ' means empty. They are drawn only together with the panel picture.
        If CharVar.Quick1 <> 0 Then
            i = FindItPicNo(CharVar.Quick1)
            DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(i).Width, InvPics(i).Height), InvPics(i), 102, CShort(3 + (MainTop.Height / Diablo.ResType - 1)))
        End If
        If CharVar.Quick2 <> 0 Then
            i = Items.FindItPicNo(CharVar.Quick2)
            DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(i).Width, InvPics(i).Height), InvPics(i), 117, CShort(3 + (MainTop.Height / Diablo.ResType - 1)))
        End If
        If CharVar.Quick3 <> 0 Then
            i = FindItPicNo(CharVar.Quick3)
            DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(i).Width, InvPics(i).Height), InvPics(i), 131, CShort(3 + (MainTop.Height / Diablo.ResType - 1)))
        End If
        If CharVar.Quick4 <> 0 Then
            i = FindItPicNo(CharVar.Quick4)
            DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(i).Width, InvPics(i).Height), InvPics(i), 146, CShort(3 + (MainTop.Height / Diablo.ResType - 1)))
        End If
        If CharVar.Quick5 <> 0 Then
            i = FindItPicNo(CharVar.Quick5)
            DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(i).Width, InvPics(i).Height), InvPics(i), 160, CShort(3 + (MainTop.Height / Diablo.ResType - 1)))
        End If
        If CharVar.Quick6 <> 0 Then
            i = FindItPicNo(CharVar.Quick6)
            DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(i).Width, InvPics(i).Height), InvPics(i), 175, CShort(3 + (MainTop.Height / Diablo.ResType - 1)))
        End If
        If CharVar.Quick7 <> 0 Then
            i = FindItPicNo(CharVar.Quick7)
            DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(i).Width, InvPics(i).Height), InvPics(i), 189, CShort(3 + (MainTop.Height / Diablo.ResType - 1)))
        End If
        If CharVar.Quick8 <> 0 Then
            i = FindItPicNo(CharVar.Quick8)
            DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(i).Width, InvPics(i).Height), InvPics(i), 204, CShort(3 + (MainTop.Height / Diablo.ResType - 1)))
        End If
    End If
End Sub

''' <summary>
''' SoundLoc is a path under the Sounds folder of MainLoc, and a new Sound object is made for each
''' call.
''' </summary>
Public Sub SoundPlay(ByVal SoundLoc As String)
    Dim sou As New Sound(Diablo.MainLoc & "Sounds\" & SoundLoc)
    sou.DiabPlaySnd()
End Sub

''' <summary>
''' Plays the greeting for townsperson 0 to 7, numbered as in TownClick; other values play nothing.
''' </summary>
Public Sub TownMeetSound(ByVal TownMember As Byte)
    Select Case TownMember
        Case 0
            SoundPlay("Town\Ogden\tavown36.wav")
        Case 1
            SoundPlay("Town\Gillian\bmaid31.wav")
        Case 2
            SoundPlay("Town\Griswald\bsmith44.wav")
        Case 3
            SoundPlay("Town\Cain\storyt25.wav")
        Case 4
            SoundPlay("Town\Pepin\healer37.wav")
        Case 5
            SoundPlay("Town\Farnham\drunk27.wav")
        Case 6
            SoundPlay("Town\Adria\witch38.wav")
        Case 7
            SoundPlay("Town\Wirt\pegboy32.wav")
    End Select
End Sub

''' <summary>
''' Changes level. ExitType 0 goes up, 1 goes down, 2 enters the quest level reached from levels 2
''' to 8, and 3 returns to town from levels 5, 9 and 13. The timer is stopped first so no tick runs
''' against a half-loaded level, and the current map and monsters are saved before LevelNo changes.
''' </summary>
Public Sub ExitLevel(ByVal ExitType As Byte)
    MainTimer.Enabled = False
    Diablo.ShowProgBar(0)
    SaveMap()
    Diablo.ShowProgBar(10)
    SaveMon()
    If ExitType = 0 Then
        ' Quest levels 30 to 38 lead back to the level they were entered from (2, 3, 3, 4, 4, 5,
        ' 7, 6 and 8) and land at MapQExit.
        If GameVars.LevelNo = 30 Then
            GameVars.LevelNo = 2
            Diablo.ShowProgBar(20)
            Load_Map(False)
            ' The scroll is the landing cell minus (1, 5). With the hero placed at screen cell (0,
            ' 5) below, the hero stands on map cell (MapQExitX - 1, MapQExitY). For MapQExit (10,
            ' 20), the scroll is (9, 15) and the hero is at (9, 20).
            GameVars.ScrLhsX = GameVars.MapQExitX - 1
            GameVars.ScrTopY = GameVars.MapQExitY - 5
        ElseIf GameVars.LevelNo = 31 Then
            GameVars.LevelNo = 3
            Diablo.ShowProgBar(20)
            Load_Map(False)
            GameVars.ScrLhsX = GameVars.MapQExitX - 1
            GameVars.ScrTopY = GameVars.MapQExitY - 5
        ElseIf GameVars.LevelNo = 32 Then
            GameVars.LevelNo = 3
            Diablo.ShowProgBar(20)
            Load_Map(True)
            GameVars.ScrLhsX = GameVars.MapQExitX - 1
            GameVars.ScrTopY = GameVars.MapQExitY - 5
        ElseIf GameVars.LevelNo = 33 Or GameVars.LevelNo = 34 Then
            GameVars.LevelNo = 4
            Diablo.ShowProgBar(20)
            Load_Map(False)
            GameVars.ScrLhsX = GameVars.MapQExitX - 1
            GameVars.ScrTopY = GameVars.MapQExitY - 5
        ElseIf GameVars.LevelNo = 35 Then
            GameVars.LevelNo = 5
            Diablo.ShowProgBar(20)
            Load_Map(False)
            GameVars.ScrLhsX = GameVars.MapQExitX - 1
            GameVars.ScrTopY = GameVars.MapQExitY - 5
        ElseIf GameVars.LevelNo = 36 Then
            GameVars.LevelNo = 7
            Diablo.ShowProgBar(20)
            Load_Map(False)
            GameVars.ScrLhsX = GameVars.MapQExitX - 1
            GameVars.ScrTopY = GameVars.MapQExitY - 5
        ElseIf GameVars.LevelNo = 37 Then
            GameVars.LevelNo = 6
            Diablo.ShowProgBar(20)
            Load_Map(False)
            GameVars.ScrLhsX = GameVars.MapQExitX - 1
            GameVars.ScrTopY = GameVars.MapQExitY - 5
        ElseIf GameVars.LevelNo = 38 Then
            GameVars.LevelNo = 8
            Diablo.ShowProgBar(20)
            Load_Map(False)
            GameVars.ScrLhsX = GameVars.MapQExitX - 1
            GameVars.ScrTopY = GameVars.MapQExitY - 5
        Else
            GameVars.LevelNo = GameVars.LevelNo - 1
            Diablo.ShowProgBar(20)
            ' Load_Map gets True for levels 0, 4, 8 and 12 when going up, and for levels 1, 5, 9
            ' and 13 when going down.
            If GameVars.LevelNo = 0 Or GameVars.LevelNo = 4 Or GameVars.LevelNo = 8 Or GameVars.LevelNo = 12 Then
                Load_Map(True)
            Else
                Load_Map(False)
            End If
            If GameVars.LevelNo = 0 Then
                ' Arriving in town from level 1 sets the scroll to (28, 1), so the hero stands on
                ' map cell (28, 6), and the shop lists are reloaded there.
                GameVars.ScrLhsX = 28
                GameVars.ScrTopY = 1
                LoadShopLists()
            Else
                GameVars.ScrLhsX = GameVars.MapExitX - 1
                GameVars.ScrTopY = GameVars.MapExitY - 5
            End If
        End If
    ElseIf ExitType = 1 Then
        Dim b As Boolean = False
        If GameVars.LevelNo = 0 Then
            ' In town, the cells (28, 18), (12, 2) and (1, 15) lead down to levels 5, 9 and 13:
            ' LevelNo is set to 4, 8 or 12 before the shared + 1, and the hero lands at MapQExit.
            ' Any other town cell leads to level 1 at MapEntry.
            If GameVars.ScrLhsX + GameVars.CharX = 28 And GameVars.ScrTopY + GameVars.CharY = 18 Then
                GameVars.LevelNo = 4
                b = True
            ElseIf GameVars.ScrLhsX + GameVars.CharX = 12 And GameVars.ScrTopY + GameVars.CharY = 2 Then
                GameVars.LevelNo = 8
                b = True
            ElseIf GameVars.ScrLhsX + GameVars.CharX = 1 And GameVars.ScrTopY + GameVars.CharY = 15 Then
                GameVars.LevelNo = 12
                b = True
            End If
        End If
        GameVars.LevelNo = GameVars.LevelNo + 1
        Diablo.ShowProgBar(20)
        If GameVars.LevelNo = 1 Or GameVars.LevelNo = 5 Or GameVars.LevelNo = 9 Or GameVars.LevelNo = 13 Then
            Load_Map(True)
        Else
            Load_Map(False)
        End If
        If b = False Then
            GameVars.ScrLhsX = GameVars.MapEntryX - 1
            GameVars.ScrTopY = GameVars.MapEntryY - 5
        Else
            GameVars.ScrLhsX = GameVars.MapQExitX - 1
            GameVars.ScrTopY = GameVars.MapQExitY - 5
        End If
    ElseIf ExitType = 2 Then
        ' From levels 3 and 4, the quest level depends on which quest of the pair is in the game.
        ' LeoricQuest above 0 gives 31, otherwise 32; GharbadQuest above 0 gives 33, otherwise 34.
        ' Levels 6 and 7 lead to 37 and 36.
        If GameVars.LevelNo = 2 Then
            GameVars.LevelNo = 30
            Diablo.ShowProgBar(20)
            Load_Map(False)
            GameVars.ScrLhsX = GameVars.MapEntryX - 1
            GameVars.ScrTopY = GameVars.MapEntryY - 5
        ElseIf GameVars.LevelNo = 3 Then
            If GameVars.LeoricQuest > 0 Then
                GameVars.LevelNo = 31
                Diablo.ShowProgBar(20)
                Load_Map(False)
                GameVars.ScrLhsX = GameVars.MapEntryX - 1
                GameVars.ScrTopY = GameVars.MapEntryY - 5
            Else
                GameVars.LevelNo = 32
                Diablo.ShowProgBar(20)
                Load_Map(True)
                GameVars.ScrLhsX = GameVars.MapEntryX - 1
                GameVars.ScrTopY = GameVars.MapEntryY - 5
            End If
        ElseIf GameVars.LevelNo = 4 Then
            If GameVars.GharbadQuest > 0 Then
                GameVars.LevelNo = 33
                Diablo.ShowProgBar(20)
                Load_Map(False)
                GameVars.ScrLhsX = GameVars.MapEntryX - 1
                GameVars.ScrTopY = GameVars.MapEntryY - 5
            Else
                GameVars.LevelNo = 34
                Diablo.ShowProgBar(20)
                Load_Map(True)
                GameVars.ScrLhsX = GameVars.MapEntryX - 1
                GameVars.ScrTopY = GameVars.MapEntryY - 5
            End If
        ElseIf GameVars.LevelNo = 5 Then
            GameVars.LevelNo = 35
            Diablo.ShowProgBar(20)
            Load_Map(False)
            GameVars.ScrLhsX = GameVars.MapEntryX - 1
            GameVars.ScrTopY = GameVars.MapEntryY - 5
        ElseIf GameVars.LevelNo = 6 Then
            GameVars.LevelNo = 37
            Diablo.ShowProgBar(20)
            Load_Map(False)
            GameVars.ScrLhsX = GameVars.MapEntryX - 1
            GameVars.ScrTopY = GameVars.MapEntryY - 5
        ElseIf GameVars.LevelNo = 7 Then
            GameVars.LevelNo = 36
            Diablo.ShowProgBar(20)
            Load_Map(False)
            GameVars.ScrLhsX = GameVars.MapEntryX - 1
            GameVars.ScrTopY = GameVars.MapEntryY - 5
        ElseIf GameVars.LevelNo = 8 Then
            GameVars.LevelNo = 38
            Diablo.ShowProgBar(20)
            Load_Map(False)
            GameVars.ScrLhsX = GameVars.MapEntryX - 1
            GameVars.ScrTopY = GameVars.MapEntryY - 5
        End If
    ElseIf ExitType = 3 Then
        Diablo.ShowProgBar(20)
        ' These scrolls place the hero one cell from the town cell used to go down. (27, 13) + (0,
        ' 5) = (27, 18) is next to (28, 18); (12, -2) gives (12, 3), next to (12, 2); and (2, 11)
        ' gives (2, 16), next to (1, 15).
        If GameVars.LevelNo = 5 Then
            GameVars.ScrLhsX = 27
            GameVars.ScrTopY = 13
        ElseIf GameVars.LevelNo = 9 Then
            GameVars.ScrLhsX = 12
            GameVars.ScrTopY = -2
        ElseIf GameVars.LevelNo = 13 Then
            GameVars.ScrLhsX = 2
            GameVars.ScrTopY = 11
        End If
        LoadShopLists()
        GameVars.LevelNo = 0
        Load_Map(True)
    End If
    ' Every exit lands the hero at screen cell (0, 5) with the destination equal to it, so the
    ' hero stands. StartMainTimer runs after LevelNo is final, so it picks the right town or
    ' dungeon handler.
    GameVars.CharX = 0
    GameVars.CharY = 5
    GameVars.DestX = 0
    GameVars.DestY = 5
    Diablo.ShowProgBar(50)
    LoadMon()
    Diablo.ShowProgBar(100)
    StartMainTimer()
    MapEntrySound()
End Sub

''' <summary>
''' Travels through the town portal. From a dungeon level it records the hero's map cell and level
''' and goes to town; from town it returns to the recorded cell and clears the record. Stopping the
''' timer, saving and landing work as in ExitLevel.
''' </summary>
Public Sub ExitLevelPortal()
    MainTimer.Enabled = False
    Diablo.ShowProgBar(0)
    SaveMap()
    Diablo.ShowProgBar(10)
    SaveMon()
    If GameVars.LevelNo = 0 Then
        Diablo.ShowProgBar(20)
        GameVars.LevelNo = GameVars.TPortalLvl
        ' As in ExitLevel, the hero lands one cell left of the portal cell, on the same row.
        GameVars.ScrLhsX = GameVars.TPortalX - 1
        GameVars.ScrTopY = GameVars.TPortalY - 5
        Load_Map(True)
        'Just in case the client doesn't delete the town portal before save/load
        MapList(GameVars.TPortalX, GameVars.TPortalY).HasObject = 0
        ' The three fields are cleared only after that write, so the portal cell is still known
        ' when MapList is changed.
        GameVars.TPortalX = 0
        GameVars.TPortalY = 0
        GameVars.TPortalLvl = 0
    Else
        ' The portal sits on the hero's map cell. Town arrival uses the scroll (22, 17), so the
        ' hero stands on map cell (22, 22).
        GameVars.TPortalX = GameVars.ScrLhsX + GameVars.CharX
        GameVars.TPortalY = GameVars.ScrTopY + GameVars.CharY
        GameVars.TPortalLvl = GameVars.LevelNo
        GameVars.LevelNo = 0
        Diablo.ShowProgBar(20)
        GameVars.ScrLhsX = 22
        GameVars.ScrTopY = 17
        Load_Map(True)
        LoadShopLists()
    End If
    GameVars.CharX = 0
    GameVars.CharY = 5
    GameVars.DestX = 0
    GameVars.DestY = 5
    Diablo.ShowProgBar(50)
    LoadMon()
    Diablo.ShowProgBar(100)
    StartMainTimer()
    MapEntrySound()
End Sub

''' <summary>
''' Chooses which quests this game has: 1 means the quest is in the game and 0 means it is left out.
''' One quest of each pair and two of each trio are chosen, while ButcherQuest and the last three
''' fields are always set to 1.
''' </summary>
Public Sub QuestGen()
    Dim r As New Random
    Dim Roll As Short
    ' Random.Next(1, 101) gives 1 to 100, so LeoricQuest is picked 51 times in 100.
    If r.Next(1, 101) >= 50 Then
        GameVars.LeoricQuest = 1
        GameVars.WaterQuest = 0
    Else
        GameVars.LeoricQuest = 0
        GameVars.WaterQuest = 1
    End If

    ' Rolls of 1 to 500 out of 1 to 1000 pick GharbadQuest and the rest pick OgdenQuest, each half
    ' the time.
    Roll = r.Next(1, 1001)
    If Roll <= 500 Then
        GameVars.ButcherQuest = 1
        GameVars.GharbadQuest = 1
        GameVars.OgdenQuest = 0
    Else
        GameVars.ButcherQuest = 1
        GameVars.GharbadQuest = 0
        GameVars.OgdenQuest = 1
    End If

    ' Next(1, 1000) gives 1 to 999. BlindQuest is left out on 334 rolls, ValorQuest on 333 and
    ' RockQuest on 332.
    Roll = r.Next(1, 1000)
    If Roll <= 334 Then
        GameVars.RockQuest = 1
        GameVars.ValorQuest = 1
        GameVars.BlindQuest = 0
    ElseIf Roll <= 667 Then
        GameVars.RockQuest = 1
        GameVars.ValorQuest = 0
        GameVars.BlindQuest = 1
    Else
        GameVars.RockQuest = 0
        GameVars.ValorQuest = 1
        GameVars.BlindQuest = 1
    End If

    ' The second trio splits the same way: AnvilQuest, MushroomQuest and ZharQuest are left out on
    ' 334, 333 and 332 of the 999 rolls.
    Roll = r.Next(1, 1000)
    If Roll <= 334 Then
        GameVars.ZharQuest = 1
        GameVars.MushroomQuest = 1
        GameVars.AnvilQuest = 0
    ElseIf Roll <= 667 Then
        GameVars.ZharQuest = 1
        GameVars.MushroomQuest = 0
        GameVars.AnvilQuest = 1
    Else
        GameVars.ZharQuest = 0
        GameVars.MushroomQuest = 1
        GameVars.AnvilQuest = 1
    End If

    ' Next(1, 100) gives 1 to 99, so WarlordQuest is picked on 50 of 99 rolls.
    If r.Next(1, 100) >= 50 Then
        GameVars.WarlordQuest = 1
        GameVars.LachdananQuest = 0
    Else
        GameVars.WarlordQuest = 0
        GameVars.LachdananQuest = 1
    End If

    GameVars.BoneQuest = 1
    GameVars.LazarusQuest = 1
    GameVars.DiabloQuest = 1
End Sub

''' <summary>
''' Writes GameVars as one comma-separated line to GV.dia in MainLoc, replacing the file. The order
''' differs from GameInfo: the TPortal fields and Map13No to Map16No follow ButcherQuest, and the
''' other quests come last. LoadGameVars must read the fields in this same order.
''' </summary>
Public Sub SaveGameVars()
    Dim sw As New StreamWriter(Diablo.MainLoc & "GV.dia", False)
    Dim str As String = GameVars.LevelNo & ","
    str = str & GameVars.ScrLhsX & ","
    str = str & GameVars.ScrTopY & ","
    str = str & GameVars.CharX & ","
    str = str & GameVars.CharY & ","
    str = str & GameVars.DestX & ","
    str = str & GameVars.DestY & ","
    str = str & GameVars.RangedX & ","
    str = str & GameVars.RangedY & ","
    str = str & GameVars.Facing & ","
    str = str & GameVars.Map1No & ","
    str = str & GameVars.Map2No & ","
    str = str & GameVars.Map3No & ","
    str = str & GameVars.Map4No & ","
    str = str & GameVars.Map5No & ","
    str = str & GameVars.Map6No & ","
    str = str & GameVars.Map7No & ","
    str = str & GameVars.Map8No & ","
    str = str & GameVars.Map9No & ","
    str = str & GameVars.Map10No & ","
    str = str & GameVars.Map11No & ","
    str = str & GameVars.Map12No & ","
    ' Booleans are written in their string form, True or False, which LoadGameVars converts back.
    str = str & GameVars.BeenChurch & ","
    str = str & GameVars.BeenCatacomb & ","
    str = str & GameVars.BeenCaves & ","
    str = str & GameVars.BeenHell & ","
    str = str & GameVars.ButcherQuest & ","
    str = str & GameVars.TPortalX & ","
    str = str & GameVars.TPortalY & ","
    str = str & GameVars.TPortalLvl & ","
    str = str & GameVars.Map13No & ","
    str = str & GameVars.Map14No & ","
    str = str & GameVars.Map15No & ","
    str = str & GameVars.Map16No & ","
    str = str & GameVars.GharbadQuest & ","
    str = str & GameVars.OgdenQuest & ","
    str = str & GameVars.LeoricQuest & ","
    str = str & GameVars.WaterQuest & ","
    str = str & GameVars.RockQuest & ","
    str = str & GameVars.ValorQuest & ","
    str = str & GameVars.BlindQuest & ","
    str = str & GameVars.ZharQuest & ","
    str = str & GameVars.MushroomQuest & ","
    str = str & GameVars.AnvilQuest & ","
    str = str & GameVars.WarlordQuest & ","
    str = str & GameVars.LachdananQuest & ","
    str = str & GameVars.BoneQuest & ","
    str = str & GameVars.LazarusQuest & ","
    str = str & GameVars.DiabloQuest
    sw.Write(str)
    sw.Close()
End Sub

''' <summary>
''' Copies the working files from MainLoc into Save\CharName, overwriting any that are there. GV.dia
''' is copied as it stands on disk, so SaveGameVars must run first if the current GameVars is to be
''' kept.
''' </summary>
Public Sub SaveAllFiles()
    ' The folder is created when Char.dia is not yet in it. CreateSubdirectory also succeeds when
    ' the folder already exists.
    If Not File.Exists(Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Char.dia") Then
        Dim SaveDir As New DirectoryInfo(Diablo.MainLoc & "Save")
        SaveDir.CreateSubdirectory(CharVar.CharName)
    End If
    File.Copy(Diablo.MainLoc & "Item.dia", Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Item.dia", True)
    File.Copy(Diablo.MainLoc & "MgAff.dia", Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "MgAff.dia", True)
    File.Copy(Diablo.MainLoc & "Char.dia", Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Char.dia", True)
    File.Copy(Diablo.MainLoc & "GV.dia", Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "GV.dia", True)
    File.Copy(Diablo.MainLoc & "Spell.dia", Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Spell.dia", True)
    File.Copy(Diablo.MainLoc & "Town.dia", Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Town.dia", True)
    ' The map and monster file names come from the sixteen map numbers in GameVars.
    Dim str1 As String = Diablo.MainLoc & "Map" & GameVars.Map1No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Map" & GameVars.Map1No & ".dia", True)
    str1 = Diablo.MainLoc & "Mon" & GameVars.Map1No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Mon" & GameVars.Map1No & ".dia", True)
    str1 = Diablo.MainLoc & "Map" & GameVars.Map2No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Map" & GameVars.Map2No & ".dia", True)
    str1 = Diablo.MainLoc & "Mon" & GameVars.Map2No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Mon" & GameVars.Map2No & ".dia", True)
    str1 = Diablo.MainLoc & "Map" & GameVars.Map3No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Map" & GameVars.Map3No & ".dia", True)
    str1 = Diablo.MainLoc & "Mon" & GameVars.Map3No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Mon" & GameVars.Map3No & ".dia", True)
    str1 = Diablo.MainLoc & "Map" & GameVars.Map4No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Map" & GameVars.Map4No & ".dia", True)
    str1 = Diablo.MainLoc & "Mon" & GameVars.Map4No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Mon" & GameVars.Map4No & ".dia", True)
    str1 = Diablo.MainLoc & "Map" & GameVars.Map5No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Map" & GameVars.Map5No & ".dia", True)
    str1 = Diablo.MainLoc & "Mon" & GameVars.Map5No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Mon" & GameVars.Map5No & ".dia", True)
    str1 = Diablo.MainLoc & "Map" & GameVars.Map6No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Map" & GameVars.Map6No & ".dia", True)
    str1 = Diablo.MainLoc & "Mon" & GameVars.Map6No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Mon" & GameVars.Map6No & ".dia", True)
    str1 = Diablo.MainLoc & "Map" & GameVars.Map7No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Map" & GameVars.Map7No & ".dia", True)
    str1 = Diablo.MainLoc & "Mon" & GameVars.Map7No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Mon" & GameVars.Map7No & ".dia", True)
    str1 = Diablo.MainLoc & "Map" & GameVars.Map8No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Map" & GameVars.Map8No & ".dia", True)
    str1 = Diablo.MainLoc & "Mon" & GameVars.Map8No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Mon" & GameVars.Map8No & ".dia", True)
    str1 = Diablo.MainLoc & "Map" & GameVars.Map9No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Map" & GameVars.Map9No & ".dia", True)
    str1 = Diablo.MainLoc & "Mon" & GameVars.Map9No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Mon" & GameVars.Map9No & ".dia", True)
    str1 = Diablo.MainLoc & "Map" & GameVars.Map10No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Map" & GameVars.Map10No & ".dia", True)
    str1 = Diablo.MainLoc & "Mon" & GameVars.Map10No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Mon" & GameVars.Map10No & ".dia", True)
    str1 = Diablo.MainLoc & "Map" & GameVars.Map11No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Map" & GameVars.Map11No & ".dia", True)
    str1 = Diablo.MainLoc & "Mon" & GameVars.Map11No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Mon" & GameVars.Map11No & ".dia", True)
    str1 = Diablo.MainLoc & "Map" & GameVars.Map12No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Map" & GameVars.Map12No & ".dia", True)
    str1 = Diablo.MainLoc & "Mon" & GameVars.Map12No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Mon" & GameVars.Map12No & ".dia", True)
    str1 = Diablo.MainLoc & "Map" & GameVars.Map13No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Map" & GameVars.Map13No & ".dia", True)
    str1 = Diablo.MainLoc & "Mon" & GameVars.Map13No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Mon" & GameVars.Map13No & ".dia", True)
    str1 = Diablo.MainLoc & "Map" & GameVars.Map14No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Map" & GameVars.Map14No & ".dia", True)
    str1 = Diablo.MainLoc & "Mon" & GameVars.Map14No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Mon" & GameVars.Map14No & ".dia", True)
    str1 = Diablo.MainLoc & "Map" & GameVars.Map15No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Map" & GameVars.Map15No & ".dia", True)
    str1 = Diablo.MainLoc & "Mon" & GameVars.Map15No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Mon" & GameVars.Map15No & ".dia", True)
    str1 = Diablo.MainLoc & "Map" & GameVars.Map16No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Map" & GameVars.Map16No & ".dia", True)
    str1 = Diablo.MainLoc & "Mon" & GameVars.Map16No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Mon" & GameVars.Map16No & ".dia", True)
    ' Quest-level files are copied only for quests in this game. LeoricQuest alone chooses between
    ' the Leoric and Water files, and the Bone files are always copied. LoadAllFiles and
    ' DeleteAllFiles use the same conditions.
    If GameVars.ButcherQuest > 0 Then
        File.Copy(Diablo.MainLoc & "Butcher.dia", Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Butcher.dia", True)
        File.Copy(Diablo.MainLoc & "MonButcher.dia", Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "MonButcher.dia", True)
    End If
    If GameVars.GharbadQuest > 0 Then
        File.Copy(Diablo.MainLoc & "Gharbad.dia", Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Gharbad.dia", True)
        File.Copy(Diablo.MainLoc & "MonGharbad.dia", Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "MonGharbad.dia", True)
    End If
    If GameVars.OgdenQuest > 0 Then
        File.Copy(Diablo.MainLoc & "Ogden.dia", Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Ogden.dia", True)
        File.Copy(Diablo.MainLoc & "MonOgden.dia", Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "MonOgden.dia", True)
    End If
    If GameVars.LeoricQuest > 0 Then
        File.Copy(Diablo.MainLoc & "Leoric.dia", Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Leoric.dia", True)
        File.Copy(Diablo.MainLoc & "MonLeoric.dia", Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "MonLeoric.dia", True)
    Else
        File.Copy(Diablo.MainLoc & "Water.dia", Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Water.dia", True)
        File.Copy(Diablo.MainLoc & "MonWater.dia", Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "MonWater.dia", True)
    End If
    If GameVars.ValorQuest > 0 Then
        File.Copy(Diablo.MainLoc & "Valor.dia", Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Valor.dia", True)
        File.Copy(Diablo.MainLoc & "MonValor.dia", Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "MonValor.dia", True)
    End If
    If GameVars.BlindQuest > 0 Then
        File.Copy(Diablo.MainLoc & "Blind.dia", Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Blind.dia", True)
        File.Copy(Diablo.MainLoc & "MonBlind.dia", Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "MonBlind.dia", True)
    End If
    File.Copy(Diablo.MainLoc & "Bone.dia", Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Bone.dia", True)
    File.Copy(Diablo.MainLoc & "MonBone.dia", Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "MonBone.dia", True)
    If GameVars.ZharQuest > 0 Then
        File.Copy(Diablo.MainLoc & "Zhar.dia", Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "Zhar.dia", True)
        File.Copy(Diablo.MainLoc & "MonZhar.dia", Diablo.MainLoc & "Save\" & CharVar.CharName & "\" & "MonZhar.dia", True)
    End If
End Sub

''' <summary>
''' Parses GV.dia back into GameVars, field by field in SaveGameVars order. InStr gives 1-based
''' comma positions while Substring takes 0-based starts, so i1, the previous comma's 1-based
''' position, is also the next field's 0-based start, and i2 - i1 - 1 is that field's length.
''' Shorter lines are accepted: missing maps get fixed map numbers and missing quest stages come
''' from a fresh QuestGen.
''' </summary>
Public Sub LoadGameVars()
    Dim sr As New StreamReader(Diablo.MainLoc & "GV.dia")
    While sr.EndOfStream = False
        Dim str As String = sr.ReadLine()
        Dim i1, i2 As Short
        i1 = 0
        i2 = InStr(i1 + 1, str, ",")
        ' Example: for "3,12,...", i2 = 2 gives Substring(0, 1) = "3". Then i1 = 2, the next comma
        ' is at 5, and Substring(2, 2) = "12". Each field is converted to its type implicitly.
        GameVars.LevelNo = str.Substring(i1, i2 - i1 - 1)
        i1 = i2
        i2 = InStr(i1 + 1, str, ",")
        GameVars.ScrLhsX = str.Substring(i1, i2 - i1 - 1)
        i1 = i2
        i2 = InStr(i1 + 1, str, ",")
        GameVars.ScrTopY = str.Substring(i1, i2 - i1 - 1)
        i1 = i2
        i2 = InStr(i1 + 1, str, ",")
        GameVars.CharX = str.Substring(i1, i2 - i1 - 1)
        i1 = i2
        i2 = InStr(i1 + 1, str, ",")
        GameVars.CharY = str.Substring(i1, i2 - i1 - 1)
        i1 = i2
        i2 = InStr(i1 + 1, str, ",")
        GameVars.DestX = str.Substring(i1, i2 - i1 - 1)
        i1 = i2
        i2 = InStr(i1 + 1, str, ",")
        GameVars.DestY = str.Substring(i1, i2 - i1 - 1)
        i1 = i2
        i2 = InStr(i1 + 1, str, ",")
        GameVars.RangedX = str.Substring(i1, i2 - i1 - 1)
        i1 = i2
        i2 = InStr(i1 + 1, str, ",")
        GameVars.RangedY = str.Substring(i1, i2 - i1 - 1)
        i1 = i2
        i2 = InStr(i1 + 1, str, ",")
        GameVars.Facing = str.Substring(i1, i2 - i1 - 1)
        i1 = i2
        i2 = InStr(i1 + 1, str, ",")
        GameVars.Map1No = str.Substring(i1, i2 - i1 - 1)
        i1 = i2
        i2 = InStr(i1 + 1, str, ",")
        GameVars.Map2No = str.Substring(i1, i2 - i1 - 1)
        i1 = i2
        i2 = InStr(i1 + 1, str, ",")
        GameVars.Map3No = str.Substring(i1, i2 - i1 - 1)
        i1 = i2
        i2 = InStr(i1 + 1, str, ",")
        GameVars.Map4No = str.Substring(i1, i2 - i1 - 1)
        i1 = i2
        i2 = InStr(i1 + 1, str, ",")
        GameVars.Map5No = str.Substring(i1, i2 - i1 - 1)
        i1 = i2
        i2 = InStr(i1 + 1, str, ",")
        GameVars.Map6No = str.Substring(i1, i2 - i1 - 1)
        i1 = i2
        i2 = InStr(i1 + 1, str, ",")
        GameVars.Map7No = str.Substring(i1, i2 - i1 - 1)
        ' A 0 here marks a save without this map. The map gets a fixed number, its base map file
        ' is copied from the Maps folder, and its monster file is generated and copied to the Save
        ' folder root.
        If GameVars.Map7No = 0 Then
            ' LevelNo is kept in tLvl around CreateMapMonsterList and then restored, whatever that
            ' call leaves in it.
            Dim tLvl As Byte = GameVars.LevelNo
            GameVars.Map7No = 13
            File.Copy(Diablo.MainLoc & "Maps\" & "Map13.dia", Diablo.MainLoc & "Map13.dia", True)
            CreateMapMonsterList(7)
            File.Copy(Diablo.MainLoc & "Mon13.dia", Diablo.MainLoc & "Save\" & "Mon13.dia", True)
            GameVars.LevelNo = tLvl
        End If
        i1 = i2
        i2 = InStr(i1 + 1, str, ",")
        GameVars.Map8No = str.Substring(i1, i2 - i1 - 1)
        If GameVars.Map8No = 0 Then
            Dim tLvl As Byte = GameVars.LevelNo
            GameVars.Map8No = 14
            File.Copy(Diablo.MainLoc & "Maps\" & "Map14.dia", Diablo.MainLoc & "Map14.dia", True)
            CreateMapMonsterList(8)
            File.Copy(Diablo.MainLoc & "Mon14.dia", Diablo.MainLoc & "Save\" & "Mon14.dia", True)
            GameVars.LevelNo = tLvl
        End If
        i1 = i2
        i2 = InStr(i1 + 1, str, ",")
        GameVars.Map9No = str.Substring(i1, i2 - i1 - 1)
        If GameVars.Map9No = 0 Then
            Dim tLvl As Byte = GameVars.LevelNo
            GameVars.Map9No = 21
            File.Copy(Diablo.MainLoc & "Maps\" & "Map21.dia", Diablo.MainLoc & "Map21.dia", True)
            CreateMapMonsterList(9)
            File.Copy(Diablo.MainLoc & "Mon21.dia", Diablo.MainLoc & "Save\" & "Mon21.dia", True)
            GameVars.LevelNo = tLvl
        End If
        i1 = i2
        i2 = InStr(i1 + 1, str, ",")
        GameVars.Map10No = str.Substring(i1, i2 - i1 - 1)
        If GameVars.Map10No = 0 Then
            Dim tLvl As Byte = GameVars.LevelNo
            GameVars.Map10No = 22
            File.Copy(Diablo.MainLoc & "Maps\" & "Map22.dia", Diablo.MainLoc & "Map22.dia", True)
            CreateMapMonsterList(10)
            File.Copy(Diablo.MainLoc & "Mon22.dia", Diablo.MainLoc & "Save\" & "Mon22.dia", True)
            GameVars.LevelNo = tLvl
        End If
        i1 = i2
        i2 = InStr(i1 + 1, str, ",")
        GameVars.Map11No = str.Substring(i1, i2 - i1 - 1)
        If GameVars.Map11No = 0 Then
            Dim tLvl As Byte = GameVars.LevelNo
            GameVars.Map11No = 23
            File.Copy(Diablo.MainLoc & "Maps\" & "Map23.dia", Diablo.MainLoc & "Map23.dia", True)
            CreateMapMonsterList(11)
            File.Copy(Diablo.MainLoc & "Mon23.dia", Diablo.MainLoc & "Save\" & "Mon23.dia", True)
            GameVars.LevelNo = tLvl
        End If
        i1 = i2
        i2 = InStr(i1 + 1, str, ",")
        GameVars.Map12No = str.Substring(i1, i2 - i1 - 1)
        If GameVars.Map12No = 0 Then
            Dim tLvl As Byte = GameVars.LevelNo
            GameVars.Map12No = 24
            File.Copy(Diablo.MainLoc & "Maps\" & "Map24.dia", Diablo.MainLoc & "Map24.dia", True)
            CreateMapMonsterList(12)
            File.Copy(Diablo.MainLoc & "Mon24.dia", Diablo.MainLoc & "Save\" & "Mon24.dia", True)
            GameVars.LevelNo = tLvl
        End If
        i1 = i2
        i2 = InStr(i1 + 1, str, ",")
        GameVars.BeenChurch = str.Substring(i1, i2 - i1 - 1)
        i1 = i2
        i2 = InStr(i1 + 1, str, ",")
        GameVars.BeenCatacomb = str.Substring(i1, i2 - i1 - 1)
        i1 = i2
        i2 = InStr(i1 + 1, str, ",")
        GameVars.BeenCaves = str.Substring(i1, i2 - i1 - 1)
        i1 = i2
        i2 = InStr(i1 + 1, str, ",")
        GameVars.BeenHell = str.Substring(i1, i2 - i1 - 1)
        i1 = i2
        ' A line that ends at ButcherQuest takes the rest of the line for that field and sets the
        ' portal fields to 0. Otherwise the field may be True or False, read as 1 and 0, or a
        ' stage number.
        If InStr(i1 + 1, str, ",") = 0 Then
            i2 = Len(str)
            GameVars.ButcherQuest = str.Substring(i1, i2 - i1)
            GameVars.TPortalX = 0
            GameVars.TPortalY = 0
            GameVars.TPortalLvl = 0
        Else
            i2 = InStr(i1 + 1, str, ",")
            If str.Substring(i1, i2 - i1 - 1) = "True" Then
                GameVars.ButcherQuest = 1
            ElseIf str.Substring(i1, i2 - i1 - 1) = "False" Then
                GameVars.ButcherQuest = 0
            Else
                GameVars.ButcherQuest = str.Substring(i1, i2 - i1 - 1)
            End If
            i1 = i2
            i2 = InStr(i1 + 1, str, ",")
            GameVars.TPortalX = str.Substring(i1, i2 - i1 - 1)
            i1 = i2
            i2 = InStr(i1 + 1, str, ",")
            GameVars.TPortalY = str.Substring(i1, i2 - i1 - 1)
        End If
        i1 = i2
        If InStr(i1 + 1, str, ",") = 0 Then
            i2 = Len(str)
            ' A line that already ended at ButcherQuest has no TPortalLvl either, which stays 0.
            If i2 > i1 Then GameVars.TPortalLvl = str.Substring(i1, i2 - i1)
            ' With no field after TPortalLvl, maps 13 to 16 get the numbers 31 to 34 with fresh
            ' base map and monster files, and the quests are chosen by QuestGen.
            Dim tLvl As Byte = GameVars.LevelNo
            GameVars.Map13No = 31
            File.Copy(Diablo.MainLoc & "Maps\" & "Map31.dia", Diablo.MainLoc & "Map31.dia", True)
            CreateMapMonsterList(13)
            File.Copy(Diablo.MainLoc & "Mon31.dia", Diablo.MainLoc & "Save\" & "Mon31.dia", True)
            GameVars.Map14No = 32
            File.Copy(Diablo.MainLoc & "Maps\" & "Map32.dia", Diablo.MainLoc & "Map32.dia", True)
            CreateMapMonsterList(14)
            File.Copy(Diablo.MainLoc & "Mon32.dia", Diablo.MainLoc & "Save\" & "Mon32.dia", True)
            GameVars.Map15No = 33
            File.Copy(Diablo.MainLoc & "Maps\" & "Map33.dia", Diablo.MainLoc & "Map33.dia", True)
            CreateMapMonsterList(15)
            File.Copy(Diablo.MainLoc & "Mon33.dia", Diablo.MainLoc & "Save\" & "Mon33.dia", True)
            GameVars.Map16No = 34
            File.Copy(Diablo.MainLoc & "Maps\" & "Map34.dia", Diablo.MainLoc & "Map34.dia", True)
            CreateMapMonsterList(16)
            File.Copy(Diablo.MainLoc & "Mon34.dia", Diablo.MainLoc & "Save\" & "Mon34.dia", True)
            GameVars.LevelNo = tLvl

            QuestGen()
        Else
            i2 = InStr(i1 + 1, str, ",")
            GameVars.TPortalLvl = str.Substring(i1, i2 - i1)
            i1 = i2
            i2 = InStr(i1 + 1, str, ",")
            GameVars.Map13No = str.Substring(i1, i2 - i1 - 1)
            i1 = i2
            i2 = InStr(i1 + 1, str, ",")
            GameVars.Map14No = str.Substring(i1, i2 - i1 - 1)
            i1 = i2
            i2 = InStr(i1 + 1, str, ",")
            GameVars.Map15No = str.Substring(i1, i2 - i1 - 1)
            i1 = i2
            ' If Map16No is the last field, the line has no quest stages, so QuestGen chooses
            ' them.
            If InStr(i1 + 1, str, ",") = 0 Then
                i2 = Len(str)
                GameVars.Map16No = str.Substring(i1, i2 - i1)
                QuestGen()
            Else
                i1 = i2
                i2 = InStr(i1 + 1, str, ",")
                GameVars.Map16No = str.Substring(i1, i2 - i1 - 1)
                i1 = i2
                i2 = InStr(i1 + 1, str, ",")
                GameVars.GharbadQuest = str.Substring(i1, i2 - i1 - 1)
                i1 = i2
                i2 = InStr(i1 + 1, str, ",")
                GameVars.OgdenQuest = str.Substring(i1, i2 - i1 - 1)
                i1 = i2
                i2 = InStr(i1 + 1, str, ",")
                GameVars.LeoricQuest = str.Substring(i1, i2 - i1 - 1)
                i1 = i2
                i2 = InStr(i1 + 1, str, ",")
                GameVars.WaterQuest = str.Substring(i1, i2 - i1 - 1)
                i1 = i2
                i2 = InStr(i1 + 1, str, ",")
                GameVars.RockQuest = str.Substring(i1, i2 - i1 - 1)
                i1 = i2
                i2 = InStr(i1 + 1, str, ",")
                GameVars.ValorQuest = str.Substring(i1, i2 - i1 - 1)
                i1 = i2
                i2 = InStr(i1 + 1, str, ",")
                GameVars.BlindQuest = str.Substring(i1, i2 - i1 - 1)
                i1 = i2
                i2 = InStr(i1 + 1, str, ",")
                GameVars.ZharQuest = str.Substring(i1, i2 - i1 - 1)
                i1 = i2
                i2 = InStr(i1 + 1, str, ",")
                GameVars.MushroomQuest = str.Substring(i1, i2 - i1 - 1)
                i1 = i2
                i2 = InStr(i1 + 1, str, ",")
                GameVars.AnvilQuest = str.Substring(i1, i2 - i1 - 1)
                i1 = i2
                i2 = InStr(i1 + 1, str, ",")
                GameVars.WarlordQuest = str.Substring(i1, i2 - i1 - 1)
                i1 = i2
                i2 = InStr(i1 + 1, str, ",")
                GameVars.LachdananQuest = str.Substring(i1, i2 - i1 - 1)
                i1 = i2
                i2 = InStr(i1 + 1, str, ",")
                GameVars.BoneQuest = str.Substring(i1, i2 - i1 - 1)
                i1 = i2
                i2 = InStr(i1 + 1, str, ",")
                GameVars.LazarusQuest = str.Substring(i1, i2 - i1 - 1)
                i1 = i2
                ' The last field has no comma after it, so it runs to the end of the line.
                i2 = Len(str)
                GameVars.DiabloQuest = str.Substring(i1, i2 - i1)
            End If
        End If
    End While
    sr.Close()
End Sub

''' <summary>
''' Restores a character by copying the saved files from Save\CharName back into MainLoc.
''' LoadGameVars runs right after GV.dia is copied and before the map files, because the map numbers
''' and quest stages that name those files come from it.
''' </summary>
Public Sub LoadAllFiles(ByVal CharName As String)
    File.Copy(Diablo.MainLoc & "Save\" & CharName & "\" & "Item.dia", Diablo.MainLoc & "Item.dia", True)
    File.Copy(Diablo.MainLoc & "Save\" & CharName & "\" & "MgAff.dia", Diablo.MainLoc & "MgAff.dia", True)
    File.Copy(Diablo.MainLoc & "Save\" & CharName & "\" & "Char.dia", Diablo.MainLoc & "Char.dia", True)
    File.Copy(Diablo.MainLoc & "Save\" & CharName & "\" & "GV.dia", Diablo.MainLoc & "GV.dia", True)
    File.Copy(Diablo.MainLoc & "Save\" & CharName & "\" & "Spell.dia", Diablo.MainLoc & "Spell.dia", True)
    LoadGameVars()
    File.Copy(Diablo.MainLoc & "Save\" & CharName & "\" & "Town.dia", Diablo.MainLoc & "Town.dia", True)
    Dim str1 As String = Diablo.MainLoc & "Save\" & CharName & "\" & "Map" & GameVars.Map1No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Map" & GameVars.Map1No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Mon" & GameVars.Map1No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Mon" & GameVars.Map1No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Map" & GameVars.Map2No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Map" & GameVars.Map2No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Mon" & GameVars.Map2No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Mon" & GameVars.Map2No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Map" & GameVars.Map3No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Map" & GameVars.Map3No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Mon" & GameVars.Map3No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Mon" & GameVars.Map3No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Map" & GameVars.Map4No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Map" & GameVars.Map4No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Mon" & GameVars.Map4No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Mon" & GameVars.Map4No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Map" & GameVars.Map5No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Map" & GameVars.Map5No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Mon" & GameVars.Map5No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Mon" & GameVars.Map5No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Map" & GameVars.Map6No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Map" & GameVars.Map6No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Mon" & GameVars.Map6No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Mon" & GameVars.Map6No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Map" & GameVars.Map7No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Map" & GameVars.Map7No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Mon" & GameVars.Map7No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Mon" & GameVars.Map7No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Map" & GameVars.Map8No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Map" & GameVars.Map8No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Mon" & GameVars.Map8No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Mon" & GameVars.Map8No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Map" & GameVars.Map9No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Map" & GameVars.Map9No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Mon" & GameVars.Map9No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Mon" & GameVars.Map9No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Map" & GameVars.Map10No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Map" & GameVars.Map10No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Mon" & GameVars.Map10No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Mon" & GameVars.Map10No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Map" & GameVars.Map11No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Map" & GameVars.Map11No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Mon" & GameVars.Map11No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Mon" & GameVars.Map11No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Map" & GameVars.Map12No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Map" & GameVars.Map12No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Mon" & GameVars.Map12No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Mon" & GameVars.Map12No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Map" & GameVars.Map13No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Map" & GameVars.Map13No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Mon" & GameVars.Map13No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Mon" & GameVars.Map13No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Map" & GameVars.Map14No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Map" & GameVars.Map14No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Mon" & GameVars.Map14No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Mon" & GameVars.Map14No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Map" & GameVars.Map15No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Map" & GameVars.Map15No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Mon" & GameVars.Map15No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Mon" & GameVars.Map15No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Map" & GameVars.Map16No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Map" & GameVars.Map16No & ".dia", True)
    str1 = Diablo.MainLoc & "Save\" & CharName & "\" & "Mon" & GameVars.Map16No & ".dia"
    File.Copy(str1, Diablo.MainLoc & "Mon" & GameVars.Map16No & ".dia", True)
    ' Quest-level files follow the same conditions as in SaveAllFiles, using the stages just
    ' loaded.
    If GameVars.ButcherQuest > 0 Then
        File.Copy(Diablo.MainLoc & "Save\" & CharName & "\" & "Butcher.dia", Diablo.MainLoc & "Butcher.dia", True)
        File.Copy(Diablo.MainLoc & "Save\" & CharName & "\" & "MonButcher.dia", Diablo.MainLoc & "MonButcher.dia", True)
    End If
    If GameVars.GharbadQuest > 0 Then
        File.Copy(Diablo.MainLoc & "Save\" & CharName & "\" & "Gharbad.dia", Diablo.MainLoc & "Gharbad.dia", True)
        File.Copy(Diablo.MainLoc & "Save\" & CharName & "\" & "MonGharbad.dia", Diablo.MainLoc & "MonGharbad.dia", True)
    End If
    If GameVars.OgdenQuest > 0 Then
        File.Copy(Diablo.MainLoc & "Save\" & CharName & "\" & "Ogden.dia", Diablo.MainLoc & "Ogden.dia", True)
        File.Copy(Diablo.MainLoc & "Save\" & CharName & "\" & "MonOgden.dia", Diablo.MainLoc & "MonOgden.dia", True)
    End If
    If GameVars.LeoricQuest > 0 Then
        File.Copy(Diablo.MainLoc & "Save\" & CharName & "\" & "Leoric.dia", Diablo.MainLoc & "Leoric.dia", True)
        File.Copy(Diablo.MainLoc & "Save\" & CharName & "\" & "MonLeoric.dia", Diablo.MainLoc & "MonLeoric.dia", True)
    Else
        File.Copy(Diablo.MainLoc & "Save\" & CharName & "\" & "Water.dia", Diablo.MainLoc & "Water.dia", True)
        File.Copy(Diablo.MainLoc & "Save\" & CharName & "\" & "MonWater.dia", Diablo.MainLoc & "MonWater.dia", True)
    End If
    If GameVars.ValorQuest > 0 Then
        File.Copy(Diablo.MainLoc & "Save\" & CharName & "\" & "Valor.dia", Diablo.MainLoc & "Valor.dia", True)
        File.Copy(Diablo.MainLoc & "Save\" & CharName & "\" & "MonValor.dia", Diablo.MainLoc & "MonValor.dia", True)
    End If
    If GameVars.BlindQuest > 0 Then
        File.Copy(Diablo.MainLoc & "Save\" & CharName & "\" & "Blind.dia", Diablo.MainLoc & "Blind.dia", True)
        File.Copy(Diablo.MainLoc & "Save\" & CharName & "\" & "MonBlind.dia", Diablo.MainLoc & "MonBlind.dia", True)
    End If
    File.Copy(Diablo.MainLoc & "Save\" & CharName & "\" & "Bone.dia", Diablo.MainLoc & "Bone.dia", True)
    File.Copy(Diablo.MainLoc & "Save\" & CharName & "\" & "MonBone.dia", Diablo.MainLoc & "MonBone.dia", True)
    If GameVars.ZharQuest > 0 Then
        File.Copy(Diablo.MainLoc & "Save\" & CharName & "\" & "Zhar.dia", Diablo.MainLoc & "Zhar.dia", True)
        File.Copy(Diablo.MainLoc & "Save\" & CharName & "\" & "MonZhar.dia", Diablo.MainLoc & "MonZhar.dia", True)
    End If

End Sub

''' <summary>
''' Removes the working copies in MainLoc. The file names come from the current GameVars, so this
''' must run before GameVars changes. File.Delete raises no error for a file that does not exist.
''' </summary>
Public Sub DeleteAllFiles()
    File.Delete(Diablo.MainLoc & "Item.dia")
    File.Delete(Diablo.MainLoc & "MgAff.dia")
    File.Delete(Diablo.MainLoc & "Char.dia")
    File.Delete(Diablo.MainLoc & "GV.dia")
    File.Delete(Diablo.MainLoc & "Spell.dia")
    File.Delete(Diablo.MainLoc & "Town.dia")
    File.Delete(Diablo.MainLoc & "Map" & GameVars.Map1No & ".dia")
    File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map1No & ".dia")
    File.Delete(Diablo.MainLoc & "Map" & GameVars.Map2No & ".dia")
    File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map2No & ".dia")
    File.Delete(Diablo.MainLoc & "Map" & GameVars.Map3No & ".dia")
    File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map3No & ".dia")
    File.Delete(Diablo.MainLoc & "Map" & GameVars.Map4No & ".dia")
    File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map4No & ".dia")
    File.Delete(Diablo.MainLoc & "Map" & GameVars.Map5No & ".dia")
    File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map5No & ".dia")
    File.Delete(Diablo.MainLoc & "Map" & GameVars.Map6No & ".dia")
    File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map6No & ".dia")
    File.Delete(Diablo.MainLoc & "Map" & GameVars.Map7No & ".dia")
    File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map7No & ".dia")
    File.Delete(Diablo.MainLoc & "Map" & GameVars.Map8No & ".dia")
    File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map8No & ".dia")
    File.Delete(Diablo.MainLoc & "Map" & GameVars.Map9No & ".dia")
    File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map9No & ".dia")
    File.Delete(Diablo.MainLoc & "Map" & GameVars.Map10No & ".dia")
    File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map10No & ".dia")
    File.Delete(Diablo.MainLoc & "Map" & GameVars.Map11No & ".dia")
    File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map11No & ".dia")
    File.Delete(Diablo.MainLoc & "Map" & GameVars.Map12No & ".dia")
    File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map12No & ".dia")
    File.Delete(Diablo.MainLoc & "Map" & GameVars.Map13No & ".dia")
    File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map13No & ".dia")
    File.Delete(Diablo.MainLoc & "Map" & GameVars.Map14No & ".dia")
    File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map14No & ".dia")
    File.Delete(Diablo.MainLoc & "Map" & GameVars.Map15No & ".dia")
    File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map15No & ".dia")
    File.Delete(Diablo.MainLoc & "Map" & GameVars.Map16No & ".dia")
    File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map16No & ".dia")

    ' Same quest conditions as SaveAllFiles and LoadAllFiles.
    If GameVars.ButcherQuest > 0 Then
        File.Delete(Diablo.MainLoc & "Butcher.dia")
        File.Delete(Diablo.MainLoc & "MonButcher.dia")
    End If
    If GameVars.GharbadQuest > 0 Then
        File.Delete(Diablo.MainLoc & "Gharbad.dia")
        File.Delete(Diablo.MainLoc & "MonGharbad.dia")
    End If
    If GameVars.OgdenQuest > 0 Then
        File.Delete(Diablo.MainLoc & "Ogden.dia")
        File.Delete(Diablo.MainLoc & "MonOgden.dia")
    End If
    If GameVars.LeoricQuest > 0 Then
        File.Delete(Diablo.MainLoc & "Leoric.dia")
        File.Delete(Diablo.MainLoc & "MonLeoric.dia")
    Else
        File.Delete(Diablo.MainLoc & "Water.dia")
        File.Delete(Diablo.MainLoc & "MonWater.dia")
    End If
    If GameVars.ValorQuest > 0 Then
        File.Delete(Diablo.MainLoc & "Valor.dia")
        File.Delete(Diablo.MainLoc & "MonValor.dia")
    End If
    If GameVars.BlindQuest > 0 Then
        File.Delete(Diablo.MainLoc & "Blind.dia")
        File.Delete(Diablo.MainLoc & "MonBlind.dia")
    End If
    File.Delete(Diablo.MainLoc & "Bone.dia")
    File.Delete(Diablo.MainLoc & "MonBone.dia")
    If GameVars.ZharQuest > 0 Then
        File.Delete(Diablo.MainLoc & "Zhar.dia")
        File.Delete(Diablo.MainLoc & "MonZhar.dia")
    End If
End Sub

End Module
