<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The game's own form (the default instance its modules draw on), shown once, and a new game
''' started the way the title menu starts one. Every test begins behind the ownership check: the
''' form is loaded, then its Status is set to 0.
''' </summary>
Public Module Game
    Public ReadOnly Property Form As DiabloWM5.Diablo
        Get
            Dim f As DiabloWM5.Diablo = DiabloWM5.PDiablo.My.MyProject.Forms.Diablo
            If Not f.Visible Then
                f.Show()
                Application.DoEvents()
            End If
            Return f
        End Get
    End Property

    ''' <summary>
    ''' The form closed, as the program ends, and a fresh one loaded anew with its title pictures,
    ''' for tests of the title screens after a game has disposed them.
    ''' </summary>
    Public Function NewForm() As DiabloWM5.Diablo
        Form.Close()
        Return Form
    End Function

    ''' <summary>
    ''' The title menu's item tables, the class choice, then Done on the name entry, as
    ''' StatusZeroClick, StatusTwoClick and StatusThreeClick do it.
    ''' </summary>
    Public Sub NewGame(ByVal Prefix As String, Optional ByVal Name As String = "Tester")
        Dim f As DiabloWM5.Diablo = Form
        Items.LoadItType()
        DiabChar.NewGame(Prefix)
        DiabChar.LoadDefaults(Prefix)
        DiabChar.CharVar.CharName = Name
        DiaMain.PerTalk = -1
        f.Initialisegame("N")
        DiaMain.MainTimer.Enabled = False
    End Sub
End Module
