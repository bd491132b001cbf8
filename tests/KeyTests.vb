Imports System.Reflection
Imports DbConverter

''' <summary>
''' The rules by which each key number of Specifications.xlsx converts a value, both ways: the main
''' form's SetInsertData (a Ver.6 text value to the SQL of a Ver.5.3 field) and SetSwDataExt (a
''' Ver.5.3 field to a Ver.6 text column).
''' </summary>
Public Class KeyTests

    ''' <summary>
    ''' Each test gets its own form, never shown; Invoke reaches its private methods by reflection.
    ''' </summary>
    Private ReadOnly form As New DbConverter.DbConverter()

    Private Function Invoke(ByVal name As String, ParamArray args() As Object) As Object
        Return GetType(DbConverter.DbConverter).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, args)
    End Function

    ''' <summary>
    ''' A text value, quoted as in a Ver.6 file, to the SQL that Ver.6→5.3 inserts.
    ''' </summary>
    Private Function ToTable(ByVal key As Integer, ByVal type As String, ByVal text As String, Optional ByVal openFlag As String = "0", Optional ByVal maxLength As Integer = 0) As String
        ' Index 0 stays blank; index 1 describes the field that SetInsertData is told to convert.
        gExcelDesignData = {New EXCEL_DESIGN_DATA, New EXCEL_DESIGN_DATA With {.CatchNo = key, .DataType = type, .MaxLength = maxLength}}
        ' Numbers come back bare and texts in single quotes.
        Return Invoke("SetInsertData", 1, """" & text & """", openFlag)
    End Function

    ''' <summary>
    ''' Field itemNo of a row, as ReadMdb keeps it, to the text column that Ver.5.3→6 writes.
    ''' </summary>
    Private Function ToText(ByVal key As Integer, ByVal itemNo As Integer, ByVal row As String, Optional ByVal type As String = "S") As String
        ' row is the record's fields joined with trailing commas; itemNo picks one, counting from
        ' 1, and the result is a quoted column plus a comma.
        Return Invoke("SetSwDataExt", "", key, itemNo, row, type)
    End Function

    <Fact>
    Public Sub CodeMappingsAreOneBasedButSchoolIsZeroBased()
        ' Names are trimmed, and an unknown event gives 0, the same number that school 幼児 gets.
        Assert.Equal(1, TextToCode_Event(" 自由形 "))
        Assert.Equal("メドレーリレー", CodeToText_Event(7))
        Assert.Equal(0, TextToCode_Event("水中歩行"))
        Assert.Equal(3, TextToCode_Dist("100m"))
        Assert.Equal(6, TextToCode_Heat("決勝"))
        Assert.Equal("混成", CodeToText_Sex(3))
        Assert.Equal(0, TextToCode_School("幼児"))
        Assert.Equal(1, TextToCode_School("学童"))
        Assert.Equal(5, TextToCode_School("不明"))
        Assert.Equal("高専", CodeToText_School(6))
    End Sub

    <Fact>
    Public Sub CodeKeysConvertBothWays()
        ' Key 2 pads the distance to five characters; key 5 turns code 0 into 幼児.
        Assert.Equal({"'背泳ぎ'", "'  50m'", "'タイム決勝'", "'女子'", "'幼児'"},
                     {ToTable(1, "S", "2"), ToTable(2, "S", "2"), ToTable(3, "S", "3"), ToTable(4, "S", "2"), ToTable(5, "S", "0")})
        ' ToText(2, 2, "x, 100m,") reads the second field, " 100m", and gives code 3.
        Assert.Equal({"""2"",", """3"",", """3"",", """2"",", """1"","},
                     {ToText(1, 1, "背泳ぎ,"), ToText(2, 2, "x, 100m,"), ToText(3, 1, "タイム決勝,"), ToText(4, 1, "女子,"), ToText(5, 1, "学童,")})
    End Sub

    <Fact>
    Public Sub NumberKeysConvertBothWays()
        ' Key 16 turns 0 into 1, key 18 pads to four with empty as 0, key 25 maps 10 to 8 and 13
        ' to 9, and key 0 leaves a non-number such as 1a quoted.
        Assert.Equal({"'1'", "3", "'  12'", "'   0'", "'1'", "'2'", "'1'", "'0'", "'8'", "'9'", "3", "'0'", "12", "'1a'", "1", "0"},
                     {ToTable(16, "I", "0"), ToTable(16, "I", "3"), ToTable(18, "I", "12"), ToTable(18, "I", ""),
                      ToTable(20, "I", "True"), ToTable(20, "I", "False"), ToTable(21, "I", "True"), ToTable(21, "I", ""),
                      ToTable(25, "I", "10"), ToTable(25, "I", "13"), ToTable(25, "I", "3"), ToTable(0, "I", ""),
                      ToTable(0, "I", "12"), ToTable(0, "I", "1a"), ToTable(0, "B", "True"), ToTable(0, "B", "")})
        ' With itemNo 0, the result is 0 whatever the row holds.
        Assert.Equal({"""0"",", """3"",", """True"",", """False"",", """1"",", """2"",", """0"",", """0"","},
                     {ToText(16, 1, "1,"), ToText(16, 1, "3,"), ToText(21, 1, "1,"), ToText(21, 1, "0,"),
                      ToText(28, 2, "1,0,"), ToText(28, 2, "1,2,"), ToText(0, 1, ",", "I"), ToText(0, 0, "5,")})
    End Sub

    <Fact>
    Public Sub StringKeysPadAndCutAtBytes()
        ' Widths count Shift-JIS bytes: with maxLength 3, "aあb" keeps a (1 byte) and あ (2 bytes)
        ' and drops b, and ヤマダ, six bytes, gets five spaces.
        Assert.Equal({"'大会 名'", "' '", "'     ヤマダ'", "'  東京SC'", "'  1'", "''", "'    1'", "'aあ'", "'自由 形'"},
                     {ToTable(7, "S", "大会 名"), ToTable(7, "S", ""), ToTable(17, "S", "ヤマダ"), ToTable(19, "S", "東京SC"),
                      ToTable(22, "S", "1"), ToTable(22, "S", ""), ToTable(23, "S", "1"),
                      ToTable(0, "S", "aあb", maxLength:=3), ToTable(0, "S", "自由 形")})
        ' Key 30 trims a text's trailing spaces but keeps them for type I.
        Assert.Equal({"""主催"",", """  5 "",", """    1"","}, {ToText(30, 1, "主催  ,"), ToText(30, 1, "  5 ,", "I"), ToText(0, 1, "    1,")})
    End Sub

    <Fact>
    Public Sub FixedKeysWriteTheirValueToText()
        ' GameNo is set by reflection so key 8 has a value to write; key 15 writes itemNo and
        ' ignores the row.
        GetType(DbConverter.DbConverter).GetField("GameNo", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(form, 7)
        Assert.Equal({"""7"",", """"",", """0"",", """False"",", """6"","},
                     {ToText(8, 0, ""), ToText(9, 0, ""), ToText(10, 0, ""), ToText(14, 0, ""), ToText(15, 6, "")})
    End Sub

    <Fact>
    Public Sub OpenEntriesFollowTheOpenFlag()
        ' With flag 1, key 24 gives 4 whatever the value; with flag 0, each status code gets a
        ' two-letter prefix.
        Assert.Equal({"'4'", "2", "'0'", "'OPEN'", "'35.10'", "'OP   OP'", "'DS   DNS'", "'DQ   DSQ'", "'DF   DNF'"},
                     {ToTable(24, "I", "0", "1"), ToTable(24, "I", "2"), ToTable(24, "I", ""), ToTable(26, "S", "35.10", "1"), ToTable(26, "S", "35.10"),
                      ToTable(27, "S", "", "1"), ToTable(27, "S", "DNS"), ToTable(27, "S", "DSQ"), ToTable(27, "S", "DNF")})
        ' Key 24 sets the flag for the rest of the row: 26 and 27 then write nothing and 29 writes it.
        Assert.Equal({"""0"",", """"",", """"",", """1"",", """2"",", """35.10"",", """0"","},
                     {ToText(24, 1, "4,"), ToText(26, 1, "OPEN,"), ToText(27, 1, "OP   OP,"), ToText(29, 0, ""),
                      ToText(24, 1, "2,"), ToText(26, 1, "35.10,"), ToText(29, 0, "")})
    End Sub

    <Fact>
    Public Sub LapFieldsSplitIntoTwentyColumns()
        ' itemNo 2 is the lap field.
        Dim columns As String = ToText(13, 2, "1,   14.50    29.87 ,")
        ' Split gives 21 pieces: 20 quoted columns (two laps, then 18 empty) and the empty text
        ' after the final comma.
        Assert.Equal({"""   14.50""", """   29.87"""}.Concat(Enumerable.Repeat("""""", 18)).Concat({""}), columns.Split(","c))
        ' itemNo 0 writes nothing.
        Assert.Equal("", ToText(13, 0, ""))
    End Sub

    <Fact>
    Public Sub Keys11And12FilterTheTableByRecordClass()
        Dim filter = Function(key As Integer)
                         ' The key sits in entry 2, the only entry given one.
                         gExcelDesignData = {New EXCEL_DESIGN_DATA, New EXCEL_DESIGN_DATA, New EXCEL_DESIGN_DATA With {.CatchNo = key}}
                         Return Invoke("ExtSql")
                     End Function
        ' Key 11 keeps classes 0 to 99 and key 12 keeps 100 to 999, while key 13 adds no WHERE.
        Assert.Equal(" WHERE 記録区分番号>=0 and 記録区分番号<=99", filter(11))
        Assert.Equal(" WHERE 記録区分番号>99 and 記録区分番号<1000", filter(12))
        Assert.Equal("", filter(13))
    End Sub

End Class
