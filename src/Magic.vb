' Holds the spell table and the code that learns, prices, casts, draws and saves spells.
' InitSpells builds the shared Spells array with base data and every level at 0. LoadSpells needs
' that array already sized, overwrites part of each entry from Spell.dia, and SaveSpells writes
' every entry back. AddSpell, reached through ReadBook, raises a spell's level and recomputes its
' duration, range and speed. CastSpell and WriteActiveSpellData both price the spell selected by
' ActiveSpell, and GetSpellMin and GetSpellMax give its damage or heal range. LoadCharMagPics and
' LoadCharMagRangedPics fill CharMagic and ActSpellPics with the casting and missile frames.
Imports System.IO

Partial Public Module Magic

    ''' <summary>
    ''' One row of the spell table. AddSpell rewrites the level-dependent fields, CastSpell and
    ''' WriteActiveSpellData read the three mana fields, and SaveSpells writes every field as one
    ''' comma-separated line.
    ''' </summary>
    Public Structure SpellStruct

        Dim SpellName As String
        ''' <summary>
        ''' SaveSpells writes this field but LoadSpells skips it, so after a load it keeps the value
        ''' InitSpells gave.
        ''' </summary>
        Dim SpellPic As Byte
        Dim SpellType As String '1st: type of spell damage: "lightning, fire, magic, summoning
        ''' <summary>
        ''' InitSpells sets it to 0, each matching AddSpell call adds 1, and LoadSpells restores it
        ''' from the file.
        ''' </summary>
        Dim SpellLvl As Byte
        Dim Duration As Integer 'milliseconds
        ''' <summary>
        ''' AddSpell sets 99 for most spells. Inferno gets 3, and Charged Bolt and Chain Lightning
        ''' get 2 + level, so level 1 gives 3.
        ''' </summary>
        Dim Range As Byte
        Dim Speed As Short
        Dim Blockable As Boolean
        ''' <summary>
        ''' PicName, RangedPic and SpellFrames are written by SaveSpells but not read by LoadSpells,
        ''' so they keep the values InitSpells set.
        ''' </summary>
        Dim PicName As String
        ''' <summary>
        ''' Path prefix of the missile frames. LoadCharMagRangedPics appends a three-digit frame
        ''' number and ".png", and an empty or unset value means no missile images are loaded.
        ''' </summary>
        Dim RangedPic As String
        ''' <summary>
        ''' Highest missile frame index. LoadCharMagRangedPics loads frames 0 to SpellFrames
        ''' inclusive, so 15 gives 16 images.
        ''' </summary>
        Dim SpellFrames As Byte
        ''' <summary>
        ''' Base cost at spell level 1, before the per-level reduction, the class scaling and the
        ''' MinManaCost floor.
        ''' </summary>
        Dim ManaCost As Byte
        ''' <summary>
        ''' Amount taken off the cost for each spell level above 1. Fractions are allowed, and CByte
        ''' rounds the result.
        ''' </summary>
        Dim ManaSLvlDec As Double
        ''' <summary>
        ''' Floor applied after class scaling, so in CastSpell no level or class brings the cost
        ''' below this value.
        ''' </summary>
        Dim MinManaCost As Byte
    End Structure

    ''' <summary>
    ''' Saved and loaded as the third header field of Spell.dia; nothing else here reads it.
    ''' </summary>
    Public MagRangedPic As String

    ''' <summary>
    ''' Spells entries that other modules name.
    ''' </summary>
    Public Enum ScrMagic
        ''' <summary>
        ''' The value is the Spells index that InitSpells fills with Stone Curse.
        ''' </summary>
        Hold = 13
    End Enum


    ''' <summary>
    ''' Joined after CharPrefix and CharArmPrefix to form the casting sheet file name; persisted as
    ''' the second header field.
    ''' </summary>
    Public CharMagPrefix As String
    ''' <summary>
    ''' The casting sheet holds CharMagFrames * 8 frames. SaveSpells writes this value as the fourth
    ''' header field, but LoadSpells does not read it back.
    ''' </summary>
    Public CharMagFrames As Byte

    ''' <summary>
    ''' Casting frames cut by LoadCharMagPics, keeping one of every FrameSkip source frames.
    ''' </summary>
    Public CharMagic() As Image
    ''' <summary>
    ''' Missile frames of the active spell, sized and filled by LoadCharMagRangedPics.
    ''' </summary>
    Public ActSpellPics() As Image

    ''' <summary>
    ''' Holds 34 entries after InitSpells and is indexed by spell number; index 0 gets only a name.
    ''' </summary>
    Public Spells() As SpellStruct
    ''' <summary>
    ''' Index into Spells of the selected spell, or -1 for none. WriteActiveSpellData and
    ''' LoadCharMagRangedPics test for -1, but CastSpell indexes with it directly, so it must not be
    ''' -1 there.
    ''' </summary>
    Public ActiveSpell As SByte = -1

    ''' <summary>
    ''' Rebuilds the table from scratch: ReDim discards any loaded levels, and entries given no
    ''' RangedPic or SpellFrames keep Nothing and 0.
    ''' </summary>
    Public Sub InitSpells()

        ReDim Spells(33)
        Spells(0).SpellName = "Skill"
        Spells(1).SpellName = "Firebolt"
        Spells(1).SpellPic = 0
        Spells(1).PicName = "f"
        Spells(1).RangedPic = "Missiles\Fireball\Fire"
        Spells(1).SpellFrames = 15
        Spells(1).ManaCost = 6
        Spells(1).ManaSLvlDec = 0.5
        Spells(1).MinManaCost = 3
        Spells(2).SpellName = "Charged Bolt"
        Spells(2).SpellPic = 38
        Spells(2).PicName = "l"
        Spells(2).RangedPic = "Missiles\Lght\Lght"
        Spells(2).SpellFrames = 7
        Spells(2).ManaCost = 6
        Spells(2).ManaSLvlDec = 0
        Spells(2).MinManaCost = 6
        Spells(3).SpellName = "Holy Bolt"
        Spells(3).SpellPic = 41
        Spells(3).PicName = "f"
        Spells(3).RangedPic = "Missiles\Holy\Holy"
        Spells(3).SpellFrames = 15
        Spells(3).ManaCost = 7
        Spells(3).ManaSLvlDec = 1
        Spells(3).MinManaCost = 3
        Spells(4).SpellName = "Healing"
        Spells(4).SpellPic = 1
        Spells(4).PicName = "q"
        Spells(4).RangedPic = ""
        Spells(4).SpellFrames = 0
        ' SpellLvl is still 0 here, so the cost is 8 + 2 * Level; at character level 5 that is 18.
        ' AddSpell recomputes it as Healing levels up.
        Spells(4).ManaCost = CByte(8 + 2 * CharVar.Level - (3 * Spells(4).SpellLvl))
        Spells(4).ManaSLvlDec = 0
        Spells(4).MinManaCost = CByte(8 + 2 * CharVar.Level - (3 * Spells(4).SpellLvl))
        Spells(5).SpellName = "Heal Other"
        Spells(5).SpellPic = 9
        Spells(5).PicName = "q"
        Spells(5).RangedPic = ""
        Spells(5).SpellFrames = 0
        ' Same formula as Healing, but AddSpell has no Heal Other case, so this cost is not
        ' recomputed when the level changes.
        Spells(5).ManaCost = CByte(8 + 2 * CharVar.Level - (3 * Spells(5).SpellLvl))
        Spells(5).ManaSLvlDec = 0
        Spells(5).MinManaCost = CByte(8 + 2 * CharVar.Level - (3 * Spells(5).SpellLvl))
        Spells(6).SpellName = "Inferno"
        Spells(6).SpellPic = 14
        Spells(6).PicName = "f"
        Spells(6).RangedPic = "Missiles\Inferno\Inferno"
        Spells(6).SpellFrames = 19
        Spells(6).ManaCost = 11
        Spells(6).ManaSLvlDec = 1
        Spells(6).MinManaCost = 6
        Spells(7).SpellName = "Resurrect"
        Spells(7).SpellPic = 40
        Spells(7).PicName = "q"
        Spells(7).RangedPic = ""
        Spells(7).SpellFrames = 0
        Spells(7).ManaCost = 0
        Spells(7).ManaSLvlDec = 0
        Spells(7).MinManaCost = 0
        Spells(8).SpellName = "Fire Wall"
        Spells(8).SpellPic = 5
        Spells(8).PicName = "f"
        Spells(8).RangedPic = "Missiles\FWall\FWall"
        Spells(8).SpellFrames = 11
        Spells(8).ManaCost = 28
        Spells(8).ManaSLvlDec = 2
        Spells(8).MinManaCost = 16
        Spells(9).SpellName = "Telekinesis"
        Spells(9).SpellPic = 39
        Spells(9).PicName = "q"
        Spells(9).RangedPic = ""
        Spells(9).SpellFrames = 0
        Spells(9).ManaCost = 15
        Spells(9).ManaSLvlDec = 2
        Spells(9).MinManaCost = 8
        Spells(10).SpellName = "Lightning"
        Spells(10).SpellPic = 2
        Spells(10).PicName = "l"
        Spells(10).RangedPic = "Missiles\Lght\Lght"
        Spells(10).SpellFrames = 7
        Spells(10).ManaCost = 10
        Spells(10).ManaSLvlDec = 1
        Spells(10).MinManaCost = 6
        Spells(11).SpellName = "Town Portal"
        Spells(11).SpellPic = 6
        Spells(11).PicName = "q"
        Spells(11).RangedPic = "Missiles\TPortal\TPortal"
        Spells(11).SpellFrames = 15
        Spells(11).ManaCost = 35
        Spells(11).ManaSLvlDec = 3
        Spells(11).MinManaCost = 18
        Spells(12).SpellName = "Flash"

        Spells(12).SpellPic = 3
        Spells(12).PicName = "q"
        Spells(12).RangedPic = "Missiles\Flash\Flash"
        Spells(12).SpellFrames = 16
        Spells(12).ManaCost = 30
        Spells(12).ManaSLvlDec = 2
        Spells(12).MinManaCost = 16
        Spells(13).SpellName = "Stone Curse"
        Spells(13).SpellPic = 7
        Spells(13).PicName = "q"
        Spells(13).RangedPic = ""
        Spells(13).SpellFrames = 0
        Spells(13).ManaCost = 60
        Spells(13).ManaSLvlDec = 3
        Spells(13).MinManaCost = 40
        Spells(14).SpellName = "Phasing"
        Spells(14).SpellPic = 27
        Spells(14).PicName = "q"
        Spells(14).RangedPic = ""
        Spells(14).SpellFrames = 0
        Spells(14).ManaCost = 12
        Spells(14).ManaSLvlDec = 2
        Spells(14).MinManaCost = 4
        Spells(15).SpellName = "Mana Shield"
        Spells(15).SpellPic = 12
        Spells(15).PicName = "q"
        Spells(15).ManaCost = 33
        Spells(15).ManaSLvlDec = 0
        Spells(15).MinManaCost = 33
        Spells(16).SpellName = "Elemental"
        Spells(16).SpellPic = 37
        Spells(16).PicName = "f"
        Spells(16).ManaCost = 35
        Spells(16).ManaSLvlDec = 2
        Spells(16).MinManaCost = 20
        Spells(17).SpellName = "Fireball"
        Spells(17).SpellPic = 11
        Spells(17).PicName = "f"
        Spells(17).RangedPic = "Missiles\Fireball\Fire"
        Spells(17).SpellFrames = 15
        Spells(17).ManaCost = 16
        Spells(17).ManaSLvlDec = 1
        Spells(17).MinManaCost = 10
        Spells(18).SpellName = "Flame Wave"
        Spells(18).SpellPic = 13
        Spells(18).PicName = "f"
        Spells(18).ManaCost = 35
        Spells(18).ManaSLvlDec = 3
        Spells(18).MinManaCost = 20
        Spells(19).SpellName = "Chain Lightning"
        Spells(19).SpellPic = 15
        Spells(19).PicName = "l"
        Spells(19).ManaCost = 30
        Spells(19).ManaSLvlDec = 1
        Spells(19).MinManaCost = 18
        Spells(20).SpellName = "Guardian"
        Spells(20).SpellPic = 17
        Spells(20).PicName = "f"
        Spells(20).ManaCost = 50
        Spells(20).ManaSLvlDec = 2
        Spells(20).MinManaCost = 30
        Spells(21).SpellName = "Nova"
        Spells(21).SpellPic = 10
        Spells(21).PicName = "l"
        Spells(21).ManaCost = 60
        Spells(21).ManaSLvlDec = 3
        Spells(21).MinManaCost = 36
        Spells(22).SpellName = "Golem"
        Spells(22).SpellPic = 20
        Spells(22).PicName = "f"
        Spells(22).ManaCost = 100
        Spells(22).ManaSLvlDec = 6
        Spells(22).MinManaCost = 60
        Spells(23).SpellName = "Teleport"
        Spells(23).SpellPic = 19
        Spells(23).PicName = "q"
        Spells(23).RangedPic = ""
        Spells(23).ManaCost = 35
        Spells(23).ManaSLvlDec = 3
        Spells(23).MinManaCost = 15
        Spells(24).SpellName = "Apocalypse"
        Spells(24).SpellPic = 11
        Spells(24).PicName = "f"
        Spells(24).ManaCost = 150
        Spells(24).ManaSLvlDec = 6
        Spells(24).MinManaCost = 90
        Spells(25).SpellName = "Bone Spirit"
        Spells(25).SpellPic = 29
        Spells(25).PicName = "q"
        Spells(25).ManaCost = 24
        Spells(25).ManaSLvlDec = 1
        Spells(25).MinManaCost = 12
        Spells(26).SpellName = "Blood Star"
        Spells(26).SpellPic = 35
        Spells(26).PicName = "q"
        Spells(26).ManaCost = 25
        Spells(26).ManaSLvlDec = 2
        Spells(26).MinManaCost = 14
        Spells(27).SpellName = "Lightning Wall"
        Spells(27).SpellPic = 11
        Spells(27).PicName = "l"
        Spells(27).ManaCost = 28
        Spells(27).ManaSLvlDec = 2
        Spells(27).MinManaCost = 16
        Spells(28).SpellName = "Immolation"
        Spells(28).SpellPic = 11
        Spells(28).PicName = "f"
        Spells(28).ManaCost = 60
        Spells(28).ManaSLvlDec = 3
        Spells(28).MinManaCost = 35
        Spells(29).SpellName = "Warp"
        Spells(29).SpellPic = 11
        Spells(29).PicName = "q"
        Spells(29).RangedPic = ""
        Spells(29).ManaCost = 35
        Spells(29).ManaSLvlDec = 3
        Spells(29).MinManaCost = 18
        Spells(30).SpellName = "Reflect"
        Spells(30).SpellPic = 11
        Spells(30).PicName = "q"
        Spells(30).ManaCost = 35
        Spells(30).ManaSLvlDec = 3
        Spells(30).MinManaCost = 15
        Spells(31).SpellName = "Berserk"
        Spells(31).SpellPic = 11
        Spells(31).PicName = "q"
        Spells(31).ManaCost = 35
        Spells(31).ManaSLvlDec = 3
        Spells(31).MinManaCost = 15
        Spells(32).SpellName = "Ring of Fire"
        Spells(32).SpellPic = 11
        Spells(32).PicName = "f"
        Spells(32).ManaCost = 28
        Spells(32).ManaSLvlDec = 2
        Spells(32).MinManaCost = 16
        Spells(33).SpellName = "Search"
        Spells(33).SpellPic = 11
        Spells(33).PicName = "q"
        Spells(33).RangedPic = ""
        Spells(33).SpellFrames = 0
        Spells(33).ManaCost = 15
        Spells(33).ManaSLvlDec = 1
        Spells(33).MinManaCost = 1


        Dim SpellCount As Integer

        ' Leaves every entry at level 0 for LoadSpells or AddSpell to raise.
        For SpellCount = 0 To 33
            Spells(SpellCount).SpellLvl = 0
        Next

    End Sub

    ''' <summary>
    ''' Learns the spell that a book names. The text after the first 8 characters of the item name
    ''' must equal one of AddSpell's Case labels, or no spell changes. A name shorter than 8
    ''' characters makes Substring throw.
    ''' </summary>
    Public Sub ReadBook(ByVal ItemNo As Short)

        AddSpell(Items.ItemList(ItemNo).ItName.Substring(8, Items.ItemList(ItemNo).ItName.Length - 8))
        ' Plays whether or not AddSpell matched the name.
        DiaMain.SoundPlay("inv\readbook.wav")

    End Sub


    ''' <summary>
    ''' Raises the named spell by one level and recomputes the fields that depend on that level.
    ''' Names with no Case, such as Heal Other, Phasing or Mana Shield, change nothing. Each call
    ''' recomputes from the new level, so reading the same book again both levels up and refreshes
    ''' range and speed.
    ''' </summary>
    Public Sub AddSpell(ByVal SpellName As String)

        Select Case SpellName

            Case "Firebolt"
                Spells(1).SpellType = "Fire"
                Spells(1).SpellLvl += 1
                ' Level 1 gives (0.5 + 6) / 20 = 0.325, which CShort rounds to 0. Level 10 gives
                ' 0.55, which rounds to 1.
                Spells(1).Duration = CShort(((Spells(1).SpellLvl / 2) + 6) / 20)
                Spells(1).Range = 99
                Spells(1).Speed = 16 + 2 * Spells(17).SpellLvl
                Spells(1).Blockable = True

            Case "Charged Bolt"
                Spells(2).SpellType = "Lightning"
                Spells(2).SpellLvl += 1
                Spells(2).Duration = CShort(((Spells(2).SpellLvl / 2) + 6) / 20)
                ' Range grows with level: level 1 reaches 3 and level 4 reaches 6.
                Spells(2).Range = 2 + Spells(2).SpellLvl
                Spells(2).Speed = 8
                Spells(2).Blockable = True

            Case "Holy Bolt"
                Spells(3).SpellType = "Fire"
                Spells(3).SpellLvl += 1
                Spells(3).Duration = CShort(((Spells(2).SpellLvl / 2) + 6) / 20)
                Spells(3).Range = 99
                Spells(3).Speed = 16 + 2 * Spells(17).SpellLvl
                Spells(3).Blockable = True

            Case "Healing"
                Spells(4).SpellType = "Magic"
                Spells(4).SpellLvl += 1
                Spells(4).Duration = 1
                Spells(4).Range = 99
                Spells(4).Speed = 1
                Spells(4).Blockable = False
                ' Same formula as InitSpells, clamped at 0 before CByte. At character level 10 and
                ' spell level 2 the cost is 8 + 20 - 6 = 22. MinManaCost gets the same value, so
                ' CastSpell's floor equals this cost.
                Spells(4).ManaCost = CByte(Math.Max(0, 8 + 2 * CharVar.Level - (3 * Spells(4).SpellLvl)))
                Spells(4).MinManaCost = CByte(Math.Max(0, 8 + 2 * CharVar.Level - (3 * Spells(4).SpellLvl)))

            Case "Inferno"
                Spells(6).SpellType = "Fire"
                Spells(6).SpellLvl += 1
                Spells(6).Duration = 1000
                Spells(6).Range = 3
                Spells(6).Speed = 1
                Spells(6).Blockable = False

            Case "Fire Wall"
                Spells(8).SpellType = "Fire"
                Spells(8).SpellLvl += 1
                ' Levels 1 to 4 give 16000, 24000, 32000 and 40000 ms.
                Spells(8).Duration = CInt((8 + (8 * Spells(8).SpellLvl)) * 1000)
                Spells(8).Range = 99
                Spells(8).Speed = 16 + 2 * Spells(17).SpellLvl
                Spells(8).Blockable = False

            Case "Telekinesis"
                Spells(9).SpellType = "Magic"
                Spells(9).SpellLvl += 1
                Spells(9).Duration = 1
                Spells(9).Range = 99
                Spells(9).Speed = 1
                Spells(9).Blockable = False

            Case "Lightning"
                Spells(10).SpellType = "Lightning"
                Spells(10).SpellLvl += 1
                Spells(10).Duration = CShort(((Spells(10).SpellLvl / 2) + 6) / 20)
                Spells(10).Range = 99
                Spells(10).Speed = 32
                Spells(10).Blockable = False

            Case "Town Portal"
                Spells(11).SpellType = "Town Portal"
                Spells(11).SpellLvl += 1
                Spells(11).Duration = 99
                Spells(11).Range = 99
                Spells(11).Speed = 1
                Spells(11).Blockable = False

            Case "Flash"
                Spells(12).SpellType = "Magic"
                Spells(12).SpellLvl += 1
                Spells(12).Duration = 1
                Spells(12).Range = 99
                Spells(12).Speed = 99
                Spells(12).Blockable = False

            Case "Stone Curse"
                Spells(13).SpellType = "Magic"
                Spells(13).SpellLvl += 1
                ' Level 1 gives 5600 ms and each level adds 800, so level 9 reaches 12000; level
                ' 10's 12800 is capped by the next line.
                Spells(13).Duration = CShort((4.8 + (0.8 * Spells(13).SpellLvl)) * 1000)
                If Spells(13).Duration > 12000 Then Spells(13).Duration = 12000 'maximum of 12sec
                Spells(13).Range = 99
                Spells(13).Speed = 99
                Spells(13).Blockable = False

            Case "Elemental"
                Spells(16).SpellType = "Fire"
                Spells(16).SpellLvl += 1
                Spells(16).Duration = 99
                Spells(16).Range = 99
                Spells(16).Speed = 16
                Spells(16).Blockable = True

            Case "Fireball"
                Spells(17).SpellType = "Fire"
                Spells(17).SpellLvl += 1
                Spells(17).Duration = 99
                Spells(17).Range = 99
                ' Fireball's speed uses its own new level: level 1 gives 18 and level 3 gives 22.
                Spells(17).Speed = 16 + 2 * Spells(17).SpellLvl
                Spells(17).Blockable = True

            Case "Flame Wave"
                Spells(18).SpellType = "Fire"
                Spells(18).SpellLvl += 1
                Spells(18).Duration = 99
                Spells(18).Range = 99
                Spells(18).Speed = 16
                Spells(18).Blockable = True

            Case "Chain Lightning"
                Spells(19).SpellType = "Lightning"
                Spells(19).SpellLvl += 1
                Spells(19).Duration = CShort(((Spells(19).SpellLvl / 2) + 6) / 20)
                ' Same growth as Charged Bolt: 2 + level.
                Spells(19).Range = 2 + Spells(19).SpellLvl
                Spells(19).Speed = 32
                Spells(19).Blockable = False

            Case "Apocalypse"
                Spells(24).SpellType = ""
                Spells(24).SpellLvl += 1
                Spells(24).Duration = 5
                Spells(24).Range = 99
                Spells(24).Speed = 99
                Spells(24).Blockable = True

            Case "Bone Spirit"
                Spells(25).SpellType = "Magic"
                Spells(25).SpellLvl += 1
                Spells(25).Duration = 1
                Spells(25).Range = 99
                Spells(25).Speed = 16
                Spells(25).Blockable = True

            Case "Blood Star"
                Spells(26).SpellType = "Magic"
                Spells(26).SpellLvl += 1
                Spells(26).Duration = 5
                Spells(26).Range = 99
                Spells(26).Speed = 16
                Spells(26).Blockable = True

        End Select

    End Sub

    ''' <summary>
    ''' Casts the spell selected by ActiveSpell. It prices the spell, refuses with a sound if mana
    ''' is short, spends the mana, then runs the effect for Healing, Telekinesis or Town Portal.
    ''' Mana is spent before any effect check, so a Telekinesis aimed at a monster or at an empty
    ''' cell still costs mana. Other spell indices only spend mana here.
    ''' </summary>
    Public Sub CastSpell()

        Dim ManaCost As Byte = Spells(ActiveSpell).ManaCost
        ' Cost drops by ManaSLvlDec for each spell level above 1. It is then scaled by class and
        ' floored at MinManaCost. Firebolt at level 3 for prefix "s": 6 - 0.5 * 2 = 5, then 5 *
        ' 0.5 = 2.5, which CByte rounds half to even to 2, and the floor lifts it to 3. A level
        ' reduction larger than the cost leaves 0, which the floor lifts to MinManaCost.
        ' WriteActiveSpellData repeats this calculation, and the two must stay in step.
        ManaCost = CByte(Math.Max(0, ManaCost - Spells(ActiveSpell).ManaSLvlDec * (Spells(ActiveSpell).SpellLvl - 1)))

        If CharVar.CharPrefix = "r" Then
            ' CByte rounds to nearest with halves to even, so a cost of 10 gives 7.5 and is stored
            ' as 8.
            ManaCost = CByte(ManaCost * 0.75)
        ElseIf CharVar.CharPrefix = "s" Then
            ManaCost = CByte(ManaCost * 0.5)
        End If

        If ManaCost < Spells(ActiveSpell).MinManaCost Then
            ManaCost = Spells(ActiveSpell).MinManaCost
        End If

        ' Checked after the floor, so the caster needs at least the final cost; CurrMana is left
        ' unchanged on refusal.
        If ManaCost > CharVar.CurrMana Then
            SoundPlay(CharVar.SoundPrefix & "\NoMana.wav")
            Exit Sub
        End If

        CharVar.CurrMana -= ManaCost
        DrawMainBottom(False)

        If ActiveSpell = 4 Then 'Healing

            Dim Rnd As New Random
            ' Random.Next excludes its upper bound, so the +1 makes GetSpellMax reachable and the
            ' heal covers the full range that WriteActiveSpellData shows.
            CharVar.CurrHP += CShort(Rnd.Next(GetSpellMin(4), GetSpellMax(4) + 1))

            ' Clamped so healing never raises HP above MaxHP.
            If CharVar.CurrHP > CharVar.MaxHP Then
                CharVar.CurrHP = CharVar.MaxHP
            End If

            DrawMainBottom(True)

        ElseIf ActiveSpell = 9 Then 'Telekinesis

            ' Converts the last ranged click from a screen position to a cell, then adds the
            ' screen's top-left map offset to get map coordinates.
            Dim Location As DiaMain.CellLoc = DiaMain.ClickCell(DiaMain.GameVars.RangedX, DiaMain.GameVars.RangedY)

            Dim TmpCX As Byte = CByte(DiaMain.GameVars.ScrLhsX + Location.x)
            Dim TmpCY As Byte = CByte(DiaMain.GameVars.ScrTopY + Location.y)

            ' A monster on the cell stops the spell after the mana is already spent.
            If GetMapSquare(TmpCX, TmpCY).HasMonster = True Then
                Exit Sub
            End If

            Dim AddOK As Boolean

            ' Treasure takes priority over doors and containers. It moves to the inventory only if
            ' AddToInv accepts it, and the cast ends either way.
            If GetMapSquare(TmpCX, TmpCY).Treasure <> 0 Then
                AddOK = GameMenus.AddToInv(GetMapSquare(TmpCX, TmpCY).Treasure)

                If AddOK = True Then
                    MapList(TmpCX, TmpCY).Treasure = 0
                    DiaMain.DrawMain(1)
                End If

                Exit Sub
            End If

            ' Each cast does one action: door states first, then the sarcophagus background, then
            ' containers by object code.
            If GetMapSquare(TmpCX, TmpCY).CellBg = 5 Then
                SoundPlay("obj\dooropen.wav")
                OpenDoor(TmpCX, TmpCY)
                DiaMain.DrawMain(1)
            ElseIf GetMapSquare(TmpCX, TmpCY).CellBg = 6 Then
                SoundPlay("obj\doorclos.wav")
                CloseDoor(TmpCX, TmpCY)
                DiaMain.DrawMain(1)
            ElseIf GetMapSquare(TmpCX, TmpCY).CellBg = 11 Then
                SoundPlay("obj\sarc.wav")
                ' Stores object code 13 for the cell, then generates one container item at twice
                ' the dungeon level.
                MapList(TmpCX, TmpCY).HasObject = 13
                AddTreasure(TmpCX, TmpCY, Items.GenerateContainerItem(CByte(DiaMain.GameVars.LevelNo * 2), "Sarc", TmpCX, TmpCY))
                DiaMain.DrawMain(1)

            ElseIf GetMapSquare(TmpCX, TmpCY).HasObject = 1 Or GetMapSquare(TmpCX, TmpCY).HasObject = 3 Or GetMapSquare(TmpCX, TmpCY).HasObject = 5 Then
                SoundPlay("obj\chest.wav")
                ' Adding 1 turns codes 1, 3 and 5 into 2, 4 and 6, which the chest test does not
                ' match, so the same cell does not open as a chest twice.
                MapList(TmpCX, TmpCY).HasObject += 1
                Dim Rnd As New Random
                ' A roll from 1 to 1000 picks the item count. The loop runs from 0 to that count
                ' inclusive, so a count of 2 adds three items.
                Dim ChestItems As Byte = Items.GetChestItemCount(CShort(Rnd.Next(1, 1001)), TmpCX, TmpCY)
                Dim i As Byte
                For i = 0 To ChestItems
                    AddTreasure(TmpCX, TmpCY, Items.GenerateContainerItem(DiaMain.GameVars.LevelNo, "Chest", TmpCX, TmpCY))
                Next
                DiaMain.DrawMain(1)

            ElseIf GetMapSquare(TmpCX, TmpCY).HasObject = 9 Then
                SoundPlay("obj\flipbook.wav")
                ' Code 9 becomes 10 here, and 11 becomes 12 in the next branch, so each shelf or
                ' stand gives one book.
                MapList(TmpCX, TmpCY).HasObject += 1
                AddTreasure(TmpCX, TmpCY, Items.GenerateBookItem(DiaMain.GameVars.LevelNo, "Shelf"))
                DiaMain.DrawMain(1)

            ElseIf GetMapSquare(TmpCX, TmpCY).HasObject = 11 Then
                SoundPlay("obj\flipscrl.wav")
                MapList(TmpCX, TmpCY).HasObject += 1
                AddTreasure(TmpCX, TmpCY, Items.GenerateBookItem(DiaMain.GameVars.LevelNo, "Stand"))
                DiaMain.DrawMain(1)

            End If


        ElseIf ActiveSpell = 11 Then 'Town Portal

            ' Places a portal at the character's map cell; the location AddPortal returns is the
            ' one recorded below.
            Dim PortalLoc As DiaMain.CellLoc = AddPortal((DiaMain.GameVars.CharX + DiaMain.GameVars.ScrLhsX), (DiaMain.GameVars.CharY + DiaMain.GameVars.ScrTopY))

            ' A single entry with x = -1 is an empty placeholder and is overwritten. Otherwise the
            ' array grows by one and the portal is appended: with two real entries, ReDim Preserve
            ' to index 2 gives three entries, and the new one goes at index 2.
            If SarcObj.Length = 1 And SarcObj(0).x = -1 Then
                SarcObj(0).x = PortalLoc.x
                SarcObj(0).y = PortalLoc.y
            Else
                ReDim Preserve SarcObj(SarcObj.Length)
                SarcObj(SarcObj.Length - 1).x = PortalLoc.x
                SarcObj(SarcObj.Length - 1).y = PortalLoc.y
            End If

            ' Records where and on which level the portal stands; CByte throws if the location is
            ' outside 0 to 255.
            DiaMain.GameVars.TPortalX = CByte(PortalLoc.x)
            DiaMain.GameVars.TPortalY = CByte(PortalLoc.y)

            DiaMain.GameVars.TPortalLvl = DiaMain.GameVars.LevelNo

            DiaMain.DrawMain(1)

        ElseIf ActiveSpell = 14 Then 'Phasing

        End If

    End Sub

    ''' <summary>
    ''' Draws the active spell's name, level, damage range and mana cost, and does nothing when no
    ''' spell is selected.
    ''' </summary>
    Public Sub WriteActiveSpellData()

        If ActiveSpell = -1 Then Exit Sub

        'Spell Name
        WriteGametext(Spells(ActiveSpell).SpellName, CShort(88 - 4 * (Spells(ActiveSpell).SpellName.Length / 2)), 27, 7, Color.White)

        'Spell Level & Damage
        WriteGametext("Level:    " & CStr(Spells(ActiveSpell).SpellLvl), 58, 39, 7, Color.White)
        ' Spells with no formula show "0 - 0", since both functions return 0 for them.
        WriteGametext("Damage:  " & CStr(GetSpellMin(CByte(ActiveSpell))) & " - " & CStr(GetSpellMax(CByte(ActiveSpell))), 58, 51, 7, Color.White)

        ' Same pricing steps as CastSpell, so the cost shown is what a cast will take.
        Dim ManaCost As Byte = Spells(ActiveSpell).ManaCost
        ManaCost = CByte(Math.Max(0, ManaCost - Spells(ActiveSpell).ManaSLvlDec * (Spells(ActiveSpell).SpellLvl - 1)))

        If CharVar.CharPrefix = "r" Then
            ManaCost = CByte(ManaCost * 0.75)
        ElseIf CharVar.CharPrefix = "s" Then
            ManaCost = CByte(ManaCost * 0.5)
        End If

        If ManaCost < Spells(ActiveSpell).MinManaCost Then
            ManaCost = Spells(ActiveSpell).MinManaCost
        End If

        WriteGametext("Mana:    " & CStr(ManaCost), 58, 63, 7, Color.White)

    End Sub

    ''' <summary>
    ''' Lower end of the damage or heal range for a spell index. Cases with no assignment, such as
    ''' 7, 9, 11 and 13 to 33, return 0, the function's default. VB cases do not fall through, so
    ''' the empty Case 7 never reaches Case 8's formula.
    ''' </summary>
    Public Function GetSpellMin(ByVal SpellType As Byte) As Short

        Select Case SpellType

            Case 1 'firebolt
                ' Magic counts at one eighth: spell level 2 with 20 magic gives 1 + 2 + 2.5 = 5.5,
                ' which CShort rounds to 6.
                GetSpellMin = CShort(1 + Spells(1).SpellLvl + (CharVar.CurrMag / 8))

            Case 2 ' charged bolt
                GetSpellMin = 1

            Case 3 ' holy bolt
                GetSpellMin = CShort(9 + CharVar.Level)

            Case 4, 5 ' healing, heal other
                Dim Multi As Double
                ' A prefix other than "w", "r" or "s" leaves Multi at 0, so the range becomes 0.
                If CharVar.CharPrefix = "w" Then
                    Multi = 2
                ElseIf CharVar.CharPrefix = "r" Then
                    Multi = 1.5
                ElseIf CharVar.CharPrefix = "s" Then
                    Multi = 1
                End If

                ' Prefix "w" at character level 5 and spell level 1 gives 2 * (1 + 5 + 1) = 14.
                ' Heal Other reads its own entry's level through SpellType.
                GetSpellMin = CShort(Multi * (1 + CharVar.Level + Spells(SpellType).SpellLvl))

            Case 6 ' inferno
                GetSpellMin = 3

            Case 7
            Case 8 ' Fire Wall
                GetSpellMin = CShort(4 + 2 * CharVar.Level)

            Case 9 ' Telekinesis

            Case 10 ' Lightning
                GetSpellMin = 4

            Case 11 'town portal
            Case 12 'flash
                ' Character level times 1.125 per spell level, then times 1.5. Level 10 with spell
                ' level 2 gives 10 * 1.265625 * 1.5 = 18.98, which rounds to 19.
                Dim d As Double = CharVar.Level
                Dim i As Byte
                For i = 1 To Spells(12).SpellLvl
                    d *= 1.125
                Next i
                d *= 1.5
                GetSpellMin = CShort(d)

            Case 13 ' stone curse
            Case 14 ' phasing
            Case 15 ' mana shield
            Case 16 'elemental
            Case 17 'Fireball
            Case 18 'Flame Wave
            Case 19 'Chain Lightning
            Case 20 ' Guardian
            Case 21 ' Nova
            Case 22 ' Golem
            Case 23 ' Teleport
            Case 24 ' Apocalypse
            Case 25 ' Bone Spirit
            Case 26 ' Blood Star
            Case 27 ' Lightning Wall
            Case 28 ' Immolation
            Case 29 'warp
            Case 30 ' Reflect
            Case 31 ' Berserk
            Case 32 ' Ring of Fire
            Case 33 ' Search
        End Select

    End Function

    ''' <summary>
    ''' Upper end of the range, case for case alongside GetSpellMin; cases with no assignment return
    ''' 0.
    ''' </summary>
    Public Function GetSpellMax(ByVal SpellType As Byte) As Short

        Select Case SpellType

            Case 1
                ' Spell level 2 with 20 magic gives 10 + 2 + 2.5 = 14.5, which CShort rounds half
                ' to even to 14.
                GetSpellMax = CShort(10 + Spells(1).SpellLvl + (CharVar.CurrMag / 8))

            Case 2 ' charged bolt
                GetSpellMax = CShort(1 + (CharVar.CurrMag / 4))
            Case 3 ' holy bolt
                GetSpellMax = CShort(18 + CharVar.Level)
            Case 4, 5 ' healing, heal other
                Dim Multi As Double
                If CharVar.CharPrefix = "w" Then
                    Multi = 2.0
                ElseIf CharVar.CharPrefix = "r" Then
                    Multi = 1.5
                ElseIf CharVar.CharPrefix = "s" Then
                    Multi = 1
                End If

                ' Prefix "w" at character level 5 and spell level 1 gives 2 * (10 + 20 + 6) = 72,
                ' so Healing there restores 14 to 72 before the MaxHP clamp.
                GetSpellMax = CShort(Multi * (10 + 4 * CharVar.Level + 6 * Spells(SpellType).SpellLvl))

            Case 6 ' Inferno
                ' Character level 5 gives 6 + 7.5 = 13.5, which CShort rounds to 14.
                GetSpellMax = CShort(6 + (3 * CharVar.Level / 2))

            Case 7
            Case 8 ' Fire Wall
                GetSpellMax = CShort(40 + 2 * CharVar.Level)
            Case 9 ' Telekinesis

            Case 10 ' Lightning
                GetSpellMax = CShort(4 + 2 * CharVar.Level)
            Case 11 'town portal
            Case 12 'flash
                Dim d As Double = CharVar.Level
                Dim i As Integer
                For i = 1 To Spells(12).SpellLvl
                    d *= 1.125
                Next i
                ' Twice the minimum before rounding: GetSpellMin's example gives 37.97 here, which
                ' rounds to 38.
                d *= 1.5 * 2
                GetSpellMax = CShort(d)

            Case 13 ' stone curse
            Case 14 ' phasing
            Case 15 ' mana shield
            Case 16 'elemental
            Case 17 'Fireball
            Case 18 'Flame Wave
            Case 19 'Chain Lightning
            Case 20 ' Guardian
            Case 21 ' Nova
            Case 22 ' Golem
            Case 23 ' Teleport
            Case 24 ' Apocalypse
            Case 25 ' Bone Spirit
            Case 26 ' Blood Star
            Case 27 ' Lightning Wall
            Case 28 ' Immolation
            Case 29 'warp
            Case 30 ' Reflect
            Case 31 ' Berserk
            Case 32 ' Ring of Fire
            Case 33 ' Search

        End Select

    End Function

    ''' <summary>
    ''' Cuts the current character's casting sheet into frames. The sheet is one row of
    ''' CharMagFrames * 8 frames, each 48 * ResType wide, and only every FrameSkip-th frame is kept.
    ''' With 20 frames and a FrameSkip of 2, the array has 80 entries, and frames 0, 2 and so on up
    ''' to 158 fill indices 0 to 79.
    ''' </summary>
    Public Sub LoadCharMagPics()

        Dim MagicPics As Image
        Dim CF As Byte


        ReDim CharMagic(CInt(((CharMagFrames * 8) / Diablo.FrameSkip) - 1))

        Dim MagFolder As String = CharVar.FolderPrefix & "\Mag\"

        ' Forces a collection so images released earlier are finalised before the large sheet is
        ' loaded.
        GC.Collect()
        GC.WaitForPendingFinalizers()

        MagicPics = DiabGetImage(MagFolder & CharVar.CharPrefix & CharVar.CharArmPrefix & CharMagPrefix & ".png")


        For CF = 0 To CByte((CharMagFrames * 8) - 1) Step Diablo.FrameSkip
            ' Frame CF starts at x = CF * 48 * ResType and spans the full sheet height.
            CharMagic(CInt(CF / Diablo.FrameSkip)) = GetPicSection(MagicPics, CShort(CF * (48 * Diablo.ResType)), 0, CShort(48 * Diablo.ResType), CShort(MagicPics.Height))
        Next

        MagicPics.Dispose()
        MagicPics = Nothing

        GC.Collect()
        GC.WaitForPendingFinalizers()

    End Sub

    ''' <summary>
    ''' Loads the active spell's missile frames into ActSpellPics. With no spell selected, or with
    ''' an empty or unset RangedPic, the array is sized but its entries stay Nothing.
    ''' </summary>
    Public Sub LoadCharMagRangedPics()

        If ActiveSpell = -1 Then
            ReDim ActSpellPics(0)
        Else
            ' SpellFrames + 1 slots, matching the inclusive loop below.
            ReDim ActSpellPics(Spells(ActiveSpell).SpellFrames)

            If Spells(ActiveSpell).RangedPic = "" Then GoTo Exit_Sub

            Dim i As Byte

            GC.Collect()
            GC.WaitForPendingFinalizers()

            For i = 0 To Spells(ActiveSpell).SpellFrames
                ' Pads the frame number to three digits, so frame 7 of Firebolt loads
                ' "Missiles\Fireball\Fire007.png" and frame 12 loads "Fire012.png".
                If i < 10 Then
                    ActSpellPics(i) = DiabGetImage(Spells(ActiveSpell).RangedPic & "00" & i & ".png")
                Else
                    ActSpellPics(i) = DiabGetImage(Spells(ActiveSpell).RangedPic & "0" & i & ".png")
                End If
            Next i

            GC.Collect()
            GC.WaitForPendingFinalizers()
        End If
Exit_Sub:
        ' Also reached by the GoTo, so RemSpells runs whether or not images were loaded.
        RemSpells()

    End Sub

    ''' <summary>
    ''' Restores spell state from Spell.dia in MainLoc. Spells must already be sized, since the loop
    ''' runs over Spells.Length, and the file must hold a header line plus one line per entry in
    ''' SaveSpells's field order. Only name, type, level, duration, range, speed and Blockable are
    ''' restored; the other fields keep their current values.
    ''' </summary>
    Public Sub LoadSpells()

        Dim SpellReader As New StreamReader(My.Forms.Diablo.MainLoc & "Spell.dia")

        Dim CharIndex, CommaIndex As Short
        Dim sData, Checker As String
        Dim i As Byte

        sData = SpellReader.ReadLine()
        CharIndex = 0
        ' InStr is 1-based, so a comma's position equals the 0-based start of the next field. For
        ' "3,ab," the first comma is at 2, giving Substring(0, 1) = "3"; then CharIndex is 2 and
        ' the next comma is at 5, giving Substring(2, 2) = "ab".
        CommaIndex = CShort(InStr(CharIndex + 1, sData, ",", CompareMethod.Binary))
        ActiveSpell = CSByte(sData.Substring(CharIndex, CommaIndex - CharIndex - 1))
        CharIndex = CommaIndex
        CommaIndex = CShort(InStr(CharIndex + 1, sData, ",", CompareMethod.Binary))
        CharMagPrefix = sData.Substring(CharIndex, CommaIndex - CharIndex - 1)
        CharIndex = CommaIndex
        CommaIndex = CShort(InStr(CharIndex + 1, sData, ",", CompareMethod.Binary))
        MagRangedPic = sData.Substring(CharIndex, CommaIndex - CharIndex - 1)
        CharIndex = CommaIndex
        ' The fourth header field, CharMagFrames, is not parsed.
        CommaIndex = CShort(Len(sData))

        For i = 0 To CByte(Spells.Length - 1)
            sData = SpellReader.ReadLine()
            CharIndex = 0
            CommaIndex = CShort(InStr(CharIndex + 1, sData, ",", CompareMethod.Binary))
            Spells(i).SpellName = sData.Substring(CharIndex, CommaIndex - CharIndex - 1)
            CharIndex = CommaIndex
            ' Skips the second field, SpellPic, by moving past its comma without reading it.
            CommaIndex = CShort(InStr(CharIndex + 1, sData, ",", CompareMethod.Binary))
            CharIndex = CommaIndex
            CommaIndex = CShort(InStr(CharIndex + 1, sData, ",", CompareMethod.Binary))
            Spells(i).SpellType = sData.Substring(CharIndex, CommaIndex - CharIndex - 1)
            CharIndex = CommaIndex
            CommaIndex = CShort(InStr(CharIndex + 1, sData, ",", CompareMethod.Binary))
            ' CByte, CInt and CShort throw on text that is not a number in range, which stops the
            ' load partway through the table.
            Spells(i).SpellLvl = CByte(sData.Substring(CharIndex, CommaIndex - CharIndex - 1))
            CharIndex = CommaIndex
            CommaIndex = CShort(InStr(CharIndex + 1, sData, ",", CompareMethod.Binary))
            Spells(i).Duration = CInt(sData.Substring(CharIndex, CommaIndex - CharIndex - 1))
            CharIndex = CommaIndex
            CommaIndex = CShort(InStr(CharIndex + 1, sData, ",", CompareMethod.Binary))
            Spells(i).Range = CByte(sData.Substring(CharIndex, CommaIndex - CharIndex - 1))
            CharIndex = CommaIndex
            CommaIndex = CShort(InStr(CharIndex + 1, sData, ",", CompareMethod.Binary))
            Spells(i).Speed = CShort(sData.Substring(CharIndex, CommaIndex - CharIndex - 1))
            CharIndex = CommaIndex
            CommaIndex = CShort(InStr(CharIndex + 1, sData, ",", CompareMethod.Binary))
            Checker = sData.Substring(CharIndex, CommaIndex - CharIndex - 1)

            ' Accepts "0" and "1" as well as the "True" or "False" text that SaveSpells writes.
            If Checker = "0" Then
                Spells(i).Blockable = False
            ElseIf Checker = "1" Then
                Spells(i).Blockable = True
            Else
                Spells(i).Blockable = CBool(sData.Substring(CharIndex, CommaIndex - CharIndex - 1))
            End If

            CharIndex = CommaIndex

            ' Skips PicName and RangedPic; SpellFrames after them is not parsed.
            CommaIndex = CShort(InStr(CharIndex + 1, sData, ",", CompareMethod.Binary))
            CharIndex = CommaIndex
            CommaIndex = CShort(InStr(CharIndex + 1, sData, ",", CompareMethod.Binary))
            CharIndex = CommaIndex
            CommaIndex = CShort(Len(sData))

        Next i

        SpellReader.Close()

    End Sub

    ''' <summary>
    ''' Writes the header and one line per Spells entry, overwriting Spell.dia. Fields are joined
    ''' with commas and not escaped, so a comma inside a name or path would shift every later field
    ''' when LoadSpells reads the line back.
    ''' </summary>
    Public Sub SaveSpells()

        Dim SpellWriter As New StreamWriter(My.Forms.Diablo.MainLoc & "Spell.dia", False)
        Dim sData As String
        Dim i As Byte

        ' Header fields in order: ActiveSpell, CharMagPrefix, MagRangedPic, CharMagFrames.
        sData = CStr(ActiveSpell) & ","
        sData = sData & CharMagPrefix & ","
        sData = sData & MagRangedPic & ","
        sData = sData & CStr(CharMagFrames)

        SpellWriter.Write(sData)
        ' A CR LF line end, which LoadSpells's ReadLine splits on.
        SpellWriter.Write(ChrW(13) & ChrW(10))

        ' Each line has eleven fields; LoadSpells depends on this order and on the comma that
        ' follows Blockable.
        For i = 0 To CByte(Spells.Length - 1)
            sData = Spells(i).SpellName & ","
            sData = sData & CStr(Spells(i).SpellPic) & ","
            sData = sData & Spells(i).SpellType & ","
            sData = sData & CStr(Spells(i).SpellLvl) & ","
            sData = sData & CStr(Spells(i).Duration) & ","
            sData = sData & CStr(Spells(i).Range) & ","
            sData = sData & CStr(Spells(i).Speed) & ","
            ' CStr of a Boolean gives "True" or "False", which LoadSpells handles in its CBool
            ' branch.
            sData = sData & CStr(Spells(i).Blockable) & ","
            sData = sData & Spells(i).PicName & ","
            sData = sData & Spells(i).RangedPic & ","
            sData = sData & CStr(Spells(i).SpellFrames)
            SpellWriter.Write(sData & ChrW(13) & ChrW(10))
        Next i

        SpellWriter.Close()
    End Sub

End Module
