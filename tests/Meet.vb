Imports System.IO
Imports System.Text

''' <summary>
''' Small meets that the tests make: two individual events and a relay, three swimmers (one open,
''' one DNS) and a relay team, with laps.
''' </summary>
Friend Module Meet

    Friend ReadOnly ShiftJis As Encoding = Encoding.GetEncoding("shift_jis")

    ''' <summary>
    ''' A text line: each value quoted, the values joined by commas, padded with empty values to count.
    ''' </summary>
    Friend Function Line(ByVal count As Integer, ParamArray values() As String) As String
        Return String.Join(",", values.Concat(Enumerable.Repeat("", count - values.Length)).Select(Function(v) """" & v & """"))
    End Function

    ''' <summary>
    ''' A line of 記録.txt: its first columns as given, column 45 the open flag.
    ''' </summary>
    Friend Function Record(ByVal openFlag As String, ParamArray values() As String) As String
        Return Line(44, values) & ",""" & openFlag & """"
    End Function

    Friend Sub WriteVer6Files(ByVal folder As String)
        Dim files As New Dictionary(Of String, String()) From {
            {"大会設定.txt", {Line(10, "3", "春季記録会", "市民プール", "水泳協会", "2025/05/03", "8", "True", "", "False", "6")}},
            {"プログラム.txt", {Line(10, "3", "1", "1", "1", "3", "3", "1", "1", "1", "0"),
                                Line(10, "3", "2", "2", "2", "2", "1", "2", "2", "1", "0"),
                                Line(10, "3", "3", "5", "6", "4", "3", "3", "5", "1", "0")}},
            {"選手.txt", {Line(10, "3", "101", "山田太郎", "ヤマダタロウ", "東京SC", "1", "1", "0", "12", "1"),
                          Line(10, "3", "102", "佐藤花子", "サトウハナコ", "大阪SC", "2", "2", "3", "345", "2"),
                          Line(10, "3", "103", "鈴木一郎", "スズキイチロウ", "東京SC", "1", "1", "4", "7", "3")}},
            {"記録.txt", {Record("0", "3", "1", "1", "3", "101", "1", "0", "1", "1:05.32", "", "10", "True", "False", "1", "0", ""),
                          Record("1", "3", "2", "1", "4", "102", "1", "0", "", "35.10", "", "", "False", "False", "0", "0", ""),
                          Record("0", "3", "1", "1", "5", "103", "1", "0", "", "", "DNS", "", "False", "True", "0", "0", "棄権")}},
            {"リレー記録.txt", {Line(8, "3", "3", "1", "4", "201", "100", "1", "2:01.55")}},
            {"ラップ.txt", {Line(67, "3", "1", "1", "1", "3", "101", "", "15.20", "32.10", "48.90", "1:05.32")}}
        }
        For Each file As KeyValuePair(Of String, String()) In files
            IO.File.WriteAllLines(Path.Combine(folder, file.Key), {"""見出し"""}.Concat(file.Value).ToArray(), ShiftJis)
        Next
    End Sub

    ''' <summary>
    ''' A Ver.5.3 meet database: the program's own template, filled with parameters.
    ''' </summary>
    Friend Sub MakeVer53Meet(ByVal mdb As String)
        IO.File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SwimVer5.xxx"), mdb)
        ExecuteSql(mdb, "INSERT INTO 大会設定 VALUES (?, ?, ?, ?, ?, ?)", "秋季大会", "県営プール", "水泳連盟", "2025/10/12", 10, False)
        ExecuteSql(mdb, "INSERT INTO プログラム VALUES (?, ?, ?, ?, ?, ?, ?, ?), (?, ?, ?, ?, ?, ?, ?, ?)",
                   1, 1, "自由形", "  50m", "決勝", "女子", "高校", 1, 2, 4, "リレー", " 200m", "決勝", "男子", "中学", 1)
        ExecuteSql(mdb, "INSERT INTO 選手マスター (選手番号, 氏名, 学年) VALUES (?, ?, ?), (?, ?, ?), (?, ?, ?)",
                   11, "田中", 1, 12, "伊藤", 2, 13, "高橋", 3)
        Dim sql As String = "INSERT INTO 記録マスター (UID, 組, 水路, 選手番号, 記録区分番号, 順位, タイム, タイム文字, オープン, 棄権, 予選順位, 最終順位, ラップ１) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
        ExecuteSql(mdb, sql, 1, 1, 4, 11, 1, "    1", "29.87", "", 0, 0, 1, 0, "   14.50    29.87 ")
        ExecuteSql(mdb, sql, 1, 1, 5, 12, 1, "", "OPEN", "OP   OP", 4, 0, 0, 0, Nothing)
        ExecuteSql(mdb, sql, 1, 1, 3, 13, 1, "", "", "DS   DNS", 0, 1, 0, 0, Nothing)
        ExecuteSql(mdb, sql, 2, 1, 4, 20, 100, "    1", "1:59.00", "", 0, 0, 0, 0, Nothing)
    End Sub

End Module
