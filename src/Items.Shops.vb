' Builds the randomized stock of the town shops and picks the inventory sound for an item.
' LoadShopLists clears each shop list, adds fixed staple items, then calls the per-shop generators
' a random number of times. Each generator rolls a category, collects the item types of that class
' whose qlvl fits a window derived from GetShopIlvl, and picks one at random. It then fills the
' item's base stats through LoadShopItemDefaults and, for some categories, makes it magic through
' TnDefaultMagicItem and then TnGetItMagic. All draws come from the shared ItRnd generator, while
' PlayItGrSound stands apart, mapping an item's class and type name to a sound file.
Partial Public Module Items

    ''' <summary>
    ''' Chooses the sound by the class letter of the item's type record, found through FindItType;
    ''' the type name only refines the choice for armor and weapons. A class letter not listed here
    ''' plays nothing.
    ''' </summary>
    Public Sub PlayItGrSound(ByVal ItemNo As Short)
        Dim ItType As String = ItemList(ItemNo).ItType
        Dim ItTypeClass As String = FindItType(ItemNo).ItemClass
        Select Case ItTypeClass
            Case "H"
                DiaMain.SoundPlay("inv\flipcap.wav")
            Case "A"
                ' The listed mail and plate names both play flipharm.wav; any other class A name
                ' falls through to fliplarm.wav.
                If ItType = "Ring Mail" Or ItType = "Chain Mail" Or ItType = "Scale Mail" Or ItType = "Splint Mail" Then
                    DiaMain.SoundPlay("inv\flipharm.wav")
                ElseIf ItType = "Breast Plate" Or ItType = "Plate Mail" Or ItType = "Field Plate" Or ItType = "Gothic Plate" Or ItType = "Full Plate Mail" Then
                    DiaMain.SoundPlay("inv\flipharm.wav")
                Else
                    DiaMain.SoundPlay("inv\fliplarm.wav")
                End If
            Case "W"
                ' Axes get their own sound, the listed blunt weapons share the staff sound, and
                ' every other class W name gets the sword sound.
                If ItType = "Small Axe" Or ItType = "Axe" Or ItType = "Large Axe" Or ItType = "Broad Axe" Or ItType = "Battle Axe" Or ItType = "Great Axe" Then
                    DiaMain.SoundPlay("inv\flipaxe.wav")
                ElseIf ItType = "Club" Or ItType = "Spiked Club" Or ItType = "Mace" Or ItType = "Morning Star" Or ItType = "Flail" Or ItType = "War Hammer" Or ItType = "Maul" Then
                    DiaMain.SoundPlay("inv\flipstaf.wav")
                Else
                    DiaMain.SoundPlay("inv\flipswor.wav")
                End If
            Case "B"
                DiaMain.SoundPlay("inv\flipbow.wav")
            Case "T"
                DiaMain.SoundPlay("inv\flipstaf.wav")
            Case "S"
                DiaMain.SoundPlay("inv\flipshld.wav")
            Case "J"
                DiaMain.SoundPlay("inv\flipring.wav")
            Case "M"
                DiaMain.SoundPlay("inv\flippot.wav")
            Case "G"
                DiaMain.SoundPlay("inv\gold.wav")
        End Select
    End Sub

    ''' <summary>
    ''' Rebuilds every shop's stock from scratch. Staples are added before the random items, so they
    ''' always sit at the start of their lists.
    ''' </summary>
    Public Sub LoadShopLists()
        ' Resets TnItemAff to a single entry whose ItemListLocation is 0.
        TnItemAff = New ItemAffects(0) {}
        TnItemAff(0).ItemListLocation = 0

        Dim i, j As Byte
        Dim TmpIVar As New ItemVar
        ' Every draw here and in the generators called below uses the same ItRnd generator, so the
        ' resulting stock depends on the order of these calls.
        Dim rndNo As Random = ItRnd

        ' Clearing before refilling means repeated calls replace the stock instead of appending to
        ' it.
        AdriaIt.Clear()

        'Potion of Mana
        TmpIVar.ItType = "Potion of Mana"
        ' LoadShopItemDefaults returns the filled record, so its result must be assigned back
        ' before Add.
        TmpIVar = LoadShopItemDefaults(TmpIVar)
        AdriaIt.Add(TmpIVar)
        'Potion of FullMana
        TmpIVar.ItType = "Potion of Full Mana"
        TmpIVar = LoadShopItemDefaults(TmpIVar)
        AdriaIt.Add(TmpIVar)
        'Scroll of Portal(Tn)
        TmpIVar.ItType = "Scroll of Town Portal"
        TmpIVar = LoadShopItemDefaults(TmpIVar)
        AdriaIt.Add(TmpIVar)

        ' Next excludes its upper bound, so j is 7 to 14, and the loop from 0 to j runs j + 1
        ' times: 8 to 15 random items after the three staples.
        j = rndNo.Next(7, 15)
        For i = 0 To j
            MakeAdriaIt()
        Next

        '------------------------------------------------------------------------------

        GriswIt.Clear()
        GriswPrIt.Clear()
        ' j is 10 to 19, so GriswIt gets 11 to 20 basic items.
        j = rndNo.Next(10, 20)
        For i = 0 To j
            MakeGrisBasIt()
        Next

        ' Six premium items are rolled with magic level offsets -1, -1, 0, 0, 1 and 2 from the
        ' shop level; at ilvl 10 they are rolled at 9, 9, 10, 10, 11 and 12.
        MakeGrisPremIt(-1)
        MakeGrisPremIt(-1)
        MakeGrisPremIt(0)
        MakeGrisPremIt(0)
        MakeGrisPremIt(1)
        MakeGrisPremIt(2)

        '------------------------------------------------------------------------------

        PepinIt.Clear()
        'Potion of Healing
        TmpIVar.ItType = "Potion of Healing"
        TmpIVar = LoadShopItemDefaults(TmpIVar)
        PepinIt.Add(TmpIVar)
        'Potion of Full Healing
        TmpIVar.ItType = "Potion of Full Healing"
        TmpIVar = LoadShopItemDefaults(TmpIVar)
        PepinIt.Add(TmpIVar)

        ' Same 8 to 15 random items as AdriaIt, added after the two healing staples.
        j = rndNo.Next(7, 15)
        For i = 0 To j
            MakePepinIt()
        Next

        MakeWirtIt()
    End Sub

    ''' <summary>
    ''' Fills the base fields of an item from the first ItType record whose name equals IVar.ItType,
    ''' found by a linear scan. If no record matches, IVar comes back unchanged. Affects and MagNo
    ''' are reset so the result reads as a plain item.
    ''' </summary>
    Public Function LoadShopItemDefaults(IVar As ItemVar) As ItemVar
        Dim j As Short
        Dim rndNo As Random = ItRnd

        'Set Defaults
        For j = 0 To (ItType.Length - 1)
            If IVar.ItType = ItType(j).ItType Then
                IVar.ItName = ItType(j).ItType
                ' Next excludes its upper bound, so the + 1 makes MaxAC reachable: MinAC 3 and
                ' MaxAC 5 yield 3, 4 or 5.
                IVar.AC = rndNo.Next(ItType(j).MinAC, ItType(j).MaxAC + 1)
                IVar.MinDam = ItType(j).MinDam
                IVar.MaxDam = ItType(j).MaxDam
                IVar.CurrDurability = ItType(j).Durability
                IVar.Value = ItType(j).Value
                IVar.Affects = ""
                IVar.MagNo = 0

                Exit For
            End If
        Next j

        Return IVar
    End Function

    ''' <summary>
    ''' Maps character level to the item level used for shop stock. Levels 1 to 4 give 6, and levels
    ''' 5 to 13 give level + 2 (level 9 gives 11). Any other level, including 0 or anything above
    ''' 13, gives 16.
    ''' </summary>
    Public Function GetShopIlvl() As Byte
        Select Case DiabChar.CharVar.Level
            Case 1
                Return 6
            Case 2
                Return 6
            Case 3
                Return 6
            Case 4
                Return 6
            Case 5
                Return 7
            Case 6
                Return 8
            Case 7
                Return 9
            Case 8
                Return 10
            Case 9
                Return 11
            Case 10
                Return 12
            Case 11
                Return 13
            Case 12
                Return 14
            Case 13
                Return 15
            Case Else
                Return 16
        End Select
    End Function

    ''' <summary>
    ''' Adds one random item to AdriaIt. The roll of 1 to 1000 splits into four equal bands: 1-250
    ''' class O, 251-500 class C, 501-750 class T and 751-1000 class M. Only class T items are made
    ''' magic, and for them both the qlvl cap and the magic level are 2 * ilvl.
    ''' </summary>
    Public Sub MakeAdriaIt()
        Dim j As Short
        ' TmpArr starts with one empty slot. The first qualifying name fills it and each further
        ' name grows the array by one, so once any match exists it holds exactly the candidates.
        ' If nothing matches, the single initial slot is what gets picked.
        Dim TmpArr(0) As String
        Dim Pick As Short
        Dim rndNo As Random = ItRnd
        Dim RndVal As Short
        Dim ilvl As Byte
        Dim TmpMagic As String = ""

        Dim TmpIVar As New ItemVar

        ilvl = GetShopIlvl()

        RndVal = rndNo.Next(1, 1001)

        If RndVal <= 250 Then
            For j = 0 To (ItType.Length - 1)
                If ItType(j).qlvl <= ilvl And ItType(j).ItemClass = "O" Then
                    If TmpArr.Length = 1 And TmpArr(0) = "" Then
                        TmpArr(0) = ItType(j).ItType
                    Else
                        ReDim Preserve TmpArr(TmpArr.Length)
                        TmpArr(TmpArr.Length - 1) = ItType(j).ItType
                    End If
                End If
            Next j
        ElseIf RndVal <= 500 Then
            For j = 0 To (ItType.Length - 1)
                If ItType(j).qlvl <= ilvl And ItType(j).ItemClass = "C" Then
                    If TmpArr.Length = 1 And TmpArr(0) = "" Then
                        TmpArr(0) = ItType(j).ItType
                    Else
                        ReDim Preserve TmpArr(TmpArr.Length)
                        TmpArr(TmpArr.Length - 1) = ItType(j).ItType
                    End If
                End If
            Next j
        ElseIf RndVal <= 750 Then
            For j = 0 To (ItType.Length - 1)
                ' This band uses a cap of twice the shop level: at ilvl 8 any class T type with
                ' qlvl up to 16 qualifies, while the other bands stop at 8.
                If ItType(j).qlvl <= 2 * ilvl And ItType(j).ItemClass = "T" Then
                    If TmpArr.Length = 1 And TmpArr(0) = "" Then
                        TmpArr(0) = ItType(j).ItType
                    Else
                        ReDim Preserve TmpArr(TmpArr.Length)
                        TmpArr(TmpArr.Length - 1) = ItType(j).ItType
                    End If
                End If
            Next j
            TmpMagic = "T"
        Else
            For j = 0 To (ItType.Length - 1)
                If ItType(j).qlvl <= ilvl And ItType(j).ItemClass = "M" Then
                    If TmpArr.Length = 1 And TmpArr(0) = "" Then
                        TmpArr(0) = ItType(j).ItType
                    Else
                        ReDim Preserve TmpArr(TmpArr.Length)
                        TmpArr(TmpArr.Length - 1) = ItType(j).ItType
                    End If
                End If
            Next j
        End If

        ' Uniform pick over the candidates; Next excludes its upper bound, so Pick ranges from 0
        ' to Length - 1.
        Pick = rndNo.Next(0, TmpArr.Length)

        TmpIVar.ItType = TmpArr(Pick)
        TmpIVar = LoadShopItemDefaults(TmpIVar)
        ' Shop stock starts with Count 0; LoadShopItemDefaults leaves this field untouched.
        TmpIVar.Count = 0
        If TmpMagic = "T" Then
            ' The item is first reset to magic defaults, then rolled at the doubled level with its
            ' class letter passed through.
            TmpIVar = TnDefaultMagicItem(TmpIVar)
            TmpIVar = TnGetItMagic(TmpIVar, 2 * ilvl, "T")
        End If
        ' A negative value becomes 1; zero and positive values are left as they are.
        If TmpIVar.Value < 0 Then TmpIVar.Value = 1
        AdriaIt.Add(TmpIVar)
    End Sub

    ''' <summary>
    ''' Adds one item to GriswIt. Bands of 200 choose armor (A), shields (S), weapons (W), bows (B)
    ''' and, for 801-1000, jewelry (J). Armor and shields need qlvl between ilvl / 3 and ilvl,
    ''' weapons and bows between ilvl / 3 and 2 * ilvl, and jewelry only qlvl &lt;= ilvl. Only
    ''' jewelry is made magic.
    ''' </summary>
    Public Sub MakeGrisBasIt()
        Dim j As Short
        Dim TmpArr(0) As String
        Dim Pick As Short
        Dim rndNo As Random = ItRnd
        Dim RndVal As Short
        Dim ilvl As Byte
        Dim TmpMagic As String = ""

        Dim TmpIVar As New ItemVar

        ilvl = GetShopIlvl()

        RndVal = rndNo.Next(1, 1001)

        If RndVal <= 200 Then
            For j = 0 To (ItType.Length - 1)
                ' The / operator divides as floating point, so at ilvl 8 the lower bound is 2.67
                ' and the lowest qualifying qlvl is 3.
                If ItType(j).qlvl >= ilvl / 3 And ItType(j).qlvl <= ilvl And ItType(j).ItemClass = "A" Then
                    If TmpArr.Length = 1 And TmpArr(0) = "" Then
                        TmpArr(0) = ItType(j).ItType
                    Else
                        ReDim Preserve TmpArr(TmpArr.Length)
                        TmpArr(TmpArr.Length - 1) = ItType(j).ItType
                    End If
                End If
            Next j
        ElseIf RndVal <= 400 Then
            For j = 0 To (ItType.Length - 1)
                If ItType(j).qlvl >= ilvl / 3 And ItType(j).qlvl <= ilvl And ItType(j).ItemClass = "S" Then
                    If TmpArr.Length = 1 And TmpArr(0) = "" Then
                        TmpArr(0) = ItType(j).ItType
                    Else
                        ReDim Preserve TmpArr(TmpArr.Length)
                        TmpArr(TmpArr.Length - 1) = ItType(j).ItType
                    End If
                End If
            Next j
        ElseIf RndVal <= 600 Then
            For j = 0 To (ItType.Length - 1)
                If ItType(j).qlvl >= ilvl / 3 And ItType(j).qlvl <= 2 * ilvl And ItType(j).ItemClass = "W" Then
                    If TmpArr.Length = 1 And TmpArr(0) = "" Then
                        TmpArr(0) = ItType(j).ItType
                    Else
                        ReDim Preserve TmpArr(TmpArr.Length)
                        TmpArr(TmpArr.Length - 1) = ItType(j).ItType
                    End If
                End If
            Next j
        ElseIf RndVal <= 800 Then
            For j = 0 To (ItType.Length - 1)
                If ItType(j).qlvl >= ilvl / 3 And ItType(j).qlvl <= 2 * ilvl And ItType(j).ItemClass = "B" Then
                    If TmpArr.Length = 1 And TmpArr(0) = "" Then
                        TmpArr(0) = ItType(j).ItType
                    Else
                        ReDim Preserve TmpArr(TmpArr.Length)
                        TmpArr(TmpArr.Length - 1) = ItType(j).ItType
                    End If
                End If
            Next j
        Else
            For j = 0 To (ItType.Length - 1)
                If ItType(j).qlvl <= ilvl And ItType(j).ItemClass = "J" Then
                    If TmpArr.Length = 1 And TmpArr(0) = "" Then
                        TmpArr(0) = ItType(j).ItType
                    Else
                        ReDim Preserve TmpArr(TmpArr.Length)
                        TmpArr(TmpArr.Length - 1) = ItType(j).ItType
                    End If
                End If
            Next j
            TmpMagic = "J"
        End If

        Pick = rndNo.Next(0, TmpArr.Length)

        TmpIVar.ItType = TmpArr(Pick)
        TmpIVar = LoadShopItemDefaults(TmpIVar)
        TmpIVar.Count = 0
        If TmpMagic = "J" Then
            TmpIVar = TnDefaultMagicItem(TmpIVar)
            ' Jewelry uses half the shop level for its magic roll. ilvl / 2 is a floating result
            ' converted to TnGetItMagic's parameter type, so an odd level such as 7 gives 3.5
            ' before conversion.
            TmpIVar = TnGetItMagic(TmpIVar, ilvl / 2, "J")
        End If
        If TmpIVar.Value < 0 Then TmpIVar.Value = 1
        GriswIt.Add(TmpIVar)
    End Sub

    ''' <summary>
    ''' Uses the same class bands and qlvl windows as MakeGrisBasIt, but every pick is made magic.
    ''' TmpMagic carries the chosen class letter to TnGetItMagic, and the magic level is shifted by
    ''' iLvlMod. Results go to GriswPrIt.
    ''' </summary>
    Public Sub MakeGrisPremIt(ByVal iLvlMod As SByte)
        Dim j As Short
        Dim TmpArr(0) As String
        Dim Pick As Short
        Dim rndNo As Random = ItRnd
        Dim RndVal As Short
        Dim ilvl As Byte
        Dim TmpMagic As String = ""

        Dim TmpIVar As New ItemVar

        ilvl = GetShopIlvl()

        RndVal = rndNo.Next(1, 1001)

        If RndVal <= 200 Then
            For j = 0 To (ItType.Length - 1)
                If ItType(j).qlvl >= ilvl / 3 And ItType(j).qlvl <= ilvl And ItType(j).ItemClass = "A" Then
                    If TmpArr.Length = 1 And TmpArr(0) = "" Then
                        TmpArr(0) = ItType(j).ItType
                    Else
                        ReDim Preserve TmpArr(TmpArr.Length)
                        TmpArr(TmpArr.Length - 1) = ItType(j).ItType
                    End If
                End If
            Next j
            TmpMagic = "A"
        ElseIf RndVal <= 400 Then
            For j = 0 To (ItType.Length - 1)
                If ItType(j).qlvl >= ilvl / 3 And ItType(j).qlvl <= ilvl And ItType(j).ItemClass = "S" Then
                    If TmpArr.Length = 1 And TmpArr(0) = "" Then
                        TmpArr(0) = ItType(j).ItType
                    Else
                        ReDim Preserve TmpArr(TmpArr.Length)
                        TmpArr(TmpArr.Length - 1) = ItType(j).ItType
                    End If
                End If
            Next j
            TmpMagic = "S"
        ElseIf RndVal <= 600 Then
            For j = 0 To (ItType.Length - 1)
                If ItType(j).qlvl >= ilvl / 3 And ItType(j).qlvl <= 2 * ilvl And ItType(j).ItemClass = "W" Then
                    If TmpArr.Length = 1 And TmpArr(0) = "" Then
                        TmpArr(0) = ItType(j).ItType
                    Else
                        ReDim Preserve TmpArr(TmpArr.Length)
                        TmpArr(TmpArr.Length - 1) = ItType(j).ItType
                    End If
                End If
            Next j
            TmpMagic = "W"
        ElseIf RndVal <= 800 Then
            For j = 0 To (ItType.Length - 1)
                If ItType(j).qlvl >= ilvl / 3 And ItType(j).qlvl <= 2 * ilvl And ItType(j).ItemClass = "B" Then
                    If TmpArr.Length = 1 And TmpArr(0) = "" Then
                        TmpArr(0) = ItType(j).ItType
                    Else
                        ReDim Preserve TmpArr(TmpArr.Length)
                        TmpArr(TmpArr.Length - 1) = ItType(j).ItType
                    End If
                End If
            Next j
            TmpMagic = "B"
        Else
            For j = 0 To (ItType.Length - 1)
                If ItType(j).qlvl <= ilvl And ItType(j).ItemClass = "J" Then
                    If TmpArr.Length = 1 And TmpArr(0) = "" Then
                        TmpArr(0) = ItType(j).ItType
                    Else
                        ReDim Preserve TmpArr(TmpArr.Length)
                        TmpArr(TmpArr.Length - 1) = ItType(j).ItType
                    End If
                End If
            Next j
            TmpMagic = "J"
        End If

        Pick = rndNo.Next(0, TmpArr.Length)

        TmpIVar.ItType = TmpArr(Pick)
        TmpIVar = LoadShopItemDefaults(TmpIVar)
        TmpIVar.Count = 0
        ' Unlike the other generators, this step is unconditional, because every band above sets
        ' TmpMagic.
        TmpIVar = TnDefaultMagicItem(TmpIVar)
        ' ilvl is Byte and iLvlMod is SByte, so the sum is computed as a signed Short and -1
        ' cannot wrap. Since GetShopIlvl returns at least 6, the level passed here is at least 5.
        TmpIVar = TnGetItMagic(TmpIVar, ilvl + iLvlMod, TmpMagic)
        If TmpIVar.Value < 0 Then TmpIVar.Value = 1
        GriswPrIt.Add(TmpIVar)
    End Sub

    ''' <summary>
    ''' Adds one plain item to PepinIt. Rolls 1-350 choose class C and 351-1000 choose class M, both
    ''' limited to qlvl &lt;= ilvl. No magic is applied, so the stats come only from
    ''' LoadShopItemDefaults.
    ''' </summary>
    Public Sub MakePepinIt()
        Dim j As Short
        Dim TmpArr(0) As String
        Dim Pick As Short
        Dim rndNo As Random = ItRnd
        Dim RndVal As Short
        Dim ilvl As Byte
        Dim TmpMagic As String = ""

        Dim TmpIVar As New ItemVar

        ilvl = GetShopIlvl()

        RndVal = rndNo.Next(1, 1001)

        If RndVal <= 350 Then
            For j = 0 To (ItType.Length - 1)
                If ItType(j).qlvl <= ilvl And ItType(j).ItemClass = "C" Then
                    If TmpArr.Length = 1 And TmpArr(0) = "" Then
                        TmpArr(0) = ItType(j).ItType
                    Else
                        ReDim Preserve TmpArr(TmpArr.Length)
                        TmpArr(TmpArr.Length - 1) = ItType(j).ItType
                    End If
                End If
            Next j
        Else
            For j = 0 To (ItType.Length - 1)
                If ItType(j).qlvl <= ilvl And ItType(j).ItemClass = "M" Then
                    If TmpArr.Length = 1 And TmpArr(0) = "" Then
                        TmpArr(0) = ItType(j).ItType
                    Else
                        ReDim Preserve TmpArr(TmpArr.Length)
                        TmpArr(TmpArr.Length - 1) = ItType(j).ItType
                    End If
                End If
            Next j
        End If

        Pick = rndNo.Next(0, TmpArr.Length)

        TmpIVar.ItType = TmpArr(Pick)
        TmpIVar = LoadShopItemDefaults(TmpIVar)
        TmpIVar.Count = 0
        ' The same clamp as the other generators: a negative value from the type table becomes 1.
        If TmpIVar.Value < 0 Then TmpIVar.Value = 1
        PepinIt.Add(TmpIVar)
    End Sub

End Module
