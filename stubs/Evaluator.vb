' Part of the stand-in for Microsoft Excel: what its Evaluate computes, for the formulas the add-in
' hands it.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>
    ''' Computes numbers, names, + - * / ^ with Excel's precedence (negation before ^), parentheses
    ''' and SIN, COS, TAN, EXP, LN, LOG10, SQRT, ABS and PI(). What it cannot compute gives an Excel
    ''' error value, as Evaluate does.
    ''' </summary>
    Friend Class Evaluator
        Private Const NameError As Integer = -2146826259 ' #NAME?
        Private Const DivisionError As Integer = -2146826281 ' #DIV/0!
        Private Const NumberError As Integer = -2146826252 ' #NUM!

        Private Class ExcelError
            Inherits Exception
            Public ReadOnly Code As Integer
            Public Sub New(ByVal code As Integer)
                Me.Code = code
            End Sub
        End Class

        Private ReadOnly Names As Names
        Private Text As String
        Private Pos As Integer

        Friend Sub New(ByVal names As Names)
            Me.Names = names
        End Sub

        Friend Function Evaluate(ByVal formula As String) As Object
            Text = formula.Trim()
            If Text.StartsWith("=") Then Text = Text.Substring(1)
            Pos = 0
            Try
                Dim result = Sum()
                If Peek() <> "" Then Return NameError
                If Double.IsNaN(result) OrElse Double.IsInfinity(result) Then Return NumberError
                Return result
            Catch e As ExcelError
                Return e.Code
            End Try
        End Function

        ''' <summary>The next character that is not a space, or "" at the end.</summary>
        Private Function Peek() As String
            While Pos < Text.Length AndAlso Text(Pos) = " "c
                Pos += 1
            End While
            Return If(Pos < Text.Length, Text(Pos).ToString(), "")
        End Function

        Private Sub Expect(ByVal c As String)
            If Peek() <> c Then Throw New ExcelError(NameError)
            Pos += 1
        End Sub

        Private Function Sum() As Double
            Dim result = Product()
            Do
                Select Case Peek()
                    Case "+" : Pos += 1 : result += Product()
                    Case "-" : Pos += 1 : result -= Product()
                    Case Else : Return result
                End Select
            Loop
        End Function

        Private Function Product() As Double
            Dim result = Power()
            Do
                Select Case Peek()
                    Case "*" : Pos += 1 : result *= Power()
                    Case "/"
                        Pos += 1
                        Dim divisor = Power()
                        If divisor = 0 Then Throw New ExcelError(DivisionError)
                        result /= divisor
                    Case Else : Return result
                End Select
            Loop
        End Function

        Private Function Power() As Double
            Dim result = Unary()
            While Peek() = "^"
                Pos += 1
                ' Math.Pow gives 1 for 0^0 here, while Excel returns #NUM! for it. A negative base
                ' with a fractional exponent still gives NaN, and so #NUM! at the end, as in
                ' Excel.
                result = Math.Pow(result, Unary())
            End While
            Return result
        End Function

        Private Function Unary() As Double
            Select Case Peek()
                Case "-" : Pos += 1 : Return -Unary()
                Case "+" : Pos += 1 : Return Unary()
                Case Else : Return Primary()
            End Select
        End Function

        Private Function Primary() As Double
            Dim c = Peek()
            If c = "(" Then
                Pos += 1
                Dim result = Sum()
                Expect(")")
                Return result
            End If
            Dim start = Pos
            If c <> "" AndAlso (Char.IsDigit(c(0)) OrElse c = ".") Then
                While Pos < Text.Length AndAlso (Char.IsDigit(Text(Pos)) OrElse Text(Pos) = "."c)
                    Pos += 1
                End While
                If Pos < Text.Length AndAlso Char.ToUpperInvariant(Text(Pos)) = "E"c Then
                    Pos += 1
                    If Pos < Text.Length AndAlso (Text(Pos) = "+"c OrElse Text(Pos) = "-"c) Then Pos += 1
                    While Pos < Text.Length AndAlso Char.IsDigit(Text(Pos))
                        Pos += 1
                    End While
                End If
                Dim number As Double
                If Not Double.TryParse(Text.Substring(start, Pos - start), NumberStyles.Float, CultureInfo.InvariantCulture, number) Then Throw New ExcelError(NameError)
                Return number
            End If
            While Pos < Text.Length AndAlso (Char.IsLetterOrDigit(Text(Pos)) OrElse Text(Pos) = "_"c OrElse Text(Pos) = "."c)
                Pos += 1
            End While
            Dim word = Text.Substring(start, Pos - start)
            If word = "" Then Throw New ExcelError(NameError)
            If Peek() = "(" Then Return CallFunction(word.ToUpperInvariant())
            Dim defined = Names.Find(word)
            ' A word that is not a defined name, such as a cell address like A1, gives #NAME?
            ' here, where Excel's Evaluate returns that cell's value.
            If defined Is Nothing Then Throw New ExcelError(NameError)
            Dim value = New Evaluator(Names).Evaluate(defined.Value)
            If TypeOf value Is Integer Then Throw New ExcelError(CInt(value))
            Return CDbl(value)
        End Function

        Private Function CallFunction(ByVal name As String) As Double
            Pos += 1
            If name = "PI" Then
                Expect(")")
                Return Math.PI
            End If
            Dim x = Sum()
            Expect(")")
            Select Case name
                Case "SIN" : Return Math.Sin(x)
                Case "COS" : Return Math.Cos(x)
                Case "TAN" : Return Math.Tan(x)
                Case "EXP" : Return Math.Exp(x)
                Case "LN" : Return Math.Log(x)
                Case "LOG10" : Return Math.Log10(x)
                Case "SQRT" : Return Math.Sqrt(x)
                Case "ABS" : Return Math.Abs(x)
            End Select
            ' Any other function gives #NAME? here, even ones Excel computes, such as SUM or LOG.
            ' Each function but PI takes exactly one argument.
            Throw New ExcelError(NameError)
        End Function
    End Class

End Namespace
