Imports System.IO

''' <summary>
''' The title menu and the in-game options (the same picture at (96, 87), three bands: new game or
''' resume, load, exit), the class choice, the name entry, the overwrite question and the load
''' list, driven through the form's own handlers at 640x480 (ResType 2).
''' The title pictures live only until the first game starts, so a test that needs the title takes
''' the game's own way back to it: Exit closes the form, and the next use of the default form is a
''' new run of the program, begun behind the ownership check.
''' </summary>
Public Class SaveLoadTests
    ''' <summary>
    ''' Tap points on the title and options picture in 640x480 pixels, all at one X. FirstBandY
    ''' falls in the new game or resume band, LoadY in load and ExitY in exit; the StatusZeroClick
    ''' calls below pass 0 from the title and 1 from the in-game options.
    ''' </summary>
    Const MenuX As Short = 250, FirstBandY As Short = 190, LoadY As Short = 235, ExitY As Short = 280

    Private Shared Function NewRun() As DiabloWM5.Diablo
        ' Exit closes the form and disposes it, as the test at 617 checks, so the next read of
        ' Game.Form shows a new default instance.
        Game.Form.StatusZeroClick(MenuX, ExitY, 1)
        Dim f As DiabloWM5.Diablo = Game.Form
        ' Status 0 puts the new run on the title menu, past the ownership check, so the title
        ' handlers answer the taps that follow.
        f.Status = 0
        Return f
    End Function

    Private Shared Sub OpenOptions()
        ' X 20 is passed as is, and Y is 110 pixels below the lower bar's top edge: the menu
        ' button. Every caller relies on the assert that follows, because the band taps only act
        ' on the in-game options (Status 4).
        GameMenus.LowerClick(20, Map.MainTop.Height - 1 + 55 * 2)
        Assert.Equal(4, CInt(Game.Form.Status))
    End Sub

    Private Shared Function SaveDir(ByVal Name As String) As String
        ' The trailing backslash lets callers append a file name directly.
        Return Game.Form.MainLoc & "Save\" & Name & "\"
    End Function

    ''' <summary>The load list's row for a saved name, in the order the list is drawn.</summary>
    Private Shared Function RowY(ByVal Name As String) As Short
        Dim Rows As DirectoryInfo() = New DirectoryInfo(Game.Form.MainLoc & "Save").GetDirectories()
        ' The row index is found in GetDirectories order, and the +1 puts the first name on the
        ' second row. The value is doubled from 320x240 units and set 6 pixels into the row. For
        ' the first folder: (50 + 12 * 1) * 2 + 6 = 130. A missing name gives index -1, which is
        ' row 0 at 106.
        Return (50 + 12 * (Array.FindIndex(Rows, Function(d) d.Name = Name) + 1)) * 2 + 6
    End Function

    ''' <summary>The map file numbers of the running game's sixteen levels.</summary>
    Private Shared Function MapNos() As Object()
        ' GameInfo is a structure, so each field is read through reflection from a boxed copy. The
        ' values stay boxed, and Except later compares them by value through Equals.
        Return Enumerable.Range(1, 16).Select(Function(i) GetType(GameInfo).GetField("Map" & i & "No").GetValue(DiaMain.GameVars)).ToArray()
    End Function

    Private Shared Sub SaveInGame()
        OpenOptions()
        ' The first band with the in-game flag is resume, which saves first, as the test at 523
        ' shows. A game must already be running.
        Game.Form.StatusZeroClick(MenuX, FirstBandY, 1)
    End Sub

    <Fact>
    Public Sub NewGameGivesEachClassItsKitInTown_BackReturnsToTitle()
        ' Each kit holds a class prefix, the Y of that class's row on the class choice and its
        ' starting right-hand weapon.
        For Each Kit As String() In {New String() {"w", "100", "Short Sword"}, New String() {"r", "180", "Short Bow"}, New String() {"s", "260", "Short Staff"}}
            Dim f As DiabloWM5.Diablo = NewRun()
            f.StatusZeroClick(MenuX, FirstBandY, 0)
            Assert.Equal(2, CInt(f.Status))
            ' Y 320 is below the three class rows and acts as Back, so the title returns before
            ' the class is chosen for real.
            f.StatusTwoClick(150, 320)
            Assert.Equal(0, CInt(f.Status))
            f.StatusZeroClick(MenuX, FirstBandY, 0)
            f.StatusTwoClick(150, CShort(Kit(1)))
            Assert.Equal(3, CInt(f.Status))
            ' The name box is found by type because the form holds other controls. It starts as
            ' "Player".
            For Each c As Control In f.Controls
                If TypeOf c Is TextBox Then Assert.Equal("Player", c.Text) : c.Text = "Kit" & Kit(0)
            Next
            ' Done on the name entry starts the game, which runs the main timer. Stopping the
            ' timer next keeps ticks from changing state between the asserts.
            f.StatusThreeClick(260, 240)
            DiaMain.MainTimer.Enabled = False
            Assert.Equal(1, CInt(f.Status))
            ' Level 0 is the town.
            Assert.Equal(0, CInt(DiaMain.GameVars.LevelNo))
            Assert.Equal("Kit" & Kit(0), DiabChar.CharVar.CharName)
            Assert.Equal(Kit(0), DiabChar.CharVar.CharPrefix)
            Assert.Equal(Kit(2), Items.ItemList(DiabChar.CharVar.ItHand1).ItType)
        Next
    End Sub

    <Fact>
    Public Sub NameAlreadyUsedAsksFirst_CancelReturnsToNameEntry_YesStarts()
        ' A saved rogue named Taken gives the name a folder, so the new game below meets the
        ' overwrite question (Status 6).
        Game.NewGame("r", "Taken")
        SaveInGame()
        Dim f As DiabloWM5.Diablo = NewRun()
        f.StatusZeroClick(MenuX, FirstBandY, 0)
        f.StatusTwoClick(150, 100)
        For Each c As Control In f.Controls
            If TypeOf c Is TextBox Then c.Text = "Taken"
        Next
        f.StatusThreeClick(260, 240)
        Assert.Equal(6, CInt(f.Status))
        ' The tap at X 400 answers no and goes back to the name entry.
        f.StatusSixClick(400, 400)
        Assert.Equal(3, CInt(f.Status))
        f.StatusThreeClick(260, 240)
        Assert.Equal(6, CInt(f.Status))
        ' X 300 answers yes. The warrior prefix asserted next shows a new game started rather than
        ' the saved rogue being loaded.
        f.StatusSixClick(300, 400)
        DiaMain.MainTimer.Enabled = False
        Assert.Equal(1, CInt(f.Status))
        Assert.Equal("w", DiabChar.CharVar.CharPrefix)
    End Sub

    <Fact>
    Public Sub ResumeSavesIntoTheNamesFolderOnlyWhileTheHeroLives()
        Game.NewGame("s", "Saver")
        ' The folder is removed first, so files left by an earlier run cannot satisfy the checks.
        If Directory.Exists(SaveDir("Saver")) Then Directory.Delete(SaveDir("Saver"), True)
        OpenOptions()
        ' With no hit points, resume neither saves nor leaves the options.
        DiabChar.CharVar.CurrHP = 0
        Game.Form.StatusZeroClick(MenuX, FirstBandY, 1)
        Assert.False(Directory.Exists(SaveDir("Saver")))
        Assert.Equal(4, CInt(Game.Form.Status))
        DiabChar.CharVar.CurrHP = 1
        Game.Form.StatusZeroClick(MenuX, FirstBandY, 1)
        Assert.Equal(1, CInt(Game.Form.Status))
        ' The map file is named from the last level's number and the monster file from the first
        ' level's, so both ends of the level range are covered.
        For Each Name As String In {"Char", "GV", "Item", "MgAff", "Spell", "Town", "Map" & DiaMain.GameVars.Map16No, "Mon" & DiaMain.GameVars.Map1No, "Bone"}
            Assert.True(File.Exists(SaveDir("Saver") & Name & ".dia"), Name)
        Next
    End Sub

    <Fact>
    Public Sub LoadFromInGameOptionsRestoresTheSavedGame()
        Game.NewGame("w", "Roundtrip")
        ' Leaving town puts the save on level 1, which is asserted after the load.
        DiaMain.ExitLevel(1)
        DiaMain.MainTimer.Enabled = False
        Dim Axe As Short = Items.ItemList.Length
        ReDim Preserve Items.ItemList(Axe)
        Items.ItemList(Axe).ItType = "Axe"
        Items.LoadItemDefaults(Axe)
        DiabChar.CharVar.InvCells(2, 0) = 0 : DiabChar.CharVar.InvCells(2, 1) = 0 : DiabChar.CharVar.InvCells(2, 2) = 0
        DiabChar.CharVar.ItHand1 = Axe
        DiabChar.CharVar.ItHand2 = 0
        DiabChar.CharVar.CharWeapPrefix = GameMenus.GetPrefix("W")
        DiabChar.CharVar.XP = 1234
        Magic.Spells(1).SpellLvl = 3
        DiaMain.GameVars.ButcherQuest = 3
        SaveInGame()
        ' GameInfo is a structure, so this is a snapshot that the second game's NewGame does not
        ' change.
        Dim Saved As GameInfo = DiaMain.GameVars
        ' The attack and stand frames and the attack speed are kept to show they come back with
        ' the loaded game.
        Dim Frames As Integer() = {DiabChar.CharVar.CAttFrames, DiabChar.CharVar.CStandFrames, DiabChar.CharVar.CharAttSpeed}

        Game.NewGame("s", "Other")
        ' These are the second game's map numbers, taken before the load replaces them.
        Dim OtherMaps As Object() = MapNos()
        OpenOptions()
        Game.Form.StatusZeroClick(MenuX, LoadY, 1)
        Assert.Equal(5, CInt(Game.Form.Status))
        ' The row is computed because its position depends on which other saves exist.
        Game.Form.StatusFiveClick(200, RowY("Roundtrip"))
        DiaMain.MainTimer.Enabled = False
        ' The running game's working maps are gone, except those the loaded game uses too.
        For Each n As Object In OtherMaps.Except(MapNos())
            Assert.False(File.Exists(Game.Form.MainLoc & "Map" & n & ".dia"), "Map" & n)
        Next
        Assert.Equal(1, CInt(Game.Form.Status))
        Assert.Equal("Roundtrip", DiabChar.CharVar.CharName)
        Assert.Equal(1, CInt(DiaMain.GameVars.LevelNo))
        Assert.Equal({Saved.ScrLhsX, Saved.ScrTopY, Saved.CharX, Saved.CharY, Saved.Map1No, 3}, {DiaMain.GameVars.ScrLhsX, DiaMain.GameVars.ScrTopY, DiaMain.GameVars.CharX, DiaMain.GameVars.CharY, DiaMain.GameVars.Map1No, DiaMain.GameVars.ButcherQuest})
        Assert.Equal("w", DiabChar.CharVar.CharPrefix)
        Assert.Equal(1234, CInt(DiabChar.CharVar.XP))
        Assert.Equal("Axe", Items.ItemList(DiabChar.CharVar.ItHand1).ItType)
        Assert.Equal("Potion of Healing", Items.ItemList(DiabChar.CharVar.InvCells(0, 0)).ItType)
        Assert.Equal(Frames, {DiabChar.CharVar.CAttFrames, DiabChar.CharVar.CStandFrames, DiabChar.CharVar.CharAttSpeed})
        Assert.Equal(3, CInt(Magic.Spells(1).SpellLvl))
        ' An older line, ending at ButcherQuest, is read as the form reads GV.dia after the copy:
        ' no portal, and levels 13 to 16 from the map templates 31 to 34.
        Dim GV As String = Game.Form.MainLoc & "GV.dia"
        ' Only the first 27 comma-separated fields are kept, so the line ends at ButcherQuest.
        File.WriteAllText(GV, String.Join(",", File.ReadAllText(GV).Split(","c).Take(27)))
        DiaMain.LoadGameVars()
        Assert.Equal({0, 31, 32, 33, 34}, {CInt(DiaMain.GameVars.TPortalLvl), CInt(DiaMain.GameVars.Map13No), CInt(DiaMain.GameVars.Map14No), CInt(DiaMain.GameVars.Map15No), CInt(DiaMain.GameVars.Map16No)})
    End Sub

    <Fact>
    Public Sub LoadCancelReturnsToTheInGameOptionsOrToTheTitle()
        Game.NewGame("r", "Canceller")
        SaveInGame()
        OpenOptions()
        Dim f As DiabloWM5.Diablo = Game.Form
        f.StatusZeroClick(MenuX, LoadY, 1)
        Assert.Equal(5, CInt(f.Status))
        ' Cancel on the load list goes back to the in-game options, because the list was opened
        ' from there.
        f.StatusFiveClick(320, 450)
        Assert.Equal(4, CInt(f.Status))
        ' A tap below the exit band leaves the options for the running game.
        f.StatusZeroClick(MenuX, 320, 1)
        Assert.Equal(1, CInt(f.Status))

        ' Before any save there may be no Save folder: the list is empty.
        f = NewRun()
        ' MainLoc's backslashes are turned to slashes, so Move and Exists see one spelling of the
        ' path.
        Dim Saves As String = f.MainLoc.Replace("\"c, "/"c) & "Save"
        ' The Save folder is moved aside, so the load list starts from no folder at all.
        Directory.Move(Saves, Saves & ".kept")
        Try
            f.StatusZeroClick(MenuX, LoadY, 0)
            Assert.Equal(5, CInt(f.Status))
            f.StatusFiveClick(320, 450)
            Assert.Equal(0, CInt(f.Status))
        Finally
            ' Delete without recursion removes only an empty Save folder, one the list may have
            ' made. The kept folder then takes its place.
            If Directory.Exists(Saves) Then Directory.Delete(Saves)
            Directory.Move(Saves & ".kept", Saves)
        End Try
    End Sub

    <Fact>
    Public Sub ExitDeletesTheWorkingFilesAndCloses_TheNextRunLoadsTheSave()
        Game.NewGame("r", "Exiter")
        SaveInGame()
        Dim f As DiabloWM5.Diablo = Game.Form
        ' These are the working files beside MainLoc, not the copies in the save folder. The save
        ' folder must outlive Exit for the second half of the test.
        Dim Working As String() = {"Char", "GV", "Item", "Spell", "Town", "Map" & DiaMain.GameVars.Map1No, "Mon" & DiaMain.GameVars.Map16No, "Bone"}
        ' The orientation is set to 90 degrees so the check below shows that Exit puts it back to
        ' 0.
        Microsoft.WindowsCE.Forms.SystemSettings.ScreenOrientation = Microsoft.WindowsCE.Forms.ScreenOrientation.Angle90
        OpenOptions()
        f.StatusZeroClick(MenuX, ExitY, 1)
        Assert.True(f.IsDisposed)
        Assert.Equal(Microsoft.WindowsCE.Forms.ScreenOrientation.Angle0, Microsoft.WindowsCE.Forms.SystemSettings.ScreenOrientation)
        For Each Name As String In Working
            Assert.False(File.Exists(f.MainLoc & Name & ".dia"), Name)
        Next

        ' This is a new default form. Status 0 puts it on the title, where the load band finds
        ' Exiter's save.
        Dim g As DiabloWM5.Diablo = Game.Form
        g.Status = 0
        g.StatusZeroClick(MenuX, LoadY, 0)
        g.StatusFiveClick(200, RowY("Exiter"))
        DiaMain.MainTimer.Enabled = False
        Assert.Equal(1, CInt(g.Status))
        Assert.Equal("Exiter", DiabChar.CharVar.CharName)
        Assert.Equal("r", DiabChar.CharVar.CharPrefix)
    End Sub

    <Fact>
    Public Sub ConfigLinesAreAppliedAtStart()
        Dim Config As String = Game.Form.MainLoc & "config.txt"
        ' The shipped text is kept so the Finally block can restore it whatever fails.
        Dim Shipped As String = File.ReadAllText(Config)
        ' Load closes its reader of config.txt; the collector closes any other still open.
        Dim Collect As Action = Sub()
                                    ' Collecting and waiting on finalizers releases readers of
                                    ' config.txt, so the file can be rewritten.
                                    GC.Collect() : GC.WaitForPendingFinalizers()
                                End Sub
        Try
            Collect()
            File.WriteAllText(Config, "0 sounds" & vbLf & "1 music" & vbLf & "0" & vbLf & "20; interval" & vbLf & "1 skip" & vbLf & "0 walk" & vbLf & "0 shading" & vbLf & "0 sight" & vbLf & "0 colours" & vbLf)
            Dim f As DiabloWM5.Diablo = NewRun()
            Assert.Equal({False, True, False, False, False}, {f.PlaySounds, f.PlayMusic, f.CellShading, f.MonLoS, f.UniqueCells})
            Assert.Equal({15, 1, 0}, {CInt(f.TimerInt), CInt(f.FrameSkip), CInt(f.ContWalk)})
            Game.NewGame("s", "Settler")
            ' The new game's timer takes its interval from the loaded TimerInt.
            Assert.Equal(15, DiaMain.MainTimer.Interval)
            Assert.Equal(8, CInt(Magic.CharMagFrames))
        Finally
            Collect()
            File.WriteAllText(Config, Shipped)
        End Try
        ' After the restore, a new run reads the shipped file again, and these are its values.
        Dim g As DiabloWM5.Diablo = NewRun()
        Assert.Equal({True, False, True, True, True}, {g.PlaySounds, g.PlayMusic, g.CellShading, g.MonLoS, g.UniqueCells})
        Assert.Equal({10, 2, 1}, {CInt(g.TimerInt), CInt(g.FrameSkip), CInt(g.ContWalk)})
    End Sub

    <Fact>
    Public Sub EnterKeyTogglesSwingOnlyAfterNameEntry()
        Dim f As DiabloWM5.Diablo = NewRun()
        f.StatusZeroClick(MenuX, FirstBandY, 0)
        f.StatusTwoClick(150, 100)
        ' The first control is taken to be the name box.
        f.Controls(0).Text = "Swinger"
        f.StatusThreeClick(260, 240)
        DiaMain.MainTimer.Enabled = False
        ' Activation gives the form the focus, so SendKeys reaches it. DoEvents then lets the key
        ' message be handled before the check.
        f.Activate()
        Dim Before As Boolean = f.SwingOnly
        SendKeys.SendWait("{ENTER}")
        Application.DoEvents()
        Assert.Equal(Not Before, f.SwingOnly)
        SendKeys.SendWait("{ENTER}")
        Application.DoEvents()
        Assert.Equal(Before, f.SwingOnly)
        ' After two toggles SwingOnly is back to its first value, and the action left depends on
        ' that value.
        Assert.Equal(If(Before, 3, 1), CInt(DiabChar.CharAction))
    End Sub
End Class
