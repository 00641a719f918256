' Defines its own SqlDbType with explicit values that mix hex and decimal and are listed out of
' numeric order; for example, Date is &H1F, which is 31. Its name matches System.Data.SqlDbType,
' so code that imports both must qualify it.
Namespace Enums
	Public Enum SqlDbType
		BigInt = 0
		Binary = 1
		Bit = 2
		[Char] = 3
		[Date] = &H1F
		DateTime = 4
		DateTime2 = &H21
		DateTimeOffset = &H22
		[Decimal] = 5
		Float = 6
		Image = 7
		Int = 8
		Money = 9
		NChar = 10
		NText = 11
		NVarChar = 12
		Real = 13
		SmallDateTime = 15
		SmallInt = 16
		SmallMoney = 17
		Structured = &H1E
		Table = &H23
		Text = &H12
		Time = &H20
		Timestamp = &H13
		TinyInt = &H14
		Udt = &H1D
		UniqueIdentifier = 14
		VarBinary = &H15
		VarChar = &H16
		[Variant] = &H17
		Xml = &H19
	End Enum
End Namespace
