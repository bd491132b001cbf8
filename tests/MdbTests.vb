Imports System.IO
Imports DbConverter

Public Class MdbTests

    <Fact>
    Public Sub GameNumberComesFromTheFileName()
        ' Leading zeros drop, so Swim05 and Swim5 both give 5.
        Assert.Equal("5", GetGameNo("V5DB\Swim05.mdb"))
        Assert.Equal("5", GetGameNo("V5DB\Swim5.mdb"))
    End Sub

    <Fact>
    Public Sub ReadMdbKeepsRowsFromOneWithATrailingCommaAndResetsOnNoRowsOrAReportedError()
        Dim file As String = Path.Combine(NewFolder(), "Swim01.mdb")
        MakeMeet(file, "春季大会", "2024/05/03")
        ExecuteSql(file, "CREATE TABLE 空 (A TEXT)")
        ' OpenMdb accepts the SQLite file that MakeMeet wrote.
        Assert.True(OpenMdb(file))
        Try
            ReadMdb("大会設定", "1", "")
            ' dt1 keeps each row's fields, joined with a trailing comma, from index 1; index 0 and
            ' the slot after the last row stay Nothing.
            Assert.Equal({Nothing, "春季大会,会場,主催,2024/05/03,", Nothing}, dt1)

            ReadMdb("空", "1", "")
            ' An empty table resets dt1 to two Nothing slots.
            Assert.Equal(New String() {Nothing, Nothing}, dt1)
            Using answerer As New MessageBoxAnswerer("OK")
                ' A missing table is reported through a message box, and dt2 is still reset.
                ReadMdb("無い表", "2", "")
                Assert.Equal({"無い表の読み込み時にエラーになりました。処理を中止する時はキャンセルを押してください"}, answerer.Messages)
            End Using
            Assert.Equal(New String() {Nothing, Nothing}, dt2)
        Finally
            CloseMdb()
        End Try
    End Sub

    <Fact>
    Public Sub CloseMdbClosesWhenNoCommandWasRunYet()
        Dim file As String = Path.Combine(NewFolder(), "Swim01.mdb")
        MakeMeet(file, "春季大会", "2024/05/03")
        ' As just after start, before any command.
        GetType(Mdb).GetField("command", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        Assert.True(OpenMdb(file))
        CloseMdb()
        Assert.True(OpenMdb(file))
        CloseMdb()
    End Sub

    <Fact>
    Public Sub GetTablesMdbLeavesOutSystemTables()
        Dim file As String = Path.Combine(NewFolder(), "Swim01.mdb")
        MakeMeet(file, "春季大会", "2024/05/03")
        ' System tables such as MSysObjects are kept out of ac, leaving the meet's own tables.
        ExecuteSql(file, "CREATE TABLE MSysObjects (Name TEXT)")
        GetTablesMDB(file)
        Assert.Contains("大会設定", ac)
        Assert.DoesNotContain("MSysObjects", ac)
    End Sub

End Class
