Option Strict On
Option Explicit On 
Partial Public Module Items

#Region " Tn Add Item Affects "
    Public Function TnAddPrefixInfo(ByVal IVar As ItemVar, ByVal PrefixName As String) As ItemVar
        Dim GoodNo As Short = 0
        Dim RandItm As System.Random = ItRnd
        GoodNo = FindItPrefix(PrefixName)
        Dim LVar As Short = 0
        ' The entry LVar is rolled from, whose MaxValue scales the value at the end.
        Dim RollNo As Integer = GoodNo
        ' Titles are matched by exact string. A title found in no list leaves the stats and
        ' Affects untouched.
        If Prefix(GoodNo).Title = "hyena" Or Prefix(GoodNo).Title = "frog" Or Prefix(GoodNo).Title = "spider" Or Prefix(GoodNo).Title = "raven" _
            Or Prefix(GoodNo).Title = "snake" Or Prefix(GoodNo).Title = "serpent" Or Prefix(GoodNo).Title = "drake" Or Prefix(GoodNo).Title = "dragon" _
            Or Prefix(GoodNo).Title = "wyrm" Or Prefix(GoodNo).Title = "hydra" Then
            ' Random.Next excludes its upper bound, so the +1 lets MaxValue itself be rolled.
            ' Example: MinValue 1, MaxValue 10 gives 1 to 10. MinValue must not exceed MaxValue +
            ' 1, and the roll must fit a Short.
            LVar = CShort(RandItm.Next(Prefix(GoodNo).MinValue, Prefix(GoodNo).MaxValue + 1))
            If LVar > 0 Then
                IVar.Affects = "+" + CStr(LVar) + " Mana"
            Else
                IVar.Affects = CStr(LVar) + " Mana"
            End If
            ' IVar.MagNo must index an existing TnItemAff slot.
            TnItemAff(IVar.MagNo).IncMana = LVar

        End If
        If Prefix(GoodNo).Title = "vulnerable" Or Prefix(GoodNo).Title = "rusted" Or Prefix(GoodNo).Title = "fine" Or Prefix(GoodNo).Title = "strong" _
            Or Prefix(GoodNo).Title = "grand" Or Prefix(GoodNo).Title = "valiant" Or Prefix(GoodNo).Title = "glorious" Or Prefix(GoodNo).Title = "blessed" _
            Or Prefix(GoodNo).Title = "saintly" Or Prefix(GoodNo).Title = "awesome" Or Prefix(GoodNo).Title = "holy" Or Prefix(GoodNo).Title = "godly" Then
            LVar = CShort(RandItm.Next(Prefix(GoodNo).MinValue, Prefix(GoodNo).MaxValue + 1))
            If LVar > 0 Then
                IVar.Affects = "+" + CStr(LVar) + "% Armour Class"
            Else
                IVar.Affects = CStr(LVar) + "% Armour Class"
            End If
            TnItemAff(IVar.MagNo).PercentAC = LVar
        End If
        If Prefix(GoodNo).Title = "tin" Or Prefix(GoodNo).Title = "brass" Or Prefix(GoodNo).Title = "bronze" Or Prefix(GoodNo).Title = "iron" _
            Or Prefix(GoodNo).Title = "steel" Or Prefix(GoodNo).Title = "silver" Or Prefix(GoodNo).Title = "gold" Or Prefix(GoodNo).Title = "platinum" _
            Or Prefix(GoodNo).Title = "mithril" Or Prefix(GoodNo).Title = "meteoric" Or Prefix(GoodNo).Title = "weird" Or Prefix(GoodNo).Title = "strange" Then
            LVar = CShort(RandItm.Next(Prefix(GoodNo).MinValue, Prefix(GoodNo).MaxValue + 1))
            If LVar > 0 Then
                IVar.Affects = "+" + CStr(LVar) + "% To Hit"
            Else
                IVar.Affects = CStr(LVar) + "% To Hit"
            End If
            TnItemAff(IVar.MagNo).PercentToHit = LVar
        End If
        ' "fine." with the dot is a different title from the armour-class "fine" above, so each
        ' matches only its own list.
        If Prefix(GoodNo).Title = "clumsy" Or Prefix(GoodNo).Title = "dull" Or Prefix(GoodNo).Title = "sharp" Or Prefix(GoodNo).Title = "fine." _
            Or Prefix(GoodNo).Title = "Warrior's" Or Prefix(GoodNo).Title = "soldier's" Or Prefix(GoodNo).Title = "lord's" Or Prefix(GoodNo).Title = "knight's" _
            Or Prefix(GoodNo).Title = "master's" Or Prefix(GoodNo).Title = "champion's" Or Prefix(GoodNo).Title = "king's" Or Prefix(GoodNo).Title = "doppelganger's" Then
            LVar = CShort(RandItm.Next(Prefix(GoodNo).MinValue, Prefix(GoodNo).MaxValue + 1))
            If LVar > 0 Then
                IVar.Affects = "+" + CStr(LVar) + "% To Hit"
            Else
                IVar.Affects = CStr(LVar) + "% To Hit"
            End If
            TnItemAff(IVar.MagNo).PercentToHit = LVar

            ' The damage half has its own table entry, the prefix name with "d" appended, so its
            ' range is set apart from the to-hit range. That entry must exist for every title in
            ' this list.
            Dim tmpIntVar As Integer = FindItPrefix(PrefixName + "d")
            RollNo = tmpIntVar
            LVar = CShort(RandItm.Next(Prefix(tmpIntVar).MinValue, Prefix(tmpIntVar).MaxValue + 1))

            If LVar > 0 Then
                ' Affects is replaced here, so the item text shows the damage bonus while both
                ' stats are stored. LVar now holds the damage roll, and the value scaling below
                ' divides it by the "d" entry's MaxValue.
                IVar.Affects = "+" + CStr(LVar) + "% To Damage"
            Else
                IVar.Affects = CStr(LVar) + "% To Damage"
            End If
            TnItemAff(IVar.MagNo).PercentDamage = LVar
        End If
        If Prefix(GoodNo).Title = "useless" Or Prefix(GoodNo).Title = "bent" Or Prefix(GoodNo).Title = "weak" Or Prefix(GoodNo).Title = "jagged" Or Prefix(GoodNo).Title = "deadly" _
            Or Prefix(GoodNo).Title = "heavy" Or Prefix(GoodNo).Title = "vicious" Or Prefix(GoodNo).Title = "brutal" Or Prefix(GoodNo).Title = "massive" Or Prefix(GoodNo).Title = "savage" _
            Or Prefix(GoodNo).Title = "ruthless" Or Prefix(GoodNo).Title = "merciless" Or Prefix(GoodNo).Title = "decay" Or Prefix(GoodNo).Title = "crystalline" Then
            LVar = CShort(RandItm.Next(Prefix(GoodNo).MinValue, Prefix(GoodNo).MaxValue + 1))
            If LVar > 0 Then
                IVar.Affects = "+" + CStr(LVar) + "% To Damage"
            Else
                IVar.Affects = CStr(LVar) + "% To Damage"
            End If
            TnItemAff(IVar.MagNo).PercentDamage = LVar
        End If
        If Prefix(GoodNo).Title = "flaming" Then
            LVar = CShort(RandItm.Next(Prefix(GoodNo).MinValue, Prefix(GoodNo).MaxValue + 1))
            IVar.Affects = "+" + CStr(LVar) + " Fire Damage"
            TnItemAff(IVar.MagNo).FireDam = LVar
        End If
        If Prefix(GoodNo).Title = "lightning" Then
            LVar = CShort(RandItm.Next(Prefix(GoodNo).MinValue, Prefix(GoodNo).MaxValue + 1))
            IVar.Affects = "+" + CStr(LVar) + " Lightning Damage"
            TnItemAff(IVar.MagNo).LightningDam = LVar
        End If
        If Prefix(GoodNo).Title = "white" Or Prefix(GoodNo).Title = "pearl" Or Prefix(GoodNo).Title = "ivory" Or Prefix(GoodNo).Title = "crystal" _
            Or Prefix(GoodNo).Title = "diamond" Then
            LVar = CShort(RandItm.Next(Prefix(GoodNo).MinValue, Prefix(GoodNo).MaxValue + 1))
            If LVar > 0 Then
                IVar.Affects = "+" + CStr(LVar) + "% Resist Magic"
            Else
                IVar.Affects = CStr(LVar) + "% Resist Magic"
            End If
            ' CSByte throws if the roll is outside -128 to 127, so resistance and spell-level
            ' ranges must stay within that.
            TnItemAff(IVar.MagNo).MagicRes = CSByte(LVar)
        End If
        If Prefix(GoodNo).Title = "red" Or Prefix(GoodNo).Title = "crimson" Or Prefix(GoodNo).Title = "crimson" Or Prefix(GoodNo).Title = "garnet" Or Prefix(GoodNo).Title = "ruby" Then
            LVar = CShort(RandItm.Next(Prefix(GoodNo).MinValue, Prefix(GoodNo).MaxValue + 1))
            If LVar > 0 Then
                IVar.Affects = "+" + CStr(LVar) + "% Resist Fire"
            Else
                IVar.Affects = CStr(LVar) + "% Resist Fire"
            End If
            TnItemAff(IVar.MagNo).FireRes = CSByte(LVar)
        End If
        If Prefix(GoodNo).Title = "blue" Or Prefix(GoodNo).Title = "azure" Or Prefix(GoodNo).Title = "lapis" Or Prefix(GoodNo).Title = "cobalt" Or Prefix(GoodNo).Title = "sapphire" Then
            LVar = CShort(RandItm.Next(Prefix(GoodNo).MinValue, Prefix(GoodNo).MaxValue + 1))
            If LVar > 0 Then
                IVar.Affects = "+" + CStr(LVar) + "% Resist Lightning"
            Else
                IVar.Affects = CStr(LVar) + "% Resist Lightning"
            End If
            TnItemAff(IVar.MagNo).LightningRes = CSByte(LVar)
        End If
        If Prefix(GoodNo).Title = "topaz" Or Prefix(GoodNo).Title = "amber" Or Prefix(GoodNo).Title = "jade" Or Prefix(GoodNo).Title = "obsidian" Or Prefix(GoodNo).Title = "emerald" Then
            LVar = CShort(RandItm.Next(Prefix(GoodNo).MinValue, Prefix(GoodNo).MaxValue + 1))
            If LVar > 0 Then
                IVar.Affects = "+" + CStr(LVar) + "% Resist All"
            Else
                IVar.Affects = CStr(LVar) + "% Resist All"
            End If
            ' One roll is applied equally to all three resistances.
            TnItemAff(IVar.MagNo).FireRes = CSByte(LVar)
            TnItemAff(IVar.MagNo).LightningRes = CSByte(LVar)
            TnItemAff(IVar.MagNo).MagicRes = CSByte(LVar)
        End If
        If Prefix(GoodNo).Title = "angel's" Or Prefix(GoodNo).Title = "arch-angel's" Then
            LVar = CShort(RandItm.Next(Prefix(GoodNo).MinValue, Prefix(GoodNo).MaxValue + 1))
            IVar.Affects = "+" + CStr(LVar) + " Spell Levels"
            TnItemAff(IVar.MagNo).IncSpellLvl = CSByte(LVar)
        End If
        If Prefix(GoodNo).Title = "plentiful" Or Prefix(GoodNo).Title = "bountiful" Then
            LVar = CShort(RandItm.Next(Prefix(GoodNo).MinValue, Prefix(GoodNo).MaxValue + 1))
            ' Only the text is set here, but LVar still feeds the value scaling below.
            IVar.Affects = "+" + CStr(LVar) + " * Charges"
        End If

        ' The prefix's Min is always added, whatever the roll.
        IVar.Value = IVar.Value + Prefix(GoodNo).Min

        ' Raises the value by the rolled share of the prefix's price span. Example: Min 100, Max
        ' 500, MaxValue 10, roll 5 adds 100 at the line above, then 5/10 * 400 = 200 here. A
        ' negative roll lowers the value. If no title list matched, LVar is still 0 and only Min
        ' is added. A MaxValue of 0 makes the ratio infinite or NaN, and CInt then throws.
        IVar.Value = CInt(IVar.Value + ((CDbl(LVar) / CDbl(Prefix(RollNo).MaxValue)) * (Prefix(GoodNo).Max - Prefix(GoodNo).Min)))
        Return IVar
    End Function
#End Region
End Module
