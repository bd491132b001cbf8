' Static string helpers shaped like the Visual Basic Left, Mid and Right functions but built on
' 0-based String.Substring. The class also has fixed-width padding, a cut limited by byte count in
' code page 932, and an integer conversion with a fallback. Positions passed in are 1-based and
' get -1 before Substring. Each method stands alone, and LenB serves only Left2.
Imports System.Text

Namespace DbConverter
Public Class VBString

    ''' <summary>
    ''' 任意の長さの文字列を、左端から切り取って返します。
    ''' </summary>
    ''' <param name="stTarget">対象となる文字列です。</param>
    ''' <param name="iLength">取り出す文字列の長さです。</param>
    ''' <returns>任意の長さの文字列です。</returns>
    ''' <remarks>
    ''' 元の文字列が長さ0の文字列か、第2引数に同じ・大きい値が指定されていた場合、元の文字列がそのまま返されます。
    ''' </remarks>
    Public Shared Function Left(ByVal stTarget As String, ByVal iLength As Integer) As String
        ' A negative length makes Substring throw.
        If iLength <= stTarget.Length Then
            Return stTarget.Substring(0, iLength)
        Else
            Return stTarget
        End If
    End Function

    ''' <summary>
    ''' 任意の長さの文字列を、開始位置から取り出して返します。
    ''' </summary>
    ''' <param name="stTarget">対象となる文字列です。</param>
    ''' <param name="iStart">取り出しを開始する位置です。左端を最初として、1から始まります。</param>
    ''' <returns>任意の長さの文字列です。</returns>
    ''' <remarks>
    ''' 元の文字列が長さ0の文字列か、第2引数の値が元の文字列の長さより大きい場合、長さ0の文字列が返されます。
    ''' </remarks>
    Public Shared Function Mid(ByVal stTarget As String, ByVal iStart As Integer) As String
        If iStart <= stTarget.Length Then
            ' iStart is 1-based, so Mid("abcde", 2) returns "bcde"; a start of 0 or less makes
            ' Substring throw.
            Return stTarget.Substring(iStart - 1)
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' 任意の長さの文字列を、開始位置から取り出して返します。
    ''' </summary>
    ''' <param name="stTarget">対象となる文字列です。</param>
    ''' <param name="iStart">取り出しを開始する位置です。左端を最初として、1から始まります。</param>
    ''' <param name="iLength">取り出す文字列の長さです。</param>
    ''' <returns>任意の長さの文字列です。</returns>
    ''' <remarks>
    ''' 元の文字列が長さ0の文字列か、第2引数の値が元の文字列の長さより大きい・同じ場合、
    ''' 長さ0の文字列が返されます。
    ''' 開始位置から取得できる文字列より第3引数のサイズが大きい場合は、
    ''' 開始位置から最後までの文字列が返されます。
    ''' </remarks>
    Public Shared Function Mid(ByVal stTarget As String, ByVal iStart As Integer, ByVal iLength As Integer) As String
        If iStart <= stTarget.Length Then
            ' The requested end is iStart + iLength - 1. Mid("abcde", 4, 9) ends at 12, past 5, so
            ' the rest, "de", comes back. A start equal to the length, as in Mid("abcde", 5, 1),
            ' gives "e".
            If iStart + iLength - 1 <= stTarget.Length Then
                Return stTarget.Substring(iStart - 1, iLength)
            Else
                Return stTarget.Substring(iStart - 1)
            End If
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' 任意の長さの文字列を、右端から切り取って返します。
    ''' </summary>
    ''' <param name="stTarget">対象となる文字列です。</param>
    ''' <param name="iLength">取り出す文字列の長さです。</param>
    ''' <returns>任意の長さの文字列です。</returns>
    ''' <remarks>
    ''' 元の文字列が長さ0の文字列か、第２引数に同じ・大きい値が指定されていた場合、元の文字列がそのまま返されます。
    ''' </remarks>
    Public Shared Function Right(ByVal stTarget As String, ByVal iLength As Integer) As String
        If iLength <= stTarget.Length Then
            ' Right("abcdef", 2) starts at index 4 and returns "ef".
            Return stTarget.Substring(stTarget.Length - iLength)
        Else
            Return stTarget
        End If
    End Function

    ''' <summary>
    ''' 文字数固定文字列(全角)の取得
    ''' </summary>
    Public Shared Function FixStringWide(ByVal pStr As String, ByVal pCount As Integer) As String
        Dim Tmp As String = pStr & Space(pCount)
        ' Trim drops leading and trailing spaces, LSet pads or cuts to pCount, and Wide turns
        ' narrow characters, padding included, into full-width ones: ("ABC", 5) gives "ＡＢＣ" and
        ' two full-width spaces.
        Return StrConv(LSet(Trim(Tmp), pCount), VbStrConv.Wide)
    End Function

    ''' <summary>
    ''' 文字数固定文字列の取得
    ''' </summary>
    Public Shared Function FixString(ByVal pStr As String, ByVal pCount As Integer) As String
        Dim Tmp As String = pStr & Space(pCount)
        ' Unlike FixStringWide, this keeps leading spaces and converts nothing: ("X", 3) gives "X
        ' ", and a longer string is cut.
        Return Tmp.Substring(0, pCount)
    End Function

    ''' <summary>
    ''' バイト数を指定してかきとり
    ''' </summary>
    ''' <param name="pTarget"></param>
    ''' <param name="pByteLen"></param>
    ''' <returns></returns>
    Public Shared Function Left2(ByVal pTarget As String, ByVal pByteLen As Integer) As String
        Dim sb As StringBuilder = New StringBuilder()
        Dim iSumByte As Integer = 0
        Dim iByte As Integer = 0

        For i As Integer = 0 To pTarget.Length - 1
            iByte = LenB(pTarget(i))
            iSumByte += iByte
            ' The cut comes before the character that would pass the limit: with a limit of 2 and
            ' characters of 1 then 2 bytes, the sum reaches 3, so only the first is kept.
            If iSumByte > pByteLen Then
                Exit For
            End If
            sb.Append(pTarget(i))
        Next
        Return sb.ToString()
    End Function

    Private Shared Function LenB(ByVal str As String) As Integer
        Return Encoding.GetEncoding(932).GetByteCount(str)
    End Function

    ''' <summary>
    ''' Int変換(失敗の場合は戻り値を返す)
    ''' </summary>
    Public Shared Function ToInt(ByVal sNum As String, ByVal iRetVal As Integer) As Integer
        Dim val As Integer = iRetVal
        Try
            ' CType follows Visual Basic conversion rules, so "12.6" becomes 13. Text that cannot
            ' convert, or is out of range, throws and falls back to the given value: ToInt("abc",
            ' -1) gives -1.
            val = CType(sNum, Integer)
        Catch ex As Exception
            '変換できなかった場合、戻り値を返す
            val = iRetVal
        Finally
            ToInt = val
        End Try
    End Function
End Class
End Namespace
