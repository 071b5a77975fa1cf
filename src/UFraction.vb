''' <summary>
''' Holds an unsigned fraction and prints it in lowest terms: 6/4 gives "3/2", 4/2 gives "2", and
''' 0/5 gives "0".
''' </summary>
Public Class UFraction
    Private _numer As UInteger
    Private _denom As UInteger

    Public Sub New(ByVal numer As UInteger, ByVal denom As UInteger)
        _numer = numer
        _denom = denom
    End Sub

    Public Overrides Function ToString() As String
        Dim num = _numer
        Dim den As UInteger = If(_denom = 0, 1, _denom)
        Reduce(num, den)
        If num = 0 Then Return "0"
        If den = 1 Then Return num & ""
        Return num & "/" & den
    End Function

    Private Shared Sub Reduce(ByRef numer As UInteger, ByRef denom As UInteger)
        ' A zero numerator returns here, and ToString turns a zero denominator into 1, so GCD
        ' never gets a zero; its subtraction loop would never end on one.
        If numer = 0 Then Return
        Dim divisor = GCD(numer, denom)
        numer /= divisor
        denom /= divisor
    End Sub

    Private Shared Function GCD(ByVal num1 As UInteger, ByVal num2 As UInteger) As UInteger
        Do While num1 <> num2
            If num1 > num2 Then
                num1 -= num2
            Else
                num2 -= num1
            End If
        Loop
        Return num1
    End Function
End Class
