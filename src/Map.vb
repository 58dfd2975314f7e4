Imports System.IO

Public Module Map

    '****************************************************************************************
    'DESCRIPTION: The MapList array contains all the squares. Each square has a Background
    '          value, a treasure value, a monster flag, a corpse value and an object value,
    '          plus the picture number(s) used to draw it.
    '****************************************************************************************

    Private ShadeSquares As List(Of Image)
    ''' <summary>
    ''' Loaded once by the first Load_Map and kept for later levels. DrawTalkBox paints it at 84,
    ''' 45, underneath all the menu and speech text.
    ''' </summary>
    Private TalkBox As Image
    ''' <summary>
    ''' Load_Map resets this to one entry whose x is -1, which marks the list as empty. Real entries
    ''' overwrite that sentinel and then grow the array by one. It lists movable sarcophagus cells
    ''' (CellBg 11 on levels 0 to 4) and cells holding objects 16 to 18, and UpdateContainer walks
    ''' it to animate them.
    ''' </summary>
    Public SarcObj() As DiaMain.CellLoc     'OBJECT 9 (Sarcophagus) locations. Needed to move or delete object
    ''' <summary>
    ''' Off-screen picture of the visible map. Every Load_Map replaces it: 320 x 175 when ResType is
    ''' 1, 640 x 352 otherwise. The draw routines paint into it through Graphics.FromImage, and a
    ''' partial redraw copies only the RDBounds part of it.
    ''' </summary>
    Public MainTop As Image
    ''' <summary>
    ''' Dirty rectangle of MainTop used for partial redraws. UpdateRedrawBounds only widens it and
    ''' clamps it to MainTop; nothing in this module shrinks or resets it.
    ''' </summary>
    Public RDBounds As RedrawBounds
    ''' <summary>
    ''' Last valid index, not a count. Coordinates run 0 to 31, so MapList holds 32 x 32 cells and
    ''' every range check here compares with &gt; MapLen or &lt; 0.
    ''' </summary>
    Private MapLen As Byte = 31
    ''' <summary>
    ''' Background pictures of the current tileset, indexed by the numbers in PicNo. Load_Map
    ''' resizes it per tileset. Its Length is also the band size GetShadPic uses to index
    ''' ShadeSquares, so the shade copies have to be rebuilt whenever it changes.
    ''' </summary>
    Private PicSquares(34) As Image
    ''' <summary>
    ''' Object pictures indexed by HasObject - 1, so HasObject 1 draws PicObjs(0) and the 25 entries
    ''' cover HasObject 1 to 25. LoadObjects fills it.
    ''' </summary>
    Private PicObjs(24) As Image
    ''' <summary>
    ''' Indexed (x, y). Load_Map reads the file with y in the outer loop, so each block of 32
    ''' consecutive lines in the file is one y row.
    ''' </summary>
    Public MapList(MapLen, MapLen) As MapCell

    ''' <summary>
    ''' One map cell as stored in the .dia file, plus its derived picture string. Five fields are
    ''' saved; PicNo is rebuilt from CellBg on every load.
    ''' </summary>
    Public Structure MapCell
        ''' <summary>
        ''' Drives GetMapBackGroundString. CloseDoor and OpenDoor write 5 and 6, and Load_Map
        ''' records the cells holding 8, 9 and 14 as the entry, exit and quest exit.
        ''' </summary>
        Dim CellBg As Byte      'background value for each map square
        ''' <summary>
        ''' ItemList index of the item lying here. 0 means none, which is what AddTreasure looks for
        ''' when choosing a free cell.
        ''' </summary>
        Dim Treasure As Short   'treasure object located on square
        Dim HasMonster As Boolean       'occupied by a monster
        Dim HasCorpse As Short  'corpse located here
        ''' <summary>
        ''' 0 means no object; otherwise this is the 1-based object picture number. Values 13 to 15
        ''' and 16 to 18 are advanced frame by frame in UpdateContainer, and 16 is the value
        ''' AddPortal places.
        ''' </summary>
        Dim HasObject As Short  'stairs/torch/objects/ object located here
        ''' <summary>
        ''' Holds a single number such as "12", a layer list such as "13,15" drawn in order, or an
        ''' empty string for no picture. It is derived and never saved by SaveMap.
        ''' </summary>
        Dim PicNo As String   'picture number(s), comma separated for composite squares
    End Structure

    ''' <summary>
    ''' Pixel edges of a rectangle in MainTop. XR and YB act as exclusive edges: DrawMapBackGround
    ''' takes the width as XR - XL and the height as YB - YT.
    ''' </summary>
    Public Structure RedrawBounds
        Dim XL As Integer
        Dim XR As Integer
        Dim YT As Integer
        Dim YB As Integer
    End Structure

#Region "Draw Map Sub Routs"
    ''' <summary>
    ''' With Redraw = 1, every visible screen position is painted again into MainTop. Any other
    ''' value only copies the RDBounds part of MainTop with DiabDrawImagePart, so it shows whatever
    ''' was last painted there.
    ''' </summary>
    Public Sub DrawMapBackGround(ByVal Redraw As Integer)
        'DESCRIPTION: The reason of this sub is to draw only the squares that are within the player screen.
        If Redraw = 1 Then
            'This section scans from an imaginary centre of the map outwards drawing each square.
            Dim TopGr As Graphics = Graphics.FromImage(MainTop)
            ' The calls run along diagonals of equal DrY - DrX, from (5, 0) to (0, 5), each in
            ' rising DrY, and then rows 6 and 7. Pictures are bottom-aligned and may be taller
            ' than a cell, so this order decides which picture overlaps which. Reordering the
            ' calls changes the layering on screen.
            DrawMapBackgroundCell(TopGr, 5, 0)
            DrawMapBackgroundCell(TopGr, 4, 0)
            DrawMapBackgroundCell(TopGr, 5, 1)
            DrawMapBackgroundCell(TopGr, 3, 0)
            DrawMapBackgroundCell(TopGr, 4, 1)
            DrawMapBackgroundCell(TopGr, 5, 2)
            DrawMapBackgroundCell(TopGr, 2, 0)
            DrawMapBackgroundCell(TopGr, 3, 1)
            DrawMapBackgroundCell(TopGr, 4, 2)
            DrawMapBackgroundCell(TopGr, 5, 3)
            DrawMapBackgroundCell(TopGr, 1, 0)
            DrawMapBackgroundCell(TopGr, 2, 1)
            DrawMapBackgroundCell(TopGr, 3, 2)
            DrawMapBackgroundCell(TopGr, 4, 3)
            DrawMapBackgroundCell(TopGr, 5, 4)
            DrawMapBackgroundCell(TopGr, 0, 0)
            DrawMapBackgroundCell(TopGr, 1, 1)
            DrawMapBackgroundCell(TopGr, 2, 2)
            DrawMapBackgroundCell(TopGr, 3, 3)
            DrawMapBackgroundCell(TopGr, 4, 4)
            DrawMapBackgroundCell(TopGr, 5, 5)
            DrawMapBackgroundCell(TopGr, 0, 1)
            DrawMapBackgroundCell(TopGr, 1, 2)
            DrawMapBackgroundCell(TopGr, 2, 3)
            DrawMapBackgroundCell(TopGr, 3, 4)
            DrawMapBackgroundCell(TopGr, 4, 5)
            DrawMapBackgroundCell(TopGr, 0, 2)
            DrawMapBackgroundCell(TopGr, 1, 3)
            DrawMapBackgroundCell(TopGr, 2, 4)
            DrawMapBackgroundCell(TopGr, 3, 5)
            DrawMapBackgroundCell(TopGr, 0, 3)
            DrawMapBackgroundCell(TopGr, 1, 4)
            DrawMapBackgroundCell(TopGr, 2, 5)
            DrawMapBackgroundCell(TopGr, 0, 4)
            DrawMapBackgroundCell(TopGr, 1, 5)
            DrawMapBackgroundCell(TopGr, 0, 5)
            ' Rows 6 and 7 start at DrX 1, so none of these positions takes the half-cell edge
            ' branch of DrawMapBackgroundCell.
            DrawMapBackgroundCell(TopGr, 1, 6)
            DrawMapBackgroundCell(TopGr, 2, 6)
            DrawMapBackgroundCell(TopGr, 3, 6)
            DrawMapBackgroundCell(TopGr, 4, 6)
            DrawMapBackgroundCell(TopGr, 5, 6)
            DrawMapBackgroundCell(TopGr, 1, 7)
            DrawMapBackgroundCell(TopGr, 2, 7)
            DrawMapBackgroundCell(TopGr, 3, 7)
            DrawMapBackgroundCell(TopGr, 4, 7)
            DrawMapBackgroundCell(TopGr, 5, 7)

            ' The Graphics made above is released here. MainTop itself is kept, because the
            ' partial redraw copies from it later.
            TopGr.Dispose()
            TopGr = Nothing
        Else
            ' The rectangle is copied to the same coordinates it has in MainTop. Example: XL 40,
            ' XR 120, YT 10, YB 60 copy an 80 x 50 area whose top-left corner is at 40, 10.
            DiabDrawImagePart(MainTop, RDBounds.XL, RDBounds.YT, (New Rectangle(RDBounds.XL, RDBounds.YT, RDBounds.XR - RDBounds.XL, RDBounds.YB - RDBounds.YT)))
        End If
    End Sub
    ''' <summary>
    ''' Paints one screen position into TopGr: the background picture (plain, shaded or layered),
    ''' then DrawDeadMonsters, then any object and any treasure, each drawn over the one before.
    ''' Positions with DrX or DrY 0 draw a single map cell shifted half a cell up and left. All
    ''' other positions draw a pair of map cells, left then right, with the same steps.
    ''' </summary>
    Public Sub DrawMapBackgroundCell(ByVal TopGr As Graphics, ByVal DrX As Integer, ByVal DrY As Integer)
        Dim WidMid, HeiMid As Integer  'Draw x&y
        Dim PicNo As String
        Dim CellPic As Image
        Dim Cell As Integer
        Dim XVal, YVal As Integer
        Dim Shad As Byte

        ' The test uses Or, so every position along the top row or the left column takes this
        ' branch. Trace DrX 2, DrY 0: WidMid = 2 * wid - wid / 2, HeiMid = -hei / 2, and the map
        ' cell is (ScrLhsX + 2, ScrTopY + 2).
        If DrX = 0 Or DrY = 0 Then
            'THIS SIMULATES THE FACT THAT THE MAP IS DRAWN WID/2 & HEI/2 PX OFF SCRN
            WidMid = (DrX * Diablo.wid) - (Diablo.wid / 2)
            HeiMid = (DrY * Diablo.hei) - (Diablo.hei / 2)
            ' Screen to map: one step in DrX adds 1 to both map x and map y, and one step in DrY
            ' subtracts 1 from x and adds 1 to y. Screen diagonals therefore become map rows and
            ' columns.
            XVal = GameVars.ScrLhsX + (DrX - DrY)
            YVal = GameVars.ScrTopY + (DrX + DrY)

            ' Read through GetMapSquare rather than MapList, so positions past the map edge get
            ' the tileset's filler cell instead of an index error.
            PicNo = GetMapSquare(XVal, YVal).PicNo
            ' 100 means full brightness; anything below that takes a darker copy from
            ' ShadeSquares.
            Shad = GetLightRadValue(XVal, YVal)

            'Find out if this is a multi background. i.e. a town square
            If InStr(PicNo, ",") = 0 And PicNo <> "" Then
                ' Only a single picture number reaches this branch, and it indexes PicSquares
                ' directly. A list, an empty string or Nothing goes to the Else branch instead.
                ' Shade 100 draws the original picture.
                If Shad = 100 Then
                    ' The y position is HeiMid minus the amount by which the picture is taller
                    ' than hei, so pictures sit on the bottom of their cell and rise upward. A
                    ' picture 30 px taller than hei starts 30 px above HeiMid. Both coordinates
                    ' are then divided by ResType.
                    DrawOverlay(TopGr, (New Rectangle(0, 0, PicSquares(CInt(PicNo)).Width, PicSquares(CInt(PicNo)).Height)), PicSquares(CInt(PicNo)), WidMid / Diablo.ResType, (HeiMid - (PicSquares(CInt(PicNo)).Height - Diablo.hei)) / Diablo.ResType)
                Else
                    ' The source rectangle still comes from the PicSquares entry. GetShadPic turns
                    ' PicNo and Shad into an index into the four shade bands of ShadeSquares.
                    DrawOverlay(TopGr, (New Rectangle(0, 0, PicSquares(CInt(PicNo)).Width, PicSquares(CInt(PicNo)).Height)), ShadeSquares(GetShadPic(PicNo, Shad)), WidMid / Diablo.ResType, (HeiMid - (PicSquares(CInt(PicNo)).Height - Diablo.hei)) / Diablo.ResType)
                End If
            Else
                'For those images that are a composite of two images ('multi background') find each new
                'background square then draw it on
                CellPic = GetMapBackGround(XVal, YVal)
                ' A layered picture is aligned by its own height, which NewPicOrOverlay took from
                ' the first layer in the list.
                DrawOverlay(TopGr, (New Rectangle(0, 0, CellPic.Width, CellPic.Height)), CellPic, WidMid / Diablo.ResType, (HeiMid - (CellPic.Height - Diablo.hei)) / Diablo.ResType)
                ' GetMapBackGround hands back a new bitmap on every call, so it is disposed right
                ' after drawing.
                CellPic.Dispose()
                CellPic = Nothing
            End If

            ' Corpses come after the background and before objects and treasure, so those are
            ' drawn over them.
            DrawDeadMonsters(TopGr, XVal, YVal)

            'Find out if this square has an 'object' (e.g. a barrel)
            Cell = GetMapSquare(XVal, YVal).HasObject
            ' HasObject is 1-based, so the picture is PicObjs(Cell - 1). GetObjOffset shifts wider
            ' pictures so they sit on the cell, and the same bottom alignment as the background
            ' applies.
            If Cell <> 0 Then
                DrawOverlay(TopGr, (New Rectangle(0, 0, PicObjs(Cell - 1).Width, PicObjs(Cell - 1).Height)), PicObjs(Cell - 1), ((WidMid + GetObjOffset(Cell, "x")) / Diablo.ResType), (HeiMid - (PicObjs(Cell - 1).Height - Diablo.hei)) / Diablo.ResType)
            End If

            ' Treasure is drawn last and placed with its top at HeiMid, not bottom-aligned like
            ' backgrounds and objects.
            If GetMapSquare(XVal, YVal).Treasure <> "0" Then
                ' The Treasure value is an ItemList index; FindGrPic supplies the picture drawn
                ' for it.
                CellPic = FindGrPic(GetMapSquare(XVal, YVal).Treasure)
                DrawOverlay(TopGr, (New Rectangle(0, 0, CellPic.Width, CellPic.Height)), CellPic, WidMid / Diablo.ResType, HeiMid / Diablo.ResType)
            End If
        Else
            'Same Logic as above, but this draws the two squares (left & right) of this position
            DrY -= 1
            ' Interior positions are shifted back by one so the first full pair sits at 0, 0.
            ' Trace DrX 1, DrY 1: after the shift WidMid = 0 and HeiMid = 0, the left cell is
            ' (ScrLhsX, ScrTopY + 1), and the right cell, drawn after it, is (ScrLhsX, ScrTopY +
            ' 2).
            DrX -= 1
            WidMid = DrX * Diablo.wid
            HeiMid = DrY * Diablo.hei
            XVal = GameVars.ScrLhsX + (DrX - DrY)
            ' The + 1 puts the left cell of the pair one y beyond what the edge formula would give
            ' for the same shifted DrX and DrY.
            YVal = GameVars.ScrTopY + (DrX + 1) + DrY
            'Ugly ugly but it works!
            'Figure out what square it is we need to draw
            PicNo = GetMapSquare(XVal, YVal).PicNo
            ' The steps below repeat the edge branch for the left cell. Only WidMid and HeiMid
            ' differ, since they no longer carry the half-cell offset.
            Shad = GetLightRadValue(XVal, YVal)

            'Draw the bloody square
            If InStr(PicNo, ",") = 0 And PicNo <> "" Then
                If Shad = 100 Then
                    DrawOverlay(TopGr, (New Rectangle(0, 0, PicSquares(CInt(PicNo)).Width, PicSquares(CInt(PicNo)).Height)), PicSquares(CInt(PicNo)), (WidMid / Diablo.ResType), (HeiMid - (PicSquares(CInt(PicNo)).Height - Diablo.hei)) / Diablo.ResType)
                Else
                    DrawOverlay(TopGr, (New Rectangle(0, 0, PicSquares(CInt(PicNo)).Width, PicSquares(CInt(PicNo)).Height)), ShadeSquares(GetShadPic(PicNo, Shad)), WidMid / Diablo.ResType, (HeiMid - (PicSquares(CInt(PicNo)).Height - Diablo.hei)) / Diablo.ResType)
                End If
            Else
                'For those images that are a composite of two images ('multi background') find each new
                'background square then draw it on
                CellPic = GetMapBackGround(XVal, YVal)
                DrawOverlay(TopGr, (New Rectangle(0, 0, CellPic.Width, CellPic.Height)), CellPic, WidMid / Diablo.ResType, (HeiMid - (CellPic.Height - Diablo.hei)) / Diablo.ResType)
                CellPic.Dispose()
                CellPic = Nothing
            End If

            DrawDeadMonsters(TopGr, XVal, YVal)

            'Find out if any objects on this pic
            Cell = GetMapSquare(XVal, YVal).HasObject
            If Cell <> 0 Then
                DrawOverlay(TopGr, (New Rectangle(0, 0, PicObjs(Cell - 1).Width, PicObjs(Cell - 1).Height)), PicObjs(Cell - 1), (WidMid + GetObjOffset(Cell, "x")) / Diablo.ResType, (HeiMid - (PicObjs(Cell - 1).Height - Diablo.hei)) / Diablo.ResType)
            End If

            If GetMapSquare(XVal, YVal).Treasure <> "0" Then
                CellPic = FindGrPic(GetMapSquare(XVal, YVal).Treasure)
                DrawOverlay(TopGr, (New Rectangle(0, 0, CellPic.Width, CellPic.Height)), CellPic, WidMid / Diablo.ResType, HeiMid / Diablo.ResType)
            End If

            'Now, to draw the right side square of the two..
            WidMid += Diablo.wid / 2
            ' The right-hand cell sits half a cell right and half a cell down from the left one,
            ' which is where a cell with the same x and y + 1 lies on screen.
            HeiMid += Diablo.hei / 2
            XVal = GameVars.ScrLhsX + (DrX - DrY)
            ' Same x as the left cell, and y one larger, matching the half-cell step above.
            ' DrawCellObjects uses the same pair for its objects.
            YVal = GameVars.ScrTopY + (DrX + 2) + DrY
            PicNo = GetMapSquare(XVal, YVal).PicNo
            Shad = GetLightRadValue(XVal, YVal)
            If InStr(PicNo, ",") = 0 And PicNo <> "" Then
                If Shad = 100 Then
                    DrawOverlay(TopGr, (New Rectangle(0, 0, PicSquares(CInt(PicNo)).Width, PicSquares(CInt(PicNo)).Height)), PicSquares(CInt(PicNo)), WidMid / Diablo.ResType, (HeiMid - (PicSquares(CInt(PicNo)).Height - Diablo.hei)) / Diablo.ResType)
                Else
                    DrawOverlay(TopGr, (New Rectangle(0, 0, PicSquares(CInt(PicNo)).Width, PicSquares(CInt(PicNo)).Height)), ShadeSquares(GetShadPic(PicNo, Shad)), WidMid / Diablo.ResType, (HeiMid - (PicSquares(CInt(PicNo)).Height - Diablo.hei)) / Diablo.ResType)
                End If
            Else
                'For those images that are a composite of two images ('multi background') find each new
                'background square then draw it on
                CellPic = GetMapBackGround(XVal, YVal)
                DrawOverlay(TopGr, (New Rectangle(0, 0, CellPic.Width, CellPic.Height)), CellPic, WidMid / Diablo.ResType, (HeiMid - (CellPic.Height - Diablo.hei)) / Diablo.ResType)
                CellPic.Dispose()
                CellPic = Nothing
            End If

            DrawDeadMonsters(TopGr, XVal, YVal)

            'Find out if this square has an 'object' (e.g. a barrel)
            Cell = GetMapSquare(XVal, YVal).HasObject
            If Cell <> 0 Then
                DrawOverlay(TopGr, (New Rectangle(0, 0, PicObjs(Cell - 1).Width, PicObjs(Cell - 1).Height)), PicObjs(Cell - 1), ((WidMid + GetObjOffset(Cell, "x")) / Diablo.ResType), (HeiMid - (PicObjs(Cell - 1).Height - Diablo.hei)) / Diablo.ResType)
            End If

            If GetMapSquare(XVal, YVal).Treasure <> "0" Then
                CellPic = FindGrPic(GetMapSquare(XVal, YVal).Treasure)
                DrawOverlay(TopGr, (New Rectangle(0, 0, CellPic.Width, CellPic.Height)), CellPic, WidMid / Diablo.ResType, HeiMid / Diablo.ResType)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Draws the talk panel. TalkAction 0 shows the menu of the person selected by PerTalk.
    ''' Otherwise TalkAction picks the page: item lists 1 to 5, the quest gossip list 6, or
    ''' scrolling speech 7.
    ''' </summary>
    Public Sub DrawTalkBox()
        ' Only used when a speech for PerTalk 8 ends, to pick between two sound files.
        Dim SwitchR As New Random
        Dim Counter As Byte
        DiabDrawImage(TalkBox, 84, 45)
        ' Any PerTalk outside 0 to 7 matches no case here, so only the empty panel is drawn.
        If TalkAction = 0 Then
            Select Case PerTalk
                Case 0
                    WriteGameText("Talk to Ogden", 128, 55, 7, Color.White)
                    ' Every page puts Close at 145, 120 in gold; the option rows above it step 10
                    ' px from y 55.
                    WriteGameText("Close", 145, 120, 7, Color.Gold)
                Case 1
                    WriteGameText("Talk to Gillian", 124, 55, 7, Color.White)
                    WriteGameText("Close", 145, 120, 7, Color.Gold)
                Case 2
                    WriteGameText("Talk to Griswold", 124, 55, 7, Color.White)
                    WriteGameText("Buy Items", 137, 65, 7, Color.White)
                    WriteGameText("Buy Special Items", 123, 75, 7, Color.White)
                    WriteGameText("Sell Items", 137, 85, 7, Color.White)
                    WriteGameText("Repair Items", 134, 95, 7, Color.White)
                    WriteGameText("Close", 145, 120, 7, Color.Gold)
                Case 3
                    WriteGameText("Talk to Cain", 130, 55, 7, Color.White)
                    WriteGameText("Identify Items", 127, 65, 7, Color.White)
                    WriteGameText("Close", 145, 120, 7, Color.Gold)
                Case 4
                    WriteGameText("Talk to Pepin", 128, 55, 7, Color.White)
                    WriteGameText("Buy Items", 137, 65, 7, Color.White)
                    WriteGameText("Close", 145, 120, 7, Color.Gold)
                Case 5
                    WriteGameText("Talk to Farnham", 124, 55, 7, Color.White)
                    WriteGameText("Close", 145, 120, 7, Color.Gold)
                Case 6
                    WriteGameText("Talk to Adria", 128, 55, 7, Color.White)
                    WriteGameText("Buy Items", 137, 65, 7, Color.White)
                    WriteGameText("Recharge Staves", 134, 75, 7, Color.White)
                    WriteGameText("Sell Items", 137, 85, 7, Color.White)
                    WriteGameText("Close", 145, 120, 7, Color.Gold)
                Case 7
                    WriteGameText("Talk to Wirt", 130, 55, 7, Color.White)
                    WriteGameText("Buy Items", 137, 65, 7, Color.White)
                    WriteGameText("Close", 145, 120, 7, Color.Gold)
            End Select
        Else
            ' TalkAction values with no case below draw only the panel.
            Select Case TalkAction
                Case 1
                    'Counter that keeps track of where we continue again
                    Counter = TalkCounter * 5
                    ' Item lists are paged five rows at a time, with TalkCounter as the page
                    ' number. Page 2 starts at entry 10 and shows entries 10 to 14 where they
                    ' exist.
                    For i As Byte = 0 To 4
                        ' The last page may be short; rows past the end of the list stay blank.
                        If i + Counter < AdriaIt.Count Then
                            WriteGameText(AdriaIt(i + Counter).ItName, 95, 55 + (i * 10), 7, Color.White)
                            WriteGameText(AdriaIt(i + Counter).Value, 200, 55 + (i * 10), 7, Color.White)
                        End If
                    Next
                    ' Start replaces Next once this page reaches past the end of the list. With 12
                    ' entries, page 1 gives 10 > 12, which is False, so Next is shown; page 2
                    ' gives 15 > 12, which is True, so Start is shown.
                    If ((TalkCounter * 5) + 5) > AdriaIt.Count Then
                        WriteGameText("Start", 145, 110, 7, Color.Gray)
                    Else
                        WriteGameText("Next", 145, 110, 7, Color.Gray)
                    End If
                    WriteGameText("Close", 145, 120, 7, Color.Gold)
                ' Same paging as TalkAction 1, over GriswIt.
                Case 2
                    'Counter that keeps track of where we continue again
                    Counter = TalkCounter * 5
                    For i As Byte = 0 To 4
                        If i + Counter < GriswIt.Count Then
                            WriteGameText(GriswIt(i + Counter).ItName, 95, 55 + (i * 10), 7, Color.White)
                            WriteGameText(GriswIt(i + Counter).Value, 200, 55 + (i * 10), 7, Color.White)
                        End If
                    Next
                    If ((TalkCounter * 5) + 5) > GriswIt.Count Then
                        WriteGameText("Start", 145, 110, 7, Color.Gray)
                    Else
                        WriteGameText("Next", 145, 110, 7, Color.Gray)
                    End If
                    WriteGameText("Close", 145, 120, 7, Color.Gold)
                ' Same paging over GriswPrIt, with names in steel blue instead of white.
                Case 3
                    'Counter that keeps track of where we continue again
                    Counter = TalkCounter * 5
                    For i As Byte = 0 To 4
                        If i + Counter < GriswPrIt.Count Then
                            WriteGameText(GriswPrIt(i + Counter).ItName, 95, 55 + (i * 10), 7, Color.SteelBlue)
                            WriteGameText(GriswPrIt(i + Counter).Value, 200, 55 + (i * 10), 7, Color.White)
                        End If
                    Next
                    If ((TalkCounter * 5) + 5) > GriswPrIt.Count Then
                        WriteGameText("Start", 145, 110, 7, Color.Gray)
                    Else
                        WriteGameText("Next", 145, 110, 7, Color.Gray)
                    End If
                    WriteGameText("Close", 145, 120, 7, Color.Gold)
                ' Same paging over PepinIt.
                Case 4
                    'Counter that keeps track of where we continue again
                    Counter = TalkCounter * 5
                    For i As Byte = 0 To 4
                        If i + Counter < PepinIt.Count Then
                            WriteGameText(PepinIt(i + Counter).ItName, 95, 55 + (i * 10), 7, Color.White)
                            WriteGameText(PepinIt(i + Counter).Value, 200, 55 + (i * 10), 7, Color.White)
                        End If
                    Next
                    If ((TalkCounter * 5) + 5) > PepinIt.Count Then
                        WriteGameText("Start", 145, 110, 7, Color.Gray)
                    Else
                        WriteGameText("Next", 145, 110, 7, Color.Gray)
                    End If
                    WriteGameText("Close", 145, 120, 7, Color.Gold)
                ' WirtIt is a single item, so there is no paging and no Next or Start.
                Case 5
                    WriteGameText(WirtIt.ItName, 95, 55, 7, Color.SteelBlue)
                    WriteGameText(WirtIt.Value, 200, 55, 7, Color.White)
                    WriteGameText("Close", 145, 120, 7, Color.Gold)
                ' QuestGossip writes the topic rows from y 66, under this heading.
                Case 6
                    WriteGameText("Gossip", 124, 55, 7, Color.White)
                    QuestGossip()
                    WriteGameText("Close", 145, 120, 7, Color.Gold)
                Case 7
                    Dim CurrentLn As Short = Math.Round((TalkCounter - TalkCounter Mod 10) / 10)
                    Dim NewY As Short
                    For i As Short = 0 To TalkStrArr.Count - 1
                        If i <= CurrentLn Then
                            NewY = 110 - ((CurrentLn - i) * 10) - (TalkCounter Mod 10)
                            ' Lines that have scrolled up to y 50 or higher are not drawn.
                            If NewY > 50 Then
                                WriteGameText(TalkStrArr(i), 90, NewY, 7, Color.White)
                            Else
                                ' The speech ends when its last line reaches y 50. TalkAction and
                                ' TalkCounter go back to 0, so the next call draws the TalkAction
                                ' 0 page.
                                If i = TalkStrArr.Count - 1 Then
                                    TalkAction = 0
                                    TalkCounter = 0
                                    ' PerTalk 8 also plays Butcher01 or Butcher02 from the
                                    ' character's sound folder, since Random.Next(1, 3) returns 1
                                    ' or 2. PerTalk 8 and above are then set to -1, which matches
                                    ' no menu case.
                                    If PerTalk = 8 Then
                                        PerTalk = -1
                                        SoundPlay(CharVar.SoundPrefix & "\Butcher0" & SwitchR.Next(1, 3) & ".wav")
                                    ElseIf PerTalk >= 9 Then
                                        PerTalk = -1
                                    End If
                                    DrawMain(1)
                                End If
                            End If
                        End If
                    Next
                    ' One step per call, so the text climbs 1 px per call and a new line starts
                    ' every 10 calls. The scroll speed therefore follows how often DrawTalkBox
                    ' runs.
                    TalkCounter += 1
                    WriteGameText("Close", 145, 120, 7, Color.Gold)
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Writes one row per quest whose state is accepted below, 11 px apart from y 66, in this fixed
    ''' order. RunningTot counts the rows already written. If only the RockQuest and ValorQuest rows
    ''' qualify, they land at y 66 and 77.
    ''' </summary>
    Public Sub QuestGossip()
        Dim RunningTot As Byte = 0
        If GameVars.ButcherQuest = 2 Then
            WriteGameText("The Butcher", 124, 66, 7, Color.White)
            RunningTot += 1
        End If
        If GameVars.OgdenQuest = 2 Then
            WriteGameText("Ogden's Sign", 124, 66 + (RunningTot * 11), 7, Color.White)
            RunningTot += 1
        End If
        If GameVars.LeoricQuest = 2 Then
            WriteGameText("The Curse of King Leoric", 124, 66 + (RunningTot * 11), 7, Color.White)
            RunningTot += 1
        End If
        If GameVars.WaterQuest = 2 Then
            WriteGameText("Poisoned Water Supply", 124, 66 + (RunningTot * 11), 7, Color.White)
            RunningTot += 1
        End If
        ' Some quests accept more than one state: RockQuest 3 or 4; ValorQuest, BlindQuest and
        ' BoneQuest 2 or 3; MushroomQuest and AnvilQuest any value from 3 to 9. The rest accept
        ' only 2.
        If GameVars.RockQuest = 3 Or GameVars.RockQuest = 4 Then
            WriteGameText("The Magic Rock", 124, 66 + (RunningTot * 11), 7, Color.White)
            RunningTot += 1
        End If
        If GameVars.ValorQuest = 2 Or GameVars.ValorQuest = 3 Then
            WriteGameText("Valor", 124, 66 + (RunningTot * 11), 7, Color.White)
            RunningTot += 1
        End If
        If GameVars.BlindQuest = 2 Or GameVars.BlindQuest = 3 Then
            WriteGameText("Halls of the Blind", 124, 66 + (RunningTot * 11), 7, Color.White)
            RunningTot += 1
        End If
        If GameVars.MushroomQuest > 2 And GameVars.MushroomQuest < 10 Then
            WriteGameText("Black Mushroom", 124, 66 + (RunningTot * 11), 7, Color.White)
            RunningTot += 1
        End If
        If GameVars.AnvilQuest > 2 And GameVars.AnvilQuest < 10 Then
            WriteGameText("Anvil of Fury", 124, 66 + (RunningTot * 11), 7, Color.White)
            RunningTot += 1
        End If
        If GameVars.WarlordQuest = 2 Then
            WriteGameText("Warlord of Blood", 124, 66 + (RunningTot * 11), 7, Color.White)
            RunningTot += 1
        End If
        If GameVars.LachdananQuest = 2 Then
            WriteGameText("Lachdanan", 124, 66 + (RunningTot * 11), 7, Color.White)
            RunningTot += 1
        End If
        If GameVars.BoneQuest = 2 Or GameVars.BoneQuest = 3 Then
            WriteGameText("The Chamber of Bone", 124, 66 + (RunningTot * 11), 7, Color.White)
            RunningTot += 1
        End If
        If GameVars.LazarusQuest = 2 Then
            WriteGameText("Archbishop Lazarus", 124, 66 + (RunningTot * 11), 7, Color.White)
            RunningTot += 1
        End If
        If GameVars.DiabloQuest = 2 Then
            WriteGameText("Diablo", 124, 66 + (RunningTot * 11), 7, Color.White)
            RunningTot += 1
        End If
    End Sub
#End Region
#Region "Get Background Images and Strings Functions"
    ''' <summary>
    ''' Bounds-checked read of MapList. Inside 0 to MapLen the stored cell comes back. Outside that
    ''' range a new cell is made whose PicNo is the filler of the current tileset, the same number
    ''' GetMapBackGroundString gives CellBg 0 in that section, so callers can ask about off-map
    ''' neighbours freely.
    ''' </summary>
    Public Function GetMapSquare(ByVal x As SByte, ByVal y As SByte) As MapCell
        Dim NewMap As New MapCell
        ' The parameters are SByte, so -1 and other negative offsets from the screen origin can be
        ' passed straight in.
        If x < 0 Or x > MapLen Or y < 0 Or y > MapLen Then
            'This is for squares outside the edge of the array, this makes them black.
            NewMap.CellBg = 0
            ' The new cell keeps HasObject 0, so nothing beyond the filler picture is drawn on it.
            NewMap.Treasure = 0
            NewMap.HasMonster = False
            NewMap.HasCorpse = 0
            ' The level ranges follow Load_Map's tileset choice: town 2, crypt 33, catacomb 19,
            ' cave 39, hell 20. Levels 30, 31, 33 and 34, and any other number not listed, fall to
            ' the last branch.
            If GameVars.LevelNo = 0 Then
                NewMap.PicNo = "2"
            ElseIf GameVars.LevelNo <= 4 Then
                NewMap.PicNo = "33"
            ElseIf GameVars.LevelNo <= 8 Then
                NewMap.PicNo = "19"
            ElseIf GameVars.LevelNo <= 12 Then
                NewMap.PicNo = "39"
            ElseIf GameVars.LevelNo <= 16 Then
                NewMap.PicNo = "20"
            ElseIf GameVars.LevelNo = 32 Then
                'Type 3 cave
                NewMap.PicNo = "39"
            ElseIf GameVars.LevelNo = 35 Or GameVars.LevelNo = 36 Or GameVars.LevelNo = 37 Or GameVars.LevelNo = 38 Then
                'Type 2 Catacomb
                NewMap.PicNo = "19"
            Else
                'Type 1 crypt
                NewMap.PicNo = "33"
            End If
            ' MapCell is a structure, so the caller gets a copy. Changing the result doesn't
            ' change MapList, which has to be written directly.
            Return NewMap
        Else
            Return MapList(x, y)
        End If
    End Function
    ''' <summary>
    ''' Builds one bitmap by drawing each comma-separated picture number in order, with later
    ''' numbers over earlier ones. Every layer uses the same light value. The caller owns the
    ''' returned bitmap. A PicNo of Nothing, or the empty one of a cell with no picture such as
    ''' CellBg 12, gives a clone of picture 3 in the town and of the tileset's filler, the picture
    ''' GetMapSquare gives cells past the map edge, on other levels.
    ''' </summary>
    Public Function GetMapBackGround(ByVal x As Byte, ByVal y As Byte) As Image
        Dim CellPic As Image
        ' PicNo may hold several numbers, which are drawn in order as layers onto one bitmap.
        Dim FirstNo As String = GetMapSquare(x, y).PicNo
        Dim FirstPos As Short = 0
        Dim NextPos As Short = 0
        Dim Shad As Byte

        ' One light value, taken from this cell's distance to the character, is used for all
        ' layers.
        Shad = GetLightRadValue(x, y)
        If FirstNo <> "" Then
            ' InStr is 1-based and Substring is 0-based, so FirstPos works both as the 1-based
            ' position of the last comma and as the 0-based start of the next number. Trace
            ' "13,15": the comma is at 3, so Substring(0, 2) gives "13" and FirstPos becomes 3. No
            ' further comma is found, and Substring(3, 2) gives "15".
            While InStr(FirstPos + 1, FirstNo, ",") > 0
                NextPos = InStr(FirstPos + 1, FirstNo, ",")
                ' CellPic starts as Nothing, so the first call makes the bitmap and later calls
                ' draw onto it.
                CellPic = NewPicOrOverlay(CellPic, CByte(FirstNo.Substring(FirstPos, NextPos - FirstPos - 1)), Shad)
                FirstPos = NextPos
            End While
            'End rest of string case..
            NextPos = Len(FirstNo)
            ' The last number has no comma after it, so it runs to the end of the string. A single
            ' number with no comma is handled here on its own.
            CellPic = NewPicOrOverlay(CellPic, CByte(FirstNo.Substring(FirstPos, NextPos - FirstPos)), Shad)
        Else
            If GameVars.LevelNo = 0 Then
                ' Cloned because the caller disposes the result, and the shared PicSquares entry
                ' has to survive that.
                CellPic = PicSquares(3).Clone
            Else
                ' GetMapSquare(-1, -1) is off the map on every level, so its PicNo is the tileset
                ' filler.
                CellPic = PicSquares(CInt(GetMapSquare(-1, -1).PicNo)).Clone
            End If
        End If
        Return CellPic
    End Function
    ''' <summary>
    ''' Works out a cell's picture string from its own CellBg and its eight neighbours. The names
    ''' follow the array indexes: Below and Above are x + 1 and x - 1, Right and Left are y + 1 and
    ''' y - 1. A neighbour off the map keeps the SByte default 0, which is also the CellBg
    ''' GetMapSquare reports for cells out of range. Every number returned in a section must be
    ''' below the PicSquares size Load_Map sets for that tileset: 35 for crypt, 21 for catacomb, 39
    ''' for cave and 28 for hell.
    ''' </summary>
    Public Function GetMapBackGroundString(ByVal x As Byte, ByVal y As Byte) As String
        Dim BgAbove, BgBelow, BgLeft, BgRight As SByte
        Dim BgAboveRight, BgBelowRight, BgAboveLeft, BgBelowLeft As SByte
        ' The cell's own CellBg picks the case; the neighbours only choose between variants of it.
        Dim CellBg As SByte = GetMapSquare(x, y).CellBg
        Dim ReturnSt As String = ""

        ' Each neighbour is read only when it lies inside 0 to MapLen; otherwise it keeps 0.
        If x < MapLen Then BgBelow = GetMapSquare(x + 1, y).CellBg
        If x > 0 Then BgAbove = GetMapSquare(x - 1, y).CellBg
        If y < MapLen Then BgRight = GetMapSquare(x, y + 1).CellBg
        If y > 0 Then BgLeft = GetMapSquare(x, y - 1).CellBg

        ' Diagonals need both coordinates in range. BelowRight and AboveLeft are used only in the
        ' cave and hell sections.
        If x < MapLen And y < MapLen Then BgBelowRight = GetMapSquare(x + 1, y + 1).CellBg
        If x > 0 And y > 0 Then BgAboveLeft = GetMapSquare(x - 1, y - 1).CellBg
        If x < MapLen And y > 0 Then BgBelowLeft = GetMapSquare(x + 1, y - 1).CellBg
        If x > 0 And y < MapLen Then BgAboveRight = GetMapSquare(x - 1, y + 1).CellBg

        'CRYPT SECTION
        If GameVars.LevelNo <= 4 Or GameVars.LevelNo = 30 Or GameVars.LevelNo = 31 Or GameVars.LevelNo = 33 Or GameVars.LevelNo = 34 Then
            ' The section tests run in order, and a level takes the first range it fits. This
            ' crypt section also serves 30, 31, 33 and 34, catacomb serves 35 to 38, and cave
            ' serves 32. A level above 16 that no section lists gets the empty string.
            If CellBg = 0 Then
                ReturnSt = "33"
            ElseIf CellBg = 1 Then
                ' And binds tighter than Or, so this reads BgBelow = 9 Or (BgBelow = 14 And
                ' QuestExit()): a 14 counts like a 9 only while QuestExit is True. The same form
                ' recurs in later tests and in the other sections.
                If BgBelow = 9 Or BgBelow = 14 And QuestExit() Then
                    ReturnSt = "21"
                ElseIf BgBelowLeft = 9 Or BgBelowLeft = 14 And QuestExit() Then
                    ' Below is tested before below-left and left, so a cell with 9s on several
                    ' sides takes 21.
                    ReturnSt = "23"
                ElseIf BgLeft = 9 Or BgLeft = 14 And QuestExit() Then
                    ReturnSt = "24"
                ElseIf GameVars.LevelNo = 31 And BgBelow = 14 Then
                    ReturnSt = "29"
                Else
                    ReturnSt = "0"
                End If
            ElseIf CellBg = 2 Then
                ' Right is checked before Left, so a cell with an 8 on both sides gets 17.
                If BgRight = 8 Then
                    'Path diagonal
                    ReturnSt = "17"
                ElseIf BgLeft = 8 Then
                    'Path diagonal
                    ReturnSt = "20"
                ElseIf Not BgAbove = 4 And Not BgRight = 4 And Not BgAboveRight = 4 Then
                    If BgAbove = 4 Or BgRight = 4 Or BgAboveRight = 4 Then
                        ReturnSt = "0"
                    ElseIf (BgBelow = 2 Or BgBelow = 5 Or BgBelow = 6 Or BgBelow = 10 Or BgBelow = 3) And (BgAbove = 2 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10 Or BgAbove = 3) Then
                        ReturnSt = "2"
                        If BgRight = 2 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10 Then
                            ReturnSt += ",4"
                        ElseIf BgRight = 3 Then
                            ReturnSt = "6," & ReturnSt
                        End If
                    ElseIf (BgRight = 2 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10 Or BgRight = 3) And (BgLeft = 2 Or BgLeft = 5 Or BgLeft = 6 Or BgLeft = 10 Or BgLeft = 3) Then
                        ' Horizontal run. An Above wall puts 2 underneath it, and an Above 3 puts
                        ' 5 underneath it.
                        ReturnSt = "4"
                        If BgAbove = 2 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10 Then
                            ReturnSt = "2," & ReturnSt
                        ElseIf BgAbove = 3 Then
                            ReturnSt = "5," & ReturnSt
                        End If
                    ElseIf (BgBelow = 2 Or BgBelow = 5 Or BgBelow = 6 Or BgBelow = 10 Or BgBelow = 3) And (BgLeft = 2 Or BgLeft = 5 Or BgLeft = 6 Or BgLeft = 10 Or BgLeft = 3) Then
                        ' Corner pieces: Below with Left gives the two-layer "1,3", and Right with
                        ' Above gives "2,4". The last two tests don't count 3 as a wall.
                        ReturnSt = "1,3"
                    ElseIf (BgRight = 2 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10 Or BgRight = 3) And (BgAbove = 2 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10 Or BgAbove = 3) Then
                        ReturnSt = "2,4"
                    ElseIf (BgRight = 2 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10) And (BgBelow = 2 Or BgBelow = 5 Or BgBelow = 6 Or BgBelow = 1) Then
                        ReturnSt = "4"
                    ElseIf (BgLeft = 2 Or BgLeft = 5 Or BgLeft = 6 Or BgLeft = 10) And (BgAbove = 2 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10) Then
                        ReturnSt = "2"
                    Else
                        ReturnSt = "0"
                    End If
                ElseIf BgAbove = 4 Or BgRight = 4 Or BgAboveRight = 4 Then
                    ' With a 4 above, right or above-right, only Left and Below decide. Both 2,
                    ' with the 4 above-right, layer "11,10"; Left alone gives 10; Below alone
                    ' gives 11; neither gives "0".
                    If BgLeft = 2 And BgBelow = 2 And BgAboveRight = 4 Then
                        'Trees
                        ReturnSt = "11,10"
                    ElseIf BgLeft = 2 Then
                        'Trees
                        ReturnSt = "10"
                    ElseIf BgBelow = 2 Then
                        'Trees
                        ReturnSt = "11"
                    Else
                        'empty
                        ReturnSt = "0"
                    End If
                Else
                    'empty
                    ReturnSt = "0"
                End If
            ElseIf CellBg = 3 Then
                ' CellBg 3 builds its string from every side instead of stopping at the first
                ' match: Below or Above gives 5, Right puts 6 in front, and Left appends 6. Trace
                ' Above 2 and Left 2: "5", then "5,6".
                If BgBelow = 2 Or BgBelow = 3 Or BgBelow = 5 Or BgBelow = 6 Or BgBelow = 10 Then
                    ReturnSt = "5"
                End If
                If BgAbove = 2 Or BgAbove = 3 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10 Then
                    ReturnSt = "5"
                End If
                If BgRight = 2 Or BgRight = 3 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10 Then
                    If ReturnSt = "" Then
                        ReturnSt = "6"
                    Else
                        ReturnSt = "6," & ReturnSt
                    End If
                End If
                If BgLeft = 2 Or BgLeft = 3 Or BgLeft = 5 Or BgLeft = 6 Or BgLeft = 10 Then
                    If ReturnSt = "" Then
                        ReturnSt = "6"
                    Else
                        ReturnSt &= ",6"
                    End If
                End If
                ' These corner rules run after the sides and replace the whole string. When more
                ' than one matches, the last one wins.
                If BgLeft = 3 And BgBelow = 3 Then
                    ReturnSt = "7"
                End If
                If BgLeft = 3 And BgAbove = 3 And Not BgRight = 3 Then
                    ReturnSt = "5"
                End If
                If BgRight = 3 And BgBelow = 3 And Not BgAbove = 3 Then
                    ReturnSt = "6"
                End If
                ' With no wall-like neighbour on any side the string is still empty, and it
                ' becomes 9.
                If ReturnSt = "" Then
                    'Stump
                    ReturnSt = "9"
                End If
            ElseIf CellBg = 4 Then
                ' A 4 cell under an 8 takes 18; every other 4 cell takes 12.
                If BgAbove = 8 Then
                    ReturnSt = "18"
                Else
                    ReturnSt = "12"
                End If
            ElseIf CellBg = 5 Then
                'Door
                If (BgBelow = 2 Or BgBelow = 5 Or BgBelow = 6 Or BgBelow = 10) And (BgAbove = 2 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10) Then
                    ' Doors: walls Below and Above give 13, walls Right and Left give 14, and
                    ' neither gives "0". Only 2, 5, 6 and 10 count as walls here; 3 does not.
                    ReturnSt = "13"
                ElseIf (BgRight = 2 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10) And (BgLeft = 2 Or BgLeft = 5 Or BgLeft = 6 Or BgLeft = 10) Then
                    ReturnSt = "14"
                Else
                    ReturnSt = "0"
                End If
            ElseIf CellBg = 6 Then
                'Door Open
                If (BgBelow = 2 Or BgBelow = 5 Or BgBelow = 6 Or BgBelow = 10) And (BgAbove = 2 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10) Then
                    ' The open door (CellBg 6) layers 15 or 16 over the closed picture for the
                    ' same direction. OpenDoor and CloseDoor therefore only need to change CellBg
                    ' and recompute.
                    ReturnSt = "13,15"
                ElseIf (BgRight = 2 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10) And (BgLeft = 2 Or BgLeft = 5 Or BgLeft = 6 Or BgLeft = 10) Then
                    ReturnSt = "14,16"
                Else
                    ReturnSt = "0"
                End If
            ElseIf CellBg = 7 Then
                ' The cases from here to 13 map straight to one picture whatever the neighbours
                ' are. CellBg 12 sets nothing and returns the empty string.
                ReturnSt = "35"
            ElseIf CellBg = 8 Then
                ReturnSt = "19"
            ElseIf CellBg = 9 Then
                ReturnSt = "22"
            ElseIf CellBg = 10 Then
                If (BgBelow = 2 Or BgBelow = 5 Or BgBelow = 6 Or BgBelow = 10) And (BgAbove = 2 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10) Then
                    ReturnSt = "27"
                ElseIf (BgRight = 2 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10) And (BgLeft = 2 Or BgLeft = 5 Or BgLeft = 6 Or BgLeft = 10) Then
                    ReturnSt = "28"
                Else
                    ReturnSt = "0"
                End If
            ElseIf CellBg = 11 Then
                ReturnSt = "26"
            ElseIf CellBg = 12 Then
                'No picture
            ElseIf CellBg = 13 Then
                ReturnSt = "34"
            ElseIf CellBg = 14 Then
                ' A 14 draws as 22, the same picture as a 9, while QuestExit is True. Level 31 has
                ' its own 30, and otherwise the cell gets "0".
                If QuestExit() Then
                    ReturnSt = "22"
                ElseIf GameVars.LevelNo = 31 Then
                    ReturnSt = "30"
                Else
                    ReturnSt = "0"
                End If
            Else
                ' Unlisted CellBg values get 33, the same as CellBg 0.
                ReturnSt = "33"
            End If

            'CATACOMB SECTION
        ElseIf GameVars.LevelNo <= 8 Or GameVars.LevelNo = 35 Or GameVars.LevelNo = 36 Or GameVars.LevelNo = 37 Or GameVars.LevelNo = 38 Then
            ' Catacomb: the same structure as the crypt with its own numbers. It adds handling of
            ' 14 and 15 on level 5 and uses 21 for the Right/Above corner.
            If CellBg = 0 Then
                ReturnSt = "19"
            ElseIf CellBg = 1 Then
                ' On level 5 a 14 on the left counts like an 8 on the right. The next test reads
                ' BgBelow = 9 Or (14 And QuestExit()) Or (15 And level 5), since And binds tighter
                ' than Or.
                If BgRight = 8 Or (BgLeft = 14 And GameVars.LevelNo = 5) Then
                    ReturnSt = "13"
                ElseIf BgBelow = 9 Or BgBelow = 14 And QuestExit() Or BgBelow = 15 And GameVars.LevelNo = 5 Then
                    'exit
                    ReturnSt = "16"
                Else
                    'Holder img
                    ReturnSt = "0"
                End If
            ElseIf CellBg = 2 Then
                If Not BgAbove = 4 And Not BgRight = 4 And Not BgAboveRight = 4 Then
                    If BgAbove = 4 Or BgRight = 4 Or BgAboveRight = 4 Then
                        'empty
                        ReturnSt = "0"
                    ElseIf (BgBelow = 2 Or BgBelow = 5 Or BgBelow = 6 Or BgBelow = 10 Or BgBelow = 3) And (BgAbove = 2 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10 Or BgAbove = 3) Then
                        ' Same wall patterns as the crypt. Trace Below 2, Above 2, Right 3: the
                        ' result is "4,1".
                        ReturnSt = "1"
                        If BgRight = 2 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10 Then
                            ReturnSt += ",2"
                        ElseIf BgRight = 3 Then
                            ReturnSt = "4," & ReturnSt
                        End If
                    ElseIf (BgRight = 2 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10 Or BgRight = 3) And (BgLeft = 2 Or BgLeft = 5 Or BgLeft = 6 Or BgLeft = 10 Or BgLeft = 3) Then
                        ReturnSt = "2"
                        If BgAbove = 2 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10 Then
                            ReturnSt = "1," & ReturnSt
                        ElseIf BgAbove = 3 Then
                            ReturnSt = "3," & ReturnSt
                        End If
                    ElseIf (BgBelow = 2 Or BgBelow = 5 Or BgBelow = 6 Or BgBelow = 10 Or BgBelow = 3) And (BgLeft = 2 Or BgLeft = 5 Or BgLeft = 6 Or BgLeft = 10 Or BgLeft = 3) Then
                        ReturnSt = "5"
                    ElseIf (BgRight = 2 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10 Or BgRight = 3) And (BgAbove = 2 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10 Or BgAbove = 3) Then
                        ReturnSt = "21"
                    ElseIf (BgRight = 2 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10) And (BgBelow = 2 Or BgBelow = 5 Or BgBelow = 6 Or BgBelow = 1) Then
                        ReturnSt = "2"
                    ElseIf (BgLeft = 2 Or BgLeft = 5 Or BgLeft = 6 Or BgLeft = 10) And (BgAbove = 2 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10) Then
                        ReturnSt = "1"
                    Else
                        'empty
                        ReturnSt = "0"
                    End If
                ElseIf BgAbove = 4 Or BgRight = 4 Or BgAboveRight = 4 Then
                    ' Same rule as the crypt, using 6 and 7. Both Left and Below 2, with a 4
                    ' above-right, layer "7,6".
                    If BgLeft = 2 And BgBelow = 2 And BgAboveRight = 4 Then
                        'Trees
                        ReturnSt = "7,6"
                    ElseIf BgLeft = 2 Then
                        'Trees
                        ReturnSt = "6"
                    ElseIf BgBelow = 2 Then
                        'Trees
                        ReturnSt = "7"
                    Else
                        'empty
                        ReturnSt = "0"
                    End If
                Else
                    'empty
                    ReturnSt = "0"
                End If
            ElseIf CellBg = 3 Then
                ' Same side-by-side build as the crypt, using 3 and 4. With no wall-like side the
                ' cell gets 5, which is also the Left 3 / Below 3 corner picture.
                If BgBelow = 2 Or BgBelow = 3 Or BgBelow = 5 Or BgBelow = 6 Or BgBelow = 10 Then
                    ReturnSt = "3"
                End If
                If BgAbove = 2 Or BgAbove = 3 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10 Then
                    ReturnSt = "3"
                End If
                If BgRight = 2 Or BgRight = 3 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10 Then
                    If ReturnSt = "" Then
                        ReturnSt = "4"
                    Else
                        ReturnSt = "4," & ReturnSt
                    End If
                End If
                If BgLeft = 2 Or BgLeft = 3 Or BgLeft = 5 Or BgLeft = 6 Or BgLeft = 10 Then
                    If ReturnSt = "" Then
                        ReturnSt = "4"
                    Else
                        ReturnSt &= ",4"
                    End If
                End If
                If BgLeft = 3 And BgBelow = 3 Then
                    ReturnSt = "5"
                End If
                If BgLeft = 3 And BgAbove = 3 And Not BgRight = 3 Then
                    ReturnSt = "3"
                End If
                If BgRight = 3 And BgBelow = 3 And Not BgAbove = 3 Then
                    ReturnSt = "4"
                End If
                If ReturnSt = "" Then
                    'Stump
                    ReturnSt = "5"
                End If
            ElseIf CellBg = 4 Then
                ' Every catacomb 4 cell gets 8; there is no 8-above variant here.
                ReturnSt = "8"
            ElseIf CellBg = 5 Then
                'Doorway
                If (BgBelow = 2 Or BgBelow = 5 Or BgBelow = 6 Or BgBelow = 10) And (BgAbove = 2 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10) Then
                    ReturnSt = "9"
                ElseIf (BgRight = 2 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10) And (BgLeft = 2 Or BgLeft = 5 Or BgLeft = 6 Or BgLeft = 10) Then
                    ReturnSt = "10"
                Else
                    ReturnSt = "0"
                End If
            ElseIf CellBg = 6 Then
                If (BgBelow = 2 Or BgBelow = 5 Or BgBelow = 6 Or BgBelow = 10) And (BgAbove = 2 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10) Then
                    ReturnSt = "9,11"
                ElseIf (BgRight = 2 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10) And (BgLeft = 2 Or BgLeft = 5 Or BgLeft = 6 Or BgLeft = 10) Then
                    ReturnSt = "10,12"
                Else
                    ReturnSt = "0"
                End If
            ElseIf CellBg = 7 Then
                ReturnSt = "20"
            ElseIf CellBg = 8 Then
                ReturnSt = "14"
            ElseIf CellBg = 9 Then
                ReturnSt = "15"
            ElseIf CellBg = 10 Then
                ' CellBg 10 here uses the wall patterns of CellBg 2, not door pictures. When a 4
                ' is above, right or above-right, no branch assigns anything, so the result is the
                ' empty string.
                If Not BgAbove = 4 And Not BgRight = 4 And Not BgAboveRight = 4 Then
                    If BgAbove = 4 Or BgRight = 4 Or BgAboveRight = 4 Then
                        'empty
                        ReturnSt = "0"
                    ElseIf (BgBelow = 2 Or BgBelow = 5 Or BgBelow = 6 Or BgBelow = 10 Or BgBelow = 3) And (BgAbove = 2 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10 Or BgAbove = 3) Then
                        ReturnSt = "1"
                        If BgRight = 2 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10 Then
                            ReturnSt += ",2"
                        ElseIf BgRight = 3 Then
                            ReturnSt = "4," & ReturnSt
                        End If
                    ElseIf (BgRight = 2 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10 Or BgRight = 3) And (BgLeft = 2 Or BgLeft = 5 Or BgLeft = 6 Or BgLeft = 10 Or BgLeft = 3) Then
                        ReturnSt = "2"
                        If BgAbove = 2 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10 Then
                            ReturnSt = "1," & ReturnSt
                        ElseIf BgAbove = 3 Then
                            ReturnSt = "3," & ReturnSt
                        End If
                    ElseIf (BgBelow = 2 Or BgBelow = 5 Or BgBelow = 6 Or BgBelow = 10 Or BgBelow = 3) And (BgLeft = 2 Or BgLeft = 5 Or BgLeft = 6 Or BgLeft = 10 Or BgLeft = 3) Then
                        ReturnSt = "5"
                    ElseIf (BgRight = 2 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10 Or BgRight = 3) And (BgAbove = 2 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10 Or BgAbove = 3) Then
                        ReturnSt = "21"
                    ElseIf (BgRight = 2 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10) And (BgBelow = 2 Or BgBelow = 5 Or BgBelow = 6 Or BgBelow = 1) Then
                        ReturnSt = "2"
                    ElseIf (BgLeft = 2 Or BgLeft = 5 Or BgLeft = 6 Or BgLeft = 10) And (BgAbove = 2 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10) Then
                        ReturnSt = "1"
                    Else
                        ReturnSt = "0"
                    End If
                End If
            ElseIf CellBg = 11 Then
                ReturnSt = "17"
            ElseIf CellBg = 12 Then
                'No picture
            ElseIf CellBg = 13 Then
                ReturnSt = "18"
            ElseIf CellBg = 14 Then
                ' On level 5, 14 draws as 14 and 15 as 15, the pictures this section gives CellBg
                ' 8 and 9. On other levels 14 follows QuestExit and 15 gets "0".
                If GameVars.LevelNo = 5 Then
                    'Library entry
                    ReturnSt = "14"
                ElseIf QuestExit() Then
                    ReturnSt = "15"
                Else
                    ReturnSt = "0"
                End If
            ElseIf CellBg = 15 Then
                If GameVars.LevelNo = 5 Then
                    'Library exit
                    ReturnSt = "15"
                Else
                    ReturnSt = "0"
                End If
            Else
                ' Unlisted values get 19, the same as CellBg 0.
                ReturnSt = "19"
            End If

            '******************************************* CAVE 9-12 MAP SECTION ****************************************
        ElseIf GameVars.LevelNo <= 12 Or GameVars.LevelNo = 32 Then
            ' Cave: every CellBg 1 cell gets "0", and CellBg 2 handles entry and exit neighbours
            ' itself.
            If CellBg = 0 Then
                ReturnSt = "39"
            ElseIf CellBg = 1 Then
                ReturnSt = "0"
            ElseIf CellBg = 2 Then
                If Not BgAbove = 4 And Not BgRight = 4 And Not BgAboveRight = 4 Then
                    If BgAbove = 4 Or BgRight = 4 Or BgAboveRight = 4 Then
                        'empty
                        ReturnSt = "0"
                    ElseIf BgLeft = 8 Or BgLeft = 14 And GameVars.LevelNo = 9 Then
                        ' An 8 on the left, or a 14 on the left on level 9, gives 32. A 9 below,
                        ' or a 14 below while QuestExit is True, gives 29. Both tests come before
                        ' the wall patterns.
                        ReturnSt = "32"
                    ElseIf BgBelow = 9 Or BgBelow = 14 And QuestExit() Then
                        'exit
                        ReturnSt = "29"
                    ElseIf (BgBelow = 2 Or BgBelow = 5 Or BgBelow = 6 Or BgBelow = 10 Or BgBelow = 3) And (BgAbove = 2 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10 Or BgAbove = 3 Or BgAbove = 9) Then
                        ' For the vertical run, Above may also be 9. A 7 on the right then
                        ' replaces the whole string with 22 instead of adding a layer.
                        ReturnSt = "1"
                        If BgRight = 2 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10 Then
                            ReturnSt += ",2"
                        ElseIf BgRight = 7 Then
                            ReturnSt = "22"
                        End If
                    ElseIf (BgRight = 2 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10 Or BgRight = 3 Or BgRight = 8) And (BgLeft = 2 Or BgLeft = 5 Or BgLeft = 6 Or BgLeft = 10 Or BgLeft = 3) Then
                        ' Right 8 also counts as a wall for the horizontal run, and an Above 7
                        ' replaces the string with 23.
                        ReturnSt = "2"
                        If BgAbove = 2 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10 Then
                            ReturnSt = "1," & ReturnSt
                        ElseIf BgAbove = 7 Then
                            ReturnSt = "23"
                        End If
                    ElseIf (BgBelow = 2 Or BgBelow = 5 Or BgBelow = 6 Or BgBelow = 10 Or BgBelow = 3) And (BgLeft = 2 Or BgLeft = 5 Or BgLeft = 6 Or BgLeft = 10 Or BgLeft = 3) Then
                        ' Corners change when the diagonal cell is a 4: above-right for these two
                        ' tests, and below-right and above-left for the two after them.
                        If BgAboveRight = 4 Then
                            ReturnSt = "11"
                        Else
                            ReturnSt = "13"
                        End If
                    ElseIf (BgRight = 2 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10 Or BgRight = 3) And (BgAbove = 2 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10 Or BgAbove = 3) Then
                        If BgAboveRight = 4 Then
                            ReturnSt = "6,7"
                        Else
                            ReturnSt = "12"
                        End If
                    ElseIf (BgRight = 2 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10) And (BgBelow = 2 Or BgBelow = 5 Or BgBelow = 6 Or BgBelow = 1) Then
                        If BgBelowRight = 4 Then
                            ReturnSt = "14"
                        Else
                            ReturnSt = "1"
                        End If
                    ElseIf (BgLeft = 2 Or BgLeft = 5 Or BgLeft = 6 Or BgLeft = 10) And (BgAbove = 2 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10) Then
                        If BgAboveLeft = 4 Then
                            ReturnSt = "15"
                        Else
                            ReturnSt = "2"
                        End If
                    Else
                        'empty
                        ReturnSt = "0"
                    End If
                ElseIf BgAbove = 4 Or BgRight = 4 Or BgAboveRight = 4 Then
                    ' With a 4 above, right or above-right, the cave adds the Right/Below and
                    ' Left/Above corners, again switching on a 4 below-right or above-left.
                    If BgLeft = 2 And BgBelow = 2 And BgAboveRight = 4 Then
                        ReturnSt = "11"
                    ElseIf BgRight = 2 And BgBelow = 2 Then
                        If BgBelowRight = 4 Then
                            ReturnSt = "14"
                        Else
                            ReturnSt = "1"
                        End If
                    ElseIf BgLeft = 2 And BgAbove = 2 Then
                        If BgAboveLeft = 4 Then
                            ReturnSt = "15"
                        Else
                            ReturnSt = "2"
                        End If
                    ElseIf BgLeft = 2 Then
                        ReturnSt = "6"
                    ElseIf BgBelow = 2 Then
                        ReturnSt = "7"
                    Else
                        'empty
                        ReturnSt = "0"
                    End If
                Else
                    'empty
                    ReturnSt = "0"
                End If
            ElseIf CellBg = 3 Then
                ' Unlike crypt and catacomb, CellBg 3 here takes only the first matching side:
                ' Below gives 3, Above 4, Right 9, Left 10, and none 5.
                If BgBelow = 2 Or BgBelow = 3 Or BgBelow = 5 Or BgBelow = 6 Or BgBelow = 10 Then
                    ReturnSt = "3"
                ElseIf BgAbove = 2 Or BgAbove = 3 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10 Then
                    ReturnSt = "4"
                ElseIf BgRight = 2 Or BgRight = 3 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10 Then
                    ReturnSt = "9"
                ElseIf BgLeft = 2 Or BgLeft = 3 Or BgLeft = 5 Or BgLeft = 6 Or BgLeft = 10 Then
                    ReturnSt &= "10"
                Else
                    ReturnSt = "5"
                End If
            ElseIf CellBg = 4 Then
                'CaveStump
                If BgAbove = 8 Then
                    ReturnSt = "34"
                ElseIf BgAboveLeft = 8 Then
                    ReturnSt = "33"
                Else
                    ReturnSt = "8"
                End If
            ElseIf CellBg = 7 Then
                ' CellBg 7 picks by which of the four sides are also 7. All four give 28. Three
                ' sides give 24 to 27, by the missing one. Below or Above paired with Right or
                ' Left gives 18 to 21. Otherwise any vertical 7 gives 17, any horizontal 7 gives
                ' 16, and none gives 28. Using &= on the empty string is the same as =.
                If BgBelow = 7 And BgAbove = 7 And BgRight = 7 And BgLeft = 7 Then
                    ReturnSt &= "28"
                ElseIf BgBelow = 7 And BgAbove = 7 And BgRight = 7 And Not BgLeft = 7 Then
                    ReturnSt &= "24"
                ElseIf BgBelow = 7 And BgAbove = 7 And Not BgRight = 7 And BgLeft = 7 Then
                    ReturnSt &= "27"
                ElseIf BgBelow = 7 And Not BgAbove = 7 And BgRight = 7 And BgLeft = 7 Then
                    ReturnSt &= "26"
                ElseIf Not BgBelow = 7 And BgAbove = 7 And BgRight = 7 And BgLeft = 7 Then
                    ReturnSt &= "25"
                ElseIf BgBelow = 7 And Not BgAbove = 7 And BgRight = 7 And Not BgLeft = 7 Then
                    ReturnSt &= "20"
                ElseIf BgBelow = 7 And Not BgAbove = 7 And Not BgRight = 7 And BgLeft = 7 Then
                    ReturnSt &= "21"
                ElseIf Not BgBelow = 7 And BgAbove = 7 And BgRight = 7 And Not BgLeft = 7 Then
                    ReturnSt &= "18"
                ElseIf Not BgBelow = 7 And BgAbove = 7 And Not BgRight = 7 And BgLeft = 7 Then
                    ReturnSt &= "19"
                ElseIf BgBelow = 7 Or BgAbove = 7 Then
                    ReturnSt &= "17"
                ElseIf BgRight = 7 Or BgLeft = 7 Then
                    ReturnSt &= "16"
                Else
                    ReturnSt &= "28"
                End If
            ElseIf CellBg = 8 Then
                ' 8 and 9 get the fixed pictures 31 and 30.
                ReturnSt = "31"
            ElseIf CellBg = 9 Then
                ReturnSt = "30"
            ElseIf CellBg = 10 Then
                ' CellBg 10 is a door-style case here: walls Below and Above give 36, walls Right
                ' and Left give 35.
                If (BgBelow = 2 Or BgBelow = 5 Or BgBelow = 6 Or BgBelow = 10) And (BgAbove = 2 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10) Then
                    ReturnSt = "36"
                ElseIf (BgRight = 2 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10) And (BgLeft = 2 Or BgLeft = 5 Or BgLeft = 6 Or BgLeft = 10) Then
                    ReturnSt = "35"
                Else
                    ReturnSt = "0"
                End If
            ElseIf CellBg = 11 Then
                ReturnSt = "37"
            ElseIf CellBg = 12 Then
                'No picture
            ElseIf CellBg = 13 Then
                ReturnSt = "38"
            ElseIf CellBg = 14 Then
                ' On level 9 a 14 takes 31, the same picture as an 8.
                If GameVars.LevelNo = 9 Then
                    'To prevent caves being flooded
                    ReturnSt = "31"
                ElseIf QuestExit() Then
                    ReturnSt = "30"
                Else
                    ReturnSt = "0"
                End If
            Else
                ' CellBg 5 and 6 have no case in this section, so like any unlisted value they get
                ' the filler 39.
                ReturnSt = "39"
            End If

            'HELL SECTION
        ElseIf GameVars.LevelNo <= 16 Then
            ' Hell: CellBg 5, 6, 7 and 10 have no case here, so they get 20 along with the other
            ' unlisted values.
            If CellBg = 0 Then
                ReturnSt = "20"
            ElseIf CellBg = 1 Then
                ' Tests run in order: an 8 on the left, right or above first, then a 9, or an
                ' active 14, below, below-right, left, right or above. The first match wins.
                If BgLeft = 8 Or BgLeft = 14 And GameVars.LevelNo = 5 Then
                    ReturnSt = "14"
                ElseIf BgRight = 8 Or BgRight = 14 And GameVars.LevelNo = 5 Then
                    ReturnSt = "16"
                ElseIf BgAbove = 8 Or BgAbove = 14 And GameVars.LevelNo = 5 Then
                    ReturnSt = "17"
                ElseIf BgBelow = 9 Or BgBelow = 14 And QuestExit() Then
                    ReturnSt = "24"
                ElseIf BgBelowRight = 9 Or BgBelowRight = 14 And QuestExit() Then
                    ReturnSt = "28"
                ElseIf BgLeft = 9 Or BgLeft = 14 And QuestExit() Then
                    ReturnSt = "22"
                ElseIf BgRight = 9 Or BgRight = 14 And QuestExit() Then
                    ReturnSt = "26"
                ElseIf BgAbove = 9 Or BgAbove = 14 And QuestExit() Then
                    ReturnSt = "27"
                Else
                    'Holder img
                    ReturnSt = "0"
                End If
            ElseIf CellBg = 2 Then
                ' Same wall patterns with hell numbers, without the Right 3 or Above 3 layers.
                ' Right 8 counts as a wall for the horizontal run.
                If Not BgAbove = 4 And Not BgRight = 4 And Not BgAboveRight = 4 Then
                    If BgAbove = 4 Or BgRight = 4 Or BgAboveRight = 4 Then
                        'empty
                        ReturnSt = "0"
                    ElseIf (BgBelow = 2 Or BgBelow = 5 Or BgBelow = 6 Or BgBelow = 10 Or BgBelow = 3) And (BgAbove = 2 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10 Or BgAbove = 3) Then
                        ReturnSt = "1"
                        If BgRight = 2 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10 Then
                            ReturnSt += ",2"
                        End If
                    ElseIf (BgRight = 2 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10 Or BgRight = 3 Or BgRight = 8) And (BgLeft = 2 Or BgLeft = 5 Or BgLeft = 6 Or BgLeft = 10 Or BgLeft = 3) Then
                        ReturnSt = "2"
                        If BgAbove = 2 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10 Then
                            ReturnSt = "1," & ReturnSt
                        End If
                    ElseIf (BgBelow = 2 Or BgBelow = 5 Or BgBelow = 6 Or BgBelow = 10 Or BgBelow = 3) And (BgLeft = 2 Or BgLeft = 5 Or BgLeft = 6 Or BgLeft = 10 Or BgLeft = 3) Then
                        ' Corner pieces switch when the cell above-right is a 4.
                        If BgAboveRight = 4 Then
                            ReturnSt = "9"
                        Else
                            ReturnSt = "4,5"
                        End If
                    ElseIf (BgRight = 2 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10 Or BgRight = 3) And (BgAbove = 2 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10 Or BgAbove = 3) Then
                        If BgAboveRight = 4 Then
                            ReturnSt = "10,11"
                        Else
                            ReturnSt = "8"
                        End If
                    ElseIf (BgRight = 2 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10) And (BgBelow = 2 Or BgBelow = 5 Or BgBelow = 6 Or BgBelow = 1) Then
                        ReturnSt = "2"
                    ElseIf (BgLeft = 2 Or BgLeft = 5 Or BgLeft = 6 Or BgLeft = 10) And (BgAbove = 2 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10) Then
                        ReturnSt = "1"
                    Else
                        'empty
                        ReturnSt = "0"
                    End If
                ElseIf BgAbove = 4 Or BgRight = 4 Or BgAboveRight = 4 Then
                    ' With a 4 above, right or above-right: both Left and Below 2, with a 4
                    ' above-right, layer "10,11". Right/Below gives 1, Left/Above 2, Left alone
                    ' 11, and Below alone 10.
                    If BgLeft = 2 And BgBelow = 2 And BgAboveRight = 4 Then
                        ReturnSt = "10,11"
                    ElseIf BgRight = 2 And BgBelow = 2 Then
                        ReturnSt = "1"
                    ElseIf BgLeft = 2 And BgAbove = 2 Then
                        ReturnSt = "2"
                    ElseIf BgLeft = 2 Then
                        ReturnSt = "11"
                    ElseIf BgBelow = 2 Then
                        ReturnSt = "10"
                    Else
                        'empty
                        ReturnSt = "0"
                    End If
                Else
                    'empty
                    ReturnSt = "0"
                End If
            ElseIf CellBg = 3 Then
                ' First matching side only, as in the cave: Below gives 4, Above 6, Right 7, Left
                ' 5, and none 3.
                If BgBelow = 2 Or BgBelow = 3 Or BgBelow = 5 Or BgBelow = 6 Or BgBelow = 10 Then
                    ReturnSt = "4"
                ElseIf BgAbove = 2 Or BgAbove = 3 Or BgAbove = 5 Or BgAbove = 6 Or BgAbove = 10 Then
                    ReturnSt = "6"
                ElseIf BgRight = 2 Or BgRight = 3 Or BgRight = 5 Or BgRight = 6 Or BgRight = 10 Then
                    ReturnSt = "7"
                ElseIf BgLeft = 2 Or BgLeft = 3 Or BgLeft = 5 Or BgLeft = 6 Or BgLeft = 10 Then
                    ReturnSt &= "5"
                Else
                    ReturnSt = "3"
                End If
            ElseIf CellBg = 4 Then
                ' A 4 cell under an 8 takes 11, one diagonally under it (an 8 above-left) takes
                ' 10, and all others take 12.
                If BgAbove = 8 Then
                    ReturnSt = "11"
                ElseIf BgAboveLeft = 8 Then
                    ReturnSt = "10"
                Else
                    ReturnSt = "12"
                End If
            ElseIf CellBg = 8 Then
                ReturnSt = "15"
            ElseIf CellBg = 9 Then
                ReturnSt = "25"
            ElseIf CellBg = 11 Then
                ReturnSt = "18"
            ElseIf CellBg = 12 Then
                'No picture
            ElseIf CellBg = 13 Then
                ReturnSt = "19"
            ElseIf CellBg = 14 Then
                ' On level 13 a 14 draws as 15, the 8 picture; on other levels it follows
                ' QuestExit.
                If GameVars.LevelNo = 13 Then
                    ReturnSt = "15"
                ElseIf QuestExit() Then
                    ReturnSt = "25"
                Else
                    ReturnSt = "0"
                End If
            Else
                ReturnSt = "20"
            End If
        End If

        ' The result is empty for CellBg 12, for catacomb 10 next to a 4, and for any level
        ' outside every section. GetMapBackGround draws the filler for an empty string.
        Return ReturnSt
    End Function
    ''' <summary>
    ''' True on levels where GetMapBackGroundString draws CellBg 14 as an exit. Levels 3, 4 and 6
    ''' always qualify; levels 2, 5, 7 and 8 qualify once ButcherQuest, ValorQuest, BlindQuest or
    ''' ZharQuest respectively is above 0. Every other level, quest levels 30 and up included, gives
    ''' False.
    ''' </summary>
    Public Function QuestExit() As Boolean
        If GameVars.LevelNo = 2 And GameVars.ButcherQuest > 0 Then
            Return True
        ElseIf GameVars.LevelNo = 3 Then
            Return True
        ElseIf GameVars.LevelNo = 4 Then
            Return True
        ElseIf GameVars.LevelNo = 5 And GameVars.ValorQuest > 0 Then
            Return True
        ElseIf GameVars.LevelNo = 6 Then
            Return True
        ElseIf GameVars.LevelNo = 7 And GameVars.BlindQuest > 0 Then
            Return True
        ElseIf GameVars.LevelNo = 8 And GameVars.ZharQuest > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Builds the town's PicNo values from a fixed layout in code instead of the neighbour rules.
    ''' Each cell runs down one long If chain, and the first matching branch wins. Many branches
    ''' also set CellBg; where a branch sets only PicNo, the CellBg read from Town.dia stays. Cells
    ''' that match no branch get PicNo 0.
    ''' </summary>
    Public Sub MakeTownMapBackGround()
        For y As Byte = 0 To MapLen
            For X As Byte = 0 To MapLen
                ' And binds tighter than Or, so every X = a And y = b pair is one test and Or
                ' joins the pairs.
                If X = 25 And y = 2 Or X = 25 And y = 3 Or X = 25 And y = 4 Or X = 25 And y = 5 Or X = 25 And y = 8 Or X = 25 And y = 9 Or X = 25 And y = 10 Or X = 14 And y = 12 Or X = 14 And y = 13 Or X = 27 And y = 12 Or X = 31 And y = 14 Or X = 31 And y = 15 Or X = 31 And y = 16 Or X = 31 And y = 17 Or X = 31 And y = 18 Or X = 31 And y = 19 Or X = 31 And y = 20 Or X = 31 And y = 21 Or X = 31 And y = 22 Or X = 31 And y = 23 Or X = 31 And y = 24 Or X = 31 And y = 26 Or X = 31 And y = 27 Or X = 31 And y = 28 Or X = 31 And y = 29 Or X = 31 And y = 30 Then
                    ' PicNo is a String, so the number is stored as its text, here "1".
                    MapList(X, y).PicNo = 1
                    MapList(X, y).CellBg = 2
                ElseIf X = 26 And y = 11 Or X = 15 And y = 12 Or X = 28 And y = 13 Or X = 29 And y = 13 Or X = 30 And y = 13 Then
                    MapList(X, y).PicNo = 21
                    MapList(X, y).CellBg = 2
                ElseIf X = 27 And y = 11 Or X = 31 And y = 13 Then
                    MapList(X, y).PicNo = 22
                    MapList(X, y).CellBg = 2
                ElseIf X = 0 And y = 0 Or X = 0 And y = 5 Or X = 24 And y = 21 Or X = 7 And y = 20 Or X = 11 And y = 6 Or X = 0 And y = 2 Or X = 11 And y = 1 Or X = 12 And y = 1 Or X = 24 And y = 0 Or X = 23 And (y = 0 Or y = 1) Or X = 22 And (y = 0 Or y = 1) Or X = 21 And (y = 0 Or y = 1) Or X = 20 And (y = 0 Or y = 1 Or y = 2) Or X = 19 And (y = 0 Or y = 1) Or X = 18 And (y = 0 Or y = 1) Or X = 18 And (y = 0 Or y = 1) Or X = 17 And y = 0 Or X = 16 And y = 0 Or X = 15 And y = 0 Or X = 14 And (y = 0 Or y = 1) Or X = 13 And (y = 0 Or y = 1) Or X = 12 And (y = 0 Or y = 1) Or X = 11 And (y = 0 Or y = 1) Or X = 10 And (y = 0 Or y = 1) Or X = 9 And (y = 0 Or y = 1 Or y = 2 Or y = 3) Or X = 8 And (y = 0 Or y = 1) Or X = 7 And (y = 0 Or y = 1 Or y = 2 Or y = 3 Or y = 4) Or X = 6 And (y = 0 Or y = 1 Or y = 2 Or y = 3 Or y = 4 Or y = 5 Or y = 6) Or X = 5 And (y = 0 Or y = 1 Or y = 2 Or y = 3 Or y = 4 Or y = 5 Or y = 6 Or y = 7 Or y = 8) Or X = 4 And (y = 0 Or y = 1 Or y = 2 Or y = 3 Or y = 4 Or y = 5 Or y = 6 Or y = 7 Or y = 8 Or y = 9) Or X = 3 And (y = 0 Or y = 1 Or y = 2 Or y = 3 Or y = 4 Or y = 5 Or y = 6 Or y = 7 Or y = 8 Or y = 9 Or y = 10) Or X = 2 And (y = 0 Or y = 1 Or y = 2 Or y = 3 Or y = 4 Or y = 5 Or y = 6 Or y = 7 Or y = 8 Or y = 9 Or y = 10) Or X = 1 And (y = 0 Or y = 1 Or y = 2 Or y = 3 Or y = 4 Or y = 5 Or y = 6 Or y = 7 Or y = 8 Or y = 9 Or y = 10) Or X = 0 And (y = 0 Or y = 1 Or y = 2 Or y = 3 Or y = 4 Or y = 5 Or y = 6 Or y = 7 Or y = 8 Or y = 9 Or y = 10) Then
                    MapList(X, y).PicNo = 2
                    MapList(X, y).CellBg = 2
                ElseIf X = 23 And y = 8 Or X = 24 And y = 22 Or X = 0 And y = 24 Then
                    MapList(X, y).PicNo = 3
                    MapList(X, y).CellBg = 2
                ElseIf X = 23 And y = 9 Or X = 24 And y = 23 Or X = 0 And y = 25 Then
                    MapList(X, y).PicNo = 4
                    MapList(X, y).CellBg = 2
                ElseIf X = 0 And y = 12 Or X = 1 And y = 12 Or X = 29 And y = 1 Or X = 30 And y = 1 Or X = 2 And y = 31 Or X = 7 And y = 31 Or X = 8 And y = 31 Or X = 9 And y = 31 Or X = 10 And y = 31 Or X = 16 And y = 31 Or X = 17 And y = 31 Or X = 18 And y = 31 Or X = 19 And y = 31 Or X = 20 And y = 31 Or X = 21 And y = 31 Or X = 22 And y = 31 Or X = 23 And y = 31 Or X = 24 And y = 31 Or X = 25 And y = 31 Or X = 26 And y = 31 Or X = 27 And y = 31 Or X = 28 And y = 31 Or X = 29 And y = 31 Or X = 30 And y = 31 Or X = 31 And y = 31 Or X = 18 And y = 28 Or X = 24 And y = 26 Or X = 25 And y = 26 Or X = 28 And y = 25 Or X = 29 And y = 25 Or X = 31 And y = 25 Then
                    MapList(X, y).PicNo = 5
                    MapList(X, y).CellBg = 10
                ElseIf X = 2 And y = 12 Or X = 4 And y = 11 Or X = 6 And y = 10 Or X = 8 And y = 9 Or X = 10 And y = 8 Or X = 13 And y = 7 Or X = 15 And y = 6 Or X = 17 And y = 5 Or X = 19 And y = 4 Or X = 21 And y = 3 Or X = 23 And y = 2 Or X = 25 And y = 1 Or X = 31 And y = 1 Or X = 3 And y = 31 Or X = 11 And y = 31 Or X = 16 And y = 29 Or X = 19 And y = 28 Or X = 22 And y = 27 Or X = 26 And y = 26 Then
                    MapList(X, y).PicNo = 8
                    MapList(X, y).CellBg = 10
                ElseIf X = 3 And y = 12 Or X = 5 And y = 11 Or X = 7 And y = 10 Or X = 9 And y = 9 Or X = 11 And y = 8 Or X = 14 And y = 7 Or X = 16 And y = 6 Or X = 18 And y = 5 Or X = 20 And y = 4 Or X = 22 And y = 3 Or X = 24 And y = 2 Or X = 26 And y = 1 Or X = 4 And y = 31 Or X = 12 And y = 31 Or X = 17 And y = 29 Or X = 20 And y = 28 Or X = 23 And y = 27 Or X = 27 And y = 26 Then
                    MapList(X, y).PicNo = 9
                    MapList(X, y).CellBg = 10
                ElseIf X = 2 And y = 11 Or X = 4 And y = 10 Or X = 6 And y = 9 Or X = 8 And y = 8 Or X = 10 And y = 7 Or X = 13 And y = 6 Or X = 15 And y = 5 Or X = 17 And y = 4 Or X = 19 And y = 3 Or X = 21 And y = 2 Or X = 23 And y = 1 Or X = 25 And y = 0 Or X = 31 And y = 0 Or X = 3 And y = 30 Or X = 11 And y = 30 Or X = 14 And y = 29 Or X = 16 And y = 28 Or X = 19 And y = 27 Or X = 22 And y = 26 Or X = 26 And y = 25 Then
                    MapList(X, y).PicNo = 6
                    MapList(X, y).CellBg = 10
                ElseIf X = 3 And y = 11 Or X = 5 And y = 10 Or X = 7 And y = 9 Or X = 9 And y = 8 Or X = 11 And y = 7 Or X = 14 And y = 6 Or X = 16 And y = 5 Or X = 18 And y = 4 Or X = 20 And y = 3 Or X = 22 And y = 2 Or X = 24 And y = 1 Or X = 26 And y = 0 Or X = 4 And y = 30 Or X = 12 And y = 30 Or X = 15 And y = 29 Or X = 17 And y = 28 Or X = 20 And y = 27 Or X = 23 And y = 26 Or X = 27 And y = 25 Then
                    MapList(X, y).PicNo = 7
                    MapList(X, y).CellBg = 10
                ElseIf X = 12 And y = 7 Or X = 13 And y = 30 Or X = 21 And y = 27 Or X = 30 And y = 25 Then
                    ' Branches like this one set only PicNo and leave the loaded CellBg in place.
                    MapList(X, y).PicNo = 10
                ElseIf X = 27 And y = 0 Or X = 0 And y = 30 Or X = 5 And y = 30 Then
                    MapList(X, y).PicNo = 11
                    MapList(X, y).CellBg = 10
                ElseIf X = 28 And y = 0 Or X = 1 And y = 30 Or X = 6 And y = 30 Then
                    MapList(X, y).PicNo = 12
                    MapList(X, y).CellBg = 10
                ElseIf X = 27 And y = 1 Or X = 0 And y = 31 Or X = 5 And y = 31 Or X = 14 And y = 31 Then
                    MapList(X, y).PicNo = 13
                    MapList(X, y).CellBg = 10
                ElseIf X = 28 And y = 1 Or X = 1 And y = 31 Or X = 6 And y = 31 Or X = 15 And y = 31 Then
                    MapList(X, y).PicNo = 14
                    MapList(X, y).CellBg = 10
                ElseIf (X = 23 And y = 6) Or (X = 24 And y = 6) Or (X = 25 And y = 6) Or (X = 26 And y = 6) Or (X = 27 And y = 6) Or (X = 20 And y = 16) Or (X = 19 And y = 16) Or (X = 19 And y = 21) Or (X = 20 And y = 21) Or (X = 21 And y = 21) Or (X = 17 And y = 22) Or (X = 16 And y = 22) Or (X = 15 And y = 22) Or (X = 14 And y = 22) Or (X = 13 And y = 21) Or (X = 12 And y = 21) Or (X = 11 And y = 21) Or (X = 10 And y = 15) Or (X = 11 And y = 15) Or (X = 12 And y = 15) Then
                    MapList(X, y).PicNo = 15
                ElseIf (X = 22 And y = 7) Or (X = 22 And y = 8) Or (X = 22 And y = 9) Or (X = 22 And y = 10) Or (X = 21 And y = 12) Or (X = 21 And y = 13) Or (X = 21 And y = 14) Or (X = 21 And y = 15) Or (X = 18 And y = 17) Or (X = 18 And y = 18) Or (X = 18 And y = 19) Or (X = 18 And y = 20) Or (X = 13 And y = 14) Or (X = 4 And y = 27) Or (X = 4 And y = 26) Or (X = 4 And y = 25) Or (X = 8 And y = 20) Or (X = 8 And y = 19) Or (X = 8 And y = 18) Or (X = 9 And y = 16) Or (X = 13 And y = 13) Or (X = 13 And y = 12) Or (X = 13 And y = 11) Then
                    MapList(X, y).PicNo = 16
                ElseIf (X = 22 And y = 6) Or (X = 21 And y = 11) Or (X = 18 And y = 16) Or (X = 8 And y = 17) Or (X = 9 And y = 15) Or (X = 13 And y = 10) Or (X = 10 And y = 21) Then
                    MapList(X, y).PicNo = 17
                ElseIf (X = 22 And y = 11) Or (X = 21 And y = 16) Or (X = 18 And y = 22) Or (X = 9 And y = 17) Then
                    MapList(X, y).PicNo = 18
                ElseIf (X = 22 And y = 21) Or (X = 5 And y = 28) Or (X = 14 And y = 10) Then
                    MapList(X, y).PicNo = 19
                ElseIf (X = 18 And y = 21) Or (X = 4 And y = 28) Then
                    MapList(X, y).PicNo = 20
                ElseIf (X = 19 And y = 18) Or (X = 12 And y = 25) Or (X = 12 And y = 26) Or (X = 1 And y = 25) Or (X = 9 And y = 12) Then
                    MapList(X, y).PicNo = 23
                    MapList(X, y).CellBg = 2
                ElseIf (X = 19 And y = 19) Or (X = 1 And y = 26) Or (X = 9 And y = 13) Then
                    MapList(X, y).PicNo = 24
                    MapList(X, y).CellBg = 2
                ElseIf (X = 21 And y = 18) Or (X = 14 And y = 24) Or (X = 14 And y = 25) Or (X = 3 And y = 25) Or (X = 11 And y = 12) Then
                    MapList(X, y).PicNo = 25
                    MapList(X, y).CellBg = 2
                ElseIf (X = 20 And y = 20) Or (X = 13 And y = 27) Or (X = 2 And y = 27) Or (X = 10 And y = 14) Then
                    MapList(X, y).PicNo = 26
                    MapList(X, y).CellBg = 2
                ElseIf (X = 21 And y = 20) Or (X = 14 And y = 27) Or (X = 3 And y = 27) Or (X = 11 And y = 14) Then
                    MapList(X, y).PicNo = 27
                    MapList(X, y).CellBg = 2
                ElseIf (X = 10 And y = 29) Or (X = 5 And y = 20) Or (X = 5 And y = 18) Or (X = 19 And y = 9) Then
                    MapList(X, y).PicNo = 28
                    MapList(X, y).CellBg = 2
                ElseIf (X = 9 And y = 29) Or (X = 4 And y = 20) Or (X = 4 And y = 18) Or (X = 18 And y = 9) Then
                    MapList(X, y).PicNo = 29
                    MapList(X, y).CellBg = 2
                ElseIf (X = 8 And y = 29) Or (X = 3 And y = 20) Or (X = 3 And y = 18) Or (X = 17 And y = 9) Then
                    MapList(X, y).PicNo = 30
                    MapList(X, y).CellBg = 2
                ElseIf (X = 7 And y = 28) Or (X = 2 And y = 19) Or (X = 2 And y = 17) Or (X = 16 And y = 8) Then
                    MapList(X, y).PicNo = 31
                    MapList(X, y).CellBg = 2
                ElseIf (X = 7 And y = 27) Or (X = 2 And y = 18) Or (X = 2 And y = 16) Or (X = 16 And y = 7) Then
                    MapList(X, y).PicNo = 32
                    MapList(X, y).CellBg = 2
                ElseIf (X = 6 And y = 21) Or (X = 7 And y = 21) Then
                    MapList(X, y).PicNo = 33
                ElseIf (X = 9 And y = 21) Then
                    MapList(X, y).PicNo = 34
                ElseIf (X = 5 And y = 24) Or (X = 5 And y = 23) Or (X = 5 And y = 22) Then
                    MapList(X, y).PicNo = 35
                ElseIf (X = 6 And y = 24) Or (X = 7 And y = 24) Or (X = 8 And y = 24) Or (X = 6 And y = 23) Or (X = 8 And y = 23) Or (X = 6 And y = 22) Or (X = 7 And y = 22) Or (X = 8 And y = 22) Then
                    MapList(X, y).PicNo = 36
                ElseIf (X = 9 And y = 24) Or (X = 9 And y = 22) Then
                    MapList(X, y).PicNo = 37
                ElseIf (X = 5 And y = 25) Or (X = 10 And y = 24) Then
                    MapList(X, y).PicNo = 38
                ElseIf (X = 6 And y = 25) Or (X = 7 And y = 25) Or (X = 8 And y = 25) Then
                    MapList(X, y).PicNo = 39
                ElseIf (X = 9 And y = 25) Then
                    MapList(X, y).PicNo = 40
                ElseIf (X = 7 And y = 23) Then
                    ' This cell's picture follows WaterQuest: 76 while it is 1 or 2, 41 otherwise.
                    If GameVars.WaterQuest = 1 Or GameVars.WaterQuest = 2 Then
                        MapList(X, y).PicNo = 76
                    Else
                        MapList(X, y).PicNo = 41
                    End If
                ElseIf (X = 5 And y = 21) Then
                    MapList(X, y).PicNo = 42
                ElseIf (X = 8 And y = 21) Then
                    MapList(X, y).PicNo = 43
                ElseIf (X = 9 And y = 23) Then
                    MapList(X, y).PicNo = 44
                ElseIf (X = 1 And y = 24) Or (X = 15 And y = 10) Or (X = 26 And y = 23) Or (X = 26 And y = 16) Or (X = 28 And y = 24) Or (X = 30 And y = 21) Or (X = 18 And y = 2) Then
                    MapList(X, y).PicNo = 45
                ElseIf (X = 4 And y = 29) Or (X = 4 And y = 22) Or (X = 6 And y = 20) Or (X = 14 And y = 11) Or (X = 28 And y = 16) Then
                    MapList(X, y).PicNo = 46
                ElseIf X = 1 And y = 14 Then
                    MapList(X, y).PicNo = 47
                ElseIf X = 1 And y = 15 Then
                    MapList(X, y).PicNo = 48
                    ' Some town cells become CellBg 9 only once MapEntrySound has set the matching
                    ' Been flag: (1, 15) with BeenHell, (28, 18) with BeenCatacomb, and (12, 2)
                    ' with BeenCaves. (29, 6) is always 9. Without its flag, (28, 18) is set to 2
                    ' and the other two keep their loaded CellBg.
                    If GameVars.BeenHell Then
                        MapList(X, y).CellBg = 9
                    End If
                ElseIf X = 1 And y = 16 Then
                    MapList(X, y).PicNo = 49
                ElseIf X = 28 And y = 6 Then
                    MapList(X, y).PicNo = 50
                ElseIf X = 29 And y = 7 Then
                    MapList(X, y).PicNo = 51
                ElseIf X = 29 And y = 6 Then
                    MapList(X, y).PicNo = 52
                    MapList(X, y).CellBg = 9
                ElseIf X = 29 And y = 5 Then
                    MapList(X, y).PicNo = 53
                ElseIf X = 29 And y = 4 Then
                    MapList(X, y).PicNo = 54
                ElseIf X = 30 And y = 9 Then
                    MapList(X, y).PicNo = 55
                ElseIf X = 31 And y = 9 Then
                    MapList(X, y).PicNo = 56
                ElseIf X = 29 And y = 8 Then
                    MapList(X, y).PicNo = 57
                ElseIf X = 30 And y = 8 Then
                    MapList(X, y).PicNo = 58
                ElseIf X = 31 And y = 4 Then
                    MapList(X, y).PicNo = 59
                ElseIf X = 31 And y = 6 Then
                    MapList(X, y).PicNo = 60
                ElseIf X = 10 And y = 23 Then
                    MapList(X, y).PicNo = 61
                ElseIf X = 11 And y = 24 Then
                    MapList(X, y).PicNo = 62
                ElseIf X = 11 And y = 23 Then
                    MapList(X, y).PicNo = 63
                ElseIf X = 12 And y = 23 Then
                    MapList(X, y).PicNo = 64
                ElseIf X = 11 And y = 22 Then
                    MapList(X, y).PicNo = 65
                ElseIf X = 12 And y = 24 Then
                    MapList(X, y).PicNo = 66
                ElseIf X = 28 And y = 27 Then
                    MapList(X, y).PicNo = 67
                    MapList(X, y).CellBg = 2
                ElseIf X = 28 And y = 28 Then
                    MapList(X, y).PicNo = 68
                    MapList(X, y).CellBg = 2
                ElseIf X = 29 And y = 29 Then
                    MapList(X, y).PicNo = 69
                    MapList(X, y).CellBg = 2
                ElseIf X = 30 And y = 29 Then
                    MapList(X, y).PicNo = 70
                    MapList(X, y).CellBg = 2
                ElseIf X = 15 And y = 30 Then
                    MapList(X, y).PicNo = 71
                    MapList(X, y).CellBg = 10
                ElseIf X = 14 And y = 30 Then
                    MapList(X, y).PicNo = 72
                    MapList(X, y).CellBg = 10
                ElseIf X = 28 And y = 18 Then
                    MapList(X, y).PicNo = 73
                    If GameVars.BeenCatacomb Then
                        MapList(X, y).CellBg = 9
                    Else
                        MapList(X, y).CellBg = 2
                    End If
                ElseIf X = 28 And y = 19 Then
                    MapList(X, y).PicNo = 74
                    MapList(X, y).CellBg = 2
                ElseIf X = 29 And y = 19 Then
                    MapList(X, y).PicNo = 75
                    MapList(X, y).CellBg = 2
                ElseIf X = 11 And y = 2 Then
                    MapList(X, y).PicNo = 77
                    MapList(X, y).CellBg = 2
                ElseIf X = 12 And y = 2 Then
                    MapList(X, y).PicNo = 78
                    If GameVars.BeenCaves Then
                        MapList(X, y).CellBg = 9
                    End If
                ElseIf X = 10 And y = 16 Then
                    MapList(X, y).PicNo = 79
                    MapList(X, y).CellBg = 2
                ElseIf X = 10 And y = 17 Then
                    MapList(X, y).PicNo = 80
                    MapList(X, y).CellBg = 2
                ElseIf X = 10 And y = 18 Or X = 10 And y = 22 Then
                    MapList(X, y).PicNo = 81
                ElseIf X = 10 And y = 19 Then
                    MapList(X, y).PicNo = 82
                ElseIf X = 10 And y = 20 Then
                    MapList(X, y).PicNo = 83
                ElseIf X = 11 And y = 20 Then
                    MapList(X, y).PicNo = 84
                ElseIf X = 12 And y = 20 Then
                    MapList(X, y).PicNo = 85
                    MapList(X, y).CellBg = 2
                ElseIf X = 13 And y = 20 Then
                    MapList(X, y).PicNo = 86
                    MapList(X, y).CellBg = 2
                ElseIf X = 14 And y = 20 Then
                    MapList(X, y).PicNo = 87
                    MapList(X, y).CellBg = 2
                ElseIf X = 11 And y = 19 Then
                    MapList(X, y).PicNo = 88
                    MapList(X, y).CellBg = 2
                ElseIf X = 11 And y = 18 Then
                    MapList(X, y).PicNo = 89
                    MapList(X, y).CellBg = 2
                ElseIf X = 12 And y = 19 Then
                    MapList(X, y).PicNo = 90
                    MapList(X, y).CellBg = 2
                ElseIf X = 13 And y = 15 Then
                    MapList(X, y).PicNo = 91
                ElseIf X = 14 And y = 16 Then
                    MapList(X, y).PicNo = 92
                    MapList(X, y).CellBg = 2
                ElseIf X = 15 And y = 17 Then
                    MapList(X, y).PicNo = 93
                    MapList(X, y).CellBg = 2
                Else
                    ' Any cell not listed above gets PicNo 0.
                    MapList(X, y).PicNo = 0
                End If
            Next
        Next

        ' The object at (23, 22) follows TPortalLvl on every town load. It is 16, the object
        ' AddPortal places, when TPortalLvl is above 0, and cleared otherwise.
        If GameVars.TPortalLvl > 0 Then
            MapList(23, 22).HasObject = 16
        Else
            MapList(23, 22).HasObject = 0
        End If

    End Sub
    ''' <summary>
    ''' With no image yet, a new bitmap the size of picture PicNo is made and filled with the
    ''' colour (202, 206, 234) before the first layer. Later layers draw onto the image passed in,
    ''' so the composite takes its size from the first number in the list.
    ''' </summary>
    Public Function NewPicOrOverlay(ByVal ImgPic As Image, ByVal PicNo As Byte, ByVal ShadVal As Byte)
        Dim NewPic As Boolean = False
        ' Only the first layer creates the bitmap, sized from its own picture; later layers reuse
        ' that size.
        If ImgPic Is Nothing Then
            ImgPic = New Bitmap(PicSquares(PicNo).Width, PicSquares(PicNo).Height)
            NewPic = True
        End If
        Dim NewGr As Graphics = Graphics.FromImage(ImgPic)
        If NewPic Then
            ' The fill goes under the first layer only; later layers draw straight over what is
            ' already there.
            NewGr.FillRectangle(New SolidBrush(Color.FromArgb(202, 206, 234)), New Rectangle(0, 0, ImgPic.Width, ImgPic.Height))
        End If
        ' ShadVal 100 uses the original picture; anything lower takes the matching ShadeSquares
        ' copy through GetShadPic.
        If ShadVal = 100 Then
            DrawOverlay(NewGr, (New Rectangle(0, 0, ImgPic.Width, ImgPic.Height)), PicSquares(PicNo), 0, 0)
        Else
            DrawOverlay(NewGr, (New Rectangle(0, 0, ImgPic.Width, ImgPic.Height)), ShadeSquares(GetShadPic(PicNo, ShadVal)), 0, 0)
        End If
        ' The Graphics is released, and the bitmap goes back to the caller, which owns it.
        NewGr.Dispose()
        NewGr = Nothing
        Return ImgPic
    End Function
    ''' <summary>
    ''' Clears HasMonster over a block tied to the screen origin: x from ScrLhsX - 5 to ScrLhsX + 5,
    ''' and y from ScrTopY to ScrTopY + 10.
    ''' </summary>
    Public Sub ResetMapHasMon()
        For i As SByte = GameVars.ScrLhsX - 5 To GameVars.ScrLhsX + 5
            For j As SByte = GameVars.ScrTopY To GameVars.ScrTopY + 10
                ' Only indexes 1 to 29 pass this test, so cells with an index of 0, 30 or 31 keep
                ' their flag, and coordinates outside the map are skipped.
                If i > 0 And i < MapLen - 1 And j > 0 And j < MapLen - 1 Then
                    MapList(i, j).HasMonster = False
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' False for any cell off the map, otherwise WalkCell's answer. The range tests come first, so
    ''' WalkCell is only asked about cells inside 0 to MapLen.
    ''' </summary>
    Public Function MonCheckValid(ByVal x As SByte, ByVal y As SByte) As Boolean
        If x < 0 Or x > MapLen Then
            MonCheckValid = False
        ElseIf y < 0 Or y > MapLen Then
            MonCheckValid = False
        ElseIf Not WalkCell(x, y) Then
            MonCheckValid = False
        Else
            MonCheckValid = True
        End If
    End Function

    ''' <summary>
    ''' PicNo is recomputed at once because drawing reads PicNo, not CellBg. The neighbours' own
    ''' pictures are left as they were.
    ''' </summary>
    Public Sub OpenDoor(ByVal X As Byte, ByVal Y As Byte)
        MapList(X, Y).CellBg = 6
        MapList(X, Y).PicNo = GetMapBackGroundString(X, Y)
    End Sub
    ''' <summary>
    ''' Reverse of OpenDoor: CellBg 5 and a freshly computed PicNo.
    ''' </summary>
    Public Sub CloseDoor(ByVal X As Byte, ByVal Y As Byte)
        MapList(X, Y).CellBg = 5
        MapList(X, Y).PicNo = GetMapBackGroundString(X, Y)
    End Sub
#End Region
#Region "New Map Functions"
    ''' <summary>
    ''' Template map number that NewMapNo chose for dungeon levels 1 to 16. For any other level no
    ''' Return runs, so the Byte default 0 comes back.
    ''' </summary>
    Public Function GetMapNo() As Byte
        If GameVars.LevelNo = 1 Then
            Return GameVars.Map1No
        ElseIf GameVars.LevelNo = 2 Then
            Return GameVars.Map2No
        ElseIf GameVars.LevelNo = 3 Then
            Return GameVars.Map3No
        ElseIf GameVars.LevelNo = 4 Then
            Return GameVars.Map4No
        ElseIf GameVars.LevelNo = 5 Then
            Return GameVars.Map5No
        ElseIf GameVars.LevelNo = 6 Then
            Return GameVars.Map6No
        ElseIf GameVars.LevelNo = 7 Then
            Return GameVars.Map7No
        ElseIf GameVars.LevelNo = 8 Then
            Return GameVars.Map8No
        ElseIf GameVars.LevelNo = 9 Then
            Return GameVars.Map9No
        ElseIf GameVars.LevelNo = 10 Then
            Return GameVars.Map10No
        ElseIf GameVars.LevelNo = 11 Then
            Return GameVars.Map11No
        ElseIf GameVars.LevelNo = 12 Then
            Return GameVars.Map12No
        ElseIf GameVars.LevelNo = 13 Then
            Return GameVars.Map13No
        ElseIf GameVars.LevelNo = 14 Then
            Return GameVars.Map14No
        ElseIf GameVars.LevelNo = 15 Then
            Return GameVars.Map15No
        ElseIf GameVars.LevelNo = 16 Then
            Return GameVars.Map16No
        Else
            'SHOULD NOT OCCUR
        End If
    End Function
    ''' <summary>
    ''' Assigns each dungeon level a template map, copies the templates and quest maps from the Maps
    ''' folder into MainLoc (overwriting older copies), and builds each level's monster list with
    ''' CreateMapMonsterList. Crypt levels 1 to 4 draw distinct numbers from 1 to 6, catacomb levels
    ''' 5 to 8 from 11 to 16, and cave levels 9 to 12 from 21 to 24. Hell levels 13 and 14 draw from
    ''' 31 and 32, and levels 15 and 16 always get 33 and 34.
    ''' </summary>
    Public Sub NewMapNo()
        Dim MapCounter As Byte = 1
        Dim AlreadyRan As List(Of Byte)
        Dim PickInt As Byte
        Dim SwitchNo As New Random
        AlreadyRan = New List(Of Byte)

        'Crypt Levels
        While MapCounter < 5
            ' Rejection sampling: a number already in AlreadyRan is drawn again, so the loop only
            ' ends with distinct maps. Random.Next excludes its upper bound, so this draws 1 to 6.
            PickInt = SwitchNo.Next(1, 7)
            If Not AlreadyRan.Contains(PickInt) Then
                Select Case MapCounter
                    Case 1
                        GameVars.Map1No = PickInt
                    Case 2
                        GameVars.Map2No = PickInt
                    Case 3
                        GameVars.Map3No = PickInt
                    Case 4
                        GameVars.Map4No = PickInt
                End Select
                AlreadyRan.Add(PickInt)
                MapCounter += 1
            End If
        End While

        'Catacomb Levels
        While MapCounter < 9
            PickInt = SwitchNo.Next(11, 17)
            If Not AlreadyRan.Contains(PickInt) Then
                Select Case MapCounter
                    Case 5
                        GameVars.Map5No = PickInt
                    Case 6
                        GameVars.Map6No = PickInt
                    Case 7
                        GameVars.Map7No = PickInt
                    Case 8
                        GameVars.Map8No = PickInt
                End Select
                AlreadyRan.Add(PickInt)
                MapCounter += 1
            End If
        End While

        'Cave Levels
        While MapCounter < 13
            PickInt = SwitchNo.Next(21, 25) '21-24.
            If Not AlreadyRan.Contains(PickInt) Then
                Select Case MapCounter
                    Case 9
                        GameVars.Map9No = PickInt
                    Case 10
                        GameVars.Map10No = PickInt
                    Case 11
                        GameVars.Map11No = PickInt
                    Case 12
                        GameVars.Map12No = PickInt
                End Select
                AlreadyRan.Add(PickInt)
                MapCounter += 1
            End If
        End While

        'Hell Levels
        While MapCounter <= 14
            PickInt = SwitchNo.Next(31, 34) '31-33.
            ' 33 and 34 are added on every pass; repeats don't matter to Contains. With them
            ' excluded, the draw from 31 to 33 can only settle on 31 or 32, so levels 13 and 14
            ' get those two in some order.
            AlreadyRan.Add(33)
            AlreadyRan.Add(34) 'these maps are kept for levels 15 and 16
            If Not AlreadyRan.Contains(PickInt) Then
                Select Case MapCounter
                    Case 13
                        GameVars.Map13No = PickInt
                    Case 14
                        GameVars.Map14No = PickInt
                    Case 15
                        'Do Nothing
                End Select
                AlreadyRan.Add(PickInt)
                MapCounter += 1
            End If
        End While

        ' Set after the loop, so the last two hell levels always use maps 33 and 34.
        GameVars.Map15No = 33
        GameVars.Map16No = 34
        'Copy the template maps into the working folder, overwriting any old ones.
        File.Copy(Diablo.MainLoc & "Maps\Town.dia", Diablo.MainLoc & "Town.dia", True)
        File.Copy(Diablo.MainLoc & "Maps\Map" & GameVars.Map1No & ".dia", Diablo.MainLoc & "Map" & GameVars.Map1No & ".dia", True)
        ' CreateMapMonsterList is called with the level number, not the template number, right
        ' after that level's file is in place.
        CreateMapMonsterList(1)
        File.Copy(Diablo.MainLoc & "Maps\Map" & GameVars.Map2No & ".dia", Diablo.MainLoc & "Map" & GameVars.Map2No & ".dia", True)
        CreateMapMonsterList(2)
        File.Copy(Diablo.MainLoc & "Maps\Map" & GameVars.Map3No & ".dia", Diablo.MainLoc & "Map" & GameVars.Map3No & ".dia", True)
        CreateMapMonsterList(3)
        File.Copy(Diablo.MainLoc & "Maps\Map" & GameVars.Map4No & ".dia", Diablo.MainLoc & "Map" & GameVars.Map4No & ".dia", True)
        CreateMapMonsterList(4)
        File.Copy(Diablo.MainLoc & "Maps\Map" & GameVars.Map5No & ".dia", Diablo.MainLoc & "Map" & GameVars.Map5No & ".dia", True)
        CreateMapMonsterList(5)
        File.Copy(Diablo.MainLoc & "Maps\Map" & GameVars.Map6No & ".dia", Diablo.MainLoc & "Map" & GameVars.Map6No & ".dia", True)
        CreateMapMonsterList(6)
        File.Copy(Diablo.MainLoc & "Maps\Map" & GameVars.Map7No & ".dia", Diablo.MainLoc & "Map" & GameVars.Map7No & ".dia", True)
        CreateMapMonsterList(7)
        File.Copy(Diablo.MainLoc & "Maps\Map" & GameVars.Map8No & ".dia", Diablo.MainLoc & "Map" & GameVars.Map8No & ".dia", True)
        CreateMapMonsterList(8)
        File.Copy(Diablo.MainLoc & "Maps\Map" & GameVars.Map9No & ".dia", Diablo.MainLoc & "Map" & GameVars.Map9No & ".dia", True)
        CreateMapMonsterList(9)
        File.Copy(Diablo.MainLoc & "Maps\Map" & GameVars.Map10No & ".dia", Diablo.MainLoc & "Map" & GameVars.Map10No & ".dia", True)
        CreateMapMonsterList(10)
        File.Copy(Diablo.MainLoc & "Maps\Map" & GameVars.Map11No & ".dia", Diablo.MainLoc & "Map" & GameVars.Map11No & ".dia", True)
        CreateMapMonsterList(11)
        File.Copy(Diablo.MainLoc & "Maps\Map" & GameVars.Map12No & ".dia", Diablo.MainLoc & "Map" & GameVars.Map12No & ".dia", True)
        CreateMapMonsterList(12)
        File.Copy(Diablo.MainLoc & "Maps\Map" & GameVars.Map13No & ".dia", Diablo.MainLoc & "Map" & GameVars.Map13No & ".dia", True)
        CreateMapMonsterList(13)
        File.Copy(Diablo.MainLoc & "Maps\Map" & GameVars.Map14No & ".dia", Diablo.MainLoc & "Map" & GameVars.Map14No & ".dia", True)
        CreateMapMonsterList(14)
        File.Copy(Diablo.MainLoc & "Maps\Map" & GameVars.Map15No & ".dia", Diablo.MainLoc & "Map" & GameVars.Map15No & ".dia", True)
        CreateMapMonsterList(15)
        File.Copy(Diablo.MainLoc & "Maps\Map" & GameVars.Map16No & ".dia", Diablo.MainLoc & "Map" & GameVars.Map16No & ".dia", True)
        CreateMapMonsterList(16)

        'Now the Special Handlers.
        If GameVars.ButcherQuest > 0 Then
            ' Quest maps are copied only when their quest value is above 0. The numbers passed, 30
            ' to 38, are the levels for which Load_Map reads these files.
            File.Copy(Diablo.MainLoc & "Maps\Butcher.dia", Diablo.MainLoc & "Butcher.dia", True)
            CreateMapMonsterList(30)
        End If
        ' Leoric and Water are alternatives: exactly one of the two files and monster lists is
        ' made.
        If GameVars.LeoricQuest > 0 Then
            File.Copy(Diablo.MainLoc & "Maps\Leoric.dia", Diablo.MainLoc & "Leoric.dia", True)
            CreateMapMonsterList(31)
        Else
            File.Copy(Diablo.MainLoc & "Maps\Water.dia", Diablo.MainLoc & "Water.dia", True)
            CreateMapMonsterList(32)
        End If
        If GameVars.GharbadQuest > 0 Then
            ' Gharbad.dia and Ogden.dia are both copied from the Butcher template.
            File.Copy(Diablo.MainLoc & "Maps\Butcher.dia", Diablo.MainLoc & "Gharbad.dia", True)
            CreateMapMonsterList(33)
        End If
        If GameVars.OgdenQuest > 0 Then
            File.Copy(Diablo.MainLoc & "Maps\Butcher.dia", Diablo.MainLoc & "Ogden.dia", True)
            CreateMapMonsterList(34)
        End If
        If GameVars.ValorQuest > 0 Then
            File.Copy(Diablo.MainLoc & "Maps\Valor.dia", Diablo.MainLoc & "Valor.dia", True)
            CreateMapMonsterList(35)
        End If
        If GameVars.BlindQuest > 0 Then
            File.Copy(Diablo.MainLoc & "Maps\Blind.dia", Diablo.MainLoc & "Blind.dia", True)
            CreateMapMonsterList(36)
        End If
        ' Bone.dia is copied whatever the quest state.
        File.Copy(Diablo.MainLoc & "Maps\Bone.dia", Diablo.MainLoc & "Bone.dia", True)
        CreateMapMonsterList(37)
        If GameVars.ZharQuest > 0 Then
            File.Copy(Diablo.MainLoc & "Maps\Zhar.dia", Diablo.MainLoc & "Zhar.dia", True)
            CreateMapMonsterList(38)
        End If
    End Sub
#End Region
#Region "Objects - Sarcophagus and Trees/Statues Functions and Subroutines"
    ''' <summary>
    ''' Paints only the object picture of a screen position, using the same screen-to-map pairing as
    ''' DrawMapBackgroundCell. UpdateContainer calls it to repaint one animated object.
    ''' </summary>
    Public Sub DrawCellObjects(ByVal TopGr As Graphics, ByVal DrX As SByte, ByVal DrY As SByte)
        'DESCRIPTION:
        'This sub draws the objects on a single screen position. Squares on the screen edge are
        'drawn only in part.
        Dim cell As Byte
        ' Unlike DrawMapBackgroundCell, which treats DrX 0 and DrY 0 alike, only (0, 0) takes this
        ' corner branch. It draws the lower-right quarter of the picture at 0, 0.
        If DrX = 0 And DrY = 0 Then
            'THIS SIMULATES THE FACT THAT THE MAP IS DRAWN WID/2 & HEI/2 PX OFF SCRN
            cell = GetMapSquare(GameVars.ScrLhsX, GameVars.ScrTopY).HasObject
            If cell = 0 Then
                Exit Sub
            End If
            DrawOverlay(TopGr, (New Rectangle(PicObjs(cell - 1).Width / 2, PicObjs(cell - 1).Height / 2, PicObjs(cell - 1).Width / 2, PicObjs(cell - 1).Height / 2)), PicObjs(cell - 1), 0, 0)
        ElseIf DrX = 0 Then
            'THIS SIMULATES THE FACT THAT MAP IS CUT IN HALF
            cell = GetMapSquare(GameVars.ScrLhsX - DrY, GameVars.ScrTopY + DrY).HasObject
            If cell = 0 Then
                Exit Sub
            End If
            ' Left edge: the cell is (ScrLhsX - DrY, ScrTopY + DrY), as in DrawMapBackgroundCell,
            ' and only the right half of the picture is drawn, at x 0.
            DrawOverlay(TopGr, (New Rectangle(PicObjs(cell - 1).Width / 2, 0, PicObjs(cell - 1).Width / 2, PicObjs(cell - 1).Height)), PicObjs(cell - 1), 0, ((((DrY - 1) * Diablo.hei) + (Diablo.hei / 2)) - (PicObjs(cell - 1).Height - Diablo.hei)) / Diablo.ResType)
        ElseIf DrY = 0 Then
            'THIS SIMULATES THE FACT THAT MAP IS CUT IN HALF
            cell = GetMapSquare(GameVars.ScrLhsX + DrX, GameVars.ScrTopY + DrX).HasObject
            If cell = 0 Then
                Exit Sub
            End If
            ' Top edge: the cell is (ScrLhsX + DrX, ScrTopY + DrX), and only the lower half of the
            ' picture is drawn, at y 0.
            DrawOverlay(TopGr, (New Rectangle(0, PicObjs(cell - 1).Height / 2, PicObjs(cell - 1).Width, PicObjs(cell - 1).Height / 2)), PicObjs(cell - 1), ((((DrX - 1) * Diablo.wid) + (Diablo.wid / 2) + (GetObjOffset(cell, "x"))) / Diablo.ResType), 0)
        Else
            'NORMAL
            DrY -= 1
            ' After the shift the pair is the same as in DrawMapBackgroundCell: the left cell is
            ' (ScrLhsX + DrX - DrY, ScrTopY + DrX + DrY + 1), and the right cell is one y further.
            DrX -= 1
            'Draw left hand object
            cell = GetMapSquare(GameVars.ScrLhsX + (DrX - DrY), GameVars.ScrTopY + (DrX + 1) + DrY).HasObject
            If cell <> 0 Then
                DrawOverlay(TopGr, (New Rectangle(0, 0, PicObjs(cell - 1).Width, PicObjs(cell - 1).Height)), PicObjs(cell - 1), ((DrX * Diablo.wid) + (GetObjOffset(cell, "x"))) / Diablo.ResType, ((DrY * Diablo.hei) - (PicObjs(cell - 1).Height - Diablo.hei)) / Diablo.ResType)
            End If

            'Max 5 in row
            If DrY = 5 Then
                ' DrY 5 after the shift is row 6 of the call; in that row the right-hand object is
                ' not drawn.
                Exit Sub
            End If
            'Draw right hand object
            cell = GetMapSquare(GameVars.ScrLhsX + (DrX - DrY), GameVars.ScrTopY + (DrX + 2) + DrY).HasObject
            If cell = 0 Then
                Exit Sub
            End If
            ' Drawn half a cell right and down from the left object, the same step as the
            ' right-hand background.
            DrawOverlay(TopGr, (New Rectangle(0, 0, PicObjs(cell - 1).Width, PicObjs(cell - 1).Height)), PicObjs(cell - 1), (((DrX * Diablo.wid) + (Diablo.wid / 2) + (GetObjOffset(cell, "x"))) / Diablo.ResType), (((DrY * Diablo.hei) + (Diablo.hei / 2) - (PicObjs(cell - 1).Height - Diablo.hei)) / Diablo.ResType))

        End If
    End Sub
    ''' <summary>
    ''' Returns the x offset that puts an object picture on its cell; it is added to the cell's x
    ''' before scaling. For a picture 10 px wider than wid, most objects get -5, which centres it.
    ''' Objects 13 to 15 get the full -10, which lines their right edge up with the cell's. Any
    ''' OffsetType other than "x" gives 0.
    ''' </summary>
    Public Function GetObjOffset(ByVal ObjPic As Byte, ByVal OffsetType As String) As Short
        If OffsetType = "x" Then
            'Object images may be wider than a cell, so they are moved left to centre them on the cell
            If ObjPic = 13 Or ObjPic = 14 Or ObjPic = 15 Then
                Return Diablo.wid - PicObjs(ObjPic - 1).Width
            Else
                Return (Diablo.wid - PicObjs(ObjPic - 1).Width) / 2
            End If
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Advances the animated objects listed in SarcObj and stops at the x = -1 sentinel. Objects 13
    ''' and 14 step to the next frame. Object 15 is removed and its cell becomes CellBg 13 with
    ''' picture 34. Objects 16 to 18 loop 16, 17, 18, 16. A listed cell whose object is already 0
    ''' matches no branch and is skipped. A new frame is drawn at the screen position that shows
    ''' the cell: map offsets mx, my from ScrLhsX, ScrTopY give DrX = (mx + my + 1) / 2 and DrY =
    ''' (my - mx + 1) / 2, rounded down, the inverse of DrawCellObjects' mapping.
    ''' </summary>
    Public Sub UpdateContainer()
        Dim cx, cy As Short
        Dim DrX, DrY As Short
        ' Cleared on every pass and set only by the 15 branch, the one case that changes the
        ' cell's background instead of drawing a new object frame.
        ObjRedraw = False
        For i As Short = 0 To SarcObj.Length - 1
            cx = SarcObj(i).x
            cy = SarcObj(i).y
            ' The x = -1 sentinel marks an empty list. Once the first entry is real, the loop runs
            ' to the end of the array.
            If cx = -1 Then Exit Sub
            ' Trace: cx - ScrLhsX = 2 and cy - ScrTopY = 3 give DrX = Floor(6 / 2) = 3 and DrY =
            ' Floor(2 / 2) = 1. DrawCellObjects(3, 1) shifts these to 2, 0 and draws its left cell
            ' at (ScrLhsX + 2, ScrTopY + 3), which is this cell.
            DrX = Math.Floor((cx - GameVars.ScrLhsX + cy - GameVars.ScrTopY + 1) / 2)
            DrY = Math.Floor((cy - GameVars.ScrTopY - cx + GameVars.ScrLhsX + 1) / 2)
            ' 13 and 14 each advance one frame per call, so a listed object 13 reaches 15 on the
            ' second call and turns into background on the third.
            If MapList(cx, cy).HasObject = 13 Or MapList(cx, cy).HasObject = 14 Then
                MapList(cx, cy).HasObject += 1
                Dim MainGr As Graphics = Graphics.FromImage(MainTop)
                DrawCellObjects(MainGr, DrX, DrY)
                MainGr.Dispose()
            ElseIf MapList(cx, cy).HasObject = 15 Then
                ' Nothing is drawn here; the new PicNo "34" shows after the next background redraw
                ' reads it.
                MapList(cx, cy).HasObject = 0
                MapList(cx, cy).CellBg = 13
                MapList(cx, cy).PicNo = "34"
                ObjRedraw = True
            ElseIf MapList(cx, cy).HasObject = 16 Or MapList(cx, cy).HasObject = 17 Or MapList(cx, cy).HasObject = 18 Then
                If MapList(cx, cy).HasObject = 18 Then
                    MapList(cx, cy).HasObject = 16
                Else
                    MapList(cx, cy).HasObject += 1
                End If
                Dim MainGr As Graphics = Graphics.FromImage(MainTop)
                DrawCellObjects(MainGr, DrX, DrY)
                MainGr.Dispose()
            End If
        Next
    End Sub
#End Region
#Region "Map and Object Handlers"
    ''' <summary>
    ''' Grows RDBounds to cover x, y, w, h, clamped to MainTop. It never shrinks. With bounds 50 to
    ''' 100 across, a call with x 40 and w 80 gives XL 40 and XR 120, while a rectangle already
    ''' inside the bounds changes nothing. A negative x or y sets that edge to 0.
    ''' </summary>
    Public Sub UpdateRedrawBounds(ByVal x As Short, ByVal y As Short, ByVal w As Short, ByVal h As Short)
        If x < 0 Then
            RDBounds.XL = 0
        ElseIf x < RDBounds.XL Then
            RDBounds.XL = x
        End If
        ' The right and bottom edges are x + w and y + h, one past the last pixel, matching the
        ' width DrawMapBackGround takes.
        If (x + w) > MainTop.Width Then
            RDBounds.XR = MainTop.Width
        ElseIf (x + w) > RDBounds.XR Then
            RDBounds.XR = (x + w)
        End If
        If y < 0 Then
            RDBounds.YT = 0
        ElseIf y < RDBounds.YT Then
            RDBounds.YT = y
        End If
        If (y + h) > MainTop.Height Then
            RDBounds.YB = MainTop.Height
        ElseIf (y + h) > RDBounds.YB Then
            RDBounds.YB = (y + h)
        End If
    End Sub
    ''' <summary>
    ''' Plays a one-time sound on first entry to levels 1, 5 and 9, and sets the Been flags that
    ''' MakeTownMapBackGround reads. On level 13 it sets BeenHell with no sound. Levels 30 and 31
    ''' play their sound on every entry while ButcherQuest is below 10 or LeoricQuest is below 9.
    ''' </summary>
    Public Sub MapEntrySound()
        If GameVars.LevelNo = 1 Then
            ' In a single-line If, the statements after the colon belong to the Then part, so the
            ' flag is set only together with the sound.
            If GameVars.BeenChurch = False Then SoundPlay(CharVar.SoundPrefix & "\Sanctity.wav") : GameVars.BeenChurch = True
        ElseIf GameVars.LevelNo = 5 Then
            If GameVars.BeenCatacomb = False Then SoundPlay(CharVar.SoundPrefix & "\Smell.wav") : GameVars.BeenCatacomb = True
        ElseIf GameVars.LevelNo = 9 Then
            If GameVars.BeenCaves = False Then SoundPlay(CharVar.SoundPrefix & "\Hot.wav") : GameVars.BeenCaves = True
        ElseIf GameVars.LevelNo = 13 Then
            If GameVars.BeenHell = False Then
                GameVars.BeenHell = True
            End If
        ElseIf GameVars.LevelNo = 30 Then
            If GameVars.ButcherQuest < 10 Then SoundPlay("Butcher\Butcher.wav")
        ElseIf GameVars.LevelNo = 31 Then
            If GameVars.LeoricQuest < 9 Then SoundPlay("Leoric\sking01.wav")
        End If
    End Sub
    ''' <summary>
    ''' Returns a brightness from 20 to 100 for a cell, based on its distance to the character's map
    ''' cell (ScrLhsX + CharX, ScrTopY + CharY). The result is 100 with CellShading off, in town, or
    ''' when IsAdjacent is True. Otherwise it is 100 less 20 for each step of x-plus-y distance
    ''' beyond the first, kept within 20 to 100.
    ''' </summary>
    Public Function GetLightRadValue(ByRef x As SByte, ByRef y As SByte) As Byte
        If Diablo.CellShading = False Or GameVars.LevelNo = 0 Then
            Return 100
        ElseIf x < 0 Or y < 0 Then
            Return 20
        ElseIf IsAdjacent(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY, x, y) Then
            Return 100
        Else
            ' Trace: 2 in x and 1 in y from the character gives 100 - (3 - 1) * 20 = 60, which
            ' GetShadPic maps to the second shade band. A distance of 5 or more gives 20.
            Dim newshad As Short = 100 - (((Math.Abs((GameVars.CharX + GameVars.ScrLhsX) - x) + Math.Abs((GameVars.CharY + GameVars.ScrTopY) - y)) - 1) * 20)
            ' A distance of 0 gives 120, which is held to 100 here.
            If newshad > 100 Then
                newshad = 100
            ElseIf newshad < 20 Then
                newshad = 20
            End If
            Return newshad
        End If
    End Function
    ''' <summary>
    ''' Returns an index into ShadeSquares, whose four bands of PicSquares.Length pictures
    ''' LoadShadePics shades at 80, 60, 40 and 20. Values of 70 and up take band 0, 50 to 69 band 1,
    ''' 30 to 49 band 2, and below 30 band 3. With 36 crypt pictures, picture 5 at 45 gives 5 + 72 =
    ''' 77.
    ''' </summary>
    Public Function GetShadPic(ByVal PicNo As Byte, ByVal ShadVal As Byte) As Byte
        If ShadVal >= 70 Then
            Return PicNo
        ElseIf ShadVal >= 50 Then
            Return PicNo + PicSquares.Length
        ElseIf ShadVal >= 30 Then
            Return PicNo + PicSquares.Length * 2
        Else
            Return PicNo + PicSquares.Length * 3
        End If

    End Function
    ''' <summary>
    ''' Puts ItemList entry ItemNo on the ground at x, y; 0 means no item. A cell holds one item, so
    ''' when x, y holds one already the nearest free cell that WalkCell allows is used.
    ''' </summary>
    Public Sub AddTreasure(ByVal x As Short, ByVal y As Short, ByVal ItemNo As Short)
        ' Item 0 means there is nothing to place.
        If ItemNo = 0 Then Exit Sub
        ' Searches square rings of growing radius r around x, y. The Max test skips cells not on
        ' the ring, so r = 1 tests the 8 neighbours and r = 2 the 16 around them, top row first,
        ' left to right.
        For r As Short = 0 To MapLen
            For cy As Short = y - r To y + r
                For cx As Short = x - r To x + r
                    If Math.Max(Math.Abs(cx - x), Math.Abs(cy - y)) <> r Or cx < 0 Or cy < 0 Or cx > MapLen Or cy > MapLen Then Continue For
                    ' The start cell only needs to be empty; ring cells must also be walkable. If
                    ' no cell qualifies, the item is placed nowhere and no sound plays.
                    If MapList(cx, cy).Treasure = 0 And (r = 0 OrElse DiabChar.WalkCell(cx, cy)) Then
                        MapList(cx, cy).Treasure = ItemNo
                        PlayItGrSound(ItemNo)
                        Exit Sub
                    End If
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' Opens a portal (HasObject 16) one cell +X of x, y, or on the nearest walkable neighbour when
    ''' that cell is blocked, is a stairs or exit tile (8, 9, 14, 15) or has a blocked -X neighbour,
    ''' and returns its cell. The hero comes back out one cell -X of it.
    ''' </summary>
    Public Function AddPortal(ByVal x As SByte, ByVal y As SByte) As DiaMain.CellLoc
        Dim Loc As DiaMain.CellLoc
        Dim Free = Function(cx As Integer, cy As Integer) DiabChar.WalkCell(cx, cy) And DiabChar.WalkCell(cx - 1, cy) And Array.IndexOf({8, 9, 14, 15}, CInt(GetMapSquare(cx, cy).CellBg)) < 0
        ' The first choice is the cell one step +X of the given point.
        Loc.x = x + 1 : Loc.y = y
        If Not Free(Loc.x, Loc.y) Then
            ' Fallbacks are tried in a fixed order: +Y, -Y, -X, then the four diagonals. If none
            ' is free, the +X cell is used anyway.
            For Each d As Point In {New Point(0, 1), New Point(0, -1), New Point(-1, 0), New Point(1, 1), New Point(-1, 1), New Point(1, -1), New Point(-1, -1)}
                If Free(x + d.X, y + d.Y) Then Loc.x = x + d.X : Loc.y = y + d.Y : Exit For
            Next
        End If
        ' Only the cell's object changes; nothing is redrawn here.
        MapList(Loc.x, Loc.y).HasObject = 16
        Return Loc
    End Function
#End Region
#Region "Map Loading and Saving Subroutines & Functions"
    ''' <summary>
    ''' Rebuilds ShadeSquares as four bands in the order 80, 60, 40 and 20, each band a shaded clone
    ''' of every PicSquares entry. GetShadPic relies on this order and on the band length.
    ''' </summary>
    Public Sub LoadShadePics()
        If Not ShadeSquares Is Nothing Then ShadeSquares.Clear() Else ShadeSquares = New List(Of Image)
        ' Town leaves the list empty. GetLightRadValue always returns 100 on level 0, so the list
        ' is never indexed there.
        If GameVars.LevelNo = 0 Then Exit Sub
        ' Each pass clones the source before shading it, so PicSquares keeps the originals.
        For i As Byte = 0 To PicSquares.Length - 1
            ShadeSquares.Add(CellShader(PicSquares(i).Clone, 80))
        Next
        For i As Byte = 0 To PicSquares.Length - 1
            ShadeSquares.Add(CellShader(PicSquares(i).Clone, 60))
        Next
        For i As Byte = 0 To PicSquares.Length - 1
            ShadeSquares.Add(CellShader(PicSquares(i).Clone, 40))
        Next
        For i As Byte = 0 To PicSquares.Length - 1
            ShadeSquares.Add(CellShader(PicSquares(i).Clone, 20))
        Next
    End Sub
    ''' <summary>
    ''' Fills PicObjs from Objects\Obj000.gif upwards, padding with two zeros below 10 and one zero
    ''' from 10. Indexes 18 to 24 load their own files only on levels 5 to 8 and 35 to 37; on every
    ''' other level they get ObjTemp.gif.
    ''' </summary>
    Public Sub LoadObjects()
        For i As Byte = 0 To PicObjs.Length - 1
            If i < 10 Then
                PicObjs(i) = DiabGetImage("Objects\Obj00" & i & ".gif")
            ElseIf i = 18 Or i = 19 Or i = 20 Or i = 23 Or i = 24 Then
                If GameVars.LevelNo = 5 Or GameVars.LevelNo = 6 Or GameVars.LevelNo = 7 Or GameVars.LevelNo = 8 Or GameVars.LevelNo = 35 Or GameVars.LevelNo = 36 Or GameVars.LevelNo = 37 Then PicObjs(i) = DiabGetImage("Objects\Obj0" & i & ".gif") Else PicObjs(i) = DiabGetImage("Objects\ObjTemp.gif")
            ElseIf i = 21 Or i = 22 Then
                If GameVars.LevelNo = 5 Or GameVars.LevelNo = 6 Or GameVars.LevelNo = 7 Or GameVars.LevelNo = 8 Or GameVars.LevelNo = 35 Or GameVars.LevelNo = 36 Or GameVars.LevelNo = 37 Then PicObjs(i) = DiabGetImage("Objects\Obj0" & i & ".gif") Else PicObjs(i) = DiabGetImage("Objects\ObjTemp.gif")
            Else
                PicObjs(i) = DiabGetImage("Objects\Obj0" & i & ".gif")
            End If
        Next
    End Sub
    ''' <summary>
    ''' Reads the current level's .dia file into MapList, one line per cell with five
    ''' comma-separated fields. It records animated objects and the entry and exit cells, derives
    ''' every PicNo, and places first-visit quest items. When LoadPicSquares is True it also reloads
    ''' the tileset, shade and object pictures.
    ''' </summary>
    Public Sub Load_Map(ByVal LoadPicSquares As Boolean)
        'Instead of storing all the background pictures for each square I store the background values
        'and the treasure numbers, then work out the picture numbers from those.
        Dim MapLine As String = ""
        Dim ctx, cty As Short
        Dim CNo As Byte

        ' MainTop is a new bitmap on every load; its size follows ResType.
        If Diablo.ResType = 1 Then
            MainTop = New Bitmap(320, 175)
        Else
            MainTop = New Bitmap(640, 352)
        End If

        ' SarcObj restarts as one entry with x -1, the empty-list mark.
        ReDim SarcObj(0)
        SarcObj(0).x = -1
        If TalkBox Is Nothing Then TalkBox = DiabGetImage("Main\Talk.png")

        ' File names must match SaveMap and NewMapNo: Town.dia for level 0, a quest name for
        ' levels 30 to 38, and otherwise Map plus GetMapNo.
        Dim Tstream As System.IO.StreamReader
        If GameVars.LevelNo = 0 Then
            Tstream = New System.IO.StreamReader(Diablo.MainLoc & "Town.dia")
        ElseIf GameVars.LevelNo = 30 Then
            Tstream = New System.IO.StreamReader(Diablo.MainLoc & "Butcher.dia")
        ElseIf GameVars.LevelNo = 31 Then
            Tstream = New System.IO.StreamReader(Diablo.MainLoc & "Leoric.dia")
        ElseIf GameVars.LevelNo = 32 Then
            Tstream = New System.IO.StreamReader(Diablo.MainLoc & "Water.dia")
        ElseIf GameVars.LevelNo = 33 Then
            Tstream = New System.IO.StreamReader(Diablo.MainLoc & "Gharbad.dia")
        ElseIf GameVars.LevelNo = 34 Then
            Tstream = New System.IO.StreamReader(Diablo.MainLoc & "Ogden.dia")
        ElseIf GameVars.LevelNo = 35 Then
            Tstream = New System.IO.StreamReader(Diablo.MainLoc & "Valor.dia")
        ElseIf GameVars.LevelNo = 36 Then
            Tstream = New System.IO.StreamReader(Diablo.MainLoc & "Blind.dia")
        ElseIf GameVars.LevelNo = 37 Then
            Tstream = New System.IO.StreamReader(Diablo.MainLoc & "Bone.dia")
        ElseIf GameVars.LevelNo = 38 Then
            Tstream = New System.IO.StreamReader(Diablo.MainLoc & "Zhar.dia")
        Else
            Tstream = New System.IO.StreamReader(Diablo.MainLoc & "Map" & GetMapNo() & ".dia")
            'SOME NUMBERS DON'T EXIST, HOWEVER THE LOOPING SECTION AVOIDS THM
            'CAN BE PROBLEMATIC IF 'DEFAULT' FILES DON'T GET FILES CREATED
            'E.G. SPECIAL QUEST MAPS NEED TO BE CREATED FROM MY TEMPLATE
        End If

        ' y is the outer loop and x the inner one, so line n of the file is cell (n Mod 32, n \
        ' 32), and the file needs 1024 lines.
        For j As SByte = 0 To MapLen
            For i As SByte = 0 To MapLen
                ' Fields are cut with InStr, which is 1-based, and Substring, which is 0-based, so
                ' cty - ctx - 1 is the field length. Trace "2,0,0,0,5": the comma at 2 gives
                ' Substring(0, 1) = "2"; then ctx 2 and the next comma at 4 give Substring(2, 1) =
                ' "0". The last field runs from the fourth comma to the end: Substring(8, 1) =
                ' "5".
                MapLine = Tstream.ReadLine()
                ctx = 0
                cty = InStr(ctx + 1, MapLine, ",")
                MapList(i, j).CellBg = CByte(MapLine.Substring(ctx, cty - ctx - 1))
                ctx = cty
                cty = InStr(ctx + 1, MapLine, ",")
                MapList(i, j).Treasure = CShort(MapLine.Substring(ctx, cty - ctx - 1))
                ctx = cty
                cty = InStr(ctx + 1, MapLine, ",")
                ' Template files hold 0 or 1 here. SaveMap writes the Boolean's text, True or
                ' False, which reaches the last branch and is converted there.
                If MapLine.Substring(ctx, cty - ctx - 1) = "0" Then
                    MapList(i, j).HasMonster = False
                ElseIf MapLine.Substring(ctx, cty - ctx - 1) = "1" Then
                    MapList(i, j).HasMonster = True
                Else
                    MapList(i, j).HasMonster = MapLine.Substring(ctx, cty - ctx - 1)
                End If
                ctx = cty
                cty = InStr(ctx + 1, MapLine, ",")
                MapList(i, j).HasCorpse = CShort(MapLine.Substring(ctx, cty - ctx - 1))
                ctx = cty
                cty = Len(MapLine)
                MapList(i, j).HasObject = CShort(MapLine.Substring(ctx, cty - ctx))
                ' Cells are classified as they load. CellBg 11 on levels 0 to 4 joins SarcObj, and
                ' 8, 9 and 14 set the entry, exit and quest-exit positions. A later cell of the
                ' same kind overwrites an earlier one, so the last in file order is kept.
                If MapList(i, j).CellBg = 11 And GameVars.LevelNo <= 4 Then
                    'IMPORTANT: 11 is the background description of sarcs that can be moved.
                    If SarcObj.Length = 1 And SarcObj(0).x = -1 Then
                        SarcObj(0).x = i
                        SarcObj(0).y = j
                    Else
                        ReDim Preserve SarcObj(SarcObj.Length)
                        SarcObj(SarcObj.Length - 1).x = i
                        SarcObj(SarcObj.Length - 1).y = j
                    End If
                ElseIf MapList(i, j).CellBg = 8 Then
                    GameVars.MapEntryX = i
                    GameVars.MapEntryY = j
                ElseIf MapList(i, j).CellBg = 9 Then
                    GameVars.MapExitX = i
                    GameVars.MapExitY = j
                ElseIf MapList(i, j).CellBg = 14 Then
                    GameVars.MapQExitX = i
                    GameVars.MapQExitY = j
                End If
                ' Objects 16 to 18 join the same list whatever the CellBg, so UpdateContainer
                ' cycles them.
                If MapList(i, j).HasObject = 16 Or MapList(i, j).HasObject = 17 Or MapList(i, j).HasObject = 18 Then
                    If SarcObj.Length = 1 And SarcObj(0).x = -1 Then
                        SarcObj(0).x = i
                        SarcObj(0).y = j
                    Else
                        ReDim Preserve SarcObj(SarcObj.Length)
                        SarcObj(SarcObj.Length - 1).x = i
                        SarcObj(SarcObj.Length - 1).y = j
                    End If
                End If
            Next
        Next

        Tstream.Close()

        ' PicNo is derived only after the whole grid is read, because GetMapBackGroundString looks
        ' at all eight neighbours of each cell.
        If GameVars.LevelNo = 0 Then
            MakeTownMapBackGround()
        Else
            For j As SByte = 0 To MapLen
                For i As SByte = 0 To MapLen
                    MapList(i, j).PicNo = GetMapBackGroundString(i, j)
                Next
            Next
        End If

        'Quest items and objects placed on their levels
        If GameVars.LevelNo = 5 And GameVars.RockQuest = 1 Then
            ' Quest items are placed when the quest is in its starting state, and the state is
            ' then moved on, so each item appears only once.
            Dim Switch As New Random, MaxRocks As Byte = 0
            Dim newx, newy As SByte
            ' Random cells are drawn until one is walkable, is not within 4 cells of the entry in
            ' both x and y, and has no CellBg 2 at -X, +Y or -X+Y. Next(0, 32) gives 0 to 31, the
            ' whole map.
            While MaxRocks < 1
                newx = Switch.Next(0, 32)
                newy = Switch.Next(0, 32)
                If WalkCell(newx, newy) Then
                    If Not (newx > GameVars.MapEntryX - 5 And newx < GameVars.MapEntryX + 5 And newy > GameVars.MapEntryY - 5 And newy < GameVars.MapEntryY + 5) And Not GetMapSquare(newx - 1, newy).CellBg = 2 And Not GetMapSquare(newx, newy + 1).CellBg = 2 And Not GetMapSquare(newx - 1, newy + 1).CellBg = 2 Then
                        ' The new ItemList entry goes at the old Length, and that index is what
                        ' AddTreasure stores in the cell.
                        Dim NewSqIt As Short = ItemList.Length
                        ReDim Preserve ItemList(NewSqIt)
                        ItemList(NewSqIt).ItType = "Magic Rock"
                        LoadItemDefaults(NewSqIt)
                        AddTreasure(newx, newy, NewSqIt)
                        MaxRocks += 1
                    End If
                End If
            End While
            GameVars.RockQuest = 2
        ElseIf GameVars.LevelNo = 35 And GameVars.ValorQuest = 1 Then
            ' Level 35 uses fixed cells. AddTreasure moves an item to the nearest free walkable
            ' cell if one is already there.
            Dim NewSqIt As Short = ItemList.Length
            ReDim Preserve ItemList(NewSqIt)
            ItemList(NewSqIt).ItType = "Blood Stone"
            LoadItemDefaults(NewSqIt)
            AddTreasure(13, 19, NewSqIt)

            NewSqIt += 1
            ReDim Preserve ItemList(NewSqIt)
            ItemList(NewSqIt).ItType = "Blood Stone"
            LoadItemDefaults(NewSqIt)
            AddTreasure(12, 8, NewSqIt)

            NewSqIt += 1
            ReDim Preserve ItemList(NewSqIt)
            ItemList(NewSqIt).ItType = "Blood Stone"
            LoadItemDefaults(NewSqIt)
            AddTreasure(18, 8, NewSqIt)

            NewSqIt += 1
            ReDim Preserve ItemList(NewSqIt)
            ItemList(NewSqIt).ItType = "Arkaine's Valor"
            ' This item is filled by DefaultMagicItem and GetItUnique instead of LoadItemDefaults,
            ' and it starts unidentified.
            ItemList(NewSqIt).MagNo = DefaultMagicItem(NewSqIt)
            GetItUnique(NewSqIt, 1, "Arkaine's Valor")
            ItemList(NewSqIt).Identified = False
            AddTreasure(15, 3, NewSqIt)

            ' These object numbers use PicObjs indexes within 18 to 24, which LoadObjects loads
            ' from their own files on levels 35 to 37.
            MapList(14, 19).HasObject = 20
            MapList(15, 12).HasObject = 19
            MapList(14, 23).HasObject = 22
            GameVars.ValorQuest = 2
        ElseIf GameVars.LevelNo = 36 And GameVars.BlindQuest = 1 Then 'blind
            MapList(14, 14).HasObject = 22
            GameVars.BlindQuest = 2
        ElseIf GameVars.LevelNo = 37 And GameVars.BoneQuest = 1 Then 'bone
            MapList(15, 28).HasObject = 22
            MapList(16, 9).HasObject = 22
            MapList(12, 13).HasObject = 24
            MapList(19, 13).HasObject = 24
            GameVars.BoneQuest = 2
        ElseIf GameVars.LevelNo = 9 Then
            ' MushroomQuest 1 places the first item and becomes 2; MushroomQuest 3 places the
            ' second item and becomes 5.
            If GameVars.MushroomQuest = 1 Then
                Dim Switch As New Random, MaxRocks As Byte = 0
                Dim newx, newy As SByte
                While MaxRocks < 1
                    newx = Switch.Next(0, 32)
                    newy = Switch.Next(0, 32)
                    If WalkCell(newx, newy) Then
                        If Not (newx > GameVars.MapEntryX - 5 And newx < GameVars.MapEntryX + 5 And newy > GameVars.MapEntryY - 5 And newy < GameVars.MapEntryY + 5) And Not GetMapSquare(newx - 1, newy).CellBg = 2 And Not GetMapSquare(newx, newy + 1).CellBg = 2 And Not GetMapSquare(newx - 1, newy + 1).CellBg = 2 Then
                            Dim NewSqIt As Short = ItemList.Length
                            ReDim Preserve ItemList(NewSqIt)
                            ItemList(NewSqIt).ItType = "Fungal Tome"
                            LoadItemDefaults(NewSqIt)
                            AddTreasure(newx, newy, NewSqIt)
                            MaxRocks += 1
                        End If
                    End If
                End While
                GameVars.MushroomQuest = 2
            ElseIf GameVars.MushroomQuest = 3 Then
                Dim Switch As New Random, MaxRocks As Byte = 0
                Dim newx, newy As SByte
                While MaxRocks < 1
                    newx = Switch.Next(0, 32)
                    newy = Switch.Next(0, 32)
                    If WalkCell(newx, newy) Then
                        If Not (newx > GameVars.MapEntryX - 5 And newx < GameVars.MapEntryX + 5 And newy > GameVars.MapEntryY - 5 And newy < GameVars.MapEntryY + 5) And Not GetMapSquare(newx - 1, newy).CellBg = 2 And Not GetMapSquare(newx, newy + 1).CellBg = 2 And Not GetMapSquare(newx - 1, newy + 1).CellBg = 2 Then
                            Dim NewSqIt As Short = ItemList.Length
                            ReDim Preserve ItemList(NewSqIt)
                            ItemList(NewSqIt).ItType = "Giant Mushroom"
                            LoadItemDefaults(NewSqIt)
                            AddTreasure(newx, newy, NewSqIt)
                            MaxRocks += 1
                        End If
                    End If
                End While
                GameVars.MushroomQuest = 5
            End If
        ElseIf GameVars.LevelNo = 10 And GameVars.AnvilQuest = 1 Then
            Dim Switch As New Random, MaxRocks As Byte = 0
            Dim newx, newy As SByte
            While MaxRocks < 1
                newx = Switch.Next(0, 32)
                newy = Switch.Next(0, 32)
                If WalkCell(newx, newy) Then
                    If Not (newx > GameVars.MapEntryX - 5 And newx < GameVars.MapEntryX + 5 And newy > GameVars.MapEntryY - 5 And newy < GameVars.MapEntryY + 5) And Not GetMapSquare(newx - 1, newy).CellBg = 2 And Not GetMapSquare(newx, newy + 1).CellBg = 2 And Not GetMapSquare(newx - 1, newy + 1).CellBg = 2 Then
                        Dim NewSqIt As Short = ItemList.Length
                        ReDim Preserve ItemList(NewSqIt)
                        ItemList(NewSqIt).ItType = "Anvil of Fury"
                        LoadItemDefaults(NewSqIt)
                        AddTreasure(newx, newy, NewSqIt)
                        MaxRocks += 1
                    End If
                End If
            End While
            GameVars.AnvilQuest = 2
        End If

        ' MapLine is reused here as the tileset folder name. Each array size must cover the
        ' highest picture number used by that tileset: 93 for the town layout, and the per-section
        ' maximums of GetMapBackGroundString for the others.
        If GameVars.LevelNo = 0 Then
            MapLine = "Town"
            ' PicSquares is resized and reloaded only when LoadPicSquares is True. Otherwise the
            ' pictures, shade copies and objects from the previous load stay in use.
            If LoadPicSquares Then
                ReDim PicSquares(93)
            End If
        ElseIf GameVars.LevelNo <= 4 Or GameVars.LevelNo = 30 Or GameVars.LevelNo = 31 Or GameVars.LevelNo = 33 Or GameVars.LevelNo = 34 Then
            MapLine = "Crypt"
            If LoadPicSquares Then
                ReDim PicSquares(35)
            End If
        ElseIf GameVars.LevelNo <= 8 Or GameVars.LevelNo = 35 Or GameVars.LevelNo = 36 Or GameVars.LevelNo = 37 Or GameVars.LevelNo = 38 Then
            MapLine = "Catacomb"
            If LoadPicSquares Then
                ReDim PicSquares(21)
            End If
        ElseIf GameVars.LevelNo <= 12 Or GameVars.LevelNo = 32 Then
            MapLine = "Cave"
            If LoadPicSquares Then
                ReDim PicSquares(39)
            End If
        ElseIf GameVars.LevelNo <= 16 Then
            MapLine = "Hell"
            If LoadPicSquares Then
                ReDim PicSquares(28)
            End If
        End If
        If LoadPicSquares Then
            For CNo = 0 To PicSquares.Length - 1
                If CNo < 10 Then
                    ' Names are the folder's first two letters plus a three-digit number: in
                    ' Crypt, picture 5 is Cr005.gif and picture 12 is Cr012.gif.
                    PicSquares(CNo) = DiabGetImage(MapLine & "\" & MapLine.Substring(0, 2) & "00" & CNo & ".gif")
                Else
                    PicSquares(CNo) = DiabGetImage(MapLine & "\" & MapLine.Substring(0, 2) & "0" & CNo & ".gif")
                End If
            Next
            ' The shade copies are made from the pictures just loaded, so this has to follow the
            ' loop.
            If Diablo.CellShading Then LoadShadePics()
            LoadObjects()
        End If
    End Sub
    ''' <summary>
    ''' Writes MapList back to the file Load_Map would read for this level, overwriting it.
    ''' </summary>
    Public Sub SaveMap()
        'The map needs to be saved, especially for leoric and butcher levels.
        'Saving is just a reverse of loading.
        Dim Saver As System.IO.StreamWriter
        If GameVars.LevelNo = 0 Then
            Saver = New System.IO.StreamWriter(Diablo.MainLoc & "Town.dia")
        ElseIf GameVars.LevelNo = 30 Then
            Saver = New System.IO.StreamWriter(Diablo.MainLoc & "Butcher.dia")
        ElseIf GameVars.LevelNo = 31 Then
            Saver = New System.IO.StreamWriter(Diablo.MainLoc & "Leoric.dia")
        ElseIf GameVars.LevelNo = 32 Then
            Saver = New System.IO.StreamWriter(Diablo.MainLoc & "Water.dia")
        ElseIf GameVars.LevelNo = 33 Then
            Saver = New System.IO.StreamWriter(Diablo.MainLoc & "Gharbad.dia")
        ElseIf GameVars.LevelNo = 34 Then
            Saver = New System.IO.StreamWriter(Diablo.MainLoc & "Ogden.dia")
        ElseIf GameVars.LevelNo = 35 Then
            Saver = New System.IO.StreamWriter(Diablo.MainLoc & "Valor.dia")
        ElseIf GameVars.LevelNo = 36 Then
            Saver = New System.IO.StreamWriter(Diablo.MainLoc & "Blind.dia")
        ElseIf GameVars.LevelNo = 37 Then
            Saver = New System.IO.StreamWriter(Diablo.MainLoc & "Bone.dia")
        ElseIf GameVars.LevelNo = 38 Then
            Saver = New System.IO.StreamWriter(Diablo.MainLoc & "Zhar.dia")
        Else
            Saver = New System.IO.StreamWriter(Diablo.MainLoc & "Map" & GetMapNo() & ".dia")
        End If

        Dim MapLine As String

        ' Same order as Load_Map, y outer and x inner, so a later load puts every line back on its
        ' cell. PicNo is not written.
        For j As Byte = 0 To MapLen
            For i As Byte = 0 To MapLen
                MapLine = MapList(i, j).CellBg
                MapLine &= "," & MapList(i, j).Treasure
                ' The Boolean is written as its text, True or False; Load_Map's last HasMonster
                ' branch converts it back.
                MapLine &= "," & MapList(i, j).HasMonster
                MapLine &= "," & MapList(i, j).HasCorpse
                MapLine &= "," & MapList(i, j).HasObject
                ' vbNewLine ends each line, and ReadLine splits on it when loading.
                Saver.Write(MapLine & vbNewLine)
            Next
        Next

        ' Close flushes and releases the file.
        Saver.Close()
    End Sub
#End Region

End Module
