Partial Public Module Items
    ''' <summary>
    ''' Makes the item in slot ItemNo a unique. With no ItType it picks a random unique whose qlvl
    ''' is at most iLvl. Otherwise it uses ItType as given, with no level check and no check that
    ''' the name is in Unique. It then writes that unique's fixed bonuses and its description into
    ''' the item.
    ''' </summary>
    Public Sub GetItUnique(ByVal ItemNo As Short, ByVal iLvl As Byte, Optional ByVal ItType As String = "")
        ' Pick is the index drawn into IList, and it is set only when no ItType is given. On the
        ' other branch it stays 0 and is never read. Random.Next returns an Integer that is
        ' narrowed into this Short. IList gets at most one entry per Unique entry, and the Short
        ' loop counter below already needs fewer than 32768 of those, so the drawn index always
        ' fits.
        Dim Pick As Short
        ' RndNo and ItRnd name the same generator object, because Random is a reference type.
        ' Every roll in this method advances ItRnd's shared sequence: the list pick, plus any roll
        ' inside the cases below. A case that rolls therefore changes the numbers that later users
        ' of ItRnd receive, and a case with no roll leaves them as they were. IList stays Nothing
        ' unless the random branch runs, and that branch sizes it with ReDim before any read.
        Dim RndNo As Random = ItRnd, IList As String()

        ' IF IT IS NOT SPECIFIED WHICH ITEM TO GENERATE THEN...
        If ItType = "" Then
            ' CREATE A LIST WITH ALL POSSIBLE ITEMS OF THE UNIQUES
            ReDim IList(0)
            ' The Short counter means Unique must hold fewer than 32768 entries, or the loop
            ' overflows.
            For IC As Short = 0 To Unique.Length - 1
                ' The bound is inclusive: a unique with qlvl equal to iLvl qualifies. Every
                ' qualifying entry is added, so an ItType listed twice in Unique is twice as
                ' likely to be picked.
                If Unique(IC).qlvl <= iLvl Then
                    ' The list starts as one unset slot, which compares equal to "" in Visual
                    ' Basic. The first match fills that slot instead of growing the array, so the
                    ' list never begins with an empty entry. "And" evaluates both sides, which is
                    ' harmless here because index 0 always exists.
                    If IList.Length = 1 And IList(0) = "" Then
                        ' A worked example with iLvl 5 and Unique holding A (qlvl 3), B (qlvl 9)
                        ' and C (qlvl 1). A fills slot 0 here. B fails the level test. C takes the
                        ' Else branch, which gives the two-entry list {A, C}. The pick below then
                        ' draws 0 or 1 with equal chance, so A and C are each chosen half the
                        ' time.
                        IList(0) = Unique(IC).ItType
                    Else
                        ' Grows the list by exactly one slot per match, keeping earlier entries.
                        ' The new last index is the one just added.
                        ReDim Preserve IList(IList.Length)
                        ' Each ReDim Preserve allocates a new array and copies the existing
                        ' entries into it. Building the list therefore copies earlier entries
                        ' again on every later match. With n matches that comes to about n squared
                        ' over two copies in total.
                        IList(IList.Length - 1) = Unique(IC).ItType
                    End If
                End If
            Next
            ' RANDOMLY CHOOSE ONE OF THE ITEMS FROM THE LIST
            Pick = RndNo.Next(0, IList.Length)
            ' If no unique qualifies, the list still holds its single unset slot. Next(0, 1)
            ' returns 0, so that unset value becomes ItType. In that case no case below matches,
            ' and the name becomes just " (U)".
            ItemList(ItemNo).ItType = IList(Pick)
        Else

            ' IF ONE WAS SPECIFIED, THEN GENERATE THAT ONE
            ItemList(ItemNo).ItType = ItType
        End If

        ' NOW THAT WE HAVE THE ITEM NAME, GENERATE THE STATS
        LoadItemDefaults(ItemNo)
        ' This line, and everything written below it, comes after LoadItemDefaults. That way these
        ' are the values left on the item. Moving the defaults call below them would let it
        ' overwrite the name, Count and bonuses.
        ItemList(ItemNo).ItName = ItemList(ItemNo).ItType & " (U)"
        ' Count is 0 for every unique except the few cases below that set it. A case must set
        ' Count itself if it needs another value.
        ItemList(ItemNo).Count = 0


        ' Each case writes only the fields it names into ItemAff at this item's MagNo. Every other
        ' field keeps whatever that slot already held, so MagNo must already point at this item's
        ' slot. Labels must match the ItType strings in Unique exactly, including spelling and
        ' apostrophes. A name with no matching case gets the defaults, the " (U)" name and Count
        ' 0, with no bonuses set here. In the Affects texts, "All Attributes" stands for IncStr,
        ' IncMag, IncDex and IncVit set together, and "All Res" for FireRes, LightningRes and
        ' MagicRes; a new case should set the whole group.
        Select Case ItemList(ItemNo).ItType
            ' Arkaine's Valor writes two fields. "Fastest Hit Rec" appears only in the text, and
            ' no ItemAff field is set for it here. The stored LessDmgTaken of +3 is what the text
            ' shows as "-3 Dmg Taken".
            Case "Arkaine's Valor"
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 10
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 3
                ' Affects is plain display text built from a literal. Nothing in this method reads
                ' it back. Editing a number in the text does not change the bonus stored in
                ' ItemAff, and editing a stored bonus does not update the text.
                ItemList(ItemNo).Affects = "+10 Vit -3 Dmg Taken Fastest Hit Rec"
            ' Demonspike Coat writes one attribute, one resistance and LessDmgTaken. LightningRes
            ' and MagicRes are left alone, so they keep whatever this ItemAff slot already held.
            Case "Demonspike Coat"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 10
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 50
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 6
                ItemList(ItemNo).Affects = "+10 Str +50 Fire Res -6 Dmg Taken"
            ' For The Gladiator's Bane, the four attribute writes make up the "All Attributes"
            ' group in its text, each at -3. Leaving out any one of them would make the stored
            ' values disagree with the "-3 All Attributes" shown.
            Case "The Gladiator's Bane"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -3
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -3
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -3
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -3
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 2
                ItemList(ItemNo).Affects = "-3 All Attributes -2 Dmg Taken"
            ' Leather of Aut mixes signs within one item. Str and Dex rise by 5 while Mag drops by
            ' 5. Vit is not written.
            Case "Leather of Aut"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 5
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -5
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 5
                ItemList(ItemNo).Affects = "+5 Str -5 Mag +5 Dex"
            ' For Naj's Light Plate, the three resistance writes at 20 form the "+20 All Res" of
            ' the text. IncSpellLvl is raised by one level.
            Case "Naj's Light Plate"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 5
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 20
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 20
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 20
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 20
                ItemAff(ItemList(ItemNo).MagNo).IncSpellLvl = 1
                ItemList(ItemNo).Affects = "+5 Mag +20 Mana +20 All Res +1 Spell Lvl"
            ' The Nightscape text also lists "Fastest Hit Rec" and "Reduced Light Radius". The
            ' writes below cover only Dex and the three resistances.
            Case "Nightscape"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 3
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 20
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 20
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 20
                ItemList(ItemNo).Affects = "+3 Dex +20 All Res Fastest Hit Rec Reduced Light Radius"
            ' The Rainbow Cloak writes eight fields, all fixed. It sets the four attributes to 1,
            ' the three resistances to 10, and Life to 5. This matches the grouped "All
            ' Attributes" and "All Res" wording of its text.
            Case "The Rainbow Cloak"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 1
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 1
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 1
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 1
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 5
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 10
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 10
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 10
                ItemList(ItemNo).Affects = "+1 All Attributes +5 Life +10 All Res"
            ' Scavenger Carapace raises a single resistance, LightningRes, rather than the full
            ' group. It pairs that with a LessDmgTaken of 15.
            Case "Scavenger Carapace"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 5
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 25
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 15
                ItemList(ItemNo).Affects = "+5 Dex +25 Lightning Res -15 Dmg Taken"
            ' Sparking Mail's only bonus is the rolled value below. This case draws exactly one
            ' number from the shared generator, so choosing this unique shifts every later ItRnd
            ' draw by one position.
            Case "Sparking Mail"
                ' Rolls 4 to 10 lightning damage; the upper bound 11 is exclusive.
                ItemAff(ItemList(ItemNo).MagNo).LightningDam = CShort(RndNo.Next(4, 11))
                ' The text is a fixed literal and does not show the roll. A roll of 7 is stored as
                ' 7 while the text stays the same. Only Ice Shank, further down, builds its text
                ' from the stored value.
                ItemList(ItemNo).Affects = "+1-10 Lightning Dmg"
            ' Torn Flesh of Souls writes two fixed fields and takes no draw from RndNo.
            Case "Torn Flesh of Souls"
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 10
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 1
                ItemList(ItemNo).Affects = "+10 Vit -1 Dmg Taken"
            Case "Wisdom's Wrap"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 5
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 10
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 25
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 1
                ItemList(ItemNo).Affects = "+5 Mag +10 Mana +20 All Res +1 Spell Lvl"
            ' Armor of Gloom writes no attribute or damage field. Its whole effect in ItemAff is
            ' the three resistance values below, the same trio that the "All Res" cases write
            ' together.
            Case "Armor of Gloom"
                ' Each of the three resistances is stored as -100. The text reports this as "All
                ' Res = 0".
                ItemAff(ItemList(ItemNo).MagNo).FireRes = -100
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = -100
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = -100
                ItemList(ItemNo).Affects = "All Res = 0 -20% Light Radius"
            Case "Bone Chain Armor"
                ' Only the description is set. This case writes nothing into ItemAff.
                ItemList(ItemNo).Affects = "+60 AC vs Undead"
            Case "Demon Plate Armor"
                ' Only the description is set. This case writes nothing into ItemAff.
                ItemList(ItemNo).Affects = "+60 AC vs Demons"

            ' Aguinara's Hatchet raises IncSpellLvl by one. It sets a single resistance, MagicRes,
            ' to 75 instead of the full group.
            Case "Aguinara's Hatchet"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 10
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 75
                ItemAff(ItemList(ItemNo).MagNo).IncSpellLvl = 1
                ItemList(ItemNo).Affects = "+5 Mag +75 Magic Res +1 Spell Lvl"
            ' Bloodslayer pairs a -5 on each of the four attributes with a PercentDamage of 100.
            ' It stores IncSpellLvl as -1, one of the negative spell-level values in this method.
            Case "Bloodslayer"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -5
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -5
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -5
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -5
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 100
                ItemAff(ItemList(ItemNo).MagNo).IncSpellLvl = -1
                ItemList(ItemNo).Affects = "-5 All Attributes +100% Dam +200% Dam vs Demons -1 Spell Lvl"
            ' The Butcher's Cleaver writes one field only, so every other field of the slot keeps
            ' its earlier value.
            Case "The Butcher's Cleaver"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 10
                ItemList(ItemNo).Affects = "+10 Str"
            ' The Celestial Axe trades 15 Str for 15 Life and a 15 PercentToHit.
            Case "The Celestial Axe"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -15
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 15
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 15
                ItemList(ItemNo).Affects = "-15 Str +15 Life +15% To Hit"
            Case "Hellslayer"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 8
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 8
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 25
                ItemAff(ItemList(ItemNo).MagNo).IncMana = -25
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 100
                ItemList(ItemNo).Affects = "+8 Str +15 Life +15% To Hit"
            ' The Mangler stores a PercentDamage of 200, offset by small losses to Mag, Dex and
            ' Mana.
            Case "The Mangler"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -5
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -5
                ItemAff(ItemList(ItemNo).MagNo).IncMana = -10
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 200
                ItemList(ItemNo).Affects = "-5 Mag -5 Dex -10 Mana +200% Dam"
            ' Messerschmidt's Reaver writes eight fields, one of them rolled (FireDam, below). Its
            ' four attribute writes at 5 form the "+5 All Attributes" of the text, and IncLife is
            ' stored as -50.
            Case "Messerschmidt's Reaver"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 5
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 5
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 5
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 5
                ItemAff(ItemList(ItemNo).MagNo).IncLife = -50
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = 15
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 200
                ' Rolls 5 to 12 fire damage; the upper bound 13 is exclusive.
                ItemAff(ItemList(ItemNo).MagNo).FireDam = CShort(RndNo.Next(5, 13))
                ItemList(ItemNo).Affects = "+5 All Attributes -50 Life +15 Dam +200% Dam +1-12 Fire Dam"
            ' Sharp Beak pays for +20 Life with -10 Mag and -10 Mana.
            Case "Sharp Beak"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -10
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 20
                ItemAff(ItemList(ItemNo).MagNo).IncMana = -10
                ItemList(ItemNo).Affects = "-10 Mag +20 Life -10 Mana"
            ' Stonecleaver stores fixed values only. It takes no draw from RndNo, so it leaves the
            ' shared generator's sequence untouched.
            Case "Stonecleaver"
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 30
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 20
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 50
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 40
                ItemList(ItemNo).Affects = "+30 Life +20% To Hit +50% Dam +40 Lightning Res"
            ' Wicked Axe rolls once, for LessDmgTaken below, and its other three writes are fixed.
            ' CSByte on a result from 1 to 6 cannot overflow, because SByte spans -128 to 127.
            Case "Wicked Axe"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 10
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -10
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 30
                ' Rolls 1 to 6; the exclusive upper bound 7 makes 6 the maximum.
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = CSByte(RndNo.Next(1, 7))
                ItemList(ItemNo).Affects = "+10 Dex -10 Vit +30% To Hit -1-6 Dmg Taken"
            ' The Blackoak Bow writes the same Dex and Vit pair as Blackoak Shield further down.
            ' It adds a PercentDamage of 50.
            Case "The Blackoak Bow"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 10
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -10
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 50
                ItemList(ItemNo).Affects = "+10 Dex +10 Vit +50% Dam -10% Light Radius"
            ' Bow of the Dead writes Vit before Dex. Among fixed writes the order has no effect,
            ' because each targets a different field and none reads another.
            Case "Bow of the Dead"
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -3
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 4
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 10
                ItemList(ItemNo).Affects = "-3 Vit +4 Dex +10% To Hit -20% Light Radius"
            ' The Celestial Bow and The Rift Bow both add a flat IncDamage of 2. This case writes
            ' nothing else.
            Case "The Celestial Bow"
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = 2
                ItemList(ItemNo).Affects = "+2 Dam"
            ' Deadly Hunter stores only Mag and PercentToHit. The "+200% Dam vs Demons" in its
            ' text has no field written here.
            Case "Deadly Hunter"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -5
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 20
                ItemList(ItemNo).Affects = "-5 Mag +20% To Hit +200% Dam vs Demons"
            ' Eaglehorn writes three fixed fields: Dex, PercentToHit and PercentDamage.
            Case "Eaglehorn"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 20
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 50
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 100
                ItemList(ItemNo).Affects = "+20 Dex +50% To Hit +100% Dam"
            ' Flamedart combines a fixed fire resistance with a rolled fire damage below. That
            ' roll is the only draw this case takes from the shared generator.
            Case "Flamedart"
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 20
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 40
                ' Rolls 2 to 6 fire damage.
                ItemAff(ItemList(ItemNo).MagNo).FireDam = CShort(RndNo.Next(2, 7))
                ItemList(ItemNo).Affects = "+20% To Hit +40 Fire Res +1-6 Fire Dam"
            Case "Fleshstinger"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 15
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 40
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 80
                ItemList(ItemNo).Affects = "+15 Dex +40% To Hit +80% Dam"
            ' The Needler writes just PercentToHit. Its "Fast Attack" exists only in the text.
            Case "The Needler"
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 50
                ItemList(ItemNo).Affects = "+50% To Hit Fast Attack"
            ' For The Rift Bow, "Random Speed Arrows" exists only in the text. The stored effect
            ' is the Dex penalty and the flat damage.
            Case "The Rift Bow"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -3
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = 2
                ItemList(ItemNo).Affects = "-3 Dex +2 Dam Random Speed Arrows"
            ' For Windforce, "Knock Back Enemies" is text only. The stored effect is +5 Str and a
            ' PercentDamage of 200.
            Case "Windforce"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 5
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 200
                ItemList(ItemNo).Affects = "+5 Str +200% Dam Knock Back Enemies"
            ' Blitzen and Flambeau each write a single rolled damage field and nothing else. Each
            ' takes exactly one draw from the shared generator.
            Case "Blitzen"
                ' Rolls 10 to 14 lightning damage; the upper bound 15 is exclusive.
                ItemAff(ItemList(ItemNo).MagNo).LightningDam = CShort(RndNo.Next(10, 15))
                ItemList(ItemNo).Affects = "+10-15 Lightning Dam"
            Case "Flambeau"
                ' Rolls 15 to 19 fire damage; the upper bound 20 is exclusive.
                ItemAff(ItemList(ItemNo).MagNo).FireDam = CShort(RndNo.Next(15, 20))
                ItemList(ItemNo).Affects = "+15-20 Fire Dam"
            Case "Gnat Sting"
                ' Only the description is set. This case writes nothing into ItemAff.
                ItemList(ItemNo).Affects = "Multiple Arrows Quick Attack"
            ' Baranar's Star writes four fixed fields, lowering Dex by 4 and raising Vit by 4.
            ' "Quick Attack" is text only.
            Case "Baranar's Star"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -4
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 4
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 12
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 80
                ItemList(ItemNo).Affects = "-4 Dex +4 Vit +12% To Hit +80% Dam Quick Attack"
            ' The Celestial Star stores a flat IncDamage of 10. The light radius in its text has
            ' no field here.
            Case "The Celestial Star"
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = 10
                ItemList(ItemNo).Affects = "+10 Dam +20% Light Radius"
            ' Civerb's Cudgel stores only two attribute penalties. The demon damage bonus named in
            ' its text is not written.
            Case "Civerb's Cudgel"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -2
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -5
                ItemList(ItemNo).Affects = "-2 Mag -5 Dex +200% Dam vs Demons"
            ' Crackrust writes nine fields, all fixed: +2 on each attribute, 15 on each
            ' resistance, a PercentDamage of 50 and an IncSpellLvl of -1. Its text spells the
            ' attribute group as "All Attribs".
            Case "Crackrust"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 2
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 2
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 2
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 2
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 15
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 15
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 15
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 50
                ItemAff(ItemList(ItemNo).MagNo).IncSpellLvl = -1
                ItemList(ItemNo).Affects = "+2 All Attribs +15 All Res +50% Dam -1 Spell Lvl"
            ' The Cranium Basher stores an IncMana of -150 alongside +15 Str, +20 flat damage and
            ' 5 on each resistance.
            Case "The Cranium Basher"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 15
                ItemAff(ItemList(ItemNo).MagNo).IncMana = -150
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = 20
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 5
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 5
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 5
                ItemList(ItemNo).Affects = "+15 Str -150 Mana +20 Dam +5 All Res"
            ' Dreamflange raises IncSpellLvl by one. Of the resistances, it sets only MagicRes, to
            ' 50.
            Case "Dreamflange"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 30
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 50
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 50
                ItemAff(ItemList(ItemNo).MagNo).IncSpellLvl = 1
                ItemList(ItemNo).Affects = "+30 Mag +50 Mana +50 Magic Res +1 Spell Lvl +20% Light Radius"
            ' Gnarled Root writes seven fixed fields. These include a PercentDamage of 300 and the
            ' full resistance trio at 10.
            Case "Gnarled Root"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 5
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 10
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 20
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 10
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 10
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 10
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 300
                ItemList(ItemNo).Affects = "+5 Mag +10 Dex +20% To Hit +10 All Res +300% Dam"
            ' For Hammer of Jholm, the rolled value goes into PercentDamage rather than a flat
            ' damage field. For example, a draw of 7 stores a PercentDamage of 7.
            Case "Hammer of Jholm"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 3
                ' Rolls 4 to 10 as a percentage.
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = CShort(RndNo.Next(4, 11))
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 15
                ItemList(ItemNo).Affects = "+3 Str +4-10% Dam +15% To Hit"
            ' Lightforge writes seven fields. Its four attributes at 8 form the "All Attributes"
            ' group, and one fire roll below is its only draw.
            Case "Lightforge"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 8
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 8
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 8
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 8
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 25
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 150
                ' Rolls 10 to 20 fire damage.
                ItemAff(ItemList(ItemNo).MagNo).FireDam = CShort(RndNo.Next(10, 21))
                ItemList(ItemNo).Affects = "+8 All Attributes +25% To Hit +150% Dam +10-20 Fire Dam"
            ' Schaefer's Hammer pairs its negative PercentDamage with a lightning roll. Next(15,
            ' 51) can return 36 distinct values, 15 through 50.
            Case "Schaefer's Hammer"
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 50
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 75
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 30
                ' PercentDamage is stored as -100 here, next to a rolled lightning bonus.
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = -100
                ' Rolls 15 to 50 lightning damage.
                ItemAff(ItemList(ItemNo).MagNo).LightningDam = CShort(RndNo.Next(15, 51))
                ItemList(ItemNo).Affects = "+50 Life +75 Lightning Res +30% To Hit -100% Dam +15-50 Lightning Dam +10% Light Raduis"
            ' Thunderclap takes one lightning roll, alongside fixed Str and LightningRes.
            Case "Thunderclap"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 20
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 30
                ' Rolls 3 to 6 lightning damage.
                ItemAff(ItemList(ItemNo).MagNo).LightningDam = CShort(RndNo.Next(3, 7))
                ItemList(ItemNo).Affects = "+20 Str +30 Lightning Res +3-6 Lightning Dam +20% Light Radius"
            ' Fool's Crest draws twice: LessDmgTaken first, then IncDamage. For a given generator
            ' state, swapping the two lines would swap which draw lands in which field. For
            ' example, draws of 4 and then 2 store a LessDmgTaken of -4 and an IncDamage of 2.
            Case "Fool's Crest"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -4
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -4
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -4
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -4
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 100
                ' The roll is negated before storing, so the value kept is -6 to -1.
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = CSByte(-RndNo.Next(1, 7))
                ' Rolls 1 to 3 added damage.
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = CShort(RndNo.Next(1, 4))
                ItemList(ItemNo).Affects = "-4 All Attributes +100 Life -1-6 Dam Taken +1-3 Dam"
            ' Gotterdamerung writes eight fields and takes no roll. It stores the four attributes
            ' at 20, the three resistances at -100 each, and a LessDmgTaken of 4.
            Case "Gotterdamerung"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 20
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 20
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 20
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 20
                ' The three resistances are stored as -100 each, alongside +20 to all four
                ' attributes.
                ItemAff(ItemList(ItemNo).MagNo).FireRes = -100
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = -100
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = -100
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 4
                ItemList(ItemNo).Affects = "+20 All Attributes All Res = 0 -4 Dam Taken -40% Light Radius"
            ' Harlequin Crest writes seven fixed fields. Mana and Life are both 7, on top of +2 to
            ' each attribute.
            Case "Harlequin Crest"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 2
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 2
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 2
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 2
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 7
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 7
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 1
                ItemList(ItemNo).Affects = "+2 All Attributes +7 Mana + 7 Life -1 Dam Taken"
            ' Helm of Sprits writes only PercentStealLife, as a fixed 5. The Undead Crown below
            ' rolls the same field.
            Case "Helm of Sprits"
                ItemAff(ItemList(ItemNo).MagNo).PercentStealLife = 5
                ItemList(ItemNo).Affects = "+5% Steal Life"
            ' Overlord's Helm writes all four attributes, each with a different value and sign.
            Case "Overlord's Helm"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 20
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -20
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 15
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 5
                ItemList(ItemNo).Affects = "+20 Str -20 Mag +15 Dex +5 Dex"
            ' Royal Circlet stores the four attributes at 10 and +40 Mana. Its light radius is
            ' text only.
            Case "Royal Circlet"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 10
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 10
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 10
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 10
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 40
                ItemList(ItemNo).Affects = "+10 All Attributes +40 Mana +10% Light Radius"
            ' Thinking Cap raises IncSpellLvl by two levels and sets the three resistances at 20.
            Case "Thinking Cap"
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 30
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 20
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 20
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 20
                ItemAff(ItemList(ItemNo).MagNo).IncSpellLvl = 2
                ItemList(ItemNo).Affects = "+30 Mana +20 All Res +2 Spell Lvl"
            ' For The Undead Crown, a result from 4 to 13 always fits in SByte, so the CSByte
            ' conversion cannot overflow.
            Case "The Undead Crown"
                ' Rolls 4 to 13 percent life steal; the upper bound 14 is exclusive.
                ItemAff(ItemList(ItemNo).MagNo).PercentStealLife = CSByte(RndNo.Next(4, 14))
                ItemList(ItemNo).Affects = "+4-14% Steal Life"
            ' Veil of Steel is the only case in this method that writes PercentAC.
            Case "Veil of Steel"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 15
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 15
                ItemAff(ItemList(ItemNo).MagNo).IncMana = -30
                ItemAff(ItemList(ItemNo).MagNo).PercentAC = 60
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 50
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 50
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 50
                ItemList(ItemNo).Affects = "+15 Str +15 Vit -30 Mana +60% AC +50 All Res -20% Light Radius"

            ' The Bleeder raises Mana by 30 and MagicRes by 20, and lowers Life by 10.
            Case "The Bleeder"
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 30
                ItemAff(ItemList(ItemNo).MagNo).IncLife = -10
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 20
                ItemList(ItemNo).Affects = "+30 Mana -10 Life +20 Magic Res"
            ' Bramble takes -2 on each attribute, offset by +10 Mana and +3 flat damage.
            Case "Bramble"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -2
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -2
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -2
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -2
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 10
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = 3
                ItemList(ItemNo).Affects = "-2 All Attributes +10 Mana +3 Dam"
            ' Constricting Ring sets all three resistances to 75. The continuous damage in its
            ' text has no field here.
            Case "Constricting Ring"
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 75
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 75
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 75
                ItemList(ItemNo).Affects = "+75 All Res Continuous Dam while worn"
            ' Empyrean Band stores only the four attributes. Hit recovery, trap damage and light
            ' radius exist only in the text.
            Case "Empyrean Band"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 2
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 2
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 2
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 2
                ItemList(ItemNo).Affects = "+2 All Attributes Fast Hit Rec Half Trap Dam +20% Light Radius"
            ' Optic Amulet writes three fixed fields and draws nothing from RndNo.
            Case "Optic Amulet"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 5
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 20
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 1
                ItemList(ItemNo).Affects = "+5 Mag +20 Lightning Res -1 Dam Taken +20% Light Radius"
            ' Ring of Engagement draws once, for IncDamage. LessDmgTaken and PercentToHit are
            ' fixed, and "Damages Enemy Armour" is text only.
            Case "Ring of Engagement"
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 2
                ' Rolls 1 to 3 added damage.
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = CShort(RndNo.Next(1, 4))
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 13
                ItemList(ItemNo).Affects = "-2 Dam Taken +1-3 Dam Damages Enemy Armour"
            ' Ring of Regha pairs +10 Mag and +10 MagicRes with -3 Str and -3 Dex.
            Case "Ring of Regha"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -3
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 10
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -3
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 10
                ItemList(ItemNo).Affects = "-3 Str +10 Mag -3 Dex +10 Magic Res +10% Light Radius"
            ' Ring of Truth stores the "All Res" trio at 10, plus Life and LessDmgTaken.
            Case "Ring of Truth"
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 10
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 10
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 10
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 10
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 1
                ItemList(ItemNo).Affects = "+10 Life +10 All Res -1 Dam Taken"

            ' Amulet of Warding stores an IncLife of -100 together with all three resistances at
            ' 40.
            Case "Amulet of Warding"
                ItemAff(ItemList(ItemNo).MagNo).IncLife = -100
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 40
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 40
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 40
                ItemList(ItemNo).Affects = "-100 Life +40 All Res"
            Case "Acolytes Amulet"
                ' Only the description is set. This case writes nothing into ItemAff.
                ItemList(ItemNo).Affects = "Half Mana moved to Life"

            ' Giant's Knuckle, Karik's Ring, Mercurial Ring and Xorine's Ring share one pattern:
            ' one attribute at +60 and another at -30. Ring of Magma, Ring of the Mystics and Ring
            ' of Thunder raise one resistance by 60 and lower the other two by 30 each.
            Case "Giant's Knuckle"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 60
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -30
                ItemList(ItemNo).Affects = "+60 Str -30 Dex"
            Case "Gladiators Ring"
                ' Only the description is set. This case writes nothing into ItemAff.
                ItemList(ItemNo).Affects = "Half Life moved to Mana"
            ' Karik's Ring puts its +60 on Vit and its -30 on Mag.
            Case "Karik's Ring"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -30
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 60
                ItemList(ItemNo).Affects = "-30 Mag +60 Vit"
            ' Mercurial Ring puts its +60 on Dex and its -30 on Str.
            Case "Mercurial Ring"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -30
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 60
                ItemList(ItemNo).Affects = "-30 Str +60 Dex"
            ' Ring of Magma writes all three resistances, so none of them keeps an earlier slot
            ' value. Fire is the one at +60.
            Case "Ring of Magma"
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = -30
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 60
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = -30
                ItemList(ItemNo).Affects = "-30 Magic Res +60 Fire Res -30 Lightning Res"
            ' Ring of the Mystics writes the same three fields as Ring of Magma, with the +60 on
            ' MagicRes.
            Case "Ring of the Mystics"
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 60
                ItemAff(ItemList(ItemNo).MagNo).FireRes = -30
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = -30
                ItemList(ItemNo).Affects = "+60 Magic Res -30 Fire Res -30 Lightning Res"
            ' Ring of Thunder puts its +60 on LightningRes and -30 on the other two resistances.
            Case "Ring of Thunder"
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = -30
                ItemAff(ItemList(ItemNo).MagNo).FireRes = -30
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 60
                ItemList(ItemNo).Affects = "-30 Magic Res -30 Fire Res +60 Lightning Res"
            ' Xorine's Ring puts its +60 on Mag and its -30 on Str.
            Case "Xorine's Ring"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -30
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 60
                ItemList(ItemNo).Affects = "-30 Str +60 Mag"
            ' Blackoak Shield makes the same Dex and Vit writes as The Blackoak Bow, without the
            ' damage bonus.
            Case "Blackoak Shield"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 10
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -10
                ItemList(ItemNo).Affects = "+10 Dex -10 Vit -10% Light Radius"
            ' The Deflector raises each resistance by 10 and stores negative damage and to-hit
            ' percentages.
            Case "The Deflector"
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 10
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 10
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 10
                ' The two negative percentages, -20 and -5, are stored as given.
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = -20
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = -5
                ItemList(ItemNo).Affects = "+10 All Res -20% Dam -5% To Hit"
            ' Dragon's Breach sets a single resistance, FireRes, to 25.
            Case "Dragon's Breach"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 5
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -5
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 25
                ItemList(ItemNo).Affects = "+5 Str -5 Mag +25 Fire Res"
            ' For Holy Defender, "Fast Block" is text only. The stored effect is LessDmgTaken and
            ' FireRes.
            Case "Holy Defender"
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 2
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 20
                ItemList(ItemNo).Affects = "-2 Dmg Taken +20 Fire Res Fast Block"
            ' Split Skull Shield writes two fixed fields. Its light radius is text only.
            Case "Split Skull Shield"
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 10
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 2
                ItemList(ItemNo).Affects = "+10 Life +2 Str -10% Light Radius"
            ' Stormshield stores a LessDmgTaken of 4 and +10 Str. Its "Fast Block" is text only.
            Case "Stormshield"
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 4
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 10
                ItemList(ItemNo).Affects = "-4 Dmg Taken +10 Str Fast Block"
            ' Gleamsong is the first of six cases that set Count: Gleamsong, Mindcry, Naj's
            ' Puzzler, The Protector, Rod of Onan and Thundercall. Each of these ends its text
            ' with a "Cast" entry, and no other case has one.
            Case "Gleamsong"
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 25
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -3
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -3
                ' One of the few cases that sets Count. This overwrites the 0 set above.
                ItemList(ItemNo).Count = 76
                ItemList(ItemNo).Affects = "+25 Mana -3 Str -3 Vit Cast Phasing"
            ' Immolator stores FireDam as a fixed 4, not a roll. It draws nothing from RndNo.
            Case "Immolator"
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 10
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -5
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 20
                ItemAff(ItemList(ItemNo).MagNo).FireDam = 4
                ItemList(ItemNo).Affects = "+10 Mana -5 Vit +20 Fire Res +4 Fire Dam"
            ' Mindcry sets Count to 69. It also sets all three resistances at 15 and raises the
            ' spell level by one.
            Case "Mindcry"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 15
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 15
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 15
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 15
                ItemAff(ItemList(ItemNo).MagNo).IncSpellLvl = 1
                ' Sets Count; this overwrites the 0 set above.
                ItemList(ItemNo).Count = 69
                ItemList(ItemNo).Affects = "+15 Mag +15 All Res +1 Spell Lvl Cast Guardian"
            ' Naj's Puzzler writes six stat fields as well as Count 57. Its resistances are the
            ' full trio at 20.
            Case "Naj's Puzzler"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 20
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 10
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 20
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 20
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 20
                ItemAff(ItemList(ItemNo).MagNo).IncLife = -25
                ' Sets Count; this overwrites the 0 set above.
                ItemList(ItemNo).Count = 57
                ItemList(ItemNo).Affects = "+20 Mag +10 Dex +20 All Res -25 Life Cast Teleport"
            ' The Protector takes one roll, for IncDamage, and sets Count to 86. Vit and
            ' LessDmgTaken are fixed at 5.
            Case "The Protector"
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 5
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 5

                ' Rolls 1 to 3 added damage.
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = CShort(RndNo.Next(1, 4))
                ' Sets Count; this overwrites the 0 set above.
                ItemList(ItemNo).Count = 86
                ItemList(ItemNo).Affects = "+5 Vit -5 Dmg Taken +1-3 Dam Cast Healing"
            ' Rod of Onan sets the four attributes at 5, a PercentDamage of 100, and Count 50.
            Case "Rod of Onan"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 5
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 5
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 5
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 5
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 100
                ' Sets Count; this overwrites the 0 set above.
                ItemList(ItemNo).Count = 50
                ItemList(ItemNo).Affects = "+5 All Attributes +100% Dam Cast Golem"
            ' Staff of Shadows writes three fixed fields. Its light radius and "Quick Attack" are
            ' text only.
            Case "Staff of Shadows"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -10
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 10
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 60
                ItemList(ItemNo).Affects = "-10 Mag +10% To Hit +60% Dam -20% Light Radius Quick Attack"
            ' Storm Spire takes one lightning roll, for which Next(4, 9) stores 4 to 8. It also
            ' writes fixed Str, Mag and LightningRes.
            Case "Storm Spire"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 10
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -10
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 50
                ' Rolls 4 to 8 lightning damage.
                ItemAff(ItemList(ItemNo).MagNo).LightningDam = CShort(RndNo.Next(4, 9))
                ItemList(ItemNo).Affects = "+10 Str -10 Mag +50 Lightning Res +2-8 Lightning Dam"
            ' Thundercall places its roll between fixed writes. That position matters only for the
            ' generator sequence, not for the other fields.
            Case "Thundercall"
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 35
                ' Rolls 4 to 10 lightning damage.
                ItemAff(ItemList(ItemNo).MagNo).LightningDam = CShort(RndNo.Next(4, 11))
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 30
                ' Sets Count; this overwrites the 0 set above.
                ItemList(ItemNo).Count = 76
                ItemList(ItemNo).Affects = "+35% To Hit +1-10 Lightning Dam +30 Lightning Res +20% Light Radius Cast Lightning"
            ' Black Razor writes two fields: +2 Vit and a PercentDamage of 150.
            Case "Black Razor"
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 2
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 150
                ItemList(ItemNo).Affects = "+2 Vit +150% Dam"
            ' The Bonesaw writes six fields, all fixed, so it takes no draw from RndNo.
            Case "The Bonesaw"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 10
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -5
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -5
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 10
                ItemAff(ItemList(ItemNo).MagNo).IncMana = -10
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = 10
                ItemList(ItemNo).Affects = "+10 Str -5 Dex -5 Mag +10 Life -10 Mana +10 Dam"
            ' The Defender stores +5 Vit and a negative PercentToHit.
            Case "The Defender"
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 5
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = -5
                ItemList(ItemNo).Affects = "+5 Vit -5% To Hit"
            ' Doombringer stores -5 on each attribute, -25 Life, +25 to-hit and a PercentDamage of
            ' 250.
            Case "Doombringer"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -5
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -5
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -5
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -5
                ItemAff(ItemList(ItemNo).MagNo).IncLife = -25
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 25
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 250
                ItemList(ItemNo).Affects = "-5 All Attributes -25 Life +25% To Hit +250% Dam -20% Light Radius"
            ' The Executioner's Blade trades 10 Life for a PercentDamage of 150.
            Case "The Executioner's Blade"
                ItemAff(ItemList(ItemNo).MagNo).IncLife = -10
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 150
                ItemList(ItemNo).Affects = "-10 Life +150% Dam -10% Light Radius"
            ' For The Falcon's Talon, "Fastest Attack" is text only. The stored effect is Dex,
            ' to-hit and a reduced PercentDamage.
            Case "The Falcon's Talon"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 10
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 20
                ' PercentDamage is stored as -33.
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = -33
                ItemList(ItemNo).Affects = "+10 Dex +20% To Hit -33% Dam Fastest Attack"
            ' Gibbous Moon writes six fixed fields: +2 on each attribute, 15 Mana and a
            ' PercentDamage of 25.
            Case "Gibbous Moon"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 2
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 2
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 2
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 2
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 15
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 25
                ItemList(ItemNo).Affects = "+2 All Attributes +15 Mana +25% Dam -30% Light Radius"
            ' Gonnagal's Dirk stores a flat IncDamage of 4 with a Dex penalty and FireRes 25.
            Case "Gonnagal's Dirk"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -5
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = 4
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 25
                ItemList(ItemNo).Affects = "-5 Dex +4 Dam +25 Fire Res Fast Attack"
            ' The Grandfather writes seven fixed fields, including the full attribute group at 5.
            Case "The Grandfather"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 5
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 5
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 5
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 5
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 20
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 20
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 70
                ItemList(ItemNo).Affects = "+5 All Attributes +20 Life +20% To Hit +70% Dam"
            ' Griswold's Edge takes one fire roll, from 4 to 10. Fast attack and knockback are
            ' text only.
            Case "Griswold's Edge"
                ItemAff(ItemList(ItemNo).MagNo).IncLife = -20
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 20
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 25
                ' Rolls 4 to 10 fire damage.
                ItemAff(ItemList(ItemNo).MagNo).FireDam = CShort(RndNo.Next(4, 11))
                ItemList(ItemNo).Affects = "-20 Life +20 Mana +25% To Hit +1-10 Fire Dam Fast Attack Knocks Target Back"
            ' The Grizzly stores +20 Str, -5 Vit and a PercentDamage of 200. Knockback is text
            ' only.
            Case "The Grizzly"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 20
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -5
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 200
                ItemList(ItemNo).Affects = "+20 Str -5 Vit +200% Dam Knocks Target Back"
            ' Gryphons Claw writes the same Mag and Dex penalties as Civerb's Cudgel, plus a
            ' PercentDamage of 100.
            Case "Gryphons Claw"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -2
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -5
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 100
                ItemList(ItemNo).Affects = "-2 Mag -5 Dex +100% Dam"
            ' Ice Shank's CSByte conversion of a result from 5 to 10 cannot overflow. The &
            ' operator in its text turns the stored number into decimal digits.
            Case "Ice Shank"
                ' Rolls 5 to 10. This must stay before the Affects line, which reads the rolled
                ' value back.
                ItemAff(ItemList(ItemNo).MagNo).IncStr = CSByte(RndNo.Next(5, 11))
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 40
                ' This description is built from the stored roll, so it always matches it. A roll
                ' of 7 gives "+7 Str +40 Fire Res".
                ItemList(ItemNo).Affects = "+" & ItemAff(ItemList(ItemNo).MagNo).IncStr & " Str +40 Fire Res"
            ' Inferno takes one fire roll and writes fixed Mana and FireRes values.
            Case "Inferno"
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 20
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 75
                ' Rolls 5 to 12 fire damage.
                ItemAff(ItemList(ItemNo).MagNo).FireDam = CShort(RndNo.Next(5, 13))
                ItemList(ItemNo).Affects = "+20 Mana +75 Fire Res +1-12 Fire Dam +20% Light Radius"
            ' Lightsabre takes one lightning roll and writes fixed to-hit and LightningRes values.
            Case "Lightsabre"
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 20
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 50
                ' Rolls 4 to 10 lightning damage.
                ItemAff(ItemList(ItemNo).MagNo).LightningDam = CShort(RndNo.Next(4, 11))
                ItemList(ItemNo).Affects = "+20% To Hit +50 Lightning Res +1-10 Lightning Dam +20% Light Radius"
            ' Shadowhawk stores a PercentStealLife of 5 with the resistance trio at 5 each.
            Case "Shadowhawk"
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 15
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 5
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 5
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 5
                ItemAff(ItemList(ItemNo).MagNo).PercentStealLife = 5
                ItemList(ItemNo).Affects = "+15% To Hit +5 All Res +5% Steal Life -20% Light Radius"
            ' Wizardspike writes six fixed fields, including all three resistances at 15.
            Case "Wizardspike"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 15
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 35
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 25
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 15
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 15
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 15
                ItemList(ItemNo).Affects = "+15 Mag +35 Mana +25% To Hit +15 All Res"
            ' Diamondedge writes three fixed fields and draws nothing from RndNo.
            Case "Diamondedge"
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 50
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 50
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 100
                ItemList(ItemNo).Affects = "+50 Lightning Res +50% To Hit +100% Dam"
            ' Eater of Souls is the only case in this method that writes PercentStealMana.
            Case "Eater of Souls"
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 50
                ItemAff(ItemList(ItemNo).MagNo).PercentStealLife = 5
                ItemAff(ItemList(ItemNo).MagNo).PercentStealMana = 5
                ItemList(ItemNo).Affects = "+50 Life +5% Steal Life +5% Steal Mana Causes constant Dam when worn"
            ' Shirotachi is the final case. It stores a fixed LightningDam of 6 rather than a
            ' roll, and the Select has no Case Else after it.
            Case "Shirotachi"
                ItemAff(ItemList(ItemNo).MagNo).LightningDam = 6
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 13
                ItemList(ItemNo).Affects = "+6 Lightning Dam Penetrates Target's Armor Fastest Attack"

        End Select

    End Sub
End Module
