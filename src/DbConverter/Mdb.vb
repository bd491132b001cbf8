' Keeps one shared Jet OLE DB connection to an .mdb file and runs SQL over it. OpenMdb must come
' before ReadMdb, InsertMDB, DeleteMDB or UpdateMDB, and CloseMdb ends the session. ReadMdb copies
' rows into one of three public string arrays, chosen by an index, with one comma-joined line per
' row. When a statement fails, the user is asked OK or Cancel, and Cancel ends the program.
' GetTablesMDB and GetGameNo work without the shared connection.
Imports System.Data.OleDb

Namespace DbConverter
Module Mdb
    ''' <summary>
    ''' Every call shares this connection, and each statement replaces the command field with a new
    ''' command made from it.
    ''' </summary>
    Private cn As New OleDb.OleDbConnection
    Private command As OleDb.OleDbCommand
    Private reader As OleDb.OleDbDataReader

    ''' <summary>
    ''' Row buffers for ReadMdb index 1, 2 and 3; rows start at slot 1 and slot 0 stays unused.
    ''' </summary>
    Public dt1 As String()
    Public dt2 As String()
    Public dt3 As String()
    Public ac As String()
    Public Const MDB_TEMPLATE As String = "\SwimVer5.xxx"

#Region "データベース接続"

    ''' <summary>
    ''' MDBファイルをOpen
    ''' </summary>
    Public Function OpenMdb(ByVal pFileName As String) As Boolean
        Try
            cn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=""" & pFileName & """;"
            cn.Open()
            Return True
        Catch ex As Exception
            ' Failure gives False with no message, so a caller that goes on anyway gets the error
            ' dialog of its next statement.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' MDBファイルをClose
    ''' </summary>
    Public Sub CloseMdb()
        ' Errors here are swallowed. When no command was created yet, there is none to dispose.
        Try
            If command IsNot Nothing Then command.Dispose()
            cn.Close()
            cn.Dispose()

            ' Leaves each buffer in the same two-slot empty shape that ReadMdb uses, so no rows
            ' survive a close.
            ReDim dt1(1)
            ReDim dt2(1)
            ReDim dt3(1)
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "データベース操作"

    ''' <summary>
    ''' データを参照
    ''' </summary>
    Public Sub ReadMdb(ByVal pTableName As String, ByVal pIndex As String, ByVal pWhere As String)
        Dim cama As Integer
        Dim i As Integer
        Dim ca As String

        Dim cnt As Integer
        Try 'EXCEPTION対策
            command = cn.CreateCommand()
            ' pWhere follows the table name directly, so it must be empty or start with a space,
            ' e.g. " WHERE x=1".
            command.CommandText = "SELECT COUNT(*) FROM " & pTableName & pWhere
            cnt = command.ExecuteScalar()
            If cnt > 0 Then
                Select Case pIndex
                    Case 1
                        ' Sizing to count+1 gives slots 0..count+1; with 3 rows the buffer has 5
                        ' slots and the rows fill 1..3.
                        ReDim dt1(cnt + 1)
                    Case 2
                        ReDim dt2(cnt + 1)
                    Case 3
                        ReDim dt3(cnt + 1)
                End Select
                command.CommandText = "SELECT * FROM " & pTableName & pWhere
                reader = command.ExecuteReader
                cama = reader.FieldCount   '2012/02/29

                cnt = 0
                While reader.Read
                    ca = ""
                    cnt = cnt + 1 '2012/02/29
                    For i = 1 To cama '2012/02/29
                        ' Every field gets a trailing comma, so the fields "A" and 5 give "A,5,",
                        ' and splitting that line yields one extra empty element.
                        ca = ca & reader(i - 1) & ","
                    Next
                    Select Case pIndex
                        Case 1
                            dt1(cnt) = ca  '2012/02/29
                        Case 2
                            dt2(cnt) = ca  '2012/02/29
                        Case 3
                            dt3(cnt) = ca  '2012/02/29
                    End Select
                End While
                reader.Close()
            Else
                Select Case pIndex
                    Case 1
                        ReDim dt1(1)
                    Case 2
                        ReDim dt2(1)
                    Case 3
                        ReDim dt3(1)
                End Select
            End If
        Catch ex As Exception
            ' Any error resets the chosen array the same way, after the same question as InsertMDB.
            ConfirmGoingOn(pTableName & "の読み込み時にエラーになりました。")
            Select Case pIndex
                Case 1
                    ReDim dt1(1)
                Case 2
                    ReDim dt2(1)
                Case 3
                    ReDim dt3(1)
            End Select
        End Try
    End Sub

    ''' <summary>
    ''' データを追加
    ''' </summary>
    Public Function InsertMDB(ByVal pSql As String) As Integer
        Dim ret As Integer = 0
        Try
            command = cn.CreateCommand()
            command.CommandText = pSql
            ' The affected row count, or 0 when the statement failed and the user chose OK.
            ret = command.ExecuteNonQuery
        Catch ex As Exception
            ConfirmGoingOn(DbConverter.GetCurrentErrorLines & "]実行時にエラーになりました。")
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' データを削除
    ''' </summary>
    Public Function DeleteMDB(ByVal pSql As String) As Integer
        Dim ret As Integer = 0
        Try
            command = cn.CreateCommand()
            command.CommandText = pSql
            ret = command.ExecuteNonQuery
        Catch ex As Exception
            ConfirmGoingOn(DbConverter.GetCurrentErrorLines & "]実行時にエラーになりました。")
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' データを更新
    ''' </summary>
    Public Function UpdateMDB(ByVal pSql As String) As Integer
        Dim ret As Integer = 0
        Try
            command = cn.CreateCommand()
            command.CommandText = pSql
            ret = command.ExecuteNonQuery
        Catch ex As Exception
            ConfirmGoingOn(DbConverter.GetCurrentErrorLines & "]実行時にエラーになりました。")
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Shows a statement's error with OK and Cancel: OK goes on, Cancel ends the program.
    ''' </summary>
    Private Sub ConfirmGoingOn(ByVal pMessage As String)
        ' On Cancel this calls ExcelClose and CloseMdb, and End then stops the process at once.
        If MsgBox(pMessage & "処理を中止する時はキャンセルを押してください", MsgBoxStyle.OkCancel, "エラー") = MsgBoxResult.Cancel Then
            ExcelClose()
            CloseMdb()
            End
        End If
    End Sub

#End Region

#Region "ファイル検出"

    Public Sub GetTablesMDB(ByVal pTableName As String)
        ' This local connection hides the module one, so listing tables leaves an open session
        ' alone; pTableName here is the file path.
        Dim cn As New OleDbConnection
        Dim tb As String
        Dim t As Integer
        Try
            cn.ConnectionString = ("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & pTableName)
            cn.Open()

            'スキーマテーブルを取得
            Dim tbl As DataTable = cn.GetSchema("Tables")

            ReDim ac(tbl.Rows.Count)
            'すべての行を列挙する
            For t = 0 To tbl.Rows.Count - 1
                tb = tbl.Rows(t)("TABLE_NAME").ToString()
                ' Jet system tables, named msys… in any letter case, are skipped and leave their
                ' slot Nothing: rows A, MSysObjects, B give ac(1)=A, ac(2)=Nothing, ac(3)=B.
                If Left(tb.ToLower, 4) <> "msys" Then
                    ac(t + 1) = tb
                End If
            Next
        Catch ex As Exception
            ' The list from an earlier call is not kept.
            ReDim ac(0)
        Finally
            If cn IsNot Nothing Then
                cn.Close()
            End If
        End Try
    End Sub

    Public Function GetGameNo(ByVal pFileName As String) As String
        ' Reads the last six characters. "Swim5.mdb" gives "m5.mdb", so the digit after m, "5";
        ' "Swim12.mdb" gives "12.mdb", so "12". Parsing drops a leading zero ("07" gives "7") and
        ' throws on non-digits.
        Dim rightStr As String = VBString.Right(pFileName, 6)
        If rightStr.Substring(0, 1) = "m" Then
            rightStr = Mid(rightStr, 2)
            GetGameNo = Int32.Parse(VBString.Left(rightStr, 1))
        Else
            GetGameNo = Int32.Parse(VBString.Left(rightStr, 2))
        End If
    End Function

#End Region

End Module
End Namespace
