Public Class GeneralConvert
	'	Преобразования между строками, числами и массивами байтов

	Public Shared Function Hex2Bytes(ByVal sHex As String) As Byte()
		' Переводит hex-строку в массив байтов; не hex вызывает исключение
		Return Convert.FromHexString(sHex)
	End Function

	Public Shared Function Bytes2Hex(ByVal baData() As Byte) As String
		' Переводит массив байтов в hex-строку (верхний регистр, без разделителей)
		Return Convert.ToHexString(baData)
	End Function

	Public Shared Function Bytes2String(ByVal baData() As Byte) As String
		' Переводит массив байтов в текст
		Return System.Text.Encoding.Default.GetString(baData)
	End Function

	Public Shared Function BytesCmp(ByVal baFirst() As Byte, ByVal baSecond() As Byte) As Boolean
		' Сравнивает два массива байтов
		Return baFirst.SequenceEqual(baSecond)
	End Function

	Public Shared Function BytesCat(ByVal baFirst() As Byte, ByVal baSecond() As Byte) As Byte()
		' Склеивает два массива байтов
		Return baFirst.Concat(baSecond).ToArray()
	End Function

	Public Shared Function Bytes2Int(ByVal baData() As Byte, Optional ByVal bBigEndian As Boolean = True) As Integer
		' Читает четыре байта как число: старший байт первым (True) или последним (False)
		Dim iValue As Integer = 0

		For [iS] As Integer = 0 To 3
			iValue = iValue Or (CInt(baData(If(bBigEndian, [iS], 3 - [iS]))) << ((3 - [iS]) * 8))
		Next [iS]

		Return iValue
	End Function

	Public Shared Function Int2Bytes(ByVal iValue As Integer) As Byte()
		' Переводит число в четыре байта, старший байт первым
		Dim baData(3) As Byte

		For [iS] As Integer = 0 To 3
			baData([iS]) = CByte((iValue >> ((3 - [iS]) * 8)) And &HFF)
		Next [iS]

		Return baData
	End Function

	Public Shared Function Byte2Bytes(ByVal bValue As Byte) As Byte()
		' Переводит байт в массив из одного байта
		Return New Byte() {bValue}
	End Function
End Class
