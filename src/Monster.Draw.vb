' Draws every visible, living monster on the on-screen list onto the shared surface Drawing.DrGr.
' DrawMonsters walks MonScrList in order and looks up each entry's record in MonList. It projects
' the monster's map position into isometric screen coordinates relative to GameVars.ScrLhsX and
' GameVars.ScrTopY. It then picks a frame collection by body size (Mon1 for types 1 and 3, Mon2
' for the rest, with MonU supplying bitmaps for the other types) and by the current MonAction.
' Each frame is lifted so its bottom rests on the tile, cut off at the bottom of MainTop, drawn
' with Drawing.DrawOverlay, and its area passed to UpdateRedrawBounds. The frame index from
' GetMonPic and the offsets from MonMoveOffset are read during drawing, so they reflect the
' monster records as they stand when this runs.
Partial Public Module Monster

    ''' <summary>
    ''' Takes no arguments and reads only module-level state. Every branch below follows the same
    ''' four steps: lift the tile anchor by the frame's extra height, clip against MainTop, draw,
    ''' then report the drawn area. The branches differ only in which collection supplies the frame
    ''' size and which supplies the bitmap.
    ''' </summary>
    Public Sub DrawMonsters()
        'Displays monsters
        Dim I As Byte
        Dim Picture As Byte
        Dim MonNum As SByte
        Dim X1 As Short, Y1 As Short
        Dim XOffset As Short, YOffset As Short
        Dim MonBMP As Bitmap

        ' With Count = 0 the loop end Count - 1 would be -1, which is outside the range of the
        ' Byte counter I, so the empty case returns before the loop is reached.
        If MonScrList.Count = 0 Then Exit Sub

        For I = 0 To MonScrList.Count - 1
            MonNum = MonScrList.Item(I).MonNo
            ' A MonNo of -1 ends the whole routine, not just this entry, so entries after it in
            ' MonScrList are never drawn; the list is treated as ending at the first -1.
            If MonNum = -1 Then Exit Sub
            ' An entry is drawn only when it is flagged MonLos and its MonList record is not
            ' MonDead; if either test fails, no frame is looked up and no redraw bounds are
            ' recorded.
            If MonScrList.Item(I).MonLos = True Then
                If MonList(MonNum).MonDead = False Then
                    ' One index serves every collection below, so the value from GetMonPic must be
                    ' in range for whichever of MonWalk, MonAttack, MonHit or MonDeath the current
                    ' action selects.
                    Picture = Monster.GetMonPic(MonNum)

                    ' Pixel displacements added to the projected tile position below; the shifted
                    ' X1 and Y1 are used both for drawing and for the redraw bounds.
                    XOffset = MonMoveOffset("x", MonList(MonNum))
                    YOffset = MonMoveOffset("y", MonList(MonNum))

                    ' Isometric projection. With dx = X - ScrLhsX and dy = Y - ScrTopY, screen X
                    ' steps by wid/2 per unit of (dy + dx) and screen Y by hei/2 per unit of (dy -
                    ' dx), each less one half-tile. Example with wid 64, hei 32, zero offsets, dx
                    ' 2 and dy 3: X1 = (3 + 2 - 1) * 32 = 128 and Y1 = (3 - 2 - 1) * 16 = 0.
                    ' CShort rounds the Double result to a whole number. These values stay in
                    ' full-resolution pixels and are divided by Diablo.ResType only when handed to
                    ' DrawOverlay.
                    X1 = CShort(((MonList(MonNum).Y - GameVars.ScrTopY) + (MonList(MonNum).X - GameVars.ScrLhsX) - 1) * (Diablo.wid / 2) + XOffset)
                    Y1 = CShort(((MonList(MonNum).Y - GameVars.ScrTopY) - (MonList(MonNum).X - GameVars.ScrLhsX) - 1) * (Diablo.hei / 2) + YOffset)

                    ' Types 1 and 3 take all frame sizes from Mon1. Type 1 draws Mon1's bitmaps
                    ' and type 3 draws MonU's bitmaps at Mon1's sizes. Every other type goes to
                    ' the larger-monster branch.
                    If MonList(MonNum).MonType = 1 Or MonList(MonNum).MonType = 3 Then
                        ' Actions 1 and 2 both show the walking frames.
                        If MonList(MonNum).MonAction = 1 Or MonList(MonNum).MonAction = 2 Then

                            ' On level 7, a type 1 or 3 monster in action 1 or 2 is not drawn and
                            ' adds no redraw bounds; its other actions are still drawn on that
                            ' level.
                            If GameVars.LevelNo <> 7 Then
                                ' Frames taller than a tile are raised so their bottom edge sits
                                ' on the tile's bottom. For example, a 100-pixel frame with hei 32
                                ' moves up 68. The height comes from Mon1 even when MonU supplies
                                ' the bitmap.
                                Y1 = CShort(Y1 - (Mon1.MonWalk(Picture).Height - Diablo.hei))
                                ' Bottom clip. If the frame would pass MainTop.Height, the source
                                ' rectangle keeps only the top MainTop.Height - Y1 rows. Example:
                                ' Y1 400, frame height 100 and MainTop.Height 450 give an overflow
                                ' of 50, so only the top 50 rows are drawn. The test uses the
                                ' unscaled Y1, while the draw position is Y1 / ResType.
                                If (Y1 + Mon1.MonWalk(Picture).Height) > MainTop.Height Then
                                    If MonList(MonNum).MonType = 1 Then
                                        Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon1.MonWalk(Picture).Width, (Mon1.MonWalk(Picture).Height - ((Y1 + Mon1.MonWalk(Picture).Height) - MainTop.Height))), Mon1.MonWalk(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                    Else
                                        Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon1.MonWalk(Picture).Width, (Mon1.MonWalk(Picture).Height - ((Y1 + Mon1.MonWalk(Picture).Height) - MainTop.Height))), MonU.MonWalk(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                    End If
                                    ' The redraw bounds get the same clipped height as the source
                                    ' rectangle, but with the undivided X1 and Y1 rather than the
                                    ' ResType-divided values passed to DrawOverlay.
                                    UpdateRedrawBounds(X1, Y1, CShort(Mon1.MonWalk(Picture).Width), CShort(Mon1.MonWalk(Picture).Height - ((Y1 + Mon1.MonWalk(Picture).Height) - MainTop.Height)))
                                Else
                                    If MonList(MonNum).MonType = 1 Then
                                        Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon1.MonWalk(Picture).Width, Mon1.MonWalk(Picture).Height), Mon1.MonWalk(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                    Else
                                        Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon1.MonWalk(Picture).Width, Mon1.MonWalk(Picture).Height), MonU.MonWalk(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                    End If
                                    UpdateRedrawBounds(X1, Y1, CShort(Mon1.MonWalk(Picture).Width), CShort(Mon1.MonWalk(Picture).Height))
                                End If
                            End If
                        ElseIf MonList(MonNum).MonAction = 3 Then

                            ' Attack, hit and death frames repeat the walk pattern with their own
                            ' collection: lift by that frame's height, clip at MainTop, draw,
                            ' record bounds. Unlike walking, these actions are drawn on every
                            ' level.
                            Y1 = CShort(Y1 - (Mon1.MonAttack(Picture).Height - Diablo.hei))
                            If (Y1 + Mon1.MonAttack(Picture).Height) > MainTop.Height Then
                                If MonList(MonNum).MonType = 1 Then
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon1.MonAttack(Picture).Width, (Mon1.MonAttack(Picture).Height - ((Y1 + Mon1.MonAttack(Picture).Height) - MainTop.Height))), Mon1.MonAttack(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                Else
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon1.MonAttack(Picture).Width, (Mon1.MonAttack(Picture).Height - ((Y1 + Mon1.MonAttack(Picture).Height) - MainTop.Height))), MonU.MonAttack(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                End If
                                UpdateRedrawBounds(X1, Y1, CShort(Mon1.MonAttack(Picture).Width), CShort(Mon1.MonAttack(Picture).Height - ((Y1 + Mon1.MonAttack(Picture).Height) - MainTop.Height)))
                            Else
                                If MonList(MonNum).MonType = 1 Then
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon1.MonAttack(Picture).Width, Mon1.MonAttack(Picture).Height), Mon1.MonAttack(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                Else
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon1.MonAttack(Picture).Width, Mon1.MonAttack(Picture).Height), MonU.MonAttack(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                End If
                                UpdateRedrawBounds(X1, Y1, CShort(Mon1.MonAttack(Picture).Width), CShort(Mon1.MonAttack(Picture).Height))
                            End If
                        ElseIf MonList(MonNum).MonAction = GameConsts.MonHitTaken Then

                            Y1 = CShort(Y1 - (Mon1.MonHit(Picture).Height - Diablo.hei))
                            If (Y1 + Mon1.MonHit(Picture).Height) > MainTop.Height Then
                                If MonList(MonNum).MonType = 1 Then
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon1.MonHit(Picture).Width, (Mon1.MonHit(Picture).Height - ((Y1 + Mon1.MonHit(Picture).Height) - MainTop.Height))), Mon1.MonHit(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                Else
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon1.MonHit(Picture).Width, (Mon1.MonHit(Picture).Height - ((Y1 + Mon1.MonHit(Picture).Height) - MainTop.Height))), MonU.MonHit(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                End If
                                UpdateRedrawBounds(X1, Y1, CShort(Mon1.MonHit(Picture).Width), CShort(Mon1.MonHit(Picture).Height - ((Y1 + Mon1.MonHit(Picture).Height) - MainTop.Height)))
                            Else
                                If MonList(MonNum).MonType = 1 Then
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon1.MonHit(Picture).Width, Mon1.MonHit(Picture).Height), Mon1.MonHit(Picture), CShort((X1 / Diablo.ResType)), CShort(Y1 / Diablo.ResType))
                                Else
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon1.MonHit(Picture).Width, Mon1.MonHit(Picture).Height), MonU.MonHit(Picture), CShort((X1 / Diablo.ResType)), CShort(Y1 / Diablo.ResType))
                                End If
                                UpdateRedrawBounds(X1, Y1, CShort(Mon1.MonHit(Picture).Width), CShort(Mon1.MonHit(Picture).Height))
                            End If
                        ElseIf MonList(MonNum).MonAction = GameConsts.MonDeath Then

                            Y1 = CShort(Y1 - (Mon1.MonDeath(Picture).Height - Diablo.hei))

                            If (Y1 + Mon1.MonDeath(Picture).Height) > MainTop.Height Then
                                If MonList(MonNum).MonType = 1 Then
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon1.MonDeath(Picture).Width, (Mon1.MonDeath(Picture).Height - ((Y1 + Mon1.MonDeath(Picture).Height) - MainTop.Height))), Mon1.MonDeath(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                Else
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon1.MonDeath(Picture).Width, (Mon1.MonDeath(Picture).Height - ((Y1 + Mon1.MonDeath(Picture).Height) - MainTop.Height))), MonU.MonDeath(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                End If
                                UpdateRedrawBounds(X1, Y1, CShort(Mon1.MonDeath(Picture).Width), CShort(Mon1.MonDeath(Picture).Height - ((Y1 + Mon1.MonDeath(Picture).Height) - MainTop.Height)))
                            Else
                                If MonList(MonNum).MonType = 1 Then
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon1.MonDeath(Picture).Width, Mon1.MonDeath(Picture).Height), Mon1.MonDeath(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                Else
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon1.MonDeath(Picture).Width, Mon1.MonDeath(Picture).Height), MonU.MonDeath(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                End If
                                UpdateRedrawBounds(X1, Y1, CShort(Mon1.MonDeath(Picture).Width), CShort(Mon1.MonDeath(Picture).Height))
                            End If
                        Else

                            ' Fallback for any other action value: the walk frame is drawn with a
                            ' colour tint. First, Picture is reset to 0 when it is not below
                            ' Mon1.MonDeath.Count, and the walk frame at the resulting index is
                            ' used.
                            If Picture >= Mon1.MonDeath.Count Then Picture = 0
                            If MonList(MonNum).MonType = 1 Then
                                ' The stored walk frame is cloned so that UpdateMonsterColour,
                                ' called with 0 and -90, receives a copy and not the bitmap held
                                ' in Mon1 or MonU, which later draws reuse.
                                MonBMP = Drawing.UpdateMonsterColour(CType(Mon1.MonWalk(Picture).Clone, Bitmap), 0, -90)
                            Else
                                MonBMP = Drawing.UpdateMonsterColour(CType(MonU.MonWalk(Picture).Clone, Bitmap), 0, -90)
                            End If
                            ' Sizes still come from Mon1.MonWalk, including when the tinted copy
                            ' came from MonU, so the lift and clip are measured against Mon1's
                            ' frame.
                            Y1 = CShort(Y1 - (Mon1.MonWalk(Picture).Height - Diablo.hei))
                            If (Y1 + Mon1.MonWalk(Picture).Height) > MainTop.Height Then
                                Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon1.MonWalk(Picture).Width, (Mon1.MonWalk(Picture).Height - ((Y1 + Mon1.MonWalk(Picture).Height) - MainTop.Height))), MonBMP, CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                UpdateRedrawBounds(X1, Y1, CShort(Mon1.MonWalk(Picture).Width), CShort(Mon1.MonWalk(Picture).Height - ((Y1 + Mon1.MonWalk(Picture).Height) - MainTop.Height)))
                            Else
                                Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon1.MonWalk(Picture).Width, Mon1.MonWalk(Picture).Height), MonBMP, CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                UpdateRedrawBounds(X1, Y1, CShort(Mon1.MonWalk(Picture).Width), CShort(Mon1.MonWalk(Picture).Height))
                            End If
                            ' The tinted bitmap is disposed once it has been drawn and its bounds
                            ' recorded. Each pass through this branch makes a new clone.
                            MonBMP.Dispose()
                        End If

                    Else '(20) Larger monsters
                        ' Larger monsters take every lift, clip and bounds size from Mon2. Type 2
                        ' generally draws Mon2's own bitmaps and the other types draw MonU's.
                        If MonList(MonNum).MonAction = 1 Or MonList(MonNum).MonAction = 2 Then

                            ' Same lift as the smaller branch, but using Mon2's walk frame height.
                            ' There is no level check here, so these monsters are drawn walking on
                            ' every level.
                            Y1 = CShort(Y1 - (Mon2.MonWalk(Picture).Height - Diablo.hei))
                            If (Y1 + Mon2.MonWalk(Picture).Height) > MainTop.Height Then
                                If MonList(MonNum).MonType = 2 Then
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon2.MonWalk(Picture).Width, (Mon2.MonWalk(Picture).Height - ((Y1 + Mon2.MonWalk(Picture).Height) - MainTop.Height))), Mon2.MonWalk(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                Else
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon2.MonWalk(Picture).Width, (Mon2.MonWalk(Picture).Height - ((Y1 + Mon2.MonWalk(Picture).Height) - MainTop.Height))), MonU.MonWalk(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                End If
                                UpdateRedrawBounds(X1, Y1, CShort(Mon2.MonWalk(Picture).Width), CShort(Mon2.MonWalk(Picture).Height - ((Y1 + Mon2.MonWalk(Picture).Height) - MainTop.Height)))
                            Else
                                If MonList(MonNum).MonType = 4 Then
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon2.MonWalk(Picture).Width, Mon2.MonWalk(Picture).Height), MonU.MonWalk(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                Else
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon2.MonWalk(Picture).Width, Mon2.MonWalk(Picture).Height), Mon2.MonWalk(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                End If
                                UpdateRedrawBounds(X1, Y1, CShort(Mon2.MonWalk(Picture).Width), CShort(Mon2.MonWalk(Picture).Height))
                            End If
                        ElseIf MonList(MonNum).MonAction = 3 Then

                            ' Attack frames for larger monsters; the hit and death branches that
                            ' follow differ only in which Mon2 and MonU collection they read.
                            Y1 = CShort(Y1 - (Mon2.MonAttack(Picture).Height - Diablo.hei))

                            If (Y1 + Mon2.MonAttack(Picture).Height) > MainTop.Height Then
                                If MonList(MonNum).MonType = 2 Then
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon2.MonAttack(Picture).Width, (Mon2.MonAttack(Picture).Height - ((Y1 + Mon2.MonAttack(Picture).Height) - MainTop.Height))), Mon2.MonAttack(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                Else
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon2.MonAttack(Picture).Width, (Mon2.MonAttack(Picture).Height - ((Y1 + Mon2.MonAttack(Picture).Height) - MainTop.Height))), MonU.MonAttack(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                End If
                                UpdateRedrawBounds(X1, Y1, CShort(Mon2.MonAttack(Picture).Width), CShort(Mon2.MonAttack(Picture).Height - ((Y1 + Mon2.MonAttack(Picture).Height) - MainTop.Height)))
                            Else
                                If MonList(MonNum).MonType = 2 Then
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon2.MonAttack(Picture).Width, Mon2.MonAttack(Picture).Height), Mon2.MonAttack(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                Else
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon2.MonAttack(Picture).Width, Mon2.MonAttack(Picture).Height), MonU.MonAttack(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                End If
                                UpdateRedrawBounds(X1, Y1, CShort(Mon2.MonAttack(Picture).Width), CShort(Mon2.MonAttack(Picture).Height))
                            End If
                        ElseIf MonList(MonNum).MonAction = GameConsts.MonHitTaken Then

                            Y1 = CShort(Y1 - (Mon2.MonHit(Picture).Height - Diablo.hei))
                            If (Y1 + Mon2.MonHit(Picture).Height) > MainTop.Height Then
                                If MonList(MonNum).MonType = 2 Then
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon2.MonHit(Picture).Width, (Mon2.MonHit(Picture).Height - ((Y1 + Mon2.MonHit(Picture).Height) - MainTop.Height))), Mon2.MonHit(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                Else
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon2.MonHit(Picture).Width, (Mon2.MonHit(Picture).Height - ((Y1 + Mon2.MonHit(Picture).Height) - MainTop.Height))), MonU.MonHit(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                End If
                                UpdateRedrawBounds(X1, Y1, CShort(Mon2.MonHit(Picture).Width), CShort(Mon2.MonHit(Picture).Height - ((Y1 + Mon2.MonHit(Picture).Height) - MainTop.Height)))
                            Else
                                If MonList(MonNum).MonType = 2 Then
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon2.MonHit(Picture).Width, Mon2.MonHit(Picture).Height), Mon2.MonHit(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                Else
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon2.MonHit(Picture).Width, Mon2.MonHit(Picture).Height), MonU.MonHit(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                End If
                                UpdateRedrawBounds(X1, Y1, CShort(Mon2.MonHit(Picture).Width), CShort(Mon2.MonHit(Picture).Height))
                            End If
                        ElseIf MonList(MonNum).MonAction = GameConsts.MonDeath Then

                            ' Before the death frame is read, Picture is reset to 0 when it is not
                            ' below Mon2.MonDeath.Count, so an index past the last death frame
                            ' shows the first one.
                            If Picture >= Mon2.MonDeath.Count Then Picture = 0
                            Y1 = CShort(Y1 - (Mon2.MonDeath(Picture).Height - Diablo.hei))
                            If (Y1 + Mon2.MonDeath(Picture).Height) > MainTop.Height Then
                                If MonList(MonNum).MonType = 2 Then
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon2.MonDeath(Picture).Width, (Mon2.MonDeath(Picture).Height - ((Y1 + Mon2.MonDeath(Picture).Height) - MainTop.Height))), Mon2.MonDeath(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                Else
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon2.MonDeath(Picture).Width, (Mon2.MonDeath(Picture).Height - ((Y1 + Mon2.MonDeath(Picture).Height) - MainTop.Height))), MonU.MonDeath(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                End If
                                UpdateRedrawBounds(X1, Y1, CShort(Mon2.MonDeath(Picture).Width), CShort(Mon2.MonDeath(Picture).Height - ((Y1 + Mon2.MonDeath(Picture).Height) - MainTop.Height)))
                            Else
                                If MonList(MonNum).MonType = 2 Then
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon2.MonDeath(Picture).Width, Mon2.MonDeath(Picture).Height), Mon2.MonDeath(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                Else
                                    Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon2.MonDeath(Picture).Width, Mon2.MonDeath(Picture).Height), MonU.MonDeath(Picture), CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                End If
                                UpdateRedrawBounds(X1, Y1, CShort(Mon2.MonDeath(Picture).Width), CShort(Mon2.MonDeath(Picture).Height))
                            End If
                        Else

                            ' Tinted fallback for larger monsters, as in the smaller branch.
                            ' Picture is bounded by Mon2.MonDeath.Count. The walk frame from Mon2
                            ' (type 2) or MonU (other types) is cloned and tinted with 0 and -90.
                            ' Mon2's walk frame supplies the lift and clip sizes.
                            If Picture >= Mon2.MonDeath.Count Then Picture = 0
                            If MonList(MonNum).MonType = 2 Then
                                MonBMP = Drawing.UpdateMonsterColour(CType(Mon2.MonWalk(Picture).Clone, Bitmap), 0, -90)
                            Else
                                MonBMP = Drawing.UpdateMonsterColour(CType(MonU.MonWalk(Picture).Clone, Bitmap), 0, -90)
                            End If
                            Y1 = CShort(Y1 - (Mon2.MonWalk(Picture).Height - Diablo.hei))
                            If (Y1 + Mon2.MonWalk(Picture).Height) > MainTop.Height Then
                                Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon2.MonWalk(Picture).Width, (Mon2.MonWalk(Picture).Height - ((Y1 + Mon2.MonWalk(Picture).Height) - MainTop.Height))), MonBMP, CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                UpdateRedrawBounds(X1, Y1, CShort(Mon2.MonWalk(Picture).Width), CShort(Mon2.MonWalk(Picture).Height - ((Y1 + Mon2.MonWalk(Picture).Height) - MainTop.Height)))
                            Else
                                Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, Mon2.MonWalk(Picture).Width, Mon2.MonWalk(Picture).Height), MonBMP, CShort(X1 / Diablo.ResType), CShort(Y1 / Diablo.ResType))
                                UpdateRedrawBounds(X1, Y1, CShort(Mon2.MonWalk(Picture).Width), CShort(Mon2.MonWalk(Picture).Height))
                            End If
                            ' Only the tinted copy is disposed here; the stored Mon2 and MonU
                            ' frames stay in place for later calls.
                            MonBMP.Dispose()
                        End If
                    End If

                End If
            End If
        Next
    End Sub

End Module
