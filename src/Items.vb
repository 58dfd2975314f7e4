' Loads the item artwork and creates items as entries in the shared ItemList array, where index 0
' means "no item". Each generator grows ItemList by one slot, names the new slot's type, fills its
' stats from the ItType table through LoadItemDefaults, may make it magic through DefaultMagicItem
' and GetItMagic, and returns the new index or 0. Lookups resolve an item's type name to its
' ItType row through FindItTInfo. LoadItemPics must run before FindGrPic or FindItPicNo results
' are used, since it fills GrItems and InvPics.
Option Explicit On
Imports System.IO

Partial Public Module Items

    Public TnItemAff() As ItemAffects
    ''' <summary>
    ''' Indexed by an item type's InvPicNo minus 11, so the 168 slots hold picture numbers 11 to
    ''' 178.
    ''' </summary>
    Public InvPics() As Image
    ''' <summary>
    ''' One entry per gif file in the GrItems folder, keyed by bare file name; FindGrPic matches an
    ''' item type's GrPicNo against that name.
    ''' </summary>
    Public GrItems() As GroundItems
    Public GriswIt As New List(Of ItemVar)
    Public GriswPrIt As New List(Of ItemVar)
    Public WirtIt As ItemVar
    Public AdriaIt As New List(Of ItemVar)
    Public PepinIt As New List(Of ItemVar)
    ''' <summary>
    ''' Sixteen icons, cut left to right from DurPics.png by LoadItemPics.
    ''' </summary>
    Public DurIcons As New List(Of Image)
    Private Unique() As ItemType
    Private Prefix() As MagicItems
    Private Suffix() As MagicItems
    ' One generator for every roll in this module. A Random made per call takes its seed from
    ' the clock on the phone, so calls within one tick would all roll the same numbers.
    Private ItRnd As New Random

    Public Sub LoadItemPics()
        Dim GrItArr() As String = Directory.GetFiles(Diablo.ImgLoc & "GrItems")
        ' A second call returns here, so the pictures and icons are loaded only once.
        If InvPics IsNot Nothing Then Exit Sub
        ReDim InvPics(167)

        Dim Temp As Image = DiabGetImage("Items\inv1.png")
        ' Each sheet is one row of equal cells, cut at x = position times cell width. In inv1 a
        ' cell is 14 by 14 units times ResType; with ResType 2, picture 13 starts at x = 2 * 28 =
        ' 56 and is 28 by 28 pixels.
        For i As Short = 11 To 60
            InvPics(i - 11) = GetPicSection(Temp, (i - 11) * (14 * Diablo.ResType), 0, 14 * Diablo.ResType, 14 * Diablo.ResType)
        Next
        Temp.Dispose()
        Temp = Nothing
        Temp = DiabGetImage("Items\inv2.png")
        ' The later sheets follow the same scheme with bigger cells, in units times ResType: inv2
        ' 14x28, inv3 14x42, inv4 28x28 and inv5 28x42. Each loop restarts x at 0 for its own
        ' first picture number.
        For i As Short = 61 To 66
            InvPics(i - 11) = GetPicSection(Temp, (i - 61) * (14 * Diablo.ResType), 0, 14 * Diablo.ResType, 28 * Diablo.ResType)
        Next
        Temp.Dispose()
        Temp = Nothing
        Temp = DiabGetImage("Items\inv3.png")
        For i As Short = 67 To 85
            InvPics(i - 11) = GetPicSection(Temp, (i - 67) * (14 * Diablo.ResType), 0, 14 * Diablo.ResType, 42 * Diablo.ResType)
        Next
        Temp.Dispose()
        Temp = Nothing
        Temp = DiabGetImage("Items\inv4.png")
        For i As Short = 86 To 110
            InvPics(i - 11) = GetPicSection(Temp, (i - 86) * (28 * Diablo.ResType), 0, 28 * Diablo.ResType, 28 * Diablo.ResType)
        Next
        Temp.Dispose()
        Temp = Nothing
        Temp = DiabGetImage("Items\inv5.png")
        For i As Short = 111 To 178
            InvPics(i - 11) = GetPicSection(Temp, (i - 111) * (28 * Diablo.ResType), 0, 28 * Diablo.ResType, 42 * Diablo.ResType)
        Next
        Temp.Dispose()
        Temp = Nothing

        Dim G As Short = 0
        For Each GrIt As String In GrItArr
            If Right(GrIt, 3) = "gif" Then
                ' The array grows one slot per gif found; with no gif files GrItems stays Nothing.
                ReDim Preserve GrItems(G)
                ' Cuts the folder prefix, so a path ending in "GrItems\sword.gif" becomes
                ' "sword.gif".
                GrIt = Right(GrIt, GrIt.Length - Len(Diablo.ImgLoc & "GrItems\"))
                GrItems(G).GrItName = GrIt
                GrItems(G).GrItPic = DiabGetImage("GrItems\" & GrIt)
                G += 1
            End If
        Next

        'Load the durability icons
        Temp = DiabGetImage("DurPics\DurPics.png")
        For i As Short = 0 To 15
            DurIcons.Add(GetPicSection(Temp, i * (16 * Diablo.ResType), 0, 16 * Diablo.ResType, 16 * Diablo.ResType))
        Next
        Temp.Dispose()
        Temp = Nothing

    End Sub

    ''' <summary>
    ''' Builds the starting gear for CharType "w", "r" or "s"; any other value changes nothing. Slot
    ''' 0 stays empty, and the hand and inventory cells store ItemList indexes.
    ''' </summary>
    Public Sub DefaultCharItemList(ByVal CharType As String)
        If CharType = "w" Then
            ReDim ItemList(6)
            ItemList(1).ItType = "Short Sword"
            LoadItemDefaults(1)
            ItemList(2).ItType = "Potion of Healing"
            LoadItemDefaults(2)
            ItemList(3).ItType = "Potion of Healing"
            LoadItemDefaults(3)
            ItemList(4).ItType = "Buckler"
            LoadItemDefaults(4)
            ItemList(5).ItType = "Club"
            LoadItemDefaults(5)
            ItemList(6).ItType = "Gold"
            LoadItemDefaults(6)
            ' Count is set after LoadItemDefaults, which does not touch it.
            ItemList(6).Count = 100

            CharVar.ItHand1 = 1
            CharVar.InvCells(0, 0) = 2
            CharVar.InvCells(1, 0) = 3
            CharVar.ItHand2 = 4
            CharVar.InvCells(2, 0) = 5
            ' The club's own index is 5 at cell (2,0); the two cells below hold -5 to mark them as
            ' covered by that item.
            CharVar.InvCells(2, 1) = -5
            CharVar.InvCells(2, 2) = -5
            CharVar.InvCells(0, 1) = 6

            ' Leaves a single default ItemAff entry, so no starting item has affixes.
            ReDim ItemAff(0)
            CharVar.CAttFrames = 16
            CharVar.CStandFrames = 10

        ElseIf CharType = "r" Then
            ReDim ItemList(4)
            ItemList(1).ItType = "Short Bow"
            LoadItemDefaults(1)
            ItemList(2).ItType = "Potion of Healing"
            LoadItemDefaults(2)
            ItemList(3).ItType = "Potion of Healing"
            LoadItemDefaults(3)
            ItemList(4).ItType = "Gold"
            LoadItemDefaults(4)
            ItemList(4).Count = 100

            CharVar.ItHand1 = 1
            CharVar.InvCells(0, 0) = 2
            CharVar.InvCells(1, 0) = 3
            CharVar.InvCells(2, 0) = 4

            ReDim ItemAff(0)
            CharVar.CAttFrames = 12
            CharVar.CStandFrames = 8

        ElseIf CharType = "s" Then
            ReDim ItemList(4)
            ItemList(1).ItType = "Short Staff"
            LoadItemDefaults(1)
            ' Set after LoadItemDefaults, which would otherwise overwrite it with the table value.
            ItemList(1).Value = 520
            ItemList(2).ItType = "Potion of Mana"
            LoadItemDefaults(2)
            ItemList(3).ItType = "Potion of Mana"
            LoadItemDefaults(3)
            ItemList(4).ItType = "Gold"
            LoadItemDefaults(4)
            ItemList(4).Count = 100

            CharVar.ItHand1 = 1
            CharVar.InvCells(0, 0) = 2
            CharVar.InvCells(1, 0) = 3
            CharVar.InvCells(2, 0) = 4

            ReDim ItemAff(0)
            CharVar.CAttFrames = 16
            CharVar.CStandFrames = 8

        End If
    End Sub

    ''' <summary>
    ''' Copies base stats from the first ItType row whose name equals the slot's ItType; when none
    ''' matches, the slot is written back unchanged.
    ''' </summary>
    Public Sub LoadItemDefaults(ByVal ItemNo As Short)
        Dim I As Short
        Dim Ran As Random = ItRnd
        ' ItemVar is a value type, since its array elements are used without New. ItVar is
        ' therefore a copy, and the last line writes it back.
        Dim ItVar As ItemVar = ItemList(ItemNo)
        For I = 0 To ItType.Length - 1
            If ItVar.ItType = ItType(I).ItType Then
                ItVar.ItName = ItType(I).ItType
                ' Random.Next excludes its upper bound, hence the +1 that lets MaxAC itself be
                ' rolled.
                ItVar.AC = Ran.Next(ItType(I).MinAC, ItType(I).MaxAC + 1)
                ItVar.MinDam = ItType(I).MinDam
                ItVar.MaxDam = ItType(I).MaxDam
                If ItType(I).Durability = 999 Then
                    ItVar.CurrDurability = ItType(I).Durability
                Else
                    ' The divisions give Doubles, which VB rounds half to even when passing them
                    ' as Integers. Durability 30 gives 7.5, so Next(8.5, 22.5) becomes Next(8, 22)
                    ' and yields 8 to 21.
                    ItVar.CurrDurability = Ran.Next(1 + (ItType(I).Durability / 4), 3 * (ItType(I).Durability / 4))
                End If
                ItVar.Value = ItType(I).Value
                ItVar.Affects = ""
                Exit For
            End If
        Next
        ItemList(ItemNo) = ItVar
    End Sub

    ''' <summary>
    ''' Returns the first matching row. With no match the result keeps its default of 0, so an
    ''' unknown name resolves to ItType(0).
    ''' </summary>
    Public Function FindItTInfo(ByVal ItemType As String) As Short
        Dim I As Short
        For I = 0 To ItType.Length - 1
            If ItType(I).ItType = ItemType Then
                FindItTInfo = I
                Exit For
            End If
        Next
    End Function

    Public Function FindItPicNo(ByVal ItemNo As Short) As Short
        ' The minus 11 matches the offset used when InvPics was filled.
        FindItPicNo = ItType(FindItTInfo(ItemList(ItemNo).ItType)).InvPicNo - 11
    End Function

    Public Function FindItType(ByVal ItemNo As Short) As ItemType
        ' Index 0 is the empty slot, for which the default ItemType is returned.
        If ItemNo = 0 Then Exit Function
        FindItType = ItType(FindItTInfo(ItemList(ItemNo).ItType))
    End Function

    Public Function TnFindItType(ByVal IVar As ItemVar) As ItemType
        TnFindItType = ItType(FindItTInfo(IVar.ItType))
    End Function

    ''' <summary>
    ''' Returns the first ItemAff entry tied to ItemNo, or the default ItemAffects when none is tied
    ''' or ItemNo is 0.
    ''' </summary>
    Public Function FindItAffects(ByVal ItemNo As Short) As ItemAffects
        If ItemNo = 0 Then Exit Function
        Dim I As Short
        For I = 0 To ItemAff.Length - 1
            If ItemAff(I).ItemListLocation = ItemNo Then
                FindItAffects = ItemAff(I)
                Exit For
            End If
        Next
    End Function

    Public Function FindGrPic(ByVal ItemNo As Short) As Image
        Dim I As Byte
        Dim GPic As String = FindItType(ItemNo).GrPicNo
        ' No Exit For, so the last matching entry wins; with no match the result is Nothing.
        For I = 0 To GrItems.Length - 1
            If GrItems(I).GrItName = GPic Then
                FindGrPic = GrItems(I).GrItPic
            End If
        Next
    End Function

    ''' <summary>
    ''' Rolls 1 to 1000. An ordinary monster drops gold on 1-353, an item on 354-510 and nothing
    ''' above. A unique monster always drops an item, which is always magic, at a level from
    ''' GetMonUItLvl.
    ''' </summary>
    Public Function GenerateMonItem(ByVal iLvl As Byte, Optional ByVal UniqueMon As Boolean = False) As Short
        Dim ItAllChoices() As String
        Dim I, Chance, LoChan, HiChan, NewItLoc, MagChance, LastInd As Short
        Dim Ran As Random = ItRnd

        ' The current length is the next free index, and ReDim Preserve to it adds exactly that
        ' one slot.
        LastInd = ItemList.Length
        Chance = Ran.Next(1, 1001)
        If UniqueMon = False Then
            LoChan = 353
            HiChan = 510
            ' For iLvl 10 this is (21 + 0.89 * 11) * 10 = 307.9, stored as 308, so about a 31%
            ' chance of magic.
            MagChance = (21 + (0.89 * (iLvl + 1))) * 10
        Else
            LoChan = 0
            HiChan = 1000
            MagChance = 1000
            iLvl = GetMonUItLvl()
        End If

        If Chance <= LoChan Then
            ReDim Preserve ItemList(LastInd)
            ItemList(LastInd).ItType = "Gold"
            LoadItemDefaults(LastInd)
            ' Scaled by the dungeon LevelNo, not iLvl. LevelNo 4 gives 20 to 59 gold.
            ItemList(LastInd).Count = Ran.Next(5 * GameVars.LevelNo, 15 * GameVars.LevelNo)
            NewItLoc = LastInd 'Set the found index value to the monster inventory slot found
        ElseIf Chance <= HiChan Then
            ReDim Preserve ItemList(LastInd)
            ReDim ItAllChoices(0)
            For I = 0 To ItType.Length - 1
                ' Keeps types with qlvl from iLvl / 3 up to iLvl; class "M" drops the lower bound
                ' and class "O" is never chosen. For iLvl 9 that is qlvl 3 to 9.
                If (ItType(I).qlvl >= iLvl / 3 Or ItType(I).ItemClass = "M") And ItType(I).qlvl <= iLvl And ItType(I).ItemClass <> "O" Then
                    ' The list starts as one empty string, which the first match overwrites; later
                    ' matches are appended. If nothing matches, that empty string is what gets
                    ' picked.
                    If ItAllChoices.Length = 1 And ItAllChoices(0) = "" Then
                        ItAllChoices(0) = ItType(I).ItType
                    Else
                        ReDim Preserve ItAllChoices(ItAllChoices.Length)
                        ItAllChoices(ItAllChoices.Length - 1) = ItType(I).ItType
                    End If
                End If
            Next
            I = Ran.Next(0, ItAllChoices.Length)
            ItemList(LastInd).ItType = ItAllChoices(I)
            LoadItemDefaults(LastInd)
            ItemList(LastInd).Count = 0
            NewItLoc = LastInd 'Set the found index value to the monster inventory slot found
            ' Class "J" types are always made magic, whatever the roll.
            If ItType(FindItTInfo(ItAllChoices(I))).ItemClass = "J" Or Ran.Next(1, 1001) <= MagChance Then
                ItemList(LastInd).MagNo = DefaultMagicItem(LastInd)
                GetItMagic(LastInd, iLvl, False, UniqueMon)
                ' Magic items start unidentified; plain ones take their type as name and are
                ' identified at once.
                ItemList(LastInd).Identified = False
            Else
                ItemList(LastInd).ItName = ItemList(LastInd).ItType
                ItemList(LastInd).Identified = True
            End If

            ' A negative Value is raised to 1.
            If ItemList(LastInd).Value < 0 Then ItemList(LastInd).Value = 1
        Else 'Don't give this monster an item at all
            NewItLoc = 0
        End If
        Return NewItLoc
    End Function

    ''' <summary>
    ''' Fills one container with gold, an item, a monster or nothing, by ContainerType. An unknown
    ''' type leaves every band at 0, so it always returns 0.
    ''' </summary>
    Public Function GenerateContainerItem(ByVal dLvl As Byte, ByVal ContainerType As String, ByVal X As Byte, ByVal Y As Byte) As Short
        Dim ItAllChoices() As String
        Dim I, LoChan, LastInd As Short
        Dim Chance As Short
        Dim Ran As Random = ItRnd
        Dim TrapChan, HiChan As Short
        Dim dLvlMod As Byte = dLvl
        Dim HasMagical As Integer

        If ContainerType = "Sarc" Then
            LoChan = 225
            HiChan = 300
            ' TrapChan is the upper end of the trap band. A
            ' sarcophagus gives 1-225 gold, 226-300 an item, 301-500 a monster, and nothing above
            ' that.
            TrapChan = 500
            ' HasMagical -1 means rolling for magic with the level formula, 0 means only class "J"
            ' items become magic, and 1 forces a magic item.
            HasMagical = -1
        ElseIf ContainerType = "Chest" Then
            LoChan = 650
            HiChan = 1000
            TrapChan = 1000
            ' 875 in 1000 chests get a doubled level but no magic roll; the rest skip gold and
            ' always give a magic item.
            If Ran.Next(1, 1001) <= 875 Then
                HasMagical = 0
                dLvlMod *= 2
            Else
                HasMagical = 1 'Guarantees magic item
            End If
        ElseIf ContainerType = "Body" Then
            LoChan = 650
            HiChan = 1000
            ' TrapChan equals HiChan for chests and bodies, so only a sarcophagus can reach the
            ' monster branch.
            TrapChan = 1000
            HasMagical = -1
        End If
        LastInd = ItemList.Length
        Chance = Ran.Next(1, 1001)

        ' A forced magic chest skips gold even when the roll is low.
        If Chance <= LoChan And HasMagical < 1 Then
            ReDim Preserve ItemList(LastInd)
            ItemList(LastInd).ItType = "Gold"
            LoadItemDefaults(LastInd)
            ItemList(LastInd).Count = Ran.Next(5 * GameVars.LevelNo, 15 * GameVars.LevelNo)
            GenerateContainerItem = LastInd
        ElseIf Chance <= HiChan Or HasMagical = 1 Then
            ReDim Preserve ItemList(LastInd)
            ReDim ItAllChoices(0)
            For I = 0 To ItType.Length - 1
                If (ItType(I).qlvl >= dLvlMod / 3 Or ItType(I).ItemClass = "M") And ItType(I).qlvl <= dLvlMod And ItType(I).ItemClass <> "O" Then
                    If ItAllChoices.Length = 1 And ItAllChoices(0) = "" Then
                        ItAllChoices(0) = ItType(I).ItType
                    Else
                        ReDim Preserve ItAllChoices(ItAllChoices.Length)
                        ItAllChoices(ItAllChoices.Length - 1) = ItType(I).ItType
                    End If
                End If
            Next
            I = Ran.Next(0, ItAllChoices.Length)
            ItemList(LastInd).ItType = ItAllChoices(I)
            LoadItemDefaults(LastInd)
            ItemList(LastInd).Count = 0
            GenerateContainerItem = LastInd
            ' Same magic formula as GenerateMonItem, applied here only to sarcophagi and bodies.
            If ItType(FindItTInfo(ItAllChoices(I))).ItemClass = "J" Or HasMagical = 1 Or (HasMagical = -1 And Ran.Next(1, 1001) <= (21 + (0.89 * (dLvlMod + 1))) * 10) Then
                ItemList(LastInd).MagNo = DefaultMagicItem(LastInd)
                ' Chests pass False as the third GetItMagic argument and every other container
                ' passes True.
                If ContainerType = "Chest" Then
                    GetItMagic(LastInd, dLvlMod, False, False)
                Else
                    GetItMagic(LastInd, dLvlMod, True, False)
                End If
                ItemList(LastInd).Identified = False
            Else
                ItemList(LastInd).ItName = ItemList(LastInd).ItType
                ItemList(LastInd).Identified = True
            End If

            If ItemList(LastInd).Value < 0 Then ItemList(LastInd).Value = 1
        ElseIf Chance <= TrapChan Then '"Trapped" Container type - small chance for a monster to pop out
            ' The monster appears at the container's own square.
            CreateMonster(2, X, Y)
            GenerateContainerItem = 0 'A monster generated, make no item for this container
        Else
            GenerateContainerItem = 0 'No monster or item, make no item for this container
        End If
    End Function

    ''' <summary>
    ''' ChanceRoll uses the 1-1000 scale. HasObject 2 gives 0-1 items, 4 gives 0-2 and 6 gives
    ''' 0-3, each count in an equal band. Any other value gives 0.
    ''' </summary>
    Public Function GetChestItemCount(ByVal ChanceRoll As Short, ByVal X As SByte, ByVal Y As SByte) As Byte
        If GetMapSquare(X, Y).HasObject = 2 Then  'archer's chest (watch out for arrows)
            If ChanceRoll <= 500 Then
                GetChestItemCount = 0
            Else
                GetChestItemCount = 1
            End If
        ElseIf GetMapSquare(X, Y).HasObject = 4 Then 'emerald chest (BOOMS)
            If ChanceRoll <= 333 Then
                GetChestItemCount = 0
            ElseIf ChanceRoll <= 666 Then
                GetChestItemCount = 1
            Else
                GetChestItemCount = 2
            End If
        ElseIf GetMapSquare(X, Y).HasObject = 6 Then 'ruby chest (BOOMS)
            If ChanceRoll <= 250 Then
                GetChestItemCount = 0
            ElseIf ChanceRoll <= 500 Then
                GetChestItemCount = 1
            ElseIf ChanceRoll <= 750 Then
                GetChestItemCount = 2
            Else
                GetChestItemCount = 3
            End If
        Else
            GetChestItemCount = 0
        End If
    End Function

    ''' <summary>
    ''' Shelves always give a class "O" item. Stands give class "O" on 1-200 and class "C" above,
    ''' and an unknown ContainerType always gives class "C". HiChan is set but never read.
    ''' </summary>
    Public Function GenerateBookItem(ByVal dLvl As Byte, ByVal ContainerType As String) As Short
        Dim ItAllChoices() As String
        Dim I, LoChan, LastInd As Short
        Dim Chance, HiChan As Short
        Dim Ran As Random = ItRnd
        Dim dLvlMod As Byte = dLvl
        ' The doubled level is the only bound here; these filters have no lower qlvl limit. Level
        ' 3 allows qlvl up to 6.
        dLvlMod *= 2
        If ContainerType = "Shelf" Then
            LoChan = 1000
            HiChan = 1000
        ElseIf ContainerType = "Stand" Then
            LoChan = 200
            HiChan = 800
        End If

        LastInd = ItemList.Length
        Chance = Ran.Next(1, 1001)

        If Chance <= LoChan Then 'Generate a book
            ReDim Preserve ItemList(LastInd)
            ReDim ItAllChoices(0)
            For I = 0 To ItType.Length - 1
                If ItType(I).qlvl <= dLvlMod And ItType(I).ItemClass = "O" Then
                    If ItAllChoices.Length = 1 And ItAllChoices(0) = "" Then
                        ItAllChoices(0) = ItType(I).ItType
                    Else
                        ReDim Preserve ItAllChoices(ItAllChoices.Length)
                        ItAllChoices(ItAllChoices.Length - 1) = ItType(I).ItType
                    End If
                End If
            Next
            I = Ran.Next(0, ItAllChoices.Length)
            ItemList(LastInd).ItType = ItAllChoices(I)
            LoadItemDefaults(LastInd)
            ItemList(LastInd).Count = 0
            GenerateBookItem = LastInd
        Else
            ReDim Preserve ItemList(LastInd)
            ReDim ItAllChoices(0)
            For I = 0 To ItType.Length - 1
                If ItType(I).qlvl <= dLvlMod And ItType(I).ItemClass = "C" Then
                    If ItAllChoices.Length = 1 And ItAllChoices(0) = "" Then
                        ItAllChoices(0) = ItType(I).ItType
                    Else
                        ReDim Preserve ItAllChoices(ItAllChoices.Length)
                        ItAllChoices(ItAllChoices.Length - 1) = ItType(I).ItType
                    End If
                End If
            Next
            I = Ran.Next(0, ItAllChoices.Length)
            ItemList(LastInd).ItType = ItAllChoices(I)
            LoadItemDefaults(LastInd)
            ItemList(LastInd).Count = 0
            GenerateBookItem = LastInd
        End If

        ' Applies to both branches, so a negative Value becomes 1.
        If ItemList(LastInd).Value < 0 Then ItemList(LastInd).Value = 1
    End Function

End Module
