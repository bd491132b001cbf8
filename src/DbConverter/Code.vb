' Converts between the Japanese text labels for swim event, distance, heat type, sex and school
' level and integer codes, with one fixed lookup array per category. Each TextToCode function
' trims its input and searches its array, and the matching CodeToText function indexes back into
' the same array. The array order therefore defines the codes, and reordering an array changes
' every stored code. Most categories use one-based codes, with 0 meaning no match, while school
' level is zero-based and falls back to a default.
Namespace DbConverter
Module Code

    Dim Code_Event() As String = {"自由形", "背泳ぎ", "平泳ぎ", "バタフライ", "個人メドレー", "リレー", "メドレーリレー"}
    Dim Code_Dist() As String = {"25m", "50m", "100m", "200m", "400m", "800m", "1500m", "300m", "75m"}
    Dim Code_Heat() As String = {"予選", "準決勝", "タイム決勝", "Ｂ決勝", "Ａ決勝", "決勝", "スイムオフ"}
    Dim Code_Sex() As String = {"男子", "女子", "混成"}
    Dim Code_School() As String = {"幼児", "小学", "中学", "高校", "大学", "一般", "高専"}

    Public Function TextToCode_Event(ByVal pData As String) As Int32

        Dim Ans As Int32 = 0

        For i As Int32 = 0 To Code_Event.Length - 1
            If Trim(pData) = Code_Event(i) Then
                ' Codes are one-based so that 0 can signal no match; for example, a trimmed match
                ' at index 2 returns 3.
                Ans = i + 1
                Exit For
            End If
        Next

        Return Ans

    End Function
    Public Function CodeToText_Event(ByVal pData As Int32) As String

        ' Inverse of TextToCode_Event; code 0 or any code above the array length raises an index
        ' exception.
        Return Code_Event(pData - 1)

    End Function
    Public Function TextToCode_Dist(ByVal pData As String) As Int32

        Dim Ans As Int32 = 0

        For i As Int32 = 0 To Code_Dist.Length - 1
            If Trim(pData) = Code_Dist(i) Then
                Ans = i + 1
                Exit For
            End If
        Next

        Return Ans

    End Function
    Public Function CodeToText_Dist(ByVal pData As Int32) As String

        Return Code_Dist(pData - 1)

    End Function
    Public Function TextToCode_Heat(ByVal pData As String) As Int32

        Dim Ans As Int32 = 0

        For i As Int32 = 0 To Code_Heat.Length - 1
            If Trim(pData) = Code_Heat(i) Then
                Ans = i + 1
                Exit For
            End If
        Next

        Return Ans

    End Function
    Public Function CodeToText_Heat(ByVal pData As Int32) As String

        Return Code_Heat(pData - 1)

    End Function
    Public Function TextToCode_Sex(ByVal pData As String) As Int32

        Dim Ans As Int32 = 0

        For i As Int32 = 0 To Code_Sex.Length - 1
            If Trim(pData) = Code_Sex(i) Then
                Ans = i + 1
                Exit For
            End If
        Next

        Return Ans

    End Function
    Public Function CodeToText_Sex(ByVal pData As Int32) As String

        Return Code_Sex(pData - 1)

    End Function
    Public Function TextToCode_School(ByVal pData As String) As Int32

        ' Unmatched school text falls back to 5, the index of the sixth entry.
        Dim Ans As Int32 = 5

        For i As Int32 = 0 To Code_School.Length - 1
            ' The alias 学童 is rewritten to 小学 before comparison, so both labels map to code 1.
            If Trim(pData) = "学童" Then
                pData = "小学"
            End If
            If Trim(pData) = Code_School(i) Then
                ' School codes are zero-based, so CodeToText_School indexes without subtracting
                ' one.
                Ans = i
                Exit For
            End If
        Next

        Return Ans

    End Function
    Public Function CodeToText_School(ByVal pData As Int32) As String

        ' Codes outside 0 to 6 raise an index exception.
        Return Code_School(pData)

    End Function

End Module
End Namespace
