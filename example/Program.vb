Module Program
	'	Пример: читает BER-TLV сообщение из первого аргумента и выводит его теги

	Function Main(ByVal sArgs() As String) As Integer
		' Точка входа
		Dim oBer As New BER_TLV
		Dim sMessage As String = Nothing

		If sArgs.Length = 0 OrElse Not oBer.MessagePut(sArgs(0)) Then
			Console.WriteLine("The message could not be read.")
			Return 1
		End If

		Console.Write(oBer.DebugMessage())
		For Each oTag As BER_TLV.TAG In oBer
			Console.WriteLine(GeneralConvert.Bytes2Hex(oTag.TagBytes) & If(oTag.IsConstructed(), " constructed", " primitive"))
		Next
		oBer.MessageGet(sMessage)
		Console.WriteLine(sMessage)

		Return 0
	End Function
End Module
