Imports System.IO
Imports DbConverter

Public Class SelectEventTests

    <Fact>
    Public Sub ListsTheMeetsOfAFolderAndPicksOne()
        Dim folder As String = NewFolder()
        ' Meets in subfolders are found too.
        MakeMeet(Path.Combine(folder, "Swim03.mdb"), "春季大会", "2024/05/03")
        MakeMeet(Path.Combine(folder, "sub", "Swim12.mdb"), "秋季大会", "2024/10/12")
        ' This file is no database: its read fails with one message box, and its row stays blank.
        File.WriteAllText(Path.Combine(folder, "Swim07.mdb"), "no meet database")

        Using dialog As New SelectEvent(), answerer As New MessageBoxAnswerer("OK", "OK")
            dialog.TxtMdbFolder.Text = folder
            dialog.Show()
            Assert.Equal({"大会設定の読み込み時にエラーになりました。処理を中止する時はキャンセルを押してください"}, answerer.Messages)
            ' There is one row per meet number from 01 to 99, whether a file exists or not.
            Assert.Equal(99, dialog.LstEvents.Items.Count)
            Assert.Equal("01 ", dialog.LstEvents.Items(0))
            ' A row is the number, then the name padded with full-width spaces, then the date.
            Assert.Equal("03 春季大会" & New String("　"c, 22) & "2024/05/03 ", dialog.LstEvents.Items(2))
            Assert.Equal("07 ", dialog.LstEvents.Items(6))
            Assert.Equal("12 秋季大会" & New String("　"c, 22) & "2024/10/12 ", dialog.LstEvents.Items(11))

            dialog.LstEvents.SelectedIndex = 0
            dialog.Button2.PerformClick()
            ' A row with no meet counts as no choice.
            Assert.Equal("大会が選択されていません。", answerer.Messages.Last())
            dialog.LstEvents.SelectedIndex = 11
            dialog.Button2.PerformClick()
            ' The choice yields the file's full path, subfolder included.
            Assert.Equal(Path.Combine(folder, "sub", "Swim12.mdb"), dialog.gSelectEvent)
        End Using
    End Sub

    <Fact>
    Public Sub ChoosingWithNoRowSaysSoAndCancelLeavesNoPath()
        Using dialog As New SelectEvent(), answerer As New MessageBoxAnswerer("OK")
            dialog.Show()
            dialog.Button2.PerformClick()
            Assert.Equal({"大会が選択されていません。"}, answerer.Messages)
            ' The dialog stays open after the message.
            Assert.True(dialog.Visible)
            dialog.Button3.PerformClick()
            ' Button3 leaves no path.
            Assert.Equal("", dialog.gSelectEvent)
        End Using
    End Sub

End Class
