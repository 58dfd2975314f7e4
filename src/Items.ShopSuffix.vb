Partial Public Module Items
    ''' <summary>
    ''' Rolls one bonus for the named suffix, appends its text to Affects, stores it in TnItemAff at
    ''' IVar.MagNo and raises Value. Titles are compared exactly, so a title in no list below adds
    ''' no text and no stat.
    ''' </summary>
    Public Function TnAddSuffixInfo(ByVal IVar As ItemVar, ByVal SuffixName As String) As ItemVar
        Dim y As Random = ItRnd
        Dim Count As Short
        Dim Number As Short

        Count = FindItSuffix(SuffixName)

        If (Suffix(Count).Title = "frailty" Or Suffix(Count).Title = "weakness" Or Suffix(Count).Title = "strength" Or _
            Suffix(Count).Title = "might" Or Suffix(Count).Title = "power" Or Suffix(Count).Title = "giants" Or _
            Suffix(Count).Title = "titans") Then

            ' Random.Next excludes its upper bound, hence the +1. With MinValue 1 and MaxValue 5
            ' the roll is 1 to 5 inclusive.
            Number = y.Next(Suffix(Count).MinValue, Suffix(Count).MaxValue + 1)

            ' Only positive rolls get an explicit "+"; a negative number already carries its "-"
            ' when concatenated, and zero prints as "0".
            If Number > 0 Then
                IVar.Affects = IVar.Affects & "+" & Number & " Strength"
            Else
                IVar.Affects = IVar.Affects & Number & " Strength"
            End If

            ' This assigns rather than adds, so it replaces any strength value already recorded
            ' for this MagNo.
            TnItemAff(IVar.MagNo).IncStr = Number
        End If

        If (Suffix(Count).Title = "the fool" Or Suffix(Count).Title = "dyslexia" Or Suffix(Count).Title = "magic" Or _
            Suffix(Count).Title = "the mind" Or Suffix(Count).Title = "brilliance" Or Suffix(Count).Title = "sorcery" Or _
            Suffix(Count).Title = "wizardry") Then

            Number = y.Next(Suffix(Count).MinValue, Suffix(Count).MaxValue + 1)

            If Number > 0 Then
                IVar.Affects = IVar.Affects & "+" & Number & " Magic"
            Else
                IVar.Affects = IVar.Affects & Number & " Magic"
            End If

            TnItemAff(IVar.MagNo).IncMag = Number

        End If

        If (Suffix(Count).Title = "paralysis" Or Suffix(Count).Title = "atrophy" Or Suffix(Count).Title = "dexterity" Or _
            Suffix(Count).Title = "skill" Or Suffix(Count).Title = "accuracy" Or Suffix(Count).Title = "precision" Or _
            Suffix(Count).Title = "perfection") Then

            Number = y.Next(Suffix(Count).MinValue, Suffix(Count).MaxValue + 1)
            If Number > 0 Then
                IVar.Affects = IVar.Affects & "+" & Number & " Dexterity"
            Else
                IVar.Affects = IVar.Affects & Number & " Dexterity"
            End If

            TnItemAff(IVar.MagNo).IncDex = Number

        End If

        If (Suffix(Count).Title = "illness" Or Suffix(Count).Title = "disease" Or Suffix(Count).Title = "vitality" Or _
            Suffix(Count).Title = "zest" Or Suffix(Count).Title = "vim" Or Suffix(Count).Title = "vigor" Or _
            Suffix(Count).Title = "life") Then

            Number = y.Next(Suffix(Count).MinValue, Suffix(Count).MaxValue + 1)

            If Number > 0 Then
                IVar.Affects = IVar.Affects & "+" & Number & " Vitality"
            Else
                IVar.Affects = IVar.Affects & Number & " Vitality"
            End If

            TnItemAff(IVar.MagNo).IncVit = Number

        End If

        If (Suffix(Count).Title = "trouble" Or Suffix(Count).Title = "the pit" Or Suffix(Count).Title = "the sky" Or _
            Suffix(Count).Title = "the moon" Or Suffix(Count).Title = "the stars" Or Suffix(Count).Title = "the heavens" Or _
            Suffix(Count).Title = "the zodiac") Then

            Number = y.Next(Suffix(Count).MinValue, Suffix(Count).MaxValue + 1)

            If Number > 0 Then
                IVar.Affects = IVar.Affects & "+" & Number & " All Attributes"
            Else
                IVar.Affects = IVar.Affects & Number & " All Attributes"
            End If

            ' One roll is applied equally to all four attributes.
            TnItemAff(IVar.MagNo).IncStr = Number
            TnItemAff(IVar.MagNo).IncMag = Number
            TnItemAff(IVar.MagNo).IncDex = Number
            TnItemAff(IVar.MagNo).IncVit = Number

        End If

        If (Suffix(Count).Title = "the vulture" Or Suffix(Count).Title = "the jackal" Or _
            Suffix(Count).Title = "the fox" Or Suffix(Count).Title = "the jaguar" Or _
            Suffix(Count).Title = "the eagle" Or Suffix(Count).Title = "the wolf" Or _
            Suffix(Count).Title = "the tiger" Or Suffix(Count).Title = "the lion" Or _
            Suffix(Count).Title = "the mammoth" Or Suffix(Count).Title = "the whale") Then

            Number = y.Next(Suffix(Count).MinValue, Suffix(Count).MaxValue + 1)

            If Number > 0 Then
                IVar.Affects = IVar.Affects & "+" & Number & " Life"
            Else
                IVar.Affects = IVar.Affects & Number & " Life"
            End If
            TnItemAff(IVar.MagNo).IncLife = Number

        End If

        If (Suffix(Count).Title = "quality" Or Suffix(Count).Title = "maiming" Or Suffix(Count).Title = "slaying" Or _
            Suffix(Count).Title = "gore" Or Suffix(Count).Title = "carnage" Or Suffix(Count).Title = "slaughter") Then

            Number = y.Next(Suffix(Count).MinValue, Suffix(Count).MaxValue + 1)

            If Number > 0 Then
                IVar.Affects = IVar.Affects & "+" & Number & " Damage Done"
            Else
                IVar.Affects = IVar.Affects & Number & " Damage Done"
            End If
            TnItemAff(IVar.MagNo).IncDamage = Number

        End If

        If (Suffix(Count).Title = "pain" Or Suffix(Count).Title = "tears" Or Suffix(Count).Title = "health" Or _
            Suffix(Count).Title = "protection" Or Suffix(Count).Title = "absorption" Or Suffix(Count).Title = "deflection" Or _
            Suffix(Count).Title = "osmosis") Then

            Number = y.Next(Suffix(Count).MinValue, Suffix(Count).MaxValue + 1)
            ' A positive roll reduces damage taken, so it is shown with "-"; a negative roll is
            ' shown as "+" with its magnitude.
            If Number > 0 Then
                IVar.Affects = IVar.Affects & "-" & Number & " Damage Taken"
            Else
                IVar.Affects = IVar.Affects & "+" & -Number & " Damage Taken"
            End If

            TnItemAff(IVar.MagNo).LessDmgTaken = Number

        End If

        If (Suffix(Count).Title = "corruption") Then

            ' This replaces Affects instead of appending to it, so earlier text is discarded. No
            ' roll happens, so Number stays 0 and the value step below adds only Min.
            IVar.Affects = "-999 Mana"

        End If


        If (Suffix(Count).Title = "flame" Or Suffix(Count).Title = "fire" Or Suffix(Count).Title = "burning") Then

            Number = y.Next(Suffix(Count).MinValue, Suffix(Count).MaxValue + 1)
            IVar.Affects = IVar.Affects & "+" & Number & " Fire Damage"
            TnItemAff(IVar.MagNo).FireDam = Number

        End If

        If (Suffix(Count).Title = "shock" Or Suffix(Count).Title = "lightning" Or Suffix(Count).Title = "thunder") Then

            Number = y.Next(Suffix(Count).MinValue, Suffix(Count).MaxValue + 1)
            IVar.Affects = IVar.Affects & "+" & Number & " Lightning Damage"
            TnItemAff(IVar.MagNo).LightningDam = Number

        End If

        If (Suffix(Count).Title = "the leech" Or Suffix(Count).Title = "blood") Then

            Number = y.Next(Suffix(Count).MinValue, Suffix(Count).MaxValue + 1)
            IVar.Affects = IVar.Affects & "+" & Number & "% Steal Life"
            TnItemAff(IVar.MagNo).PercentStealLife = Number

        End If

        If (Suffix(Count).Title = "the bat" Or Suffix(Count).Title = "vampires") Then

            Number = y.Next(Suffix(Count).MinValue, Suffix(Count).MaxValue + 1)
            IVar.Affects = IVar.Affects & "+" & Number & "% Steal Mana"
            TnItemAff(IVar.MagNo).PercentStealMana = Number

        End If

        If (Suffix(Count).Title = "fragility" Or Suffix(Count).Title = "brittleness" Or _
            Suffix(Count).Title = "sturdiness" Or Suffix(Count).Title = "craftsmanship" Or _
            Suffix(Count).Title = "structure" Or Suffix(Count).Title = "many" Or Suffix(Count).Title = "plenty" Or _
            Suffix(Count).Title = "the ages") Then

            Number = y.Next(Suffix(Count).MinValue, Suffix(Count).MaxValue + 1)
            If Number > 0 Then
                IVar.Affects = IVar.Affects & "+" & Number & "% Durability"
            Else
                IVar.Affects = IVar.Affects & Number & "% Durability"
            End If
            TnItemAff(IVar.MagNo).PercentDurability = Number

        End If

        'Finally Calc value for the item

        IVar.Value = IVar.Value + Suffix(Count).Min
        ' Value scales with how close the roll is to MaxValue, and "/" here is floating-point
        ' division. With Min 100, Max 500, MaxValue 10 and a roll of 5, Value rises by 100 + (5 /
        ' 10) * 400 = 300. A negative roll lowers the total below Min, and an unmatched title
        ' leaves Number at 0.
        IVar.Value = IVar.Value + (Number / Suffix(Count).MaxValue) * (Suffix(Count).Max - Suffix(Count).Min)
        Return IVar

    End Function

End Module
