' Applies a named suffix to an item held in the shared item tables. The suffix record is found by
' name, and its Title decides which stat group it joins. A value is rolled from the suffix's
' MinValue to MaxValue range, then stored twice: as readable text appended to the item's Affects
' string, and as a number in the ItemAff entry picked by the item's MagNo. Last, the item's Value
' is raised by an amount scaled by how high the roll landed. The ItemAff slot for MagNo must
' already exist, because each group writes into it.
Option Strict Off
Option Explicit On

Partial Public Module Items

	Sub AddSuffixInfo(ByVal ItemNo As Short, ByVal SuffixName As String)
		' Uses the module-wide ItRnd generator, so every roll here advances the same sequence that
		' other item code draws from.
		Dim RndItem As System.Random = ItRnd
		Dim Sufx As Short
		' Extra starts at 0. It stays 0 when no group below matches, or for corruption, which
		' draws nothing, and the value step at the end then reads that 0.
		Dim Extra As Short
		
		' Sufx indexes the Suffix table. Every check below compares its Title against fixed
		' strings, so a title in no group adds no text or stats, only the base value at the end.
		Sufx = FindItSuffix(SuffixName)
		
		If Suffix(Sufx).Title = "frailty" Or Suffix(Sufx).Title = "weakness" Or Suffix(Sufx).Title = "strength" Or Suffix(Sufx).Title = "might" Or Suffix(Sufx).Title = "power" Or Suffix(Sufx).Title = "giants" Or Suffix(Sufx).Title = "titans" Then
			' Random.Next excludes its upper bound, hence the + 1 so MaxValue itself can be
			' rolled: MinValue -3 with MaxValue 5 gives one of -3 to 5. Option Strict Off lets the
			' Integer result narrow into the Short.
			Extra = RndItem.Next(Suffix(Sufx).MinValue, Suffix(Sufx).MaxValue + 1)
			' A negative number already prints its own minus sign, so only positives get an
			' explicit plus. A roll of 0 shows as "0 Strength".
			If Extra > 0 Then
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & Extra & " Strength"
			Else
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & Extra & " Strength"
			End If
			' Assignment replaces any IncStr already in this slot, unlike the all-attributes group
			' below, which adds to it.
			ItemAff(ItemList(ItemNo).MagNo).IncStr = Extra
		End If
		
		If Suffix(Sufx).Title = "the fool" Or Suffix(Sufx).Title = "dyslexia" Or Suffix(Sufx).Title = "magic" Or Suffix(Sufx).Title = "the mind" Or Suffix(Sufx).Title = "brilliance" Or Suffix(Sufx).Title = "sorcery" Or Suffix(Sufx).Title = "wizardry" Then
			Extra = RndItem.Next(Suffix(Sufx).MinValue, Suffix(Sufx).MaxValue + 1)
			If Extra > 0 Then
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & Extra & " Magic"
			Else
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & Extra & " Magic"
			End If
			ItemAff(ItemList(ItemNo).MagNo).IncMag = Extra
		End If
		
		If Suffix(Sufx).Title = "paralysis" Or Suffix(Sufx).Title = "atrophy" Or Suffix(Sufx).Title = "dexterity" Or Suffix(Sufx).Title = "skill" Or Suffix(Sufx).Title = "accuracy" Or Suffix(Sufx).Title = "precision" Or Suffix(Sufx).Title = "perfection" Then
			Extra = RndItem.Next(Suffix(Sufx).MinValue, Suffix(Sufx).MaxValue + 1)
			If Extra > 0 Then
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & Extra & " Dexterity"
			Else
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & Extra & " Dexterity"
			End If
			ItemAff(ItemList(ItemNo).MagNo).IncDex = Extra
		End If
		
		If Suffix(Sufx).Title = "illness" Or Suffix(Sufx).Title = "disease" Or Suffix(Sufx).Title = "vitality" Or Suffix(Sufx).Title = "zest" Or Suffix(Sufx).Title = "vim" Or Suffix(Sufx).Title = "vigor" Or Suffix(Sufx).Title = "life" Then
			Extra = RndItem.Next(Suffix(Sufx).MinValue, Suffix(Sufx).MaxValue + 1)
			If Extra > 0 Then
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & Extra & " Vitality"
			Else
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & Extra & " Vitality"
			End If
			ItemAff(ItemList(ItemNo).MagNo).IncVit = Extra
		End If
		
		If Suffix(Sufx).Title = "trouble" Or Suffix(Sufx).Title = "the pit" Or Suffix(Sufx).Title = "the sky" Or Suffix(Sufx).Title = "the moon" Or Suffix(Sufx).Title = "the stars" Or Suffix(Sufx).Title = "the heavens" Or Suffix(Sufx).Title = "the zodiac" Then
			Extra = RndItem.Next(Suffix(Sufx).MinValue, Suffix(Sufx).MaxValue + 1)
			If Extra > 0 Then
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & Extra & " All Attributes"
			Else
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & Extra & " All Attributes"
			End If
			' These four lines add to the current values rather than replace them, so a bonus
			' already stored in this slot stacks: +2 on an IncStr of 3 leaves 5.
			ItemAff(ItemList(ItemNo).MagNo).IncStr = ItemAff(ItemList(ItemNo).MagNo).IncStr + Extra
			ItemAff(ItemList(ItemNo).MagNo).IncMag = ItemAff(ItemList(ItemNo).MagNo).IncMag + Extra
			ItemAff(ItemList(ItemNo).MagNo).IncDex = ItemAff(ItemList(ItemNo).MagNo).IncDex + Extra
			ItemAff(ItemList(ItemNo).MagNo).IncVit = ItemAff(ItemList(ItemNo).MagNo).IncVit + Extra
		End If
		
		If Suffix(Sufx).Title = "the vulture" Or Suffix(Sufx).Title = "the jackal" Or Suffix(Sufx).Title = "the fox" Or Suffix(Sufx).Title = "the jaguar" Or Suffix(Sufx).Title = "the eagle" Or Suffix(Sufx).Title = "the wolf" Or Suffix(Sufx).Title = "the tiger" Or Suffix(Sufx).Title = "the lion" Or Suffix(Sufx).Title = "the mammoth" Or Suffix(Sufx).Title = "the whale" Then
			Extra = RndItem.Next(Suffix(Sufx).MinValue, Suffix(Sufx).MaxValue + 1)
			If Extra > 0 Then
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & Extra & " Life"
			Else
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & Extra & " Life"
			End If
			ItemAff(ItemList(ItemNo).MagNo).IncLife = Extra
		End If
		
		If Suffix(Sufx).Title = "quality" Or Suffix(Sufx).Title = "maiming" Or Suffix(Sufx).Title = "slaying" Or Suffix(Sufx).Title = "gore" Or Suffix(Sufx).Title = "carnage" Or Suffix(Sufx).Title = "slaughter" Then
			Extra = RndItem.Next(Suffix(Sufx).MinValue, Suffix(Sufx).MaxValue + 1)
			If Extra > 0 Then
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & Extra & " Damage Done"
			Else
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & Extra & " Damage Done"
			End If
			ItemAff(ItemList(ItemNo).MagNo).IncDamage = Extra
		End If
		
		If Suffix(Sufx).Title = "pain" Or Suffix(Sufx).Title = "tears" Or Suffix(Sufx).Title = "health" Or Suffix(Sufx).Title = "protection" Or Suffix(Sufx).Title = "absorption" Or Suffix(Sufx).Title = "deflection" Or Suffix(Sufx).Title = "osmosis" Then
			Extra = RndItem.Next(Suffix(Sufx).MinValue, Suffix(Sufx).MaxValue + 1)
			If Extra > 0 Then
				' The sign is flipped for display because a positive LessDmgTaken means less
				' damage taken. Extra 4 reads "-4 Damage Taken" and Extra -4 reads "+4 Damage
				' Taken".
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "-" & Extra & " Damage Taken"
			Else
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & -Extra & " Damage Taken"
			End If
			ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = Extra
		End If
		
		If Suffix(Sufx).Title = "corruption" Then
			' Only text is added here. No roll happens and no ItemAff field changes.
			ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "-999 Mana"
		End If
		
		If Suffix(Sufx).Title = "flame" Or Suffix(Sufx).Title = "fire" Or Suffix(Sufx).Title = "burning" Then
			Extra = RndItem.Next(Suffix(Sufx).MinValue, Suffix(Sufx).MaxValue + 1)
			' The fire, lightning and steal groups always write a plus with no sign check, unlike
			' the stat groups above.
			ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & Extra & " Fire Damage"
			ItemAff(ItemList(ItemNo).MagNo).FireDam = Extra
		End If
		
		If Suffix(Sufx).Title = "shock" Or Suffix(Sufx).Title = "lightning" Or Suffix(Sufx).Title = "thunder" Then
			Extra = RndItem.Next(Suffix(Sufx).MinValue, Suffix(Sufx).MaxValue + 1)
			ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & Extra & " Lightning Damage"
			ItemAff(ItemList(ItemNo).MagNo).LightningDam = Extra
		End If
		
		If Suffix(Sufx).Title = "the leech" Or Suffix(Sufx).Title = "blood" Then
			Extra = RndItem.Next(Suffix(Sufx).MinValue, Suffix(Sufx).MaxValue + 1)
			ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & Extra & "% Steal Life"
			ItemAff(ItemList(ItemNo).MagNo).PercentStealLife = Extra
		End If
		
		If Suffix(Sufx).Title = "the bat" Or Suffix(Sufx).Title = "vampires" Then
			Extra = RndItem.Next(Suffix(Sufx).MinValue, Suffix(Sufx).MaxValue + 1)
			ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & Extra & "% Steal Mana"
			ItemAff(ItemList(ItemNo).MagNo).PercentStealMana = Extra
		End If
		
		If Suffix(Sufx).Title = "fragility" Or Suffix(Sufx).Title = "brittleness" Or Suffix(Sufx).Title = "sturdiness" Or Suffix(Sufx).Title = "craftsmanship" Or Suffix(Sufx).Title = "structure" Or Suffix(Sufx).Title = "many" Or Suffix(Sufx).Title = "plenty" Or Suffix(Sufx).Title = "the ages" Then
			Extra = RndItem.Next(Suffix(Sufx).MinValue, Suffix(Sufx).MaxValue + 1)
			If Extra > 0 Then
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & Extra & "% Durability"
			Else
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & Extra & "% Durability"
			End If
			' Stored as the rolled percentage itself; the durability change it causes is applied
			' by code that reads this field.
			ItemAff(ItemList(ItemNo).MagNo).PercentDurability = Extra
		End If
		
		
		' Each call adds the suffix's Min to the item's Value, whether or not a group matched.
		ItemList(ItemNo).Value = ItemList(ItemNo).Value + Suffix(Sufx).Min
		' The rest of the price scales with the roll, because "/" is floating-point division. With
		' Min 100, Max 500, MaxValue 10 and Extra 5, this line adds 0.5 * 400 = 200, for 300 in
		' total. A negative roll makes this term negative, pulling the total below Min.
		ItemList(ItemNo).Value = ItemList(ItemNo).Value + (Extra / Suffix(Sufx).MaxValue) * (Suffix(Sufx).Max - Suffix(Sufx).Min)
	End Sub
End Module
