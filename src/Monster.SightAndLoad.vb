' Loads the monsters for the current level and decides which monsters near the visible area can
' see the character. LoadMon fills MonList, either with fixed town entries or from a
' comma-separated level file, then loads stats and pictures and starts an empty MonScrList.
' LoadMonScrList rebuilds MonScrList from living monsters inside a window around the screen
' origin, storing each one's sight flag, and UpdateLoS later refreshes those flags in place.
' LineOfSight walks the cells between monster and character and reports no sight as soon as a cell
' has background value 2 or 5.
Option Strict Off
Option Explicit On

Imports System.IO

Partial Public Module Monster

    ''' <summary>
    ''' The character's map cell is ScrLhsX + CharX, ScrTopY + CharY. A shared column, a shared row
    ''' and an exact diagonal are each walked cell by cell on the map grid; any other angle is
    ''' sampled along a line in screen pixels.
    ''' </summary>
    Public Function LineOfSight(ByVal MonNo As Byte) As Boolean 'Calculates whether monster has a line of sight to character
        Dim PointX As Short
        Dim PointY As Short
        Dim ScrX As Short
        Dim ScrY As Short
        Dim ScrMonX As Short
        Dim ScrMonY As Short
        Dim StepCount As Byte
        Dim CellLoc As CellLoc
        Dim StepX As Short
        Dim StepY As Short
        Dim StepXB As Short
        Dim StepYB As Short
        Dim i As Byte

        ' With the sight option off, or in the town on level 0, every monster counts as seeing the
        ' character.
        If Diablo.MonLoS = False Or GameVars.LevelNo = 0 Then Return True

        If IsAdjacent(MonList(MonNo).X, MonList(MonNo).Y, GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY) = True Then Return True
        If MonList(MonNo).X = GameVars.ScrLhsX + GameVars.CharX Then
            ' StepY is moved one cell toward zero before each test, so the character's cell is
            ' skipped and the monster's own cell is tested last. For example, a monster at Y 10
            ' and a character at Y 13 tests cells 12, 11 and 10.
            StepY = (GameVars.ScrTopY + GameVars.CharY) - MonList(MonNo).Y
            If StepY < 0 Then StepYB = 1 Else StepYB = -1
            Do While StepY <> 0
                StepY = StepY + StepYB
                If GetMapSquare(MonList(MonNo).X, MonList(MonNo).Y + StepY).CellBg = 2 Or GetMapSquare(MonList(MonNo).X, MonList(MonNo).Y + StepY).CellBg = 5 Then Return False
                ' Setting the function value and not returning lets the loop go on; if no blocking
                ' cell is found, the function ends with True.
                LineOfSight = True
            Loop
        ElseIf MonList(MonNo).Y = GameVars.ScrTopY + GameVars.CharY Then
            StepX = (GameVars.ScrLhsX + GameVars.CharX) - MonList(MonNo).X
            If StepX < 0 Then StepXB = 1 Else StepXB = -1
            Do While StepX <> 0
                StepX = StepX + StepXB
                If GetMapSquare(MonList(MonNo).X + StepX, MonList(MonNo).Y).CellBg = 2 Or GetMapSquare(MonList(MonNo).X + StepX, MonList(MonNo).Y).CellBg = 5 Then Return False
                LineOfSight = True
            Loop
        Else
            StepX = (GameVars.ScrLhsX + GameVars.CharX) - MonList(MonNo).X
            StepY = (GameVars.ScrTopY + GameVars.CharY) - MonList(MonNo).Y

            ' Equal offsets mean an exact diagonal, so both offsets shrink together. For example,
            ' StepX 3 and StepY -3 give steps of -1 and +1, testing offsets (2,-2), (1,-1) and
            ' (0,0).
            If Math.Abs(StepX) = Math.Abs(StepY) Then
                If StepX > 0 And StepY > 0 Then
                    StepXB = -1 : StepYB = -1
                ElseIf StepX < 0 And StepY < 0 Then
                    StepXB = 1 : StepYB = 1
                ElseIf StepX > 0 And StepY < 0 Then
                    StepXB = -1 : StepYB = 1
                Else
                    ' Neither offset can be zero here, so this branch is StepX below zero with
                    ' StepY above zero.
                    StepXB = 1 : StepYB = -1
                End If
                Do While StepX <> 0 And StepY <> 0
                    StepX = StepX + StepXB
                    StepY = StepY + StepYB
                    If GetMapSquare(MonList(MonNo).X + StepX, MonList(MonNo).Y + StepY).CellBg = 2 Or GetMapSquare(MonList(MonNo).X + StepX, MonList(MonNo).Y + StepY).CellBg = 5 Then Return False
                    LineOfSight = True
                Loop
            Else

                'Convert character screen coordinates (-above 1 cell so I can return multiple values-)

                ScrX = ((GameVars.CharY + GameVars.CharX) - 1) * (Diablo.wid / 2) + CharMoveOffset("x")
                ScrY = ((GameVars.CharY - GameVars.CharX) - 1) * (Diablo.hei / 2) + CharMoveOffset("y")

                'Convert monster screen coordinates (-above 1 cell so I can return multiple values-)

                ScrMonX = ((MonList(MonNo).Y - GameVars.ScrTopY) + (MonList(MonNo).X - GameVars.ScrLhsX) - 1) * (Diablo.wid / 2)
                ScrMonY = ((MonList(MonNo).Y - GameVars.ScrTopY) - (MonList(MonNo).X - GameVars.ScrLhsX) - 1) * (Diablo.hei / 2)


                'Find distance between 2 points

                StepX = ScrX - ScrMonX
                StepY = ScrY - ScrMonY

                'Resize 2 points to 1 cell per movement

                If Math.Abs(StepX) > Math.Abs(StepY) Then
                    ' The larger pixel distance divided by ResType * 10 sets the number of
                    ' samples. For example, if ResType * 10 were 20, then StepX 100 and StepY -40
                    ' give 5 steps of (20,-8).
                    StepCount = Math.Abs(StepX / (Diablo.ResType * 10))
                Else
                    StepCount = Math.Abs(StepY / (Diablo.ResType * 10))
                End If

                ' Points closer than one sample count as having no sight, and the check also keeps
                ' the next division from dividing by zero.
                If StepCount = 0 Then Return False

                ' Storing the quotient in a Short rounds it, so the sampled points can drift
                ' slightly from the exact line over many steps.
                StepX = StepX / StepCount
                StepY = StepY / StepCount

                'Start at monster location, and go 1 cell at a time until character location is reached

                PointX = ScrMonX + StepX
                PointY = ScrMonY + StepY

                ' Only the StepCount - 1 points strictly between monster and character are
                ' tested, never either end point.
                For i = 1 To StepCount - 1
                    ' ClickCell turns a screen pixel back into a screen-relative cell, and adding
                    ' the scroll origin gives the map cell to test.
                    CellLoc = ClickCell(PointX, PointY)
                    If GetMapSquare(CellLoc.x + GameVars.ScrLhsX, CellLoc.y + GameVars.ScrTopY).CellBg = 2 Or GetMapSquare(CellLoc.x + GameVars.ScrLhsX, CellLoc.y + GameVars.ScrTopY).CellBg = 5 Then Return False 'No line of sight

                    PointX = PointX + StepX
                    PointY = PointY + StepY

                Next
                Return True
            End If
        End If

    End Function 'Calculates whether monster has a line of sight to character

    ''' <summary>
    ''' Recomputes the sight flag for each entry already listed, without changing which monsters are
    ''' in the list.
    ''' </summary>
    Public Sub UpdateLoS()
        If MonScrList.Count = 0 Then Exit Sub
        If Diablo.MonLoS = False Then Exit Sub
        For i As Byte = 0 To MonScrList.Count - 1
            Dim MonScr As Mon_Screen
            ' A monster number of -1 ends the scan, and any later entries keep their old flags.
            If MonScrList(i).MonNo = -1 Then Exit For
            MonScr.MonNo = MonScrList(i).MonNo
            MonScr.MonLos = LineOfSight(MonScrList(i).MonNo)
            ' The entry is rebuilt and written back whole, because reading a structure through the
            ' List indexer gives a copy.
            MonScrList(i) = MonScr
        Next
    End Sub

    Public Sub LoadMonScrList()
        'Places monsters on screen into a list, to be processed afterwards
        Dim i As Byte
        Dim MonScr As Mon_Screen
        ' This default is always replaced by LineOfSight before an entry is added.
        MonScr.MonLos = True
        If MonScrList Is Nothing Then
            MonScrList = New List(Of Mon_Screen)
        Else
            MonScrList.Clear()
        End If
        For i = 0 To MonList.Length - 1
            ' The window is inclusive. For example, ScrLhsX 20 and ScrTopY 30 accept X from 15 to
            ' 25 and Y from 30 to 40, and dead monsters are left out.
            If MonList(i).MonDead = False AndAlso (MonList(i).X >= GameVars.ScrLhsX - 5 And MonList(i).X <= GameVars.ScrLhsX + 5 And MonList(i).Y >= GameVars.ScrTopY And MonList(i).Y <= GameVars.ScrTopY + 10) Then
                MonScr.MonNo = i
                MonScr.MonLos = LineOfSight(i)
                MonScrList.Add(MonScr)
            End If
        Next i
    End Sub

    Public Sub LoadMon()
        Dim MonIndFile As StreamReader
        Dim NoOfMon As Byte
        Dim NoString As String
        Dim Place1 As Short
        Dim Place2 As Short
        Dim i As Byte

        'Initialise monsters

        MonTimer = 50 * Diablo.FrameSkip
        MonUType = 0

        If GameVars.LevelNo = 0 Then

            MonTimer = 100 * Diablo.FrameSkip 'Town is a slower game
            ' ReDim with an upper bound of 7 gives eight entries, 0 to 7. The Butcher quest state
            ' 1 adds a ninth entry and keeps the first eight.
            ReDim MonList(7)

            'Set up 'demo' monsters in makeshift town

            MonList(0).CurrHP = 1

            MonList(0).MonType = 1
            MonList(0).X = 11
            MonList(0).Y = 19
            MonList(0).MonAction = 3
            MonList(0).MonActCounter = 0

            MonList(1).CurrHP = 1
            MonList(1).MonType = 1
            MonList(1).X = 11
            MonList(1).Y = 14
            MonList(1).MonAction = 3
            ' 60 / 3.75 is 16, so with a FrameSkip of 2 this counter starts at 8.
            MonList(1).MonActCounter = 60 / 3.75 / Diablo.FrameSkip 'Should be multiple of action duration

            MonList(2).CurrHP = 1
            MonList(2).MonType = 2
            MonList(2).X = 11
            MonList(2).Y = 23
            MonList(2).MonAction = 4
            MonList(2).MonActCounter = 0

            MonList(3).CurrHP = 1
            MonList(3).MonType = 2
            MonList(3).X = 7
            MonList(3).Y = 24
            MonList(3).MonAction = 3
            MonList(3).MonActCounter = 0

            MonList(4).CurrHP = 1
            MonList(4).MonType = 2
            MonList(4).X = 5
            MonList(4).Y = 20
            MonList(4).MonAction = 2
            MonList(4).MonActCounter = 0

            MonList(5).CurrHP = 1
            MonList(5).MonType = 2
            MonList(5).X = 1
            MonList(5).Y = 26
            MonList(5).MonAction = 2
            MonList(5).MonActCounter = 19 / Diablo.FrameSkip

            MonList(6).CurrHP = 1
            MonList(6).MonType = 1
            MonList(6).X = 28
            MonList(6).Y = 30
            MonList(6).MonAction = 2
            MonList(6).MonActCounter = 0

            MonList(7).CurrHP = 1
            MonList(7).MonType = 1
            MonList(7).X = 18
            MonList(7).Y = 2
            MonList(7).MonAction = 2
            MonList(7).MonActCounter = 18 / Diablo.FrameSkip

            If GameVars.ButcherQuest = 1 Then
                ReDim Preserve MonList(8)

                MonList(8).CurrHP = 1
                MonList(8).MonType = 1
                MonList(8).X = 27
                MonList(8).Y = 6
                MonList(8).MonAction = 4
                MonList(8).MonActCounter = 0
            End If

            ' Town skips the file, stats and list reset below, so MonScrList and UpdateHasMonster
            ' are left as they were before this call.
            Mon1.MonFolder = "Town"
            Mon1.MWalkFrames = 39
            Mon1.MAttFrames = 34
            Mon1.MDeathFrames = 8
            Mon2.MonFolder = "Town2"
            Mon2.MWalkFrames = 38
            Mon2.MAttFrames = 25
            Mon2.MDeathFrames = 16
            LoadTownPics()
            Exit Sub
        ElseIf GameVars.LevelNo = 30 Then
            ' Levels 30 to 38 read named files, and every other dungeon level reads a file
            ' numbered by GetMapNo.
            MonIndFile = New StreamReader(Diablo.MainLoc & "MonButcher.dia")
        ElseIf GameVars.LevelNo = 31 Then
            MonIndFile = New StreamReader(Diablo.MainLoc & "MonLeoric.dia")
        ElseIf GameVars.LevelNo = 32 Then
            MonIndFile = New StreamReader(Diablo.MainLoc & "MonWater.dia")
        ElseIf GameVars.LevelNo = 33 Then
            MonIndFile = New StreamReader(Diablo.MainLoc & "MonGharbad.dia")
        ElseIf GameVars.LevelNo = 34 Then
            MonIndFile = New StreamReader(Diablo.MainLoc & "MonOgden.dia")
        ElseIf GameVars.LevelNo = 35 Then
            MonIndFile = New StreamReader(Diablo.MainLoc & "MonValor.dia")
        ElseIf GameVars.LevelNo = 36 Then
            MonIndFile = New StreamReader(Diablo.MainLoc & "MonBlind.dia")
        ElseIf GameVars.LevelNo = 37 Then
            MonIndFile = New StreamReader(Diablo.MainLoc & "MonBone.dia")
        ElseIf GameVars.LevelNo = 38 Then
            MonIndFile = New StreamReader(Diablo.MainLoc & "MonZhar.dia")
        Else
            MonIndFile = New StreamReader(Diablo.MainLoc & "Mon" & GetMapNo() & ".dia")
        End If
        NoString = MonIndFile.ReadLine()
        ' The first line holds the monster count and is converted implicitly under Option Strict
        ' Off. A count of 0 still leaves MonList with one entry holding default values.
        NoOfMon = NoString
        If NoOfMon = 0 Then
            ReDim MonList(0)
        Else
            ReDim MonList(NoOfMon - 1)
            For i = 0 To NoOfMon - 1
                NoString = MonIndFile.ReadLine()
                Place1 = 0
                ' Each line holds eight comma-separated fields: type, X, Y, Facing, CurrHP,
                ' MonAction, MonActCounter and MonTimerTick. InStr is 1-based, so the previous
                ' comma's position is the 0-based start of the next field. For example, in
                ' "3,12,..." the second field starts at 2, the next comma is found at 5, and
                ' Substring(2, 2) gives "12".
                Place2 = InStr(Place1 + 1, NoString, ",")

                MonList(i).MonType = NoString.Substring(Place1, (Place2 - Place1) - 1)
                ' If both types 3 and 4 appear, the later line in the file decides MonUType.
                If MonList(i).MonType = 3 Then
                    MonUType = 3
                ElseIf MonList(i).MonType = 4 Then
                    MonUType = 4
                End If
                Place1 = Place2
                Place2 = InStr(Place1 + 1, NoString, ",")

                MonList(i).X = NoString.Substring(Place1, (Place2 - Place1) - 1)
                Place1 = Place2
                Place2 = InStr(Place1 + 1, NoString, ",")

                MonList(i).Y = NoString.Substring(Place1, (Place2 - Place1) - 1)
                Place1 = Place2
                Place2 = InStr(Place1 + 1, NoString, ",")

                MonList(i).Facing = NoString.Substring(Place1, (Place2 - Place1) - 1)
                Place1 = Place2
                Place2 = InStr(Place1 + 1, NoString, ",")

                MonList(i).CurrHP = NoString.Substring(Place1, (Place2 - Place1) - 1)
                Place1 = Place2
                Place2 = InStr(Place1 + 1, NoString, ",")

                MonList(i).MonAction = NoString.Substring(Place1, (Place2 - Place1) - 1)
                Place1 = Place2
                Place2 = InStr(Place1 + 1, NoString, ",")

                MonList(i).MonActCounter = NoString.Substring(Place1, (Place2 - Place1) - 1)
                Place1 = Place2
                ' The last field has no comma after it, so it runs to the end of the line and
                ' keeps its full length.
                Place2 = Len(NoString)

                MonList(i).MonTimerTick = NoString.Substring(Place1, (Place2 - Place1))
                MonList(i).MonDead = False

            Next i
        End If
        MonIndFile.Close()

        'Initialise monsters on current level

        LoadMonStats()
        LoadMonPics()
        MonScrList = New List(Of Mon_Screen)
        UpdateHasMonster()
    End Sub

End Module
