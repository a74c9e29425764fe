' Holds an ordered list of BER-TLV tag/value pairs in one shared array, and converts that list to
' and from its encoded byte form. MessagePut parses an encoded message into the list and replaces
' whatever the list held before. MessageGet writes the list back out as tag, length and value, in
' list order. Values are kept as raw bytes, so a constructed tag's nested content is never split
' further. The nested TAG class walks the same array as an enumerator and can delete the current
' pair while walking.
Option Explicit On

Public Class BER_TLV
       Implements System.Collections.ICollection, System.Collections.IEnumerable
	'	Класс предназначен для работы с ber-tlv объектами
	'	Весь формат ber-tlv является некоей обемткой над объектом TAG
	'	Данный класс позволяет работать с объектом TAG

	Private arrTAG(-1) As GenericTAG

	Private Class GenericTAG
		Friend TAG() As Byte
		Friend Data() As Byte
	End Class

	Public Function AppendTAG(ByVal sTAG() As Byte, ByVal sData() As Byte) As Boolean
		' Добавляет TAG к сообщению

           Try
               Dim oTag As New GenericTAG
               oTag.TAG = sTAG
               oTag.Data = sData

               ' Raising the upper bound to the old length adds exactly one slot at the end, which
               ' the next line fills.
               ReDim Preserve arrTAG(arrTAG.Length)
               arrTAG(UBound(arrTAG)) = oTag

               Return True
           Catch
               Return False
           End Try
	End Function

	Public Function AppendTAG(ByVal sTag As String, ByVal sData() As Byte) As Boolean
		' Добавляет TAG к сообщению

		Try
               Return AppendTAG(GeneralConvert.Hex2Bytes(sTag), sData)
		Catch
			Return False
		End Try
	End Function

	Public Function WriteTAG(ByVal sTAG As String, ByVal sData() As Byte) As Boolean
		' Меняет значение TAG, если TAG уже существует
		' Если TAG не существует, то создает его

		Try
               Return WriteTAG(GeneralConvert.Hex2Bytes(sTAG), sData)
		Catch
			Return False
		End Try
	End Function

       Public Function WriteTAG(ByVal sTAG() As Byte, ByVal sData() As Byte) As Boolean
           ' Меняет значение TAG, если TAG уже существует
           ' Если TAG не существует, то создает его

           Try
               ' Only the first pair with a matching tag is updated. Later duplicates keep their
               ' old data.
               For Each oTag As GenericTAG In arrTAG
                   If GeneralConvert.BytesCmp(oTag.TAG, sTAG) Then
                       oTag.Data = sData
                       Return True
                   End If
               Next

               Dim oTag2 As New GenericTAG
               oTag2.TAG = sTAG
               oTag2.Data = sData

               ReDim Preserve arrTAG(arrTAG.Length)
               arrTAG(UBound(arrTAG)) = oTag2

               Return True
           Catch
               Return False
           End Try
       End Function

       Public Function DeleteTag(ByVal index As Integer) As Boolean
           ' Удаляет Tag

           Try
               ' On an empty list UBound is -1, so every index is rejected here.
               If index < LBound(arrTAG) OrElse index > UBound(arrTAG) Then Return False

               Dim [iS] As Integer

               ' Moves each later item down by one slot over the deleted one, then the ReDim drops
               ' the now-duplicate last slot. With three items, deleting index 0 moves items 1 and
               ' 2 to 0 and 1, and the bound shrinks to 1.
               For [iS] = index + 1 To arrTAG.Length - 1
                   arrTAG([iS] - 1) = arrTAG([iS])
               Next [iS]

               ReDim Preserve arrTAG(arrTAG.Length - 2)

               Return True
           Catch
               Return False
           End Try
       End Function

       Public Function DeleteTags(ByVal Tag() As Byte) As Boolean
           ' Удаляет все Tag'и, имеющие заданный Tag
           Dim [iS] As Integer

           Try
               [iS] = 0
               ' The index is not advanced after a delete, because the next item has shifted into
               ' the same slot. Adjacent duplicates are all removed this way.
               Do While [iS] < arrTAG.Length
                   If GeneralConvert.BytesCmp(arrTAG([iS]).TAG, Tag) Then
                       DeleteTag([iS])
                   Else
                       [iS] += 1
                   End If
               Loop

               Return True
           Catch
               Return False
           End Try
       End Function

	Public Function ReadTAG_Hex(ByVal sTAG As String) As String
		' Читает значение TAG

		Dim baData() As Byte

		Try
			If Not ReadTAG(sTAG, baData) Then Return Nothing
               Return GeneralConvert.Bytes2Hex(baData)
		Catch
			Return Nothing
		End Try
	End Function

	Public Function ReadTAG_String(ByVal sTAG As String) As String
		' Читает значение TAG

           Dim baData() As Byte

           Try
               If Not ReadTAG(sTAG, baData) Then Return Nothing
               Return GeneralConvert.Bytes2String(baData)
           Catch
               Return Nothing
           End Try
       End Function

	Public Function ReadTAG_Integer(ByVal sTAG As String) As Integer
		' Читает значение TAG

		Dim baData() As Byte

		Try
			' Nothing converts to 0 here, so a missing tag reads the same as a stored zero.
			If Not ReadTAG(sTAG, baData) Then Return Nothing

			' Pads on the left with zero bytes up to four. For example, 01 2C becomes 00 00 01 2C
			' before conversion. Values longer than four bytes are not shortened.
			Do While baData.Length < 4
				baData = GeneralConvert.BytesCat(New Byte() {0}, baData)
			Loop

			Return GeneralConvert.Bytes2Int(baData, True)
		Catch
			Return Nothing
		End Try
	End Function

	Public Function ReadTAG_Bytes(ByVal sTAG As String) As Byte()
		' Читает значение TAG

           Dim baData() As Byte

           Try
               If Not ReadTAG(sTAG, baData) Then Return Nothing
               Return baData
           Catch
               Return Nothing
           End Try
       End Function

	Public Function ReadTAG(ByVal sTAG As String, ByRef sData() As Byte) As Boolean
		' Читает значение TAG

		Try
			Return ReadTAG(GeneralConvert.Hex2Bytes(sTAG), sData)
		Catch
			' In a Boolean function Nothing converts to False.
			Return Nothing
		End Try
	End Function

       Public Function ReadTAG(ByVal sTAG() As Byte, ByRef sData() As Byte) As Boolean
           ' Читает значение TAG
           Dim oTag As GenericTAG

           Try
               ' Cleared first so that a caller never keeps stale data when no tag matches.
               sData = Nothing
               For Each oTag In arrTAG
                   If GeneralConvert.BytesCmp(oTag.TAG, sTAG) Then
                       sData = oTag.Data
                       Return True
                   End If
               Next

               sData = Nothing
               Return False
           Catch
               Return Nothing
           End Try
       End Function

	Public Function MessagePut(ByVal sMessage As String) As Boolean
		' Записывает сообщение

		Try
			Return MessagePut(GeneralConvert.Hex2Bytes(sMessage))
		Catch
			Return False
		End Try
	End Function

       Public Function MessagePut(ByVal sMessage() As Byte) As Boolean
           ' Записывает сообщение
           Dim baTag() As Byte, baData() As Byte
           Dim iPos As Integer  ' позиция в сообщении
           Dim iLenLen As Integer ' количество байтов содержащих длину идущих следом за тегом
           Dim iLen As Integer ' длина даных следующих за тегом

           Try
               ' Empties the list, so a parsed message replaces the earlier content rather than
               ' being added to it.
               ReDim arrTAG(-1)

               While iPos < sMessage.Length
                   Dim iTagLen As Integer ' количество байтов тега, следующих за первым

                   ' Вычисляем количество байт, занимаегое тегом
                   If (sMessage(iPos) And &H1F) = &H1F Then
                       ' When the low five bits of the first byte are all set, more tag bytes
                       ' follow, and each following byte with its high bit set has another after
                       ' it. For 9F 02, the byte 02 has no high bit, so iTagLen stays 1 and the
                       ' tag is 9F 02.
                       iTagLen = 1
                       While (sMessage(iPos + iTagLen) And &H80) = &H80
                           If iPos + iTagLen = sMessage.Length Then Return False
                           iTagLen += 1
                       End While
                       ' baTag holds the first byte plus iTagLen more, which is iTagLen + 1 bytes
                       ' in all.
                       ReDim baTag(iTagLen)
                       Array.Copy(sMessage, iPos, baTag, 0, iTagLen + 1)
                       iPos += iTagLen + 1
                   Else
                       ' Single-byte tag, for example 5A.
                       ReDim baTag(0)
                       baTag(0) = sMessage(iPos)
                       iPos += 1
                   End If

                   ' Вычисляем длину
                   If (sMessage(iPos) And &H80) = &H80 Then
                       ' A set high bit marks the long form: the low seven bits give the count of
                       ' length bytes that follow. For example, 82 means the next two bytes hold
                       ' the length.
                       ReDim baData((sMessage(iPos) And &H7F) - 1)
                       Array.Copy(sMessage, iPos + 1, baData, 0, baData.Length)
                       ' iLenLen is set only for two or more length bytes. It is reset after use
                       ' so it does not carry over to the next pair.
                       If baData.Length > 1 Then iLenLen = baData.Length
                       iPos += 1 + baData.Length
                   Else
                       ' Short form: the byte itself is the length, from 0 to 127.
                       ReDim baData(0)
                       baData(0) = sMessage(iPos)
                       iPos += 1
                   End If

                   ' Pads the length bytes with zeros on the right to four bytes, which the shift
                   ' below relies on.
                   ReDim Preserve baData(3)
                   If iLenLen > 0 Then
                       iLen = GeneralConvert.Bytes2Int(baData)
                       ' The shift drops the right-hand padding. For example, 01 2C reads as
                       ' 012C0000, and shifting right by (4 - 2) * 8 = 16 bits gives 300.
                       ' The value is taken unsigned, so 80 00 gives 32768 and not a negative length.
                       iLen = CInt((iLen And &HFFFFFFFFL) >> ((4 - iLenLen) * 8))

                       iLenLen = 0
                   Else
                       ' The short-form byte sits first in the padded array and is read with the
                       ' False flag.
                       iLen = GeneralConvert.Bytes2Int(baData, False)
                   End If
                   ' A declared length past the end of the message is cut to the bytes that
                   ' remain. Ten declared with three remaining reads three.
                   iLen = Math.Min(iLen, sMessage.Length - iPos)

                   ' A length of 0 gives an upper bound of -1, which is an empty value array.
                   ReDim baData(iLen - 1)
                   Array.Copy(sMessage, iPos, baData, 0, iLen)
                   iPos += iLen

                   If Not AppendTAG(baTag, baData) Then Return False
               End While

               Return True
           Catch
               Return False
           End Try
       End Function

       Public Function MessageGet(ByRef sMessage As String) As Boolean
           ' Возвращает значение сообщения
           Dim baMessage() As Byte

           Try
               sMessage = Nothing

               If MessageGet(baMessage) Then
                   sMessage = GeneralConvert.Bytes2Hex(baMessage)
                   Return True
               Else
                   Return False
               End If
           Catch
               Return False
           End Try
       End Function

	Public Function MessageGet(ByRef sMessage() As Byte) As Boolean
		' Возвращает значение сообщения
		Dim oTag As GenericTAG
		Dim obaData As ByteArray

		Try
			sMessage = Nothing
			' An empty list yields False, with sMessage left as Nothing.
			If arrTAG.Length = 0 Then Return False

			obaData = New ByteArray

			For Each oTag In arrTAG
				obaData.Append(oTag.TAG)
				' Lengths up to 127 take one byte. From 128 up, the long form is used, so 128
				' encodes as 81 80.
				If oTag.Data.Length >= &H80 Then
					obaData.Append(Int2BerLength(oTag.Data.Length))
				Else
					obaData.Append(CByte(oTag.Data.Length))
				End If
				obaData.Append(oTag.Data)
			Next
			sMessage = obaData.ArrayGet

			Return True
		Catch
			Return False
		End Try
	End Function

	Public Function DebugMessage() As String
		' Создает отладочный лист
		Dim oTag As GenericTAG

		Try
			If arrTAG.Length = 0 Then Return ""

			For Each oTag In arrTAG
				DebugMessage = DebugMessage & GeneralConvert.Bytes2Hex(oTag.TAG) & "=" & GeneralConvert.Bytes2Hex(oTag.Data) & vbCrLf
			Next
		Catch
			Return ""
		End Try
	End Function

	Public Shared Function Int2BerLength(ByVal iLen As Integer) As Byte()
		' Перевод
		Dim iCnt As Integer = 0

		Try
			If iLen >= &H80 Then
				Dim baPData() As Byte = GeneralConvert.Int2Bytes(iLen)
				' Skips leading zero bytes of the four-byte integer but keeps at least one byte.
				While baPData.Length > 1 AndAlso baPData(iCnt) = 0
					iCnt += 1
				End While
				' For 300 the bytes are 00 00 01 2C, iCnt is 2, and the result is 82 01 2C: a
				' prefix giving two length bytes, then those bytes. MessagePut reads that back as
				' 300.
				Dim baData(4 - iCnt) As Byte
				baData(0) = CByte(&H80 Or (4 - iCnt))
				Array.Copy(baPData, iCnt, baData, 1, 4 - iCnt)
				Return baData
			Else
				' Short form: a single byte holding the length itself.
				Return GeneralConvert.Byte2Bytes(CByte(iLen))
			End If
		Catch
			Return Nothing
		End Try
	End Function

	Public Shared Function IsConstructed(ByVal Tag() As Byte) As Boolean
		' Конструируемый ли TAG
		Try
			If Tag Is Nothing OrElse Tag.Length = 0 Then Return False
			' Bit 0x20 of the first tag byte marks a constructed tag. 70 gives True and 5A gives
			' False.
			Return (Tag(0) And &H20) > 0
		Catch
			Return False
		End Try
	End Function

	''' <summary>
	''' Enumerator over a BER_TLV's pairs. It reads the owner's private array directly, so it sees
	''' changes made while walking.
	''' </summary>
	Public Class TAG
		Implements System.Collections.IEnumerator

           ''' <summary>
           ''' -1 means positioned before the first item, so Current fails until MoveNext has been
           ''' called.
           ''' </summary>
           Private iIndex As Integer = -1
           Private BaseBER As BER_TLV
		Public TagBytes() As Byte
		Public Data() As Byte

		Public Sub New(ByVal oBer As BER_TLV)
			BaseBER = oBer
		End Sub

		Private Sub Reset() Implements System.Collections.IEnumerator.Reset
			iIndex = -1
		End Sub

		Public Overridable ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
			Get
				If iIndex < 0 OrElse iIndex > UBound(BaseBER.arrTAG) Then
					Throw New InvalidOperationException
				End If
				' Copies the current pair into the public fields and returns this same object.
				' Each step therefore overwrites what the previous Current returned.
				TagBytes = BaseBER.arrTAG(iIndex).TAG
				Data = BaseBER.arrTAG(iIndex).Data

				Return Me
			End Get
		End Property

		Private Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
			' Stops at the current upper bound, so items added during the walk are reached and
			' removed ones are not.
			If iIndex >= UBound(BaseBER.arrTAG) Then Return False
			iIndex += 1
			Return True
		End Function

		Public Function IsConstructed() As Boolean
			Return BER_TLV.IsConstructed(TagBytes)
		End Function

		Public Function Remove() As Boolean
               If BaseBER.DeleteTag(iIndex) Then
                   ' Steps back one place so that the next MoveNext lands on the item that shifted
                   ' into the deleted slot.
                   iIndex -= 1

                   Return True
               Else
                   Return False
               End If
           End Function
	End Class

       Private Sub ICollection_CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
           For [iS] As Integer = 0 To arrTAG.Length - 1
               ' Copies each tag as a TAG item, as the enumerator gives it, starting at index in
               ' the target array.
               Dim oTag As New TAG(Me)
               oTag.TagBytes = arrTAG([iS]).TAG
               oTag.Data = arrTAG([iS]).Data
               array(index + [iS]) = oTag
           Next [iS]
       End Sub

       Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
           Get
               Return arrTAG.Length
           End Get
       End Property

       Private ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
           Get
               Return False
           End Get
       End Property

       Private ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
           Get
               Return Me
           End Get
       End Property

       Public Overridable Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
           ' Each call returns a fresh enumerator with its own position.
           Return New TAG(Me)
       End Function
   End Class
