' A rational number held as an Integer numerator and denominator in lowest terms, with the sign on
' the numerator. Arithmetic widens the operands to Decimal, and the private Decimal constructor
' divides by the Euclidean GCD and moves a negative sign up, so every result comes back
' normalised. Comparisons cross-multiply and rely on the positive denominator that normalisation
' guarantees. Parse reads "a/b" and "a/b/c/d" text. Int32.MinValue is refused as an input part
' because negating it would overflow.
Namespace System
''' -----------------------------------------------------------------------------
''' <summary>
'''     Fraction
''' </summary>
''' -----------------------------------------------------------------------------
Public Class Fraction

    ''' <summary>
    ''' num carries the sign; den is kept positive and non-zero.
    ''' </summary>
    Private num As Integer
    Private den As Integer

    Public Sub New()
        Initialize(0, 1)
    End Sub

    ''' <summary>
    ''' A whole number needs no reduction: n becomes n/1.
    ''' </summary>
    Public Sub New(ByVal num As Integer)
        CheckMinValue(num)
        Initialize(num, 1)
    End Sub

    Public Sub New(ByVal f As Fraction)
        Initialize(f.num, f.den)
    End Sub

    ''' <summary>
    ''' Validates, then reduces through the Decimal constructor. For example, (6, -4) has GCD 2,
    ''' giving 3/-2, and moving the sign yields -3/2.
    ''' </summary>
    Public Sub New(ByVal num As Integer, ByVal den As Integer)

        CheckDenominatorZero(den)            'Throws ArithmeticException if den is 0
        CheckMinValue(num)                  'Throws OverflowException if num = int.MinValue
        CheckMinValue(den)                  'Throws OverflowException if den = int.MinValue

        Dim f As Fraction = New Fraction(Convert.ToDecimal(num), Convert.ToDecimal(den))

        Initialize(f.num, f.den)

    End Sub

    ''' <summary>
    ''' Int32.MinValue is refused because its negation has no Integer value.
    ''' </summary>
    Private Shared Sub CheckMinValue(ByVal n As Integer)
        If n = Int32.MinValue Then
            Throw New OverflowException()
        End If
    End Sub

    Private Sub Initialize(ByVal num As Integer, ByVal den As Integer)
        Me.num = num
        Me.den = den
    End Sub

    ''' <summary>
    ''' The normalising constructor used by the operators divides both parts by the GCD of their
    ''' absolute values, then moves a negative denominator's sign onto the numerator. With a zero
    ''' numerator, GCD(0, 5) is 5, giving 0/1. A reduced part outside Integer range makes
    ''' Convert.ToInt32 throw OverflowException.
    ''' </summary>
    Private Sub New(ByVal r1 As Decimal, ByVal r2 As Decimal)

        Dim decGCD As Decimal = Fraction.GCD(System.Math.Abs(r1), System.Math.Abs(r2))
        Dim n As Integer = Convert.ToInt32(Decimal.Divide(r1, decGCD))
        Dim d As Integer = Convert.ToInt32(Decimal.Divide(r2, decGCD))

        CheckMinValue(n)                            'Throws OverflowException if n = int.MinValue
        CheckMinValue(d)                            'Throws OverflowException if d = int.MinValue

        ' The original r2 is tested rather than d, since both share a sign after division by the
        ' positive GCD.
        If Decimal.Compare(r2, Decimal.Zero) < 0 Then
            n = -n
            d = -d      'Move negative sign to the numerator as long as den is not int.MinValue
        End If

        Initialize(n, d)                           'Set private members num and den

    End Sub

    Public ReadOnly Property Numerator() As Integer
        Get
            Return num
        End Get
    End Property

    Public ReadOnly Property Denominator() As Integer
        Get
            Return den
        End Get
    End Property

    Public Shared Operator +(ByVal a As Fraction, ByVal b As Fraction) As Fraction
        ' Computes a/b + c/d as (ad + cb)/bd in Decimal and reduces afterwards; for example 1/2 +
        ' 1/3 = (3 + 2)/6 = 5/6.
        Dim num As Decimal = CDec(a.num) * CDec(b.den) + CDec(b.num) * CDec(a.den)
        Dim den As Decimal = CDec(a.den) * CDec(b.den)
        Return New Fraction(num, den)
    End Operator

    Public Shared Operator +(ByVal a As Fraction, ByVal b As Integer) As Fraction
        Return a + New Fraction(b)
    End Operator

    Public Shared Operator +(ByVal a As Integer, ByVal b As Fraction) As Fraction
        Return New Fraction(a) + b
    End Operator

    Public Shared Operator -(ByVal a As Fraction, ByVal b As Fraction) As Fraction
        Dim num As Decimal = CDec(a.num) * CDec(b.den) - CDec(b.num) * CDec(a.den)
        Dim den As Decimal = CDec(a.den) * CDec(b.den)
        Return New Fraction(num, den)
    End Operator

    Public Shared Operator -(ByVal a As Fraction, ByVal b As Integer) As Fraction
        Return a - New Fraction(b)
    End Operator

    Public Shared Operator -(ByVal a As Integer, ByVal b As Fraction) As Fraction
        Return New Fraction(a) - b
    End Operator

    Public Shared Operator *(ByVal a As Fraction, ByVal b As Fraction) As Fraction
        ' For example, 1/2 * 2/3 gives 2/6, which the Decimal constructor reduces to 1/3.
        Dim num As Decimal = CDec(a.num * b.num)
        Dim den As Decimal = CDec(a.den * b.den)
        Return New Fraction(num, den)
    End Operator

    Public Shared Operator *(ByVal a As Fraction, ByVal b As Integer) As Fraction
        Return a * New Fraction(b)
    End Operator

    Public Shared Operator *(ByVal a As Integer, ByVal b As Fraction) As Fraction
        Return New Fraction(a) * b
    End Operator

    Public Shared Operator /(ByVal a As Fraction, ByVal b As Fraction) As Fraction
        Dim num As Decimal = CDec(a.num) * CDec(b.den)
        Dim den As Decimal = CDec(a.den) * CDec(b.num)
        ' Dividing by a zero fraction leaves den at 0 after the cross-multiplication, so it is
        ' caught here as DivideByZeroException before reduction.
        If Decimal.Compare(den, Decimal.Zero) = 0 Then
            Throw New DivideByZeroException()
        Else
            Return New Fraction(num, den)
        End If
    End Operator

    Public Shared Operator /(ByVal a As Fraction, ByVal b As Integer) As Fraction
        Return a / New Fraction(b)
    End Operator

    Public Shared Operator /(ByVal a As Integer, ByVal b As Fraction) As Fraction
        Return New Fraction(a) / b
    End Operator

    Public Shared Operator ^(ByVal a As Fraction, ByVal b As Integer) As Fraction
        ' A negative exponent raises the inverse: (2/3)^-2 takes den and num, giving 9/4, and an
        ' exponent of 0 gives 1/1. Math.Pow works in Double before CDec.
        Dim num As Decimal = CDec(System.Math.Pow(If(b < 0, a.den, a.num), System.Math.Abs(b)))
        Dim den As Decimal = CDec(System.Math.Pow(If(b < 0, a.num, a.den), System.Math.Abs(b)))
        Return New Fraction(num, den)
    End Operator

    Public Shared Operator =(ByVal a As Fraction, ByVal b As Fraction) As Boolean
        ' Compares a/b with c/d as ad against cb, which is valid because both denominators are
        ' positive; 1/2 = 2/4 holds since 1*4 = 2*2.
        Return (CDec(a.num * b.den) = CDec(b.num * a.den))
    End Operator

    Public Shared Operator <>(ByVal a As Fraction, ByVal b As Fraction) As Boolean
        Return (a = b) = False
    End Operator

    Public Shared Operator >(ByVal a As Fraction, ByVal b As Fraction) As Boolean
        Return (CDec(a.num * b.den) > CDec(b.num * a.den))
    End Operator

    Public Shared Operator >=(ByVal a As Fraction, ByVal b As Fraction) As Boolean
        ' >= and <= are built as the negation of < and >.
        Return (a < b) = False
    End Operator

    Public Shared Operator <(ByVal a As Fraction, ByVal b As Fraction) As Boolean
        Return (CDec(a.num * b.den) < CDec(b.num * a.den))
    End Operator

    Public Shared Operator <=(ByVal a As Fraction, ByVal b As Fraction) As Boolean
        Return (a > b) = False
    End Operator

    Public Overrides Function ToString() As String
        ' Whole numbers print without a denominator: 4/1 prints "4" and -3/2 prints "-3/2".
        If den = 1 Then
            Return num.ToString()
        Else
            Return num & "/" & den
        End If
    End Function

    Public Overrides Function Equals(ByVal o As Object) As Boolean
        ' Requires the exact runtime type, so an instance of a subclass never equals a Fraction.
        If o Is Nothing OrElse o.GetType() IsNot Me.GetType() Then
            Return False
        Else
            Dim f As Fraction = CType(o, Fraction)
            Return (Me = f)
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer 'Needed because Equals() is overridden
        ' Equal fractions share the same reduced num and den, so Xor gives them the same hash.
        Return num Xor den
    End Function

    Public Shared Widening Operator CType(ByVal f As Fraction) As Double
        ' Declared widening even though the Double may be rounded; for example 1/3 becomes
        ' 0.3333333333333333.
        Return Convert.ToDouble(CType(f.num, Double) / CType(f.den, Double))
    End Operator

    'This is Euclid's GCD Algorithm
    Public Shared Function GCD(ByVal a As Decimal, ByVal b As Decimal) As Decimal
        ' The recursion ends when the remainder reaches zero: GCD(6, 4) -> GCD(4, 2) -> GCD(2, 0)
        ' = 2.
        If Decimal.Compare(b, Decimal.Zero) = 0 Then
            Return a
        Else
            Return GCD(b, Decimal.Remainder(a, b))
        End If
    End Function

    Private Shared Sub CheckDenominatorZero(ByVal den As Decimal)
        If Decimal.Compare(den, Decimal.Zero) = 0 Then
            Throw New ArithmeticException("The denominator of any fraction cannot have the value zero")
        End If
    End Sub

    Public Shared Function Parse(ByVal fraction As String) As Fraction
        If fraction Is Nothing Then
            Throw New FormatException()
        End If
        ' Text without a slash returns Nothing rather than throwing, while a Nothing argument
        ' throws FormatException.
        If fraction.Contains("/") = False Then  ' Invalid fraction string.
            Return Nothing
        Else
            Dim fractionElements() As String = fraction.Split("/"c)
            Dim numberOfElements As Integer = fractionElements.Length
            ' If either part fails Integer.TryParse, control falls through to Return Nothing; a
            ' zero denominator still throws from the constructor.
            If numberOfElements = 2 Then   ' Normal case where there
                ' is only a numerator and a denominator.
                Dim n As String = fractionElements(0)
                Dim d As String = fractionElements(1)
                Dim num As Integer = 0
                Dim den As Integer = 0
                If Integer.TryParse(n, num) AndAlso Integer.TryParse(d, den) Then
                    Return New Fraction(num, den)
                End If
            ElseIf numberOfElements = 4 Then     ' Case where the numerator
                ' is a fraction and/or the denominator is a fraction.
                Dim fraction1_numerator As Integer = Integer.Parse(fractionElements(0))
                Dim fraction1_denominator As Integer = Integer.Parse(fractionElements(1))
                Dim numertor As Fraction = New Fraction(fraction1_numerator, fraction1_denominator)
                Dim fraction2_numerator As Integer = Integer.Parse(fractionElements(2))
                Dim fraction2_denominator As Integer = Integer.Parse(fractionElements(3))
                Dim denominator As Fraction = New Fraction(fraction2_numerator, fraction2_denominator)
                ' Four parts are read as (a/b)/(c/d), with Integer.Parse throwing on bad text:
                ' "1/2/3/4" gives (1*4)/(2*3) = 4/6, reduced to 2/3.
                Return numertor / denominator
            Else
                ' Three parts, or more than four, are rejected.
                Throw New FormatException()
            End If
            Return Nothing
        End If
    End Function

    Public Function Inverse() As Fraction
        ' Swaps the parts through the validating constructor, so inverting 0 throws
        ' ArithmeticException and inverting -3/2 gives -2/3, with the sign moved back to the
        ' numerator.
        Return New Fraction(den, num)
    End Function

End Class
End Namespace
