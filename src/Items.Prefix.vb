' Rolls a magic prefix's bonus onto an item and records it in three places: the item's Affects
' text, the matching stat field of the ItemAff entry picked by the item's MagNo, and the item's
' Value. The prefix entry is looked up by name, and its Title chooses which stat group applies.
' The roll is drawn uniformly from that entry's MinValue..MaxValue range. The roll and the entry's
' Min and Max then add a price share to Value. Two-part weapon prefixes also look up a companion
' entry named with a trailing "d" for a second roll.
Partial Public Module Items

    ''' <summary>
    ''' The title groups are separate If blocks, so each matching block writes Affects and one or
    ''' more ItemAff fields in turn. ItemNo must index ItemList, and that item's MagNo must already
    ''' index ItemAff.
    ''' </summary>
    Public Sub AddPrefixInfo(ByVal ItemNo As Short, ByVal PrefixName As String)

        ' Draws come from the shared ItRnd generator, so each call advances the same sequence used
        ' elsewhere.
        Dim Rnd As Random = ItRnd
        Dim Prex As Short
        Prex = FindItPrefix(PrefixName)
        ' r is still 0 if no title group below matches. Then only the entry's Min is added to
        ' Value.
        Dim r As Short
        ' The entry r is rolled from, whose MaxValue scales the price at the end.
        Dim RollNo As Integer = Prex
        If Prefix(Prex).Title = "hyena" Or Prefix(Prex).Title = "frog" Or Prefix(Prex).Title = "spider" Or Prefix(Prex).Title = "raven" Or Prefix(Prex).Title = "snake" Or Prefix(Prex).Title = "serpent" Or Prefix(Prex).Title = "drake" Or Prefix(Prex).Title = "dragon" Or Prefix(Prex).Title = "wyrm" Or Prefix(Prex).Title = "hydra" Then
            ' Random.Next excludes its upper bound, so the +1 makes MaxValue itself reachable. For
            ' example, MinValue 2 and MaxValue 5 give results from 2 to 5.
            r = Rnd.Next(Prefix(Prex).MinValue, Prefix(Prex).MaxValue + 1)
            ' Positive rolls get an explicit "+". A negative r already prints its own minus sign,
            ' and zero prints as "0 Mana".
            If r > 0 Then
                ItemList(ItemNo).Affects = "+" & r & " Mana"
            Else
                ItemList(ItemNo).Affects = r & " Mana"
            End If
            ItemAff(ItemList(ItemNo).MagNo).IncMana = r
        End If
        If Prefix(Prex).Title = "vulnerable" Or Prefix(Prex).Title = "rusted" Or Prefix(Prex).Title = "fine" Or Prefix(Prex).Title = "strong" Or Prefix(Prex).Title = "grand" Or Prefix(Prex).Title = "valiant" Or Prefix(Prex).Title = "glorious" Or Prefix(Prex).Title = "blessed" Or Prefix(Prex).Title = "saintly" Or Prefix(Prex).Title = "awesome" Or Prefix(Prex).Title = "holy" Or Prefix(Prex).Title = "godly" Then
            r = Rnd.Next(Prefix(Prex).MinValue, Prefix(Prex).MaxValue + 1)
            If r > 0 Then
                ItemList(ItemNo).Affects = "+" & r & "% Armour Class"
            Else
                ItemList(ItemNo).Affects = r & "% Armour Class"
            End If
            ItemAff(ItemList(ItemNo).MagNo).PercentAC = r
        End If
        If Prefix(Prex).Title = "tin" Or Prefix(Prex).Title = "brass" Or Prefix(Prex).Title = "bronze" Or Prefix(Prex).Title = "iron" Or Prefix(Prex).Title = "steel" Or Prefix(Prex).Title = "silver" Or Prefix(Prex).Title = "gold" Or Prefix(Prex).Title = "platinum" Or Prefix(Prex).Title = "mithril" Or Prefix(Prex).Title = "meteoric" Or Prefix(Prex).Title = "weird" Or Prefix(Prex).Title = "strange" Then
            r = Rnd.Next(Prefix(Prex).MinValue, Prefix(Prex).MaxValue + 1)
            If r > 0 Then
                ItemList(ItemNo).Affects = "+" & r & "% To Hit"
            Else
                ItemList(ItemNo).Affects = r & "% To Hit"
            End If
            ItemAff(ItemList(ItemNo).MagNo).PercentToHit = r
        End If
        ' These titles get two rolls: a to-hit roll from this entry, then a damage roll from a
        ' companion entry.
        If Prefix(Prex).Title = "clumsy" Or Prefix(Prex).Title = "dull" Or Prefix(Prex).Title = "sharp" Or Prefix(Prex).Title = "fine." Or Prefix(Prex).Title = "Warrior's" Or Prefix(Prex).Title = "soldier's" Or Prefix(Prex).Title = "lord's" Or Prefix(Prex).Title = "knight's" Or Prefix(Prex).Title = "master's" Or Prefix(Prex).Title = "champion's" Or Prefix(Prex).Title = "king's" Or Prefix(Prex).Title = "doppelganger's" Then
            r = Rnd.Next(Prefix(Prex).MinValue, Prefix(Prex).MaxValue + 1)
            If r > 0 Then
                ItemList(ItemNo).Affects = "+" & r & "% To Hit"
            Else
                ItemList(ItemNo).Affects = r & "% To Hit"
            End If
            ItemAff(ItemList(ItemNo).MagNo).PercentToHit = r
            Dim DmgPrex As Integer
            ' The companion is found by appending "d" to the name passed in, not to Title. Its
            ' MinValue..MaxValue range sets the damage bonus.
            DmgPrex = FindItPrefix(PrefixName & "d")
            RollNo = DmgPrex
            ' Reusing r here replaces the to-hit roll. The price below therefore uses the damage
            ' roll.
            r = Rnd.Next(Prefix(DmgPrex).MinValue, Prefix(DmgPrex).MaxValue + 1)
            If r > 0 Then
                ' This assignment replaces the to-hit text written just above, so Affects shows
                ' only the damage part. PercentToHit keeps its rolled value.
                ItemList(ItemNo).Affects = "+" & r & "% Dmg"
            Else
                ItemList(ItemNo).Affects = r & "% Dmg"
            End If
            ItemAff(ItemList(ItemNo).MagNo).PercentDamage = r
        End If
        If Prefix(Prex).Title = "useless" Or Prefix(Prex).Title = "bent" Or Prefix(Prex).Title = "weak" Or Prefix(Prex).Title = "jagged" Or Prefix(Prex).Title = "deadly" Or Prefix(Prex).Title = "heavy" Or Prefix(Prex).Title = "vicious" Or Prefix(Prex).Title = "brutal" Or Prefix(Prex).Title = "massive" Or Prefix(Prex).Title = "savage" Or Prefix(Prex).Title = "ruthless" Or Prefix(Prex).Title = "merciless" Or Prefix(Prex).Title = "decay" Or Prefix(Prex).Title = "crystalline" Then
            r = Rnd.Next(Prefix(Prex).MinValue, Prefix(Prex).MaxValue + 1)
            If r > 0 Then
                ItemList(ItemNo).Affects = "+" & r & "% Dmg"
            Else
                ItemList(ItemNo).Affects = r & "% Dmg"
            End If
            ItemAff(ItemList(ItemNo).MagNo).PercentDamage = r
        End If
        If Prefix(Prex).Title = "flaming" Then
            r = Rnd.Next(Prefix(Prex).MinValue, Prefix(Prex).MaxValue + 1)
            ' The text here is always written with a leading "+", with no sign check.
            ItemList(ItemNo).Affects = "+" & r & " Fire Dmg"
            ItemAff(ItemList(ItemNo).MagNo).FireDam = r
        End If
        If Prefix(Prex).Title = "lightning" Then
            r = Rnd.Next(Prefix(Prex).MinValue, Prefix(Prex).MaxValue + 1)
            ItemList(ItemNo).Affects = "+" & r & " Lightning Dmg"
            ItemAff(ItemList(ItemNo).MagNo).LightningDam = r
        End If
        If Prefix(Prex).Title = "white" Or Prefix(Prex).Title = "pearl" Or Prefix(Prex).Title = "ivory" Or Prefix(Prex).Title = "crystal" Or Prefix(Prex).Title = "diamond" Then
            r = Rnd.Next(Prefix(Prex).MinValue, Prefix(Prex).MaxValue + 1)
            If r > 0 Then
                ItemList(ItemNo).Affects = "+" & r & "% Magic Res"
            Else
                ItemList(ItemNo).Affects = r & "% Magic Res"
            End If
            ItemAff(ItemList(ItemNo).MagNo).MagicRes = r
        End If
        If Prefix(Prex).Title = "red" Or Prefix(Prex).Title = "crimson" Or Prefix(Prex).Title = "crimson" Or Prefix(Prex).Title = "garnet" Or Prefix(Prex).Title = "ruby" Then
            r = Rnd.Next(Prefix(Prex).MinValue, Prefix(Prex).MaxValue + 1)
            If r > 0 Then
                ItemList(ItemNo).Affects = "+" & r & "% Fire Res"
            Else
                ItemList(ItemNo).Affects = r & "% Fire Res"
            End If
            ItemAff(ItemList(ItemNo).MagNo).FireRes = r
        End If
        If Prefix(Prex).Title = "blue" Or Prefix(Prex).Title = "azure" Or Prefix(Prex).Title = "lapis" Or Prefix(Prex).Title = "cobalt" Or Prefix(Prex).Title = "sapphire" Then
            r = Rnd.Next(Prefix(Prex).MinValue, Prefix(Prex).MaxValue + 1)
            If r > 0 Then
                ItemList(ItemNo).Affects = "+" & r & "% Lightning Res"
            Else
                ItemList(ItemNo).Affects = r & "% Lightning Res"
            End If
            ItemAff(ItemList(ItemNo).MagNo).LightningRes = r
        End If
        ' One roll applies the same value to fire, lightning and magic resistance.
        If Prefix(Prex).Title = "topaz" Or Prefix(Prex).Title = "amber" Or Prefix(Prex).Title = "jade" Or Prefix(Prex).Title = "obsidian" Or Prefix(Prex).Title = "emerald" Then
            r = Rnd.Next(Prefix(Prex).MinValue, Prefix(Prex).MaxValue + 1)
            If r > 0 Then
                ItemList(ItemNo).Affects = "+" & r & "% Resist All"
            Else
                ItemList(ItemNo).Affects = r & "% All Res"
            End If
            ItemAff(ItemList(ItemNo).MagNo).FireRes = r
            ItemAff(ItemList(ItemNo).MagNo).LightningRes = r
            ItemAff(ItemList(ItemNo).MagNo).MagicRes = r
        End If
        If Prefix(Prex).Title = "angel's" Or Prefix(Prex).Title = "arch-angel's" Then
            r = Rnd.Next(Prefix(Prex).MinValue, Prefix(Prex).MaxValue + 1)
            ItemList(ItemNo).Affects = "+" & r & " Spell Levels"
            ItemAff(ItemList(ItemNo).MagNo).IncSpellLvl = r
        End If
        ' Only the Affects text is set for this group; no ItemAff field is written. r still feeds
        ' the price.
        If Prefix(Prex).Title = "plentiful" Or Prefix(Prex).Title = "bountiful" Then
            r = Rnd.Next(Prefix(Prex).MinValue, Prefix(Prex).MaxValue + 1)
            ItemList(ItemNo).Affects = "+" & r & " * Charges"
        End If
        ' Every prefix adds at least its Min to the price, before the share from the roll.
        ItemList(ItemNo).Value = ItemList(ItemNo).Value + Prefix(Prex).Min
        ' The roll's fraction of MaxValue scales the Min-to-Max span. For example, r 6 of MaxValue
        ' 10 with Min 100 and Max 300 adds 0.6 × 200 = 120, so the total added is 220. A negative
        ' r lowers the total below Min.
        ItemList(ItemNo).Value = ItemList(ItemNo).Value + (r / Prefix(RollNo).MaxValue) * (Prefix(Prex).Max - Prefix(Prex).Min)
    End Sub

End Module
