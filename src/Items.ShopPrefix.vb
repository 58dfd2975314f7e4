' Turns a named shop prefix into a rolled magic affect on an item. The prefix is looked up in the
' Prefix table, and the group its Title belongs to decides which stat is rolled from the entry's
' MinValue..MaxValue range. The roll is stored twice: as display text in the item's Affects, and
' as a number in the TnItemAff entry chosen by the item's MagNo. The item's Value then rises by
' the prefix's Min price plus a share of its Max − Min price range, scaled by how high the roll
' landed. Random numbers come from the shared ItRnd generator.
Option Strict On
Option Explicit On 
Partial Public Module Items

#Region " Tn Add Item Affects "
    ''' <summary>
    ''' Returns IVar with Affects and Value updated, so callers must take the returned item. The
    ''' stat itself goes into TnItemAff, so IVar.MagNo must already point to that item's slot before
    ''' the call. A title in no group leaves LVar at 0, so Affects is untouched and Value gains only
    ''' the prefix's Min.
    ''' </summary>
    Public Function TnAddPrefixInfo(ByVal IVar As ItemVar, ByVal PrefixName As String) As ItemVar
        Dim Prex As Short = 0
        Dim RandItm As System.Random = ItRnd
        ' Prex indexes the Prefix table for the title checks, the roll range and the price range
        ' below.
        Prex = FindItPrefix(PrefixName)
        Dim LVar As Short = 0
        ' The entry LVar is rolled from, whose MaxValue scales the value at the end.
        Dim RollNo As Integer = Prex
        If Prefix(Prex).Title = "hyena" Or Prefix(Prex).Title = "frog" Or Prefix(Prex).Title = "spider" Or Prefix(Prex).Title = "raven" _
            Or Prefix(Prex).Title = "snake" Or Prefix(Prex).Title = "serpent" Or Prefix(Prex).Title = "drake" Or Prefix(Prex).Title = "dragon" _
            Or Prefix(Prex).Title = "wyrm" Or Prefix(Prex).Title = "hydra" Then
            ' Random.Next excludes its upper bound, hence MaxValue + 1. With MinValue -3 and
            ' MaxValue 5, the roll is any whole number from -3 to 5.
            LVar = CShort(RandItm.Next(Prefix(Prex).MinValue, Prefix(Prex).MaxValue + 1))
            ' Only positive rolls get a leading plus. CStr already writes the minus for negatives,
            ' and a roll of 0 reads as "0 Mana".
            If LVar > 0 Then
                IVar.Affects = "+" + CStr(LVar) + " Mana"
            Else
                IVar.Affects = CStr(LVar) + " Mana"
            End If
            ' The rolled stat is written into the shared TnItemAff entry rather than into IVar.
            TnItemAff(IVar.MagNo).IncMana = LVar

        End If
        If Prefix(Prex).Title = "vulnerable" Or Prefix(Prex).Title = "rusted" Or Prefix(Prex).Title = "fine" Or Prefix(Prex).Title = "strong" _
            Or Prefix(Prex).Title = "grand" Or Prefix(Prex).Title = "valiant" Or Prefix(Prex).Title = "glorious" Or Prefix(Prex).Title = "blessed" _
            Or Prefix(Prex).Title = "saintly" Or Prefix(Prex).Title = "awesome" Or Prefix(Prex).Title = "holy" Or Prefix(Prex).Title = "godly" Then
            LVar = CShort(RandItm.Next(Prefix(Prex).MinValue, Prefix(Prex).MaxValue + 1))
            If LVar > 0 Then
                IVar.Affects = "+" + CStr(LVar) + "% Armour Class"
            Else
                IVar.Affects = CStr(LVar) + "% Armour Class"
            End If
            TnItemAff(IVar.MagNo).PercentAC = LVar
        End If
        If Prefix(Prex).Title = "tin" Or Prefix(Prex).Title = "brass" Or Prefix(Prex).Title = "bronze" Or Prefix(Prex).Title = "iron" _
            Or Prefix(Prex).Title = "steel" Or Prefix(Prex).Title = "silver" Or Prefix(Prex).Title = "gold" Or Prefix(Prex).Title = "platinum" _
            Or Prefix(Prex).Title = "mithril" Or Prefix(Prex).Title = "meteoric" Or Prefix(Prex).Title = "weird" Or Prefix(Prex).Title = "strange" Then
            LVar = CShort(RandItm.Next(Prefix(Prex).MinValue, Prefix(Prex).MaxValue + 1))
            If LVar > 0 Then
                IVar.Affects = "+" + CStr(LVar) + "% To Hit"
            Else
                IVar.Affects = CStr(LVar) + "% To Hit"
            End If
            TnItemAff(IVar.MagNo).PercentToHit = LVar
        End If
        If Prefix(Prex).Title = "clumsy" Or Prefix(Prex).Title = "dull" Or Prefix(Prex).Title = "sharp" Or Prefix(Prex).Title = "fine." _
            Or Prefix(Prex).Title = "Warrior's" Or Prefix(Prex).Title = "soldier's" Or Prefix(Prex).Title = "lord's" Or Prefix(Prex).Title = "knight's" _
            Or Prefix(Prex).Title = "master's" Or Prefix(Prex).Title = "champion's" Or Prefix(Prex).Title = "king's" Or Prefix(Prex).Title = "doppelganger's" Then
            LVar = CShort(RandItm.Next(Prefix(Prex).MinValue, Prefix(Prex).MaxValue + 1))
            If LVar > 0 Then
                IVar.Affects = "+" + CStr(LVar) + "% To Hit"
            Else
                IVar.Affects = CStr(LVar) + "% To Hit"
            End If
            TnItemAff(IVar.MagNo).PercentToHit = LVar

            ' The damage range is read from a second table entry whose name is PrefixName with "d"
            ' appended, so "sharp" uses "sharpd". The price range at the end still comes from
            ' Prex.
            Dim DmgPrex As Integer = FindItPrefix(PrefixName + "d")
            RollNo = DmgPrex
            LVar = CShort(RandItm.Next(Prefix(DmgPrex).MinValue, Prefix(DmgPrex).MaxValue + 1))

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
        If Prefix(Prex).Title = "useless" Or Prefix(Prex).Title = "bent" Or Prefix(Prex).Title = "weak" Or Prefix(Prex).Title = "jagged" Or Prefix(Prex).Title = "deadly" _
            Or Prefix(Prex).Title = "heavy" Or Prefix(Prex).Title = "vicious" Or Prefix(Prex).Title = "brutal" Or Prefix(Prex).Title = "massive" Or Prefix(Prex).Title = "savage" _
            Or Prefix(Prex).Title = "ruthless" Or Prefix(Prex).Title = "merciless" Or Prefix(Prex).Title = "decay" Or Prefix(Prex).Title = "crystalline" Then
            LVar = CShort(RandItm.Next(Prefix(Prex).MinValue, Prefix(Prex).MaxValue + 1))
            If LVar > 0 Then
                IVar.Affects = "+" + CStr(LVar) + "% To Damage"
            Else
                IVar.Affects = CStr(LVar) + "% To Damage"
            End If
            TnItemAff(IVar.MagNo).PercentDamage = LVar
        End If
        If Prefix(Prex).Title = "flaming" Then
            LVar = CShort(RandItm.Next(Prefix(Prex).MinValue, Prefix(Prex).MaxValue + 1))
            IVar.Affects = "+" + CStr(LVar) + " Fire Damage"
            TnItemAff(IVar.MagNo).FireDam = LVar
        End If
        If Prefix(Prex).Title = "lightning" Then
            LVar = CShort(RandItm.Next(Prefix(Prex).MinValue, Prefix(Prex).MaxValue + 1))
            IVar.Affects = "+" + CStr(LVar) + " Lightning Damage"
            TnItemAff(IVar.MagNo).LightningDam = LVar
        End If
        If Prefix(Prex).Title = "white" Or Prefix(Prex).Title = "pearl" Or Prefix(Prex).Title = "ivory" Or Prefix(Prex).Title = "crystal" _
            Or Prefix(Prex).Title = "diamond" Then
            LVar = CShort(RandItm.Next(Prefix(Prex).MinValue, Prefix(Prex).MaxValue + 1))
            If LVar > 0 Then
                IVar.Affects = "+" + CStr(LVar) + "% Resist Magic"
            Else
                IVar.Affects = CStr(LVar) + "% Resist Magic"
            End If
            ' CSByte accepts only -128 to 127 and throws OverflowException outside that span, so
            ' resist rolls must stay within it.
            TnItemAff(IVar.MagNo).MagicRes = CSByte(LVar)
        End If
        If Prefix(Prex).Title = "red" Or Prefix(Prex).Title = "crimson" Or Prefix(Prex).Title = "crimson" Or Prefix(Prex).Title = "garnet" Or Prefix(Prex).Title = "ruby" Then
            LVar = CShort(RandItm.Next(Prefix(Prex).MinValue, Prefix(Prex).MaxValue + 1))
            If LVar > 0 Then
                IVar.Affects = "+" + CStr(LVar) + "% Resist Fire"
            Else
                IVar.Affects = CStr(LVar) + "% Resist Fire"
            End If
            TnItemAff(IVar.MagNo).FireRes = CSByte(LVar)
        End If
        If Prefix(Prex).Title = "blue" Or Prefix(Prex).Title = "azure" Or Prefix(Prex).Title = "lapis" Or Prefix(Prex).Title = "cobalt" Or Prefix(Prex).Title = "sapphire" Then
            LVar = CShort(RandItm.Next(Prefix(Prex).MinValue, Prefix(Prex).MaxValue + 1))
            If LVar > 0 Then
                IVar.Affects = "+" + CStr(LVar) + "% Resist Lightning"
            Else
                IVar.Affects = CStr(LVar) + "% Resist Lightning"
            End If
            TnItemAff(IVar.MagNo).LightningRes = CSByte(LVar)
        End If
        If Prefix(Prex).Title = "topaz" Or Prefix(Prex).Title = "amber" Or Prefix(Prex).Title = "jade" Or Prefix(Prex).Title = "obsidian" Or Prefix(Prex).Title = "emerald" Then
            LVar = CShort(RandItm.Next(Prefix(Prex).MinValue, Prefix(Prex).MaxValue + 1))
            If LVar > 0 Then
                IVar.Affects = "+" + CStr(LVar) + "% Resist All"
            Else
                IVar.Affects = CStr(LVar) + "% Resist All"
            End If
            ' One roll is applied to all three resists, so "+10% Resist All" sets fire, lightning
            ' and magic resistance to 10 each.
            TnItemAff(IVar.MagNo).FireRes = CSByte(LVar)
            TnItemAff(IVar.MagNo).LightningRes = CSByte(LVar)
            TnItemAff(IVar.MagNo).MagicRes = CSByte(LVar)
        End If
        If Prefix(Prex).Title = "angel's" Or Prefix(Prex).Title = "arch-angel's" Then
            LVar = CShort(RandItm.Next(Prefix(Prex).MinValue, Prefix(Prex).MaxValue + 1))
            IVar.Affects = "+" + CStr(LVar) + " Spell Levels"
            TnItemAff(IVar.MagNo).IncSpellLvl = CSByte(LVar)
        End If
        If Prefix(Prex).Title = "plentiful" Or Prefix(Prex).Title = "bountiful" Then
            LVar = CShort(RandItm.Next(Prefix(Prex).MinValue, Prefix(Prex).MaxValue + 1))
            ' Only the text is set for charge prefixes; no TnItemAff field receives the roll,
            ' though the roll still scales the value below.
            IVar.Affects = "+" + CStr(LVar) + " * Charges"
        End If

        ' Every prefix adds its Min price, even when no title group matched.
        IVar.Value = IVar.Value + Prefix(Prex).Min

        ' Adds the share of the price range (Max − Min) that matches how far the roll reached
        ' toward MaxValue. Take Value 50, Min 100, Max 300, MaxValue 10 and a roll of 5: the step
        ' above gives 150, and this adds 0.5 × 200 for 250. A negative roll subtracts, and CInt
        ' rounds halves to the nearest even number.
        IVar.Value = CInt(IVar.Value + ((CDbl(LVar) / CDbl(Prefix(RollNo).MaxValue)) * (Prefix(Prex).Max - Prefix(Prex).Min)))
        Return IVar
    End Function
#End Region
End Module
