Imports System.IO

''' <summary>
''' The data files under Data\ and Maps\, read through the game's own loaders and lookups.
''' </summary>
Public Class DataTests
    ''' <summary>
    ''' Every item, book and unique name the code asks for by name. A missing name would make the
    ''' lookup fall back to row 0, so the rows found must all differ.
    ''' </summary>
    <Fact>
    Public Sub ItemTablesHoldEveryNameTheCodeUses()
        Game.NewGame("w")
        Dim Names() As String = { _
        "Anvil of Fury", "Arkaine's Valor", "Armor of Gloom", "Axe", "Battle Axe", "Blood Stone", _
        "Bone Chain Armor", "Breast Plate", "Broad Axe", "Buckler", "Chain Mail", "Club", _
        "Demon Plate Armor", "Demon's Brain", "Elixir of Dexterity", "Elixir of Magic", _
        "Elixir of Strength", "Elixir of Vitality", "Empyrean Band", "Field Plate", "Flail", _
        "Full Plate Mail", "Fungal Tome", "Giant Mushroom", "Gold", "Gothic Plate", "Great Axe", _
        "Harlequin Crest", "Healing Potion", "Large Axe", "Mace", "Magic Rock", "Mana Potion", _
        "Maul", "Morning Star", "Naj's Light Plate", "Ogden's Sign", "Optic Amulet", "Plate Mail", _
        "Potion of Full Healing", "Potion of Full Mana", "Potion of Full Rejuvenation", _
        "Potion of Healing", "Potion of Mana", "Potion of Rejuvenation", "Ring Mail", _
        "Ring of Truth", "Scale Mail", "Scroll of Healing", "Scroll of Identify", _
        "Scroll of Town Portal", "Short Bow", "Short Staff", "Short Sword", "Small Axe", _
        "Sparking Mail", "Spectral Elixir", "Spiked Club", "Splint Mail", "The Butcher's Cleaver", _
        "The Undead Crown", "War Hammer", "Book of Firebolt", "Book of Charged Bolt", _
        "Book of Holy Bolt", "Book of Healing", "Book of Inferno", "Book of Fire Wall", _
        "Book of Telekinesis", "Book of Lightning", "Book of Town Portal", "Book of Flash", _
        "Book of Stone Curse", "Book of Elemental", "Book of Fireball", "Book of Flame Wave", _
        "Book of Chain Lightning", "Book of Apocalypse", "Book of Bone Spirit", _
        "Book of Blood Star", "Demonspike Coat", "The Gladiator's Bane", "Leather of Aut", _
        "Nightscape", "The Rainbow Cloak", "Scavenger Carapace", "Torn Flesh of Souls", _
        "Wisdom's Wrap", "Aguinara's Hatchet", "Bloodslayer", "The Celestial Axe", "Hellslayer", _
        "The Mangler", "Messerschmidt's Reaver", "Sharp Beak", "Stonecleaver", "Wicked Axe", _
        "The Blackoak Bow", "Bow of the Dead", "The Celestial Bow", "Deadly Hunter", "Eaglehorn", _
        "Flamedart", "Fleshstinger", "The Needler", "The Rift Bow", "Windforce", "Blitzen", _
        "Flambeau", "Gnat Sting", "Baranar's Star", "The Celestial Star", "Civerb's Cudgel", _
        "Crackrust", "The Cranium Basher", "Dreamflange", "Gnarled Root", "Hammer of Jholm", _
        "Lightforge", "Schaefer's Hammer", "Thunderclap", "Fool's Crest", "Gotterdamerung", _
        "Helm of Sprits", "Overlord's Helm", "Royal Circlet", "Thinking Cap", "Veil of Steel", _
        "The Bleeder", "Bramble", "Constricting Ring", "Ring of Engagement", "Ring of Regha", _
        "Amulet of Warding", "Acolytes Amulet", "Giant's Knuckle", "Gladiators Ring", _
        "Karik's Ring", "Mercurial Ring", "Ring of Magma", "Ring of the Mystics", _
        "Ring of Thunder", "Xorine's Ring", "Blackoak Shield", "The Deflector", "Dragon's Breach", _
        "Holy Defender", "Split Skull Shield", "Stormshield", "Gleamsong", "Immolator", "Mindcry", _
        "Naj's Puzzler", "The Protector", "Rod of Onan", "Staff of Shadows", "Storm Spire", _
        "Thundercall", "Black Razor", "The Bonesaw", "The Defender", "Doombringer", _
        "The Executioner's Blade", "The Falcon's Talon", "Gibbous Moon", "Gonnagal's Dirk", _
        "The Grandfather", "Griswold's Edge", "The Grizzly", "Gryphons Claw", "Ice Shank", _
        "Inferno", "Lightsabre", "Shadowhawk", "Wizardspike", "Diamondedge", "Eater of Souls", _
        "Shirotachi"}
        Dim Found As New HashSet(Of Short)
        For Each n As String In Names
            ' Each name is appended as a new ItemList entry. i is the current length, and ReDim
            ' Preserve takes an upper bound, so the array grows by exactly one slot and keeps the
            ' earlier items. For example, a length of 10 gives index 10 and a new length of 11.
            Dim i As Short = Items.ItemList.Length
            ReDim Preserve Items.ItemList(i)
            Items.ItemList(i).ItType = n
            Items.LoadItemDefaults(i)
            ' The entry looked up by index must carry the same name back, so a name that resolves
            ' to a different row fails here.
            Assert.Equal(n, Items.FindItType(i).ItType)
            ' HashSet.Add returns False on a duplicate, so two names that land on the same row
            ' index fail the test, with the name as the message.
            Assert.True(Found.Add(Items.FindItTInfo(n)), n)
        Next
    End Sub

    <Fact>
    Public Sub AffixTablesHoldEveryTitleTheCodeTests()
        Game.NewGame("w")
        ' Several prefixes differ only by a trailing "d" or ".", such as "fine", "fine." and
        ' "fine.d". Each must still reach its own row, because all prefixes share one set.
        Dim Prefixes() As String = { _
        "hyena", "frog", "spider", "raven", "snake", "serpent", "drake", "dragon", "wyrm", "hydra", _
        "vulnerable", "rusted", "fine", "strong", "grand", "valiant", "glorious", "blessed", _
        "saintly", "awesome", "holy", "godly", "tin", "brass", "bronze", "iron", "steel", "silver", _
        "gold", "platinum", "mithril", "meteoric", "weird", "strange", "clumsy", "dull", "sharp", _
        "fine.", "Warrior's", "soldier's", "lord's", "knight's", "master's", "champion's", _
        "king's", "doppelganger's", "useless", "bent", "weak", "jagged", "deadly", "heavy", _
        "vicious", "brutal", "massive", "savage", "ruthless", "merciless", "decay", "crystalline", _
        "flaming", "lightning", "white", "pearl", "ivory", "crystal", "diamond", "red", "crimson", _
        "garnet", "ruby", "blue", "azure", "lapis", "cobalt", "sapphire", "topaz", "amber", "jade", _
        "obsidian", "emerald", "angel's", "arch-angel's", "plentiful", "bountiful", "clumsyd", _
        "dulld", "sharpd", "fine.d", "Warrior'sd", "soldier'sd", "lord'sd", "knight'sd", _
        "master'sd", "champion'sd", "king'sd", "doppelganger'sd"}
        Dim Suffixes() As String = { _
        "frailty", "weakness", "strength", "might", "power", "giants", "titans", "the fool", _
        "dyslexia", "magic", "the mind", "brilliance", "sorcery", "wizardry", "paralysis", _
        "atrophy", "dexterity", "skill", "accuracy", "precision", "perfection", "illness", _
        "disease", "vitality", "zest", "vim", "vigor", "life", "trouble", "the pit", "the sky", _
        "the moon", "the stars", "the heavens", "the zodiac", "the vulture", "the jackal", _
        "the fox", "the jaguar", "the eagle", "the wolf", "the tiger", "the lion", "the mammoth", _
        "the whale", "quality", "maiming", "slaying", "gore", "carnage", "slaughter", "pain", _
        "tears", "health", "protection", "absorption", "deflection", "osmosis", "corruption", _
        "flame", "fire", "burning", "shock", "lightning", "thunder", "the leech", "blood", _
        "the bat", "vampires", "fragility", "brittleness", "sturdiness", "craftsmanship", _
        "structure", "many", "plenty", "the ages"}
        Dim Found As New HashSet(Of Short)
        For Each t As String In Prefixes
            Assert.True(Found.Add(Items.FindItPrefix(t)), t)
        Next
        ' Prefix and suffix indices come from separate lookups and may coincide. Clearing the set
        ' means only collisions among the suffixes themselves fail.
        Found.Clear()
        For Each t As String In Suffixes
            Assert.True(Found.Add(Items.FindItSuffix(t)), t)
        Next
    End Sub

    ''' <summary>
    ''' Each template loads through Load_Map, copied to the working name NewMapNo gives it, with
    ''' the stairs and exits its levels need: whether CellBg 8, 9, 14 and 15 are there.
    ''' </summary>
    <Fact>
    Public Sub MapTemplatesLoadWithTheirStairsAndExits()
        Game.NewGame("w")
        For Each n As Byte In {1, 2, 3, 4, 5, 6, 11, 12, 13, 14, 15, 16, 21, 22, 23, 24, 31, 32, 33, 34}
            DiaMain.GameVars.Map1No = n
            ' Want has one digit per CellBg value, in the order 8, 9, 14, 15, and 1 means at least
            ' one such cell. Maps 11 to 16 expect all four, map 33 expects 8 and 9, map 34 expects
            ' only 8, and every other map expects all but 15. For example, n = 12 gives "1111" and
            ' n = 4 gives "1110".
            Dim Want As String = If(n >= 11 And n <= 16, "1111", If(n = 33, "1100", If(n = 34, "1000", "1110")))
            Assert.Equal(Want, LoadTemplate(1, "Map" & n & ".dia", "Map" & n & ".dia"))
        Next
        ' Side names the template file and Work the working name for level 30 + i. This order
        ' matches the fixed-name levels 30 to 38 used for the monster files. Levels 33 and 34 load
        ' the Butcher template under the Gharbad and Ogden names.
        Dim Side() As String = {"Butcher", "Leoric", "Water", "Butcher", "Butcher", "Valor", "Blind", "Bone", "Zhar"}
        Dim Work() As String = {"Butcher", "Leoric", "Water", "Gharbad", "Ogden", "Valor", "Blind", "Bone", "Zhar"}
        For i As Byte = 0 To 8
            Assert.Equal("1000", LoadTemplate(30 + i, Side(i) & ".dia", Work(i) & ".dia"))
        Next
        ' Town is level 0. Only the first digit is checked, and it must show no CellBg 8 cell.
        Assert.Equal("0", LoadTemplate(0, "Town.dia", "Town.dia").Substring(0, 1))
        ' Loaded without its pictures, the town draws with those it already has.
        DiaMain.DrawMain(1)
    End Sub

    ''' <summary>
    ''' Copies a template over the working file, sets LevelNo, loads the map without its pictures,
    ''' and returns a four-character presence string for CellBg 8, 9, 14 and 15.
    ''' </summary>
    Private Function LoadTemplate(ByVal Level As Byte, ByVal Template As String, ByVal WorkName As String) As String
        Dim Loc As String = Game.Form.MainLoc
        ' File.Copy with overwrite set to True replaces any working file already at that name, so
        ' each load starts from the untouched template in Maps\ and not from what an earlier test
        ' left there.
        File.Copy(Loc & "Maps\" & Template, Loc & WorkName, True)
        ' LevelNo is set before Load_Map because the map load and the later town drawing run with
        ' whatever level is current.
        DiaMain.GameVars.LevelNo = Level
        Map.Load_Map(False)
        Dim Counts As String = ""
        ' The order of these four values fixes the digit order of the result, and the expected
        ' strings in the calling test depend on it.
        For Each Bg As Byte In {8, 9, 14, 15}
            Dim c As Integer = 0
            ' Every cell of the loaded map is scanned once for each value, so a cell anywhere on
            ' the map counts.
            For Each Cell As Map.MapCell In Map.MapList
                If Cell.CellBg = Bg Then c += 1
            Next
            ' Math.Min clamps the count to 0 or 1, so the string records presence, not number. For
            ' example, three cells with CellBg 8 still give "1".
            Counts &= Math.Min(c, 1)
        Next
        ' The result always has four characters, one for each value tested, whatever the map
        ' holds.
        Return Counts
    End Function
End Class
