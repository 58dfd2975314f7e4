' Fills the walk, attack, death and hit frame lists of Mon1, Mon2 and MonU for the current level.
' It cuts each monster's sprite sheets, read from its folder under Monsters, into equal-width
' frames and recolours frames by level number or by monster name. LoadMonPics handles Mon1's four
' sheets, then Mon2's unless the level is 30, then picks missile frames from the two monsters'
' ranged types, and last builds MonU's lists from Mon1's or Mon2's according to MonUType. All of
' these lists live in state held outside the method, together with GameVars.LevelNo and Diablo's
' ResType and FrameSkip settings. Mon1 and Mon2 must be filled before MonU, since MonU either
' copies their frames or refers to their very lists.
Partial Public Module Monster
    ''' <summary>
    ''' Each call starts by emptying every list of Mon1, Mon2 and MonU, so no frames from an earlier
    ''' call remain in them. It relies on Mon1 and Mon2 already holding MonFolder, MonName, the four
    ''' frame counts and RangedType. Every sheet is treated as a row of equal-width frames: a
    ''' frame's offset is its index times the frame width, and each cut spans the full sheet height.
    ''' Diablo.ShowProgBar is called with rising values (10, 14, 20, 23, 26) as sections finish.
    ''' </summary>
    Public Sub LoadMonPics()
        ' Only Mon1.MonAttack is tested, yet the result decides for all eight lists of Mon1 and
        ' Mon2. On a first call every list is made new. On later calls the same list objects are
        ' kept and emptied, and Clear on any of them that were still Nothing would throw a
        ' NullReferenceException.
        If Mon1.MonAttack Is Nothing Then
            Mon1.MonAttack = New List(Of Image)
            Mon1.MonWalk = New List(Of Image)
            Mon1.MonDeath = New List(Of Image)
            Mon1.MonHit = New List(Of Image)

            ' Mon2's lists are created in the same step as Mon1's; nothing tests Mon2's own lists.
            Mon2.MonAttack = New List(Of Image)
            Mon2.MonWalk = New List(Of Image)
            Mon2.MonDeath = New List(Of Image)
            Mon2.MonHit = New List(Of Image)
        Else
            ' Clear only drops the list's references to the old frames. The GC.Collect and
            ' WaitForPendingFinalizers pair that follows forces a full collection and waits until
            ' finalizers of unreachable objects have run, so images nothing else refers to are
            ' finalized before the new sheets load. A list that MonU shares with Mon1 or Mon2 is
            ' the same object, so it is emptied here too.
            Mon1.MonAttack.Clear()
            Mon1.MonWalk.Clear()
            Mon1.MonDeath.Clear()
            Mon1.MonHit.Clear()

            Mon2.MonAttack.Clear()
            Mon2.MonWalk.Clear()
            Mon2.MonDeath.Clear()
            Mon2.MonHit.Clear()

            GC.Collect()
            GC.WaitForPendingFinalizers()
        End If

        ' MonU is handled on its own because the end of this method can point MonU's lists at
        ' Mon1's or Mon2's lists. In that case MonU gets new lists of its own, so that nothing
        ' added to MonU's lists below lands in the monster lists.
        If MonU.MonAttack Is Nothing OrElse MonU.MonAttack Is Mon1.MonAttack OrElse MonU.MonAttack Is Mon2.MonAttack Then
            MonU.MonAttack = New List(Of Image)
            MonU.MonWalk = New List(Of Image)
            MonU.MonDeath = New List(Of Image)
            MonU.MonHit = New List(Of Image)
        Else
            ' In this branch MonU's lists are its own objects, so emptying them leaves every Mon1
            ' and Mon2 list untouched.
            MonU.MonAttack.Clear()
            MonU.MonWalk.Clear()
            MonU.MonDeath.Clear()
            MonU.MonHit.Clear()
        End If

        ' i and CurFrame are Byte, so they hold only 0 to 255; a larger value assigned to them
        ' overflows and throws. tmp holds one loaded sheet at a time and is disposed before the
        ' next sheet replaces it.
        Dim i As Byte
        Dim tmp As Image
        ' Sheet paths are relative: the folder is followed by W, A, D or H for the walk, attack,
        ' death and hit lists, with W2 and A2 holding frames beyond a split. The same variable is
        ' pointed at Mon2's folder before Mon2's sheets are read.
        Dim FullFolder As String = "Monsters\" & Mon1.MonFolder & "\"

        ' The collector runs again after the lists are reset and before the first sheet loads; the
        ' same pair recurs between sections, so disposed sheets and dropped frames are finalized
        ' before the next image is read.
        GC.Collect()
        GC.WaitForPendingFinalizers()

        'Walking
        tmp = DiabGetImage(FullFolder & "W.png")
        ' SWalkW is the frame width already divided by ResType; every walk cut multiplies it back,
        ' so the real slice width is SWalkW * ResType.
        Dim SWalkW As Short
        Dim CurFrame As Byte

        ' Walk sheets with up to 104 frames come from W.png alone. Longer walks are split: W.png
        ' holds frames 0 to 103 and W2.png the rest, with every frame as wide as those in W.png.
        If Mon1.MWalkFrames <= 104 Then
            ' The division is floating point, and the assignment to Short rounds to the nearest
            ' whole number with halves going to even. For example, a 1920-pixel sheet of 8 frames
            ' at ResType 2 gives 1920 / 8 / 2 = 120, so each frame is cut 240 pixels wide. A frame
            ' count of 0 makes the quotient infinite, and converting that to Short throws an
            ' OverflowException.
            SWalkW = tmp.Width / Mon1.MWalkFrames / Diablo.ResType
            ' Stepping by FrameSkip keeps every FrameSkip-th frame and drops the rest. Because i
            ' runs through multiples of FrameSkip from 0, i / FrameSkip is the index of the frame
            ' just added: with FrameSkip 2, i = 6 adds the fourth entry, index 3, which the
            ' recolour lines then overwrite in place.
            For i = 0 To Mon1.MWalkFrames - 1 Step Diablo.FrameSkip
                Mon1.MonWalk.Add(GetPicSection(tmp, i * (SWalkW * Diablo.ResType), 0, SWalkW * Diablo.ResType, tmp.Height))
                ' The recolour checks are separate Ifs, not a chain, so one frame can pass through
                ' several in the order written: a Corpse Captain on level 8 is turned by
                ' RedToWhite and then that result by RedToYellow. Each call's return value
                ' replaces the list entry, and since the list holds Image, the entry is cast to
                ' Bitmap before being passed.
                If Mon1.MonName = "Corpse Captain" Then
                    Mon1.MonWalk(i / Diablo.FrameSkip) = RedToWhite(CType(Mon1.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
                ' Level checks apply to whatever kind Mon1 is on that level, while the name checks
                ' apply on any level where MonName matches.
                If GameVars.LevelNo = 8 Then
                    Mon1.MonWalk(i / Diablo.FrameSkip) = RedToYellow(CType(Mon1.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 12 Then
                    Mon1.MonWalk(i / Diablo.FrameSkip) = RedToBlack(CType(Mon1.MonWalk(i / Diablo.FrameSkip), Bitmap), False)
                End If
                If Mon1.MonName = "Snow Witch" Then
                    Mon1.MonWalk(i / Diablo.FrameSkip) = GoatRedToBlue(CType(Mon1.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
                If Mon1.MonName = "Horror Captain" Then
                    Mon1.MonWalk(i / Diablo.FrameSkip) = RedToBlack(CType(Mon1.MonWalk(i / Diablo.FrameSkip), Bitmap), False)
                End If
            Next i
        Else
            ' For split sheets the width comes from W.png divided by 104 rather than by
            ' MWalkFrames, since W.png holds exactly the first 104 frames. With 120 walk frames
            ' and a 4160-pixel W.png at ResType 1, each frame is 40 pixels wide, and W2.png's 16
            ' frames are cut at the same 40.
            SWalkW = tmp.Width / 104 / Diablo.ResType
            For i = 0 To 103 Step Diablo.FrameSkip
                Mon1.MonWalk.Add(GetPicSection(tmp, i * (SWalkW * Diablo.ResType), 0, SWalkW * Diablo.ResType, tmp.Height))
                If Mon1.MonName = "Corpse Captain" Then
                    Mon1.MonWalk(i / Diablo.FrameSkip) = RedToWhite(CType(Mon1.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 8 Then
                    Mon1.MonWalk(i / Diablo.FrameSkip) = RedToYellow(CType(Mon1.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 12 Then
                    Mon1.MonWalk(i / Diablo.FrameSkip) = RedToBlack(CType(Mon1.MonWalk(i / Diablo.FrameSkip), Bitmap), False)
                End If
                If Mon1.MonName = "Snow Witch" Then
                    Mon1.MonWalk(i / Diablo.FrameSkip) = GoatRedToBlue(CType(Mon1.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
                If Mon1.MonName = "Horror Captain" Then
                    Mon1.MonWalk(i / Diablo.FrameSkip) = RedToBlack(CType(Mon1.MonWalk(i / Diablo.FrameSkip), Bitmap), False)
                End If
            Next i
            ' W.png is disposed before W2.png is read, so only one sheet is held at a time; the
            ' frames already cut from it remain in the list.
            tmp.Dispose()
            tmp = Nothing
            tmp = DiabGetImage(FullFolder & "W2.png")
            ' Offsets restart at 0 in W2.png: i = 110 is cut at (110 - 104) times the width, the
            ' seventh frame of the second sheet. The list index i / FrameSkip keeps counting
            ' across both sheets.
            For i = 104 To Mon1.MWalkFrames - 1 Step Diablo.FrameSkip
                Mon1.MonWalk.Add(GetPicSection(tmp, ((i - 104) * (SWalkW * Diablo.ResType)), 0, SWalkW * Diablo.ResType, tmp.Height))
                If Mon1.MonName = "Corpse Captain" Then
                    Mon1.MonWalk(i / Diablo.FrameSkip) = RedToWhite(CType(Mon1.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 8 Then
                    Mon1.MonWalk(i / Diablo.FrameSkip) = RedToYellow(CType(Mon1.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 12 Then
                    Mon1.MonWalk(i / Diablo.FrameSkip) = RedToBlack(CType(Mon1.MonWalk(i / Diablo.FrameSkip), Bitmap), False)
                End If
                If Mon1.MonName = "Snow Witch" Then
                    Mon1.MonWalk(i / Diablo.FrameSkip) = GoatRedToBlue(CType(Mon1.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
                If Mon1.MonName = "Horror Captain" Then
                    Mon1.MonWalk(i / Diablo.FrameSkip) = RedToBlack(CType(Mon1.MonWalk(i / Diablo.FrameSkip), Bitmap), False)
                End If
            Next i
        End If

        ' The stepped loop can stop short of the sheet's last frame, so frame MWalkFrames - 1 is
        ' appended. For example, with 10 frames and FrameSkip 2, the loop keeps 0, 2, 4, 6, 8,
        ' giving a count of 5. That differs from 9 / 2 = 4.5, so frame 9 is added. The offset is
        ' taken in whichever sheet tmp holds at this point, so past 104 frames it counts from the
        ' start of W2.png.
        If Mon1.MonWalk.Count <> (Mon1.MWalkFrames - 1) / Diablo.FrameSkip Then
            CurFrame = Mon1.MWalkFrames - 1
            If Mon1.MWalkFrames > 104 Then CurFrame -= 104
            Mon1.MonWalk.Add(GetPicSection(tmp, (CurFrame * (SWalkW * Diablo.ResType)), 0, SWalkW * Diablo.ResType, tmp.Height))
            If Mon1.MonName = "Corpse Captain" Then
                ' The appended frame need not sit at a multiple of FrameSkip, so the recolours
                ' here address it by Count - 1 instead of i / FrameSkip.
                Mon1.MonWalk(Mon1.MonWalk.Count - 1) = RedToWhite(CType(Mon1.MonWalk(Mon1.MonWalk.Count - 1), Bitmap))
            End If
            If GameVars.LevelNo = 8 Then
                Mon1.MonWalk(Mon1.MonWalk.Count - 1) = RedToYellow(CType(Mon1.MonWalk(Mon1.MonWalk.Count - 1), Bitmap))
            End If
            If GameVars.LevelNo = 12 Then
                Mon1.MonWalk(Mon1.MonWalk.Count - 1) = RedToBlack(CType(Mon1.MonWalk(Mon1.MonWalk.Count - 1), Bitmap), False)
            End If
            If Mon1.MonName = "Snow Witch" Then
                Mon1.MonWalk(Mon1.MonWalk.Count - 1) = GoatRedToBlue(CType(Mon1.MonWalk(Mon1.MonWalk.Count - 1), Bitmap))
            End If
            If Mon1.MonName = "Horror Captain" Then
                Mon1.MonWalk(Mon1.MonWalk.Count - 1) = RedToBlack(CType(Mon1.MonWalk(Mon1.MonWalk.Count - 1), Bitmap), False)
            End If
        End If

        ' Disposes whichever sheet tmp holds now, W.png or W2.png; the W.png of a split sheet was
        ' disposed earlier.
        tmp.Dispose()
        tmp = Nothing

        GC.Collect()
        GC.WaitForPendingFinalizers()

        Diablo.ShowProgBar(10)

        'Attack
        tmp = DiabGetImage(FullFolder & "A.png")
        Dim SAttW As Short
        Dim AFAbove As Byte
        Dim SAttack As Byte

        ' Attack sheets are split in two on levels 11, 12 and 13 and for the folder named Diablo,
        ' whatever MAttFrames is; elsewhere the split follows the 104-frame limit as for walking.
        If GameVars.LevelNo = 11 Or GameVars.LevelNo = 12 Or GameVars.LevelNo = 13 Or Mon1.MonFolder = "Diablo" Then
            ' On levels 11 and 12, A.png holds 56 frames. Otherwise the split is at half of
            ' MAttFrames, rounded to the nearest whole number with halves to even when stored in
            ' the Byte: 20 frames split at 10, 15 frames at 8, 13 frames at 6.
            If GameVars.LevelNo = 11 Or GameVars.LevelNo = 12 Then
                AFAbove = 56
            Else
                AFAbove = Mon1.MAttFrames / 2
            End If
            ' Frame width is A.png's width over AFAbove frames; the frames in A2.png are cut at
            ' that same width.
            SAttW = tmp.Width / AFAbove / Diablo.ResType
            For i = 0 To AFAbove - 1 Step Diablo.FrameSkip
                Mon1.MonAttack.Add(GetPicSection(tmp, i * (SAttW * Diablo.ResType), 0, SAttW * Diablo.ResType, tmp.Height))
                ' In this two-sheet branch the only per-frame recolours are RedToBlack on level 12
                ' and GoatRedToBlue for the Snow Witch; the level 8 and captain recolours of the
                ' other attack branches are not applied in these loops.
                If GameVars.LevelNo = 12 Then
                    Mon1.MonAttack(i / Diablo.FrameSkip) = RedToBlack(CType(Mon1.MonAttack(i / Diablo.FrameSkip), Bitmap), False)
                End If
                If Mon1.MonName = "Snow Witch" Then
                    Mon1.MonAttack(i / Diablo.FrameSkip) = GoatRedToBlue(CType(Mon1.MonAttack(i / Diablo.FrameSkip), Bitmap))
                End If
            Next i
            tmp.Dispose()
            tmp = Nothing
            tmp = DiabGetImage(FullFolder & "A2.png")
            ' The second loop starts at AFAbove and subtracts it for the offset, so frame AFAbove
            ' is the first slice of A2.png.
            For i = AFAbove To Mon1.MAttFrames - 1 Step Diablo.FrameSkip
                Mon1.MonAttack.Add(GetPicSection(tmp, (i - AFAbove) * (SAttW * Diablo.ResType), 0, SAttW * Diablo.ResType, tmp.Height))
                If GameVars.LevelNo = 12 Then
                    Mon1.MonAttack(i / Diablo.FrameSkip) = RedToBlack(CType(Mon1.MonAttack(i / Diablo.FrameSkip), Bitmap), False)
                End If
                If Mon1.MonName = "Snow Witch" Then
                    Mon1.MonAttack(i / Diablo.FrameSkip) = GoatRedToBlue(CType(Mon1.MonAttack(i / Diablo.FrameSkip), Bitmap))
                End If
            Next i
            ' SAttack is where the last attack frame sits in the sheet tmp will hold at the
            ' trailing-frame check: in the two-sheet case, MAttFrames - 1 - AFAbove within A2.png.
            SAttack = Mon1.MAttFrames - 1 - AFAbove
        ElseIf Mon1.MAttFrames <= 104 Then
            ' Single-sheet attack: the width comes from A.png over MAttFrames, with the walking
            ' recolours except the level 12 step.
            SAttW = tmp.Width / Mon1.MAttFrames / Diablo.ResType
            For i = 0 To Mon1.MAttFrames - 1 Step Diablo.FrameSkip
                Mon1.MonAttack.Add(GetPicSection(tmp, i * (SAttW * Diablo.ResType), 0, SAttW * Diablo.ResType, tmp.Height))
                If Mon1.MonName = "Corpse Captain" Then
                    Mon1.MonAttack(i / Diablo.FrameSkip) = RedToWhite(CType(Mon1.MonAttack(i / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 8 Then
                    Mon1.MonAttack(i / Diablo.FrameSkip) = RedToYellow(CType(Mon1.MonAttack(i / Diablo.FrameSkip), Bitmap))
                End If
                If Mon1.MonName = "Snow Witch" Then
                    Mon1.MonAttack(i / Diablo.FrameSkip) = GoatRedToBlue(CType(Mon1.MonAttack(i / Diablo.FrameSkip), Bitmap))
                End If
                If Mon1.MonName = "Horror Captain" Then
                    Mon1.MonAttack(i / Diablo.FrameSkip) = RedToBlack(CType(Mon1.MonAttack(i / Diablo.FrameSkip), Bitmap), False)
                End If
            Next i
            ' With one sheet the last frame is simply slot MAttFrames - 1 of A.png.
            SAttack = Mon1.MAttFrames - 1
        Else
            ' The 104-frame split for attacks takes its width from A.png over 104 frames and
            ' applies the same recolours as the single-sheet branch.
            SAttW = tmp.Width / 104 / Diablo.ResType
            For i = 0 To 103 Step Diablo.FrameSkip
                Mon1.MonAttack.Add(GetPicSection(tmp, i * (SAttW * Diablo.ResType), 0, SAttW * Diablo.ResType, tmp.Height))
                If Mon1.MonName = "Corpse Captain" Then
                    Mon1.MonAttack(i / Diablo.FrameSkip) = RedToWhite(CType(Mon1.MonAttack(i / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 8 Then
                    Mon1.MonAttack(i / Diablo.FrameSkip) = RedToYellow(CType(Mon1.MonAttack(i / Diablo.FrameSkip), Bitmap))
                End If
                If Mon1.MonName = "Snow Witch" Then
                    Mon1.MonAttack(i / Diablo.FrameSkip) = GoatRedToBlue(CType(Mon1.MonAttack(i / Diablo.FrameSkip), Bitmap))
                End If
                If Mon1.MonName = "Horror Captain" Then
                    Mon1.MonAttack(i / Diablo.FrameSkip) = RedToBlack(CType(Mon1.MonAttack(i / Diablo.FrameSkip), Bitmap), False)
                End If
            Next i
            tmp.Dispose()
            tmp = Nothing
            tmp = DiabGetImage(FullFolder & "A2.png")
            For i = 104 To Mon1.MAttFrames - 1 Step Diablo.FrameSkip
                Mon1.MonAttack.Add(GetPicSection(tmp, ((i - 104) * (SAttW * Diablo.ResType)), 0, SAttW * Diablo.ResType, tmp.Height))
                If Mon1.MonName = "Corpse Captain" Then
                    Mon1.MonAttack(i / Diablo.FrameSkip) = RedToWhite(CType(Mon1.MonAttack(i / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 8 Then
                    Mon1.MonAttack(i / Diablo.FrameSkip) = RedToYellow(CType(Mon1.MonAttack(i / Diablo.FrameSkip), Bitmap))
                End If
                If Mon1.MonName = "Snow Witch" Then
                    Mon1.MonAttack(i / Diablo.FrameSkip) = GoatRedToBlue(CType(Mon1.MonAttack(i / Diablo.FrameSkip), Bitmap))
                End If
                If Mon1.MonName = "Horror Captain" Then
                    Mon1.MonAttack(i / Diablo.FrameSkip) = RedToBlack(CType(Mon1.MonAttack(i / Diablo.FrameSkip), Bitmap), False)
                End If
            Next i
            ' For the 104 split the last frame's slot in A2.png is MAttFrames - 1 - 104: with 120
            ' frames, slot 15.
            SAttack = Mon1.MAttFrames - 1 - 104
        End If

        ' Same trailing-frame rule as for walking, using SAttack from whichever branch ran.
        ' Example: the Diablo folder with 20 attack frames and FrameSkip 2 splits at 10, keeps 0,
        ' 2, 4, 6, 8 from A.png and 10 to 18 from A2.png, 10 frames in all; 19 / 2 = 9.5 does not
        ' match, so slot 19 - 10 = 9 of A2.png is appended. The recolours here are the captain,
        ' level 8 and Snow Witch ones, with no level 12 step.
        If Mon1.MonAttack.Count <> (Mon1.MAttFrames - 1) / Diablo.FrameSkip Then
            Mon1.MonAttack.Add(GetPicSection(tmp, SAttack * (SAttW * Diablo.ResType), 0, SAttW * Diablo.ResType, tmp.Height))
            If Mon1.MonName = "Corpse Captain" Then
                Mon1.MonAttack(Mon1.MonAttack.Count - 1) = RedToWhite(CType(Mon1.MonAttack(Mon1.MonAttack.Count - 1), Bitmap))
            End If
            If GameVars.LevelNo = 8 Then
                Mon1.MonAttack(Mon1.MonAttack.Count - 1) = RedToYellow(CType(Mon1.MonAttack(Mon1.MonAttack.Count - 1), Bitmap))
            End If
            If Mon1.MonName = "Snow Witch" Then
                Mon1.MonAttack(Mon1.MonAttack.Count - 1) = GoatRedToBlue(CType(Mon1.MonAttack(Mon1.MonAttack.Count - 1), Bitmap))
            End If
            If Mon1.MonName = "Horror Captain" Then
                Mon1.MonAttack(Mon1.MonAttack.Count - 1) = RedToBlack(CType(Mon1.MonAttack(Mon1.MonAttack.Count - 1), Bitmap), False)
            End If
        End If

        ' Releases the last attack sheet, A.png or A2.png, before the death frames are read.
        tmp.Dispose()
        tmp = Nothing

        GC.Collect()
        GC.WaitForPendingFinalizers()

        Diablo.ShowProgBar(14)

        'Death
        tmp = DiabGetImage(FullFolder & "D.png")
        Dim SDeathW As Short
        ' Death frames always come from a single D.png, whatever MDeathFrames is, with the width
        ' found as for walking.
        SDeathW = tmp.Width / Mon1.MDeathFrames / Diablo.ResType

        For i = 0 To Mon1.MDeathFrames - 1 Step Diablo.FrameSkip
            Mon1.MonDeath.Add(GetPicSection(tmp, i * (SDeathW * Diablo.ResType), 0, SDeathW * Diablo.ResType, tmp.Height))
            If Mon1.MonName = "Corpse Captain" Then
                Mon1.MonDeath(i / Diablo.FrameSkip) = RedToWhite(CType(Mon1.MonDeath(i / Diablo.FrameSkip), Bitmap))
            End If
            If GameVars.LevelNo = 8 Then
                Mon1.MonDeath(i / Diablo.FrameSkip) = RedToYellow(CType(Mon1.MonDeath(i / Diablo.FrameSkip), Bitmap))
            End If
            If GameVars.LevelNo = 12 Then
                Mon1.MonDeath(i / Diablo.FrameSkip) = RedToBlack(CType(Mon1.MonDeath(i / Diablo.FrameSkip), Bitmap), False)
            End If
            If Mon1.MonName = "Snow Witch" Then
                Mon1.MonDeath(i / Diablo.FrameSkip) = GoatRedToBlue(CType(Mon1.MonDeath(i / Diablo.FrameSkip), Bitmap))
            End If
            If Mon1.MonName = "Horror Captain" Then
                Mon1.MonDeath(i / Diablo.FrameSkip) = RedToBlack(CType(Mon1.MonDeath(i / Diablo.FrameSkip), Bitmap), False)
            End If
        Next i

        ' Appends the last death frame when the stepped loop did not reach it. With 16 frames and
        ' FrameSkip 2 the loop keeps 0 to 14 in steps of 2, 8 frames, while 15 / 2 = 7.5, so frame
        ' 15 is appended.
        If Mon1.MonDeath.Count <> (Mon1.MDeathFrames - 1) / Diablo.FrameSkip Then
            CurFrame = Mon1.MDeathFrames - 1
            Mon1.MonDeath.Add(GetPicSection(tmp, (CurFrame * (SDeathW * Diablo.ResType)), 0, SDeathW * Diablo.ResType, tmp.Height))
            If Mon1.MonName = "Corpse Captain" Then
                Mon1.MonDeath(Mon1.MonDeath.Count - 1) = RedToWhite(CType(Mon1.MonDeath(Mon1.MonDeath.Count - 1), Bitmap))
            End If
            If GameVars.LevelNo = 8 Then
                Mon1.MonDeath(Mon1.MonDeath.Count - 1) = RedToYellow(CType(Mon1.MonDeath(Mon1.MonDeath.Count - 1), Bitmap))
            End If
            If GameVars.LevelNo = 12 Then
                Mon1.MonDeath(Mon1.MonDeath.Count - 1) = RedToBlack(CType(Mon1.MonDeath(Mon1.MonDeath.Count - 1), Bitmap), False)
            End If
            If Mon1.MonName = "Snow Witch" Then
                Mon1.MonDeath(Mon1.MonDeath.Count - 1) = GoatRedToBlue(CType(Mon1.MonDeath(Mon1.MonDeath.Count - 1), Bitmap))
            End If
            If Mon1.MonName = "Horror Captain" Then
                Mon1.MonDeath(Mon1.MonDeath.Count - 1) = RedToBlack(CType(Mon1.MonDeath(Mon1.MonDeath.Count - 1), Bitmap), False)
            End If
        End If

        tmp.Dispose()
        tmp = Nothing

        Diablo.ShowProgBar(20)

        'Hit
        tmp = DiabGetImage(FullFolder & "H.png")
        Dim SHitW As Short

        ' On levels 11 and 12 Mon1's hit frames have a fixed width instead of one derived from
        ' H.png: 80 at ResType 1 and 160 otherwise, each then multiplied by ResType for the cut,
        ' so ResType 1 cuts 80-pixel frames.
        If GameVars.LevelNo = 11 Or GameVars.LevelNo = 12 Then
            If Diablo.ResType = 1 Then
                SHitW = 80
            Else
                SHitW = 160
            End If
            ' This loop takes every frame with no FrameSkip, so i is the index of the frame just
            ' added; only level 12 recolours here.
            For i = 0 To Mon1.MHitFrames - 1
                Mon1.MonHit.Add(GetPicSection(tmp, i * (SHitW * Diablo.ResType), 0, SHitW * Diablo.ResType, tmp.Height))
                If GameVars.LevelNo = 12 Then
                    Mon1.MonHit(i) = RedToBlack(CType(Mon1.MonHit(i), Bitmap), False)
                End If
            Next i
        Else
            ' Other levels derive the width from H.png and thin the frames by FrameSkip as the
            ' other sections do.
            SHitW = tmp.Width / Mon1.MHitFrames / Diablo.ResType
            For i = 0 To Mon1.MHitFrames - 1 Step Diablo.FrameSkip
                Mon1.MonHit.Add(GetPicSection(tmp, i * (SHitW * Diablo.ResType), 0, SHitW * Diablo.ResType, tmp.Height))
                If Mon1.MonName = "Corpse Captain" Then
                    Mon1.MonHit(i / Diablo.FrameSkip) = RedToWhite(CType(Mon1.MonHit(i / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 8 Then
                    Mon1.MonHit(i / Diablo.FrameSkip) = RedToYellow(CType(Mon1.MonHit(i / Diablo.FrameSkip), Bitmap))
                End If
                If Mon1.MonName = "Snow Witch" Then
                    Mon1.MonHit(i / Diablo.FrameSkip) = GoatRedToBlue(CType(Mon1.MonHit(i / Diablo.FrameSkip), Bitmap))
                End If
                If Mon1.MonName = "Horror Captain" Then
                    Mon1.MonHit(i / Diablo.FrameSkip) = RedToBlack(CType(Mon1.MonHit(i / Diablo.FrameSkip), Bitmap), False)
                End If
            Next i

            ' The check sits inside the Else, so the fixed-width hit frames of levels 11 and 12
            ' never get an appended last frame.
            If Mon1.MonHit.Count <> (Mon1.MHitFrames - 1) / Diablo.FrameSkip Then
                CurFrame = Mon1.MHitFrames - 1
                Mon1.MonHit.Add(GetPicSection(tmp, (CurFrame * (SHitW * Diablo.ResType)), 0, SHitW * Diablo.ResType, tmp.Height))
                If Mon1.MonName = "Corpse Captain" Then
                    Mon1.MonHit(Mon1.MonHit.Count - 1) = RedToWhite(CType(Mon1.MonHit(Mon1.MonHit.Count - 1), Bitmap))
                End If
                If GameVars.LevelNo = 8 Then
                    Mon1.MonHit(Mon1.MonHit.Count - 1) = RedToYellow(CType(Mon1.MonHit(Mon1.MonHit.Count - 1), Bitmap))
                End If
                If Mon1.MonName = "Snow Witch" Then
                    Mon1.MonHit(Mon1.MonHit.Count - 1) = GoatRedToBlue(CType(Mon1.MonHit(Mon1.MonHit.Count - 1), Bitmap))
                End If
                If Mon1.MonName = "Horror Captain" Then
                    Mon1.MonHit(Mon1.MonHit.Count - 1) = RedToBlack(CType(Mon1.MonHit(Mon1.MonHit.Count - 1), Bitmap), False)
                End If
            End If
        End If

        tmp.Dispose()
        tmp = Nothing

        ' Level 30 stops after Mon1. Mon2's lists stay as emptied at the top, MonRangedPics and
        ' MonRangedPics2 keep what they held, and MonU's lists stay empty because the MonUType
        ' step is never reached.
        If GameVars.LevelNo = 30 Then
            Exit Sub
        End If

        ' From here the same variable names Mon2's folder; Mon1's frames are complete.
        FullFolder = "Monsters\" & Mon2.MonFolder & "\"

        GC.Collect()
        GC.WaitForPendingFinalizers()

        tmp = DiabGetImage(FullFolder & "W.png")
        Dim SWalkW2 As Short
        ' The Mage folder takes every walk frame from W.png with no FrameSkip and no recolour;
        ' other folders follow the 104-frame rule with FrameSkip.
        If Mon2.MonFolder = "Mage" Then
            SWalkW2 = tmp.Width / Mon2.MWalkFrames / Diablo.ResType
            For i = 0 To Mon2.MWalkFrames - 1
                Mon2.MonWalk.Add(GetPicSection(tmp, i * (SWalkW2 * Diablo.ResType), 0, SWalkW2 * Diablo.ResType, tmp.Height))
            Next i
        ElseIf Mon2.MWalkFrames <= 104 Then
            SWalkW2 = tmp.Width / Mon2.MWalkFrames / Diablo.ResType
            For i = 0 To Mon2.MWalkFrames - 1 Step Diablo.FrameSkip
                Mon2.MonWalk.Add(GetPicSection(tmp, i * (SWalkW2 * Diablo.ResType), 0, SWalkW2 * Diablo.ResType, tmp.Height))
                ' Mon2's recolours key on levels 4, 5, 7, 8 and 12 and on the Leoric folder, a
                ' different set from Mon1's. Leoric's RedToWhite runs last, so it acts on the
                ' result of any level recolour before it.
                If GameVars.LevelNo = 4 Then
                    Mon2.MonWalk(i / Diablo.FrameSkip) = RedToBlue(CType(Mon2.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 5 Then
                    Mon2.MonWalk(i / Diablo.FrameSkip) = GoatRedToWhite(CType(Mon2.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 7 Then
                    Mon2.MonWalk(i / Diablo.FrameSkip) = GoatRedToOrange(CType(Mon2.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 8 Then
                    Mon2.MonWalk(i / Diablo.FrameSkip) = GoatRedToBlue(CType(Mon2.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 12 Then
                    Mon2.MonWalk(i / Diablo.FrameSkip) = BlueToOrange(CType(Mon2.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
                If Mon2.MonFolder = "Leoric" Then
                    Mon2.MonWalk(i / Diablo.FrameSkip) = RedToWhite(CType(Mon2.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
            Next i
        Else
            ' Split as for Mon1: W.png holds frames 0 to 103 and sets the width for both sheets.
            SWalkW2 = tmp.Width / 104 / Diablo.ResType
            For i = 0 To 103 Step Diablo.FrameSkip
                Mon2.MonWalk.Add(GetPicSection(tmp, i * (SWalkW2 * Diablo.ResType), 0, SWalkW2 * Diablo.ResType, tmp.Height))
                If GameVars.LevelNo = 4 Then
                    Mon2.MonWalk(i / Diablo.FrameSkip) = RedToBlue(CType(Mon2.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 5 Then
                    Mon2.MonWalk(i / Diablo.FrameSkip) = GoatRedToWhite(CType(Mon2.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 7 Then
                    Mon2.MonWalk(i / Diablo.FrameSkip) = GoatRedToOrange(CType(Mon2.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 8 Then
                    Mon2.MonWalk(i / Diablo.FrameSkip) = GoatRedToBlue(CType(Mon2.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 12 Then
                    Mon2.MonWalk(i / Diablo.FrameSkip) = BlueToOrange(CType(Mon2.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
                If Mon2.MonFolder = "Leoric" Then
                    Mon2.MonWalk(i / Diablo.FrameSkip) = RedToWhite(CType(Mon2.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
            Next i
            tmp.Dispose()
            tmp = Nothing
            tmp = DiabGetImage(FullFolder & "W2.png")
            ' Offsets in W2.png count from frame 104, while the list index keeps counting from the
            ' first sheet.
            For i = 104 To Mon2.MWalkFrames - 1 Step Diablo.FrameSkip
                Mon2.MonWalk.Add(GetPicSection(tmp, ((i - 104) * (SWalkW2 * Diablo.ResType)), 0, SWalkW2 * Diablo.ResType, tmp.Height))
                If GameVars.LevelNo = 4 Then
                    Mon2.MonWalk(i / Diablo.FrameSkip) = RedToBlue(CType(Mon2.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 5 Then
                    Mon2.MonWalk(i / Diablo.FrameSkip) = GoatRedToWhite(CType(Mon2.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 7 Then
                    Mon2.MonWalk(i / Diablo.FrameSkip) = GoatRedToOrange(CType(Mon2.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 8 Then
                    Mon2.MonWalk(i / Diablo.FrameSkip) = GoatRedToBlue(CType(Mon2.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 12 Then
                    Mon2.MonWalk(i / Diablo.FrameSkip) = BlueToOrange(CType(Mon2.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
                If Mon2.MonFolder = "Leoric" Then
                    Mon2.MonWalk(i / Diablo.FrameSkip) = RedToWhite(CType(Mon2.MonWalk(i / Diablo.FrameSkip), Bitmap))
                End If
            Next i
        End If

        ' This check multiplies instead of dividing: the last frame is added when Count *
        ' FrameSkip differs from MWalkFrames - 1. With 10 frames and FrameSkip 2 the count is 5
        ' and 5 * 2 = 10 is not 9, so frame 9 is appended. The GoTo pair acts as an If around the
        ' block that appends it, and it runs after all three branches above, the Mage one
        ' included.
        If Mon2.MonWalk.Count * Diablo.FrameSkip <> Mon2.MWalkFrames - 1 Then
            GoTo fixit
        Else
            GoTo skipit
        End If
fixit:
        CurFrame = Mon2.MWalkFrames - 1
        ' Past 104 frames tmp holds W2.png, whose frames are counted from 104.
        If Mon2.MWalkFrames > 104 Then CurFrame -= 104
        Mon2.MonWalk.Add(GetPicSection(tmp, (CurFrame * (SWalkW2 * Diablo.ResType)), 0, SWalkW2 * Diablo.ResType, tmp.Height))
        If GameVars.LevelNo = 4 Then
            Mon2.MonWalk(Mon2.MonWalk.Count - 1) = RedToBlue(CType(Mon2.MonWalk(Mon2.MonWalk.Count - 1), Bitmap))
        End If
        If GameVars.LevelNo = 5 Then
            Mon2.MonWalk(Mon2.MonWalk.Count - 1) = GoatRedToWhite(CType(Mon2.MonWalk(Mon2.MonWalk.Count - 1), Bitmap))
        End If
        If GameVars.LevelNo = 7 Then
            Mon2.MonWalk(Mon2.MonWalk.Count - 1) = GoatRedToOrange(CType(Mon2.MonWalk(Mon2.MonWalk.Count - 1), Bitmap))
        End If
        If GameVars.LevelNo = 8 Then
            Mon2.MonWalk(Mon2.MonWalk.Count - 1) = GoatRedToBlue(CType(Mon2.MonWalk(Mon2.MonWalk.Count - 1), Bitmap))
        End If
        If GameVars.LevelNo = 12 Then
            Mon2.MonWalk(Mon2.MonWalk.Count - 1) = BlueToOrange(CType(Mon2.MonWalk(Mon2.MonWalk.Count - 1), Bitmap))
        End If
        If Mon2.MonFolder = "Leoric" Then
            Mon2.MonWalk(Mon2.MonWalk.Count - 1) = RedToWhite(CType(Mon2.MonWalk(Mon2.MonWalk.Count - 1), Bitmap))
        End If

' Both paths meet here, so the walk sheet is disposed whether or not a frame was appended.
skipit:
        tmp.Dispose()
        tmp = Nothing

        GC.Collect()
        GC.WaitForPendingFinalizers()

        Diablo.ShowProgBar(23)

        tmp = DiabGetImage(FullFolder & "A.png")
        Dim SAttW2 As Short
        ' AFA is a local Byte that starts at 0 on each call and is set only in the split branches;
        ' i2 is a separate Byte counter for Mon2's attack loops.
        Dim AFA As Byte
        Dim i2 As Byte
        ' Black Knight and Leoric attacks are always split into A.png and A2.png at half of
        ' MAttFrames, rounded with halves to even when stored in the Byte; only Leoric's frames
        ' are recoloured in this branch.
        If Mon2.MonFolder = "Black Knight" Or Mon2.MonFolder = "Leoric" Then
            AFA = Mon2.MAttFrames / 2
            SAttW2 = tmp.Width / AFA / Diablo.ResType
            For i2 = 0 To AFA - 1 Step Diablo.FrameSkip
                Mon2.MonAttack.Add(GetPicSection(tmp, i2 * (SAttW2 * Diablo.ResType), 0, SAttW2 * Diablo.ResType, tmp.Height))
                If Mon2.MonFolder = "Leoric" Then
                    Mon2.MonAttack(i2 / Diablo.FrameSkip) = RedToWhite(CType(Mon2.MonAttack(i2 / Diablo.FrameSkip), Bitmap))
                End If
            Next i2
            tmp.Dispose()
            tmp = Nothing
            tmp = DiabGetImage(FullFolder & "A2.png")
            ' Offsets into A2.png subtract AFA, so frame AFA is cut at offset 0, while i2 /
            ' FrameSkip keeps indexing the list across both sheets.
            For i2 = AFA To Mon2.MAttFrames - 1 Step Diablo.FrameSkip
                Mon2.MonAttack.Add(GetPicSection(tmp, (i2 - AFA) * (SAttW2 * Diablo.ResType), 0, SAttW2 * Diablo.ResType, tmp.Height))
                If Mon2.MonFolder = "Leoric" Then
                    Mon2.MonAttack(i2 / Diablo.FrameSkip) = RedToWhite(CType(Mon2.MonAttack(i2 / Diablo.FrameSkip), Bitmap))
                End If
            Next i2
        ElseIf Mon2.MAttFrames <= 104 Then
            SAttW2 = tmp.Width / Mon2.MAttFrames / Diablo.ResType
            For i2 = 0 To Mon2.MAttFrames - 1 Step Diablo.FrameSkip
                Mon2.MonAttack.Add(GetPicSection(tmp, i2 * (SAttW2 * Diablo.ResType), 0, SAttW2 * Diablo.ResType, tmp.Height))
                If GameVars.LevelNo = 4 Then
                    Mon2.MonAttack(i2 / Diablo.FrameSkip) = RedToBlue(CType(Mon2.MonAttack(i2 / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 5 Then
                    Mon2.MonAttack(i2 / Diablo.FrameSkip) = GoatRedToWhite(CType(Mon2.MonAttack(i2 / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 7 Then
                    Mon2.MonAttack(i2 / Diablo.FrameSkip) = GoatRedToOrange(CType(Mon2.MonAttack(i2 / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 8 Then
                    Mon2.MonAttack(i2 / Diablo.FrameSkip) = GoatRedToBlue(CType(Mon2.MonAttack(i2 / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 12 Then
                    Mon2.MonAttack(i2 / Diablo.FrameSkip) = BlueToOrange(CType(Mon2.MonAttack(i2 / Diablo.FrameSkip), Bitmap))
                End If
            Next i2
        Else
            SAttW2 = tmp.Width / 104 / Diablo.ResType
            ' Setting AFA to 104 lets the trailing-frame check below subtract it and land on the
            ' last frame's slot in A2.png.
            AFA = 104
            For i2 = 0 To 103 Step Diablo.FrameSkip
                Mon2.MonAttack.Add(GetPicSection(tmp, i2 * (SAttW2 * Diablo.ResType), 0, SAttW2 * Diablo.ResType, tmp.Height))
                If GameVars.LevelNo = 4 Then
                    Mon2.MonAttack(i2 / Diablo.FrameSkip) = RedToBlue(CType(Mon2.MonAttack(i2 / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 5 Then
                    Mon2.MonAttack(i2 / Diablo.FrameSkip) = GoatRedToWhite(CType(Mon2.MonAttack(i2 / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 7 Then
                    Mon2.MonAttack(i2 / Diablo.FrameSkip) = GoatRedToOrange(CType(Mon2.MonAttack(i2 / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 8 Then
                    Mon2.MonAttack(i2 / Diablo.FrameSkip) = GoatRedToBlue(CType(Mon2.MonAttack(i2 / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 12 Then
                    Mon2.MonAttack(i2 / Diablo.FrameSkip) = BlueToOrange(CType(Mon2.MonAttack(i2 / Diablo.FrameSkip), Bitmap))
                End If
            Next i2
            tmp.Dispose()
            tmp = Nothing
            tmp = DiabGetImage(FullFolder & "A2.png")
            For i2 = 104 To Mon2.MAttFrames - 1 Step Diablo.FrameSkip
                Mon2.MonAttack.Add(GetPicSection(tmp, ((i2 - 104) * (SAttW2 * Diablo.ResType)), 0, SAttW2 * Diablo.ResType, tmp.Height))
                If GameVars.LevelNo = 4 Then
                    Mon2.MonAttack(i2 / Diablo.FrameSkip) = RedToBlue(CType(Mon2.MonAttack(i2 / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 5 Then
                    Mon2.MonAttack(i2 / Diablo.FrameSkip) = GoatRedToWhite(CType(Mon2.MonAttack(i2 / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 7 Then
                    Mon2.MonAttack(i2 / Diablo.FrameSkip) = GoatRedToOrange(CType(Mon2.MonAttack(i2 / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 8 Then
                    Mon2.MonAttack(i2 / Diablo.FrameSkip) = GoatRedToBlue(CType(Mon2.MonAttack(i2 / Diablo.FrameSkip), Bitmap))
                End If
                If GameVars.LevelNo = 12 Then
                    Mon2.MonAttack(i2 / Diablo.FrameSkip) = BlueToOrange(CType(Mon2.MonAttack(i2 / Diablo.FrameSkip), Bitmap))
                End If
            Next i2
        End If

        ' The offset is CurFrame times the frame width, measured in whichever sheet tmp now holds:
        ' with A2.png, the AFA frames of A.png come off first (AFA is 0 with one sheet).
        If Mon2.MonAttack.Count <> (Mon2.MAttFrames - 1) / Diablo.FrameSkip Then
            ' Example: Leoric with 16 attack frames and FrameSkip 2 splits at 8 and keeps 0, 2, 4,
            ' 6 and then 8, 10, 12, 14, 8 frames in all; 15 / 2 = 7.5 differs, so slot 15 - 8 = 7
            ' of A2.png is appended. The level recolours apply to it, but Leoric's RedToWhite does
            ' not.
            CurFrame = Mon2.MAttFrames - 1 - AFA
            Mon2.MonAttack.Add(GetPicSection(tmp, (CurFrame * (SAttW2 * Diablo.ResType)), 0, SAttW2 * Diablo.ResType, tmp.Height))
            If GameVars.LevelNo = 4 Then
                Mon2.MonAttack(Mon2.MonAttack.Count - 1) = RedToBlue(CType(Mon2.MonAttack(Mon2.MonAttack.Count - 1), Bitmap))
            End If
            If GameVars.LevelNo = 5 Then
                Mon2.MonAttack(Mon2.MonAttack.Count - 1) = GoatRedToWhite(CType(Mon2.MonAttack(Mon2.MonAttack.Count - 1), Bitmap))
            End If
            If GameVars.LevelNo = 7 Then
                Mon2.MonAttack(Mon2.MonAttack.Count - 1) = GoatRedToOrange(CType(Mon2.MonAttack(Mon2.MonAttack.Count - 1), Bitmap))
            End If
            If GameVars.LevelNo = 8 Then
                Mon2.MonAttack(Mon2.MonAttack.Count - 1) = GoatRedToBlue(CType(Mon2.MonAttack(Mon2.MonAttack.Count - 1), Bitmap))
            End If
            If GameVars.LevelNo = 12 Then
                Mon2.MonAttack(Mon2.MonAttack.Count - 1) = BlueToOrange(CType(Mon2.MonAttack(Mon2.MonAttack.Count - 1), Bitmap))
            End If
        End If

        tmp.Dispose()
        tmp = Nothing

        GC.Collect()
        GC.WaitForPendingFinalizers()

        Diablo.ShowProgBar(26)

        'Death
        tmp = DiabGetImage(FullFolder & "D.png")
        Dim SDeathW2 As Short

        ' Mon2's death frames come from one D.png, with the width worked out as for Mon1.
        SDeathW2 = tmp.Width / Mon2.MDeathFrames / Diablo.ResType

        For i = 0 To Mon2.MDeathFrames - 1 Step Diablo.FrameSkip
            Mon2.MonDeath.Add(GetPicSection(tmp, i * (SDeathW2 * Diablo.ResType), 0, SDeathW2 * Diablo.ResType, tmp.Height))
            If GameVars.LevelNo = 4 Then
                Mon2.MonDeath(i / Diablo.FrameSkip) = RedToBlue(CType(Mon2.MonDeath(i / Diablo.FrameSkip), Bitmap))
            End If
            If GameVars.LevelNo = 5 Then
                Mon2.MonDeath(i / Diablo.FrameSkip) = GoatRedToWhite(CType(Mon2.MonDeath(i / Diablo.FrameSkip), Bitmap))
            End If
            If GameVars.LevelNo = 7 Then
                Mon2.MonDeath(i / Diablo.FrameSkip) = GoatRedToOrange(CType(Mon2.MonDeath(i / Diablo.FrameSkip), Bitmap))
            End If
            If GameVars.LevelNo = 8 Then
                Mon2.MonDeath(i / Diablo.FrameSkip) = GoatRedToBlue(CType(Mon2.MonDeath(i / Diablo.FrameSkip), Bitmap))
            End If
            If GameVars.LevelNo = 12 Then
                Mon2.MonDeath(i / Diablo.FrameSkip) = BlueToOrange(CType(Mon2.MonDeath(i / Diablo.FrameSkip), Bitmap))
            End If
            If Mon2.MonFolder = "Leoric" Then
                Mon2.MonDeath(i / Diablo.FrameSkip) = RedToWhite(CType(Mon2.MonDeath(i / Diablo.FrameSkip), Bitmap))
            End If
        Next i

        ' Trailing death frame, found by the same division test as for Mon1 and followed by Mon2's
        ' level and Leoric recolours.
        If Mon2.MonDeath.Count <> (Mon2.MDeathFrames - 1) / Diablo.FrameSkip Then
            CurFrame = Mon2.MDeathFrames - 1
            Mon2.MonDeath.Add(GetPicSection(tmp, CurFrame * (SDeathW2 * Diablo.ResType), 0, SDeathW2 * Diablo.ResType, tmp.Height))
            If GameVars.LevelNo = 4 Then
                Mon2.MonDeath(Mon2.MonDeath.Count - 1) = RedToBlue(CType(Mon2.MonDeath(Mon2.MonDeath.Count - 1), Bitmap))
            End If
            If GameVars.LevelNo = 5 Then
                Mon2.MonDeath(Mon2.MonDeath.Count - 1) = GoatRedToWhite(CType(Mon2.MonDeath(Mon2.MonDeath.Count - 1), Bitmap))
            End If
            If GameVars.LevelNo = 7 Then
                Mon2.MonDeath(Mon2.MonDeath.Count - 1) = GoatRedToOrange(CType(Mon2.MonDeath(Mon2.MonDeath.Count - 1), Bitmap))
            End If
            If GameVars.LevelNo = 8 Then
                Mon2.MonDeath(Mon2.MonDeath.Count - 1) = GoatRedToBlue(CType(Mon2.MonDeath(Mon2.MonDeath.Count - 1), Bitmap))
            End If
            If GameVars.LevelNo = 12 Then
                Mon2.MonDeath(Mon2.MonDeath.Count - 1) = BlueToOrange(CType(Mon2.MonDeath(Mon2.MonDeath.Count - 1), Bitmap))
            End If
            If Mon2.MonFolder = "Leoric" Then
                Mon2.MonDeath(Mon2.MonDeath.Count - 1) = RedToWhite(CType(Mon2.MonDeath(Mon2.MonDeath.Count - 1), Bitmap))
            End If
        End If

        tmp.Dispose()
        tmp = Nothing

        GC.Collect()
        GC.WaitForPendingFinalizers()

        tmp = DiabGetImage(FullFolder & "H.png")
        Dim SHitW2 As Short
        ' Mon2's hit frames always come from one H.png thinned by FrameSkip; there is no
        ' fixed-width case like Mon1's on levels 11 and 12.
        SHitW2 = tmp.Width / Mon2.MHitFrames / Diablo.ResType
        For i = 0 To Mon2.MHitFrames - 1 Step Diablo.FrameSkip
            Mon2.MonHit.Add(GetPicSection(tmp, i * (SHitW2 * Diablo.ResType), 0, SHitW2 * Diablo.ResType, tmp.Height))
            If GameVars.LevelNo = 4 Then
                Mon2.MonHit(i / Diablo.FrameSkip) = RedToBlue(CType(Mon2.MonHit(i / Diablo.FrameSkip), Bitmap))
            End If
            If GameVars.LevelNo = 5 Then
                Mon2.MonHit(i / Diablo.FrameSkip) = GoatRedToWhite(CType(Mon2.MonHit(i / Diablo.FrameSkip), Bitmap))
            End If
            If GameVars.LevelNo = 7 Then
                Mon2.MonHit(i / Diablo.FrameSkip) = GoatRedToOrange(CType(Mon2.MonHit(i / Diablo.FrameSkip), Bitmap))
            End If
            If GameVars.LevelNo = 8 Then
                Mon2.MonHit(i / Diablo.FrameSkip) = GoatRedToBlue(CType(Mon2.MonHit(i / Diablo.FrameSkip), Bitmap))
            End If
            If GameVars.LevelNo = 12 Then
                Mon2.MonHit(i / Diablo.FrameSkip) = BlueToOrange(CType(Mon2.MonHit(i / Diablo.FrameSkip), Bitmap))
            End If
            If Mon2.MonFolder = "Leoric" Then
                Mon2.MonHit(i / Diablo.FrameSkip) = RedToWhite(CType(Mon2.MonHit(i / Diablo.FrameSkip), Bitmap))
            End If
        Next i

        ' Trailing hit frame, found and recoloured as for Mon2's death frames.
        If Mon2.MonHit.Count <> (Mon2.MHitFrames - 1) / Diablo.FrameSkip Then
            CurFrame = Mon2.MHitFrames - 1
            Mon2.MonHit.Add(GetPicSection(tmp, (CurFrame * (SHitW2 * Diablo.ResType)), 0, SHitW2 * Diablo.ResType, tmp.Height))
            If GameVars.LevelNo = 4 Then
                Mon2.MonHit(Mon2.MonHit.Count - 1) = RedToBlue(CType(Mon2.MonHit(Mon2.MonHit.Count - 1), Bitmap))
            End If
            If GameVars.LevelNo = 5 Then
                Mon2.MonHit(Mon2.MonHit.Count - 1) = GoatRedToWhite(CType(Mon2.MonHit(Mon2.MonHit.Count - 1), Bitmap))
            End If
            If GameVars.LevelNo = 7 Then
                Mon2.MonHit(Mon2.MonHit.Count - 1) = GoatRedToOrange(CType(Mon2.MonHit(Mon2.MonHit.Count - 1), Bitmap))
            End If
            If GameVars.LevelNo = 8 Then
                Mon2.MonHit(Mon2.MonHit.Count - 1) = GoatRedToBlue(CType(Mon2.MonHit(Mon2.MonHit.Count - 1), Bitmap))
            End If
            If GameVars.LevelNo = 12 Then
                Mon2.MonHit(Mon2.MonHit.Count - 1) = BlueToOrange(CType(Mon2.MonHit(Mon2.MonHit.Count - 1), Bitmap))
            End If
            If Mon2.MonFolder = "Leoric" Then
                Mon2.MonHit(Mon2.MonHit.Count - 1) = RedToWhite(CType(Mon2.MonHit(Mon2.MonHit.Count - 1), Bitmap))
            End If
        End If

        tmp.Dispose()
        tmp = Nothing

        GC.Collect()
        GC.WaitForPendingFinalizers()

        ' Missile frames go to MonRangedPics when either monster has ranged type 3 or 4. Type 3 is
        ' tested first, so if one monster has 3 and the other 4, only the Acid frames load. If
        ' neither has 3 or 4, the list is neither cleared nor reloaded and keeps whatever an
        ' earlier call put there.
        If Mon1.RangedType = 3 Or Mon2.RangedType = 3 Then
            If Not MonRangedPics Is Nothing Then
                MonRangedPics.Clear()
            Else
                MonRangedPics = New List(Of Image)
            End If
            ' Sixteen frames, numbered 0 to 15 and padded to three digits: i = 7 gives Acid007.png
            ' and i = 12 gives Acid012.png.
            For i = 0 To 15
                If i < 10 Then
                    MonRangedPics.Add(DiabGetImage("Missiles\Acid\Acid" & "00" & i & ".png"))
                Else
                    MonRangedPics.Add(DiabGetImage("Missiles\Acid\Acid" & "0" & i & ".png"))
                End If
            Next i
        ElseIf Mon1.RangedType = 4 Or Mon2.RangedType = 4 Then
            If Not MonRangedPics Is Nothing Then
                MonRangedPics.Clear()
            Else
                MonRangedPics = New List(Of Image)
            End If
            For i = 0 To 15
                If i < 10 Then
                    MonRangedPics.Add(DiabGetImage("Missiles\BStar\Blood" & "00" & i & ".png"))
                Else
                    MonRangedPics.Add(DiabGetImage("Missiles\BStar\Blood" & "0" & i & ".png"))
                End If
            Next i
        End If


        ' Type 5 is tested on its own, so fire frames in MonRangedPics2 can load alongside the
        ' Acid or BStar frames in MonRangedPics.
        If Mon1.RangedType = 5 Or Mon2.RangedType = 5 Then
            If Not MonRangedPics2 Is Nothing Then
                MonRangedPics2.Clear()
            Else
                MonRangedPics2 = New List(Of Image)
            End If
            For i = 0 To 15
                If i < 10 Then
                    MonRangedPics2.Add(DiabGetImage("Missiles\Fireball\Fire" & "00" & i & ".png"))
                Else
                    MonRangedPics2.Add(DiabGetImage("Missiles\Fireball\Fire" & "0" & i & ".png"))
                End If
            Next i
        Else
            ' Without type 5 the list is emptied if it exists; if it was never created it stays
            ' Nothing.
            If Not MonRangedPics2 Is Nothing Then
                MonRangedPics2.Clear()
            End If
        End If
        ' MonUType 3 builds MonU from Mon1 and 4 from Mon2; any other value leaves MonU with the
        ' empty lists prepared at the top.
        If MonUType = 3 Then
            ' With UniqueCells set, each of Mon1's frames is cloned and recoloured by level into
            ' MonU's own lists, which end up as long as Mon1's. A level outside 1 to 15 matches no
            ' branch, so nothing is added and MonU's lists stay empty.
            If Diablo.UniqueCells = True Then
                For i = 0 To Mon1.MonWalk.Count - 1
                    ' Levelno and LevelNo are the same member, since Visual Basic names ignore
                    ' case.
                    If GameVars.Levelno = 1 Then
                        ' Image.Clone gives a separate copy, so whatever the recolour function
                        ' does to its argument, it works on that copy and not on Mon1's frame.
                        MonU.MonWalk.Add(RedToBlue(CType(Mon1.MonWalk(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 2 Then
                        MonU.MonWalk.Add(BlueToOrange(CType(Mon1.MonWalk(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 3 Then
                        MonU.MonWalk.Add(RedToYellow(CType(Mon1.MonWalk(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 4 Then
                        MonU.MonWalk.Add(WhiteToGray(CType(Mon1.MonWalk(i).Clone, Bitmap), False))
                    ElseIf GameVars.Levelno = 5 Then
                        MonU.MonWalk.Add(RedToBlack(CType(Mon1.MonWalk(i).Clone, Bitmap), False))
                    ElseIf GameVars.Levelno = 6 Then
                        MonU.MonWalk.Add(RedToGreen(CType(Mon1.MonWalk(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 7 Then
                        MonU.MonWalk.Add(RedToGreen(CType(Mon1.MonWalk(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 8 Then
                        MonU.MonWalk.Add(RedToBlue(CType(Mon1.MonWalk(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 9 Then
                        MonU.MonWalk.Add(RedToBlue(CType(Mon1.MonWalk(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 10 Then
                        MonU.MonWalk.Add(RedToGreen(CType(Mon1.MonWalk(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 11 Then
                        MonU.MonWalk.Add(RedToBlue(CType(Mon1.MonWalk(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 12 Then
                        MonU.MonWalk.Add(BlackToGray(CType(Mon1.MonWalk(i).Clone, Bitmap), False))
                    ElseIf GameVars.Levelno = 13 Then
                        MonU.MonWalk.Add(RedToBlue(CType(Mon1.MonWalk(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 14 Then
                        MonU.MonWalk.Add(BlueToGreen(CType(Mon1.MonWalk(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 15 Then
                        MonU.MonWalk.Add(RedToBlack(CType(Mon1.MonWalk(i).Clone, Bitmap), False))
                    End If
                Next i
                ' Attack, hit and death follow the same level table as walk, each looping over the
                ' Count of the matching Mon1 list.
                For i = 0 To Mon1.MonAttack.Count - 1
                    If GameVars.Levelno = 1 Then
                        MonU.MonAttack.Add(RedToBlue(CType(Mon1.MonAttack(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 2 Then
                        MonU.MonAttack.Add(BlueToOrange(CType(Mon1.MonAttack(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 3 Then
                        MonU.MonAttack.Add(RedToYellow(CType(Mon1.MonAttack(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 4 Then
                        MonU.MonAttack.Add(WhiteToGray(CType(Mon1.MonAttack(i).Clone, Bitmap), False))
                    ElseIf GameVars.Levelno = 5 Then
                        MonU.MonAttack.Add(RedToBlack(CType(Mon1.MonAttack(i).Clone, Bitmap), False))
                    ElseIf GameVars.Levelno = 6 Then
                        MonU.MonAttack.Add(RedToGreen(CType(Mon1.MonAttack(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 7 Then
                        MonU.MonAttack.Add(RedToGreen(CType(Mon1.MonAttack(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 8 Then
                        MonU.MonAttack.Add(RedToBlue(CType(Mon1.MonAttack(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 9 Then
                        MonU.MonAttack.Add(RedToBlue(CType(Mon1.MonAttack(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 10 Then
                        MonU.MonAttack.Add(RedToGreen(CType(Mon1.MonAttack(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 11 Then
                        MonU.MonAttack.Add(RedToBlue(CType(Mon1.MonAttack(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 12 Then
                        MonU.MonAttack.Add(BlackToGray(CType(Mon1.MonAttack(i).Clone, Bitmap), False))
                    ElseIf GameVars.Levelno = 13 Then
                        MonU.MonAttack.Add(RedToBlue(CType(Mon1.MonAttack(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 14 Then
                        MonU.MonAttack.Add(BlueToGreen(CType(Mon1.MonAttack(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 15 Then
                        MonU.MonAttack.Add(RedToBlack(CType(Mon1.MonAttack(i).Clone, Bitmap), False))
                    End If
                Next i
                For i = 0 To Mon1.MonHit.Count - 1
                    If GameVars.Levelno = 1 Then
                        MonU.MonHit.Add(RedToBlue(CType(Mon1.MonHit(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 2 Then
                        MonU.MonHit.Add(BlueToOrange(CType(Mon1.MonHit(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 3 Then
                        MonU.MonHit.Add(RedToYellow(CType(Mon1.MonHit(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 4 Then
                        MonU.MonHit.Add(WhiteToGray(CType(Mon1.MonHit(i).Clone, Bitmap), False))
                    ElseIf GameVars.Levelno = 5 Then
                        MonU.MonHit.Add(RedToBlack(CType(Mon1.MonHit(i).Clone, Bitmap), False))
                    ElseIf GameVars.Levelno = 6 Then
                        MonU.MonHit.Add(RedToGreen(CType(Mon1.MonHit(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 7 Then
                        MonU.MonHit.Add(RedToGreen(CType(Mon1.MonHit(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 8 Then
                        MonU.MonHit.Add(RedToBlue(CType(Mon1.MonHit(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 9 Then
                        MonU.MonHit.Add(RedToBlue(CType(Mon1.MonHit(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 10 Then
                        MonU.MonHit.Add(RedToGreen(CType(Mon1.MonHit(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 11 Then
                        MonU.MonHit.Add(RedToBlue(CType(Mon1.MonHit(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 12 Then
                        MonU.MonHit.Add(BlackToGray(CType(Mon1.MonHit(i).Clone, Bitmap), False))
                    ElseIf GameVars.Levelno = 13 Then
                        MonU.MonHit.Add(RedToBlue(CType(Mon1.MonHit(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 14 Then
                        MonU.MonHit.Add(BlueToGreen(CType(Mon1.MonHit(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 15 Then
                        MonU.MonHit.Add(RedToBlack(CType(Mon1.MonHit(i).Clone, Bitmap), False))
                    End If
                Next i
                For i = 0 To Mon1.MonDeath.Count - 1
                    If GameVars.Levelno = 1 Then
                        MonU.MonDeath.Add(RedToBlue(CType(Mon1.MonDeath(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 2 Then
                        MonU.MonDeath.Add(BlueToOrange(CType(Mon1.MonDeath(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 3 Then
                        MonU.MonDeath.Add(RedToYellow(CType(Mon1.MonDeath(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 4 Then
                        MonU.MonDeath.Add(WhiteToGray(CType(Mon1.MonDeath(i).Clone, Bitmap), False))
                    ElseIf GameVars.Levelno = 5 Then
                        MonU.MonDeath.Add(RedToBlack(CType(Mon1.MonDeath(i).Clone, Bitmap), False))
                    ElseIf GameVars.Levelno = 6 Then
                        MonU.MonDeath.Add(RedToGreen(CType(Mon1.MonDeath(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 7 Then
                        MonU.MonDeath.Add(RedToGreen(CType(Mon1.MonDeath(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 8 Then
                        MonU.MonDeath.Add(RedToBlue(CType(Mon1.MonDeath(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 9 Then
                        MonU.MonDeath.Add(RedToBlue(CType(Mon1.MonDeath(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 10 Then
                        MonU.MonDeath.Add(RedToGreen(CType(Mon1.MonDeath(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 11 Then
                        MonU.MonDeath.Add(RedToBlue(CType(Mon1.MonDeath(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 12 Then
                        MonU.MonDeath.Add(BlackToGray(CType(Mon1.MonDeath(i).Clone, Bitmap), False))
                    ElseIf GameVars.Levelno = 13 Then
                        MonU.MonDeath.Add(RedToBlue(CType(Mon1.MonDeath(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 14 Then
                        MonU.MonDeath.Add(BlueToGreen(CType(Mon1.MonDeath(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 15 Then
                        MonU.MonDeath.Add(RedToBlack(CType(Mon1.MonDeath(i).Clone, Bitmap), False))
                    End If
                Next i
            Else
                ' These assignments share Mon1's lists rather than copying them. Anything done
                ' to MonU's lists happens to Mon1's lists too, until the top of the next call
                ' gives MonU lists of its own.
                MonU.MonWalk = Mon1.MonWalk
                MonU.MonAttack = Mon1.MonAttack
                MonU.MonHit = Mon1.MonHit
                MonU.MonDeath = Mon1.MonDeath
            End If
        ElseIf MonUType = 4 Then
            ' The Mon2 table covers levels 1 to 14 and gives levels 1 and 2 the same RedToBlue; on
            ' level 15 or any level outside the table nothing is added, and MonU's lists stay
            ' empty.
            If Diablo.UniqueCells = True Then
                For i = 0 To Mon2.MonWalk.Count - 1
                    If GameVars.Levelno = 1 Or GameVars.Levelno = 2 Then
                        MonU.MonWalk.Add(RedToBlue(CType(Mon2.MonWalk(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 3 Then
                        MonU.MonWalk.Add(RedToYellow(CType(Mon2.MonWalk(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 4 Then
                        MonU.MonWalk.Add(BlueToBlack(CType(Mon2.MonWalk(i).Clone, Bitmap), False))
                    ElseIf GameVars.Levelno = 5 Then
                        MonU.MonWalk.Add(WhiteToGray(CType(Mon2.MonWalk(i).Clone, Bitmap), True))
                    ElseIf GameVars.Levelno = 6 Then
                        MonU.MonWalk.Add(RedToBlue(CType(Mon2.MonWalk(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 7 Then
                        MonU.MonWalk.Add(RedToGreen(CType(Mon2.MonWalk(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 8 Then
                        MonU.MonWalk.Add(BlueToBlack(CType(Mon2.MonWalk(i).Clone, Bitmap), True))
                    ElseIf GameVars.Levelno = 9 Then
                        MonU.MonWalk.Add(RedToGreen(CType(Mon2.MonWalk(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 10 Then
                        MonU.MonWalk.Add(GreenToBlue(CType(Mon2.MonWalk(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 11 Then
                        MonU.MonWalk.Add(GreenToRed(CType(Mon2.MonWalk(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 12 Then
                        MonU.MonWalk.Add(RedToGreen(CType(Mon2.MonWalk(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 13 Then
                        MonU.MonWalk.Add(BlackToGray(CType(Mon2.MonWalk(i).Clone, Bitmap), False))
                    ElseIf GameVars.Levelno = 14 Then
                        MonU.MonWalk.Add(BlackToGray(CType(Mon2.MonWalk(i).Clone, Bitmap), False))
                    End If
                Next i
                For i = 0 To Mon2.MonAttack.Count - 1
                    If GameVars.Levelno = 1 Or GameVars.Levelno = 2 Then
                        MonU.MonAttack.Add(RedToBlue(CType(Mon2.MonAttack(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 3 Then
                        MonU.MonAttack.Add(RedToYellow(CType(Mon2.MonAttack(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 4 Then
                        MonU.MonAttack.Add(BlueToBlack(CType(Mon2.MonAttack(i).Clone, Bitmap), False))
                    ElseIf GameVars.Levelno = 5 Then
                        MonU.MonAttack.Add(WhiteToGray(CType(Mon2.MonAttack(i).Clone, Bitmap), True))
                    ElseIf GameVars.Levelno = 6 Then
                        MonU.MonAttack.Add(RedToBlue(CType(Mon2.MonAttack(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 7 Then
                        MonU.MonAttack.Add(RedToGreen(CType(Mon2.MonAttack(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 8 Then
                        MonU.MonAttack.Add(BlueToBlack(CType(Mon2.MonAttack(i).Clone, Bitmap), True))
                    ElseIf GameVars.Levelno = 9 Then
                        MonU.MonAttack.Add(RedToGreen(CType(Mon2.MonAttack(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 10 Then
                        MonU.MonAttack.Add(GreenToBlue(CType(Mon2.MonAttack(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 11 Then
                        MonU.MonAttack.Add(GreenToRed(CType(Mon2.MonAttack(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 12 Then
                        MonU.MonAttack.Add(RedToGreen(CType(Mon2.MonAttack(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 13 Then
                        MonU.MonAttack.Add(BlackToGray(CType(Mon2.MonAttack(i).Clone, Bitmap), False))
                    ElseIf GameVars.Levelno = 14 Then
                        MonU.MonAttack.Add(BlackToGray(CType(Mon2.MonAttack(i).Clone, Bitmap), False))
                    End If
                Next i
                For i = 0 To Mon2.MonHit.Count - 1
                    If GameVars.Levelno = 1 Or GameVars.Levelno = 2 Then
                        MonU.MonHit.Add(RedToBlue(CType(Mon2.MonHit(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 3 Then
                        MonU.MonHit.Add(RedToYellow(CType(Mon2.MonHit(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 4 Then
                        MonU.MonHit.Add(BlueToBlack(CType(Mon2.MonHit(i).Clone, Bitmap), False))
                    ElseIf GameVars.Levelno = 5 Then
                        MonU.MonHit.Add(WhiteToGray(CType(Mon2.MonHit(i).Clone, Bitmap), True))
                    ElseIf GameVars.Levelno = 6 Then
                        MonU.MonHit.Add(RedToBlue(CType(Mon2.MonHit(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 7 Then
                        MonU.MonHit.Add(RedToGreen(CType(Mon2.MonHit(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 8 Then
                        MonU.MonHit.Add(BlueToBlack(CType(Mon2.MonHit(i).Clone, Bitmap), True))
                    ElseIf GameVars.Levelno = 9 Then
                        MonU.MonHit.Add(BlueToBlack(CType(Mon2.MonHit(i).Clone, Bitmap), False))
                    ElseIf GameVars.Levelno = 10 Then
                        MonU.MonHit.Add(GreenToBlue(CType(Mon2.MonHit(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 11 Then
                        MonU.MonHit.Add(GreenToRed(CType(Mon2.MonHit(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 12 Then
                        MonU.MonHit.Add(RedToGreen(CType(Mon2.MonHit(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 13 Then
                        MonU.MonHit.Add(BlackToGray(CType(Mon2.MonHit(i).Clone, Bitmap), False))
                    ElseIf GameVars.Levelno = 14 Then
                        MonU.MonHit.Add(BlackToGray(CType(Mon2.MonHit(i).Clone, Bitmap), False))
                    End If
                Next i
                For i = 0 To Mon2.MonDeath.Count - 1
                    If GameVars.Levelno = 1 Or GameVars.Levelno = 2 Then
                        MonU.MonDeath.Add(RedToBlue(CType(Mon2.MonDeath(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 3 Then
                        MonU.MonDeath.Add(RedToYellow(CType(Mon2.MonDeath(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 4 Then
                        MonU.MonDeath.Add(BlueToBlack(CType(Mon2.MonDeath(i).Clone, Bitmap), False))
                    ElseIf GameVars.Levelno = 5 Then
                        MonU.MonDeath.Add(WhiteToGray(CType(Mon2.MonDeath(i).Clone, Bitmap), True))
                    ElseIf GameVars.Levelno = 6 Then
                        MonU.MonDeath.Add(RedToBlue(CType(Mon2.MonDeath(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 7 Then
                        MonU.MonDeath.Add(RedToGreen(CType(Mon2.MonDeath(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 8 Then
                        MonU.MonDeath.Add(BlueToBlack(CType(Mon2.MonDeath(i).Clone, Bitmap), True))
                    ElseIf GameVars.Levelno = 9 Then
                        MonU.MonDeath.Add(RedToGreen(CType(Mon2.MonDeath(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 10 Then
                        MonU.MonDeath.Add(GreenToBlue(CType(Mon2.MonDeath(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 11 Then
                        MonU.MonDeath.Add(GreenToRed(CType(Mon2.MonDeath(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 12 Then
                        MonU.MonDeath.Add(RedToGreen(CType(Mon2.MonDeath(i).Clone, Bitmap)))
                    ElseIf GameVars.Levelno = 13 Then
                        MonU.MonDeath.Add(BlackToGray(CType(Mon2.MonDeath(i).Clone, Bitmap), False))
                    ElseIf GameVars.Levelno = 14 Then
                        MonU.MonDeath.Add(BlackToGray(CType(Mon2.MonDeath(i).Clone, Bitmap), False))
                    End If
                Next i
            Else
                ' MonU now refers to Mon2's own lists, not copies, so a change through either name
                ' shows in both until the next call gives MonU lists of its own.
                MonU.MonWalk = Mon2.MonWalk
                MonU.MonAttack = Mon2.MonAttack
                MonU.MonHit = Mon2.MonHit
                MonU.MonDeath = Mon2.MonDeath
            End If


        End If
    End Sub
End Module
