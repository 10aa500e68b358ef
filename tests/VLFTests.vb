''' <summary>
''' IVLFの各メンバーと、それらが使う変換・丸め・エラー処理のテスト
''' ワークブックと同じく New VLF() を IVLF として呼び出します。
''' </summary>
''' <remarks></remarks>
Public Class VLFTests

    Private ReadOnly X As IVLF = New VLF()
    ''' <summary>
    ''' xUnit makes a new instance for each test, so E starts at 0 and then holds pErr of the latest
    ''' call.
    ''' </summary>
    Private E As Integer

#Region "メンバー"

    <Fact>
    Public Sub Abs()
        Assert.Equal("12.5", X.FVLFAbs(30, "-12.5", E))
        Assert.Equal(0, E)
    End Sub

    <Fact>
    Public Sub CS()
        Assert.Equal("-12.5", X.FVLFCS(30, "12.5", E))
        ' ゼロに符号は付かない
        Assert.Equal("0", X.FVLFCS(30, "0", E))
    End Sub

    <Fact>
    Public Sub ZeroCheck()
        Assert.True(X.FVLFZeroCheck(30, "0.000", E))
        Assert.False(X.FVLFZeroCheck(30, "1e-9", E))
    End Sub

    <Fact>
    Public Sub Trunc()
        Assert.Equal("-12", X.FVLFTrunc(30, "-12.345", E))
        Assert.Equal("0", X.FVLFTrunc(30, "0.5", E))
    End Sub

    <Fact>
    Public Sub Fraction()
        Assert.Equal("-0.345", X.FVLFFraction(30, "-12.345", E))
    End Sub

    <Fact>
    Public Sub IDiv()
        ' The quotient is cut toward zero: -7/2 = -3.5 gives -3, and with 3 digits 999/2 = 499.5
        ' gives 499.
        Assert.Equal("-3", X.FVLFIDiv(30, "-7", "2", E))
        Assert.Equal("499", X.FVLFIDiv(3, "999", "2", E))
    End Sub

    <Fact>
    Public Sub ModTakesSignOfX()
        ' -7 mod 3 = -7 - 3 × (-2) = -1, because the quotient is cut toward zero.
        Assert.Equal("-1", X.FVLFMod(30, "-7", "3", E))
        Assert.Equal("1.5", X.FVLFMod(30, "7.5", "2", E))
        Assert.Equal("1", X.FVLFMod(3, "999", "2", E))
    End Sub

    <Fact>
    Public Sub Cmp()
        Assert.Equal(-1, X.FVLFCmp(30, "2", "3", E))
        ' Trailing zeros do not change the value, so 0.001 and 0.0010 compare equal.
        Assert.Equal(0, X.FVLFCmp(30, "0.001", "0.0010", E))
        Assert.Equal(1, X.FVLFCmp(30, "-1", "-2", E))
    End Sub

    <Fact>
    Public Sub Power()
        Assert.Equal("-3.375", X.FVLFPower(30, "-1.5", 3, E))
    End Sub

    <Fact>
    Public Sub Subtract()
        Assert.Equal("0.999", X.FVLFSub(30, "1", "0.001", E))
    End Sub

    <Fact>
    Public Sub Add()
        Assert.Equal("3.75", X.FVLFAdd(30, "1.5", "2.25", E))
        Assert.Equal(0, E)
    End Sub

    <Fact>
    Public Sub Mult()
        Assert.Equal("0.06", X.FVLFMult(30, "0.2", "0.3", E))
    End Sub

    <Fact>
    Public Sub Div()
        Assert.Equal("0.142857142857142857142857142857", X.FVLFDiv(30, "1", "7", E))
    End Sub

    <Fact>
    Public Sub AbsDectoHex()
        Assert.Equal("FF", X.FVLFAbsDectoHex("-255", E))
        Assert.Equal(0, E)
    End Sub

    <Fact>
    Public Sub HextoAbsDec()
        Assert.Equal("32768", X.FVLFHextoAbsDec("8000", E))
        Assert.Equal(0, E)
    End Sub

#End Region

#Region "変換・丸め・エラー処理"

    <Fact>
    Public Sub SVConvCodes()
        ' Codes: 11 for a stray letter, 12 for text after the exponent, 13 for a digit count of 0
        ' or above VLF.cN.
        Assert.Equal("0", X.FVLFAdd(30, "1a", "2", E))
        Assert.Equal(11, E)
        Assert.Equal("0", X.FVLFAdd(30, "1.5e3x", "2", E))
        Assert.Equal(12, E)
        Assert.Equal("0", X.FVLFAdd(0, "1", "2", E))
        Assert.Equal(13, E)
        X.FVLFAdd(VLF.cN + 1, "1", "2", E)
        Assert.Equal(13, E)
        ' 警告1: 切り捨てた桁。加算・乗算・除算は計算を続け、他は"0"を返す
        Assert.Equal("1230", X.FVLFAdd(3, "1234", "1", E))
        Assert.Equal(1, E)
        Assert.Equal("1.23", X.FVLFMult(3, "1.234", "1", E))
        Assert.Equal(1, E)
        Assert.Equal("0", X.FVLFAbs(3, "1234", E))
        Assert.Equal(1, E)
    End Sub

    <Fact>
    Public Sub SVConvNegativeOfFullDigitCountKeepsLastDigit()
        ' The minus sign is not counted, so -123 fits 3 digits whole and no warning is raised.
        Assert.Equal("123", X.FVLFAbs(3, "-123", E))
        Assert.Equal(0, E)
        Assert.Equal("-122", X.FVLFAdd(3, "-123", "1", E))
    End Sub

    <Fact>
    Public Sub TailRoundHalfAwayFromZero()
        ' 2/3 = 0.666… rounds up to 0.667, -2/3 rounds away from zero to -0.667, and 1/3 rounds
        ' down to 0.333.
        Assert.Equal("0.667", X.FVLFDiv(3, "2", "3", E))
        Assert.Equal("-0.667", X.FVLFDiv(3, "-2", "3", E))
        Assert.Equal("0.333", X.FVLFDiv(3, "1", "3", E))
        ' 繰り上がりで桁が増える
        Assert.Equal("100", X.FVLFAdd(3, "99.9", "0.06", E))
        Assert.Equal("-100", X.FVLFAdd(3, "-99.9", "-0.06", E))
    End Sub

    <Fact>
    Public Sub VSConvForms()
        Assert.Equal("1200", X.FVLFAbs(30, "12e2", E))
        Assert.Equal("12345", X.FVLFAbs(30, "12345", E))
        ' 12345 stays plain while 120000 switches to mantissa and exponent, and a one-digit
        ' mantissa keeps .0 as in 5.0E8.
        Assert.Equal("1.2E5", X.FVLFAbs(30, "120000", E))
        Assert.Equal("5.0E8", X.FVLFAbs(30, "5e8", E))
        Assert.Equal("-0.00005", X.FVLFCS(30, "5e-5", E))
        ' 0.00005 prints plainly, while 0.000005 is written as 0.5E-5.
        Assert.Equal("0.5E-5", X.FVLFAbs(30, "0.000005", E))
    End Sub

    <Fact>
    Public Sub DivisionByZero()
        Assert.Equal("0", X.FVLFDiv(30, "1", "0", E))
        Assert.Equal(52, E)
        Assert.Equal("0", X.FVLFMod(30, "1", "0", E))
        Assert.Equal(52, E)
    End Sub

    <Fact>
    Public Sub PowerExponentZeroAndNegative()
        Assert.Equal("1", X.FVLFPower(30, "0", 0, E))
        Assert.Equal(0, E)
        ' (-2)^-3 = 1/(-8) = -0.125, while 0^-1 needs 1/0 and so gives code 52.
        Assert.Equal("-0.125", X.FVLFPower(30, "-2", -3, E))
        Assert.Equal("0", X.FVLFPower(30, "0", -1, E))
        Assert.Equal(52, E)
    End Sub

    <Fact>
    Public Sub HexErrorsAndPadding()
        ' 256 is hex 100, padded to an even number of digits; a fraction gives code 201 and a
        ' non-hex digit gives 200.
        Assert.Equal("0100", X.FVLFAbsDectoHex("256", E))
        Assert.Equal("00", X.FVLFAbsDectoHex("1.5", E))
        Assert.Equal(201, E)
        Assert.Equal("0", X.FVLFHextoAbsDec("ZZ", E))
        Assert.Equal(200, E)
    End Sub

#End Region

End Class
