' Stand-in for Microsoft Excel, which XLSX.vb reaches through COM on Windows and which can't be had
' here. It declares only the members that XLSX.vb calls, and reads the workbook with ExcelDataReader.
' CreateObject("Excel.application") makes the Application class below through its ProgId.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ExcelDataReader

Namespace Microsoft.Office.Interop.Excel

    <ProgId("Excel.Application")>
    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks

        Public Sub Quit()
        End Sub
    End Class

    Public Class Workbooks
        Public Function Open(ByVal Filename As String) As Workbook
            Return New Workbook(Filename)
        End Function
    End Class

    Public Class Workbook
        Public ReadOnly Property Sheets As New Sheets

        Friend Sub New(ByVal pFileName As String)
            Using stream As FileStream = File.OpenRead(pFileName), reader As IExcelDataReader = ExcelReaderFactory.CreateReader(stream)
                Do
                    Dim sheet As New Worksheet With {.Name = reader.Name}
                    While reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        For i As Integer = 0 To row.Length - 1
                            row(i) = reader.GetValue(i)
                        Next
                        sheet.Rows.Add(row)
                    End While
                    Sheets.List.Add(sheet)
                Loop While reader.NextResult()
            End Using
        End Sub

        Public Sub Close()
        End Sub
    End Class

    Public Class Sheets
        Implements IEnumerable

        Friend ReadOnly List As New List(Of Worksheet)

        ''' <summary>
        ''' 1-based, as in Excel: index 0 throws.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Index As Integer) As Worksheet
            Get
                Return List(Index - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

    Public Class Worksheet
        Public Property Name As String
        Friend ReadOnly Rows As New List(Of Object())

        ''' <summary>
        ''' 1-based row and column; a cell past the data reads as empty.
        ''' </summary>
        Public ReadOnly Property Cells(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Range
            Get
                Dim value As Object = Nothing
                If RowIndex <= Rows.Count AndAlso ColumnIndex <= Rows(RowIndex - 1).Length Then
                    value = Rows(RowIndex - 1)(ColumnIndex - 1)
                End If
                Return New Range With {.Text = Convert.ToString(value)}
            End Get
        End Property
    End Class

    Public Class Range
        ''' <summary>
        ''' The cell's shown text: "" for an empty cell.
        ''' </summary>
        Public Property Text As String
    End Class

End Namespace
