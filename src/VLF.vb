' Implements decimal floating-point arithmetic to at most cN significant digits. Each number is
' held as a VLFloating whose digit string, with an optional leading minus, reads as 0.digits times
' ten to VLFExp, so 123.45 is body 12345 with exponent 3. The F-methods for arithmetic parse their
' string arguments with SVConv, run the matching VLF-method and format the result with VSConv. The
' core methods turn bodies into BigInteger values, line up their decimal positions, compute
' exactly, then cut back to pN digits with TailRound and TailZeroTrim. Errors travel in the ByRef
' pErr: code 1 flags input cut to pN digits, and codes of 10 and above report a failed step.
Imports System.Numerics
Imports System.Runtime.InteropServices

''' <summary>
''' VLF構造体（可変長浮動小数点計数）
''' </summary>
''' <remarks></remarks>
Public Structure VLFloating
    ''' <summary>
    ''' Count of digits before the decimal point, zero or negative for magnitudes below 1: 0.5 has
    ''' exponent 0, and 0.005 is body 5 with exponent -2.
    ''' </summary>
    Public VLFExp As Long       ' 指数部
    ''' <summary>
    ''' Significant digits with no leading zeros, with "-" in front when negative; zero is the
    ''' single digit 0 without a sign.
    ''' </summary>
    Public VLFBody As String    ' 仮数部
End Structure

''' <summary>
''' 可変長浮動小数点計数＆ユーザー関数
''' </summary>
''' <remarks></remarks>
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class VLF
    Implements IVLF

    ''' <summary>
    ''' 有効桁数の最大値3万桁
    ''' </summary>
    ''' <remarks></remarks>
    Public Const cN As Integer = 30000

#Region "可変長浮動小数点計数"

    ''' <summary>
    ''' 末尾ゼロ削除
    ''' </summary>
    ''' <param name="pBody"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TailZeroTrim(ByVal pBody As String) As String
        Dim I As Integer
        Dim Ret As String
        Dim Body As String
        Dim X, L, Z As Integer
        Dim J As Boolean

        ' Removes trailing '0' characters but keeps the first digit, and the sign with it; X is
        ' the lowest position the scan may strip. "1200" gives "12", "000" gives "0" and "-100"
        ' gives "-1".
        Body = pBody
        L = Len(Body)
        If Left(Body, 1) = "-" Then
            X = 3
        Else
            X = 2
        End If

        Z = 0
        I = L
        J = L >= X
        Do While J
            If Mid(Body, I, 1) = "0" Then
                I = I - 1
                Z = Z + 1
            Else
                J = False
            End If
            If I < X Then J = False
        Loop
        ' Z counts the zeros passed over, so the result is the input shortened by that many
        ' characters.
        Ret = Left(Body, L - Z)
        TailZeroTrim = Ret
    End Function

    ''' <summary>
    ''' 末尾丸め
    ''' </summary>
    ''' <param name="pN">桁数</param>
    ''' <param name="pSign">符号</param>
    ''' <param name="pExp">指数部</param>
    ''' <param name="pBody">仮数部</param>
    ''' <remarks></remarks>
    Public Sub TailRound(ByVal pN As Integer, ByVal pSign As Integer, ByRef pExp As Long, ByRef pBody As String)
        Dim W As BigInteger
        Dim I As Integer
        Dim Body As String
        Dim L As Integer

        ' L counts digits only, so pN is compared against the length of the magnitude whatever the
        ' sign.
        L = Len(pBody)
        If pSign = 1 Then
            L = L - 1
        End If
        Body = pBody

        If L > pN Then
            ' Rounds half up on the magnitude using digit pN + 1; pSign shifts every position past
            ' the minus sign.
            I = CInt(Mid(Body, pN + pSign + 1, 1))
            If I > 4 Then
                ' Adding 1 to a negative prefix would shrink its magnitude, so negatives step down
                ' instead: -1235 at pN = 3 becomes -124.
                W = BigInteger.Parse(Left(Body, pN + pSign))
                If pSign = 0 Then
                    W = W + 1
                Else
                    W = W - 1
                End If
                Body = W.ToString
                ' A carry out of the top digit lengthens the string, as 995 at pN = 2 becomes 100;
                ' the exponent grows by one and the final Left cuts the extra 0, leaving "10".
                If pN + pSign < Len(Body) Then
                    pExp = pExp + 1
                End If
            End If
        End If
        ' Also runs when no rounding was done, leaving bodies of pN digits or fewer unchanged and
        ' cutting longer ones whose next digit is below 5.
        pBody = Left(Body, pN + pSign)
    End Sub

    ''' <summary>
    ''' 指定変数Xの有効桁(符号は除く)を返します。 
    ''' </summary>
    ''' <param name="pX"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VLFLn(ByVal pX As VLFAddIn.VLFloating) As Integer
        Dim Ret As Integer

        ' Counts digits only, so -12.5 (body -125) has length 3.
        Ret = Len(VLFAbs(pX).VLFBody)
        VLFLn = Ret
    End Function

    ''' <summary>
    ''' ゼロ検査　
    ''' 実行結果は論理値で返します。
    ''' </summary>
    ''' <param name="pX"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VLFZeroCheck(ByVal pX As VLFAddIn.VLFloating) As Boolean
        Dim I, L As Integer
        Dim Body As String
        Dim Ret As Boolean

        Ret = True
        Body = pX.VLFBody
        L = Len(Body)

        ' A leading minus makes the test fail, so only unsigned zeros are recognised; an unset
        ' body has length 0 and counts as zero.
        For I = 1 To L
            If Mid(Body, I, 1) <> "0" Then
                Ret = False
                Exit For
            End If
        Next
        VLFZeroCheck = Ret
    End Function

    Public Function FVLFZeroCheck(ByVal pN As Integer, ByVal pXX As String, ByRef pErr As Integer) As Boolean Implements VLFAddIn.IVLF.FVLFZeroCheck
        Dim X As VLFloating
        pErr = 0
        ' pErr keeps the conversion code, but the test still runs on what SVConv returned, which
        ' is the zero value for text it could not parse.
        X = SVConv(pN, pXX, pErr)
        FVLFZeroCheck = VLFZeroCheck(X)
    End Function

    ''' <summary>
    ''' 文字列型数値を指定された桁数の可変長浮動小数点計数に変換
    ''' </summary>
    ''' <param name="pN">切り捨てる有効桁数</param>
    ''' <param name="pS">文字列</param>
    ''' <param name="pErr">エラー発生の有無</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SVConv(ByVal pN As Integer, ByVal pS As String, ByRef pErr As Integer) As VLFloating
        Dim I, L, C, E, J, EL, Sign As Integer
        Dim WS, Pt1, Pt2, Ex, WC As String
        Dim Ret0 As VLFloating
        Dim LeadZero As Boolean
        Dim Exp As Long
        Ret0 = New VLFloating

        ' Rejects a digit count of 0 or above cN with code 13 before any parsing.
        If pN = 0 Or pN > cN Then
            pErr = 13
            SVConv = Ret0
            Exit Function
        End If

        Try
            pErr = 0
            ' Lowercasing lets "E" and "e" both start the exponent; only the first "e" splits, and
            ' CLng alone decides whether the text after it is valid (code 12).
            WS = LCase(pS)
            EL = InStr(WS, "e")

            If EL > 0 Then
                Ex = Right(WS, Len(WS) - EL)
                WS = Left(WS, EL - 1)
            Else
                Ex = ""
            End If
            C = InStr(WS, ".")
            If C > 0 Then
                Pt1 = Left(WS, C - 1)
                Pt2 = Right(WS, Len(WS) - C)
            Else
                Pt1 = WS
                Pt2 = ""
            End If
            ' Only a sign at the front of the integer part is recognised; one anywhere else
            ' reaches the digit check and gives code 11.
            WC = Left(Pt1, 1)
            If WC = "-" Then
                Sign = 1
                Pt1 = Right(Pt1, Len(Pt1) - 1)
            Else
                Sign = 0
                If WC = "+" Then
                    Pt1 = Right(Pt1, Len(Pt1) - 1)
                End If
            End If
            If Len(Ex) > 0 Then
                Try
                    Exp = CLng(Ex)
                Catch ex1 As Exception
                    pErr = 12
                    Ret0.VLFExp = 0
                    Ret0.VLFBody = "0"
                    SVConv = Ret0
                    Exit Function
                End Try
            Else
                Exp = 0
            End If
            ' Joining both parts drops the point; L still records how many digits stood before it,
            ' which fixes the exponent below.
            L = Len(Pt1)
            E = Len(Pt2)
            WS = Pt1 & Pt2
            C = 1

            ' C ends at the first nonzero digit, counting leading zeros, including those after the
            ' point; any character outside 0-9 rejects the whole value with code 11.
            LeadZero = True
            For I = 1 To L + E
                J = Asc(Mid(WS, I, 1))
                If LeadZero Then
                    If J = 48 Then
                        C = C + 1
                    Else
                        LeadZero = False
                    End If
                End If
                If J < 48 Or J > 57 Then
                    pErr = 11
                    Ret0.VLFExp = 0
                    Ret0.VLFBody = "0"
                    SVConv = Ret0
                    Exit Function
                End If
            Next

            ' With no nonzero digit the result is the canonical zero, exponent 0.
            If C > (L + E) Then
                Ret0.VLFExp = 0
                Ret0.VLFBody = "0"
            Else
                WS = Right(WS, (L + E) - C + 1)
                WS = TailZeroTrim(WS)
                ' Extra digits are cut, not rounded, and code 1 marks the loss; being below 10, it
                ' still lets FVLFAdd, FVLFMult and FVLFDiv compute with the cut value.
                If Len(WS) > pN Then
                    pErr = 1
                    WS = Left(WS, pN)
                End If

                ' Digits before the point minus leading zeros gives the exponent: "0.005" has L =
                ' 1 and C = 4, so 0 + 1 - 4 + 1 = -2, and "123.45" gives 3.
                Exp = Exp + L - C + 1

                If Sign = 1 Then WS = "-" & WS
                Ret0.VLFExp = Exp
                ' Trimmed again because the cut can expose trailing zeros: "1203" at pN = 3
                ' becomes "120", then "12" with exponent 4.
                Ret0.VLFBody = TailZeroTrim(Left(WS, pN + Sign))
            End If

        Catch ex2 As Exception
            ' Any other exception while parsing gives code 14 and returns Ret0 as far as it was
            ' filled.
            pErr = 14
        End Try

        SVConv = Ret0
    End Function

    ''' <summary>
    ''' 可変長浮動小数点計数から文字列型への変換(説明(1)参照）　
    ''' </summary>
    ''' <param name="pVF">可変長浮動小数点計数</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VSConv(ByVal pVF As VLFloating) As String
        Dim L As Integer
        Dim Body, Ret, Pt1, Pt2, Sign As String
        Dim Exp As Long

        Body = pVF.VLFBody
        Exp = pVF.VLFExp
        ' The sign is set aside so the layout rules below see only digits.
        If Left(Body, 1) = "-" Then
            Sign = "-"
            Body = Right(Body, Len(Body) - 1)
        Else
            Sign = ""
        End If
        L = Len(Body)
        ' An exponent equal to the digit count is an integer, printed as its digits whatever the
        ' length, such as body 1234567 with exponent 7.
        If Exp = Len(Body) Then
            Ret = Body
        ElseIf Exp > 0 Then
            ' Above five integer digits the body switches to scientific form with one digit before
            ' the point: body 12, exponent 7 prints 1.2E6, which SVConv reads back as exponent 6 +
            ' 1 = 7.
            If Exp > 5 Then
                Pt1 = Left(Body, 1)
                If L > 1 Then
                    Pt2 = Right(Body, L - 1)
                Else
                    Pt2 = "0"
                End If
                Ret = Pt1 & "." & Pt2 & "E" & Exp - 1
            Else
                ' Up to five integer digits are written out, padding with zeros when the body is
                ' shorter: body 12, exponent 4 prints 1200; body 125, exponent 2 prints 12.5.
                If L < Exp Then
                    Body = Body & StrDup(CInt(Exp - L), "0")
                    L = Exp
                End If
                Pt1 = Left(Body, Exp)
                If L > Exp Then
                    Pt2 = Right(Body, L - Exp)
                Else
                    Pt2 = ""
                End If
                Ret = Pt1
                If Pt2 <> "" Then
                    Ret = Ret & "." & Pt2
                End If
            End If
        ElseIf Exp > -5 Then
            If Body = "0" Then
                Ret = "0"
            Else
                ' Exponents 0 down to -4 print as a fixed decimal with -Exp zeros after the point:
                ' body 5, exponent -2 gives 0.005.
                Ret = "0." & StrDup(CInt(-Exp), "0") & Body
            End If
        Else
            ' Smaller exponents keep the 0.digits form and append the exponent unchanged, so body
            ' 5, exponent -6 prints 0.5E-6, which SVConv reads back to the same value.
            Ret = "0." & Body & "E" & Exp
        End If
        VSConv = Sign & Ret
    End Function

    ''' <summary>
    ''' 絶対値
    ''' </summary>
    ''' <param name="pX"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VLFAbs(ByVal pX As VLFAddIn.VLFloating) As VLFAddIn.VLFloating
        Dim W As String

        ' Only the sign character goes; digits and exponent are unchanged, so no rounding applies.
        W = pX.VLFBody
        If Left(W, 1) = "-" Then
            W = Right(W, Len(W) - 1)
        End If
        VLFAbs.VLFExp = pX.VLFExp
        VLFAbs.VLFBody = W
    End Function

    Public Function FVLFAbs(ByVal pN As Integer, ByVal pXX As String, ByRef pErr As Integer) As String Implements VLFAddIn.IVLF.FVLFAbs
        Dim X As VLFloating
        pErr = 0
        X = SVConv(pN, pXX, pErr)
        ' Any conversion code, including the truncation code 1, returns "0" instead of a value.
        If pErr > 0 Then
            FVLFAbs = "0"
        Else
            FVLFAbs = VSConv(VLFAbs(X))
        End If
    End Function

    ''' <summary>
    ''' 符号反転(Complement of Sign)
    ''' </summary>
    ''' <param name="pX">可変長浮動小数点計数</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VLFCS(ByVal pX As VLFAddIn.VLFloating) As VLFAddIn.VLFloating
        Dim W As String

        W = pX.VLFBody
        If Left(W, 1) = "-" Then
            W = Right(W, Len(W) - 1)
        Else
            ' Zero stays unsigned so that VLFZeroCheck, which fails on a leading minus, still
            ' recognises it after negation.
            If Not (VLFZeroCheck(pX)) Then
                W = "-" & W
            End If
        End If
        VLFCS.VLFExp = pX.VLFExp
        VLFCS.VLFBody = W
    End Function

    Public Function FVLFCS(ByVal pN As Integer, ByVal pXX As String, ByRef pErr As Integer) As String Implements VLFAddIn.IVLF.FVLFCS
        Dim X As VLFloating
        pErr = 0
        X = SVConv(pN, pXX, pErr)
        If pErr > 0 Then
            FVLFCS = "0"
        Else
            FVLFCS = VSConv(VLFCS(X))
        End If
    End Function

    ''' <summary>
    ''' 可変長浮動小数点計数の比較
    ''' </summary>
    ''' <param name="pN"></param>
    ''' <param name="pX"></param>
    ''' <param name="pY"></param>
    ''' <param name="pErr">引数誤り等</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VLFCmp(ByVal pN As Integer, ByVal pX As VLFAddIn.VLFloating, ByVal pY As VLFAddIn.VLFloating, ByRef pErr As Integer) As Integer
        Dim Ret As Integer
        Dim Z As VLFloating

        ' Rounding a nonzero difference to pN digits keeps its first digit nonzero, so when the
        ' subtraction succeeds a result of 0 means the two values are equal.
        Z = VLFSub(pN, pX, pY, pErr)
        If VLFZeroCheck(Z) Then
            Ret = 0
        Else
            If Left(Z.VLFBody, 1) = "-" Then
                Ret = -1
            Else
                Ret = 1
            End If
        End If

        If pErr = 31 Then pErr = 61

        VLFCmp = Ret
    End Function

    Public Function FVLFCmp(ByVal pN As Integer, ByVal pXX As String, ByVal pYY As String, ByRef pErr As Integer) As Integer Implements VLFAddIn.IVLF.FVLFCmp
        Dim X, Y As VLFloating
        Dim Err2 As Integer
        pErr = 0
        X = SVConv(pN, pXX, pErr)
        Y = SVConv(pN, pYY, Err2)
        ' The larger of the two conversion codes is kept, so a failure in either argument is
        ' reported and the comparison answers 0.
        pErr = Math.Max(pErr, Err2)
        If pErr > 0 Then
            FVLFCmp = 0
        Else
            FVLFCmp = VLFCmp(pN, X, Y, pErr)
        End If
    End Function


    ''' <summary>
    ''' 小数点以下の切り捨て
    ''' </summary>
    ''' <param name="pX">変数</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VLFTrunc(ByVal pX As VLFAddIn.VLFloating) As VLFAddIn.VLFloating
        Dim J As Integer
        Dim Exp As Long
        Dim Ret0, Ret As VLFloating

        J = 0
        ' J remembers the sign because the digits are cut on the magnitude and the sign is
        ' restored afterwards.
        If Left(pX.VLFBody, 1) = "-" Then J = 1

        Ret0 = VLFAbs(pX)
        Exp = pX.VLFExp

        ' An exponent of 0 or below means a magnitude under 1, so the integer part is zero.
        If Exp <= 0 Then
            Ret.VLFExp = 0
            Ret.VLFBody = "0"
        Else
            Ret.VLFExp = Ret0.VLFExp
            ' Keeping the first Exp digits drops the fraction toward zero: body -12345, exponent 3
            ' (-123.45) becomes -123; a body shorter than Exp is already whole and stays as it is.
            Ret.VLFBody = Left(Ret0.VLFBody, Exp)
            If J > 0 Then
                Ret = VLFCS(Ret)
            End If
        End If
        VLFTrunc = Ret
    End Function

    Public Function FVLFTrunc(ByVal pN As Integer, ByVal pXX As String, ByRef pErr As Integer) As String Implements VLFAddIn.IVLF.FVLFTrunc
        Dim X As VLFloating
        pErr = 0
        X = SVConv(pN, pXX, pErr)
        If pErr = 0 Then
            FVLFTrunc = VSConv(VLFTrunc(X))
        Else
            FVLFTrunc = "0"
        End If
    End Function


    ''' <summary>
    ''' 小数点以下
    ''' </summary>
    ''' <param name="pN">桁数</param>
    ''' <param name="pX">変数</param>
    ''' <param name="pErr">エラー番号</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VLFFraction(ByVal pN As Integer, ByVal pX As VLFAddIn.VLFloating, ByRef pErr As Integer) As VLFAddIn.VLFloating
        ' Subtracting the integer part leaves the fraction with the sign of pX: -123.45 gives
        ' -0.45.
        VLFFraction = VLFSub(pN, pX, VLFTrunc(pX), pErr)
    End Function

    Public Function FVLFFraction(ByVal pN As Integer, ByVal pXX As String, ByRef pErr As Integer) As String Implements VLFAddIn.IVLF.FVLFFraction
        Dim X As VLFloating
        pErr = 0
        X = SVConv(pN, pXX, pErr)
        If pErr = 0 Then
            FVLFFraction = VSConv(VLFFraction(pN, X, pErr))
        Else
            FVLFFraction = "0"
        End If
    End Function

    ''' <summary>
    ''' 除数と定数の商の整数部（被除数を除数で割った時の商の整数部）
    ''' </summary>
    ''' <param name="pN"></param>
    ''' <param name="pX">被除数</param>
    ''' <param name="pY">除数</param>
    ''' <param name="pErr">エラー番号</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VLFIDiv(ByVal pN As Integer, ByVal pX As VLFloating, ByVal pY As VLFloating, ByRef pErr As Integer) As VLFAddIn.VLFloating
        Dim Ret As VLFloating

        ' The quotient is taken to 2 * pN + 1 digits, so rounding cannot carry it up to the next
        ' integer: 999 / 2 at pN = 3 gives 499. An integer part longer than pN digits is that of
        ' the quotient rounded to pN digits, as every result is.
        Ret = VLFDiv(2 * pN + 1, pX, pY, pErr)
        If pErr = 0 Then
            Ret = VLFTrunc(Ret)
            If VLFLn(Ret) > pN Then Ret = VLFTrunc(VLFDiv(pN, pX, pY, pErr))
        Else
            ' On a division failure, such as code 52 for a zero divisor, the integer part is
            ' reported as zero.
            Ret.VLFExp = 0
            Ret.VLFBody = "0"
        End If
        VLFIDiv = Ret
    End Function

    Public Function FVLFIDiv(ByVal pN As Integer, ByVal pXX As String, ByVal pYY As String, ByRef pErr As Integer) As String Implements VLFAddIn.IVLF.FVLFIDiv
        Dim X, Y As VLFloating
        Dim Err2 As Integer
        pErr = 0
        X = SVConv(pN, pXX, pErr)
        Y = SVConv(pN, pYY, Err2)
        pErr = Math.Max(pErr, Err2)
        If pErr > 0 Then
            FVLFIDiv = "0"
        Else
            FVLFIDiv = VSConv(VLFIDiv(pN, X, Y, pErr))
        End If
    End Function

    ''' <summary>
    ''' 剰余（モジュロ:被除数を除数で除した時の剰余）
    ''' </summary>
    ''' <param name="pN"></param>
    ''' <param name="pX">被除数</param>
    ''' <param name="pY">除数</param>
    ''' <param name="pErr">エラー番号</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VLFMod(ByVal pN As Integer, ByVal pX As VLFloating, ByVal pY As VLFloating, ByRef pErr As Integer) As VLFAddIn.VLFloating
        Dim Ret, Ret1 As VLFloating
        Ret1 = VLFIDiv(pN, pX, pY, pErr)
        If pErr = 0 Then
            ' The remainder is pX minus the truncated quotient times pY, so it takes the sign of
            ' pX: 7 mod -2 gives 1 and -7 mod 2 gives -1.
            Ret = VLFSub(pN, pX, VLFMult(pN, Ret1, pY, pErr), pErr)
            ' The multiply and the subtract share pErr, so a failure in either turns the result
            ' into zero.
            If pErr = 0 Then
                VLFMod = Ret
            Else
                VLFMod.VLFExp = 0
                VLFMod.VLFBody = "0"
            End If
        Else
            VLFMod.VLFExp = 0
            VLFMod.VLFBody = "0"
        End If
    End Function

    Public Function FVLFMod(ByVal pN As Integer, ByVal pXX As String, ByVal pYY As String, ByRef pErr As Integer) As String Implements VLFAddIn.IVLF.FVLFMod
        Dim X, Y As VLFloating
        Dim Err2 As Integer
        pErr = 0
        X = SVConv(pN, pXX, pErr)
        Y = SVConv(pN, pYY, Err2)
        pErr = Math.Max(pErr, Err2)
        If pErr > 0 Then
            FVLFMod = "0"
        Else
            FVLFMod = VSConv(VLFMod(pN, X, Y, pErr))
        End If

    End Function

    ''' <summary>
    ''' べき乗
    ''' </summary>
    ''' <param name="pN"></param>
    ''' <param name="pX"></param>
    ''' <param name="pY"></param>
    ''' <param name="pErr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VLFPower(ByVal pN As Integer, ByVal pX As VLFAddIn.VLFloating, ByVal pY As Integer, ByRef pErr As Integer) As VLFAddIn.VLFloating
        Dim N As Integer
        Dim W1, Ret1, Ret2 As VLFloating
        Ret1.VLFExp = 1
        Ret1.VLFBody = "1"
        Ret2 = Ret1
        W1 = pX
        Dim P As Boolean = pY < 0

        ' A zero exponent returns 1 without looking at pX, so 0 to the power 0 is 1.
        If pY = 0 Then
            VLFPower = Ret1
        Else
            N = Math.Abs(pY)
            ' Square-and-multiply over the bits of the exponent: 3^5 sets Ret1 to 3, squares W1 to
            ' 9 and 81, then multiplies to 243. Each product is rounded to pN digits, so error can
            ' build up over the steps.
            While N > 0
                ' An error from the previous step stops the loop and is replaced by code 71; a
                ' code already set by the caller stops it on the first pass.
                If pErr > 0 Then
                    pErr = 71
                    Exit While
                End If
                If N Mod 2 > 0 Then Ret1 = VLFMult(pN, Ret1, W1, pErr)
                N = N \ 2
                If N > 0 Then W1 = VLFMult(pN, W1, W1, pErr)
            End While
            ' A negative exponent divides 1 by the positive power, so 2^-2 is 1 / 4 = 0.25; a zero
            ' base then gets the division-by-zero code 52.
            If P Then
                VLFPower = VLFDiv(pN, Ret2, Ret1, pErr)
            Else
                VLFPower = Ret1
            End If
        End If
    End Function

    Public Function FVLFPower(ByVal pN As Integer, ByVal pXX As String, ByVal pYY As Integer, ByRef pErr As Integer) As String Implements VLFAddIn.IVLF.FVLFPower
        Dim X, Y As VLFloating
        pErr = 0
        ' Y starts as body 0 with exponent 0, which VSConv prints as "0", so any conversion code,
        ' including 1, gives "0".
        Y.VLFBody = "0"
        X = SVConv(pN, pXX, pErr)
        If pErr = 0 Then
            Y = VLFPower(pN, X, pYY, pErr)
        End If
        FVLFPower = VSConv(Y)
    End Function
    ''' <summary>
    ''' 引き算
    ''' 　補数を利用して、足し算を使います。
    ''' </summary>
    ''' <param name="pN"></param>
    ''' <param name="pX"></param>
    ''' <param name="pY"></param>
    ''' <param name="pErr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VLFSub(ByVal pN As Integer, ByVal pX As VLFAddIn.VLFloating, ByVal pY As VLFAddIn.VLFloating, ByRef pErr As Integer) As VLFAddIn.VLFloating
        ' Negating pY turns subtraction into addition, so rounding and error codes all come from
        ' VLFAdd.
        VLFSub = VLFAdd(pN, pX, VLFCS(pY), pErr)
    End Function

    Public Function FVLFSub(ByVal pN As Integer, ByVal pXX As String, ByVal pYY As String, ByRef pErr As Integer) As String Implements VLFAddIn.IVLF.FVLFSub
        Dim X, Y As VLFloating
        Dim Err2 As Integer
        pErr = 0
        X = SVConv(pN, pXX, pErr)
        Y = SVConv(pN, pYY, Err2)
        pErr = Math.Max(pErr, Err2)
        If pErr > 0 Then
            FVLFSub = "0"
        Else
            FVLFSub = VSConv(VLFSub(pN, X, Y, pErr))
        End If
        ' アンダーフローはエラーとしない
        If pErr = 21 Then pErr = 31
    End Function

    ''' <summary>
    ''' 足し算
    ''' </summary>
    ''' <param name="pN"></param>
    ''' <param name="pX"></param>
    ''' <param name="pY"></param>
    ''' <param name="pErr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VLFAdd(ByVal pN As Integer, ByVal pX As VLFAddIn.VLFloating, ByVal pY As VLFAddIn.VLFloating, ByRef pErr As Integer) As VLFAddIn.VLFloating
        Dim Sign As Integer
        Dim I, J, K, LZ As Integer
        Dim ExpX, ExpY, ExpA, DX, DY As Long
        Dim BodyX, BodyY As String
        Dim Body1 As String
        Dim Body1I, Body2I, Body3I As BigInteger

        VLFAdd.VLFExp = 0
        VLFAdd.VLFBody = "0"

        Try
            BodyX = pX.VLFBody
            BodyY = pY.VLFBody

            I = VLFLn(pX)
            J = VLFLn(pY)
            ExpX = pX.VLFExp
            ExpY = pY.VLFExp
            ExpA = Math.Max(ExpX, ExpY)
            ' D is the power of ten of each operand's last digit, the value being the body read as
            ' an integer times 10^D: 1.25 has body 125, exponent 1, D = -2.
            DX = ExpX - I ' 小数点位置
            DY = ExpY - J

            ' One operand is returned alone when its lowest digit sits more than pN + 1 places
            ' above the other's top digit, dropping the smaller one without computing the sum:
            ' with pN = 3, 1E10 (D = 10) plus 1 (exponent 1) gives 10 - 1 = 9 > 4 and returns
            ' 1E10.
            If Math.Max(DX, DY) - Math.Min(ExpX, ExpY) > pN + 1 Then
                If ExpX > ExpY Then
                    ' A zero operand has exponent 0 and can look like the larger one, so the other
                    ' operand is returned instead: at pN = 3, 0 plus 1E-10 returns 1E-10.
                    If VLFZeroCheck(pX) Then
                        VLFAdd = pY
                    Else
                        VLFAdd = pX
                    End If
                Else
                    If VLFZeroCheck(pY) Then
                        VLFAdd = pX
                    Else
                        VLFAdd = pY
                    End If
                End If
                Exit Function
            End If

            ' The operand whose last digit is higher gets K zeros appended, so both bodies count
            ' the same unit: for 1.25 - 1.2, -12 becomes -120.
            K = CInt(Math.Abs(DX - DY))
            If DX > DY Then
                BodyX = BodyX & StrDup(K, "0")
                I = I + K
            Else
                BodyY = BodyY & StrDup(K, "0")
                J = J + K
            End If

            Body1I = BigInteger.Parse(BodyX)
            Body2I = BigInteger.Parse(BodyY)
            Body3I = Body1I + Body2I
            Body1 = Body3I.ToString
            LZ = Len(Body1)
            Sign = 0
            If Left(Body1, 1) = "-" Then
                LZ = LZ - 1
                Sign = 1
            End If
            ' After alignment the longer body has the larger exponent, so the sum's exponent moves
            ' by the change in length: 125 - 120 = 5 has length 1 against 3, giving 1 + 1 - 3 = -1
            ' (0.05); 0.5 + 0.7 gives 12 and 0 + 2 - 1 = 1 (1.2).
            ExpA = ExpA + (LZ - Math.Max(I, J))
            TailRound(pN, Sign, ExpA, Body1)
            Body1 = TailZeroTrim(Body1)

            VLFAdd.VLFExp = ExpA
            VLFAdd.VLFBody = Body1

        Catch ex As Exception
            ' Any exception gives code 21 and leaves the zero set at the start.
            pErr = 21
            Exit Function
        End Try
    End Function

    Public Function FVLFAdd(ByVal pN As Integer, ByVal pXX As String, ByVal pYY As String, ByRef pErr As Integer) As String Implements VLFAddIn.IVLF.FVLFAdd
        Dim X, Y As VLFloating
        Dim Err2 As Integer
        pErr = 0
        X = SVConv(pN, pXX, pErr)
        Y = SVConv(pN, pYY, Err2)
        pErr = Math.Max(pErr, Err2)
        ' Only codes of 10 and above stop the call, so a value truncated on input (code 1) is
        ' still added and the code stays 1 unless VLFAdd fails.
        If pErr >= 10 Then
            FVLFAdd = "0"
        Else
            FVLFAdd = VSConv(VLFAdd(pN, X, Y, pErr))
        End If
    End Function

    ''' <summary>
    ''' 掛け算
    ''' </summary>
    ''' <param name="pN"></param>
    ''' <param name="pX"></param>
    ''' <param name="pY"></param>
    ''' <param name="pErr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VLFMult(ByVal pN As Integer, ByVal pX As VLFAddIn.VLFloating, ByVal pY As VLFAddIn.VLFloating, ByRef pErr As Integer) As VLFAddIn.VLFloating
        Dim LX, LY, LZ, Sign As Integer
        Dim Exp As Long
        Dim Body1, Body2, WS As String
        Dim Body1I, Body2I As BigInteger
        Dim Ret As VLFloating
        WS = "0"
        Body1 = pX.VLFBody
        Body2 = pY.VLFBody
        LX = VLFLn(pX)
        LY = VLFLn(pY)

        Try
            ' The product of bodies with LX and LY digits has LX + LY or LX + LY - 1 digits, so
            ' the exponent starts at the shorter case.
            Exp = pX.VLFExp + pY.VLFExp - 1
            Body1I = BigInteger.Parse(Body1)
            Body2I = BigInteger.Parse(Body2)
            WS = (Body1I * Body2I).ToString
            If Left(WS, 1) = "-" Then
                Sign = 1
            Else
                Sign = 0
            End If
            LZ = Len(WS) - Sign
            ' The full length adds a digit before the point: 0.5 x 0.5 gives 25 and 0 + 0 - 1 + 1
            ' = 0 (0.25), while 0.2 x 0.3 gives 6 and keeps -1 (0.06).
            If LX + LY = LZ Then
                Exp = Exp + 1
            End If
            TailRound(pN, Sign, Exp, WS)
            WS = TailZeroTrim(WS)
        Catch ex As Exception
            ' A failure while parsing sets code 41 and the body stays the initial "0".
            pErr = 41
        End Try
        Ret.VLFExp = Exp
        Ret.VLFBody = WS
        VLFMult = Ret
    End Function

    Public Function FVLFMult(ByVal pN As Integer, ByVal pXX As String, ByVal pYY As String, ByRef pErr As Integer) As String Implements VLFAddIn.IVLF.FVLFMult
        Dim X, Y As VLFloating
        Dim Err2 As Integer
        pErr = 0
        X = SVConv(pN, pXX, pErr)
        Y = SVConv(pN, pYY, Err2)
        pErr = Math.Max(pErr, Err2)
        If pErr >= 10 Then
            FVLFMult = "0"
        Else
            FVLFMult = VSConv(VLFMult(pN, X, Y, pErr))
        End If
    End Function

    ''' <summary>
    ''' 割り算
    ''' </summary>
    ''' <param name="pN"></param>
    ''' <param name="pX"></param>
    ''' <param name="pY"></param>
    ''' <param name="pErr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VLFDiv(ByVal pN As Integer, ByVal pX As VLFAddIn.VLFloating, ByVal pY As VLFAddIn.VLFloating, ByRef pErr As Integer) As VLFAddIn.VLFloating
        Dim K, T1, T2, Sign As Integer
        Dim Exp As Long
        Dim Body1, Body2, WS As String
        Dim Body1I, Body2I As BigInteger

        ' A zero divisor returns zero with code 52 before any digits are touched.
        If VLFZeroCheck(pY) Then
            WS = "0"
            Exp = 0
            pErr = 52
        Else
            WS = "0"
            Body1 = pX.VLFBody
            Body2 = pY.VLFBody
            T1 = VLFLn(pX)
            T2 = VLFLn(pY)
            Try
                Exp = pX.VLFExp - pY.VLFExp
                ' Padding the dividend to pN + T2 + 1 digits makes the integer quotient pN + 1 or
                ' pN + 2 digits long, one more than kept so TailRound has a digit to round on: 1 /
                ' 3 at pN = 3 divides 10000 by 3 to get 3333, then 0.333.
                Body1 = Body1 & StrDup(pN - (T1 - T2) + 1, "0")
                Body1I = BigInteger.Parse(Body1)
                Body2I = BigInteger.Parse(Body2)
                ' BigInteger division truncates toward zero, so the digit TailRound inspects is
                ' exact and everything after it is discarded.
                WS = (Body1I / Body2I).ToString
                K = Len(WS)
                Sign = 0
                If Left(WS, 1) = "-" Then
                    Sign = 1
                    K = K - 1
                End If
                ' The longer quotient appears when the dividend's leading digits are at least the
                ' divisor, adding a digit before the point: 9 / 3 gives 90000 / 3 = 30000, five
                ' digits, so the exponent goes from 0 to 1 and the result is 3.
                If K > pN + 1 Then
                    Exp = Exp + 1
                End If
                TailRound(pN, Sign, Exp, WS)
                WS = TailZeroTrim(WS)
            Catch ex As Exception
                ' Any exception here sets code 51, including StrDup refusing a negative count when
                ' pX has more than pN + T2 + 1 digits.
                pErr = 51
            End Try
        End If
        VLFDiv.VLFExp = Exp
        VLFDiv.VLFBody = WS

    End Function

    Public Function FVLFDiv(ByVal pN As Integer, ByVal pXX As String, ByVal pYY As String, ByRef pErr As Integer) As String Implements VLFAddIn.IVLF.FVLFDiv
        Dim X, Y As VLFloating
        Dim Err2 As Integer
        pErr = 0
        X = SVConv(pN, pXX, pErr)
        Y = SVConv(pN, pYY, Err2)
        pErr = Math.Max(pErr, Err2)
        ' A zero divisor reaches the caller as code 52 from VLFDiv, with "0" as the text.
        If pErr >= 10 Then
            FVLFDiv = "0"
        Else
            FVLFDiv = VSConv(VLFDiv(pN, X, Y, pErr))
        End If
    End Function

#End Region

#Region "10進-16進変換"

    ''' <summary>
    ''' 符号部を取り除いた絶対値の16進数変換
    ''' </summary>
    ''' <param name="pX">実数</param>
    ''' <param name="pErr">エラー番号</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FVLFAbsDectoHex(ByVal pX As String, ByRef pErr As Integer) As String Implements VLFAddIn.IVLF.FVLFAbsDectoHex
        Dim XL As Integer
        Dim XHex As String
        Dim XX As BigInteger
        pErr = 0
        Try
            ' Only whole decimal numbers parse; text with a decimal point gives code 201, and the
            ' conversion goes on with 0.
            XX = BigInteger.Parse(pX)
        Catch ex As Exception
            XX = 0
            pErr = 201
        End Try
        XX = BigInteger.Abs(XX)
        ' For a positive value the "X" format adds a leading 0 when the top hex digit is 8 or
        ' above, so 255 prints as 0FF.
        XHex = XX.ToString("X")
        XL = Len(XHex)

        ' Padding to an even count gives whole bytes, and the 00 prefix this can create is
        ' dropped: 255 gives 00FF then FF, 15 gives 0F, and zero stays 00.
        If (XL Mod 2) = 1 Then
            XL = XL + 1
            XHex = "0" + XHex
        End If
        If Mid(XHex, 1, 2) = "00" And XL > 2 Then XHex = Right(XHex, XL - 2)

        FVLFAbsDectoHex = XHex
    End Function

    ''' <summary>
    ''' 16進数から10進数へ符号なし変換
    ''' </summary>
    ''' <param name="pStr"></param>
    ''' <param name="pErr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FVLFHextoAbsDec(ByVal pStr As String, ByRef pErr As Integer) As String Implements VLFAddIn.IVLF.FVLFHextoAbsDec
        ' 16進数の頭に文字列0をつけて、符号なしとして10進数に変換する
        Dim ret As BigInteger

        pErr = 0
        Try
            ' Without the leading 0, a top hex digit of 8 or above would be read as negative, so
            ' FF would parse as -1; with it, 0FF is 255. A 0x prefix is not accepted.
            ret = BigInteger.Parse("0" + pStr, System.Globalization.NumberStyles.HexNumber)
        Catch ex As Exception
            pErr = 200
            ret = 0
        End Try

        FVLFHextoAbsDec = ret.ToString
    End Function

#End Region

End Class
