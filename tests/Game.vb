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
    ''' Class choice, then Done on the name entry, as StatusTwoClick and StatusThreeClick do it.
    ''' </summary>
    Public Sub NewGame(ByVal Prefix As String, Optional ByVal Name As String = "Tester")
        Dim f As DiabloWM5.Diablo = Form
        DiabChar.NewGame(Prefix)
        DiabChar.LoadDefaults(Prefix)
        DiabChar.CharVar.CharName = Name
        DiaMain.PerTalk = -1
        f.Initialisegame("N")
        DiaMain.MainTimer.Enabled = False
    End Sub
End Module
