''' <summary>
''' Each function rounds to a whole number. A value with no fractional part, including zero,
''' skips both branches and comes back unchanged.
''' </summary>
Module modRounding
    'Half up, half increments away from zero
    Public Function RoundHalfUp(decValue As Decimal) As Decimal
        '1.1 decimal part of value
        Dim decValueDecimalsOnly As Decimal = decValue - Math.Truncate(decValue)

        'Positive
        If decValueDecimalsOnly > 0 Then
            'Round up
            If decValueDecimalsOnly >= 0.5D Then
                ' A positive tie such as 2.5 reaches this line and gives 3.
                decValue = Math.Ceiling(decValue)
            Else
                'Round down
                decValue = Math.Floor(decValue)
            End If
            'Negative
        ElseIf decValueDecimalsOnly < 0 Then
            'Round up
            If decValueDecimalsOnly < -0.5D Then
                ' Only fractions beyond one half go down here, so -2.5 takes Ceiling and gives
                ' -2. Ties therefore go toward positive infinity.
                decValue = Math.Floor(decValue)
            Else
                'Round down
                decValue = Math.Ceiling(decValue)
            End If
        End If

        Return decValue
    End Function

    'Half down, half increments toward zero
    Public Function RoundHalfDown(decValue As Decimal) As Decimal
        '1.1 decimal part of value
        Dim decValueDecimalsOnly As Decimal = decValue - Math.Truncate(decValue)

        'Positive
        If decValueDecimalsOnly > 0 Then
            'Round up
            If decValueDecimalsOnly > 0.5D Then
                ' Only fractions above one half round up, so 2.5 falls to Floor and gives 2.
                decValue = Math.Ceiling(decValue)
            Else
                'Round down
                decValue = Math.Floor(decValue)
            End If
            'Negative
        ElseIf decValueDecimalsOnly < 0 Then
            'Round up
            If decValueDecimalsOnly <= -0.5D Then
                ' -2.5 is included here and gives -3, so ties go toward negative infinity.
                decValue = Math.Floor(decValue)
            Else
                'Round down
                decValue = Math.Ceiling(decValue)
            End If
        End If

        Return decValue
    End Function

    'Half away, half increments away from zero
    Public Function RoundHalfAway(decValue As Decimal) As Decimal
        '1.1 decimal part of value
        Dim decValueDecimalsOnly As Decimal = decValue - Math.Truncate(decValue)

        'Positive
        If decValueDecimalsOnly > 0 Then
            'Round up
            If decValueDecimalsOnly >= 0.5D Then
                ' 2.5 reaches this line and gives 3.
                decValue = Math.Ceiling(decValue)
            Else
                'Round down
                decValue = Math.Floor(decValue)
            End If
            'Negative
        ElseIf decValueDecimalsOnly < 0 Then
            'Round up
            If decValueDecimalsOnly <= -0.5D Then
                ' -2.5 is included here and gives -3, so ties always move away from zero.
                decValue = Math.Floor(decValue)
            Else
                'Round down
                decValue = Math.Ceiling(decValue)
            End If
        End If

        Return decValue
    End Function

    'Half toward, half increments toward zero
    Public Function RoundHalfToward(decValue As Decimal) As Decimal
        '1.1 decimal part of value
        Dim decValueDecimalsOnly As Decimal = decValue - Math.Truncate(decValue)

        'Positive
        If decValueDecimalsOnly > 0 Then
            'Round up
            If decValueDecimalsOnly > 0.5D Then
                ' Only fractions above one half round up, so 2.5 falls to Floor and gives 2.
                decValue = Math.Ceiling(decValue)
            Else
                'Round down
                decValue = Math.Floor(decValue)
            End If
            'Negative
        ElseIf decValueDecimalsOnly < 0 Then
            'Round up
            If decValueDecimalsOnly < -0.5D Then
                ' -2.5 falls to Ceiling and gives -2, so ties always move toward zero.
                decValue = Math.Floor(decValue)
            Else
                'Round down
                decValue = Math.Ceiling(decValue)
            End If
        End If

        Return decValue
    End Function

    'Half even, needs to alternate between round up and down for decimals exactly half way
    Public Function RoundHalfEven(decValue As Decimal) As Decimal
        '1.1 decimal part of value
        Dim decValueDecimalsOnly As Decimal = decValue - Math.Truncate(decValue)

        '0.2 check if the integer part is even or odd, even meaning the remainder is less than 0.5D
        Dim blnIntPartIsEven As Boolean = Math.Abs((decValue / 2) - Math.Truncate(decValue / 2)) >= 0.5D

        'Positive
        If decValueDecimalsOnly > 0 Then
            'Round up
            If decValueDecimalsOnly > 0.5D Then
                ' blnIntPartIsEven is True when the integer part is odd: 3.5 / 2 = 1.75 leaves
                ' 0.75, while 2.5 / 2 = 1.25 leaves 0.25. A positive tie therefore gives 4 for
                ' 3.5 and 2 for 2.5.
                decValue = Math.Ceiling(decValue)
            ElseIf decValueDecimalsOnly < 0.5D Then
                'Round down
                decValue = Math.Floor(decValue)
            ElseIf blnIntPartIsEven Then
                'Round up
                decValue = Math.Ceiling(decValue)
            Else
                'Round down
                decValue = Math.Floor(decValue)
            End If
            'Negative
        ElseIf decValueDecimalsOnly < 0 Then
            'Round down
            If decValueDecimalsOnly > -0.5D Then
                ' Negative ties mirror this: -3.5 gives -4 and -2.5 gives -2, so every tie
                ' lands on an even number.
                decValue = Math.Ceiling(decValue)
            ElseIf decValueDecimalsOnly < -0.5D Then
                'Round up
                decValue = Math.Floor(decValue)
            ElseIf blnIntPartIsEven Then
                'Round up
                decValue = Math.Floor(decValue)
            Else
                'Round down
                decValue = Math.Ceiling(decValue)
            End If
        End If

        Return decValue
    End Function

    'Half odd, needs to alternate between round up and down for decimals exactly half way
    Public Function RoundHalfOdd(decValue As Decimal) As Decimal
        '1.1 decimal part of value
        Dim decValueDecimalsOnly As Decimal = decValue - Math.Truncate(decValue)

        '0.2 check if the integer part is even or odd, even meaning the remainder is less than 0.5D
        Dim blnIntPartIsEven As Boolean = Math.Abs((decValue / 2) - Math.Truncate(decValue / 2)) >= 0.5D

        'Positive
        If decValueDecimalsOnly > 0 Then
            'Round up
            If decValueDecimalsOnly > 0.5D Then
                ' Ties take the opposite branches to RoundHalfEven, so 2.5 gives 3 and 3.5
                ' gives 3.
                decValue = Math.Ceiling(decValue)
            ElseIf decValueDecimalsOnly < 0.5D Then
                'Round down
                decValue = Math.Floor(decValue)
            ElseIf blnIntPartIsEven Then
                'Round down
                decValue = Math.Floor(decValue)
            Else
                'Round up
                decValue = Math.Ceiling(decValue)
            End If
            'Negative
        ElseIf decValueDecimalsOnly < 0 Then
            'Round down
            If decValueDecimalsOnly > -0.5D Then
                ' -2.5 gives -3 and -3.5 gives -3, so every tie lands on an odd number.
                decValue = Math.Ceiling(decValue)
            ElseIf decValueDecimalsOnly < -0.5D Then
                'Round up
                decValue = Math.Floor(decValue)
            ElseIf blnIntPartIsEven Then
                'Round down
                decValue = Math.Ceiling(decValue)
            Else
                'Round up
                decValue = Math.Floor(decValue)
            End If
        End If

        Return decValue
    End Function

    ''' <summary>
    ''' decUnit is steps per whole. With 100, 2.345 becomes 234.5, rounds to 235 and returns
    ''' 2.35. With 0.2 the result is a multiple of 5. A decUnit of 0 throws
    ''' DivideByZeroException, and very large products overflow Decimal.
    ''' </summary>
    Public Function RoundHalfUpPrecision(decValue As Decimal, decUnit As Decimal) As Decimal
        Return RoundHalfUp(decValue * decUnit) / decUnit
    End Function

    Public Function RoundHalfDownPrecision(decValue As Decimal, decUnit As Decimal) As Decimal
        Return RoundHalfDown(decValue * decUnit) / decUnit
    End Function

    Public Function RoundHalfAwayPrecision(decValue As Decimal, decUnit As Decimal) As Decimal
        Return RoundHalfAway(decValue * decUnit) / decUnit
    End Function

    Public Function RoundHalfTowardPrecision(decValue As Decimal, decUnit As Decimal) As Decimal
        Return RoundHalfToward(decValue * decUnit) / decUnit
    End Function

    Public Function RoundHalfEvenPrecision(decValue As Decimal, decUnit As Decimal) As Decimal
        Return RoundHalfEven(decValue * decUnit) / decUnit
    End Function

    Public Function RoundHalfOddPrecision(decValue As Decimal, decUnit As Decimal) As Decimal
        Return RoundHalfOdd(decValue * decUnit) / decUnit
    End Function

    ''' <summary>
    ''' The power is computed as Double and converted, so 2 places gives 100. Negative places
    ''' round to tens: -1 gives 0.1, and 1234 becomes 123.4, then 123, then 1230.
    ''' </summary>
    Public Function RoundHalfUpDecimals(decValue As Decimal, intDecimalPlaces As Integer) As Decimal
        Return RoundHalfUpPrecision(decValue, CDec(Math.Pow(10, intDecimalPlaces)))
    End Function

    Public Function RoundHalfDownDecimals(decValue As Decimal, intDecimalPlaces As Integer) As Decimal
        Return RoundHalfDownPrecision(decValue, CDec(Math.Pow(10, intDecimalPlaces)))
    End Function

    Public Function RoundHalfAwayDecimals(decValue As Decimal, intDecimalPlaces As Integer) As Decimal
        Return RoundHalfAwayPrecision(decValue, CDec(Math.Pow(10, intDecimalPlaces)))
    End Function

    Public Function RoundHalfTowardDecimals(decValue As Decimal, intDecimalPlaces As Integer) As Decimal
        Return RoundHalfTowardPrecision(decValue, CDec(Math.Pow(10, intDecimalPlaces)))
    End Function

    Public Function RoundHalfEvenDecimals(decValue As Decimal, intDecimalPlaces As Integer) As Decimal
        Return RoundHalfEvenPrecision(decValue, CDec(Math.Pow(10, intDecimalPlaces)))
    End Function

    Public Function RoundHalfOddDecimals(decValue As Decimal, intDecimalPlaces As Integer) As Decimal
        Return RoundHalfOddPrecision(decValue, CDec(Math.Pow(10, intDecimalPlaces)))
    End Function
End Module
