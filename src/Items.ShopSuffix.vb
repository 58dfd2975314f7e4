' Applies a named suffix to a shop item by looking up its suffix record and testing its Title
' against fixed groups of titles, each group tied to one stat. A matching group rolls a random
' number in the suffix's MinValue..MaxValue range, appends readable text such as "+3 Strength" to
' the item's Affects, and stores the same number in the TnItemAff entry picked by the item's
' MagNo. Each title appears in only one group, so at most one stat is set per call. The item's
' Value is then raised from the suffix's Min and Max, scaled by the roll, and the updated item is
' returned.
Partial Public Module Items
    Public Function TnAddSuffixInfo(ByVal IVar As ItemVar, ByVal SuffixName As String) As ItemVar
        ' Rolls come from the shared ItRnd generator, so every call advances the sequence used by
        ' other item code.
        Dim Ran As Random = ItRnd
        Dim Sufx As Short
        Dim Number As Short

        ' Every test below reads Suffix(Sufx), so this index decides which group, range and price
        ' data apply.
        Sufx = FindItSuffix(SuffixName)

        If (Suffix(Sufx).Title = "frailty" Or Suffix(Sufx).Title = "weakness" Or Suffix(Sufx).Title = "strength" Or _
            Suffix(Sufx).Title = "might" Or Suffix(Sufx).Title = "power" Or Suffix(Sufx).Title = "giants" Or _
            Suffix(Sufx).Title = "titans") Then

            ' Random.Next excludes its upper bound, so the +1 makes MaxValue reachable: with
            ' MinValue 1 and MaxValue 3 the roll is 1, 2 or 3.
            Number = Ran.Next(Suffix(Sufx).MinValue, Suffix(Sufx).MaxValue + 1)

            ' Positive rolls need an explicit "+", while negative rolls already format with "-",
            ' so -2 gives "-2 Strength"; a roll of zero takes the Else branch and shows "0
            ' Strength".
            If Number > 0 Then
                IVar.Affects = IVar.Affects & "+" & Number & " Strength"
            Else
                IVar.Affects = IVar.Affects & Number & " Strength"
            End If

            ' The roll goes into the affect entry indexed by MagNo, replacing whatever IncStr that
            ' entry held.
            TnItemAff(IVar.MagNo).IncStr = Number
        End If

        If (Suffix(Sufx).Title = "the fool" Or Suffix(Sufx).Title = "dyslexia" Or Suffix(Sufx).Title = "magic" Or _
            Suffix(Sufx).Title = "the mind" Or Suffix(Sufx).Title = "brilliance" Or Suffix(Sufx).Title = "sorcery" Or _
            Suffix(Sufx).Title = "wizardry") Then

            Number = Ran.Next(Suffix(Sufx).MinValue, Suffix(Sufx).MaxValue + 1)

            If Number > 0 Then
                IVar.Affects = IVar.Affects & "+" & Number & " Magic"
            Else
                IVar.Affects = IVar.Affects & Number & " Magic"
            End If

            TnItemAff(IVar.MagNo).IncMag = Number

        End If

        If (Suffix(Sufx).Title = "paralysis" Or Suffix(Sufx).Title = "atrophy" Or Suffix(Sufx).Title = "dexterity" Or _
            Suffix(Sufx).Title = "skill" Or Suffix(Sufx).Title = "accuracy" Or Suffix(Sufx).Title = "precision" Or _
            Suffix(Sufx).Title = "perfection") Then

            ' Same pattern as the groups above, with the roll feeding Dexterity.
            Number = Ran.Next(Suffix(Sufx).MinValue, Suffix(Sufx).MaxValue + 1)
            If Number > 0 Then
                IVar.Affects = IVar.Affects & "+" & Number & " Dexterity"
            Else
                IVar.Affects = IVar.Affects & Number & " Dexterity"
            End If

            TnItemAff(IVar.MagNo).IncDex = Number

        End If

        If (Suffix(Sufx).Title = "illness" Or Suffix(Sufx).Title = "disease" Or Suffix(Sufx).Title = "vitality" Or _
            Suffix(Sufx).Title = "zest" Or Suffix(Sufx).Title = "vim" Or Suffix(Sufx).Title = "vigor" Or _
            Suffix(Sufx).Title = "life") Then

            Number = Ran.Next(Suffix(Sufx).MinValue, Suffix(Sufx).MaxValue + 1)

            If Number > 0 Then
                IVar.Affects = IVar.Affects & "+" & Number & " Vitality"
            Else
                IVar.Affects = IVar.Affects & Number & " Vitality"
            End If

            TnItemAff(IVar.MagNo).IncVit = Number

        End If

        If (Suffix(Sufx).Title = "trouble" Or Suffix(Sufx).Title = "the pit" Or Suffix(Sufx).Title = "the sky" Or _
            Suffix(Sufx).Title = "the moon" Or Suffix(Sufx).Title = "the stars" Or Suffix(Sufx).Title = "the heavens" Or _
            Suffix(Sufx).Title = "the zodiac") Then

            Number = Ran.Next(Suffix(Sufx).MinValue, Suffix(Sufx).MaxValue + 1)

            If Number > 0 Then
                IVar.Affects = IVar.Affects & "+" & Number & " All Attributes"
            Else
                IVar.Affects = IVar.Affects & Number & " All Attributes"
            End If

            ' The all-attributes group writes one roll into all four stat fields, so a roll of 2
            ' gives +2 to each.
            TnItemAff(IVar.MagNo).IncStr = Number
            TnItemAff(IVar.MagNo).IncMag = Number
            TnItemAff(IVar.MagNo).IncDex = Number
            TnItemAff(IVar.MagNo).IncVit = Number

        End If

        If (Suffix(Sufx).Title = "the vulture" Or Suffix(Sufx).Title = "the jackal" Or _
            Suffix(Sufx).Title = "the fox" Or Suffix(Sufx).Title = "the jaguar" Or _
            Suffix(Sufx).Title = "the eagle" Or Suffix(Sufx).Title = "the wolf" Or _
            Suffix(Sufx).Title = "the tiger" Or Suffix(Sufx).Title = "the lion" Or _
            Suffix(Sufx).Title = "the mammoth" Or Suffix(Sufx).Title = "the whale") Then

            ' This group lists ten titles; all of them share the one MinValue..MaxValue roll from
            ' their own suffix record.
            Number = Ran.Next(Suffix(Sufx).MinValue, Suffix(Sufx).MaxValue + 1)

            If Number > 0 Then
                IVar.Affects = IVar.Affects & "+" & Number & " Life"
            Else
                IVar.Affects = IVar.Affects & Number & " Life"
            End If
            TnItemAff(IVar.MagNo).IncLife = Number

        End If

        If (Suffix(Sufx).Title = "quality" Or Suffix(Sufx).Title = "maiming" Or Suffix(Sufx).Title = "slaying" Or _
            Suffix(Sufx).Title = "gore" Or Suffix(Sufx).Title = "carnage" Or Suffix(Sufx).Title = "slaughter") Then

            Number = Ran.Next(Suffix(Sufx).MinValue, Suffix(Sufx).MaxValue + 1)

            If Number > 0 Then
                IVar.Affects = IVar.Affects & "+" & Number & " Damage Done"
            Else
                IVar.Affects = IVar.Affects & Number & " Damage Done"
            End If
            TnItemAff(IVar.MagNo).IncDamage = Number

        End If

        If (Suffix(Sufx).Title = "pain" Or Suffix(Sufx).Title = "tears" Or Suffix(Sufx).Title = "health" Or _
            Suffix(Sufx).Title = "protection" Or Suffix(Sufx).Title = "absorption" Or Suffix(Sufx).Title = "deflection" Or _
            Suffix(Sufx).Title = "osmosis") Then

            Number = Ran.Next(Suffix(Sufx).MinValue, Suffix(Sufx).MaxValue + 1)
            If Number > 0 Then
                ' The sign is flipped for display because a positive number means less damage
                ' taken: 3 shows as "-3 Damage Taken" and -2 as "+2 Damage Taken".
                IVar.Affects = IVar.Affects & "-" & Number & " Damage Taken"
            Else
                IVar.Affects = IVar.Affects & "+" & -Number & " Damage Taken"
            End If

            ' The raw roll is stored, not the displayed sign, so a positive LessDmgTaken is the
            ' reduction.
            TnItemAff(IVar.MagNo).LessDmgTaken = Number

        End If

        If (Suffix(Sufx).Title = "corruption") Then

            ' Unlike the other groups this replaces Affects instead of appending, and it does not
            ' roll, so Number stays 0 for the value calculation below.
            IVar.Affects = "-999 Mana"

        End If


        If (Suffix(Sufx).Title = "flame" Or Suffix(Sufx).Title = "fire" Or Suffix(Sufx).Title = "burning") Then

            Number = Ran.Next(Suffix(Sufx).MinValue, Suffix(Sufx).MaxValue + 1)
            ' These elemental groups have no sign branch and always prefix "+".
            IVar.Affects = IVar.Affects & "+" & Number & " Fire Damage"
            TnItemAff(IVar.MagNo).FireDam = Number

        End If

        If (Suffix(Sufx).Title = "shock" Or Suffix(Sufx).Title = "lightning" Or Suffix(Sufx).Title = "thunder") Then

            Number = Ran.Next(Suffix(Sufx).MinValue, Suffix(Sufx).MaxValue + 1)
            IVar.Affects = IVar.Affects & "+" & Number & " Lightning Damage"
            TnItemAff(IVar.MagNo).LightningDam = Number

        End If

        If (Suffix(Sufx).Title = "the leech" Or Suffix(Sufx).Title = "blood") Then

            Number = Ran.Next(Suffix(Sufx).MinValue, Suffix(Sufx).MaxValue + 1)
            ' The roll is read as a percentage, both in the text and in PercentStealLife.
            IVar.Affects = IVar.Affects & "+" & Number & "% Steal Life"
            TnItemAff(IVar.MagNo).PercentStealLife = Number

        End If

        If (Suffix(Sufx).Title = "the bat" Or Suffix(Sufx).Title = "vampires") Then

            Number = Ran.Next(Suffix(Sufx).MinValue, Suffix(Sufx).MaxValue + 1)
            IVar.Affects = IVar.Affects & "+" & Number & "% Steal Mana"
            TnItemAff(IVar.MagNo).PercentStealMana = Number

        End If

        If (Suffix(Sufx).Title = "fragility" Or Suffix(Sufx).Title = "brittleness" Or _
            Suffix(Sufx).Title = "sturdiness" Or Suffix(Sufx).Title = "craftsmanship" Or _
            Suffix(Sufx).Title = "structure" Or Suffix(Sufx).Title = "many" Or Suffix(Sufx).Title = "plenty" Or _
            Suffix(Sufx).Title = "the ages") Then

            Number = Ran.Next(Suffix(Sufx).MinValue, Suffix(Sufx).MaxValue + 1)
            If Number > 0 Then
                IVar.Affects = IVar.Affects & "+" & Number & "% Durability"
            Else
                IVar.Affects = IVar.Affects & Number & "% Durability"
            End If
            ' Durability is also percent-based; the text sign handling matches the stat groups.
            TnItemAff(IVar.MagNo).PercentDurability = Number

        End If

        'Finally Calc value for the item

        IVar.Value = IVar.Value + Suffix(Sufx).Min
        ' The price rises by Min plus a share of the Max−Min spread equal to Number/MaxValue,
        ' using floating division; with Min 100, Max 500, MaxValue 10 and a roll of 5 the item
        ' gains 100 + 0.5 × 400 = 300. When no group matched, Number is 0 and only Min is added.
        IVar.Value = IVar.Value + (Number / Suffix(Sufx).MaxValue) * (Suffix(Sufx).Max - Suffix(Sufx).Min)
        ' The updated item is returned, so callers should take the result rather than rely on the
        ' argument they passed in.
        Return IVar

    End Function

End Module
