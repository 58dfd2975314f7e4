' Builds the peddler's single magic item, gives items their prefix and suffix, carries out
' purchases from the shop lists, and wears down equipped gear. MakeWirtIt picks a base type for
' the shop level, loads its defaults and passes it through TnGetItMagic. It then stores the result
' in the shared WirtIt, which BuyItem sells and replaces by calling MakeWirtIt again. TnGetItMagic
' reads the shared Prefix and Suffix tables and looks each chosen title up again to get its
' multiplier. RemDurability lowers CurrDurability on the ItemList entries named by the character's
' equipment slots and recalculates stats only when an item reaches zero.
Option Explicit On

Partial Public Module Items

    Public Sub MakeWirtIt()
        ' Uses the module's shared ItRnd object, so every call draws from the same generator.
        Dim Ran As Random = ItRnd
        Dim IClass As String = ""
        Dim i, RndVal As Short
        Dim ItVar As New ItemVar
        ' The shop level sets which base types qualify, and it is doubled before being handed to
        ' TnGetItMagic as the affix level.
        Dim iLvl As Byte = GetShopIlvl()
        Dim TempTypes() As String
        ' Next(1, 1001) yields 1 to 1000, split into five bands of 200 for classes A, S, W, B, and
        ' then J for 801 to 1000.
        RndVal = Ran.Next(1, 1001)
        ' TempTypes starts as one empty slot, and an empty slot 0 means no match yet. The first
        ' match fills that slot, and each later match grows the array by one.
        ReDim TempTypes(0)
        If RndVal <= 200 Then
            For i = 0 To ItType.Length - 1
                ' iLvl / 2 is floating-point division, so at level 7 the lower bound is 3.5 and
                ' only qlvl 4 through 7 qualify. A and S keep qlvl at or below the shop level.
                If ItType(i).qlvl >= (iLvl / 2) And ItType(i).qlvl <= iLvl And ItType(i).ItemClass = "A" Then
                    If TempTypes.Length = 1 And TempTypes(0) = "" Then
                        TempTypes(0) = ItType(i).ItType
                    Else
                        ReDim Preserve TempTypes(TempTypes.Length)
                        TempTypes(TempTypes.Length - 1) = ItType(i).ItType
                    End If
                End If
            Next
            IClass = "A"
        ElseIf RndVal <= 400 Then
            For i = 0 To ItType.Length - 1
                If ItType(i).qlvl >= (iLvl / 2) And ItType(i).qlvl <= iLvl And ItType(i).ItemClass = "S" Then
                    If TempTypes.Length = 1 And TempTypes(0) = "" Then
                        TempTypes(0) = ItType(i).ItType
                    Else
                        ReDim Preserve TempTypes(TempTypes.Length)
                        TempTypes(TempTypes.Length - 1) = ItType(i).ItType
                    End If
                End If
            Next
            IClass = "S"
        ElseIf RndVal <= 600 Then
            For i = 0 To ItType.Length - 1
                ' W and B allow qlvl up to twice the shop level, so at level 7 they accept qlvl 4
                ' through 14.
                If ItType(i).qlvl >= (iLvl / 2) And ItType(i).qlvl <= (2 * iLvl) And ItType(i).ItemClass = "W" Then
                    If TempTypes.Length = 1 And TempTypes(0) = "" Then
                        TempTypes(0) = ItType(i).ItType
                    Else
                        ReDim Preserve TempTypes(TempTypes.Length)
                        TempTypes(TempTypes.Length - 1) = ItType(i).ItType
                    End If
                End If
            Next
            IClass = "W"
        ElseIf RndVal <= 800 Then
            For i = 0 To ItType.Length - 1
                If ItType(i).qlvl >= (iLvl / 2) And ItType(i).qlvl <= (2 * iLvl) And ItType(i).ItemClass = "B" Then
                    If TempTypes.Length = 1 And TempTypes(0) = "" Then
                        TempTypes(0) = ItType(i).ItType
                    Else
                        ReDim Preserve TempTypes(TempTypes.Length)
                        TempTypes(TempTypes.Length - 1) = ItType(i).ItType
                    End If
                End If
            Next
            IClass = "B"
        Else
            For i = 0 To ItType.Length - 1
                ' J has no lower bound: any J type at or below the shop level qualifies.
                If ItType(i).qlvl <= iLvl And ItType(i).ItemClass = "J" Then
                    If TempTypes.Length = 1 And TempTypes(0) = "" Then
                        TempTypes(0) = ItType(i).ItType
                    Else
                        ReDim Preserve TempTypes(TempTypes.Length)
                        TempTypes(TempTypes.Length - 1) = ItType(i).ItType
                    End If
                End If
            Next
            IClass = "J"
        End If
        ' No type of the rolled class fits the shop level, so the class is rolled again.
        If TempTypes(0) = "" Then
            MakeWirtIt()
            ' Exit Sub stops this call from going on to index an empty list after the nested call
            ' has already set WirtIt.
            Exit Sub
        End If
        ' Next(0, Length) picks evenly among the collected names, with each matching type counted
        ' once.
        i = Ran.Next(0, TempTypes.Length)
        ItVar.ItType = TempTypes(i)
        ' The order is: defaults loaded, Count cleared, magic defaults applied, and only then
        ' affixes added, so the affix multiplier scales whatever Value the earlier calls left.
        ItVar = LoadShopItemDefaults(ItVar)
        ItVar.Count = 0
        ItVar = TnDefaultMagicItem(ItVar)
        ' The affix level is twice the shop level, so at shop level 7 the first affix search
        ' covers qLvl 7 through 14.
        ItVar = TnGetItMagic(ItVar, 2 * iLvl, IClass)
        ' A negative price after scaling is raised to 1, while zero is left as it is.
        If ItVar.Value < 0 Then ItVar.Value = 1

        ' The result replaces the shared WirtIt that BuyItem case 5 sells.
        WirtIt = ItVar
    End Sub

    ''' <summary>
    ''' Gives an item a prefix, a suffix or both, chosen by level and class letter, and scales its
    ''' price by their multipliers. Only affixes with a positive multiplier are offered. When no
    ''' such affix up to the level lists the class letter, the item comes back without it.
    ''' </summary>
    Public Function TnGetItMagic(ByVal IVar As ItemVar, ByVal iLvl As Byte, ByVal IClass As String) As ItemVar
        Dim ix, RndVal As Short
        Dim Ran As Random = ItRnd
        Dim Title() As String
        Dim Mu As SByte
        ' Potions come back untouched and keep their name and Affects.
        If IVar.ItType = "Healing Potion" Or IVar.ItType = "Mana Potion" _
          Or IVar.ItType = "Potion of Healing" Or IVar.ItType = "Potion of Mana" _
          Or IVar.ItType = "Potion of Full Healing" Or IVar.ItType = "Potion of Full Mana" Then
            TnGetItMagic = IVar
            Exit Function
        End If
        ' Affects is cleared before any affix is added, so the info calls below build it from
        ' empty. This also holds on the early returns further down.
        IVar.Affects = ""
        ' Rolls 1 to 1000: 1–208 gives a prefix only, 209–833 a suffix only, and 834–1000 both,
        ' which is about 20.8, 62.5 and 16.7 percent.
        RndVal = Ran.Next(1, 1001)
        If RndVal <= 208 Then
            ReDim Title(0)
            For ix = 0 To Prefix.Length - 1
                ' The first pass keeps affixes whose qLvl lies between half the level and the
                ' level, whose Occurance passes the IndexOf test for the class letter, and whose
                ' Multiplier is positive. At level 14 that means qLvl 7 to 14.
                If Prefix(ix).qLvl >= (iLvl / 2) And Prefix(ix).qLvl <= iLvl And Prefix(ix).Occurance.IndexOf(IClass) > 0 Then
                    If Prefix(ix).Multiplier > 0 Then
                        If Title.Length = 1 And Title(0) = "" Then
                            Title(0) = Prefix(ix).Title
                        Else
                            ReDim Preserve Title(Title.Length)
                            Title(Title.Length - 1) = Prefix(ix).Title
                        End If
                    End If
                End If
            Next
            ' If that band gives nothing, the search widens to every qualifying affix at or below
            ' the level, so low-level affixes are used only as a fallback.
            If Title.Length = 1 And Title(0) = "" Then
                For ix = 0 To Prefix.Length - 1
                    If Prefix(ix).qLvl <= iLvl And Prefix(ix).Occurance.IndexOf(IClass) > 0 Then
                        If Prefix(ix).Multiplier > 0 Then
                            If Title.Length = 1 And Title(0) = "" Then
                                Title(0) = Prefix(ix).Title
                            Else
                                ReDim Preserve Title(Title.Length)
                                Title(Title.Length - 1) = Prefix(ix).Title
                            End If
                        End If
                    End If
                Next
            End If
            ' If the list is still empty, the item returns with Affects cleared but no name
            ' change, no price scaling and no Identified flag.
            If Title.Length = 1 And Title(0) = "" Then
                Return IVar
            End If
            ix = Ran.Next(0, Title.Length)
            ' The name is rebuilt from ItType, so any earlier ItName is replaced.
            IVar.ItName = Title(ix) + " " + IVar.ItType
            IVar = TnAddPrefixInfo(IVar, Title(ix))
            ' The multiplier is looked up again by title through FindItPrefix and then multiplies
            ' Value, so 100 with a multiplier of 3 becomes 300.
            Mu = Prefix(FindItPrefix(Title(ix))).Multiplier
            IVar.Value = IVar.Value * Mu
        ElseIf RndVal <= 833 Then
            ReDim Title(0)
            For ix = 0 To Suffix.Length - 1
                If Suffix(ix).qLvl >= (iLvl / 2) And Suffix(ix).qLvl <= iLvl And Suffix(ix).Occurance.IndexOf(IClass) > 0 Then
                    If Suffix(ix).Multiplier > 0 Then
                        If Title.Length = 1 And Title(0) = "" Then
                            Title(0) = Suffix(ix).Title
                        Else
                            ReDim Preserve Title(Title.Length)
                            Title(Title.Length - 1) = Suffix(ix).Title
                        End If
                    End If
                End If
            Next
            If Title.Length = 1 And Title(0) = "" Then
                For ix = 0 To Suffix.Length - 1
                    If Suffix(ix).qLvl <= iLvl And Suffix(ix).Occurance.IndexOf(IClass) > 0 Then
                        If Suffix(ix).Multiplier > 0 Then
                            If Title.Length = 1 And Title(0) = "" Then
                                Title(0) = Suffix(ix).Title
                            Else
                                ReDim Preserve Title(Title.Length)
                                Title(Title.Length - 1) = Suffix(ix).Title
                            End If
                        End If
                    End If
                Next
            End If
            If Title.Length = 1 And Title(0) = "" Then
                Return IVar
            End If
            ix = Ran.Next(0, Title.Length)
            ' Suffix-only names read as the type, then "of", then the title.
            IVar.ItName = IVar.ItType + " of " + Title(ix)
            IVar = TnAddSuffixInfo(IVar, Title(ix))
            Mu = Suffix(FindItSuffix(Title(ix))).Multiplier
            IVar.Value = IVar.Value * Mu
        Else
            ReDim Title(0)
            For ix = 0 To Prefix.Length - 1
                ' CInt rounds half to even, so for odd levels this bound differs from the other
                ' passes. At level 5 it gives 2 here and allows qLvl 2, while the 2.5 used
                ' elsewhere starts at 3.
                If Prefix(ix).qLvl >= CInt(iLvl / 2) And Prefix(ix).qLvl <= iLvl And Prefix(ix).Occurance.IndexOf(IClass) > 0 Then
                    If Prefix(ix).Multiplier > 0 Then
                        If Title.Length = 1 And Title(0) = "" Then
                            Title(0) = Prefix(ix).Title
                        Else
                            ReDim Preserve Title(Title.Length)
                            Title(Title.Length - 1) = Prefix(ix).Title
                        End If
                    End If
                End If
            Next
            If Title.Length = 1 And Title(0) = "" Then
                For ix = 0 To Prefix.Length - 1
                    If Prefix(ix).qLvl <= iLvl And Prefix(ix).Occurance.IndexOf(IClass) > 0 Then
                        If Prefix(ix).Multiplier > 0 Then
                            If Title.Length = 1 And Title(0) = "" Then
                                Title(0) = Prefix(ix).Title
                            Else
                                ReDim Preserve Title(Title.Length)
                                Title(Title.Length - 1) = Prefix(ix).Title
                            End If
                        End If
                    End If
                Next
            End If
            If Title.Length = 1 And Title(0) = "" Then
                ' Returning here leaves Value and Identified unchanged.
                Return IVar
            End If
            ix = Ran.Next(0, Title.Length)
            IVar.ItName = Title(ix) + " " + IVar.ItType
            IVar = TnAddPrefixInfo(IVar, Title(ix))
            ' The prefix multiplier is held in Mu and not applied yet, because it is added to the
            ' suffix multiplier below.
            Mu = Prefix(FindItPrefix(Title(ix))).Multiplier
            ' Title is reset to one empty slot so the suffix search starts with no match.
            ReDim Title(0)
            For ix = 0 To Suffix.Length - 1
                If Suffix(ix).qLvl >= iLvl / 2 And Suffix(ix).qLvl <= iLvl And Suffix(ix).Occurance.IndexOf(IClass) > 0 Then
                    If Suffix(ix).Multiplier > 0 Then
                        If Title.Length = 1 And Title(0) = "" Then
                            Title(0) = Suffix(ix).Title
                        Else
                            ReDim Preserve Title(Title.Length)
                            Title(Title.Length - 1) = Suffix(ix).Title
                        End If
                    End If
                End If
            Next
            If Title.Length = 1 And Title(0) = "" Then
                For ix = 0 To Suffix.Length - 1
                    If Suffix(ix).qLvl <= iLvl And Suffix(ix).Occurance.IndexOf(IClass) > 0 Then
                        If Suffix(ix).Multiplier > 0 Then
                            If Title.Length = 1 And Title(0) = "" Then
                                Title(0) = Suffix(ix).Title
                            Else
                                ReDim Preserve Title(Title.Length)
                                Title(Title.Length - 1) = Suffix(ix).Title
                            End If
                        End If
                    End If
                Next
            End If
            If Title.Length = 1 And Title(0) = "" Then
                ' If no suffix qualifies, the item keeps its prefix name and info, but Value stays
                ' unscaled and Identified is not set.
                Return IVar
            End If
            ix = Ran.Next(0, Title.Length)
            ' The suffix is appended to ItName, which already carries the prefix, giving "prefix
            ' type of suffix".
            IVar.ItName = IVar.ItName + " of " + Title(ix)
            IVar = TnAddSuffixInfo(IVar, Title(ix))
            ' The two multipliers are added, not multiplied, so a prefix of 2 and a suffix of 3
            ' scale Value by 5.
            Mu += Suffix(FindItSuffix(Title(ix))).Multiplier
            ' A sum of zero would wipe out the price, so it is treated as 1.
            If Mu = 0 Then Mu = 1
            IVar.Value = IVar.Value * Mu
        End If
        ' This line is reached only after an affix was applied, so every item that gains an affix
        ' here is marked identified.
        IVar.Identified = True
        ' A zero or negative price starts a fresh roll with the same level and class. The new roll
        ' works on the already renamed item and clears its Affects again.
        If IVar.Value <= 0 Then
            IVar = TnGetItMagic(IVar, iLvl, IClass)
        End If

        TnGetItMagic = IVar
    End Function

    Public Sub BuyItem(ByVal ItemNo As Byte)
        Dim IVar As ItemVar
        ' Shop lists are shown five rows per page, so TalkCounter selects the page: page 2, row 3
        ' gives index 13.
        Dim ItLoc As Byte = DiaMain.TalkCounter * 5 + ItemNo

        ' TalkAction selects the shop list to buy from, and the case comments name each shop.
        Select Case DiaMain.TalkAction
            Case 1 'AdriaTalk(Apothecary)
                ' A row past the end of the list, such as an empty slot on the last page, does
                ' nothing.
                If ItLoc < AdriaIt.Count Then
                    IVar = AdriaIt.Item(ItLoc)
                    If (GameMenus.CalcGold() >= IVar.Value) Then
                        ' Gold is taken only after TnAddToInv reports success, so a failed add
                        ' costs nothing.
                        If GameMenus.TnAddToInv(IVar) Then
                            GameMenus.RemInvGold(IVar.Value)
                            GameMenus.PlayBuyInvSound(IVar.ItType, TnFindItType(IVar).ItemClass)
                            ' Rows 0 to 2 of this list stay in stock after a sale, so they can be
                            ' bought again and again. Any other row is removed.
                            If Not ItLoc = 0 And Not ItLoc = 1 And Not ItLoc = 2 Then
                                AdriaIt.RemoveAt(ItLoc)
                            End If
                        End If
                    End If
                End If
            Case 2 'GriswTalk(Blacksmith)
                If ItLoc < GriswIt.Count Then
                    IVar = GriswIt.Item(ItLoc)
                    If (GameMenus.CalcGold() >= IVar.Value) Then
                        If GameMenus.TnAddToInv(IVar) Then
                            GameMenus.RemInvGold(IVar.Value)
                            GameMenus.PlayBuyInvSound(IVar.ItType, TnFindItType(IVar).ItemClass)
                            ' Each sold item leaves this list, which moves the later rows up one
                            ' index.
                            GriswIt.RemoveAt(ItLoc)
                        End If
                    End If
                End If
            Case 3 'GriswPrTalk(Blacksmith's Premium Wares)
                If ItLoc < GriswPrIt.Count Then
                    IVar = GriswPrIt.Item(ItLoc)
                    If (GameMenus.CalcGold() >= IVar.Value) Then
                        If GameMenus.TnAddToInv(IVar) Then
                            GameMenus.RemInvGold(IVar.Value)
                            GameMenus.PlayBuyInvSound(IVar.ItType, TnFindItType(IVar).ItemClass)
                            GriswPrIt.RemoveAt(ItLoc)
                        End If
                    End If
                End If
            Case 4 'PepinTalk(Healer)
                If ItLoc < PepinIt.Count Then
                    IVar = PepinIt.Item(ItLoc)
                    If (GameMenus.CalcGold() >= IVar.Value) Then
                        If GameMenus.TnAddToInv(IVar) Then
                            GameMenus.RemInvGold(IVar.Value)
                            GameMenus.PlayBuyInvSound(IVar.ItType, TnFindItType(IVar).ItemClass)
                            ' Rows 0 and 1 of this list are kept after a sale.
                            If Not ItLoc = 0 And Not ItLoc = 1 Then
                                PepinIt.RemoveAt(ItLoc)
                            End If
                        End If
                    End If
                End If
            Case 5 'WirtTalk(Peddler)
                ' The peddler has one item, so only ItemNo 0 counts and ItLoc is not used.
                Select Case ItemNo
                    Case 0
                        IVar = WirtIt
                        If (GameMenus.CalcGold() >= IVar.Value) Then
                            If GameMenus.TnAddToInv(IVar) Then
                                GameMenus.RemInvGold(IVar.Value)
                                GameMenus.PlayBuyInvSound(IVar.ItType, TnFindItType(IVar).ItemClass)
                                ' A new item replaces the one just sold straight away.
                                MakeWirtIt()
                            End If
                        End If
                End Select
        End Select
    End Sub

    Public Sub RemDurability(ByVal RemType As Char)
        ' RemForReal records that an item has just reached zero, which is the only case that
        ' triggers the recalculation at the end.
        Dim Ran As Random = ItRnd, RemForReal As Boolean = False
        Select Case RemType
            Case "B" 'ToHit check remove durability
                ' A slot value of 0 means nothing is equipped there. The branch taken depends on
                ' which of the body and head slots are filled.
                If DiabChar.CharVar.ItBody <> 0 And DiabChar.CharVar.ItHead <> 0 Then
                    ' Next(1, 100) yields 1 to 99: 1–50 wears the body item first, 51–75 wears the
                    ' head item first, and 76–99 wears nothing.
                    Select Case CByte(Ran.Next(1, 100))
                        Case Is <= 50
                            If ItemList(DiabChar.CharVar.ItBody).CurrDurability > 0 Then
                                ' A durability of 999 marks an item that does not wear. The sub
                                ' exits at once, which also skips any recalculation.
                                If ItemList(DiabChar.CharVar.ItBody).CurrDurability = 999 Then Exit Sub
                                ItemList(DiabChar.CharVar.ItBody).CurrDurability -= 1
                                If ItemList(DiabChar.CharVar.ItBody).CurrDurability = 0 Then
                                    RemForReal = True
                                End If
                            Else
                                ' If the body item is already at zero, the head item is worn
                                ' instead. The next branch does the reverse.
                                If ItemList(DiabChar.CharVar.ItHead).CurrDurability > 0 Then
                                    If ItemList(DiabChar.CharVar.ItHead).CurrDurability = 999 Then Exit Sub
                                    ItemList(DiabChar.CharVar.ItHead).CurrDurability -= 1
                                    If ItemList(DiabChar.CharVar.ItHead).CurrDurability = 0 Then
                                        RemForReal = True
                                    End If
                                End If
                            End If
                        Case Is <= 75
                            If ItemList(DiabChar.CharVar.ItHead).CurrDurability > 0 Then
                                If ItemList(DiabChar.CharVar.ItHead).CurrDurability = 999 Then Exit Sub
                                ItemList(DiabChar.CharVar.ItHead).CurrDurability -= 1
                                If ItemList(DiabChar.CharVar.ItHead).CurrDurability = 0 Then
                                    RemForReal = True
                                End If
                            Else
                                If ItemList(DiabChar.CharVar.ItBody).CurrDurability > 0 Then
                                    If ItemList(DiabChar.CharVar.ItBody).CurrDurability = 999 Then Exit Sub
                                    ItemList(DiabChar.CharVar.ItBody).CurrDurability -= 1
                                    If ItemList(DiabChar.CharVar.ItBody).CurrDurability = 0 Then
                                        RemForReal = True
                                    End If
                                End If
                            End If
                    End Select
                ElseIf DiabChar.CharVar.ItBody <> 0 Then
                    ' With only one of the two slots filled, rolls 1–75 wear that item, which is
                    ' 75 of the 99 outcomes.
                    Select Case CByte(Ran.Next(1, 100))
                        Case Is <= 75
                            If ItemList(DiabChar.CharVar.ItBody).CurrDurability > 0 Then
                                If ItemList(DiabChar.CharVar.ItBody).CurrDurability = 999 Then Exit Sub
                                ItemList(DiabChar.CharVar.ItBody).CurrDurability -= 1
                                If ItemList(DiabChar.CharVar.ItBody).CurrDurability = 0 Then
                                    RemForReal = True
                                End If
                            End If
                    End Select
                ElseIf DiabChar.CharVar.ItHead <> 0 Then
                    Select Case CByte(Ran.Next(1, 100))
                        Case Is <= 75
                            If ItemList(DiabChar.CharVar.ItHead).CurrDurability > 0 Then
                                If ItemList(DiabChar.CharVar.ItHead).CurrDurability = 999 Then Exit Sub
                                ItemList(DiabChar.CharVar.ItHead).CurrDurability -= 1
                                If ItemList(DiabChar.CharVar.ItHead).CurrDurability = 0 Then
                                    RemForReal = True
                                End If
                            End If
                    End Select
                End If
            Case "S" 'MissMon shield chance
                If DiabChar.CharVar.ItHand2 <> 0 Then
                    ' Rolls 1 to 99, and 10 of those outcomes wear the item in ItHand2.
                    Select Case Ran.Next(1, 100)
                        Case Is <= 10
                            If ItemList(DiabChar.CharVar.ItHand2).CurrDurability > 0 Then
                                If ItemList(DiabChar.CharVar.ItHand2).CurrDurability = 999 Then Exit Sub
                                ItemList(DiabChar.CharVar.ItHand2).CurrDurability -= 1
                                If ItemList(DiabChar.CharVar.ItHand2).CurrDurability = 0 Then
                                    RemForReal = True
                                End If
                            End If
                    End Select
                End If
            Case "W" 'MonHit weapon chance
                If DiabChar.CharVar.ItHand1 <> 0 Then
                    ' 5 of the 99 possible rolls wear the item in ItHand1.
                    Select Case Ran.Next(1, 100)
                        Case Is <= 5
                            If ItemList(DiabChar.CharVar.ItHand1).CurrDurability > 0 Then
                                If ItemList(DiabChar.CharVar.ItHand1).CurrDurability = 999 Then Exit Sub
                                ItemList(DiabChar.CharVar.ItHand1).CurrDurability -= 1
                                If ItemList(DiabChar.CharVar.ItHand1).CurrDurability = 0 Then
                                    RemForReal = True
                                End If
                            End If
                    End Select
                End If
            Case "O" 'MonHit weapon regular chance
                If DiabChar.CharVar.ItHand1 <> 0 Then
                    ' Next(1, 1000) yields 1 to 999, so 25 of 999 rolls, about 2.5 percent, wear
                    ' the item.
                    Select Case Ran.Next(1, 1000)
                        Case Is <= 25
                            If ItemList(DiabChar.CharVar.ItHand1).CurrDurability > 0 Then
                                If ItemList(DiabChar.CharVar.ItHand1).CurrDurability = 999 Then Exit Sub
                                ItemList(DiabChar.CharVar.ItHand1).CurrDurability -= 1
                                If ItemList(DiabChar.CharVar.ItHand1).CurrDurability = 0 Then
                                    RemForReal = True
                                End If
                            End If
                    End Select
                End If
        End Select
        ' Stats, armor class and damage are recalculated only when an item dropped to zero, not on
        ' every point of wear.
        If RemForReal = True Then
            DiabChar.CalcStats()
            DiabChar.CalcAC()
            DiabChar.CalcDam()
        End If
    End Sub

End Module
