Imports System.IO
Imports DbConverter

Public Class SpecificationsTests

    <Fact>
    Public Sub ShippedDefinitionsListTheFilesAndTheirColumns()
        ' The workbook is read from the test run's base directory, so it must be copied there with
        ' the build; a return of 1 counts as success.
        Assert.Equal(1, ExcelOpenExcel(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Specifications.xlsx")))
        ' Finally calls ExcelClose even when an assertion fails, so the workbook is not left open.
        Try
            Assert.Equal(1, ExcelOpenSheets("ファイル一覧表"))
            Assert.Equal(7, ExcelReadLists())
            ' Skip(1) leaves index 0 out, so indexes 1 to 7 line up with the seven counted
            ' entries.
            Assert.Equal({"大会設定.txt", "プログラム.txt", "選手.txt", "記録.txt", "リレー記録.txt", "ラップ.txt", "種目マスター.txt"},
                         gExcelLists.Skip(1).Select(Function(l) l.sTextFileName))
            Assert.Equal({"", "", "", "UID", "UID", "", ""}, gExcelLists.Skip(1).Select(Function(l) l.master))
            ' Index 6 is ラップ.txt and index 7 is 種目マスター.txt, in the order asserted above.
            Assert.Equal(13, gExcelLists(6).CatchNo)
            Assert.Equal("M", gExcelLists(7).MdbMaster)

            Assert.Equal(1, ExcelOpenSheets("記録.txt"))
            Assert.Equal(46, ExcelDesignSheets())
            With gExcelDesignData(7)
                Assert.Equal({"7", "オープン", "記録マスター", "オープン", "9", "24", "I"}, {.TextItemNo.ToString(), .TextHeader, .MdbTableName, .MdbItemName, .MdbItemNo.ToString(), .CatchNo.ToString(), .DataType})
            End With
            Assert.Equal(29, gExcelDesignData(45).CatchNo)

            Assert.Equal(1, ExcelOpenSheets("選手.txt"))
            Assert.Equal(11, ExcelDesignSheets())
            Assert.Equal(12, gExcelDesignData(3).MaxLength)
        Finally
            ExcelClose()
        End Try
    End Sub

End Class
