Imports System.Globalization

''' <summary>
''' Derives short date-based codes from a user name, and offers XOR ciphers that write each byte as
''' two uppercase hex digits. The public Gen* methods build a four-character seed from the month,
''' the user name and the year's last digit, pass it through Encrypt, and then through one of the
''' private JumbleMask* functions, which turn the first eight hex digits into eight characters.
''' Encrypt/Decrypt and SuperEncrypt/SuperDecrypt are matched pairs that must be given the same key.
''' </summary>
Public Class PassWd

    ''' <summary>
    ''' Builds the daily code. Nothing random is involved, so the same date, user and built-in key
    ''' always yield the same eight characters. The only date parts used are month, day and the last
    ''' digit of the year, so dates ten years apart on the same month and day give the same code.
    ''' </summary>
    Public Function GenDailyPass(ByVal InDate As Date, ByVal InUser As String) As String

        ' Month 1..12 becomes one character: 1-9 stay digits and 10, 11, 12 become A, B, C. Every
        ' month is covered, so LetterSalt is always assigned.
        Dim DateSalt As Integer = InDate.Month
        Dim LetterSalt As String

        If DateSalt < 10 Then
            LetterSalt = DateSalt.ToString("D1")
        ElseIf DateSalt = 10 Then
            LetterSalt = "A"
        ElseIf DateSalt = 11 Then
            LetterSalt = "B"
        ElseIf DateSalt = 12 Then
            LetterSalt = "C"
        End If

        Dim LetterPre As String
        ' D4 pads the year to four digits, so index 3 is always its last digit; 2024 gives "4".
        Dim YearSalt As String = InDate.Year.ToString("D4").Substring(3, 1)

        ' ToUpper makes the user name case-insensitive, so "bob" and "BOB" give the same code. A
        ' Nothing user throws here.
        LetterPre = InUser.ToUpper()

        Dim PassWd As String
        ' Used only when the user name is empty. Its six characters encrypt to twelve hex digits,
        ' and the jumble reads just the first eight.
        PassWd = "XXXXXX"

        If LetterPre.Length > 0 Then

            ' Doubling repeats the name until it has at least four characters, so Substring(3, 1)
            ' is valid: "AB" becomes "ABAB", and "BOB" becomes "BOBBOB".
            Do While LetterPre.Length < 4
                LetterPre = LetterPre & LetterPre
            Loop

            ' Seed = month character, fourth name character, year digit, first name character.
            ' Example: March 2024 with user "ab" gives "3" & "B" & "4" & "A" = "3B4A".
            PassWd = LetterSalt & LetterPre.Substring(3, 1) & YearSalt & LetterPre.Substring(0, 1)

        End If

        ' A four-character seed encrypts to exactly eight hex digits, which is what JumbleMaskDay
        ' reads.
        PassWd = Encrypt(PassWd)

        Dim RetPass As String
        ' The date is mixed in a second time here, so the same seed gives different output on
        ' different days.
        RetPass = JumbleMaskDay(InDate, PassWd)

        Return RetPass

    End Function

    ''' <summary>
    ''' Same steps as the two-argument version, except that the caller's key replaces the built-in
    ''' one inside Encrypt.
    ''' </summary>
    Public Function GenDailyPass(ByVal InDate As Date, ByVal InUser As String, ByVal EncryptKey As String) As String

        Dim DateSalt As Integer = InDate.Month
        Dim LetterSalt As String

        If DateSalt < 10 Then
            LetterSalt = DateSalt.ToString("D1")
        ElseIf DateSalt = 10 Then
            LetterSalt = "A"
        ElseIf DateSalt = 11 Then
            LetterSalt = "B"
        ElseIf DateSalt = 12 Then
            LetterSalt = "C"
        End If

        Dim LetterPre As String
        Dim YearSalt As String = InDate.Year.ToString("D4").Substring(3, 1)

        LetterPre = InUser.ToUpper()

        Dim PassWd As String
        PassWd = "XXXXXX"

        If LetterPre.Length > 0 Then

            Do While LetterPre.Length < 4
                LetterPre = LetterPre & LetterPre
            Loop

            PassWd = LetterSalt & LetterPre.Substring(3, 1) & YearSalt & LetterPre.Substring(0, 1)

        End If

        ' The seed has four characters, so a key of four or fewer characters is doubled inside
        ' Encrypt until it is longer than the seed.
        PassWd = Encrypt(PassWd, EncryptKey)

        Dim RetPass As String
        RetPass = JumbleMaskDay(InDate, PassWd)

        Return RetPass

    End Function

    ''' <summary>
    ''' Weekly variant. The seed and encryption match GenDailyPass, but JumbleMaskWeek mixes in the
    ''' month and the week of the year instead of the day.
    ''' </summary>
    Public Function GenWeeklyPass(ByVal InDate As Date, ByVal InUser As String) As String

        Dim DateSalt As Integer = InDate.Month
        Dim LetterSalt As String

        If DateSalt < 10 Then
            LetterSalt = DateSalt.ToString("D1")
        ElseIf DateSalt = 10 Then
            LetterSalt = "A"
        ElseIf DateSalt = 11 Then
            LetterSalt = "B"
        ElseIf DateSalt = 12 Then
            LetterSalt = "C"
        End If

        Dim LetterPre As String
        Dim YearSalt As String = InDate.Year.ToString("D4").Substring(3, 1)

        LetterPre = InUser.ToUpper()

        Dim PassWd As String
        PassWd = "XXXXXX"

        If LetterPre.Length > 0 Then

            Do While LetterPre.Length < 4
                LetterPre = LetterPre & LetterPre
            Loop

            PassWd = LetterSalt & LetterPre.Substring(3, 1) & YearSalt & LetterPre.Substring(0, 1)

        End If

        PassWd = Encrypt(PassWd)

        Dim RetPass As String
        ' Only the jumble step differs from the daily code, so a daily and a weekly code for the
        ' same user and date usually differ.
        RetPass = JumbleMaskWeek(InDate, PassWd)

        Return RetPass

    End Function

    ''' <summary>
    ''' Same as the two-argument weekly version, but Encrypt uses the caller's key.
    ''' </summary>
    Public Function GenWeeklyPass(ByVal InDate As Date, ByVal InUser As String, ByVal EncryptKey As String) As String

        Dim DateSalt As Integer = InDate.Month
        Dim LetterSalt As String

        If DateSalt < 10 Then
            LetterSalt = DateSalt.ToString("D1")
        ElseIf DateSalt = 10 Then
            LetterSalt = "A"
        ElseIf DateSalt = 11 Then
            LetterSalt = "B"
        ElseIf DateSalt = 12 Then
            LetterSalt = "C"
        End If

        Dim LetterPre As String
        Dim YearSalt As String = InDate.Year.ToString("D4").Substring(3, 1)

        LetterPre = InUser.ToUpper()

        Dim PassWd As String
        PassWd = "XXXXXX"

        If LetterPre.Length > 0 Then

            Do While LetterPre.Length < 4
                LetterPre = LetterPre & LetterPre
            Loop

            PassWd = LetterSalt & LetterPre.Substring(3, 1) & YearSalt & LetterPre.Substring(0, 1)

        End If

        PassWd = Encrypt(PassWd, EncryptKey)

        Dim RetPass As String
        RetPass = JumbleMaskWeek(InDate, PassWd)

        Return RetPass

    End Function

    ''' <summary>
    ''' Monthly variant. Every input here depends only on the month and the year's last digit, so
    ''' all dates in one month give one code per user, and so do dates ten years apart.
    ''' </summary>
    Public Function GenMonthlyPass(ByVal InDate As Date, ByVal InUser As String) As String

        Dim DateSalt As Integer = InDate.Month
        Dim LetterSalt As String

        If DateSalt < 10 Then
            LetterSalt = DateSalt.ToString("D1")
        ElseIf DateSalt = 10 Then
            LetterSalt = "A"
        ElseIf DateSalt = 11 Then
            LetterSalt = "B"
        ElseIf DateSalt = 12 Then
            LetterSalt = "C"
        End If

        Dim LetterPre As String
        Dim YearSalt As String = InDate.Year.ToString("D4").Substring(3, 1)

        LetterPre = InUser.ToUpper()

        Dim PassWd As String
        PassWd = "XXXXXX"

        If LetterPre.Length > 0 Then

            Do While LetterPre.Length < 4
                LetterPre = LetterPre & LetterPre
            Loop

            PassWd = LetterSalt & LetterPre.Substring(3, 1) & YearSalt & LetterPre.Substring(0, 1)

        End If

        PassWd = Encrypt(PassWd)

        Dim RetPass As String
        RetPass = JumbleMaskMonth(InDate, PassWd)

        Return RetPass

    End Function

    ''' <summary>
    ''' Same as the two-argument monthly version, but Encrypt uses the caller's key.
    ''' </summary>
    Public Function GenMonthlyPass(ByVal InDate As Date, ByVal InUser As String, ByVal EncryptKey As String) As String

        Dim DateSalt As Integer = InDate.Month
        Dim LetterSalt As String

        If DateSalt < 10 Then
            LetterSalt = DateSalt.ToString("D1")
        ElseIf DateSalt = 10 Then
            LetterSalt = "A"
        ElseIf DateSalt = 11 Then
            LetterSalt = "B"
        ElseIf DateSalt = 12 Then
            LetterSalt = "C"
        End If

        Dim LetterPre As String
        Dim YearSalt As String = InDate.Year.ToString("D4").Substring(3, 1)

        LetterPre = InUser.ToUpper()

        Dim PassWd As String
        PassWd = "XXXXXX"

        If LetterPre.Length > 0 Then

            Do While LetterPre.Length < 4
                LetterPre = LetterPre & LetterPre
            Loop

            PassWd = LetterSalt & LetterPre.Substring(3, 1) & YearSalt & LetterPre.Substring(0, 1)

        End If

        PassWd = Encrypt(PassWd, EncryptKey)

        Dim RetPass As String
        RetPass = JumbleMaskMonth(InDate, PassWd)

        Return RetPass

    End Function

    ''' <summary>
    ''' XORs each character with the key character at the same position and returns two uppercase
    ''' hex digits per character, so the output is twice as long as the input.
    ''' </summary>
    Public Function Encrypt(ByVal InString As String) As String

        Dim EncryptKey As String = "R3^v+#Zg"         'Any 8 character string will work, but make sure it's the same one used for decrypting

        ' The key is doubled until it is strictly longer than the input, so
        ' EncryptKey.Substring(i, 1) is valid for every i. A key that is already longer than the
        ' input is left alone. Doubling keeps the key periodic, so position i gets the same key
        ' character however far the key grew; this is what lets Decrypt extend it differently.
        If InString.Length >= EncryptKey.Length Then

            Do While EncryptKey.Length <= InString.Length
                EncryptKey = EncryptKey & EncryptKey
            Loop

        End If

        Dim RetString As String
        RetString = ""

        For i As Integer = 0 To InString.Length - 1
            ' If both character codes are below 256, the XOR is too and CByte succeeds; otherwise
            ' CByte can throw OverflowException. HexToChr writes a byte of 60 as "3C".
            RetString = RetString & HexToChr(CByte(Asc(InString.Substring(i, 1)) Xor Asc(EncryptKey.Substring(i, 1))))
        Next

        Return RetString

    End Function

    ''' <summary>
    ''' Same as the one-argument Encrypt, but with the caller's key; Decrypt must be given the same
    ''' key.
    ''' </summary>
    Public Function Encrypt(ByVal InString As String, ByVal EncryptKey As String) As String

        If InString.Length >= EncryptKey.Length Then

            Do While EncryptKey.Length <= InString.Length
                EncryptKey = EncryptKey & EncryptKey
            Loop

        End If

        Dim RetString As String
        RetString = ""

        For i As Integer = 0 To InString.Length - 1
            RetString = RetString & HexToChr(CByte(Asc(InString.Substring(i, 1)) Xor Asc(EncryptKey.Substring(i, 1))))
        Next

        Return RetString

    End Function

    ''' <summary>
    ''' Reads the input as hex pairs, XORs each byte with the key character at the same position and
    ''' converts it back with Chr. Because XOR with the same value undoes itself, this reverses
    ''' Encrypt.
    ''' </summary>
    Public Function Decrypt(ByVal Instring As String) As String

        Dim EncryptKey As String = "R3^v+#Zg"         'Any 8 character string will work, but make sure it's the same one used for encrypting

        ' The key is sized against the hex length, which is twice the plaintext length, so it may
        ' grow further than it did in Encrypt. Since the key only repeats, the characters at the
        ' positions used are identical.
        If Instring.Length >= EncryptKey.Length Then

            Do While EncryptKey.Length <= Instring.Length
                EncryptKey = EncryptKey & EncryptKey
            Loop

        End If

        Dim RetString As String
        RetString = ""
        ' Instring.Length / 2 is floating-point division. The input is expected to be an
        ' even-length hex string as Encrypt produces, for example "3C41" gives two iterations.
        For i As Integer = 0 To ((Instring.Length / 2) - 1)
            ' ChrToHex recognises only uppercase hex digits, matching what HexToChr writes.
            RetString = RetString & Chr(Asc(EncryptKey.Substring(i, 1)) Xor ChrToHex(Instring.Substring(i * 2, 2)))
        Next

        Return RetString

    End Function

    ''' <summary>
    ''' Same as the one-argument Decrypt, with the caller's key, which must equal the key given to
    ''' Encrypt.
    ''' </summary>
    Public Function Decrypt(ByVal Instring As String, ByVal EncryptKey As String) As String

        If Instring.Length >= EncryptKey.Length Then

            Do While EncryptKey.Length <= Instring.Length
                EncryptKey = EncryptKey & EncryptKey
            Loop

        End If

        Dim RetString As String
        RetString = ""
        For i As Integer = 0 To ((Instring.Length / 2) - 1)
            RetString = RetString & Chr(Asc(EncryptKey.Substring(i, 1)) Xor ChrToHex(Instring.Substring(i * 2, 2)))
        Next

        Return RetString

    End Function

    ''' <summary>
    ''' Does not XOR with the key directly. It builds a pad in which each byte is a key character
    ''' XORed with a pseudo-random byte from Rnd, reseeded from the key's first character, then XORs
    ''' the input with that pad and writes the result as hex.
    ''' </summary>
    Public Function SuperEncrypt(ByVal InString As String, ByVal EncryptKey As String) As String

        If InString.Length >= EncryptKey.Length Then

            Do While EncryptKey.Length <= InString.Length
                EncryptKey = EncryptKey & EncryptKey
            Loop

        End If

        ' The seed comes from the first key character's code, masked to its low seven bits
        ' (0..127); a code of 200 gives 72. CByte throws if that code is above 255.
        Dim Seed As Byte = CByte(Asc(EncryptKey.Substring(0, 1)))
        Seed = CByte(Seed And 127)

        ' Calling Rnd with a negative argument reseeds the Visual Basic generator, so the
        ' following Rnd() calls repeat the same sequence for the same seed. SuperDecrypt depends
        ' on this to rebuild the identical pad.
        Rnd(-Seed)

        ' A Visual Basic array bound is the last index, so this allocates Length + 1 bytes. The
        ' loop fills indices 0..Length-1 only, and the last byte stays zero.
        Dim ByteArray(EncryptKey.Length) As Byte
        Dim BytesNeeded As Integer

        BytesNeeded = EncryptKey.Length - 1

        For i As Integer = 0 To BytesNeeded
            ' Rnd() lies in [0, 1), so Int(Rnd() * 256) is 0..255 and CByte(TestNumber) cannot
            ' overflow.
            Dim TestNumber As Integer = CInt(Int(Rnd() * 256))

            Dim Ascii As Byte = CByte(TestNumber)

            ByteArray(i) = CByte(Asc(EncryptKey.Substring(i, 1)) Xor Ascii)
        Next

        Dim RetString As String
        RetString = ""

        For i As Integer = 0 To InString.Length - 1
            ' Index i is always inside the pad, because the key was either already longer than the
            ' input or was doubled past its length.
            RetString = RetString & HexToChr(CByte(Asc(InString.Substring(i, 1)) Xor ByteArray(i)))
        Next

        Return RetString

    End Function

    ''' <summary>
    ''' Rebuilds the same pad as SuperEncrypt from the same key and seed, then XORs each hex-decoded
    ''' byte with it to recover the original characters.
    ''' </summary>
    Public Function SuperDecrypt(ByVal Instring As String, ByVal EncryptKey As String) As String

        If Instring.Length >= EncryptKey.Length Then

            Do While EncryptKey.Length <= Instring.Length
                EncryptKey = EncryptKey & EncryptKey
            Loop

        End If

        Dim Seed As Byte = CByte(Asc(EncryptKey.Substring(0, 1)))
        Seed = CByte(Seed And 127)

        ' This reseed must happen before the pad loop, or the pad will not match the one
        ' SuperEncrypt used.
        Rnd(-Seed)

        ' The key here is sized against the hex length, so it and the pad can be longer than in
        ' SuperEncrypt. The key prefix and the Rnd sequence are the same, so the first pad bytes
        ' match.
        Dim ByteArray(EncryptKey.Length) As Byte
        Dim BytesNeeded As Integer

        BytesNeeded = EncryptKey.Length - 1

        For i As Integer = 0 To BytesNeeded
            Dim TestNumber As Integer = CInt(Int(Rnd() * 256))

            Dim Ascii As Byte = CByte(TestNumber)

            ByteArray(i) = CByte(Asc(EncryptKey.Substring(i, 1)) Xor Ascii)
        Next

        Dim RetString As String
        RetString = ""
        ' One output character per hex pair, so the result is half the input length.
        For i As Integer = 0 To ((Instring.Length / 2) - 1)
            RetString = RetString & Chr(ByteArray(i) Xor ChrToHex(Instring.Substring(i * 2, 2)))
        Next

        Return RetString

    End Function

    ''' <summary>
    ''' Maps the first eight hex digits of InStr to eight characters from 0-9 and A-Z, shifted by
    ''' the month and the year's last digit. Afterwards it limits repeats and removes I, 1, O and 0.
    ''' </summary>
    Private Function JumbleMaskMonth(ByVal InDate As Date, ByVal InStr As String) As String

        Dim MonthModifier As Integer
        Dim DoubleByte As Integer
        Dim Place As Integer

        ' Last digit of the year, 0..9, as in the Gen* seed.
        Dim YearModifier As Integer = CInt(InDate.Year.ToString("D4").Substring(3, 1))
        Dim RetStr As String = ""
        Dim TestByteStr
        Dim Count As Integer

        ' Reads positions 0..7 only, so InStr needs at least eight characters; the Gen* callers
        ' pass 8 or 12.
        For Place = 0 To 7

            ' Shuffles the hex digits 0..F onto 0..15. Any other character leaves DoubleByte at
            ' its value from the previous pass, or 0 on the first pass.
            If InStr.Substring(Place, 1) = "0" Then
                DoubleByte = 9
            ElseIf InStr.Substring(Place, 1) = "1" Then
                DoubleByte = 2
            ElseIf InStr.Substring(Place, 1) = "2" Then
                DoubleByte = 12
            ElseIf InStr.Substring(Place, 1) = "3" Then
                DoubleByte = 5
            ElseIf InStr.Substring(Place, 1) = "4" Then
                DoubleByte = 15
            ElseIf InStr.Substring(Place, 1) = "5" Then
                DoubleByte = 8
            ElseIf InStr.Substring(Place, 1) = "6" Then
                DoubleByte = 3
            ElseIf InStr.Substring(Place, 1) = "7" Then
                DoubleByte = 11
            ElseIf InStr.Substring(Place, 1) = "8" Then
                DoubleByte = 6
            ElseIf InStr.Substring(Place, 1) = "9" Then
                DoubleByte = 14
            ElseIf InStr.Substring(Place, 1) = "A" Then
                DoubleByte = 10
            ElseIf InStr.Substring(Place, 1) = "B" Then
                DoubleByte = 1
            ElseIf InStr.Substring(Place, 1) = "C" Then
                DoubleByte = 13
            ElseIf InStr.Substring(Place, 1) = "D" Then
                DoubleByte = 4
            ElseIf InStr.Substring(Place, 1) = "E" Then
                DoubleByte = 0
            ElseIf InStr.Substring(Place, 1) = "F" Then
                DoubleByte = 7
            End If

            ' A shuffle of 1..12, one value per month. The date does not change inside the loop,
            ' so every Place gets the same value.
            Select Case InDate.Month
                Case 1
                    MonthModifier = 9
                Case 2
                    MonthModifier = 6
                Case 3
                    MonthModifier = 11
                Case 4
                    MonthModifier = 8
                Case 5
                    MonthModifier = 1
                Case 6
                    MonthModifier = 10
                Case 7
                    MonthModifier = 3
                Case 8
                    MonthModifier = 12
                Case 9
                    MonthModifier = 5
                Case 10
                    MonthModifier = 2
                Case 11
                    MonthModifier = 7
                Case 12
                    MonthModifier = 4
            End Select

            ' Adding Place means the same hex digit at two positions usually gives different
            ' output characters.
            DoubleByte = DoubleByte + MonthModifier + YearModifier + Place
            ' The sum is never negative, so Mod 36 is 0..35 and DoubleByte becomes 48..83.
            DoubleByte = 48 + (DoubleByte Mod 36)

            ' Adding 7 skips the codes 58..64 between "9" and "A", so 0..35 maps onto "0".."9"
            ' then "A".."Z". Example: hex "A" (10) in March (11) 2024 (4) at Place 0 gives 25,
            ' then 73, then 80, which is "P".
            If DoubleByte >= 58 Then
                DoubleByte = DoubleByte + 7
            End If

            TestByteStr = Chr(DoubleByte)

            ' From the fourth character on, a candidate that already appears twice in the earlier
            ' output is replaced by Chr(74 - Place): "G" at Place 3 down to "C" at Place 7.
            If Place > 2 Then

                Count = 0
                For i As Integer = 0 To Place - 1

                    If RetStr.Substring(i, 1) = TestByteStr Then
                        Count = Count + 1
                    End If

                Next i

                If Count >= 2 Then
                    TestByteStr = Chr(74 - Place)
                End If

            End If

            ' "I" becomes "Z" at Place 0 down to "S" at Place 7.
            If TestByteStr = "I" Then
                TestByteStr = Chr(90 - Place)
            End If

            ' "1" becomes "9" at Place 0 down to "2" at Place 7.
            If TestByteStr = "1" Then
                TestByteStr = Chr(57 - Place)
            End If

            ' "O" becomes "N" at Place 0 down to "G" at Place 7.
            If TestByteStr = "O" Then
                TestByteStr = Chr(78 - Place)
            End If

            ' "0" becomes "2" at Place 0 up to "9" at Place 7. No replacement in these four checks
            ' produces a character tested after it, so the result never contains I, 1, O or 0.
            If TestByteStr = "0" Then
                TestByteStr = Chr(50 + Place)
            End If

            RetStr = RetStr & TestByteStr

        Next

        Return RetStr

    End Function

    ''' <summary>
    ''' Same pipeline as JumbleMaskMonth but with its own digit and month tables, and a day-of-month
    ''' value added to each position.
    ''' </summary>
    Private Function JumbleMaskDay(ByVal InDate As Date, ByVal InStr As String) As String

        Dim DayModifier As Integer
        Dim MonthModifier As Integer
        Dim DoubleByte As Integer
        Dim Place As Integer

        Dim YearModifier As Integer = CInt(InDate.Year.ToString("D4").Substring(3, 1))
        Dim RetStr As String = ""

        For Place = 0 To 7

            ' A different shuffle of 0..15 from the monthly and weekly tables, so the same
            ' encrypted seed jumbles differently in each variant.
            If InStr.Substring(Place, 1) = "0" Then
                DoubleByte = 7
            ElseIf InStr.Substring(Place, 1) = "1" Then
                DoubleByte = 8
            ElseIf InStr.Substring(Place, 1) = "2" Then
                DoubleByte = 6
            ElseIf InStr.Substring(Place, 1) = "3" Then
                DoubleByte = 9
            ElseIf InStr.Substring(Place, 1) = "4" Then
                DoubleByte = 5
            ElseIf InStr.Substring(Place, 1) = "5" Then
                DoubleByte = 10
            ElseIf InStr.Substring(Place, 1) = "6" Then
                DoubleByte = 4
            ElseIf InStr.Substring(Place, 1) = "7" Then
                DoubleByte = 11
            ElseIf InStr.Substring(Place, 1) = "8" Then
                DoubleByte = 3
            ElseIf InStr.Substring(Place, 1) = "9" Then
                DoubleByte = 12
            ElseIf InStr.Substring(Place, 1) = "A" Then
                DoubleByte = 2
            ElseIf InStr.Substring(Place, 1) = "B" Then
                DoubleByte = 13
            ElseIf InStr.Substring(Place, 1) = "C" Then
                DoubleByte = 1
            ElseIf InStr.Substring(Place, 1) = "D" Then
                DoubleByte = 14
            ElseIf InStr.Substring(Place, 1) = "E" Then
                DoubleByte = 0
            ElseIf InStr.Substring(Place, 1) = "F" Then
                DoubleByte = 15
            End If

            Select Case InDate.Month
                Case 1
                    MonthModifier = 6
                Case 2
                    MonthModifier = 5
                Case 3
                    MonthModifier = 7
                Case 4
                    MonthModifier = 4
                Case 5
                    MonthModifier = 8
                Case 6
                    MonthModifier = 3
                Case 7
                    MonthModifier = 9
                Case 8
                    MonthModifier = 2
                Case 9
                    MonthModifier = 10
                Case 10
                    MonthModifier = 1
                Case 11
                    MonthModifier = 12
                Case 12
                    MonthModifier = 11
            End Select

            ' Each day 1..31 gets a distinct value 1..31.
            Select Case InDate.Day
                Case 1
                    DayModifier = 16
                Case 2
                    DayModifier = 15
                Case 3
                    DayModifier = 17
                Case 4
                    DayModifier = 14
                Case 5
                    DayModifier = 18
                Case 6
                    DayModifier = 13
                Case 7
                    DayModifier = 19
                Case 8
                    DayModifier = 12
                Case 9
                    DayModifier = 20
                Case 10
                    DayModifier = 11
                Case 11
                    DayModifier = 21
                Case 12
                    DayModifier = 10
                Case 13
                    DayModifier = 22
                Case 14
                    DayModifier = 9
                Case 15
                    DayModifier = 23
                Case 16
                    DayModifier = 8
                Case 17
                    DayModifier = 24
                Case 18
                    DayModifier = 7
                Case 19
                    DayModifier = 25
                Case 20
                    DayModifier = 6
                Case 21
                    DayModifier = 26
                Case 22
                    DayModifier = 5
                Case 23
                    DayModifier = 27
                Case 24
                    DayModifier = 4
                Case 25
                    DayModifier = 28
                Case 26
                    DayModifier = 3
                Case 27
                    DayModifier = 29
                Case 28
                    DayModifier = 2
                Case 29
                    DayModifier = 30
                Case 30
                    DayModifier = 31
                Case 31
                    DayModifier = 1
            End Select

            ' The largest possible sum is 15 + 12 + 31 + 9 + 7 = 74, which Mod 36 folds back into
            ' 0..35. Example: hex "0" (7) on 1 January (6 + 16) 2024 (4) at Place 0 gives 33, then
            ' 81, then 88, which is "X".
            DoubleByte = DoubleByte + MonthModifier + DayModifier + YearModifier + Place
            DoubleByte = 48 + (DoubleByte Mod 36)

            If DoubleByte >= 58 Then
                DoubleByte = DoubleByte + 7
            End If

            ' Declared inside the loop, so it is fresh for each Place.
            Dim TestByteStr As Object = Chr(DoubleByte)

            If Place > 2 Then

                Dim Count As Integer = 0
                For i As Integer = 0 To Place - 1

                    ' Compares against the characters already built, which is why the check waits
                    ' until at least three exist.
                    If RetStr.Substring(i, 1) = TestByteStr Then
                        Count = Count + 1
                    End If

                Next i

                If Count >= 2 Then
                    TestByteStr = Chr(74 - Place)
                End If

            End If

            If TestByteStr = "I" Then
                TestByteStr = Chr(90 - Place)
            End If

            If TestByteStr = "1" Then
                TestByteStr = Chr(57 - Place)
            End If

            If TestByteStr = "O" Then
                TestByteStr = Chr(78 - Place)
            End If

            If TestByteStr = "0" Then
                TestByteStr = Chr(50 + Place)
            End If

            RetStr = RetStr & TestByteStr

        Next

        Return RetStr

    End Function

    ''' <summary>
    ''' Same pipeline as the other jumbles, but shifted by a month table and by a value taken from
    ''' the week of the year, so the code follows the week rather than the day.
    ''' </summary>
    Private Function JumbleMaskWeek(ByVal InDate As Date, ByVal InStr As String) As String

        Dim WeekModifier As Integer
        Dim DoubleByte As Integer
        Dim Place As Integer
        Dim YearModifier As Integer = CInt(InDate.Year.ToString("D4").Substring(3, 1))

        ' Takes the calendar, week rule and first day of week from an en-US culture object,
        ' instead of the current thread culture, for the week number below.
        Dim culture As CultureInfo = New CultureInfo("en-US")
        Dim myCal As Calendar = culture.Calendar
        Dim myCalWeekRule As CalendarWeekRule = culture.DateTimeFormat.CalendarWeekRule
        Dim myFirstDOW As DayOfWeek = culture.DateTimeFormat.FirstDayOfWeek
        Dim RetStr As String = ""

        Dim TestByteStr
        Dim Count As Integer

        For Place = 0 To 7

            ' Another shuffle of 0..15, distinct from the day and month tables.
            If InStr.Substring(Place, 1) = "0" Then
                DoubleByte = 8
            ElseIf InStr.Substring(Place, 1) = "1" Then
                DoubleByte = 7
            ElseIf InStr.Substring(Place, 1) = "2" Then
                DoubleByte = 9
            ElseIf InStr.Substring(Place, 1) = "3" Then
                DoubleByte = 6
            ElseIf InStr.Substring(Place, 1) = "4" Then
                DoubleByte = 10
            ElseIf InStr.Substring(Place, 1) = "5" Then
                DoubleByte = 5
            ElseIf InStr.Substring(Place, 1) = "6" Then
                DoubleByte = 11
            ElseIf InStr.Substring(Place, 1) = "7" Then
                DoubleByte = 4
            ElseIf InStr.Substring(Place, 1) = "8" Then
                DoubleByte = 12
            ElseIf InStr.Substring(Place, 1) = "9" Then
                DoubleByte = 3
            ElseIf InStr.Substring(Place, 1) = "A" Then
                DoubleByte = 13
            ElseIf InStr.Substring(Place, 1) = "B" Then
                DoubleByte = 2
            ElseIf InStr.Substring(Place, 1) = "C" Then
                DoubleByte = 14
            ElseIf InStr.Substring(Place, 1) = "D" Then
                DoubleByte = 1
            ElseIf InStr.Substring(Place, 1) = "E" Then
                DoubleByte = 15
            ElseIf InStr.Substring(Place, 1) = "F" Then
                DoubleByte = 0
            End If

            Select Case InDate.Month
                Case 1
                    WeekModifier = 9
                Case 2
                    WeekModifier = 11
                Case 3
                    WeekModifier = 5
                Case 4
                    WeekModifier = 7
                Case 5
                    WeekModifier = 3
                Case 6
                    WeekModifier = 1
                Case 7
                    WeekModifier = 4
                Case 8
                    WeekModifier = 2
                Case 9
                    WeekModifier = 8
                Case 10
                    WeekModifier = 6
                Case 11
                    WeekModifier = 12
                Case 12
                    WeekModifier = 10
            End Select

            ' Depends only on InDate, so it is the same on every pass of the loop.
            Dim WeekOfYear As Integer = myCal.GetWeekOfYear(InDate, myCalWeekRule, myFirstDOW)
            ' Mod 12 gives 0..11, so weeks twelve apart (for example weeks 2 and 14) share a
            ' value.
            WeekOfYear = WeekOfYear Mod 12
            Dim WeekAdditive As Integer

            ' Even values give 26..31 and odd values give 25 down to 20, so each of 0..11 gets a
            ' distinct additive in 20..31. Week 14 gives 2, so 27; week 15 gives 3, so 24. Both
            ' divisions are exact, so CInt does no rounding.
            If WeekOfYear Mod 2 = 0 Then
                WeekAdditive = CInt(26 + (WeekOfYear / 2))
            Else
                WeekAdditive = CInt(26 - ((WeekOfYear + 1) / 2))
            End If

            ' The largest sum is 15 + 12 + 31 + 9 + 7 = 74, which Mod 36 folds into 0..35.
            DoubleByte = DoubleByte + WeekModifier + WeekAdditive + YearModifier + Place
            DoubleByte = 48 + (DoubleByte Mod 36)

            If DoubleByte >= 58 Then
                DoubleByte = DoubleByte + 7
            End If

            TestByteStr = Chr(DoubleByte)

            If Place > 2 Then

                Count = 0
                For i As Integer = 0 To Place - 1

                    If RetStr.Substring(i, 1) = TestByteStr Then
                        Count = Count + 1
                    End If

                Next i

                If Count >= 2 Then
                    TestByteStr = Chr(74 - Place)
                End If

            End If

            If TestByteStr = "I" Then
                TestByteStr = Chr(90 - Place)
            End If

            If TestByteStr = "1" Then
                TestByteStr = Chr(57 - Place)
            End If

            If TestByteStr = "O" Then
                TestByteStr = Chr(78 - Place)
            End If

            If TestByteStr = "0" Then
                TestByteStr = Chr(50 + Place)
            End If

            RetStr = RetStr & TestByteStr

        Next

        Return RetStr

    End Function

    ''' <summary>
    ''' Writes a byte as two uppercase hex digits, high nibble first, keeping leading zeros: 60
    ''' gives "3C", 0 gives "00", 255 gives "FF".
    ''' </summary>
    Private Function HexToChr(ByVal InByte As Byte) As String

        Dim HexStr As String
        Dim ChrStr As String

        ' InByte / 16 is floating-point division, and Int floors it to the high nibble 0..15; 60 /
        ' 16 = 3.75 gives 3.
        Select Case Int(InByte / 16)
            Case 0, 1, 2, 3, 4, 5, 6, 7, 8, 9
                ChrStr = Int(InByte / 16).ToString()
            Case 10
                ChrStr = "A"
            Case 11
                ChrStr = "B"
            Case 12
                ChrStr = "C"
            Case 13
                ChrStr = "D"
            Case 14
                ChrStr = "E"
            Case 15
                ChrStr = "F"
        End Select

        ' Low nibble: 60 Mod 16 = 12, so "C".
        Select Case InByte Mod 16
            Case 0 To 9
                HexStr = (InByte Mod 16).ToString()
            Case 10
                HexStr = "A"
            Case 11
                HexStr = "B"
            Case 12
                HexStr = "C"
            Case 13
                HexStr = "D"
            Case 14
                HexStr = "E"
            Case 15
                HexStr = "F"
        End Select

        Return ChrStr & HexStr

    End Function

    ''' <summary>
    ''' Reads two uppercase hex characters back into a byte: "3C" gives 48 + 12 = 60. An
    ''' unrecognised first character leaves the high nibble at 0, and an unrecognised second adds
    ''' nothing. The largest result, "FF" = 240 + 15, fits a byte.
    ''' </summary>
    Private Function ChrToHex(ByVal InStr As String) As Byte

        Dim FirstChr As String = InStr.Substring(0, 1)
        Dim SecondChr As String = InStr.Substring(1, 1)

        Dim ReturnByte As Byte

        Select Case FirstChr
            Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9"
                ' CDbl turns the digit character into its value, which times 16 gives the high
                ' nibble's weight: "3" gives 48.
                ReturnByte = CByte(CDbl(InStr.Substring(0, 1)) * 16)
            Case "A"
                ReturnByte = 160
            Case "B"
                ReturnByte = 176
            Case "C"
                ReturnByte = 192
            Case "D"
                ReturnByte = 208
            Case "E"
                ReturnByte = 224
            Case "F"
                ReturnByte = 240
        End Select

        Select Case SecondChr
            Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9"
                ' Adds the low nibble's value to the high nibble already stored in ReturnByte.
                ReturnByte = CByte(ReturnByte + CDbl(InStr.Substring(1, 1)))
            Case "A"
                ReturnByte = CByte(ReturnByte + 10)
            Case "B"
                ReturnByte = CByte(ReturnByte + 11)
            Case "C"
                ReturnByte = CByte(ReturnByte + 12)
            Case "D"
                ReturnByte = CByte(ReturnByte + 13)
            Case "E"
                ReturnByte = CByte(ReturnByte + 14)
            Case "F"
                ReturnByte = CByte(ReturnByte + 15)
        End Select

        Return ReturnByte

    End Function

End Class
