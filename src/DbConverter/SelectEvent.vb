' Lets the user pick a meet file. It scans a folder tree for .mdb files, reads each file's
' settings through the Mdb module, and fills a 99-row list in which row N stands for meet N, with
' N taken from the file name. Rows without a file keep a bare number. eFiles maps the chosen row
' back to a path, which OK stores in gSelectEvent; Cancel leaves it empty.
Imports System.IO

Namespace DbConverter
Public Class SelectEvent

    ''' <summary>
    ''' The form's result: the chosen file path, or empty after Cancel.
    ''' </summary>
    Public gSelectEvent As String
    ''' <summary>
    ''' The file found for each listed meet number; Nothing for a slot without one.
    ''' </summary>
    Private eFiles As String()

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim fbd As New FolderBrowserDialog

        'ダイアログのタイトルを指定する
        fbd.Description = "MDBの入っているフォルダを指定してください。"
        'root folderの指定
        fbd.RootFolder = Environment.SpecialFolder.Desktop
        '初期選択するフォルダを指定する
        ' 実在するフォルダでないとエラーになる
        fbd.SelectedPath = Application.StartupPath & "\V5DB"
        'ユーザーが新しいフォルダーを作成できるようにする
        fbd.ShowNewFolderButton = True
        'ダイアログを表示する
        If fbd.ShowDialog(Me) = DialogResult.OK Then
            TxtMdbFolder.Text = fbd.SelectedPath
            DispEventList()
        End If
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        gSelectEvent = ""
        Me.Close()
    End Sub

    Private Sub SelectEvent_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Len(TxtMdbFolder.Text) > 0 Then
            DispEventList()
        End If
    End Sub

    Private Sub DispEventList()
        Dim eCode As String()
        Dim eNo As Integer
        Dim i As Integer
        Dim buf As String
        Dim files As String()

        ReDim eCode(100)
        ReDim eFiles(100)
        files = Directory.GetFiles(TxtMdbFolder.Text, "*.mdb", SearchOption.AllDirectories)
        LstEvents.Items.Clear()
        For i = 1 To 99
            ' Placeholders run from "01 " to "99 "; slots 0 and 100 are never listed.
            eCode(i) = VBString.Right("0" & i.ToString, 2) & " "
        Next
        For i = 1 To files.Length
            buf = GetMdbData(files(i - 1))
            If Len(buf) > 0 Then
                ' The first two characters are the meet number, and a later file with the same
                ' number replaces the earlier one.
                eNo = Int32.Parse(VBString.Left(buf, 2))
                eCode(eNo) = buf
                eFiles(eNo) = files(i - 1)
            End If
        Next
        For i = 1 To 99
            LstEvents.Items.Add(eCode(i))
        Next
    End Sub

    Private Function GetMdbData(ByVal pFilename As String) As String
        GetMdbData = ""
        Dim Name As String
        Dim Dat As String
        Dim eCode As String
        Dim listArr As String()
        Try 'EXCEPTION対策
            ' If opening fails, ReadMdb shows its error dialog, where Cancel ends the program.
            OpenMdb(pFilename)
            ReadMdb("大会設定", 1, "")
            If dt1.Length > 0 Then
                '大会NO・大会名取得
                eCode = GetGameNo(pFilename)
                ' Fields 0 and 3 of the first settings row hold the name and the date. With no
                ' rows, dt1(1) is Nothing, Split throws, and the Catch returns "".
                listArr = dt1(1).Split(",")
                Name = listArr(0)
                Dat = listArr(3)
                ' Builds e.g. "05 " plus the name widened and padded to 26 characters, plus the
                ' date fitted to 11.
                GetMdbData = VBString.Right("0" & eCode, 2) & " " & VBString.FixStringWide(Name, 26) & VBString.FixString(Dat, 11)
            End If
            CloseMdb()
        Catch ex As Exception
            CloseMdb()
        End Try
    End Function

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim eCode As String = LstEvents.SelectedItem
        ' A placeholder row, with no file behind it, counts as no choice.
        If Len(eCode) = 0 OrElse Len(eFiles(LstEvents.SelectedIndex + 1)) = 0 Then
            MsgBox("大会が選択されていません。", MsgBoxStyle.OkOnly, "確認")
        Else
            eCode = Trim(VBString.Left(eCode, 2))
            ' The path is that of the file found, such as "Swim5.mdb" or one in a subfolder.
            gSelectEvent = eFiles(Int32.Parse(eCode))
            Me.Close()
        End If
    End Sub
End Class

End Namespace
