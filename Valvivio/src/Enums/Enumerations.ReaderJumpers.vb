' Enumerates card reader formats as explicit Integer values, each tagged with a key in
' My.Resources.EnumResource. Every literal uses only the digits 0 and 1, but Visual Basic reads
' them as decimal, so 10 is ten and 100000 is one hundred thousand. Members are not declared in
' numeric order, so a member's place in the list says nothing about its value. Every value is
' distinct, so converting a value back to its name is unambiguous.
Namespace Enums
	''' <summary>
	''' Any Integer can be cast to ReaderJumpers. One that matches no member, such as 2, keeps its
	''' number but has no name, and Enum.IsDefined returns False for it.
	''' </summary>
	Public Enum ReaderJumpers

		''' <summary>
		''' Valvivio36Bit = 0 is the value an unset ReaderJumpers field holds.
		''' </summary>
		<LocalizedDescription("Valvivio36Bit", GetType(My.Resources.EnumResource))>
		Valvivio36Bit = 0

		''' <summary>
		''' The values from 100000 upward are six digits long, and FIPSTWIC at 100000 is the
		''' smallest of them.
		''' </summary>
		<LocalizedDescription("FIPSTWIC", GetType(My.Resources.EnumResource))>
		FIPSTWIC = 100000

		<LocalizedDescription("HIDCorporate1000", GetType(My.Resources.EnumResource))>
		HIDCorporate1000 = 100001

		<LocalizedDescription("MIFARE32Bit", GetType(My.Resources.EnumResource))>
		MIFARE32Bit = 100010

		<LocalizedDescription("MIFAREReverse", GetType(My.Resources.EnumResource))>
		MIFAREReverse = 100011

		<LocalizedDescription("MIFARE40Bit", GetType(My.Resources.EnumResource))>
		MIFARE40Bit = 100100

		''' <summary>
		''' PassThrough (111111) is declared before PassThroughFLDrop (111110), so declaration order
		''' and numeric order disagree here.
		''' </summary>
		<LocalizedDescription("PassThrough", GetType(My.Resources.EnumResource))>
		PassThrough = 111111

		<LocalizedDescription("PassThroughFLDrop", GetType(My.Resources.EnumResource))>
		PassThroughFLDrop = 111110

		''' <summary>
		''' University1000 at 100110 sits above MIFAREReverse40Bit at 100101 in the list, another
		''' place where the order is not numeric.
		''' </summary>
		<LocalizedDescription("University1000", GetType(My.Resources.EnumResource))>
		University1000 = 100110

		<LocalizedDescription("MIFAREReverse40Bit", GetType(My.Resources.EnumResource))>
		MIFAREReverse40Bit = 100101

		<LocalizedDescription("MLFIndala", GetType(My.Resources.EnumResource))>
		MLFIndala = 100111

		<LocalizedDescription("FIPSTWICValvivio", GetType(My.Resources.EnumResource))>
		FIPSTWICValvivio = 101001

		<LocalizedDescription("FIPSTWICValvivioMIFARECSN", GetType(My.Resources.EnumResource))>
		FIPSTWICValvivioMIFARECSN = 101010

		''' <summary>
		''' StandardValvivio starts the shorter values, which run up to Diagnostic at 11111. Further
		''' down they are interleaved with six-digit members.
		''' </summary>
		<LocalizedDescription("StandardValvivio", GetType(My.Resources.EnumResource))>
		StandardValvivio = 1

		<LocalizedDescription("NorthernStandardValvivio", GetType(My.Resources.EnumResource))>
		NorthernStandardValvivio = 10

		<LocalizedDescription("CorbyValvivio", GetType(My.Resources.EnumResource))>
		CorbyValvivio = 11

		<LocalizedDescription("KantechValvivio", GetType(My.Resources.EnumResource))>
		KantechValvivio = 100

		<LocalizedDescription("DSXValvivio", GetType(My.Resources.EnumResource))>
		DSXValvivio = 101

		<LocalizedDescription("InterconValvivio", GetType(My.Resources.EnumResource))>
		InterconValvivio = 110

		<LocalizedDescription("ChubbValvivio", GetType(My.Resources.EnumResource))>
		ChubbValvivio = 111

		''' <summary>
		''' ValvivioZerobatch holds the decimal number 1000; the four-digit values here run from
		''' 1000 to 1111.
		''' </summary>
		<LocalizedDescription("ValvivioZerobatch", GetType(My.Resources.EnumResource))>
		ValvivioZerobatch = 1000

		<LocalizedDescription("StandardZeroBatchValvivio", GetType(My.Resources.EnumResource))>
		StandardZeroBatchValvivio = 1001

		<LocalizedDescription("NorthernZeroBatchValvivio", GetType(My.Resources.EnumResource))>
		NorthernZeroBatchValvivio = 1010

		<LocalizedDescription("CorbyZeroBatchValvivio", GetType(My.Resources.EnumResource))>
		CorbyZeroBatchValvivio = 1011

		<LocalizedDescription("CasiRusco", GetType(My.Resources.EnumResource))>
		CasiRusco = 1100

		<LocalizedDescription("H10302Valvivio", GetType(My.Resources.EnumResource))>
		H10302Valvivio = 1101

		<LocalizedDescription("ValvivioEngland", GetType(My.Resources.EnumResource))>
		ValvivioEngland = 1110

		<LocalizedDescription("HIDValvivio", GetType(My.Resources.EnumResource))>
		HIDValvivio = 1111

		''' <summary>
		''' HIDComputrolValvivio at 10000 opens the five-digit values, which end at Diagnostic
		''' (11111).
		''' </summary>
		<LocalizedDescription("HIDComputrolValvivio", GetType(My.Resources.EnumResource))>
		HIDComputrolValvivio = 10000

		<LocalizedDescription("StandardValvivioAlternate", GetType(My.Resources.EnumResource))>
		StandardValvivioAlternate = 10001

		<LocalizedDescription("LegChubbValvivio", GetType(My.Resources.EnumResource))>
		LegChubbValvivio = 10010

		<LocalizedDescription("HoneywellValvivio", GetType(My.Resources.EnumResource))>
		HoneywellValvivio = 10011

		''' <summary>
		''' The resource key here is Unassigned20, not the member name, so for this member the key
		''' cannot be taken from ToString.
		''' </summary>
		<LocalizedDescription("Unassigned20", GetType(My.Resources.EnumResource))>
		Unassigned = 10100

		<LocalizedDescription("UnassignedCheck", GetType(My.Resources.EnumResource))>
		UnassignedCheck = 10101

		<LocalizedDescription("ITI26BitValviVio", GetType(My.Resources.EnumResource))>
		ITI26BitValviVio = 10110

		''' <summary>
		''' H10304Valvivio36Bit (101011) and H10302Corp (101000) are listed among the smaller values
		''' but belong to the six-digit range.
		''' </summary>
		<LocalizedDescription("H10304Valvivio36Bit", GetType(My.Resources.EnumResource))>
		H10304Valvivio36Bit = 101011

		<LocalizedDescription("H10302Corp", GetType(My.Resources.EnumResource))>
		H10302Corp = 101000

		''' <summary>
		''' StandardValvivio37Bit (10111) follows two six-digit members in the list but continues
		''' the five-digit sequence after ITI26BitValviVio (10110).
		''' </summary>
		<LocalizedDescription("StandardValvivio37Bit", GetType(My.Resources.EnumResource))>
		StandardValvivio37Bit = 10111

		<LocalizedDescription("KantechIOProxValvivio", GetType(My.Resources.EnumResource))>
		KantechIOProxValvivio = 11000

		<LocalizedDescription("CardKeyValvivio", GetType(My.Resources.EnumResource))>
		CardKeyValvivio = 11001

		<LocalizedDescription("Valvivio26BitNoParityCheck", GetType(My.Resources.EnumResource))>
		Valvivio26BitNoParityCheck = 11010

		<LocalizedDescription("Modern26BitValvivio", GetType(My.Resources.EnumResource))>
		Modern26BitValvivio = 11011

		<LocalizedDescription("InterconValvivioStandard", GetType(My.Resources.EnumResource))>
		InterconValvivioStandard = 11100

		<LocalizedDescription("IndalaValvivio", GetType(My.Resources.EnumResource))>
		IndalaValvivio = 11101

		<LocalizedDescription("CardBetween2640", GetType(My.Resources.EnumResource))>
		CardBetween2640 = 11110

		<LocalizedDescription("Diagnostic", GetType(My.Resources.EnumResource))>
		Diagnostic = 11111

		''' <summary>
		''' HIDCorporate100048 (101100) continues the six-digit values after H10304Valvivio36Bit
		''' (101011).
		''' </summary>
		<LocalizedDescription("HIDCorporate100048", GetType(My.Resources.EnumResource))>
		HIDCorporate100048 = 101100

		<LocalizedDescription("H10302Corp3548", GetType(My.Resources.EnumResource))>
		H10302Corp3548 = 101101

		<LocalizedDescription("H10302Corp3548Standard26", GetType(My.Resources.EnumResource))>
		H10302Corp3548Standard26 = 101110

		''' <summary>
		''' SymelorIntegrated17Byte (111101) is declared last but is not the largest value;
		''' PassThrough at 111111 is.
		''' </summary>
		<LocalizedDescription("SymelorIntegrated17Byte", GetType(My.Resources.EnumResource))>
		SymelorIntegrated17Byte = 111101

	End Enum

End Namespace
