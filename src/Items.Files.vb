Partial Public Module Items
    Public Sub LoadItType()
        ' Both arrays must be present to skip loading. If only one is loaded, both are rebuilt
        ' from scratch below, so the unique rows are never appended to ItType a second time.
        If Not (ItType Is Nothing) And Not (Unique Is Nothing) Then
            Exit Sub
        End If

        ' Reset to a single element. If the file has no data lines, ItType is left with that one
        ' default entry.
        ReDim ItType(0)
        Dim n As Short = 0
        ' BaseIt.dia lines hold fifteen fields: ItType, MinDam, MaxDam, MinAC, MaxAC, Durability,
        ' Requirements, Value, qlvl, InvPicNo, GrPicNo, InvWid, InvHei, TwoHanded and ItemClass.
        Dim objReader As New System.IO.StreamReader(Diablo.MainLoc & "\Data\BaseIt.dia")
        Dim st, fn As Short
        Dim line As String

        Do While Not objReader.EndOfStream
            line = objReader.ReadLine()
            ' Only lines starting with an apostrophe are skipped. Any other line, a blank one
            ' included, must hold all fields, or InStr returns 0, Substring gets a negative length
            ' and throws.
            If Left(line, 1) <> "'" Then
                ' Grows the array by one element per data line and keeps the earlier entries.
                ReDim Preserve ItType(n)
                st = 0
                ' InStr is 1-based, so fn - st - 1 is the field length. For "Axe,4,..." fn is 4
                ' and Substring(0, 3) gives "Axe". st then becomes 4, the 0-based index just past
                ' the comma, and InStr(5, ...) starts searching at that same character.
                fn = CShort(InStr(st + 1, line, ","))
                ItType(n).ItType = line.Substring(st, fn - st - 1)
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                ItType(n).MinDam = CShort(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                ItType(n).MaxDam = CShort(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                ItType(n).MinAC = CShort(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                ItType(n).MaxAC = CShort(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                ItType(n).Durability = CShort(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                ItType(n).Requirements = line.Substring(st, fn - st - 1)
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                ItType(n).Value = CInt(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                ' CByte and CShort throw on text that is not a number or is out of range, such as
                ' a qlvl above 255.
                ItType(n).qlvl = CByte(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                ItType(n).InvPicNo = CShort(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                ItType(n).GrPicNo = line.Substring(st, fn - st - 1)
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                ItType(n).InvWid = CByte(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                ItType(n).InvHei = CByte(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                ' CBool accepts "True" or "False", or a numeric string where any nonzero number
                ' gives True.
                ItType(n).TwoHanded = CBool(line.Substring(st, fn - st - 1))
                st = fn
                ' The final field has no trailing comma, so its end is the line length rather than
                ' a comma position.
                fn = CShort(Len(line))
                ' CChar keeps only the first character of the remaining text.
                ItType(n).ItemClass = CChar(line.Substring(st, fn - st))
                n = CShort(n + 1)
            End If
        Loop
        objReader.Close()

        ReDim Unique(0)
        n = 0
        ' Unique.dia uses the same fifteen-field layout and comment-line rule as BaseIt.dia.
        objReader = New System.IO.StreamReader(Diablo.MainLoc & "\Data\Unique.dia")

        Do While Not objReader.EndOfStream
            line = objReader.ReadLine()
            If Left(line, 1) <> "'" Then
                ReDim Preserve Unique(n)
                st = 0
                fn = CShort(InStr(st + 1, line, ","))
                Unique(n).ItType = line.Substring(st, fn - st - 1)
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                Unique(n).MinDam = CShort(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                Unique(n).MaxDam = CShort(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                Unique(n).MinAC = CShort(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                Unique(n).MaxAC = CShort(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                Unique(n).Durability = CShort(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                Unique(n).Requirements = line.Substring(st, fn - st - 1)
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                Unique(n).Value = CInt(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                Unique(n).qlvl = CByte(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                Unique(n).InvPicNo = CShort(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                Unique(n).GrPicNo = line.Substring(st, fn - st - 1)
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                Unique(n).InvWid = CByte(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                Unique(n).InvHei = CByte(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                Unique(n).TwoHanded = CBool(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(Len(line))
                Unique(n).ItemClass = CChar(line.Substring(st, fn - st))

                ' Using ItType.Length as the new upper bound adds exactly one slot. For example,
                ' length 40 becomes 41, with the new slot at index 40.
                ReDim Preserve ItType(ItType.Length)
                ItType(ItType.Length - 1) = Unique(n)
                ' The entry appended to ItType gets qlvl 255, the largest Byte value, whatever the
                ' file row held.
                ItType(ItType.Length - 1).qlvl = 255
                n = CShort(n + 1)
            End If
        Loop
        objReader.Close()
    End Sub

    Public Sub LoadPrefix()
        ' Returns without reading if Prefix already holds data, so Prefix.dia is parsed once per
        ' run.
        If Prefix IsNot Nothing Then
            Exit Sub
        End If

        ' If the file holds only comment lines, Prefix stays a single default entry.
        ReDim Prefix(0)
        Dim n As Short = 0
        Dim objReader As New System.IO.StreamReader(Diablo.MainLoc & "\Data\Prefix.dia")

        Do While Not objReader.EndOfStream
            Dim st, fn As Short
            Dim line As String = objReader.ReadLine()
            ' Each data line has ten fields. Title, MinValue, MaxValue, Occurance and qLvl are
            ' required. Steps, Min, Max and Range may be left empty. Multiplier runs to the end of
            ' the line.
            If Left(line, 1) <> "'" Then
                ReDim Preserve Prefix(n)
                st = 0
                fn = CShort(InStr(st + 1, line, ","))
                Prefix(n).Title = line.Substring(st, fn - st - 1)
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                Prefix(n).MinValue = CShort(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                Prefix(n).MaxValue = CShort(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                Prefix(n).Occurance = line.Substring(st, fn - st - 1)
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                Prefix(n).qLvl = CShort(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                ' Two adjacent commas yield a zero-length substring. It is stored as 0 because
                ' CInt would throw on empty text.
                If line.Substring(st, fn - st - 1) = "" Then
                    Prefix(n).Steps = 0
                Else
                    Prefix(n).Steps = CInt(line.Substring(st, fn - st - 1))
                End If
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                If line.Substring(st, fn - st - 1) = "" Then
                    Prefix(n).Min = 0
                Else
                    Prefix(n).Min = CInt(line.Substring(st, fn - st - 1))
                End If
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                If line.Substring(st, fn - st - 1) = "" Then
                    Prefix(n).Max = 0
                Else
                    Prefix(n).Max = CInt(line.Substring(st, fn - st - 1))
                End If
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                If line.Substring(st, fn - st - 1) = "" Then
                    Prefix(n).Range = 0
                Else
                    ' Range is stored as a Short, so values beyond 32767 throw.
                    Prefix(n).Range = CShort(line.Substring(st, fn - st - 1))
                End If
                st = fn
                fn = CShort(Len(line))
                ' Multiplier has no empty-text check, so this last field must always contain a
                ' number.
                Prefix(n).Multiplier = CInt(line.Substring(st, fn - st))
                n = CShort(n + 1)
            End If
        Loop
        objReader.Close()
    End Sub

    Public Sub LoadSuffix()
        ' Returns without reading if Suffix already holds data.
        If Suffix IsNot Nothing Then
            Exit Sub
        End If

        ReDim Suffix(0)
        Dim n As Short = 0
        Dim objReader As New System.IO.StreamReader(Diablo.MainLoc & "\Data\Suffix.dia")

        Do While Not objReader.EndOfStream
            Dim st, fn As Short
            Dim line As String = objReader.ReadLine()
            ' Suffix.dia uses the same ten-field layout, comment rule and empty-field defaults of
            ' 0 as Prefix.dia.
            If Left(line, 1) <> "'" Then
                ReDim Preserve Suffix(n)
                st = 0
                fn = CShort(InStr(st + 1, line, ","))
                Suffix(n).Title = line.Substring(st, fn - st - 1)
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                Suffix(n).MinValue = CShort(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                Suffix(n).MaxValue = CShort(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                Suffix(n).Occurance = line.Substring(st, fn - st - 1)
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                Suffix(n).qLvl = CShort(line.Substring(st, fn - st - 1))
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                If line.Substring(st, fn - st - 1) = "" Then
                    Suffix(n).Steps = 0
                Else
                    Suffix(n).Steps = CInt(line.Substring(st, fn - st - 1))
                End If
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                If line.Substring(st, fn - st - 1) = "" Then
                    Suffix(n).Min = 0
                Else
                    Suffix(n).Min = CInt(line.Substring(st, fn - st - 1))
                End If
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                If line.Substring(st, fn - st - 1) = "" Then
                    Suffix(n).Max = 0
                Else
                    Suffix(n).Max = CInt(line.Substring(st, fn - st - 1))
                End If
                st = fn
                fn = CShort(InStr(st + 1, line, ","))
                If line.Substring(st, fn - st - 1) = "" Then
                    Suffix(n).Range = 0
                Else
                    Suffix(n).Range = CShort(line.Substring(st, fn - st - 1))
                End If
                st = fn
                fn = CShort(Len(line))
                ' As in LoadPrefix, the final Multiplier field must be numeric and runs to the end
                ' of the line.
                Suffix(n).Multiplier = CInt(line.Substring(st, fn - st))
                n = CShort(n + 1)
            End If
        Loop
        objReader.Close()
    End Sub

    Public Sub SaveItems()
        ' False means an existing file is overwritten, not appended to. The name is joined
        ' directly to MainLoc with no separator added here, unlike the loaders' "\Data\" paths, so
        ' MainLoc's own ending decides where the file lands.
        Dim objWriter As New System.IO.StreamWriter(Diablo.MainLoc & "Item.dia", False)
        Dim str As String, n As Short

        ' Writes one line per ItemList element, with eleven fields in fixed order. Values become
        ' text through & and are written without quoting, so a comma inside ItName or another text
        ' value adds an extra field to that line.
        For n = 0 To ItemList.Length - 1
            str = ItemList(n).ItType & ","
            str = str & ItemList(n).ItName & ","
            str = str & ItemList(n).AC & ","
            str = str & ItemList(n).MinDam & ","
            str = str & ItemList(n).MaxDam & ","
            str = str & ItemList(n).Count & ","
            str = str & ItemList(n).CurrDurability & ","
            ' A Boolean written through & appears as True or False.
            str = str & ItemList(n).Identified & ","
            str = str & ItemList(n).Affects & ","
            str = str & ItemList(n).Value & ","
            ' MagNo ends the record with no trailing comma.
            str = str & ItemList(n).MagNo
            ' vbNewLine is a carriage return plus line feed, so each record sits on its own line.
            objWriter.Write(str & vbNewLine)
        Next
        objWriter.Close()

        ' The second file is also overwritten, and its name is joined to MainLoc the same way as
        ' Item.dia.
        objWriter = New System.IO.StreamWriter(Diablo.MainLoc & "MgAff.dia", False)

        For n = 0 To ItemAff.Length - 1
            ' Writes twenty-one fields per ItemAff element, starting with ItemListLocation. The
            ' order of these lines is the column order of MgAff.dia, so reordering them changes
            ' the file layout.
            str = ItemAff(n).ItemListLocation & ","
            str = str & ItemAff(n).IncMana & ","
            str = str & ItemAff(n).IncLife & ","
            str = str & ItemAff(n).IncStr & ","
            str = str & ItemAff(n).IncMag & ","
            str = str & ItemAff(n).IncDex & ","
            str = str & ItemAff(n).IncVit & ","

            str = str & ItemAff(n).IncSpellLvl & ","
            str = str & ItemAff(n).IncDamage & ","
            str = str & ItemAff(n).LessDmgTaken & ","
            str = str & ItemAff(n).PercentAC & ","
            str = str & ItemAff(n).PercentToHit & ","
            str = str & ItemAff(n).PercentDamage & ","
            str = str & ItemAff(n).PercentStealLife & ","

            str = str & ItemAff(n).PercentStealMana & ","
            str = str & ItemAff(n).PercentDurability & ","
            str = str & ItemAff(n).FireDam & ","
            str = str & ItemAff(n).FireRes & ","
            str = str & ItemAff(n).LightningDam & ","
            str = str & ItemAff(n).LightningRes & ","
            ' MagicRes closes the record without a trailing comma, like MagNo in Item.dia.
            str = str & ItemAff(n).MagicRes
            objWriter.Write(str & vbNewLine)
        Next
        objWriter.Close()
    End Sub

End Module
