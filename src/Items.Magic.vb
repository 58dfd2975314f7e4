' Rolls random magic properties for items in ItemList and keeps their bonus records in ItemAff and
' TnItemAff. GetItMagic skips potions and item classes O, C and M. It then either hands the item
' to GetItUnique or gives it a prefix, a suffix or both, picked from the Prefix and Suffix tables
' by quality level, item class and the cursed flag. Each chosen title renames the item, is passed
' to AddPrefixInfo or AddSuffixInfo, and scales its Value through the multiplier found again by
' FindItPrefix or FindItSuffix. DefaultMagicItem and TnDefaultMagicItem give an item a zeroed
' bonus record, appending a slot when MagNo is 0 and reusing the MagNo slot otherwise.
Partial Public Module Items

    ''' <summary>
    ''' Changes ItemList(ItemNo) in place. iLvl bounds the affix quality levels accepted,
    ''' AllowCursed lets entries with a multiplier of 0 or less be drawn, and UniqueMon raises the
    ''' unique chance from 50 to 160 in 1000.
    ''' </summary>
    Public Sub GetItMagic(ByVal ItemNo As Short, ByVal iLvl As Byte, ByVal AllowCursed As Boolean, Optional ByVal UniqueMon As Boolean = False)

        Dim Counter As Short, Num As Short
        Dim Mult As SByte
        Dim PorS() As String
        ' Every roll below comes from the shared ItRnd generator, so results depend on how many
        ' draws other code has already taken from it.
        Dim NumGen As Random = ItRnd

        'Returns if the item is a potion or obviously a unique item
        If ItemList(ItemNo).ItType = "Healing Potion" Or ItemList(ItemNo).ItType = "Mana Potion" Or _
               ItemList(ItemNo).ItType = "Potion of Healing" Or ItemList(ItemNo).ItType = "Potion of Mana" Or _
               ItemList(ItemNo).ItType = "Potion of Full Healing" Or ItemList(ItemNo).ItType = "Potion of Full Mana" Or _
               FindItType(ItemNo).ItemClass = "O" Or FindItType(ItemNo).ItemClass = "C" Or FindItType(ItemNo).ItemClass = "M" Then Exit Sub

        'Checks if this is a unique item
        Num = NumGen.Next(1, 1001)
        ' And binds tighter than Or, so this reads as (normal drop and roll 1-50) or (unique
        ' monster and roll 1-160), a 5% or 16% chance.
        If Not UniqueMon And Num <= 50 Or UniqueMon And Num <= 160 Then
            GetItUnique(ItemNo, iLvl, "")

            'No unique item was gen, so make item magical
        Else
            ' Affects is emptied only on the magic path; the unique branch does not touch it here.
            ItemList(ItemNo).Affects = ""
            Num = NumGen.Next(1, 1001)
            ' A fresh roll of 1-1000 splits the outcome: 1-208 gives one prefix (20.8%), 209-833
            ' one suffix (62.5%), and 834-1000 both (16.7%).
            If Num <= 208 Then
                'One prefix

                ReDim PorS(0)

                ' First pass collects each prefix whose qLvl lies between half of iLvl and iLvl,
                ' whose Occurance contains the item's class letter at an index above 0, and that
                ' the cursed rule allows. For iLvl 10 this keeps qLvl 5 through 10.
                For Counter = 0 To Prefix.Length - 1

                    If Prefix(Counter).qLvl >= iLvl / 2 And Prefix(Counter).qLvl <= iLvl And Prefix(Counter).Occurance.IndexOf(FindItType(ItemNo).ItemClass) > 0 Then
                        If AllowCursed Or Prefix(Counter).Multiplier > 0 Then
                            ' PorS starts as a single empty string that marks "no match yet", so
                            ' the first match overwrites slot 0 and each later match grows the
                            ' array by one.
                            If PorS.Length = 1 And PorS(0) = "" Then
                                PorS(0) = Prefix(Counter).Title
                            Else
                                ReDim Preserve PorS(PorS.Length)
                                PorS(PorS.Length - 1) = Prefix(Counter).Title
                            End If
                        End If
                    End If

                Next

                ' If the band found nothing, a second pass drops the lower bound and takes any
                ' qLvl up to iLvl. If that also finds nothing, PorS stays one empty string and the
                ' item gets an empty title.
                If PorS.Length = 1 And PorS(0) = "" Then
                    For Counter = 0 To Prefix.Length - 1

                        If Prefix(Counter).qLvl <= iLvl And Prefix(Counter).Occurance.IndexOf(FindItType(ItemNo).ItemClass) > 0 Then
                            If AllowCursed Or Prefix(Counter).Multiplier > 0 Then
                                If PorS.Length = 1 And PorS(0) = "" Then
                                    PorS(0) = Prefix(Counter).Title
                                Else
                                    ReDim Preserve PorS(PorS.Length)
                                    PorS(PorS.Length - 1) = Prefix(Counter).Title
                                End If
                            End If
                        End If

                    Next
                End If

                ' Counter is reused as a uniform random index into the candidates; Next excludes
                ' its upper bound, so 3 titles give 0, 1 or 2.
                Counter = NumGen.Next(0, PorS.Length)

                ItemList(ItemNo).ItName = PorS(Counter) & " " & ItemList(ItemNo).ItType
                ' Only the title is passed on, so FindItPrefix looks the entry up again by its
                ' first matching title to read the multiplier.
                AddPrefixInfo(ItemNo, PorS(Counter))
                ' A positive multiplier scales the price up. For example, multiplier 3 turns a
                ' value of 100 into 300, while a cursed -4 turns it into 25.
                Mult = Prefix(FindItPrefix(PorS(Counter))).Multiplier
                If Mult > 0 Then
                    ItemList(ItemNo).Value = ItemList(ItemNo).Value * Mult
                Else
                    ItemList(ItemNo).Value = ItemList(ItemNo).Value / -Mult
                End If

            ElseIf Num <= 833 Then
                'One suffix

                ReDim PorS(0)

                ' Same two-pass selection as the prefix branch, run over the Suffix table.
                For Counter = 0 To Suffix.Length - 1

                    If Suffix(Counter).qLvl >= iLvl / 2 And Suffix(Counter).qLvl <= iLvl And Suffix(Counter).Occurance.IndexOf(FindItType(ItemNo).ItemClass) > 0 Then
                        If AllowCursed Or Suffix(Counter).Multiplier > 0 Then
                            If PorS.Length = 1 And PorS(0) = "" Then
                                PorS(0) = Suffix(Counter).Title
                            Else
                                ReDim Preserve PorS(PorS.Length)
                                PorS(PorS.Length - 1) = Suffix(Counter).Title
                            End If
                        End If
                    End If

                Next

                If PorS.Length = 1 And PorS(0) = "" Then
                    For Counter = 0 To Suffix.Length - 1

                        If Suffix(Counter).qLvl <= iLvl And Suffix(Counter).Occurance.IndexOf(FindItType(ItemNo).ItemClass) > 0 Then
                            If AllowCursed Or Suffix(Counter).Multiplier > 0 Then
                                If PorS.Length = 1 And PorS(0) = "" Then
                                    PorS(0) = Suffix(Counter).Title
                                Else
                                    ReDim Preserve PorS(PorS.Length)
                                    PorS(PorS.Length - 1) = Suffix(Counter).Title
                                End If
                            End If
                        End If

                    Next
                End If

                Counter = NumGen.Next(0, PorS.Length)

                ' Suffix names follow the type, so type Sword with title Fire becomes "Sword of
                ' Fire".
                ItemList(ItemNo).ItName = ItemList(ItemNo).ItType & " of " & PorS(Counter)
                AddSuffixInfo(ItemNo, PorS(Counter))
                Mult = Suffix(FindItSuffix(PorS(Counter))).Multiplier
                ' Scaled the same way as the prefix case; neither single-affix branch puts a floor
                ' under Value.
                If Mult > 0 Then
                    ItemList(ItemNo).Value = ItemList(ItemNo).Value * Mult
                Else
                    ItemList(ItemNo).Value = ItemList(ItemNo).Value / -Mult
                End If
            Else
                'One prefix and one suffix

                ReDim PorS(0)

                For Counter = 0 To Prefix.Length - 1

                    ' Only this band check rounds its lower bound with CInt, which rounds halves
                    ' to even. For iLvl 5 it accepts qLvl 2, where the unrounded 2.5 used
                    ' elsewhere excludes it.
                    If Prefix(Counter).qLvl >= CInt(iLvl / 2) And Prefix(Counter).qLvl <= iLvl And Prefix(Counter).Occurance.IndexOf(FindItType(ItemNo).ItemClass) > 0 Then
                        If AllowCursed Or Prefix(Counter).Multiplier > 0 Then
                            If PorS.Length = 1 And PorS(0) = "" Then
                                PorS(0) = Prefix(Counter).Title
                            Else
                                ReDim Preserve PorS(PorS.Length)
                                PorS(PorS.Length - 1) = Prefix(Counter).Title
                            End If
                        End If
                    End If

                Next

                If PorS.Length = 1 And PorS(0) = "" Then
                    For Counter = 0 To Prefix.Length - 1

                        If Prefix(Counter).qLvl <= iLvl And Prefix(Counter).Occurance.IndexOf(FindItType(ItemNo).ItemClass) > 0 Then
                            If AllowCursed Or Prefix(Counter).Multiplier > 0 Then
                                If PorS.Length = 1 And PorS(0) = "" Then
                                    PorS(0) = Prefix(Counter).Title
                                Else
                                    ReDim Preserve PorS(PorS.Length)
                                    PorS(PorS.Length - 1) = Prefix(Counter).Title
                                End If
                            End If
                        End If

                    Next
                End If

                Counter = NumGen.Next(0, PorS.Length)

                ItemList(ItemNo).ItName = PorS(Counter) & " " & ItemList(ItemNo).ItType
                AddPrefixInfo(ItemNo, PorS(Counter))
                ' Mult keeps the prefix multiplier unapplied until the suffix is chosen, so Value
                ' is scaled once for both.
                Mult = Prefix(FindItPrefix(PorS(Counter))).Multiplier


                ' Resetting PorS to one empty slot restores the "no match yet" marker for the
                ' suffix passes; the prefix title is already stored in ItName.
                ReDim PorS(0)

                For Counter = 0 To Suffix.Length - 1

                    If Suffix(Counter).qLvl >= iLvl / 2 And Suffix(Counter).qLvl <= iLvl And Suffix(Counter).Occurance.IndexOf(FindItType(ItemNo).ItemClass) > 0 Then
                        If AllowCursed Or Suffix(Counter).Multiplier > 0 Then
                            If PorS.Length = 1 And PorS(0) = "" Then
                                PorS(0) = Suffix(Counter).Title
                            Else
                                ReDim Preserve PorS(PorS.Length)
                                PorS(PorS.Length - 1) = Suffix(Counter).Title
                            End If
                        End If
                    End If

                Next

                If PorS.Length = 1 And PorS(0) = "" Then
                    For Counter = 0 To Suffix.Length - 1

                        If Suffix(Counter).qLvl <= iLvl And Suffix(Counter).Occurance.IndexOf(FindItType(ItemNo).ItemClass) > 0 Then
                            If AllowCursed Or Suffix(Counter).Multiplier > 0 Then
                                If PorS.Length = 1 And PorS(0) = "" Then
                                    PorS(0) = Suffix(Counter).Title
                                Else
                                    ReDim Preserve PorS(PorS.Length)
                                    PorS(PorS.Length - 1) = Suffix(Counter).Title
                                End If
                            End If
                        End If

                    Next
                End If

                Counter = NumGen.Next(0, PorS.Length)

                ' ItName already holds "prefix type", so the result reads "prefix type of suffix".
                ItemList(ItemNo).ItName = ItemList(ItemNo).ItName & " of " & PorS(Counter)
                AddSuffixInfo(ItemNo, PorS(Counter))

                ' The two multipliers are added, not multiplied. Prefix 2 and suffix 3 scale the
                ' price by 5, not 6; a sum of 0 leaves it as it is.
                Mult = Mult + Suffix(FindItSuffix(PorS(Counter))).Multiplier
                If Mult > 0 Then
                    ItemList(ItemNo).Value = ItemList(ItemNo).Value * Mult
                ElseIf Mult < 0 Then
                    ' A negative sum divides, so prefix -1 and suffix -2 give -3, and a Value of
                    ' 90 becomes 30.
                    ItemList(ItemNo).Value = ItemList(ItemNo).Value / -Mult
                End If

                ' Only this combined branch clamps Value to at least 1 after division.
                If ItemList(ItemNo).Value < 1 Then ItemList(ItemNo).Value = 1
            End If
        End If

    End Sub

    ''' <summary>
    ''' Linear search for the first prefix whose Title equals the name exactly. If nothing matches,
    ''' the result keeps the function's default of 0, which is the same as a match at index 0.
    ''' </summary>
    Public Function FindItPrefix(ByVal PrefixName As String) As Short

        For Counter As Short = 0 To Prefix.Length - 1
            If Prefix(Counter).Title = PrefixName Then
                FindItPrefix = Counter
                Exit For
            End If
        Next

    End Function

    ''' <summary>
    ''' Same lookup over Suffix, with the same result of 0 when nothing matches.
    ''' </summary>
    Public Function FindItSuffix(ByVal SuffixName As String) As Short
        For Counter As Short = 0 To Suffix.Length - 1
            If Suffix(Counter).Title = SuffixName Then
                FindItSuffix = Counter
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns the index of the cleared record but does not write it to MagNo, so the caller must
    ''' store it for a later call to reuse the slot.
    ''' </summary>
    Public Function DefaultMagicItem(ByVal ItemNo As Short) As Short

        Dim Numb As Short
        ' MagNo 0 is read as "no record yet", so such an item gets a new slot instead of slot 0.
        If ItemList(ItemNo).MagNo = 0 Then
            'Find if there is a free item location
            If ItemAff.Length = 0 And ItemAff(0).ItemListLocation = 0 Then
                Numb = 0
            Else
                ' Appends one element: with 4 records, the new slot is index 4 and the array grows
                ' to 5.
                Numb = ItemAff.Length
                ReDim Preserve ItemAff(Numb)
            End If
        Else
            ' Reusing a record also restores Value to the base type's Value, undoing earlier
            ' multiplier scaling.
            Numb = ItemList(ItemNo).MagNo
            ItemList(ItemNo).Value = FindItType(ItemNo).Value
        End If
        ' Every bonus field is zeroed, so a reused slot keeps nothing from its earlier affixes.
        ItemAff(Numb).ItemListLocation = ItemNo
        ItemAff(Numb).IncMana = 0
        ItemAff(Numb).IncLife = 0
        ItemAff(Numb).IncStr = 0
        ItemAff(Numb).IncMag = 0
        ItemAff(Numb).IncDex = 0
        ItemAff(Numb).IncVit = 0
        ItemAff(Numb).IncSpellLvl = 0
        ItemAff(Numb).IncDamage = 0
        ItemAff(Numb).LessDmgTaken = 0
        ItemAff(Numb).PercentAC = 0
        ItemAff(Numb).PercentToHit = 0
        ItemAff(Numb).PercentDamage = 0
        ItemAff(Numb).PercentStealLife = 0
        ItemAff(Numb).PercentStealMana = 0
        ItemAff(Numb).PercentDurability = 0
        ItemAff(Numb).FireDam = 0
        ItemAff(Numb).FireRes = 0
        ItemAff(Numb).LightningDam = 0
        ItemAff(Numb).LightningRes = 0
        ItemAff(Numb).MagicRes = 0
        DefaultMagicItem = Numb
    End Function

    ''' <summary>
    ''' Works like DefaultMagicItem, but on TnItemAff and an ItemVar instead of an ItemList index.
    ''' It records the slot in IVar.MagNo and returns the updated ItemVar for the caller to keep.
    ''' </summary>
    Public Function TnDefaultMagicItem(ByVal IVar As ItemVar) As ItemVar
        Dim Numb As Short
        If IVar.MagNo = 0 Then
            'Find if there is a free item location
            If TnItemAff.Length = 0 And TnItemAff(0).ItemListLocation = 0 Then
                Numb = 0
            Else
                Numb = TnItemAff.Length
                ReDim Preserve TnItemAff(Numb)
            End If
        Else
            Numb = IVar.MagNo
            ' The base Value comes from TnFindItType, which takes the ItemVar, instead of the
            ' index-based FindItType.
            IVar.Value = TnFindItType(IVar).Value
        End If
        ' Unlike DefaultMagicItem, the record is tied to no ItemList slot, because
        ' ItemListLocation is set to 0.
        TnItemAff(Numb).ItemListLocation = 0
        TnItemAff(Numb).IncMana = 0
        TnItemAff(Numb).IncLife = 0
        TnItemAff(Numb).IncStr = 0
        TnItemAff(Numb).IncMag = 0
        TnItemAff(Numb).IncDex = 0
        TnItemAff(Numb).IncVit = 0
        TnItemAff(Numb).IncSpellLvl = 0
        TnItemAff(Numb).IncDamage = 0
        TnItemAff(Numb).LessDmgTaken = 0
        TnItemAff(Numb).PercentAC = 0
        TnItemAff(Numb).PercentToHit = 0
        TnItemAff(Numb).PercentDamage = 0
        TnItemAff(Numb).PercentStealLife = 0
        TnItemAff(Numb).PercentStealMana = 0
        TnItemAff(Numb).PercentDurability = 0
        TnItemAff(Numb).FireDam = 0
        TnItemAff(Numb).FireRes = 0
        TnItemAff(Numb).LightningDam = 0
        TnItemAff(Numb).LightningRes = 0
        TnItemAff(Numb).MagicRes = 0
        IVar.MagNo = Numb
        TnDefaultMagicItem = IVar
    End Function

End Module
