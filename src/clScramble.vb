''' <summary>
''' Encodes and decodes strings by shifting each character's index in CodeString by a random offset
''' plus the character's position, modulo CodeString's length. Scramble stores the offset as a
''' leading character and adds one filler after the fourth encoded character, so its output is two
''' characters longer; DeScramble undoes both. Each returns an empty string for short input or a
''' character outside CodeString.
''' </summary>
Public Class clScramble
	Private Const CodeString = "Xbc6efghijklAnopB1stuvwGyz0r2L45d78O_mqCDUFxHIJK3MN9PQRSTEVWaYZ"
	Public Function Scramble(ByVal s As String) As String
		If s.Length < 6 Then Return ""
		' generate a random position in CodeString
		Dim pos As Integer = Int(CodeString.Length * Rnd())
		Dim d As String = CodeString.Chars(pos)

		' Example: with pos 5, the character at index 10 in position 2 becomes the character at
		' index 17.
		For i = 0 To 3
			Dim cd As Integer = CodeString.IndexOf(s.Chars(i))
			If cd = -1 Then Return ""
			Dim newcd As Integer = cd + pos + i
			newcd = newcd Mod (CodeString.Length)
			d = d + CodeString.Chars(newcd)
		Next

		' the second random character is only filler
		Dim filler As Integer = Int(CodeString.Length * Rnd())
		d = d + CodeString.Chars(filler)
		For i = 4 To s.Length - 1
			Dim cd As Integer = CodeString.IndexOf(s.Chars(i))
			If cd = -1 Then Return ""
			Dim newcd As Integer = cd + pos + i
			newcd = newcd Mod CodeString.Length
			d = d + CodeString.Chars(newcd)
		Next
		Return d
	End Function

	Public Function DeScramble(ByVal s As String) As String
		If s.Length < 8 Then Return ""
		' the pos variable is stored in the first character
		Dim pos As Integer = CodeString.IndexOf(s.Chars(0))
		If pos = -1 Then Return ""
		Dim d As String = ""
		Dim i As Integer
		For i = 0 To 3
			Dim cd As Integer = CodeString.IndexOf(s.Chars(i + 1))
			If cd = -1 Then Return ""
			Dim newcd As Integer = cd - pos - i
			newcd = newcd Mod CodeString.Length
			' VB's Mod keeps the sign of the left operand, so a negative remainder is wrapped back
			' into range here.
			If newcd < 0 Then newcd = newcd + CodeString.Length
			d = d + CodeString.Chars(newcd)
		Next

		For i = 4 To s.Length - 3
			' The i + 2 skips the offset character and the filler at index 5.
			Dim cd As Integer = CodeString.IndexOf(s.Chars(i + 2))
			If cd = -1 Then Return ""
			Dim newcd As Integer = cd - pos - i
			newcd = newcd Mod CodeString.Length
			If newcd < 0 Then newcd = newcd + CodeString.Length
			d = d + CodeString.Chars(newcd)
		Next
		Return d
	End Function

End Class
