''' <summary>
''' Tests for the BER_TLV class, covering several areas: parsing a message from hex or bytes,
''' writing it back, appending and replacing tags, reading values in each form, deleting, debug
''' output, enumeration, and refusal of bad input. Parsed and Written assert that their step
''' succeeded, so a test fails where parsing or writing broke rather than at a later comparison. The
''' long-form lengths in sSample are expected to survive a full parse-and-write round trip
''' unchanged.
''' </summary>
Public Class BER_TLVTests
	'	Проверки задач класса BER_TLV

	' One-byte and multi-byte tags, short lengths and the long forms 81 C8 (200) and 82 01 2C (300).
	Private Shared ReadOnly sSample As String = "5A021234" & "9F0203000100" & "DF810101AA" &
		"7081C8" & StrDup(400, "A") & "8F82012C" & StrDup(600, "B")

	''' <summary>
	''' Asserts here so that a failed parse stops the test at this point instead of showing up as
	''' Nothing in later reads.
	''' </summary>
	Private Shared Function Parsed(ByVal sMessage As String) As BER_TLV
		' Разбирает сообщение для проверки
		Dim oBer As New BER_TLV
		Assert.True(oBer.MessagePut(sMessage))
		Return oBer
	End Function

	''' <summary>
	''' Asserts that MessageGet succeeded before the exact hex comparison.
	''' </summary>
	Private Shared Function Written(ByVal oBer As BER_TLV) As String
		' Собирает сообщение в hex
		Dim sMessage As String = Nothing
		Assert.True(oBer.MessageGet(sMessage))
		Return sMessage
	End Function

	<Fact>
	Public Sub MessagePutReadsTagsAndLengths()
		Dim oBer As BER_TLV = Parsed(sSample)

		' The five tags are 5A, 9F02, DF8101, 70 and 8F.
		Assert.Equal(5, oBer.Count)
		Assert.Equal("1234", oBer.ReadTAG_Hex("5A"))
		Assert.Equal("000100", oBer.ReadTAG_Hex("9F02"))
		Assert.Equal("AA", oBer.ReadTAG_Hex("DF8101"))
		' For tag 70, the length 81 C8 means one length byte follows, and C8 is 200, which matches
		' the 400 hex digits of value.
		Assert.Equal(200, oBer.ReadTAG_Bytes("70").Length)
		Assert.Equal(300, oBer.ReadTAG_Bytes("8F").Length)
		' A long-form length whose first byte has its high bit set: 82 80 00 is 32768.
		Assert.Equal(32768, Parsed("5A828000" & StrDup(65536, "0")).ReadTAG_Bytes("5A").Length)

		' The same object is reused, so the second MessagePut is expected to replace the earlier
		' five tags, leaving a count of 1.
		Assert.True(oBer.MessagePut(New Byte() {&H9F, &H2, 1, &H42}))
		Assert.Equal(1, oBer.Count)
		Assert.Equal(New Byte() {&H42}, oBer.ReadTAG_Bytes("9F02"))
	End Sub

	<Fact>
	Public Sub MessageGetWritesTheMessageBack()
		' The exact match also requires each length to be written back in the form it was read in.
		Assert.Equal(sSample, Written(Parsed(sSample)))

		Dim baMessage() As Byte = Nothing
		Assert.True(Parsed("5A0112").MessageGet(baMessage))
		Assert.Equal(New Byte() {&H5A, 1, &H12}, baMessage)
	End Sub

	<Fact>
	Public Sub AppendTagKeepsDuplicates()
		Dim oBer As New BER_TLV

		Assert.True(oBer.AppendTAG("5A", New Byte() {1}))
		Assert.True(oBer.AppendTAG(New Byte() {&H5A}, New Byte() {2}))
		' AppendTAG is expected never to merge, so both 5A tags stay, in the order they were
		' added.
		Assert.Equal("5A01015A0102", Written(oBer))
	End Sub

	<Fact>
	Public Sub WriteTagReplacesFirstMatchOrAppends()
		Dim oBer As BER_TLV = Parsed("5A01015A0102")

		' Only the first 5A gets the new value; 9F02 is absent, so it is appended at the end.
		Assert.True(oBer.WriteTAG("5A", New Byte() {9}))
		Assert.True(oBer.WriteTAG(New Byte() {&H9F, &H2}, New Byte() {7}))
		Assert.Equal("5A01095A01029F020107", Written(oBer))
	End Sub

	<Fact>
	Public Sub ReadTagGivesTheValueInEachForm()
		Dim oBer As BER_TLV = Parsed("5F2003414243" & "9F0202012C")
		Dim baData() As Byte = Nothing

		Assert.True(oBer.ReadTAG("9F02", baData))
		Assert.Equal(New Byte() {1, &H2C}, baData)
		Assert.Equal(New Byte() {1, &H2C}, oBer.ReadTAG_Bytes("9F02"))
		Assert.Equal("012C", oBer.ReadTAG_Hex("9F02"))
		' The bytes 01 2C give 1 × 256 + 44 = 300.
		Assert.Equal(300, oBer.ReadTAG_Integer("9F02"))
		Assert.Equal("ABC", oBer.ReadTAG_String("5F20"))

		' For a missing tag, the output argument is cleared to Nothing and the integer form gives
		' 0.
		Assert.False(oBer.ReadTAG("5A", baData))
		Assert.Null(baData)
		Assert.Null(oBer.ReadTAG_Bytes("5A"))
		Assert.Null(oBer.ReadTAG_Hex("5A"))
		Assert.Null(oBer.ReadTAG_String("5A"))
		Assert.Equal(0, oBer.ReadTAG_Integer("5A"))
	End Sub

	<Fact>
	Public Sub DeleteTagAndDeleteTags()
		Dim oBer As BER_TLV = Parsed("5A0101" & "9F020102" & "5A0103" & "5A0104" & "8F0105")

		' Indexes start at zero, so index 1 removes 9F02.
		Assert.True(oBer.DeleteTag(1))
		Assert.Equal("5A01015A01035A01048F0105", Written(oBer))
		' Every 5A is removed, not just the first one.
		Assert.True(oBer.DeleteTags(New Byte() {&H5A}))
		Assert.Equal("8F0105", Written(oBer))
	End Sub

	<Fact>
	Public Sub DebugMessageListsOneLinePerTag()
		Assert.Equal("5A=12" & vbCrLf & "9F02=0001" & vbCrLf, Parsed("5A0112" & "9F02020001").DebugMessage())
		Assert.Equal("", New BER_TLV().DebugMessage())
	End Sub

	<Fact>
	Public Sub ForEachWalksAndRemovesTags()
		Dim oBer As BER_TLV = Parsed("6F0101" & "5A0102" & "5A0103" & "9F020104")
		Dim sSeen As String = ""

		For Each oTag As BER_TLV.TAG In oBer
			' Only 6F has the 20 bit set in its first byte, so only it is marked c.
			sSeen &= GeneralConvert.Bytes2Hex(oTag.TagBytes) & "=" & GeneralConvert.Bytes2Hex(oTag.Data) & If(oTag.IsConstructed(), "c", "") & " "
			' Removing inside For Each must not skip the next tag, which is why both 5A tags
			' appear in sSeen.
			If oTag.TagBytes(0) = &H5A Then Assert.True(oTag.Remove())
		Next

		Assert.Equal("6F=01c 5A=02 5A=03 9F02=04 ", sSeen)
		Assert.Equal(2, oBer.Count)
		Assert.Equal("6F01019F020104", Written(oBer))

		Dim oItems(2) As Object
		' Copying from index 1 leaves slot 0 empty and fills slots 1 and 2 with the two remaining
		' tags.
		CType(oBer, ICollection).CopyTo(oItems, 1)
		Assert.Null(oItems(0))
		Assert.NotNull(oItems(1))
		Assert.NotNull(oItems(2))
	End Sub

	<Fact>
	Public Sub IsConstructedReadsBitSix()
		Assert.True(BER_TLV.IsConstructed(New Byte() {&H6F}))
		Assert.True(BER_TLV.IsConstructed(New Byte() {&H70}))
		Assert.False(BER_TLV.IsConstructed(New Byte() {&H5A}))
		Assert.False(BER_TLV.IsConstructed(New Byte() {}))
	End Sub

	<Fact>
	Public Sub BadInputIsRefused()
		Dim oBer As New BER_TLV
		Dim baData() As Byte = Nothing

		' Text that is not hex.
		Assert.False(oBer.MessagePut("5Z0112"))
		Assert.False(oBer.AppendTAG("XY", New Byte() {1}))
		Assert.False(oBer.WriteTAG("XY", New Byte() {1}))
		Assert.False(oBer.ReadTAG("XY", baData))

		' A message cut off inside a tag, or before its length.
		Assert.False(oBer.MessagePut("9F"))
		' DF81 stops inside the tag, because the 81 byte has its high bit set and so signals that
		' another tag byte follows.
		Assert.False(oBer.MessagePut("DF81"))
		' A second tag with no length makes the whole parse fail, even though the first tag is
		' complete.
		Assert.False(oBer.MessagePut("5A0112" & "9F02"))

		' A length that runs past the end is cut to the bytes that remain.
		Assert.Equal("12", Parsed("5A0512").ReadTAG_Hex("5A"))
	End Sub

	<Fact>
	Public Sub EmptyAndOutOfRangeAreRefused()
		Dim oBer As New BER_TLV
		Dim sMessage As String = "x"
		Dim baMessage() As Byte = New Byte() {1}

		' An empty object refuses MessageGet and clears both preset outputs.
		Assert.False(oBer.MessageGet(sMessage))
		Assert.Null(sMessage)
		Assert.False(oBer.MessageGet(baMessage))
		Assert.Null(baMessage)

		oBer = Parsed("5A0112")
		' With only one tag, both -1 and 1 are outside the valid index range, so the count is
		' unchanged.
		Assert.False(oBer.DeleteTag(-1))
		Assert.False(oBer.DeleteTag(1))
		Assert.Equal(1, oBer.Count)

		' A negative length has no encoding, so Int2BerLength returns Nothing.
		Assert.Null(BER_TLV.Int2BerLength(-1))
	End Sub
End Class
