' Main form of the game: it reads settings, checks a required DLL, picks a screen scale and then
' runs a small state machine in Status that routes every tap to the right screen handler. Status 0
' is the title menu, 2 the class choice, 3 name entry, 6 the overwrite prompt, 5 the
' saved-character list, 1 play, 4 the in-game options menu, and 12 or 13 a DLL error. The handlers
' paint through PDiablo.Drawing and move Status forward. New and loaded games both end in
' Initialisegame, which loads all game data and sets Status to 1. Hit boxes are written for a
' 320-wide layout and multiplied by ResType.
Imports DiabloWM5.PDiablo
Imports System.Reflection.Assembly
Imports System.IO

Namespace Global.DiabloWM5
Partial Public Class Diablo
    Inherits Form
    ''' <summary>
    ''' Map tile size in pixels, set in Diablo_Load from ResType: 64 by 32 at scale 1, 128 by 64 at
    ''' scale 2.
    ''' </summary>
    Public wid As Byte
    Public hei As Byte
    ''' <summary>
    ''' Image folder, always MainLoc followed by "Images\".
    ''' </summary>
    Public ImgLoc As String
    ''' <summary>
    ''' Game folder, ending in a backslash so file names can be appended directly.
    ''' </summary>
    Public MainLoc As String

    ''' <summary>
    ''' Screen scale, 1 when the form is at most 320 wide and 2 otherwise; every hard-coded
    ''' coordinate in this class is multiplied by it.
    ''' </summary>
    Public ResType As Byte
    Public TimerInt As Byte
    Public FrameSkip As Byte
    Public PlaySounds As Boolean
    Public PlayMusic As Boolean
    Public ContWalk As Byte
    Public CellShading As Boolean
    Public MonLoS As Boolean
    Public UniqueCells As Boolean

    Public SwingOnly As Boolean
    Public SpellOnly As Boolean

    ''' <summary>
    ''' Current screen; Diablo_Click and OnPaint branch on it, so each handler must set it before
    ''' the next tap arrives.
    ''' </summary>
    Public Status As Byte = 0

    ''' <summary>
    ''' Options picture for the title menu; Initialisegame swaps it for the in-game version, and
    ''' StatusZeroClick sizes its hit box from it.
    ''' </summary>
    Public MainMenu As Image

    ''' <summary>
    ''' Form surface used by ShowProgBar; Diablo_Resize replaces it whenever the form changes size.
    ''' </summary>
    Public DGr As Graphics = Me.CreateGraphics

    ''' <summary>
    ''' Untyped so it can stay Nothing until the first GotFocus saves the device orientation to
    ''' restore later.
    ''' </summary>
    Dim ScrOrient
    Dim Background As Image
    Dim ChooseChar As Image
    Dim Done As Image
    ''' <summary>
    ''' Only added to the form when name entry begins; Initialisegame disposes it and sets it to
    ''' Nothing.
    ''' </summary>
    Dim PName As New TextBox
    ''' <summary>
    ''' Folder names shown on the load screen, in the order drawn, so a row index from
    ''' StatusFiveClick selects its name.
    ''' </summary>
    Dim LoadCharName As List(Of String)

    Shared Sub Main()
        ' Runs the default instance of this form as the application's message loop.
        Application.Run(My.Forms.Diablo)
    End Sub

    Private Sub Diablo_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' One-based number of the config line being read; each line position holds one fixed
        ' setting.
        Dim LineCounter As Byte = 1
        Dim ConfigLines As String
        Dim ReadingFile As StreamReader
        ' The config file sits beside the executable.
        Dim ConfigLoc As String = Path.Combine(Path.GetDirectoryName(GetExecutingAssembly().Location), "config.txt")

        If File.Exists(ConfigLoc) Then
            ReadingFile = New StreamReader(ConfigLoc)

            While ReadingFile.EndOfStream = False
                ConfigLines = ReadingFile.ReadLine

                If LineCounter = 1 Then
                    If ConfigLines.Substring(0, 1) = 0 Then
                        PlaySounds = False
                    Else
                        PlaySounds = True
                    End If
                ElseIf LineCounter = 2 Then
                    If ConfigLines.Substring(0, 1) = 0 Then
                        PlayMusic = False
                    Else
                        PlayMusic = True
                    End If
                ElseIf LineCounter = 3 Then
                ElseIf LineCounter = 4 Then
                    ' A ";" in the second position marks a one-digit value; otherwise two digits
                    ' are read and capped, so "8;" gives 8, "12" gives 12 and "20" gives 15.
                    If ConfigLines.Substring(1, 1) = ";" Then
                        TimerInt = CInt(ConfigLines.Substring(0, 1))
                    Else
                        TimerInt = CInt(ConfigLines.Substring(0, 2))
                        If TimerInt > 15 Then TimerInt = 15
                    End If
                ElseIf LineCounter = 5 Then
                    FrameSkip = CInt(ConfigLines.Substring(0, 1))
                ElseIf LineCounter = 6 Then
                    ContWalk = CInt(ConfigLines.Substring(0, 1))
                ElseIf LineCounter = 7 Then
                    If ConfigLines.Substring(0, 1) = 0 Then
                        CellShading = False
                    Else
                        CellShading = True
                    End If
                ElseIf LineCounter = 8 Then
                    If ConfigLines.Substring(0, 1) = 0 Then
                        MonLoS = False
                    Else
                        MonLoS = True
                    End If
                ElseIf LineCounter = 9 Then
                    If ConfigLines.Substring(0, 1) = 0 Then
                        UniqueCells = False
                    Else
                        UniqueCells = True
                    End If
                End If
                LineCounter = LineCounter + 1

            End While
            ReadingFile.Close()

            ' With a config file present the game folder is the executable's folder; without one
            ' it defaults to a folder on the storage card.
            MainLoc = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location) + "\" 'Default Main loc

        Else
            PlaySounds = False
            PlayMusic = False
            TimerInt = 10
            FrameSkip = 2
            MainLoc = "Storage Card\Diablo\"
            ContWalk = 1
            CellShading = True
            MonLoS = True
            UniqueCells = True
        End If

        ' Width 320 or below selects the small layout; e.g. a 480-wide form gets ResType 2.
        If Me.Width <= 320 Then
            ResType = 1
        Else
            ResType = 2
        End If

        ' Missing DLL gives Status 12; a present one must be 257000 to 266300 bytes or exactly
        ' 272384, so 260000 passes and 270000 gives Status 13. Loading still continues, and the
        ' next tap closes the form.
        If Not File.Exists(MainLoc + "diabloui.dll") Then
            Status = 12
        ElseIf ((FileLength(MainLoc & "diabloui.dll") < 257000) Or (FileLength(MainLoc & "diabloui.dll") > 266300)) And Not (FileLength(MainLoc + "diabloui.dll") = 272384) Then
            Status = 13
        End If

        ImgLoc = MainLoc & "Images\"

        If ResType = 1 Then
            wid = 64
            hei = 32
        Else
            wid = 128
            hei = 64
        End If

        ' Title screen pictures; Initialisegame disposes Background, ChooseChar and Done once a
        ' game starts, and a Nothing Background later means a game is loaded.
        Background = PDiablo.Drawing.DiabGetImage("Main\Title.jpg")
        MainMenu = PDiablo.Drawing.DiabGetImage("Main\Options.bmp")
        ChooseChar = PDiablo.Drawing.DiabGetImage("Main\ChooseChar.gif")
        Done = PDiablo.Drawing.DiabGetImage("Main\Done.bmp")

        PDiablo.Drawing.Load_Drawing()

        SwingOnly = False
    End Sub

    Private Sub Diablo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        ' Position is read from Control.MousePosition at click time rather than from event
        ' arguments.
        Dim x As Short = Control.MousePosition.X
        Dim y As Short = Control.MousePosition.Y
        If Status = 0 Then
            StatusZeroClick(x, y, 0)
        ElseIf Status = 1 Then
            ' During play, taps above the top map strip go to the playfield and taps below it to
            ' the lower panel.
            If y < PDiablo.Map.MainTop.Height Then
                ' A running MainTimer means live play, where level 0 is the town; a stopped timer
                ' routes the tap to the upper menu instead.
                If PDiablo.DiaMain.MainTimer.Enabled = True Then
                    If PDiablo.DiaMain.GameVars.LevelNo = 0 Then
                        PDiablo.DiaMain.TownClick(x, y)
                    Else
                        PDiablo.DiaMain.MainClick(x, y)
                    End If
                Else
                    PDiablo.GameMenus.UpperClick(x, y)
                End If
            Else
                PDiablo.GameMenus.LowerClick(x, y)
            End If
        ElseIf Status = 2 Then
            StatusTwoClick(x, y)
        ElseIf Status = 3 Then
            StatusThreeClick(x, y)
        ElseIf Status = 4 Then
            ' The in-game options menu uses the title menu's hit boxes with the in-game flag set.
            StatusZeroClick(x, y, 1)
        ElseIf Status = 5 Then
            StatusFiveClick(x, y)
        ElseIf Status = 6 Then
            StatusSixClick(x, y)
        ElseIf Status = 12 Or Status = 13 Then
            ' On either DLL error screen any tap ends the program.
            Me.Close()
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim OutlineRct As Rectangle
        ' Only the title, the two error screens and name entry are repainted here; the other
        ' screens are drawn directly by their handlers.
        If Status = 0 Then
            e.Graphics.DrawImage(Background, 0, 0)
            PDiablo.Drawing.DrawOverlay(e.Graphics, New Rectangle(0, 0, MainMenu.Width, MainMenu.Height), MainMenu, 96, 87)
        ElseIf Status = 12 Then
            ' The error screens use fixed 320 by 240 coordinates regardless of ResType.
            OutlineRct = New Rectangle(0, 0, 320, 240)
            e.Graphics.FillRectangle(New SolidBrush(Color.Black), OutlineRct)
            OutlineRct = New Rectangle(75, 100, 170, 40)
            e.Graphics.FillRectangle(New SolidBrush(Color.RoyalBlue), OutlineRct)
            e.Graphics.DrawString("Can't find ""diabloui.dll"" " + vbCrLf + "in the ""Diablo"" folder", New Font("Arial", 7, FontStyle.Regular), New SolidBrush(Color.White), 85, 110)
        ElseIf Status = 13 Then
            OutlineRct = New Rectangle(0, 0, 320, 240)
            e.Graphics.FillRectangle(New SolidBrush(Color.Black), OutlineRct)
            OutlineRct = New Rectangle(75, 100, 170, 40)
            e.Graphics.FillRectangle(New SolidBrush(Color.RoyalBlue), OutlineRct)
            e.Graphics.DrawString("Incorrect ""diabloui.dll"" file " + vbCrLf + "in the ""Diablo"" folder", New Font("Arial", 7, FontStyle.Regular), New SolidBrush(Color.White), 85, 110)
        ElseIf Status = 3 Then
            ' Under Mono the name entry's menu resizes the form, which repaints it blank.
            PDiablo.Drawing.DrawToScreen()
        End If
    End Sub

    Sub ShowProgBar(ByVal Percent As Byte)
        ' Outer bar is 302 units wide and the fill starts one unit inside it, growing 3 units per
        ' percent, so 100 fills 300 units and just fits; e.g. ResType 2 and Percent 60 give a fill
        ' 360 pixels wide at x 20.
        Dim DefRct As Rectangle = New Rectangle(9 * ResType, 181 * ResType, 302 * ResType, 9 * ResType)
        Dim DefRct2 As Rectangle = New Rectangle(10 * ResType, 182 * ResType, 3 * Percent * ResType, 7 * ResType)

        ' Below 100 percent the title picture sits under the bar while it exists; at 100 the
        ' screen is cleared and the game view drawn, with the bar laid over it.
        If Percent <> 100 Then
            If Not Background Is Nothing Then PDiablo.Drawing.DiabDrawImage(Background, 0, 0)
        Else
            If ResType = 1 Then
                Dim DefRect As New Rectangle(0, 0, 320, 240)
                DGr.FillRectangle(New SolidBrush(Color.Black), DefRect)
            Else
                Dim DefRect As New Rectangle(0, 0, 640, 480)
                DGr.FillRectangle(New SolidBrush(Color.Black), DefRect)
            End If
            PDiablo.DiaMain.DrawMain(1)
        End If
        DGr.FillRectangle(New SolidBrush(Color.Gray), DefRct)
        DGr.FillRectangle(New SolidBrush(Color.ForestGreen), DefRct2)
        DGr.DrawString("www.pocketgame.example" + "    -    " + "Pocket Diablo v0.7", New Font("Arial", 7, FontStyle.Regular), New SolidBrush(Color.White), DefRct.X + 20 * ResType, DefRct.Y - 1)
    End Sub

    Private Sub Diablo_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        ' Restores the orientation saved in GotFocus.
        Microsoft.WindowsCE.Forms.SystemSettings.ScreenOrientation = ScrOrient
    End Sub

    Private Sub Diablo_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' Under Mono a form's Graphics only covers the size the form had when it was made.
        DGr = Me.CreateGraphics
    End Sub

    Private Sub Diablo_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.LostFocus
        Microsoft.WindowsCE.Forms.SystemSettings.ScreenOrientation = ScrOrient
    End Sub

    Private Sub Diablo_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.GotFocus
        ' Only the first focus records the original orientation, so later focus changes never
        ' overwrite it with the forced value.
        If ScrOrient Is Nothing Then ScrOrient = Microsoft.WindowsCE.Forms.SystemSettings.ScreenOrientation
        Microsoft.WindowsCE.Forms.SystemSettings.ScreenOrientation = Microsoft.WindowsCE.Forms.ScreenOrientation.Angle90
    End Sub

    Private Sub Diablo_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' Only Enter has an effect: it toggles SwingOnly and restarts the character action, 3
        ' while SwingOnly is set and 1 after it is cleared.
        If Not e.KeyCode = Keys.Up And Not e.KeyCode = Keys.Down Then
            If e.KeyCode = Keys.Left Then
                If Status = 3 Then
                End If
            ElseIf Not e.KeyCode = Keys.Right And e.KeyCode = Keys.Enter Then
                If SwingOnly = False Then
                    SwingOnly = True
                    PDiablo.DiaMain.CharActCounter = 0
                    PDiablo.DiabChar.CharAction = 3
                Else
                    SwingOnly = False
                    PDiablo.DiaMain.CharActCounter = 0
                    PDiablo.DiabChar.CharAction = 1
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' "L" restores a saved game; any other value starts a new one, with the class already chosen
    ''' through NewGame and LoadDefaults.
    ''' </summary>
    Public Sub Initialisegame(ByVal NewOrLoad As String)
        ' Title-screen objects are freed first; Background becoming Nothing later marks that a
        ' game has been loaded.
        If Not PName Is Nothing Then
            PName.Dispose()
            PName = Nothing
            Me.Focus()
        End If
        If Not ChooseChar Is Nothing Then
            ChooseChar.Dispose()
            ChooseChar = Nothing
            Done.Dispose()
            Done = Nothing
        End If
        If Not Background Is Nothing Then
            Background.Dispose()
            Background = Nothing
        End If

        ' Progress is drawn at 0, 30, 60, 80 and 100 percent between loading stages.
        ShowProgBar(0)
        ' Item types, prefixes, suffixes and spells load before either branch, which then reads
        ' saved items and spells.
        PDiablo.Items.LoadItType()
        PDiablo.Items.LoadPrefix()
        PDiablo.Items.LoadSuffix()

        PDiablo.Magic.InitSpells()

        If NewOrLoad = "L" Then
            PDiablo.DiaMain.LoadGameVars()
            PDiablo.DiabChar.LoadChar()
            PDiablo.Items.LoadItems()

            ' Defaults follow the class prefix that LoadChar has just read.
            PDiablo.DiabChar.LoadDefaults(PDiablo.DiabChar.CharVar.CharPrefix)

            PDiablo.Magic.LoadSpells()
        Else
            ' A new game creates quests and a map number and places the character at tile 0,5 on
            ' level 0 with the view origin at 10,25.
            PDiablo.DiaMain.QuestGen()
            PDiablo.Map.NewMapNo()
            PDiablo.DiaMain.GameVars.LevelNo = 0
            PDiablo.DiaMain.GameVars.ScrLhsX = 10
            PDiablo.DiaMain.GameVars.ScrTopY = 25
            PDiablo.DiaMain.GameVars.CharX = 0
            PDiablo.DiaMain.GameVars.CharY = 5
            PDiablo.DiaMain.GameVars.DestX = 0
            PDiablo.DiaMain.GameVars.DestY = 5
            PDiablo.DiaMain.GameVars.Facing = 1
        End If

        ' Spell animation frames per facing, as the sheets hold them: 16, 20 and 8 for "r", "w" and
        ' "s". LoadCharMagPics, DrawChar and OnMainTimer divide by FrameSkip themselves.
        If PDiablo.DiabChar.CharVar.CharPrefix = "r" Then
            PDiablo.Magic.CharMagFrames = 16
        ElseIf PDiablo.DiabChar.CharVar.CharPrefix = "w" Then
            PDiablo.Magic.CharMagFrames = 20
        ElseIf PDiablo.DiabChar.CharVar.CharPrefix = "s" Then
            PDiablo.Magic.CharMagFrames = 8
        End If

        ' Both Nothing and an empty string fall back to "q", so later code always has a spell
        ' prefix.
        If PDiablo.Magic.CharMagPrefix Is Nothing Then PDiablo.Magic.CharMagPrefix = "q"
        If PDiablo.Magic.CharMagPrefix = "" Then PDiablo.Magic.CharMagPrefix = "q"

        If PDiablo.Magic.MagRangedPic Is Nothing Then PDiablo.Magic.MagRangedPic = ""

        ' Character and magic pictures load after the class prefix and CharMagFrames are set.
        PDiablo.Monster.LoadMon()

        ShowProgBar(30)

        PDiablo.DiabChar.LoadCharPics()

        ShowProgBar(60)

        PDiablo.Map.Load_Map(True)
        PDiablo.GameMenus.LoadGameMenus()

        PDiablo.Magic.LoadCharMagPics()
        PDiablo.Magic.LoadCharMagRangedPics()

        ShowProgBar(80)

        PDiablo.Ranged.LoadRanged()
        PDiablo.DiaMain.Load_Main()
        PDiablo.Items.LoadItemPics()
        PDiablo.Items.LoadShopLists()

        ShowProgBar(100)

        ' The options menu shown during play uses a different picture.
        MainMenu = PDiablo.Drawing.DiabGetImage("Main\OptionsInGame.bmp")
        PDiablo.DiaMain.DrawMain(1)

        ' Set last, so taps are routed to the game only once all loading has finished.
        Status = 1
    End Sub
    ''' <summary>
    ''' Menu bands at scale 1 run 87 to 108 for new game or in-game save, 108 to 131 for load, and
    ''' 131 to the image bottom for exit; taps outside the menu's column do nothing.
    ''' </summary>
    Public Sub StatusZeroClick(ByVal x As Short, ByVal y As Short, ByVal InGame As Byte)
        If x >= 96 * ResType And x < 96 * ResType + MainMenu.Width Then
            If y >= 87 * ResType And y < 108 * ResType Then
                If InGame = 0 Then
                    Status = 2
                    ' The class picture is drawn at 46,37, matching the hit boxes in
                    ' StatusTwoClick.
                    PDiablo.Drawing.DrGr.FillRectangle(New SolidBrush(Color.Black), New Rectangle(0, 0, Background.Width, Background.Height))
                    PDiablo.Drawing.DiabDrawImage(ChooseChar, 46, 37)
                    PDiablo.Drawing.DrGr.DrawString("SELECT A CHARACTER", New Font("Arial", 9, FontStyle.Regular), New SolidBrush(Color.Gold), 150 * ResType, 47 * ResType)
                    PDiablo.Drawing.DrawToScreen()
                    PDiablo.DiaMain.SoundPlay("titlslct.wav")
                    PDiablo.Items.LoadItType()
                Else
                    ' A dead character cannot save; a living one has every part saved before
                    ' SaveAllFiles runs, and the menu is then closed.
                    If PDiablo.DiabChar.CharVar.CurrHP > 0 Then
                        PDiablo.DiaMain.SoundPlay("titlslct.wav")

                        PDiablo.Monster.SaveMon()
                        PDiablo.Items.SaveItems()
                        PDiablo.DiaMain.SaveGameVars()
                        PDiablo.DiabChar.SaveChar()
                        PDiablo.Map.SaveMap()
                        PDiablo.Magic.SaveSpells()
                        PDiablo.DiaMain.SaveAllFiles()

                        PDiablo.GameMenus.CloseMenus()
                    End If
                End If
            ElseIf y >= 108 * ResType And y < 131 * ResType Then
                PDiablo.DiaMain.SoundPlay("titlslct.wav")

                Status = 5
                ' The list is reused and cleared so names from an earlier visit do not shift the
                ' row indices.
                If LoadCharName Is Nothing Then
                    LoadCharName = New List(Of String)
                Else
                    LoadCharName.Clear()

                End If
                PDiablo.Drawing.DrGr.FillRectangle(New SolidBrush(Color.Black), New Rectangle(0, 0, Width, Height))
                PDiablo.Drawing.DrGr.DrawString("SELECT A CHARACTER", New Font("Arial", 9, FontStyle.Regular), New SolidBrush(Color.Gold), 80 * ResType, 47 * ResType)
                Dim CharName As String = ""
                ' Each subdirectory of Save is listed as one saved character, in GetDirectories
                ' order. A missing Save folder is made first, so the list is then empty.
                Dim StorageDir As New DirectoryInfo(MainLoc + "Save")
                StorageDir.Create()
                Dim SavedGames As Byte = 0
                Dim El As DirectoryInfo
                For Each El In StorageDir.GetDirectories()
                    SavedGames += 1
                    ' Row n is drawn at (50 + 12n) * ResType, so the first name sits at 62 at
                    ' scale 1, where StatusFiveClick's list area begins.
                    PDiablo.Drawing.DrGr.DrawString(El.Name, New Font("Arial", 7, FontStyle.Regular), New SolidBrush(Color.Gold), 80 * ResType, (50 + (SavedGames * 12)) * ResType)
                    LoadCharName.Add(El.Name)
                Next
                PDiablo.Drawing.DrGr.DrawString("CANCEL", New Font("Arial", 9, FontStyle.Regular), New SolidBrush(Color.Gold), 150 * ResType, 220 * ResType)
                PDiablo.Drawing.DrawToScreen()
                PDiablo.DiaMain.SoundPlay("titlslct.wav")
            ElseIf y >= 131 * ResType And y < 87 * ResType + MainMenu.Height Then
                PDiablo.DiaMain.SoundPlay("titlslct.wav")

                ' Exit clears the working files, restores the saved orientation and frees the form
                ' before closing it.
                PDiablo.DiaMain.DeleteAllFiles()
                Microsoft.WindowsCE.Forms.SystemSettings.ScreenOrientation = ScrOrient
                Me.Dispose()
                GC.Collect() : GC.WaitForPendingFinalizers()
                Me.Close()
            ElseIf InGame = 1 Then
                If PDiablo.DiabChar.CharVar.CurrHP > 0 Then
                    PDiablo.GameMenus.CloseMenus()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Class bands are 38 units tall: 37 to 75 picks "w", 75 to 113 "r", 113 to 151 "s", and the
    ''' band below returns to the title menu.
    ''' </summary>
    Public Sub StatusTwoClick(ByVal x As Short, ByVal y As Short)
        If x >= 46 * ResType And x < 46 * ResType + ChooseChar.Width Then
            If y >= 37 * ResType And y < 75 * ResType Then
                PDiablo.DiabChar.NewGame("w")
                PDiablo.DiabChar.LoadDefaults("w")
                Status = 3
                PDiablo.DiaMain.SoundPlay("titlslct.wav")
            ElseIf y >= 75 * ResType And y < 113 * ResType Then
                PDiablo.DiabChar.NewGame("r")
                PDiablo.DiabChar.LoadDefaults("r")
                Status = 3
                PDiablo.DiaMain.SoundPlay("titlslct.wav")
            ElseIf y >= 113 * ResType And y < 151 * ResType Then
                PDiablo.DiabChar.NewGame("s")
                PDiablo.DiabChar.LoadDefaults("s")
                Status = 3
                PDiablo.DiaMain.SoundPlay("titlslct.wav")
            ElseIf y >= 151 * ResType And y < 189 * ResType + MainMenu.Height Then
                Status = 0
                PDiablo.Drawing.DiabDrawImage(Background, 0, 0)
                PDiablo.Drawing.DrawOverlay(PDiablo.Drawing.DrGr, New Rectangle(0, 0, MainMenu.Width, MainMenu.Height), MainMenu, 96, 87)
                PDiablo.Drawing.DrawToScreen()
            End If

            If Status = 3 Then
                ' The name box is created only after a class was picked, with "Player" as the
                ' default text.
                PName = New TextBox
                PName.Left = 100 * ResType
                PName.Top = 60 * ResType
                PName.Height = 11
                PName.Width = 100
                PName.BorderStyle = BorderStyle.FixedSingle
                PName.BackColor = Color.DarkGray
                PName.ForeColor = Color.White
                PName.Font = New Font("Arial", 7, FontStyle.Regular)
                PName.Text = "Player"
                Me.Controls.Add(PName)

                ' A form menu is attached for name entry and disposed when the game starts;
                ' OnPaint redraws this screen when the menu resizes the form.
                Menu = New System.Windows.Forms.MainMenu
                Me.Refresh()
                PName.Focus()

                Microsoft.WindowsCE.Forms.SystemSettings.ScreenOrientation = Microsoft.WindowsCE.Forms.ScreenOrientation.Angle90
                PDiablo.Drawing.DrGr.FillRectangle(New SolidBrush(Color.Black), New Rectangle(0, 0, Background.Width, Background.Height))
                PDiablo.Drawing.DiabDrawImage(Done, 100, 115)
                PDiablo.Drawing.DrGr.DrawString("ENTER YOUR NAME", New Font("Arial", 9, FontStyle.Regular), New SolidBrush(Color.Gold), 100 * ResType, 47 * ResType)
                PDiablo.Drawing.DrawToScreen()
            End If
        End If
    End Sub
    Public Sub StatusThreeClick(ByVal x As Short, ByVal y As Short)
        ' Done button area, 64 by 18 units at 100,115 where StatusTwoClick drew it.
        If x >= 100 * ResType And x < 164 * ResType And y >= 115 * ResType And y < 133 * ResType Then 'Done
            PDiablo.DiabChar.CharVar.CharName = PName.Text

            ' A name whose save folder already holds Char.dia, e.g. "Player" with
            ' Save\Player\Char.dia, asks before overwriting; otherwise a new game starts at once.
            If File.Exists(MainLoc + "Save\" + PName.Text + "\Char.dia") Then
                Status = 6
                PDiablo.Drawing.DrGr.FillRectangle(New SolidBrush(Color.Black), New Rectangle(0, 0, Me.Width, Me.Height))

                PDiablo.Drawing.DrGr.DrawString("CHARACTER NAME PROFILE ALREADY EXISTS", New Font("Arial", 9, FontStyle.Regular), New SolidBrush(Color.Gold), 20 * ResType, 7 * ResType)
                PDiablo.Drawing.DrGr.DrawString("If you save using this character name, you will", New Font("Arial", 9, FontStyle.Regular), New SolidBrush(Color.Gold), 20 * ResType, 20 * ResType)
                PDiablo.Drawing.DrGr.DrawString("overwrite any existing saves. Continue?", New Font("Arial", 9, FontStyle.Regular), New SolidBrush(Color.Gold), 20 * ResType, 33 * ResType)
                PDiablo.Drawing.DrGr.DrawString("CANCEL", New Font("Arial", 9, FontStyle.Regular), New SolidBrush(Color.Gold), 180 * ResType, 190 * ResType)
                PDiablo.Drawing.DrGr.DrawString("YES", New Font("Arial", 9, FontStyle.Regular), New SolidBrush(Color.Gold), 120 * ResType, 190 * ResType)

                PDiablo.Drawing.DrawToScreen()
            Else
                Menu.Dispose()

                Initialisegame("N")
            End If
        End If
    End Sub

    Public Sub StatusFiveClick(ByVal x As Short, y As Short)
        Dim LNo As Byte
        ' The CANCEL region is tested first, so it wins over the list area below it. Once a game
        ' is loaded the title picture is gone, and CANCEL returns to the in-game options.
        If x > 150 * ResType And y > 220 * ResType Then
            Status = 0
            If Background Is Nothing Then Status = 4 : PDiablo.DiaMain.DrawMain(1) Else PDiablo.Drawing.DiabDrawImage(Background, 0, 0)
            PDiablo.Drawing.DrawOverlay(PDiablo.Drawing.DrGr, New Rectangle(0, 0, MainMenu.Width, MainMenu.Height), MainMenu, 96, 87)
            PDiablo.Drawing.DrawToScreen()
        ElseIf x > 80 * ResType And y >= 62 * ResType Then
            ' Row n of the load list is drawn at y = (50 + 12n) * ResType with n starting at 1.
            ' Here the tap is mapped back to a zero-based index, e.g. with ResType 2, y = 150 gives
            ' (50 - 2) / 24 - 1 = 1, the second name.
            LNo = ((y - 50 * ResType) - ((y - 50 * ResType) Mod (12 * ResType))) / (12 * ResType) - 1
            ' Taps below the last listed name give an index past the list and are ignored.
            If LNo < LoadCharName.Count Then
                ' Loading over a running game first clears its working files.
                If Background Is Nothing Then PDiablo.DiaMain.DeleteAllFiles()
                PDiablo.DiaMain.LoadAllFiles(LoadCharName.Item(LNo))

                Initialisegame("L")
            End If
        End If
    End Sub
    Public Sub StatusSixClick(ByVal x As Short, y As Short)
        ' YES lies between 120 and 180 units across and starts a new game under the existing name.
        If x > 120 * ResType And x < 180 * ResType And y > 190 * ResType Then
            Menu.Dispose()

            Initialisegame("N")
        ElseIf x > 180 * ResType And y > 190 * ResType Then
            Status = 3
            PDiablo.Drawing.DrGr.FillRectangle(New SolidBrush(Color.Black), New Rectangle(0, 0, Background.Width, Background.Height))
            PDiablo.Drawing.DiabDrawImage(Done, 100, 115)
            PDiablo.Drawing.DrGr.DrawString("ENTER YOUR NAME", New Font("Arial", 9, FontStyle.Regular), New SolidBrush(Color.Gold), 100 * ResType, 47 * ResType)
            PDiablo.Drawing.DrawToScreen()
        End If
    End Sub

    ''' <summary>
    ''' Returns the file size in bytes; callers first check that the file exists.
    ''' </summary>
    Function FileLength(ByVal filepath As String) As Long
        Dim f As New FileInfo(filepath)
        Dim size As Long = f.Length
        Return size
    End Function

End Class
End Namespace
