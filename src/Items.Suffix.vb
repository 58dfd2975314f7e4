Option Strict Off
Option Explicit On

Partial Public Module Items

	''' <summary>
	''' Rolls this suffix's bonus, appends its text to Affects, stores it in the item's ItemAff
	''' entry and raises Value. ItemList(ItemNo).MagNo must already index ItemAff. The title tests
	''' below are exact string compares, so each suffix title must match these spellings and case.
	''' </summary>
	Sub AddSuffixInfo(ByVal ItemNo As Short, ByVal SuffixName As String)
		Dim RndItem As System.Random = ItRnd
		Dim Now As Short
		Dim Extra As Short
		
		' The extra parentheses pass a copy of SuffixName, so FindItSuffix cannot change the
		' caller's variable.
		Now = FindItSuffix((SuffixName))
		
		If Suffix(Now).Title = "frailty" Or Suffix(Now).Title = "weakness" Or Suffix(Now).Title = "strength" Or Suffix(Now).Title = "might" Or Suffix(Now).Title = "power" Or Suffix(Now).Title = "giants" Or Suffix(Now).Title = "titans" Then
			' Random.Next excludes its upper bound, so the +1 makes MaxValue reachable: MinValue 1
			' and MaxValue 5 roll 1 to 5.
			Extra = RndItem.Next(Suffix(Now).MinValue, Suffix(Now).MaxValue + 1)
			If Extra > 0 Then
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & Extra & " Strength"
			Else
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & Extra & " Strength"
			End If
			' This assignment replaces any IncStr already on this entry, while the all-attributes
			' branch adds to it.
			ItemAff(ItemList(ItemNo).MagNo).IncStr = Extra
		End If
		
		If Suffix(Now).Title = "the fool" Or Suffix(Now).Title = "dyslexia" Or Suffix(Now).Title = "magic" Or Suffix(Now).Title = "the mind" Or Suffix(Now).Title = "brilliance" Or Suffix(Now).Title = "sorcery" Or Suffix(Now).Title = "wizardry" Then
			Extra = RndItem.Next(Suffix(Now).MinValue, Suffix(Now).MaxValue + 1)
			If Extra > 0 Then
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & Extra & " Magic"
			Else
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & Extra & " Magic"
			End If
			ItemAff(ItemList(ItemNo).MagNo).IncMag = Extra
		End If
		
		If Suffix(Now).Title = "paralysis" Or Suffix(Now).Title = "atrophy" Or Suffix(Now).Title = "dexterity" Or Suffix(Now).Title = "skill" Or Suffix(Now).Title = "accuracy" Or Suffix(Now).Title = "precision" Or Suffix(Now).Title = "perfection" Then
			Extra = RndItem.Next(Suffix(Now).MinValue, Suffix(Now).MaxValue + 1)
			If Extra > 0 Then
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & Extra & " Dexterity"
			Else
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & Extra & " Dexterity"
			End If
			ItemAff(ItemList(ItemNo).MagNo).IncDex = Extra
		End If
		
		If Suffix(Now).Title = "illness" Or Suffix(Now).Title = "disease" Or Suffix(Now).Title = "vitality" Or Suffix(Now).Title = "zest" Or Suffix(Now).Title = "vim" Or Suffix(Now).Title = "vigor" Or Suffix(Now).Title = "life" Then
			Extra = RndItem.Next(Suffix(Now).MinValue, Suffix(Now).MaxValue + 1)
			If Extra > 0 Then
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & Extra & " Vitality"
			Else
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & Extra & " Vitality"
			End If
			ItemAff(ItemList(ItemNo).MagNo).IncVit = Extra
		End If
		
		If Suffix(Now).Title = "trouble" Or Suffix(Now).Title = "the pit" Or Suffix(Now).Title = "the sky" Or Suffix(Now).Title = "the moon" Or Suffix(Now).Title = "the stars" Or Suffix(Now).Title = "the heavens" Or Suffix(Now).Title = "the zodiac" Then
			Extra = RndItem.Next(Suffix(Now).MinValue, Suffix(Now).MaxValue + 1)
			If Extra > 0 Then
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & Extra & " All Attributes"
			Else
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & Extra & " All Attributes"
			End If
			' All four stats are increased rather than assigned, so values set earlier on this
			' entry are kept.
			ItemAff(ItemList(ItemNo).MagNo).IncStr = ItemAff(ItemList(ItemNo).MagNo).IncStr + Extra
			ItemAff(ItemList(ItemNo).MagNo).IncMag = ItemAff(ItemList(ItemNo).MagNo).IncMag + Extra
			ItemAff(ItemList(ItemNo).MagNo).IncDex = ItemAff(ItemList(ItemNo).MagNo).IncDex + Extra
			ItemAff(ItemList(ItemNo).MagNo).IncVit = ItemAff(ItemList(ItemNo).MagNo).IncVit + Extra
		End If
		
		If Suffix(Now).Title = "the vulture" Or Suffix(Now).Title = "the jackal" Or Suffix(Now).Title = "the fox" Or Suffix(Now).Title = "the jaguar" Or Suffix(Now).Title = "the eagle" Or Suffix(Now).Title = "the wolf" Or Suffix(Now).Title = "the tiger" Or Suffix(Now).Title = "the lion" Or Suffix(Now).Title = "the mammoth" Or Suffix(Now).Title = "the whale" Then
			Extra = RndItem.Next(Suffix(Now).MinValue, Suffix(Now).MaxValue + 1)
			If Extra > 0 Then
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & Extra & " Life"
			Else
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & Extra & " Life"
			End If
			ItemAff(ItemList(ItemNo).MagNo).IncLife = Extra
		End If
		
		If Suffix(Now).Title = "quality" Or Suffix(Now).Title = "maiming" Or Suffix(Now).Title = "slaying" Or Suffix(Now).Title = "gore" Or Suffix(Now).Title = "carnage" Or Suffix(Now).Title = "slaughter" Then
			Extra = RndItem.Next(Suffix(Now).MinValue, Suffix(Now).MaxValue + 1)
			If Extra > 0 Then
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & Extra & " Damage Done"
			Else
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & Extra & " Damage Done"
			End If
			ItemAff(ItemList(ItemNo).MagNo).IncDamage = Extra
		End If
		
		If Suffix(Now).Title = "pain" Or Suffix(Now).Title = "tears" Or Suffix(Now).Title = "health" Or Suffix(Now).Title = "protection" Or Suffix(Now).Title = "absorption" Or Suffix(Now).Title = "deflection" Or Suffix(Now).Title = "osmosis" Then
			Extra = RndItem.Next(Suffix(Now).MinValue, Suffix(Now).MaxValue + 1)
			' A positive Extra reduces damage taken, so it is shown with a minus sign and stored
			' as LessDmgTaken.
			If Extra > 0 Then
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "-" & Extra & " Damage Taken"
			Else
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & -Extra & " Damage Taken"
			End If
			ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = Extra
		End If
		
		' No bonus is rolled here, so Extra keeps its default of 0 and only Min is added to the
		' price.
		If Suffix(Now).Title = "corruption" Then
			ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "-999 Mana"
		End If
		
		If Suffix(Now).Title = "flame" Or Suffix(Now).Title = "fire" Or Suffix(Now).Title = "burning" Then
			Extra = RndItem.Next(Suffix(Now).MinValue, Suffix(Now).MaxValue + 1)
			' Fire, lightning and steal bonuses always get a "+" prefix, whatever the sign of the
			' roll.
			ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & Extra & " Fire Damage"
			ItemAff(ItemList(ItemNo).MagNo).FireDam = Extra
		End If
		
		If Suffix(Now).Title = "shock" Or Suffix(Now).Title = "lightning" Or Suffix(Now).Title = "thunder" Then
			Extra = RndItem.Next(Suffix(Now).MinValue, Suffix(Now).MaxValue + 1)
			ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & Extra & " Lightning Damage"
			ItemAff(ItemList(ItemNo).MagNo).LightningDam = Extra
		End If
		
		If Suffix(Now).Title = "the leech" Or Suffix(Now).Title = "blood" Then
			Extra = RndItem.Next(Suffix(Now).MinValue, Suffix(Now).MaxValue + 1)
			ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & Extra & "% Steal Life"
			ItemAff(ItemList(ItemNo).MagNo).PercentStealLife = Extra
		End If
		
		If Suffix(Now).Title = "the bat" Or Suffix(Now).Title = "vampires" Then
			Extra = RndItem.Next(Suffix(Now).MinValue, Suffix(Now).MaxValue + 1)
			ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & Extra & "% Steal Mana"
			ItemAff(ItemList(ItemNo).MagNo).PercentStealMana = Extra
		End If
		
		If Suffix(Now).Title = "fragility" Or Suffix(Now).Title = "brittleness" Or Suffix(Now).Title = "sturdiness" Or Suffix(Now).Title = "craftsmanship" Or Suffix(Now).Title = "structure" Or Suffix(Now).Title = "many" Or Suffix(Now).Title = "plenty" Or Suffix(Now).Title = "the ages" Then
			Extra = RndItem.Next(Suffix(Now).MinValue, Suffix(Now).MaxValue + 1)
			If Extra > 0 Then
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & Extra & "% Durability"
			Else
				ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & Extra & "% Durability"
			End If
			ItemAff(ItemList(ItemNo).MagNo).PercentDurability = Extra
		End If
		
		
		' The price gets the suffix's Min plus a share of (Max - Min) equal to Extra / MaxValue.
		' With Min 100, Max 500, Extra 3 and MaxValue 6, that is 100 + 0.5 * 400 = 300. A negative
		' Extra lowers the price below Min.
		ItemList(ItemNo).Value = ItemList(ItemNo).Value + Suffix(Now).Min
		ItemList(ItemNo).Value = ItemList(ItemNo).Value + (Extra / Suffix(Now).MaxValue) * (Suffix(Now).Max - Suffix(Now).Min)
	End Sub
End Module
