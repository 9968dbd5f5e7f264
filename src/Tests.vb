Imports Base32, NUnit.Framework, System.Security.Cryptography, System.Text

Public Class Tests

    <Test>
    Sub Encoder()
        ' Runs 101 times with a longer string and a higher code range each time, checking that
        ' each one survives an encode and decode round trip.
        For index As Integer = 0 To 100
            ' Index 0 draws 5 characters from codes 48-122; index 100 draws 105 from codes
            ' 148-222, which UTF-8 stores as two bytes each.
            Dim txt As String = CreateRandomPassword(index + 5, index + 48, index + 122)
            Dim base As String = RFC4648.Encode(Encoding.UTF8.GetBytes(txt))

            TestContext.WriteLine(txt & " : " & base)

            Dim decoded As Byte() = RFC4648.Decode(base)
            ' Comparing bytes rather than strings checks every byte, including the two-byte UTF-8
            ' sequences.
            Assert.IsTrue(decoded.SequenceEqual(Encoding.UTF8.GetBytes(txt)))
        Next
    End Sub

    <Test>
    Sub Vectors()
        ' Entries alternate plain text and its expected encoding, padded with = to eight
        ' characters; the empty pair checks that empty input gives empty output.
        Dim Pairs As String() = {"", "", "f", "MY======", "fo", "MZXQ====", "foo", "MZXW6===", "foob", "MZXW6YQ=", "fooba", "MZXW6YTB", "foobar", "MZXW6YTBOI======"}
        ' Step 2 visits each pair once, and each pair is checked in both directions.
        For index As Integer = 0 To Pairs.Length - 1 Step 2
            Assert.AreEqual(Pairs(index + 1), RFC4648.Encode(Encoding.UTF8.GetBytes(Pairs(index))))
            Assert.AreEqual(Pairs(index), Encoding.UTF8.GetString(RFC4648.Decode(Pairs(index + 1))))
        Next
    End Sub

    <Test>
    Sub InvalidCharacter()
        ' The digit 1 is outside the base32 alphabet of A to Z and 2 to 7, so decoding must fail
        ' with FormatException.
        Assert.Throws(Of FormatException)(Sub() RFC4648.Decode("MZ1W6==="))
    End Sub

    Public Function CreateRandomPassword(Len As Integer, Optional FromCharCode As UInteger = 51, Optional ToCharCode As UInteger = 126, Optional ExcludeChars As String = "<>") As String

        Dim Pass As StringBuilder = New StringBuilder
        Dim RandomIndex As Integer, Character As Char
        ' Characters found in ExcludeChars are dropped and drawn again, so the loop ends only once
        ' Len characters are kept; a Len of zero or less gives an empty string.
        While Pass.Length < Len
            ' With codes 48 to 122 the span is 74, so a draw of 37 gives code 85.
            RandomIndex = FromCharCode + GetRandomInteger(ToCharCode - FromCharCode)
            Character = ChrW(RandomIndex)
            If Not ExcludeChars.Contains(Character) Then
                Pass.Append(Character)
            End If
        End While

        Return Pass.ToString
    End Function

    Public Function GetRandomInteger(MaxValue As Integer) As Integer

        Dim RandomArray As Byte() = New Byte(3) {}
        ' A new provider is made and disposed on each call, so draws share no state.
        Dim RandomFactory As RNGCryptoServiceProvider = New RNGCryptoServiceProvider
        RandomFactory.GetBytes(RandomArray)
        RandomFactory.Dispose()
        ' The ratio lies between 0 and 1 and is rounded on return, so results span 0 to MaxValue
        ' inclusive and ToCharCode itself can be drawn.
        Return Math.Abs(BitConverter.ToInt32(RandomArray, 0)) / Int32.MaxValue * MaxValue
    End Function

End Class
