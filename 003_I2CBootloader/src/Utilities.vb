Option Strict Off
Option Explicit On

Module Utilities

	''' <summary>
	''' Turns a record's hex text into bytes, two hex characters a byte. Empty text gives an empty
	''' array.
	''' </summary>
	Function HexToBytes(ByVal HexText As String) As Byte()
		Dim i As Integer
		Dim Bytes(Len(HexText) \ 2 - 1) As Byte
		For i = 0 To UBound(Bytes)
			Bytes(i) = CByte("&H" & Mid(HexText, 2 * i + 1, 2))
		Next i
		HexToBytes = Bytes
	End Function

End Module
