Imports System.IO

''' <summary>
''' Convert clicks a button and answers message boxes in order, so each returned list checks the
''' dialogs shown and, by its length, where a run stopped.
''' </summary>
Public Class ConversionTests

    ''' <summary>
    ''' Every run shows its confirmation first, before any input is checked.
    ''' </summary>
    Private Const Ver6To53 As String = "Ver.6→Ver.5.3の変換を行います。現在データがある場合にはすべてクリアされ元には戻せません。"
    Private Const Ver53To6 As String = "Ver.5.3→Ver.6の変換を行います。"
    ''' <summary>
    ''' Only a finished run shows this; stopped runs end without it.
    ''' </summary>
    Private Const Done As String = "変換が完了しました。"

    <Fact>
    Public Sub Ver6ToVer53FillsANewMeetDatabase()
        Dim folder As String = NewFolder()
        WriteVer6Files(folder)
        ' Swim03 matches meet number 3, which begins every Ver.6 line; the file is missing here,
        ' and the run makes it.
        Dim mdb As String = Path.Combine(folder, "Swim03.mdb")

        Assert.Equal({Ver6To53, Done}, Convert(Function(f) f.Btn6to53, mdb, folder, "OK", "OK"))

        ' Text columns 2 to 7 are stored; the meet number and the last three columns are not.
        Assert.Equal({"春季記録会", "市民プール", "水泳協会", "2025/05/03", "8", "True"}, QueryRow(mdb, "SELECT * FROM 大会設定"))
        ' Each lap is right-aligned to eight characters plus a space, so 20 laps fill 180: four
        ' laps take 36 and spaces the other 144.
        Dim laps As String = "   15.20    32.10    48.90  1:05.32 " & Space(144)
        ' The rank is padded to five characters, 10 becomes 8 and True becomes 1, as the per-key
        ' rules in KeyTests show.
        Assert.Equal({"1", "1", "3", "101", "1", "    1", "1:05.32", "", "0", "8", "1", "0", "1", "0", "1", laps, Space(180)},
                     QueryRow(mdb, "SELECT * FROM 記録マスター WHERE 選手番号 = ?", 101).Take(17))
        ' The open entry's time, 35.10, is not kept.
        Assert.Equal({"OPEN", "OP   OP", "4"}, QueryRow(mdb, "SELECT タイム, タイム文字, オープン FROM 記録マスター WHERE 選手番号 = ?", 102))
        Assert.Equal({"DS   DNS", "1", "棄権"}, QueryRow(mdb, "SELECT タイム文字, 棄権, 備考 FROM 記録マスター WHERE 選手番号 = ?", 103))
        Assert.Equal({"100", "1", "2:01.55", "5"}, QueryRow(mdb, "SELECT 記録区分番号, 順位, タイム, 競技番号 FROM 記録マスター WHERE 選手番号 = ?", 201))
        Assert.Equal({"  ヤマダタロウ", "  東京SC", "1", "  12"}, QueryRow(mdb, "SELECT カナ名, 所属名, 学年, 登録番号 FROM 選手マスター WHERE 選手番号 = ?", 101))
        ' No text file feeds 種目マスター, yet it gets seven rows.
        Assert.Equal({"7"}, QueryRow(mdb, "SELECT COUNT(*) FROM 種目マスター"))
    End Sub

    <Fact>
    Public Sub Ver53ToVer6WritesTheMeetsTextFiles()
        Dim folder As String = NewFolder()
        Dim mdb As String = Path.Combine(folder, "Swim04.mdb")
        MakeVer53Meet(mdb)

        Assert.Equal({Ver53To6, Done}, Convert(Function(f) f.Btn53to6, mdb, folder, "OK", "OK"))

        Dim read = Function(name As String) File.ReadAllLines(Path.Combine(folder, "4", name), ShiftJis).Skip(1)
        ' The last three values come from fixed keys.
        Assert.Equal({Line(10, "4", "秋季大会", "県営プール", "水泳連盟", "2025/10/12", "10", "False", "", "False", "6")}, read("大会設定.txt"))
        ' Texts become codes: リレー→6, " 200m"→4, 決勝→6, 男子→1, 中学→2.
        Assert.Equal({Line(10, "4", "1", "1", "1", "2", "6", "2", "3", "1", "0"), Line(10, "4", "2", "4", "6", "4", "6", "1", "2", "1", "0")}, read("プログラム.txt"))
        ' Record's first value is the open flag: swimmer 12's OPEN entry writes 1 and empty times.
        Assert.Equal({Record("0", "4", "1", "1", "4", "11", "1", "0", "    1", "29.87", "", "0", "0", "False", "1", "1"),
                      Record("1", "4", "1", "1", "5", "12", "1", "0", "", "", "", "0", "0", "False", "0", "0"),
                      Record("0", "4", "1", "1", "3", "13", "1", "0", "", "", "DS   DNS", "0", "0", "True", "0", "0")}, read("記録.txt"))
        ' Class 100 goes only to リレー記録.txt, so swimmer 20 is absent from 記録.txt.
        Assert.Equal({Line(8, "4", "2", "1", "4", "20", "100", "    1", "1:59.00")}, read("リレー記録.txt"))
        Assert.Equal(Line(67, "4", "1", "1", "1", "4", "11", "", "   14.50", "   29.87"), read("ラップ.txt").First())
        Dim lapHeader() As String = File.ReadLines(Path.Combine(folder, "4", "ラップ.txt"), ShiftJis).First().Split(","c)
        ' Six columns precede 予備, then ラップ1 to ラップ60.
        Assert.Equal({"67", """予備""", """ラップ1""", """ラップ60"""}, {lapHeader.Length.ToString, lapHeader(6), lapHeader(7), lapHeader(66)})
        Assert.Equal(7, read("種目マスター.txt").Count())
    End Sub

    <Fact>
    Public Sub ChecksStopAConversionWithTheirMessage()
        Dim folder As String = NewFolder()
        Dim garbage As String = Path.Combine(folder, "Swim05.mdb")
        File.WriteAllText(garbage, "no meet database")
        ' A blank path counts as none.
        Assert.Equal({Ver53To6, "Ver.5.3のMDBを指定してください。"}, Convert(Function(f) f.Btn53to6, " ", folder, "OK", "OK"))
        Assert.Equal({Ver6To53, "Ver.6.0のテキストファイルのフォルダを指定してください。"}, Convert(Function(f) f.Btn6to53, garbage, "", "OK", "OK"))
        Assert.Equal({Ver53To6, "読み込み対象の大会データ（MDB)がありません。"}, Convert(Function(f) f.Btn53to6, Path.Combine(folder, "Swim06.mdb"), folder, "OK", "OK"))
        Assert.Equal({Ver53To6, "MDBに接続できませんでした。MDBの状態等を確認してください。"}, Convert(Function(f) f.Btn53to6, garbage, folder, "OK", "OK"))
        Assert.Equal({Ver53To6}, Convert(Function(f) f.Btn53to6, garbage, folder, "Cancel"))
        ' No stopped run left a file behind.
        Assert.Equal({garbage}, Directory.GetFiles(folder))

        Dim definitions As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Specifications.xlsx")
        Dim shipped() As Byte = File.ReadAllBytes(definitions)
        Dim mdb As String = Path.Combine(folder, "Swim06.mdb")
        Try
            File.WriteAllText(definitions, "damaged")
            Dim messages As List(Of String) = Convert(Function(f) f.Btn6to53, mdb, folder, "OK", "OK", "OK")
            ' Confirmation and failure only, with no completion message.
            Assert.Equal(2, messages.Count)
            Assert.EndsWith("Specifications.xlsxが開けません。インストール内容を確認してください。", messages(1))
        Finally
            File.WriteAllBytes(definitions, shipped)
        End Try
        ' The run made the database although it stopped at the definitions.
        Assert.True(DbConverter.OpenMdb(mdb))
        DbConverter.CloseMdb()
    End Sub

    <Fact>
    Public Sub AFailingStatementNamesFileLineAndTableAndOkGoesOn()
        Dim folder As String = NewFolder()
        WriteVer6Files(folder)
        ' This becomes the fourth data line, and with only two values its insert fails.
        File.AppendAllText(Path.Combine(folder, "記録.txt"), """3"",""1""" & vbCrLf, ShiftJis)
        Dim mdb As String = Path.Combine(folder, "Swim03.mdb")

        Assert.Equal({Ver6To53, "対象テキストファイル：記録.txt 対象行：4 MDB:記録マスター]実行時にエラーになりました。処理を中止する時はキャンセルを押してください", Done},
                     Convert(Function(f) f.Btn6to53, mdb, folder, "OK", "OK", "OK"))
        ' Three records plus the relay; only swimmer 101 has laps.
        Assert.Equal({"4", "1"}, QueryRow(mdb, "SELECT COUNT(*), SUM(ラップ１ IS NOT NULL) FROM 記録マスター"))
    End Sub

End Class
