Imports System.IO
Imports System.Reflection
Imports Mono.Data.Sqlite

''' <summary>
''' Answers the program's own message boxes: a WinForms timer on the test's thread finds the open
''' message box, keeps its text and presses the next answer's button ("OK" or "Cancel").
''' </summary>
Friend Class MessageBoxAnswerer
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly answers As Queue(Of String)
    Private WithEvents timer As New Timer With {.Interval = 50, .Enabled = True}

    Public Sub New(ParamArray answers() As String)
        Me.answers = New Queue(Of String)(answers)
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs) Handles timer.Tick
        For Each form As Form In Application.OpenForms
            If form.GetType().Name = "MessageBoxForm" AndAlso form.Visible AndAlso answers.Count > 0 Then
                Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
                Messages.Add(CStr(form.GetType().GetField("msgbox_text", flags).GetValue(form)))
                Dim answer As String = answers.Dequeue()
                For Each button As Button In CType(form.GetType().GetField("buttons", flags).GetValue(form), Button())
                    If button IsNot Nothing AndAlso button.Text = answer Then button.PerformClick()
                Next
                Exit For
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class

Friend Module TestFiles

    ''' <summary>
    ''' A new empty folder for one test.
    ''' </summary>
    Friend Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "DbConverterTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Runs a conversion from the main form's own button, as a user does, answering its message
    ''' boxes in turn; returns their texts.
    ''' </summary>
    Friend Function Convert(ByVal button As Func(Of DbConverter.DbConverter, Button), ByVal mdb As String, ByVal folder As String, ParamArray answers() As String) As List(Of String)
        Using form As DbConverter.DbConverter = My.MyProject.Forms.DbConverter, answerer As New MessageBoxAnswerer(answers)
            form.Show()
            form.File53.Text = mdb
            form.File60.Text = folder
            button(form).PerformClick()
            Return answerer.Messages
        End Using
    End Function

    ''' <summary>
    ''' Runs SQL with its values as parameters on an SQLite file, which the Jet stand-in reads as a
    ''' meet database; the file is made when it is missing.
    ''' </summary>
    Friend Sub ExecuteSql(ByVal file As String, ByVal sql As String, ParamArray values() As Object)
        Using cn As New SqliteConnection("Data Source=" & file), command As SqliteCommand = NewCommand(cn, sql, values)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The first row that the query finds, its values as text.
    ''' </summary>
    Friend Function QueryRow(ByVal file As String, ByVal sql As String, ParamArray values() As Object) As String()
        Using cn As New SqliteConnection("Data Source=" & file), command As SqliteCommand = NewCommand(cn, sql, values), reader As SqliteDataReader = command.ExecuteReader()
            reader.Read()
            Return Enumerable.Range(0, reader.FieldCount).Select(Function(i) System.Convert.ToString(reader.GetValue(i))).ToArray()
        End Using
    End Function

    Private Function NewCommand(ByVal cn As SqliteConnection, ByVal sql As String, ByVal values() As Object) As SqliteCommand
        cn.Open()
        Dim command As New SqliteCommand(sql, cn)
        For Each value As Object In values
            command.Parameters.Add(New SqliteParameter With {.Value = value})
        Next
        Return command
    End Function

    ''' <summary>
    ''' A meet database holding only 大会設定, with one row.
    ''' </summary>
    Friend Sub MakeMeet(ByVal file As String, ByVal name As String, ByVal held As String)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        ExecuteSql(file, "CREATE TABLE 大会設定 (大会名 TEXT, 会場 TEXT, 主催者 TEXT, 開催日 TEXT)")
        ExecuteSql(file, "INSERT INTO 大会設定 VALUES (?, ?, ?, ?)", name, "会場", "主催", held)
    End Sub

End Module
