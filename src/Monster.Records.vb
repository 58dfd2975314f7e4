' Holds the monster records: a per-kind template with stats and animation frames, the live state
' of one placed monster, and a screen cell pairing a monster number with a line-of-sight flag.
' LoadTownPics fills the walk, attack and death frame lists of the two kinds Mon1 and Mon2 by
' slicing strip images from each kind's folder, so MonFolder and the frame counts must be set
' before it runs. SaveMon writes the living entries of MonList to a text file chosen by the
' current level.
Partial Public Module Monster
    ''' <summary>
    ''' Template shared by every monster of one kind; the frame counts say how many frame columns
    ''' each strip image holds.
    ''' </summary>
    Structure Mon_Generic
        Dim MonName As String
        Dim MonFolder As String
        Dim MWalkFrames As Byte
        Dim MAttFrames As Byte
        Dim MDeathFrames As Byte
        Dim MHitFrames As Byte
        Dim MonLevel As SByte
        Dim RangedType As Byte
        Dim AC As Short
        Dim ToHit As Short
        Dim MinDam As Short
        Dim MaxDam As Short
        Dim XP As Short
        Dim ResMag As Byte
        Dim ResFire As Byte
        Dim ResLtng As Byte
        ''' <summary>
        ''' These lists stay Nothing until LoadTownPics allocates them.
        ''' </summary>
        Dim MonAttack As List(Of Image)
        Dim MonWalk As List(Of Image)
        Dim MonDeath As List(Of Image)
        Dim MonHit As List(Of Image)
    End Structure

    ''' <summary>
    ''' State of one placed monster; SaveMon stores every field from MonType to MonTimerTick.
    ''' </summary>
    Structure Mon_Individual
        Dim MonType As Byte
        ''' <summary>
        ''' SByte keeps map coordinates within -128 to 127.
        ''' </summary>
        Dim X As SByte
        Dim Y As SByte
        Dim Facing As Byte
        Dim CurrHP As Short
        Dim MonAction As Byte
        Dim MonActCounter As Byte
        Dim MonTimerTick As Short
        Dim DestX As SByte 'Here X,Y refer to the location where the monster wants to go
        Dim DestY As SByte
        Dim MonDead As Boolean
    End Structure

    Structure Mon_Screen
        Dim MonNo As SByte
        Dim MonLos As Boolean
    End Structure

    ''' <summary>
    ''' Loads the animation frames for the two kinds in order: Mon1 walk, attack and death, then the
    ''' same for Mon2, advancing the progress bar between steps.
    ''' </summary>
    Public Sub LoadTownPics()
        'Load monsters
        Dim ImContainer As Image

        Dim N As Byte
        Dim FullFolder As String

        FullFolder = "Monsters" & "\" & Mon1.MonFolder & "\"

        ' Only Mon1.MonAttack is tested, because Mon1 and Mon2 lists are always allocated together
        ' in the Else branch; clearing reuses them on a reload.
        If Not Mon1.MonAttack Is Nothing Then
            'Clear them up then
            Mon1.MonAttack.Clear()
            Mon1.MonWalk.Clear()
            Mon1.MonDeath.Clear()
            Mon1.MonHit.Clear()

            Mon2.MonAttack.Clear()
            Mon2.MonWalk.Clear()
            Mon2.MonDeath.Clear()
            Mon2.MonHit.Clear()
        Else
            Mon1.MonAttack = New List(Of Image)
            Mon1.MonWalk = New List(Of Image)
            Mon1.MonDeath = New List(Of Image)
            Mon1.MonHit = New List(Of Image)

            Mon2.MonAttack = New List(Of Image)
            Mon2.MonWalk = New List(Of Image)
            Mon2.MonDeath = New List(Of Image)
            Mon2.MonHit = New List(Of Image)
        End If

        ' Forces release of earlier images before the next large strip is opened.
        GC.Collect()
        GC.WaitForPendingFinalizers()

        'Load walk motion
        ImContainer = DiabGetImage(FullFolder & "W.png")

        ' Each frame is 48 * ResType pixels wide and the full strip height; with ResType 1,
        ' FrameSkip 2 and 8 walk frames, N runs 0, 2, 4, 6 and crops at x 0, 96, 192 and 288,
        ' keeping 4 frames.
        For N = 0 To Mon1.MWalkFrames - 1 Step Diablo.FrameSkip
            Mon1.MonWalk.Add(GetPicSection(ImContainer, N * (48 * Diablo.ResType), 0, 48 * Diablo.ResType, ImContainer.Height))
        Next

        ' The whole strip is disposed once sliced, so only the cut frames stay referenced.
        ImContainer.Dispose()
        ImContainer = Nothing

        GC.Collect()
        GC.WaitForPendingFinalizers()

        ' The bar values climb 10, 14, 20, 23, 26 across the six loads.
        Diablo.ShowProgBar(10)

        'Load attack motion
        ImContainer = DiabGetImage(FullFolder & "A.png")
        For N = 0 To Mon1.MAttFrames - 1 Step Diablo.FrameSkip
            Mon1.MonAttack.Add(GetPicSection(ImContainer, N * (48 * Diablo.ResType), 0, 48 * Diablo.ResType, ImContainer.Height))
        Next
        ImContainer.Dispose()
        ImContainer = Nothing

        GC.Collect()
        GC.WaitForPendingFinalizers()

        Diablo.ShowProgBar(14)

        'Load death motion
        ImContainer = DiabGetImage(FullFolder & "D.png")
        For N = 0 To Mon1.MDeathFrames - 1 Step Diablo.FrameSkip
            Mon1.MonDeath.Add(GetPicSection(ImContainer, N * (48 * Diablo.ResType), 0, 48 * Diablo.ResType, ImContainer.Height))
        Next
        ImContainer.Dispose()
        ImContainer = Nothing
        Diablo.ShowProgBar(20)

        ' Same three loads repeated for the second kind's folder.
        FullFolder = "Monsters" & "\" & Mon2.MonFolder & "\"

        GC.Collect()
        GC.WaitForPendingFinalizers()

        'Load walk motion
        ImContainer = DiabGetImage(FullFolder & "W.png")
        For N = 0 To Mon2.MWalkFrames - 1 Step Diablo.FrameSkip
            Mon2.MonWalk.Add(GetPicSection(ImContainer, N * (48 * Diablo.ResType), 0, 48 * Diablo.ResType, ImContainer.Height))
        Next
        ImContainer.Dispose()
        ImContainer = Nothing

        GC.Collect()
        GC.WaitForPendingFinalizers()

        Diablo.ShowProgBar(23)

        'Load attack motion
        ImContainer = DiabGetImage(FullFolder & "A.png")
        For N = 0 To Mon2.MAttFrames - 1 Step Diablo.FrameSkip
            Mon2.MonAttack.Add(GetPicSection(ImContainer, N * (48 * Diablo.ResType), 0, 48 * Diablo.ResType, ImContainer.Height))
        Next
        ImContainer.Dispose()
        ImContainer = Nothing

        GC.Collect()
        GC.WaitForPendingFinalizers()

        Diablo.ShowProgBar(26)

        'Load death motion
        ImContainer = DiabGetImage(FullFolder & "D.png")
        For N = 0 To Mon2.MDeathFrames - 1 Step Diablo.FrameSkip
            Mon2.MonDeath.Add(GetPicSection(ImContainer, N * (48 * Diablo.ResType), 0, 48 * Diablo.ResType, ImContainer.Height))
        Next
        ImContainer.Dispose()
        ImContainer = Nothing

        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    ''' <summary>
    ''' Writes the living monsters of the current level so they can be restored on return.
    ''' </summary>
    Public Sub SaveMon()
        Dim N As Byte
        Dim LiveCount As Byte = 0
        Dim Sw As IO.StreamWriter
        Dim Str As String

        ' Level 0 keeps no monster file.
        If GameVars.LevelNo = 0 Then Exit Sub

        ' Levels 30 to 38 each get a fixed named file; every other level uses the map number in
        ' the file name.
        If GameVars.LevelNo = 30 Then
            Sw = New IO.StreamWriter(Diablo.MainLoc & "MonButcher.dia", False)
        ElseIf GameVars.LevelNo = 31 Then
            Sw = New IO.StreamWriter(Diablo.MainLoc & "MonLeoric.dia", False)
        ElseIf GameVars.LevelNo = 32 Then
            Sw = New IO.StreamWriter(Diablo.MainLoc & "MonWater.dia", False)
        ElseIf GameVars.LevelNo = 33 Then
            Sw = New IO.StreamWriter(Diablo.MainLoc & "MonGharbad.dia", False)
        ElseIf GameVars.LevelNo = 34 Then
            Sw = New IO.StreamWriter(Diablo.MainLoc & "MonOgden.dia", False)
        ElseIf GameVars.LevelNo = 35 Then
            Sw = New IO.StreamWriter(Diablo.MainLoc & "MonValor.dia", False)
        ElseIf GameVars.LevelNo = 36 Then
            Sw = New IO.StreamWriter(Diablo.MainLoc & "MonBlind.dia", False)
        ElseIf GameVars.LevelNo = 37 Then
            Sw = New IO.StreamWriter(Diablo.MainLoc & "MonBone.dia", False)
        ElseIf GameVars.LevelNo = 38 Then
            Sw = New IO.StreamWriter(Diablo.MainLoc & "MonZhar.dia", False)
        Else
            ' False means any earlier save for this level is overwritten, not appended to.
            Sw = New IO.StreamWriter(Diablo.MainLoc & "Mon" & Map.GetMapNo & ".dia", False)
        End If

        ' N and LiveCount are Byte, so MonList must hold at most 255 entries or the counter overflows.
        For N = 0 To MonList.Length - 1 Step 1
            If MonList(N).MonDead = False Then LiveCount += 1
        Next

        ' The count comes first so a reader knows how many rows follow.
        Sw.WriteLine(LiveCount)
        For N = 0 To MonList.Length - 1 Step 1
            With MonList(N)
                If .MonDead = False Then
                    ' One comma-separated row per living monster; for example type 3 at 10,-2
                    ' facing 1 with 25 HP, action 0, counter 0, tick 5 gives "3,10,-2,1,25,0,0,5".
                    ' Dead monsters and DestX, DestY are not stored.
                    Str = .MonType & ","
                    Str &= .X & ","
                    Str &= .Y & ","
                    Str &= .Facing & ","
                    Str &= .CurrHP & ","
                    Str &= .MonAction & ","
                    Str &= .MonActCounter & ","
                    Str &= .MonTimerTick

                    ' Line end is written as an explicit CR LF pair.
                    Sw.Write(Str & Chr(13) & Chr(10))
                End If
            End With
        Next

        ' Closing flushes the buffered text to the file.
        Sw.Close()
    End Sub

End Module
