Public Module Items
    Structure GroundItems
        'Holds the differance between a item on the ground and a magic 
        'item in your inventory, as you won't be able to look at the
        'description of a magic item on the ground.
        Dim GrItPic As Image
        Dim GrItName As String 'Does not have .png appended onto it
    End Structure
    Structure ItemType
        Dim ItType As String '4 letter code, e.g wepn
        Dim MinDam, MaxDam As Short
        Dim MinAC, MaxAC As Short
        Dim Durability As Short
        Dim Requirements As String 'String holding the attribute requirements
        Dim Value As Integer
        Dim qlvl As Byte
        Dim InvPicNo As Short 'Means just point to index 0 in array for the .png
        Dim GrPicNo As String 'Used for killed monsters' loot
        Dim InvWid, InvHei As Byte 'In slots, not pixels
        Dim TwoHanded As Boolean
        Dim ItemClass As Char 'Weapon, Chest etc
    End Structure
    Structure MagicItems
        Dim Title As String 'E.g of, E.g 'Of incineration'
        Dim MinValue, MaxValue As Short 'Size of extra damage
        Dim Occurance As String 'Place where it appears, i.e prefix/suffix
        Dim qLvl As Short 'Lowest clvl player has to be to see item
        Dim Steps As Integer
        Dim Min As Integer
        Dim Max As Integer
        Dim Range As Short 'Multiply by clvl to give maxlevel, divide by clvl to give minlevel
        Dim Multiplier As Integer 'Control rate at which it goes up, Range * clvl * multiplier
    End Structure
    ''' <summary>
    ''' Fields are in the same order as the columns of Item.dia read by LoadItems.
    ''' </summary>
    Structure ItemVar
        'Holds all variables for an item, not needed
        Dim ItType As String ' I.e wpn, arm
        Dim ItName As String
        Dim AC As Short
        Dim MinDam, MaxDam As Short
        Dim Count As Integer 'This is either count of the item, or the value (for gold)
        Dim CurrDurability As Short
        Dim Identified As Boolean
        Dim Affects As String 'Holds a string of all extras the item adds
        Dim Value As Integer
        Dim MagNo As Short 'Matches it up to extras info

    End Structure
    ''' <summary>
    ''' One row of MgAff.dia, with fields in the same order as its columns.
    ''' </summary>
    Structure ItemAffects
        Dim ItemListLocation As Short
        Dim IncMana, IncLife As Short
        Dim IncStr, IncMag, IncDex, IncVit As SByte 'Byte stores only positive values, need negative SByte
        Dim IncSpellLvl As SByte
        Dim IncDamage As Short 'Raw increase in damage (melee only)
        Dim LessDmgTaken As SByte
        Dim PercentAC As Short
        Dim PercentToHit As Short
        Dim PercentDamage As Short 'Increase in damage percent (melee only)
        Dim PercentStealLife, PercentStealMana As SByte
        Dim PercentDurability As Short 'Increases durability
        Dim FireDam As Short 'Raw damage in fire and lightning
        Dim FireRes As SByte
        Dim LightningDam As Short
        Dim LightningRes, MagicRes As SByte
    End Structure
    Public ItemList() As ItemVar 'Ground item list, difference to gr item list means
    'it can hold more than 1 of an item, e.g 100 gold in 1 item
    Public ItemAff() As ItemAffects
    Dim ItType() As ItemType
    ''' <summary>
    ''' Reads Item.dia into ItemList, then MgAff.dia into ItemAff, replacing whatever they held
    ''' before. Each non-comment line becomes one entry in file order, so an index counts data lines
    ''' and skips comment lines.
    ''' </summary>
    Public Sub LoadItems()
        'This sub loads the items file
        ReDim ItemList(0)
        Dim i As Short = 0
        Dim textperusal As System.IO.StreamReader
        ' MainLoc is joined straight onto the file name, so it must already end in a path
        ' separator.
        textperusal = New System.IO.StreamReader(Diablo.MainLoc & "Item.dia")
        Do Until textperusal.EndOfStream
            Dim ComLine As String = textperusal.ReadLine()
            ' Only the first character is checked, so a blank line is parsed as data and throws. A
            ' line with spaces before the apostrophe is also parsed as data.
            If Not Left(ComLine, 1) = "'" Then 'If it's not a comment
                ReDim Preserve ItemList(i)
                ' FirstComm is the 0-based start of the current field, and InStr returns the
                ' 1-based position of the next comma, so the field length is NextComm - FirstComm
                ' - 1. For "wepn,Sword,..." the comma is at 5, giving Substring(0, 4) = "wepn",
                ' and FirstComm becomes 5, the index of "S".
                Dim FirstComm As Short = 0
                ' Positions are held as Short, so a line longer than 32767 characters overflows.
                Dim NextComm As Short
                ' A missing comma makes InStr return 0, which makes the length negative and
                ' Substring throw, so every data line needs all eleven fields. There is no
                ' quoting, so no text field may hold a comma.
                NextComm = InStr((FirstComm + 1), ComLine, ",")
                ItemList(i).ItType = ComLine.Substring((FirstComm), NextComm - FirstComm - 1)
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ItemList(i).ItName = ComLine.Substring(FirstComm, NextComm - FirstComm - 1)
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ItemList(i).AC = CShort(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ItemList(i).MinDam = CShort(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ItemList(i).MaxDam = CShort(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ItemList(i).Count = CInt(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ItemList(i).CurrDurability = CShort(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ' "0" and "1" are matched as text first. Anything else goes to CBool, which
                ' accepts "True" or "False" and throws InvalidCastException on text it cannot
                ' convert.
                If ComLine.Substring(FirstComm, NextComm - FirstComm - 1) = "0" Then
                    ItemList(i).Identified = False
                ElseIf ComLine.Substring(FirstComm, NextComm - FirstComm - 1) = "1" Then
                    ItemList(i).Identified = True
                Else
                    ItemList(i).Identified = CBool(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                End If
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ItemList(i).Affects = ComLine.Substring(FirstComm, NextComm - FirstComm - 1)
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ItemList(i).Value = CInt(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                FirstComm = NextComm
                ' The last field runs to the end of the line, so a trailing comma becomes part of
                ' it and its conversion fails.
                NextComm = Len(ComLine)
                ItemList(i).MagNo = CShort(ComLine.Substring(FirstComm, NextComm - FirstComm))
                i = i + 1
            End If
        Loop
        textperusal.Close()
        ' Same layout rules as the item file, but with twenty-one fields. ItemAff also keeps one
        ' default element when the file has no data lines.
        ReDim ItemAff(0)
        i = 0
        textperusal = New System.IO.StreamReader(Diablo.MainLoc & "MgAff.dia")
        Do Until textperusal.EndOfStream
            Dim ComLine As String = textperusal.ReadLine()
            If Not Left(ComLine, 1) = "'" Then 'If it's not a comment
                ReDim Preserve ItemAff(i)
                Dim FirstComm As Short = 0
                Dim NextComm As Short
                NextComm = InStr((FirstComm + 1), ComLine, ",")
                ItemAff(i).ItemListLocation = CShort(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ItemAff(i).IncMana = CShort(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ItemAff(i).IncLife = CShort(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ' CSByte fields take -128 to 127 and CShort fields take -32768 to 32767. A value
                ' outside its range throws OverflowException.
                ItemAff(i).IncStr = CSByte(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ItemAff(i).IncMag = CSByte(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ItemAff(i).IncDex = CSByte(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ItemAff(i).IncVit = CSByte(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ItemAff(i).IncSpellLvl = CSByte(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ItemAff(i).IncDamage = CShort(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ItemAff(i).LessDmgTaken = CSByte(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ItemAff(i).PercentAC = CShort(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ItemAff(i).PercentToHit = CShort(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ItemAff(i).PercentDamage = CShort(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ItemAff(i).PercentStealLife = CSByte(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ItemAff(i).PercentStealMana = CSByte(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ItemAff(i).PercentDurability = CShort(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ItemAff(i).FireDam = CShort(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ItemAff(i).FireRes = CSByte(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ItemAff(i).LightningDam = CShort(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                FirstComm = NextComm
                NextComm = InStr(FirstComm + 1, ComLine, ",")
                ItemAff(i).LightningRes = CSByte(ComLine.Substring(FirstComm, NextComm - FirstComm - 1))
                FirstComm = NextComm
                NextComm = Len(ComLine)
                ItemAff(i).MagicRes = CSByte(ComLine.Substring(FirstComm, NextComm - FirstComm))
                i = i + 1
            End If
        Loop
        textperusal.Close()
    End Sub
End Module
