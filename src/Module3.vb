' Converts byte arrays to and from uppercase hexadecimal text and uses them to check a user's
' password as a DSA signature. UserCheck decodes the password from hex with StrToArray and loads a
' public key from an XML fragment. DSAVerifyData then imports the key parameters into a fresh
' provider and verifies the signature over the prefixed user name.
Option Explicit On
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Text

Module Module3


    ''' <summary>
    ''' Writes two uppercase hex digits per byte, high nibble first, where adding &amp;H37 maps
    ''' 10–15 onto A–F, so &amp;HAF becomes "AF".
    ''' </summary>
    Public Function ArrayToStr(ByVal myarray) As String
        Dim curr As String
        Dim i, i2 As Integer
        ArrayToStr = ""
        For i = 0 To myarray.Length - 1
            i2 = Int(myarray(i) And 240)
            i2 = i2 >> 4
            If i2 > &H9 Then
                curr = Chr(i2 + &H37)
            Else
                curr = Chr(i2 + &H30)
            End If
            ArrayToStr = ArrayToStr & curr

            i2 = Int(myarray(i) And 15)
            If i2 > &H9 Then
                curr = Chr(i2 + &H37)
            Else
                curr = Chr(i2 + &H30)
            End If
            ArrayToStr = ArrayToStr & curr
        Next i
    End Function

    ''' <summary>
    ''' Inverse of ArrayToStr: each pair of characters becomes one byte, high digit first, and only
    ''' uppercase hex digits decode correctly. The bytes pass through a fixed buffer and are then
    ''' copied into a Byte array whose length equals the number of pairs decoded.
    ''' </summary>
    Public Function StrToArray(ByVal text1 As String) As Array
        Dim i, i2, i3 As Integer
        Dim myarray As Array
        Dim curr As Byte
        Dim str10, curr2 As String
        Dim byteary(200) As Byte
        i3 = Len(text1) / 2 - 1
        str10 = ""
        For i = 0 To i3
            curr2 = Mid(text1, i + i + 1, 1)
            If curr2 > "9" Then
                curr = (Asc(curr2) - &H37) * 16
            Else
                curr = (Asc(curr2) - &H30) * 16
            End If
            curr2 = Mid(text1, i + i + 2, 1)
            If curr2 > "9" Then
                curr = curr + Asc(curr2) - &H37
            Else
                curr = curr + Asc(curr2) - &H30
            End If
            byteary(i) = curr
            str10 = str10 & Chr(curr)
        Next i
        myarray = Array.CreateInstance(GetType(Byte), Len(str10))
        For i2 = 0 To Len(str10) - 1
            myarray.SetValue(byteary(i2), i2)
        Next i2
        StrToArray = myarray
    End Function

    ''' <summary>
    ''' Returns True only when PassWd, read as hex, is a valid DSA signature of the UTF-16 bytes of
    ''' "G" followed by the user name under the given key. An empty password is rejected before any
    ''' key work.
    ''' </summary>
    Public Function UserCheck(ByVal UserName2 As String, ByVal PassWd As String, ByVal DSAKey As String)
        Dim rsaKey As New DSACryptoServiceProvider()
        Dim userencode As Object = New UnicodeEncoding()
        ' DSAKey supplies the inner elements of the key XML, and only the public part is exported
        ' below.
        Dim xmlString As String = "<DSAKeyValue>" + DSAKey + "</DSAKeyValue>"
        Dim DSAParams As System.Security.Cryptography.DSAParameters
        Dim Data() As Byte

        Dim myname As String
        myname = "G" + UserName2
        If PassWd.Length > 0 Then
            Data = StrToArray(PassWd)
            Try
                rsaKey.FromXmlString(xmlString)
                ' Get the public key parameters.
                DSAParams = rsaKey.ExportParameters(False)

                If DSAVerifyData(userencode.GetBytes(myname), Data, DSAParams) Then
                    UserCheck = True
                Else
                    UserCheck = False
                End If
            Catch e As CryptographicException
                MsgBox(e.ToString(), , "Button2")
            End Try
        Else
            UserCheck = False
        End If
    End Function

    ''' <summary>
    ''' VerifyData hashes Data itself before checking SignedData against that hash. On a
    ''' CryptographicException, the message goes to the console and Nothing is returned, which this
    ''' Boolean function turns into False.
    ''' </summary>
    Public Function DSAVerifyData(ByVal Data() As Byte, ByVal SignedData() As Byte, ByVal DSAKeyInfo As System.Security.Cryptography.DSAParameters) As Boolean
        Try
            ' Create a new DSA provider.
            Dim rsa As New System.Security.Cryptography.DSACryptoServiceProvider

            ' Import the key information.
            rsa.ImportParameters(DSAKeyInfo)

            ' Verify the signature data.
            Return rsa.VerifyData(Data, SignedData)

        Catch e As CryptographicException
            Console.WriteLine(e.Message)
            Return Nothing
        End Try
    End Function

End Module
