Imports System.Text

''' <summary>
''' Converts bytes to and from the RFC 4648 Base32 text form through a bit buffer: Encode emits
''' five-bit alphabet indexes, and Decode rebuilds bytes from them.
''' </summary>
Public Class RFC4648

    Private Const Alphabet As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567"

    Public Shared Function Encode(Data As Byte()) As String

        Dim Result As StringBuilder = New StringBuilder
        Dim Buffer As Integer, Bits As Integer
        For Each Value As Byte In Data
            Buffer = (Buffer << 8) Or Value
            Bits += 8
            While Bits >= 5
                Bits -= 5
                Result.Append(Alphabet((Buffer >> Bits) And 31))
            End While
        Next
        ' Leftover bits are left-aligned into one last character, so the byte 0x66 gives "MY".
        If Bits > 0 Then Result.Append(Alphabet((Buffer << (5 - Bits)) And 31))
        ' Pads to a multiple of eight characters, so "MY" becomes "MY======".
        While Result.Length Mod 8 <> 0
            Result.Append("="c)
        End While

        Return Result.ToString
    End Function

    Public Shared Function Decode(Text As String) As Byte()

        Dim Result As List(Of Byte) = New List(Of Byte)
        Dim Buffer As Integer, Bits As Integer
        ' Only trailing padding is stripped. Lowercase or an inner "=" throws.
        For Each Character As Char In Text.TrimEnd("="c)
            Dim Index As Integer = Alphabet.IndexOf(Character)
            If Index < 0 Then Throw New FormatException("Not a Base32 character: " & Character)
            Buffer = (Buffer << 5) Or Index
            Bits += 5
            If Bits >= 8 Then
                Bits -= 8
                ' Leftover bits under eight at the end are dropped.
                Result.Add((Buffer >> Bits) And 255)
            End If
        Next

        Return Result.ToArray
    End Function

End Class
