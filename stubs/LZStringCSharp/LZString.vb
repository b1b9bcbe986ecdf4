' Stand-in for the LZStringCSharp library, which NuGet does not serve: a decompressor for
' LZ-String's Base64 form, the one call that postengine makes (its payload argument).
Public Class LZString

    Private Const KeyStrBase64 As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+/="

    Public Shared Function DecompressFromBase64(input As String) As String
        If String.IsNullOrEmpty(input) Then Return ""

        ' Each character carries six bits, read highest first; a value of n bits is built lowest bit first.
        Dim index As Integer = 0
        Dim value As Integer = KeyStrBase64.IndexOf(input(0))
        Dim position As Integer = 32
        Dim readBits = Function(n As Integer) As Integer
                           Dim bits As Integer = 0
                           For power As Integer = 0 To n - 1
                               If (value And position) <> 0 Then bits = bits Or (1 << power)
                               position >>= 1
                               If position = 0 Then
                                   position = 32
                                   index += 1
                                   value = If(index < input.Length, KeyStrBase64.IndexOf(input(index)), 0)
                               End If
                           Next
                           Return bits
                       End Function

        ' Codes 0 and 1 bring a new 8 or 16 bit character, 2 ends the data; 0 to 2 hold no entry.
        Dim dictionary As New List(Of String) From {"", "", ""}
        Dim numBits As Integer = 3
        Dim enlargeIn As Integer = 4
        Dim w As String
        Select Case readBits(2)
            Case 0 : w = ChrW(readBits(8))
            Case 1 : w = ChrW(readBits(16))
            Case Else : Return ""
        End Select
        dictionary.Add(w)
        Dim result As New Text.StringBuilder(w)

        Do
            If index >= input.Length Then Return ""
            Dim code As Integer = readBits(numBits)
            Select Case code
                Case 0, 1
                    dictionary.Add(ChrW(readBits(If(code = 0, 8, 16))))
                    code = dictionary.Count - 1
                    enlargeIn -= 1
                Case 2
                    Return result.ToString()
            End Select
            If enlargeIn = 0 Then enlargeIn = 1 << numBits : numBits += 1

            Dim entry As String
            If code < dictionary.Count Then
                entry = dictionary(code)
            ElseIf code = dictionary.Count Then
                entry = w & w(0)
            Else
                Return Nothing
            End If
            result.Append(entry)
            dictionary.Add(w & entry(0))
            enlargeIn -= 1
            w = entry
            If enlargeIn = 0 Then enlargeIn = 1 << numBits : numBits += 1
        Loop
    End Function

End Class
