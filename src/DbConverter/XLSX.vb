' Reads a specification workbook through Excel automation into two module-level arrays that the
' rest of the program can use. ExcelOpenExcel starts Excel and opens the workbook. ExcelOpenSheets
' then picks a worksheet by name into the shared sheet field. ExcelReadLists or ExcelDesignSheets
' reads that sheet row by row and releases it in its Finally, so ExcelOpenSheets must be called
' again before each read. ExcelClose closes the workbook and quits Excel. Option Strict is off
' because the application object is held as Object and its calls are late-bound.
Option Strict Off
Option Explicit On
Imports Microsoft.Office.Interop
Namespace DbConverter
Public Module XLSX
    Public Const EXCEL_FILENAME As String = "\Specifications.xlsx"		'Excel設計ファイル
    Public Const EXCEL_FILELIST As String = "ファイル一覧表"		'「ファイル一覧表」デフォルト
    ''' <summary>
    ''' Late-bound Excel application; set by ExcelOpenExcel and quit by ExcelClose or by a failed
    ''' open.
    ''' </summary>
    Private oXls As Object 'エクセルオブジェクト
    Private oXlsWorkbook As Excel.Workbook
    ''' <summary>
    ''' Worksheet chosen by ExcelOpenSheets; each read function releases it when it finishes.
    ''' </summary>
    Private oXlsSheet As Excel.Worksheet
    ''' <summary>
    ''' Scratch cell shared by the readers and CountRows, so each of them overwrites whatever the
    ''' others left here.
    ''' </summary>
    Private oXlsRange As Excel.Range
    Public gExcelLists() As EXCEL_LISTS_DATA			'「ExcelファイルListsシート」レイアウト

    ''' <summary>
    ''' One row of the list sheet, with the fields in column order 1 to 7, starting at sheet row 2.
    ''' </summary>
    Public Structure EXCEL_LISTS_DATA	'「ExcelファイルListsシート」レイアウト
        Dim pNo1 As Integer				'No
        Dim sTableName As String		'Table名
        Dim pNo2 As Integer				'件数
        Dim sTextFileName As String		'TEXTファイル名
        Dim master As String 			'マスタ(YES/NO)
		Dim CatchNo As Integer			'キーNo
		Dim MdbMaster As String			'マスタ(YES/NO)
    End Structure
    Public gExcelDesignData() As EXCEL_DESIGN_DATA
    ''' <summary>
    ''' One row of the design sheet, with the fields in column order 1 to 8, starting at sheet row
    ''' 4.
    ''' </summary>
    Public Structure EXCEL_DESIGN_DATA	'Excelフォーマット
        Dim TextItemNo As Integer				'項目番号
        Dim TextHeader As String				'項目名 
        Dim MdbTableName As String				'データベース テーブル名
        Dim MdbItemName As String				'フィールド項目名
        Dim MdbItemNo As Integer				'データベース順位（Insert時の配列要素順）
        Dim CatchNo As Integer					'キーNo
        Dim DataType As String					'データ型
        Dim MaxLength As Integer				'最大文字数
    End Structure

	Public Function ExcelOpenExcel(ByVal pFileName As String) As Integer
		' ***********************************************************
		'     機能 : 「設計書ファイルを開く
		'     備考 : pFileName:Excel名 
		'     返り値 : 1:正常 0:エラー 
		' ***********************************************************
		ExcelOpenExcel = 1
		' The return stays 1 unless the Catch runs; if Excel started but the workbook failed to
		' open, the Catch quits Excel before reporting the error.
		Try
			oXls = CreateObject("Excel.application")
			oXlsWorkbook = oXls.Workbooks.Open(pFileName)
		Catch ex As Exception
			'Excelが起動していれば終了する
			If oXls IsNot Nothing Then
				oXls.Quit()
				ReleaseExcelObject(oXls)
			End If
			MsgBox(pFileName & "が開けません。インストール内容を確認してください。", , "エラー")
			ExcelOpenExcel = 0
			Exit Function
		End Try
	End Function

	Public Function ExcelOpenSheets(ByVal pSheets As String) As Integer
		' ***********************************************************
		'     機能 : 設計書ファイルのシートを開く
		'     備考 : pSheets:シート名 
		'     返り値 : 1:正常 0:エラー 
		' ***********************************************************
		ExcelOpenSheets = 1
		Try
			' getSheetIndex returns 0 for an unknown name, and Excel's Sheets collection is
			' 1-based, so that access fails and the Catch returns 0.
			oXlsSheet = oXlsWorkbook.Sheets(getSheetIndex(pSheets, oXlsWorkbook.Sheets))
		Catch ex As Exception
			MsgBox(pSheets & "が開けません。インストール内容を確認してください。", MsgBoxStyle.OkOnly, "エラー")
			ExcelOpenSheets = 0
			Exit Function
		End Try
	End Function


	''' <summary>
	''' Needs a successful ExcelOpenExcel first; there is no Try, so a missing workbook or
	''' application makes this throw.
	''' </summary>
	Public Function ExcelClose() As Integer
		' ***********************************************************
		'     機能 : 「Excelファイル」を閉じる
		'     引数 : 
		'     備考 : 
		'     返り値 : 0:正常 
		' ***********************************************************
		ExcelClose = 0

		'Book(ファイル)を閉じる
		oXlsWorkbook.Close()
		ReleaseExcelObject(oXlsWorkbook)
		'アプリケーション(Excel.Application)終了
		oXls.Quit()

		'Excel.Applicationオブジェクトで使用していたメモリの開放
		ReleaseExcelObject(oXls)

		System.Windows.Forms.Application.DoEvents()


	End Function
	
	Public Function ExcelReadLists() As Integer
		' ************************************************************************************
		'     機能 : 「ExcelファイルListsシート」をよみこみ設計書レイアウト (gExcelLists) を作成
		'     返り値 : 転送するテーブルの数 0:エラー 
		' ************************************************************************************
		Dim j, max As Integer
		Dim pStr As String

		' CountRows returns the number of the first blank row, and the larger count of columns 2
		' and 4 sizes the array. For example, data in rows 2 to 6 gives 7 - 2 = 5, so the array is
		' 0 to 5, rows 2 to 6 land in slots 1 to 5, and slot 0 stays unused.
		max = Math.Max(CountRows(2), CountRows(4)) - 2
		ReDim gExcelLists(max)
		j = 1
		pStr = "*"									'初期化
		ExcelReadLists = 0
		Try
			While pStr <> ""
				j = j + 1							'行カウント
				
				'No 1
				oXlsRange = oXlsSheet.Cells(j, 1)
				' A blank column 1 ends the read before anything from that row is stored.
				If Len(oXlsRange.Text) < 1 Then Exit While		'データがない場合は終了
				' Non-numeric text makes Integer.Parse throw; the Catch then shows a message and
				' the function returns 0.
				gExcelLists(j - 1).pNo1 = Integer.Parse(oXlsRange.Text)
				
				'Table名
				oXlsRange = oXlsSheet.Cells(j, 2)
				gExcelLists(j - 1).sTableName = Trim(oXlsRange.Text.ToString)
				
				'件数
				oXlsRange = oXlsSheet.Cells(j, 3)
				gExcelLists(j - 1).pNo2 = Integer.Parse(oXlsRange.Text)
				
				'TEXTファイル名
				oXlsRange = oXlsSheet.Cells(j, 4)
				gExcelLists(j - 1).sTextFileName = Trim(oXlsRange.Text.ToString)

				'マスタ
				oXlsRange = oXlsSheet.Cells(j, 5)
				gExcelLists(j - 1).master = Trim(oXlsRange.Text.ToString)

				'キーNo
				oXlsRange = oXlsSheet.Cells(j, 6)
				' A blank key column becomes 0 instead of failing the parse.
				If Len(oXlsRange.Text) = 0 Then
					gExcelLists(j - 1).CatchNo = 0
				Else
					gExcelLists(j - 1).CatchNo = Integer.Parse(oXlsRange.Text)
				End If

				'マスタ
				oXlsRange = oXlsSheet.Cells(j, 7)
				gExcelLists(j - 1).MdbMaster = Trim(oXlsRange.Text.ToString)

				' A row that has a number but a blank table name is still stored, and then it ends
				' the loop.
				pStr = gExcelLists(j - 1).sTableName
			End While
			' Counts the slots after index 0, that is, the rows sized by CountRows rather than the
			' rows actually read; in the example above this gives 5.
			ExcelReadLists = gExcelLists.Length - 1		'Excelから転送するテーブルの数
			Exit Function										'正常終了
		Catch ex As Exception
			MsgBox("EXCEL定義データ読み込みエラーがありました。定義ファイルを確認してください", , "エラー")

		Finally
			'ハンドルを開放
			ReleaseExcelObject(oXlsRange)

			'シートを閉じる(Worksheetオブジェクト)
			ReleaseExcelObject(oXlsSheet)
		End Try

	End Function


	Public Function ExcelDesignSheets() As Integer
		' ************************************************************************************
		'     機能 : 「設計書」をよみこみ設計書レイアウト (gExcelDesignData) を作成
		'     返り値 : gExcelDesignDataの要素数 0:エラー 
		' ************************************************************************************
        Dim j, max As Integer
        Dim pStr As String

        ' Design data starts at row 4 (j + 3 with j = 1). For example, with rows 2 to 8 filled and
        ' row 9 blank, this gives 9, the array is 0 to 5, and rows 4 to 8 fill slots 1 to 5.
        max = CountRows(1)
        ReDim gExcelDesignData(max - 4)
        j = 0
        pStr = "*"                                  '初期化
        ExcelDesignSheets = 0
        ' A parse failure leaves the return at 0 and shows no message, unlike ExcelReadLists; the
        ' Finally releases the range and the sheet either way.
        Try
            While pStr <> ""
                j = j + 1                           '行カウント

				'項目番号 
				oXlsRange = oXlsSheet.Cells(j + 3, 1)
                If Len(oXlsRange.Text) < 1 Then Exit While		'データがない場合は終了
                gExcelDesignData(j).TextItemNo = Integer.Parse(oXlsRange.Text)

                '項目名
                oXlsRange = oXlsSheet.Cells(j + 3, 2)
                gExcelDesignData(j).TextHeader = Trim(oXlsRange.Text.ToString)

                'データベース テーブル名
                oXlsRange = oXlsSheet.Cells(j + 3, 3)
                gExcelDesignData(j).MdbTableName = Trim(oXlsRange.Text.ToString)

                'データベース フィールド名
                oXlsRange = oXlsSheet.Cells(j + 3, 4)
                gExcelDesignData(j).MdbItemName = Trim(oXlsRange.Text.ToString)

                'データベース順位（Insert時の配列要素順）
                oXlsRange = oXlsSheet.Cells(j + 3, 5)
                If Len(oXlsRange.Text) = 0 Then
                    gExcelDesignData(j).MdbItemNo = 0
                Else
                    gExcelDesignData(j).MdbItemNo = Integer.Parse(oXlsRange.Text)
                End If

                'キーNo
                oXlsRange = oXlsSheet.Cells(j + 3, 6)
                If Len(oXlsRange.Text) = 0 Then
                    gExcelDesignData(j).CatchNo = 0
                Else
                    gExcelDesignData(j).CatchNo = Integer.Parse(oXlsRange.Text)
                End If

                'データ型
                oXlsRange = oXlsSheet.Cells(j + 3, 7)
                gExcelDesignData(j).DataType = Trim(oXlsRange.Text.ToString)

                '最大文字数
                oXlsRange = oXlsSheet.Cells(j + 3, 8)
                If Len(oXlsRange.Text) = 0 Then
                    gExcelDesignData(j).MaxLength = 0
                Else
                    gExcelDesignData(j).MaxLength = Integer.Parse(oXlsRange.Text)
                End If

                ' An Integer's text is never empty, so the loop ends only through the blank-cell
                ' Exit While or an exception.
                pStr = gExcelDesignData(j).TextItemNo.ToString
            End While
            ' Returns the full array length, index 0 included; in the example above this gives 6,
            ' whereas ExcelReadLists subtracts 1.
            ExcelDesignSheets = gExcelDesignData.Length		'Excelから転送する項目の数
            Exit Function                                       '正常終了
        Catch ex As Exception   ' Integer.Parseに引っかかった場合
        Finally

            'ハンドルを開放
            ReleaseExcelObject(oXlsRange)

            'シートを閉じる(Worksheetオブジェクト)
            ReleaseExcelObject(oXlsSheet)

        End Try

    End Function

    ''' <summary>
    ''' Walks down column pCol from row 2 until a cell's trimmed text is empty and returns that
    ''' row's number; for example, filled rows 2 to 6 give 7. Any exception returns 0.
    ''' </summary>
    Private Function CountRows(pCol As Integer) As Integer
        Dim j As Integer
        Dim pStr As String

        CountRows = 0
        j = 1
        pStr = "*"                                  '初期化
        Try
            While pStr <> ""
                j = j + 1                           '行カウント

				oXlsRange = oXlsSheet.Cells(j, pCol)
                pStr = Trim(oXlsRange.Text.ToString)
            End While
            CountRows = j
            Exit Function                                       '正常終了
        Catch ex As Exception
        End Try
    End Function

	''' <summary>
	''' Releases a COM object of Excel's; an object that is no COM object, such as the stand-in's, has
	''' nothing to release.
	''' </summary>
	Private Sub ReleaseExcelObject(ByVal pObject As Object)
		' ReleaseComObject decrements the runtime wrapper's reference count; the caller's field
		' still refers to the wrapper afterwards.
		If System.Runtime.InteropServices.Marshal.IsComObject(pObject) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pObject)
	End Sub

	''' <summary>
	''' Returns the 1-based position of the first worksheet whose name equals sheetName, or 0 when
	''' none matches.
	''' </summary>
	Private Function getSheetIndex(ByVal sheetName As String, ByVal shs As Excel.Sheets) As Integer
		' ************************************************************************************
		'     機能 : indexを返す
		'     Param :
		'     返り値 : 
		' ************************************************************************************
		Dim i As Integer

		i = 0
		For Each shtObj As Excel.Worksheet In shs
			If sheetName = shtObj.Name Then
				Return (i + 1)
			End If
			i += 1
		Next

		Return 0
	End Function

End Module
End Namespace
