''' <summary>
''' Turns a ten-character date string into a ten-character code and back, and also holds a string
''' scrambler, a string reverser and a stored user name. EncodeDateABC reads the eight characters at
''' positions 1–4, 6–7 and 9–10, maps each digit to a letter, and inserts a random letter at
''' positions 5 and 8. DecodeABCDate ignores those two positions, reverses the mapping, and passes
''' the digits joined with "/" to CDate.
''' </summary>
Module Module2
    Private KeepUserName As String
    Public Function EncodeDateABC(ByVal indata) As String
        Dim vx() As Integer
        Dim key1, key2 As String
        Dim data(10) As String
        Dim I As Integer
        ReDim vx(10)
        For I = 1 To 4
            data(I) = Mid(indata, I, 1)
        Next I
        data(5) = Mid(indata, 6, 1)
        data(6) = Mid(indata, 7, 1)
        data(7) = Mid(indata, 9, 1)
        data(8) = Mid(indata, 10, 1)

        ' The two filler letters are drawn from A to W (65 plus 0 to 22) and carry no data.
        key1 = Chr(65 + Int(Rnd() * 23))
        key2 = Chr(65 + Int(Rnd() * 23))
        For I = 1 To &H8
            ' Each digit d becomes the character with code &H59 - 2d, so digit 0 maps to &H59 and
            ' digit 9 maps to &H47, all uppercase letters.
            vx(I) = &H59 - (Asc(data(I)) - &H30) * 2
        Next
        EncodeDateABC = Chr(vx(1)) + Chr(vx(2)) + Chr(vx(3)) + Chr(vx(4)) + key1 + Chr(vx(5)) + Chr(vx(6)) + key2 + Chr(vx(7)) + Chr(vx(8))
    End Function
    Public Function DecodeABCDate(ByVal indata) As Date
        Dim out As String
        Dim vx(10) As Integer
        Dim data(10) As String
        Dim I As Integer
        For I = 1 To 4
            data(I) = Mid(indata, I, 1)
        Next I
        data(5) = Mid(indata, 6, 1)
        data(6) = Mid(indata, 7, 1)
        data(7) = Mid(indata, 9, 1)
        data(8) = Mid(indata, 10, 1)
        For I = 1 To 8
            ' Inverts the encoding, so &H53 gives (&H59 - &H53) / 2 + &H30 = &H33, the digit 3.
            vx(I) = (&H59 - Asc(data(I))) / 2 + &H30
        Next
        out = Chr(vx(1)) + Chr(vx(2)) + Chr(vx(3)) + Chr(vx(4)) + "/" + Chr(vx(5)) + Chr(vx(6)) + "/" + Chr(vx(7)) + Chr(vx(8))
        DecodeABCDate = CDate(out)
    End Function


    ''' <summary>
    ''' For a string longer than 29 characters, swaps the characters at positions 5 and 24 and drops
    ''' the last five characters, while shorter strings give an empty string. For a 35-character
    ''' input, tsu is 30 and the last piece copies positions 25 to 30, so the result has 30
    ''' characters.
    ''' </summary>
    Public Function MidD(ByRef str5 As String) As String
        Dim chr10, chr24, Outp4 As String
        Dim tsu As Integer
        tsu = Len(str5) - 5
        If tsu > 24 Then
            chr10 = Mid(str5, 5, 1)
            chr24 = Mid(str5, 24, 1)
            Outp4 = Mid(str5, 1, 4) + chr24 + Mid(str5, 6, 18) + chr10 + Mid(str5, 25, tsu - 24)
            MidD = Outp4
        Else
            MidD = ""
        End If
    End Function
    Public Function ReverseString(ByRef str5 As String) As String
        Dim i, tsu As Integer
        Dim tup As String
        tsu = Len(str5)
        If tsu > 0 Then
            tup = ""
            For i = tsu To 1 Step -1
                tup = tup & Mid(str5, i, 1)
            Next i
            ReverseString = tup
        Else
            ReverseString = ""
        End If
    End Function

    Public Sub SetUserName(ByRef InName As String)
        KeepUserName = InName
    End Sub
    Public Function GetUserName() As String
        GetUserName = KeepUserName
    End Function
End Module
