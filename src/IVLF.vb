' Declares, for COM callers, decimal arithmetic on numbers passed as text: every member except the
' two hex conversions takes pN, the number of significant digits to work to, and each reports a
' status code through the ByRef pErr.
Imports System.Runtime.InteropServices

<ComVisible(True)> _
Public Interface IVLF
    Function FVLFAbs(ByVal pN As Integer, ByVal pXX As String, ByRef pErr As Integer) As String
    Function FVLFCS(ByVal pN As Integer, ByVal wXX As String, ByRef pErr As Integer) As String
    Function FVLFZeroCheck(ByVal pN As Integer, ByVal pXX As String, ByRef pErr As Integer) As Boolean
    Function FVLFTrunc(ByVal pN As Integer, ByVal pXX As String, ByRef pErr As Integer) As String
    Function FVLFFraction(ByVal pN As Integer, ByVal pXX As String, ByRef pErr As Integer) As String
    Function FVLFIDiv(ByVal pN As Integer, ByVal pXX As String, ByVal pYY As String, ByRef pErr As Integer) As String
    Function FVLFMod(ByVal pN As Integer, ByVal pXX As String, ByVal pYY As String, ByRef pErr As Integer) As String
    ''' <summary>
    ''' Answers -1, 0 or 1 as the first number is below, equal to or above the second.
    ''' </summary>
    Function FVLFCmp(ByVal pN As Integer, ByVal pXX As String, ByVal pYY As String, ByRef pErr As Integer) As Integer
    ''' <summary>
    ''' The exponent is an Integer, so only the base is parsed and cut to pN digits.
    ''' </summary>
    Function FVLFPower(ByVal pN As Integer, ByVal pXX As String, ByVal pYY As Integer, ByRef pErr As Integer) As String
    Function FVLFSub(ByVal pN As Integer, ByVal pXX As String, ByVal pYY As String, ByRef pErr As Integer) As String
    Function FVLFAdd(ByVal pN As Integer, ByVal pXX As String, ByVal pYY As String, ByRef pErr As Integer) As String
    Function FVLFMult(ByVal pN As Integer, ByVal pXX As String, ByVal pYY As String, ByRef pErr As Integer) As String
    Function FVLFDiv(ByVal pN As Integer, ByVal pXX As String, ByVal pYY As String, ByRef pErr As Integer) As String
    ''' <summary>
    ''' The hex pair takes no pN: both work on whole integers and ignore the sign.
    ''' </summary>
    Function FVLFAbsDectoHex(ByVal pX As String, ByRef pErr As Integer) As String
    Function FVLFHextoAbsDec(ByVal pStr As String, ByRef pErr As Integer) As String
End Interface
