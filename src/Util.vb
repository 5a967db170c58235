' Holds the module-wide settings that the other code reads: connection string, user name, log file
' prefix and a shared converter. It also provides text cleanup and check-digit validation for
' 11-digit and 10-digit numbers. SetConfig in Start fills these settings and then tests the
' database connection, so it must run before logging or data access rely on them.
Imports System.Data.SqlClient
Module Sabitler
    ''' <summary>
    ''' Set by SetConfig, and appended as the last item of every LogFile entry.
    ''' </summary>
    Friend KullaniciAdi As String
    Friend ConnectionString As String
    Friend Conv As CastConvert = CastConvert.GetInstance

    ''' <summary>
    ''' Prefix of the log file names built in LogFile.WriteToFile. It defaults to E and is replaced
    ''' by SetConfig's errorFileName.
    ''' </summary>
    Friend ErrorFileHarfi As String = "E"
    Friend Const GENEL_VERGI_NO As String = "11111111111"

    ''' <summary>
    ''' Uppercases kod and strips quotes, question marks, angle brackets, exclamation marks,
    ''' ampersands and underscores, plus periods when nokta is True. For example, "ab_c.d?" gives
    ''' "ABC.D", or "ABCD" with nokta. A blank input returns String.Empty, and kod must not be
    ''' Nothing because Trim is called on it.
    ''' </summary>
    Friend Function ClearText(kod As String, Optional ByVal nokta As Boolean = False) As String

        Dim gecici As String

        If kod.Trim.Length > 0 Then
            gecici = UCase(kod)

            gecici = Replace(gecici, "'", "")
            gecici = Replace(gecici, "?", "")
            gecici = Replace(gecici, "<", "")
            gecici = Replace(gecici, ">", "")
            gecici = Replace(gecici, "!", "")
            gecici = Replace(gecici, "'", "")
            gecici = Replace(gecici, "&", "")
            gecici = Replace(gecici, "_", "")

            If nokta Then
                gecici = Replace(gecici, ".", "")
            End If

            gecici = Replace(gecici, " ", " ")
            ' vbNewLine is CR LF, so a lone CR or LF passes through unchanged.
            gecici = Replace(gecici, vbNewLine, " ")
            Return gecici
        Else
            Return String.Empty
        End If

    End Function


    ''' <summary>
    ''' Needs exactly 11 digits (0-9). Digits 10 and 11 must equal check digits computed from
    ''' the first nine.
    ''' </summary>
    Friend Function Tcn(tc As String) As Boolean

        ' A non-digit or a length other than 11 returns False before any parsing, so the
        ' Int64.Parse calls below only ever see digits.
        If Not tc.All(AddressOf Char.IsAsciiDigit) Or Not tc.Length = 11 Then
            Return False

        Else
            Dim intVal = Int64.Parse(tc)
            Dim t1 = Int64.Parse(Left(tc, 9))
            Dim x As Int64, d10 As Int64, d11 As Int64

            Dim a As Int64 = Int64.Parse(Mid(tc, 1, 1))
            Dim b As Int64 = Int64.Parse(Mid(tc, 2, 1))
            Dim c As Int64 = Int64.Parse(Mid(tc, 3, 1))
            Dim d As Int64 = Int64.Parse(Mid(tc, 4, 1))
            Dim e As Int64 = Int64.Parse(Mid(tc, 5, 1))
            Dim f As Int64 = Int64.Parse(Mid(tc, 6, 1))
            Dim g As Int64 = Int64.Parse(Mid(tc, 7, 1))
            Dim h As Int64 = Int64.Parse(Mid(tc, 8, 1))
            Dim i As Int64 = Int64.Parse(Mid(tc, 9, 1))

            ' Worked example with the first nine digits 123456789: the odd-position sum is 25 and
            ' the even-position sum is 20, so d10 = (10 - 95 Mod 10) Mod 10 = 5 and d11 = (10 -
            ' (25*3 + 25) Mod 10) Mod 10 = 0.
            d10 = (10 - (((a + c + e + g + i) * 3 + (b + d + f + h)) Mod 10)) Mod 10
            d11 = (10 - (((b + d + f + h + d10) * 3 + (a + c + e + g + i)) Mod 10)) Mod 10

            ' Rebuilds the whole number from the first nine digits and both computed check digits
            ' and compares it with the parsed input, so the two check digits must match together.
            x = (t1 * 100) + (d10 * 10) + d11

            If x = intVal Then
                Return True
            Else
                Return False
            End If
        End If

    End Function

    ''' <summary>
    ''' Needs exactly 10 digits (0-9); the tenth is the check digit.
    ''' </summary>
    Friend Function Vkn(vn As String) As Boolean

        ' Same guard as Tcn but for exactly 10 digits.
        If Not vn.All(AddressOf Char.IsAsciiDigit) Or Not vn.Length = 10 Then
            Return False

        Else
            Dim d1, d2, d3, d4, d5, d6, d7, d8, d9, d10, a1, a2, a3, a4, a5, a6, a7, a8, a9, c1, TCSON As Integer

            d1 = 0 : d2 = 0 : d3 = 0 : d4 = 0 : d5 = 0 : d6 = 0 : d7 = 0 : d8 = 0 : d9 = 0 : d10 = 0 : a1 = 0 : a2 = 0 : a3 = 0 : a4 = 0 : a5 = 0 : a6 = 0 : a7 = 0 : a8 = 0 : a9 = 0 : c1 = 0 : TCSON = 0

            If vn.Length = 10 Then

                d1 = Conv.CInt_(Mid(vn, 1, 1), 0)
                ' Each digit at position k is shifted by (digit + 10 - k) Mod 10. For example,
                ' 1234567890 shifts every one of its first nine digits to 0.
                d1 = (d1 + 9) Mod 10
                d2 = Conv.CInt_(Mid(vn, 2, 1), 0)
                d2 = (d2 + 8) Mod 10
                d3 = Conv.CInt_(Mid(vn, 3, 1), 0)
                d3 = (d3 + 7) Mod 10
                d4 = Conv.CInt_(Mid(vn, 4, 1), 0)
                d4 = (d4 + 6) Mod 10
                d5 = Conv.CInt_(Mid(vn, 5, 1), 0)
                d5 = (d5 + 5) Mod 10
                d6 = Conv.CInt_(Mid(vn, 6, 1), 0)
                d6 = (d6 + 4) Mod 10
                d7 = Conv.CInt_(Mid(vn, 7, 1), 0)
                d7 = (d7 + 3) Mod 10
                d8 = Conv.CInt_(Mid(vn, 8, 1), 0)
                d8 = (d8 + 2) Mod 10
                d9 = Conv.CInt_(Mid(vn, 9, 1), 0)
                d9 = (d9 + 1) Mod 10
                d10 = Conv.CInt_(Mid(vn, 10, 1), 0)
                ' Weights are the powers of two from 512 down to 2, each product taken Mod 9.
                a1 = (d1 * 512) Mod 9
                a2 = (d2 * 256) Mod 9
                a3 = (d3 * 128) Mod 9
                a4 = (d4 * 64) Mod 9
                a5 = (d5 * 32) Mod 9
                a6 = (d6 * 16) Mod 9
                a7 = (d7 * 8) Mod 9
                a8 = (d8 * 4) Mod 9
                a9 = (d9 * 2) Mod 9


                ' A nonzero shifted digit whose weighted value is a multiple of 9 counts as 9
                ' instead of 0. For example, a ninth digit of 8 gives d9 = 9 and a9 = 18 Mod 9 =
                ' 0, which becomes 9.
                If d1 <> 0 AndAlso a1 = 0 Then a1 = 9
                If d2 <> 0 AndAlso a2 = 0 Then a2 = 9
                If d3 <> 0 AndAlso a3 = 0 Then a3 = 9
                If d4 <> 0 AndAlso a4 = 0 Then a4 = 9
                If d5 <> 0 AndAlso a5 = 0 Then a5 = 9
                If d6 <> 0 AndAlso a6 = 0 Then a6 = 9
                If d7 <> 0 AndAlso a7 = 0 Then a7 = 9
                If d8 <> 0 AndAlso a8 = 0 Then a8 = 9
                If d9 <> 0 AndAlso a9 = 0 Then a9 = 9

                c1 = a1 + a2 + a3 + a4 + a5 + a6 + a7 + a8 + a9

                ' The check digit is whatever brings c1 up to the next multiple of 10, or 0 when
                ' c1 already is one. For 1234567890 every term is 0, so c1 = 0 and the tenth digit
                ' must be 0.
                If c1 Mod 10 = 0 Then
                    c1 = 0
                Else
                    c1 = 10 - (c1 Mod 10)
                End If

                If c1 = d10 Then
                    Return True
                Else
                    Return False
                End If

            Else
                Return False
            End If
        End If

    End Function

End Module

Public Module Start

    ''' <summary>
    ''' Stores the settings first, then asks DataLayer whether the database can be reached. It
    ''' returns that answer, or throws a UtilityException carrying the reported error message. The
    ''' Using block disposes the check result either way.
    ''' </summary>
    Public Function SetConfig(constr As String, kullaniciAd As String, Optional errorFileName As String = "E") As Boolean

        ConnectionString = constr
        KullaniciAdi = kullaniciAd
        ErrorFileHarfi = errorFileName

        Using isC = DataLayer.GetInstance.IsConnetDatabase
            If Not isC.IsError Then
                Return isC.Value
            Else
                Throw New UtilityException("Data ile bağlantı sağlanamadı " & vbNewLine & isC.ErrorMessage)
            End If
        End Using

    End Function

End Module
