Public Class ByteArray
	'	Растущий буфер байтов

	Private oBuffer As New List(Of Byte)

	Public Sub Append(ByVal baData() As Byte)
		' Добавляет массив байтов в конец буфера
		oBuffer.AddRange(baData)
	End Sub

	Public Sub Append(ByVal bData As Byte)
		' Добавляет один байт в конец буфера
		oBuffer.Add(bData)
	End Sub

	Public Function ArrayGet() As Byte()
		' Возвращает все добавленные байты по порядку
		Return oBuffer.ToArray()
	End Function
End Class
