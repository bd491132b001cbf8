Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic
Imports System.Reflection

Namespace DbConverter
''' <summary>
''' Form that converts meet data both ways between a Ver.5.3 MDB and Ver.6 comma-separated text
''' files. Its column definitions are in gExcelDesignData, indexed from 1, where each column's catch
''' number chooses a conversion rule. Its file list is in gExcelLists, also indexed from 1.
''' </summary>
Public Class DbConverter

    Private Structure LISTS_DATA
        Dim pNo As Integer
        Dim sTableName As String
        Dim pFlag As Integer
        Dim sTextFileName As String
    End Structure
    Dim sLists() As LISTS_DATA
    Dim lines() As String
    ''' <summary>
    ''' Meet number that GetGameNo takes from the MDB path. It is written into the field for catch
    ''' number 8 and also names the output subfolder in OutputTextFile.
    ''' </summary>
    Dim GameNo As Integer
    ''' <summary>
    ''' Parallel arrays filled from the program text file during a text-to-MDB run, with slot 0
    ''' unused. GetEvtDspNo looks up a value from the second field and returns the matching third
    ''' field.
    ''' </summary>
    Dim sEvtNo() As String
    Dim sEvtDspNo() As String
    Dim TableName As String
    ''' <summary>
    ''' Lines of the current text file: element 0 is the header and data rows start at 1.
    ''' InputTextFile fills it for text-to-MDB; MakeTextFiles builds it and OutputTextFile writes it
    ''' for MDB-to-text.
    ''' </summary>
    Dim sw() As String
    ''' <summary>
    ''' Table names that GetMdbTables collects in slots 1 to 3. In the text-to-MDB direction, slot 1
    ''' is the only table deleted from and inserted into.
    ''' </summary>
    Dim sMdbTable(4) As String
    ''' <summary>
    ''' Per-row open flag. AddTextString sets it for catch number 24, and cases 26, 27 and 29 then
    ''' read it. So in the design order, the catch number 24 column must come before those columns.
    ''' </summary>
    Dim sOPFlg As String
    Const CM As String = ","
    ''' <summary>
    ''' Double quote that wraps every text field; CM is the field separator.
    ''' </summary>
    Const QT As String = Chr(&H22)

    ''' <summary>
    ''' Public so GetCurrentErrorLines can report where a conversion stopped.
    ''' </summary>
    Public gCurrentTextFileName As String
    Public gCurrentTextFileLine As Integer

    ''' <summary>
    ''' Lets the user pick the Ver.5.3 MDB. The path goes into File53, which ExecuteCheck and
    ''' GetGameNo read.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Dim ofd As New OpenFileDialog
        ofd.FileName = ""
        ofd.InitialDirectory = "C:\Users\user01\Documents\Doc\競泳\DbConverter\TestData"
        ofd.Filter = "MDBファイル(*.mdb)|*.mdb"
        ofd.FilterIndex = 1
        ofd.Title = "Ver5.3のMDBファイルを選択してください"
        ofd.RestoreDirectory = True
        ofd.CheckFileExists = True
        ofd.CheckPathExists = True
        If ofd.ShowDialog() = DialogResult.OK Then
            File53.Text = ofd.FileName
        End If
    End Sub

    ''' <summary>
    ''' Picks the Ver.6 text folder into File60, starting at V6DB under the program's start-up
    ''' folder. OutputTextFile writes into a meet-numbered subfolder of it, while InputTextFile
    ''' reads directly from it.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        Dim fbd As New FolderBrowserDialog
        fbd.Description = "Ver.6のテキストファイルフォルダを指定してください。"
        fbd.RootFolder = Environment.SpecialFolder.Desktop
        fbd.SelectedPath = Application.StartupPath & "\V6DB"
        fbd.ShowNewFolderButton = True

        If fbd.ShowDialog(Me) = DialogResult.OK Then
            File60.Text = fbd.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Shows SelectEvent modally and takes its gSelectEvent as the MDB path only when it is
    ''' non-empty, so an empty result leaves File53 unchanged.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        SelectEvent.ShowDialog()
        If Len(SelectEvent.gSelectEvent) > 0 Then
            File53.Text = SelectEvent.gSelectEvent
        End If
    End Sub

    ''' <summary>
    ''' Stops the whole process at once with the End statement.
    ''' </summary>
    Private Sub ExitProgram_Click(sender As Object, e As EventArgs) Handles ExitProgram.Click
        End
    End Sub

    'Btn53to6.Click
    Private Sub Btn53to6_Click(sender As Object, e As EventArgs) Handles Btn53to6.Click

        ' Mode 1 is MDB to text. GoConvert runs only after the user confirms.
        If MsgBox("Ver.5.3→Ver.6の変換を行います。", MsgBoxStyle.OkCancel, "確認") = MsgBoxResult.Ok Then
            GoConvert(1)
        End If
    End Sub
    'Btn6to53.Click
    Private Sub Btn6to53_Click(sender As Object, e As EventArgs) Handles Btn6to53.Click
        ' Mode 2 rebuilds the MDB from the template before loading the text files, which is why
        ' the message warns that existing data is cleared.
        If MsgBox("Ver.6→Ver.5.3の変換を行います。現在データがある場合にはすべてクリアされ元には戻せません。", MsgBoxStyle.OkCancel, "確認") = MsgBoxResult.Ok Then
            GoConvert(2)
        End If
    End Sub

    ''' <summary>
    ''' Runs one conversion. ExecuteCheck leaves the MDB open and GetTableLists loads the file list,
    ''' then MakeVer60Files converts each listed text file in list order. The Finally block closes
    ''' Excel and the MDB even if a file throws. In that case the exception still propagates, so the
    ''' completion message and progress reset are skipped.
    ''' </summary>
    Private Sub GoConvert(pMode As Integer)
        Dim I As Integer
        Dim iRet As Integer
        Dim sMode As String

        iRet = ExecuteCheck(pMode)
        If iRet = 1 Then
            ' A return of 0 means the definitions couldn't be read, and GetTableLists has already
            ' closed Excel. Only the MDB opened by ExecuteCheck remains to close.
            If GetTableLists() = 0 Then
                CloseMdb()
                Exit Sub
            End If
            GameNo = GetGameNo(File53.Text)
            Pgb1.Minimum = 0
            ' Entries start at index 1, so the bar's maximum equals the last index. For example,
            ' 11 elements convert files 1 to 10 and the bar ends at 10.
            Pgb1.Maximum = gExcelLists.Length - 1
            Pgb1.Value = 0
            Try
                For I = 1 To gExcelLists.Length - 1
                    Pgb1.Value = I
                    PgbValue.Text = gExcelLists(I).sTextFileName
                    gCurrentTextFileName = gExcelLists(I).sTextFileName
                    ' Entries with a blank text file name are skipped but still advance the bar.
                    If Len(Trim(gExcelLists(I).sTextFileName)) > 0 Then
                        MakeVer60Files(pMode, gExcelLists(I).sTextFileName, gExcelLists(I).master, gExcelLists(I).CatchNo)
                    End If
                Next
            Finally
                ExcelClose()
                CloseMdb()
            End Try
            If pMode = 1 Then
                sMode = "Ver.5.3→Ver.6.0変換"
            Else
                sMode = "Ver.6.0→Ver.5.3変換"
            End If
            MsgBox("変換が完了しました。", vbOKOnly, sMode)
            Pgb1.Value = 0
            PgbValue.Text = ""

        End If
    End Sub

    ''' <summary>
    ''' Returns 1 with the MDB left open, or 0 after showing a message. The MDB path is checked
    ''' first, then the text folder. Mode 1 needs an existing MDB that opens. Mode 2 replaces the
    ''' MDB with the template from the program folder, then opens the fresh copy and reports 1.
    ''' </summary>
    Private Function ExecuteCheck(pMode As Integer) As Integer
        'Ver.5->Ver.6.0
        'ファイル指定の確認
        ExecuteCheck = 0
        If Trim(File53.Text) = "" Then
            MsgBox("Ver.5.3のMDBを指定してください。", vbOKOnly, "エラー")
        ElseIf Trim(File60.Text) = "" Then
            MsgBox("Ver.6.0のテキストファイルのフォルダを指定してください。", vbOKOnly, "エラー")
        Else
            If pMode = 1 Then
                If File.Exists(File53.Text) = False Then
                    MsgBox("読み込み対象の大会データ（MDB)がありません。", vbOKOnly, "エラー")
                    Exit Function
                End If
                If OpenMdb(File53.Text) = False Then
                    MsgBox("MDBに接続できませんでした。MDBの状態等を確認してください。", vbOKOnly, "エラー")
                Else
                    ExecuteCheck = 1
                End If
            Else
                Dim appPath As String = My.Application.Info.DirectoryPath

                ' If OpenMdb fails, the template is copied without overwrite. If it opens, it is
                ' closed first and then overwritten.
                If OpenMdb(File53.Text) = False Then
                    File.Copy(appPath & MDB_TEMPLATE, File53.Text)
                Else
                    CloseMdb()
                    File.Copy(appPath & MDB_TEMPLATE, File53.Text, True)
                End If
                OpenMdb(File53.Text)
                ExecuteCheck = 1

            End If
        End If

    End Function

    Private Sub ProgressStart()
        Lbl0Per.Visible = True
        Lbl100Per.Visible = True
        Pgb1.Visible = True
        PgbValue.Visible = True
    End Sub

    Private Sub ProgressEnd()
        Lbl0Per.Visible = False
        Lbl100Per.Visible = False
        Pgb1.Visible = False
        PgbValue.Visible = False
    End Sub

    ''' <summary>
    ''' Converts one listed text file. It opens that file's sheet in the workbook, reads its column
    ''' design and collects the MDB tables the design names. Mode 1 reads each table with the same
    ''' ExtSql filter and builds the text file. Mode 2 loads the text file into the first table.
    ''' </summary>
    Private Sub MakeVer60Files(pMode As Integer, pTextFileName As String, pMaster As String, pCatchNo As Integer)
        Dim I As Integer
        Dim J As Integer
        Dim RetCode As Integer
        Dim strSql As String

        RetCode = ExcelOpenSheets(pTextFileName)
        RetCode = ExcelDesignSheets()
        J = GetMdbTables()
        If pMode = 1 Then
            'Get MDB Data
            ReDim dt1(1)
            ReDim dt2(1)
            ReDim dt3(1)
            strSql = ExtSql()
            For I = 1 To J
                ReadMdb(sMdbTable(I), I, strSql)
            Next
            MakeTextFiles(pTextFileName)
        Else
            'Get Text File Data
            MakeMdbFiles(pTextFileName, pMaster, pCatchNo)
        End If

    End Sub

    ''' <summary>
    ''' Loads sw from the text file and writes each data line into sMdbTable(1). Catch number 13
    ''' files update lap columns of existing rows. All others replace the rows in the ExtSql range
    ''' with INSERTs built by CreateInsertSql.
    ''' </summary>
    Private Sub MakeMdbFiles(pTextFileName As String, pMaster As String, pCatchNo As Integer)
        Dim sSql As String
        Dim I As Integer
        Dim RetCode As Integer
        Dim log As String
        Dim strSql As String
        Dim chEvent() As Char
        Dim CallEvent() As String

        RetCode = InputTextFile(pTextFileName)
        ' Stops quietly when the file can't be read, when the design names no table, or when the
        ' list marks the table as a master with "M". In that last case the template's master table
        ' is kept as it is.
        If RetCode = 0 Then Exit Sub
        If Len(Trim(sMdbTable(1))) = 0 Then Exit Sub
        If CheckMdbMaster(Trim(sMdbTable(1))) = 1 Then Exit Sub ' ## single data ignore

        ' The rows in the ExtSql range are deleted first so the inserts replace them. When ExtSql
        ' is empty, the whole table is cleared.
        If pCatchNo <> 13 Then
            strSql = ExtSql()
            DeleteMDB("DELETE FROM " & sMdbTable(1) & strSql)
        End If

        ' The program file's second and third fields are kept so that later files with a UID
        ' master can find their display number. This works only if the program file comes earlier
        ' in the list. For example, a quoted "12" is stored as 12 after quotes become spaces and
        ' are trimmed.
        If pTextFileName = "プログラム.txt" Then
            ReDim sEvtNo(sw.Length - 1)
            ReDim sEvtDspNo(sw.Length - 1)
            For I = 1 To sw.Length - 1
                log = sw(I)
                chEvent = CM
                CallEvent = log.Split(chEvent)
                sEvtNo(I) = Trim(CallEvent(1).Replace(QT, " "))
                sEvtDspNo(I) = Trim(CallEvent(2).Replace(QT, " "))
            Next
        End If

        ' Starts at 1 to skip the header row.
        For I = 1 To sw.Length - 1
            gCurrentTextFileLine = I
            If pCatchNo = 13 Then
                '<<< LapData >>>
                sSql = CreateUpdateSql(I)
                UpdateMDB(sSql)
            Else
                sSql = CreateInsertSql(I, pMaster)
                InsertMDB(sSql)
            End If
        Next


    End Sub

    ''' <summary>
    ''' Finds the first list entry with this table name and returns 1 only when its MdbMaster is
    ''' "M". No match returns 0.
    ''' </summary>
    Private Function CheckMdbMaster(pMdbName As String) As Integer
        Dim I As Integer
        CheckMdbMaster = 0
        For I = 1 To gExcelLists.Length - 1
            If gExcelLists(I).sTableName = pMdbName Then
                If gExcelLists(I).MdbMaster = "M" Then
                    CheckMdbMaster = 1
                End If
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Builds an UPDATE that stores three lap strings into the 記録マスター row matched by UID, 組 and 水路
    ''' from indices 2 to 4. Sixty laps are read from index 7, twenty per string. Each lap is
    ''' right-aligned in 8 characters plus a trailing space, so "31.25" becomes three spaces, 31.25
    ''' and a space. A lap longer than 8 characters loses its leading characters.
    ''' </summary>
    Private Function CreateUpdateSql(pTextFileIndex As Integer)
        Dim U As Integer
        Dim C As Integer
        Dim W As Integer

        CreateUpdateSql = ""

        'UID,組,水路取得
        Dim Text As String = sw(pTextFileIndex)
        Dim result() As String
        Dim ch As Char() = ",".ToCharArray
        result = Text.Split(ch)
        U = Integer.Parse(Trim(Replace(result(2), QT, " ")))
        C = Integer.Parse(Trim(Replace(result(3), QT, " ")))
        W = Integer.Parse(Trim(Replace(result(4), QT, " ")))

        Dim s(3) As String
        Dim J As Integer
        Dim I As Integer
        Dim LapStr As String

        For J = 0 To 2
            s(J) = ""
            For I = 1 To 20
                ' Index J*20+I+6: the first lap of string 0 is at 7 and the last lap of string 2
                ' is at 66.
                LapStr = Trim(result(J * 20 + I + 6).Replace(QT, " "))
                LapStr = VBString.Right(Space(8) & LapStr & Space(1), 9)
                s(J) = s(J) & LapStr
            Next
        Next

        ' The lap strings have their single quotes doubled for the SQL literals. U, C and W are
        ' integers, so they go in bare.
        CreateUpdateSql = "UPDATE 記録マスター set ラップ１='" & s(0).Replace("'", "''") & "',ラップ２='" & s(1).Replace("'", "''") & "',ラップ３='" & s(2).Replace("'", "''") & "' WHERE UID=" & U & " and 組=" & C & " and 水路=" & W

    End Function

    ''' <summary>
    ''' Builds one INSERT for sMdbTable(1). It walks the design columns that have an MDB item number
    ''' and skips catch numbers 6 and 15. Each text value is converted with SetInsertData. Any
    ''' exception, such as a line with too few fields or an unparsable code, returns an empty string
    ''' instead.
    ''' </summary>
    Private Function CreateInsertSql(pTextFileIndex As Integer, pMaster As String) As String
        Dim sFld As String
        Dim sVal As String
        Dim I As Integer

        CreateInsertSql = ""

        sFld = ""
        sVal = ""
        Dim sData() As String
        Dim sUid As String = ""
        Dim OpenFlg As String
        OpenFlg = "0"

        Try
            '######## DBへ読み込み ########
            Dim Text As String = sw(pTextFileIndex)
            Dim ch As Char() = ",".ToCharArray
            sData = Text.Split(ch)
            For I = 1 To gExcelDesignData.Length - 1
                If gExcelDesignData(I).MdbItemNo > 0 Then
                    If gExcelDesignData(I).CatchNo <> 6 And gExcelDesignData(I).CatchNo <> 15 Then
                        sFld = sFld & gExcelDesignData(I).MdbItemName & ","
                        'オープンのとき
                        Select Case gExcelDesignData(I).CatchNo
                            ' For catch numbers 24, 26 and 27 the open flag is read from index 44,
                            ' the 45th field, and passed on so those values follow it.
                            Case 24, 26, 27
                                OpenFlg = sData(44)
                        End Select
                        ' TextItemNo is 1-based, hence the -1.
                        sVal = sVal & SetInsertData(I, sData(gExcelDesignData(I).TextItemNo - 1), OpenFlg) & ","
                        ' With a UID master, the converted UID is kept so its 競技番号 can be looked
                        ' up from the program file afterwards.
                        If pMaster.Trim = "UID" Then
                            If gExcelDesignData(I).MdbItemName = "UID" Then
                                sUid = SetInsertData(I, sData(gExcelDesignData(I).TextItemNo - 1), "0")
                            End If
                        End If
                    End If
                End If
            Next
            If pMaster.Trim = "UID" Then
                sFld = sFld & "競技番号,"
                ' GetEvtDspNo returns "0" for an unknown UID, and SqlNumber keeps it bare, so the
                ' row stores 0.
                sVal = sVal & SqlNumber(GetEvtDspNo(sUid)) & ","
            End If

            ' Left with Len-1 drops the trailing comma from both the field list and the value
            ' list.
            CreateInsertSql = "INSERT INTO " & sMdbTable(1) & "(" & VBString.Left(sFld, Len(sFld) - 1) & ") VALUES (" & VBString.Left(sVal, Len(sVal) - 1) & ")"
        Catch ex As Exception
            CreateInsertSql = ""
        End Try
    End Function
    ''' <summary>
    ''' Linear search over the program-file numbers. The first match wins, so a duplicated event
    ''' number resolves to its earliest line.
    ''' </summary>
    Private Function GetEvtDspNo(sUID As String) As String
        Dim I As Integer
        Dim Dsp As String
        Dsp = "0"

        For I = 1 To sEvtNo.Length - 1
            If sEvtNo(I) = sUID Then
                Dsp = sEvtDspNo(I)
                Exit For
            End If
        Next
        GetEvtDspNo = Dsp

    End Function

    ''' <summary>
    ''' Leaves the value bare when it parses as a decimal in the invariant culture with
    ''' NumberStyles.Number. Otherwise it wraps it in single quotes, doubling any inner ones. For
    ''' example, "12.5" stays 12.5 and A'1 becomes 'A''1'.
    ''' </summary>
    Private Function SqlNumber(pValue As String) As String
        Dim d As Decimal
        If Decimal.TryParse(pValue, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, d) Then
            Return pValue
        End If
        Return "'" & pValue.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Turns one quoted text field into an SQL literal according to the design column's data type,
    ''' I, S or B, and its catch number. Most branches first replace double quotes with spaces and
    ''' trim. Any other data type gives an empty string.
    ''' </summary>
    Private Function SetInsertData(pIndex As Integer, pText As String, Optional sOpenFlg As String = "0") As String
        Dim OutStr As String = ""
        Dim RtnStr As String
        Dim Dt As String
        Dt = gExcelDesignData(pIndex).DataType

        If Dt = "I" Then
            Select Case gExcelDesignData(pIndex).CatchNo
                ' A text value of 0 is stored as '1'. This mirrors AddTextString case 16, which
                ' writes an MDB 1 as 0.
                Case 16
                    OutStr = Trim(pText.Replace(QT, " "))
                    If OutStr = "0" Then
                        OutStr = "'1'"
                    Else
                        OutStr = SqlNumber(OutStr)
                    End If
                ' Empty becomes 0, single quotes are removed, and the value is left-padded to 4
                ' characters, so 7 becomes '   7'.
                Case 18
                    RtnStr = Trim(pText.Replace(QT, " "))
                    If RtnStr = "" Then
                        RtnStr = "0"
                    End If
                    RtnStr = RtnStr.Replace("'", "").Trim
                    If RtnStr.Length > 0 Then
                        If RtnStr.Length < 4 Then
                            RtnStr = New String(" ", 4 - RtnStr.Length) & RtnStr
                        End If
                    End If
                    OutStr = "'" & RtnStr & "'"
                ' "True" gives '1' and anything else gives '2'.
                Case 20
                    OutStr = Trim(pText.Replace(QT, " "))
                    If OutStr = "True" Then
                        OutStr = "'1'"
                    Else
                        OutStr = "'2'"
                    End If
                ' "True" gives '1' and anything else gives '0', the reverse of AddTextString case
                ' 21.
                Case 21

                    OutStr = Trim(pText.Replace(QT, " "))
                    If OutStr = "True" Then
                        OutStr = "'1'"
                    Else
                        OutStr = "'0'"
                    End If
                ' When the flag is 1, '4' is stored. AddTextString treats any stored value of 4 or
                ' more as the flag and writes 0, so the pair round-trips.
                Case 24 'オープン
                    sOpenFlg = Trim(sOpenFlg.Replace(QT, " "))
                    If sOpenFlg = "1" Then
                        OutStr = "'4'"
                    Else
                        OutStr = Trim(pText.Replace(QT, " "))
                        If OutStr = "" Then
                            OutStr = "'0'"
                        Else
                            OutStr = SqlNumber(OutStr)
                        End If
                    End If
                ' Values 8 to 12 collapse to '8' and 13 becomes '9'. An empty value gives '0', and
                ' anything else goes through SqlNumber.
                Case 25
                    OutStr = Trim(pText.Replace(QT, " "))
                    Select Case OutStr
                        Case "8", "9", "10", "11", "12"
                            OutStr = "'8'"
                        Case "13"
                            OutStr = "'9'"
                        Case Else
                            If OutStr = "" Then
                                OutStr = "'0'"
                            Else
                                OutStr = SqlNumber(OutStr)
                            End If
                    End Select
                Case Else
                    OutStr = Trim(pText.Replace(QT, " "))
                    If OutStr = "" Then
                        OutStr = "'0'"
                    Else
                        OutStr = SqlNumber(OutStr)
                    End If
            End Select
        ElseIf Dt = "S" Then
            Select Case gExcelDesignData(pIndex).CatchNo
                ' Cases 1 to 5 map an integer code back to MDB text through the CodeToText_
                ' helpers. Integer.Parse throws on a blank or non-numeric field, and
                ' CreateInsertSql then drops the line.
                Case 1
                    RtnStr = "'" & CodeToText_Event(Integer.Parse(Trim(pText.Replace(QT, " ")))) & "'"
                Case 2
                    ' The distance is right-aligned to 5 characters. Longer values are kept whole.
                    RtnStr = CodeToText_Dist(Integer.Parse(Trim(pText.Replace(QT, " "))))
                    If RtnStr.Length > 0 Then
                        If RtnStr.Length < 5 Then
                            RtnStr = New String(" ", 5 - RtnStr.Length) & RtnStr
                        End If
                    End If
                    RtnStr = "'" & RtnStr & "'"
                Case 3
                    RtnStr = "'" & CodeToText_Heat(Integer.Parse(Trim(pText.Replace(QT, " ")))) & "'"
                Case 4
                    RtnStr = "'" & CodeToText_Sex(Integer.Parse(Trim(pText.Replace(QT, " ")))) & "'"
                Case 5
                    RtnStr = "'" & CodeToText_School(Integer.Parse(Trim(pText.Replace(QT, " ")))) & "'"
                ' Single quotes are doubled first, then the field's double quotes become SQL
                ' single quotes, so inner spaces are kept. An empty quoted field is stored as a
                ' single space.
                Case 7
                    RtnStr = pText.Replace("'", "''").Replace(QT, "'")
                    If RtnStr = "''" Then RtnStr = "' '"
                ' Right-aligned to 8 characters. Cases 19 and 23 below pad to 6 and 5 the same
                ' way, and values already that long are left unchanged.
                Case 17 'カナ名
                    RtnStr = Trim(pText.Replace(QT, " "))
                    If RtnStr.Length > 0 Then
                        If RtnStr.Length < 8 Then
                            RtnStr = New String(" ", 8 - RtnStr.Length) & RtnStr
                        End If
                    End If
                    RtnStr = "'" & RtnStr.Replace("'", "''") & "'"
                Case 19 '所属名
                    RtnStr = Trim(pText.Replace(QT, " "))
                    If RtnStr.Length > 0 Then
                        If RtnStr.Length < 6 Then
                            RtnStr = New String(" ", 6 - RtnStr.Length) & RtnStr
                        End If
                    End If
                    RtnStr = "'" & RtnStr.Replace("'", "''") & "'"
                ' Padded to 3 characters with no length check, so "2" becomes '  2'. A value of 4
                ' or more characters makes New String throw, and CreateInsertSql then drops the
                ' line.
                Case 22 '組
                    RtnStr = Trim(pText.Replace(QT, " "))
                    If RtnStr <> "" Then
                        RtnStr = New String(" ", 3 - RtnStr.Length) & RtnStr
                    End If
                    RtnStr = "'" & RtnStr.Replace("'", "''") & "'"
                Case 23 '順位
                    RtnStr = Trim(pText.Replace(QT, " "))
                    If RtnStr.Length > 0 Then
                        If RtnStr.Length < 5 Then
                            RtnStr = New String(" ", 5 - RtnStr.Length) & RtnStr
                        End If
                    End If
                    RtnStr = "'" & RtnStr.Replace("'", "''") & "'"
                ' When the open flag is set, OPEN is stored in place of the time.
                Case 26 'タイム
                    sOpenFlg = Trim(sOpenFlg.Replace(QT, " "))
                    If sOpenFlg = "1" Then
                        RtnStr = "OPEN"
                    Else
                        RtnStr = Trim(pText.Replace(QT, " "))
                    End If
                    RtnStr = "'" & RtnStr.Replace("'", "''") & "'"
                ' Open rows and the DNS, DSQ and DNF markers get fixed strings. Any other value
                ' passes through trimmed.
                Case 27 'タイム文字
                    sOpenFlg = Trim(sOpenFlg.Replace(QT, " "))
                    If sOpenFlg = "1" Then
                        RtnStr = "OP   OP"
                    Else
                        RtnStr = Trim(pText.Replace(QT, " "))
                        Select Case RtnStr
                            Case "DNS"
                                RtnStr = "DS   DNS"
                            Case "DSQ"
                                RtnStr = "DQ   DSQ"
                            Case "DNF"
                                RtnStr = "DF   DNF"
                        End Select
                    End If
                    RtnStr = "'" & RtnStr.Replace("'", "''") & "'"
                ' With a MaxLength, the escaped value is quoted and cut by VBString.Left2 to that
                ' length. Without one, the raw field is used as in case 7.
                Case Else
                    If gExcelDesignData(pIndex).MaxLength > 0 Then
                        RtnStr = Trim(pText.Replace(QT, " "))
                        RtnStr = RtnStr.Replace("'", "''")
                        RtnStr = "'" & VBString.Left2(RtnStr, gExcelDesignData(pIndex).MaxLength) & "'"
                    Else
                        RtnStr = pText.Replace("'", "''").Replace(QT, "'")
                    End If

            End Select
            OutStr = RtnStr
        ElseIf Dt = "B" Then
            OutStr = Trim(pText.Replace(QT, " "))
            If OutStr.ToLower = "true" Then
                OutStr = "1"
            Else
                OutStr = "0"
            End If

        End If

        SetInsertData = OutStr

    End Function

    Private Sub MakeTextFiles(pTextFileName As String)
        Dim i As Integer
        Dim js As Integer
        Dim Str As String

        ' Fewer than two elements still gives a two-slot sw with only the header filled.
        If Mdb.dt1.Length < 2 Then
            ReDim sw(1)
        Else
            ReDim sw(Mdb.dt1.Length - 2)
        End If

        sw(0) = GetTextHeader(pTextFileName)
        For I = 1 To Mdb.dt1.Length - 2
            gCurrentTextFileLine = I
            Str = ""
            ' Reset for each row so the previous row's open flag doesn't carry into cases 26, 27
            ' and 29.
            sOPFlg = "0"
            For js = 1 To gExcelDesignData.Length - 1
                If gExcelDesignData(js).CatchNo > 0 Then
                    Str = SetSwDataExt(Str, gExcelDesignData(js).CatchNo, gExcelDesignData(js).MdbItemNo, dt1(I), gExcelDesignData(js).DataType)
                Else
                    Str = Str & AddTextString(0, gExcelDesignData(js).MdbItemNo, dt1(I), Str, gExcelDesignData(js).DataType) & ","
                End If
            Next js
            ' Strips the final separator that each appended field leaves.
            If Len(Str) > 0 Then
                sw(I) = VBString.Left(Str, Len(Str) - 1)
            Else
                Str = ""
            End If
        Next I
        '############### output ##################
        OutputTextFile(pTextFileName)
    End Sub

    ''' <summary>
    ''' Appends the text field for one design column, chosen by catch number. Catch number 8 writes
    ''' the meet number, 9 an empty field, 10 "0", 14 "False", 15 the item number itself, and 29 the
    ''' open flag set earlier in the row. The rest read the MDB row through AddTextString in the
    ''' matching mode.
    ''' </summary>
    Private Function SetSwDataExt(pStr As String, pCatchNo As Integer, pItemNo As Integer, pLineData As String, pDataType As String) As String
        Dim RtnStr As String

        Select Case pCatchNo
            Case 8  'Mark
                RtnStr = pStr & QT & CStr(GameNo) & QT & CM
            Case 1
                RtnStr = pStr & AddTextString(1, pItemNo, pLineData, pStr, "") & CM
            Case 2
                RtnStr = pStr & AddTextString(2, pItemNo, pLineData, pStr, "") & CM
            Case 3
                RtnStr = pStr & AddTextString(3, pItemNo, pLineData, pStr, "") & CM
            Case 4
                RtnStr = pStr & AddTextString(4, pItemNo, pLineData, pStr, "") & CM
            Case 5
                RtnStr = pStr & AddTextString(5, pItemNo, pLineData, pStr, "") & CM
            Case 9
                RtnStr = pStr & QT & QT & CM
            Case 10
                RtnStr = pStr & QT & "0" & QT & CM
            ' SetLapData already ends each of its 20 fields with a comma, so no separator is added
            ' here. With no MDB item, nothing is written.
            Case 13
                If pItemNo > 0 Then
                    RtnStr = pStr & SetLapData(pLineData, pItemNo, pStr)
                Else
                    RtnStr = pStr
                End If
            Case 14 'リザーブフィールド1
                RtnStr = pStr & QT & "False" & QT & CM
            Case 15
                RtnStr = pStr & QT & pItemNo.ToString & QT & CM
            Case 16
                RtnStr = pStr & AddTextString(16, pItemNo, pLineData, pStr, "") & CM
            Case 21
                RtnStr = pStr & AddTextString(21, pItemNo, pLineData, pStr, "") & CM
            Case 24
                RtnStr = pStr & AddTextString(24, pItemNo, pLineData, pStr, "") & CM
            Case 26
                RtnStr = pStr & AddTextString(26, pItemNo, pLineData, pStr, "") & CM
            Case 27
                RtnStr = pStr & AddTextString(27, pItemNo, pLineData, pStr, "") & CM
            Case 28
                RtnStr = pStr & AddTextString(28, pItemNo, pLineData, pStr, "") & CM
            Case 29
                RtnStr = pStr & QT & sOPFlg & QT & CM
            Case 30
                RtnStr = pStr & AddTextString(30, pItemNo, pLineData, pStr, pDataType) & CM
            Case Else
                RtnStr = pStr & AddTextString(0, pItemNo, pLineData, pStr, pDataType) & CM

        End Select
        SetSwDataExt = RtnStr
    End Function

    ''' <summary>
    ''' The first design column with catch number 11 or 12 picks the 記録区分番号 range 0 to 99 or 100 to
    ''' 999. With neither, the clause is empty and the whole table is used, both for reading and for
    ''' the delete.
    ''' </summary>
    Private Function ExtSql() As String
        Dim I As Integer
        ExtSql = ""

        For I = 1 To gExcelDesignData.Length - 1
            If gExcelDesignData(I).CatchNo = 11 Then
                ExtSql = " WHERE 記録区分番号>=0 and 記録区分番号<=99"
                Exit For
            ElseIf gExcelDesignData(I).CatchNo = 12 Then
                ExtSql = " WHERE 記録区分番号>99 and 記録区分番号<1000"
                Exit For
            End If
        Next I
    End Function

    ''' <summary>
    ''' Reverses CreateUpdateSql's packing. It takes the lap column at pItemNo, which is 1-based,
    ''' and pads it with 180 spaces so short or empty values still yield 20 slots. It then cuts 8
    ''' characters at every 9th position, dropping the spacer. Blank slots become empty quoted
    ''' fields, and other slots keep their padding.
    ''' </summary>
    Private Function SetLapData(pItemData As String, pItemNo As Integer, pStr As String) As String
        Dim Rtn As String
        Dim sData() As String
        Dim chLap() As Char = ",".ToCharArray
        Dim I As Integer
        Dim U As String
        Dim X As String

        Rtn = ""
        sData = pItemData.Split(chLap)

        U = sData(pItemNo - 1) & Space(20 * 9)
        For I = 1 To 20
            X = U.Substring((I - 1) * 9, 8)
            If Len(Trim(X)) = 0 Then
                X = ""
            End If
            Rtn = Rtn & QT & X & QT & CM
        Next
        SetLapData = Rtn
    End Function

    ''' <summary>
    ''' Collects up to three distinct trimmed table names in first-seen order into sMdbTable and
    ''' returns the count. Further names are ignored. For example, A, B, A, C gives 3 with A, B and
    ''' C.
    ''' </summary>
    Private Function GetMdbTables() As Integer
        Dim R As Integer
        Dim I As Integer

        R = 0
        For I = 1 To 3
            sMdbTable(I) = ""
        Next
        For I = 1 To gExcelDesignData.Length - 1
            If Len(Trim(gExcelDesignData(I).MdbTableName)) > 0 Then
                If R = 0 Then
                    R = 1
                    sMdbTable(R) = Trim(gExcelDesignData(I).MdbTableName)
                ElseIf R = 1 Then
                    If sMdbTable(1) <> Trim(gExcelDesignData(I).MdbTableName) Then
                        R = 2
                        sMdbTable(R) = Trim(gExcelDesignData(I).MdbTableName)
                    End If
                ElseIf R = 2 Then
                    If sMdbTable(1) <> Trim(gExcelDesignData(I).MdbTableName) And sMdbTable(2) <> Trim(gExcelDesignData(I).MdbTableName) Then
                        R = 3
                        sMdbTable(R) = Trim(gExcelDesignData(I).MdbTableName)
                    End If
                End If
            End If
        Next
        GetMdbTables = R
    End Function

    'ファイル書き出し
    Private Sub OutputTextFile(pFileName As String)

        ' Writes sw as Shift_JIS lines into a GameNo subfolder of the Ver.6 folder, creating it if
        ' needed. A failure only shows a message, and the run goes on with the next file.
        Try
            Dim enc As System.Text.Encoding =
            System.Text.Encoding.GetEncoding("shift_jis")
            Directory.CreateDirectory(File60.Text & "\" & GameNo)

            Dim sfilename As String = File60.Text & "\" & GameNo & "\" & pFileName
            System.IO.File.WriteAllLines(sfilename, sw, enc)
        Catch ex As Exception
            MsgBox("テキストファイルの書き込みに失敗しました。書き込み先の状態を確認してください。", vbOKOnly, "エラー")
        End Try

    End Sub

    ''' <summary>
    ''' Reads the file as Shift_JIS from the Ver.6 folder itself, without the meet subfolder
    ''' OutputTextFile uses, and returns 1. A failed read, such as a missing file, returns 0 with sw
    ''' reset to two empty slots.
    ''' </summary>
    Private Function InputTextFile(pFileName As String) As Integer
        'ファイル読込
        Dim enc As System.Text.Encoding =
            System.Text.Encoding.GetEncoding("shift_jis")
        Dim filename As String = File60.Text & "\" & pFileName
        Try
            sw = System.IO.File.ReadAllLines(filename, enc)
            InputTextFile = 1
        Catch ex As Exception
            ReDim sw(1)
            InputTextFile = 0
        End Try
    End Function

    ''' <summary>
    ''' Produces one quoted text field from column pMdb (1-based) of the comma-split MDB row. pMode
    ''' picks the conversion: 0 is plain, with blank integers as 0; 30 right-trims strings; 1 to 5
    ''' use the TextToCode_ lookups. A pMdb of 0 gives "0", and a negative one gives an empty field.
    ''' Any exception, such as an index past the row's end, also gives an empty field.
    ''' </summary>
    Private Function AddTextString(pMode As Integer, pMdb As Integer, pDt As String, pStr As String, pDataType As String) As String
        Dim sData() As String
        Dim U As String
        Dim X As Integer = 0
        Dim Y As Integer = 0
        Dim Z As Integer = 0

        Dim chText() As Char = ",".ToCharArray
        sData = pDt.Split(chText)

        If pMdb > 0 Then
            U = ""
            Try
                Select Case pMode
                    Case 0
                        U = sData(pMdb - 1)
                        If pDataType = "I" And Trim(U) = "" Then
                            U = "0"
                        End If
                    Case 30
                        U = sData(pMdb - 1)
                        If pDataType = "S" Then
                            U = RTrim(U)
                        End If
                    Case 1
                        U = TextToCode_Event(Trim(sData(pMdb - 1)))
                    Case 2
                        U = TextToCode_Dist(Trim(sData(pMdb - 1)))
                    Case 3
                        U = TextToCode_Heat(Trim(sData(pMdb - 1)))
                    Case 4
                        U = TextToCode_Sex(Trim(sData(pMdb - 1)))
                    Case 5
                        U = TextToCode_School(Trim(sData(pMdb - 1)))
                    Case 16
                        U = Trim(sData(pMdb - 1))
                        X = ToInt(U, 0)
                        ' An MDB 1 is written as 0, and other values pass through ToInt with
                        ' default 0.
                        If X = 1 Then X = 0
                        U = X.ToString
                    Case 21
                        U = Trim(sData(pMdb - 1))
                        If U = "1" Then
                            U = "True"
                        Else
                            U = "False"
                        End If
                    ' Values of 4 or more set the row's open flag and write 0. Smaller values
                    ' clear the flag and are written as they are.
                    Case 24 'open
                        U = Trim(sData(pMdb - 1))
                        Y = ToInt(U, 0)
                        If Y >= 4 Then
                            sOPFlg = "1"
                            U = "0"
                        Else
                            sOPFlg = "0"
                            U = Y.ToString
                        End If
                    Case 26
                        If sOPFlg = "1" Then
                            U = ""
                        Else
                            U = sData(pMdb - 1)
                        End If
                    Case 27
                        If sOPFlg = "1" Then
                            U = ""
                        Else
                            U = sData(pMdb - 1)
                        End If
                    ' When ToInt gives 0, the column just before is written instead. For pMdb 1
                    ' that index is -1, and the field comes out empty.
                    Case 28
                        U = Trim(sData(pMdb - 1))
                        Z = ToInt(U, 0)
                        If Z = 0 Then
                            U = Trim(sData(pMdb - 2))
                        End If
                End Select
                AddTextString = QT & U & QT
            Catch ex As Exception
                AddTextString = QT & QT
            End Try

        ElseIf pMdb = 0 Then
            AddTextString = QT & "0" & QT
        Else
            AddTextString = QT & QT
        End If

    End Function

    ''' <summary>
    ''' Joins each design column's TextHeader, quoted and comma-separated, in design order so the
    ''' header lines up with the data fields.
    ''' </summary>
    Private Function GetTextHeader(pTextFileName As String) As String
        Dim I As Integer
        Dim RtnStr As String = ""

        For I = 1 To gExcelDesignData.Length - 1
            RtnStr = RtnStr & QT & gExcelDesignData(I).TextHeader & QT & CM
        Next

        GetTextHeader = VBString.Left(RtnStr, Len(RtnStr) - 1)

    End Function

    ''' <summary>
    ''' Returns the number of text files listed, or 0 when the definitions can't be read; Excel is
    ''' then closed again.
    ''' </summary>
    Private Function GetTableLists() As Integer
        Dim pFileName As String
        Dim RetCode As Integer
        Dim appPath As String = My.Application.Info.DirectoryPath

        pFileName = appPath & EXCEL_FILENAME
        ' Without the workbook, the form closes and End stops the program, so no caller sees a
        ' return.
        If File.Exists(pFileName) = False Then
            MsgBox("変換用定義ファイル「\Specifications.xlsx」がプログラムのあるフォルダに見つかりません。", vbOKOnly, "エラー")
            Me.Close()
            End
        End If

        Try
            RetCode = ExcelOpenExcel(pFileName)
            If RetCode <> 0 Then
                RetCode = ExcelOpenSheets(EXCEL_FILELIST)
                If RetCode <> 0 Then
                    RetCode = ExcelReadLists()
                End If
                ' Only a failed sheet open or list read closes Excel here. On success the workbook
                ' stays open for MakeVer60Files, and GoConvert closes it.
                If RetCode = 0 Then ExcelClose()
            End If
        Catch ex As Exception '##########FAILD openExcel ###############
            MsgBox("EXCEL定義データ読み込みエラーがありました。定義ファイルを確認してください", , "エラー")
            ExcelClose()
            RetCode = 0
        End Try
        GetTableLists = RetCode

    End Function

    ''' <summary>
    ''' Reports the values left by the latest step: the text file, the line index into sw and the
    ''' first table.
    ''' </summary>
    Public Function GetCurrentErrorLines() As String
        GetCurrentErrorLines = "対象テキストファイル：" & gCurrentTextFileName & " 対象行：" & CStr(gCurrentTextFileLine) & " MDB:" & sMdbTable(1)
    End Function


#Region "Designer"
    ''' <summary>
    ''' Appends the executing assembly's file major, minor and build numbers to the version label.
    ''' </summary>
    Private Sub DbConverter_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        With Me.lblVersion
            .Text = .Text & " " & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileMajorPart & "." & _
                FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileMinorPart & "." & _
                FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileBuildPart
        End With
    End Sub
#End Region

End Class
End Namespace
