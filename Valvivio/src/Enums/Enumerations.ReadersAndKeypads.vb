' Gives reader and keypad transaction codes explicit values that leave gaps, such as none between
' 42 and 60. Members therefore cannot be reached by counting from a neighbour, and an unlisted
' code such as 43 has no name.
Namespace Enums
	Public Enum ReaderAndKeypadTransactions

		<LocalizedDescription("AccessDeniedPINNotInACU", GetType(My.Resources.EnumResource))>
		AccessDeniedPINNotInACU = 37

		<LocalizedDescription("AccessDeniedPINCardOnlyMode", GetType(My.Resources.EnumResource))>
		AccessDeniedPINCardOnlyMode = 38

		<LocalizedDescription("InvalidCardKeypadCode", GetType(My.Resources.EnumResource))>
		InvalidCardKeypadCode = 39

		<LocalizedDescription("CardandPINDoNotMatch", GetType(My.Resources.EnumResource))>
		CardandPINDoNotMatch = 40

		<LocalizedDescription("TempCardActivated", GetType(My.Resources.EnumResource))>
		TempCardActivated = 41

		<LocalizedDescription("TempCardDeactivated", GetType(My.Resources.EnumResource))>
		TempCardDeactivated = 42

		<LocalizedDescription("Present3TriggeredByCard", GetType(My.Resources.EnumResource))>
		Present3TriggeredByCard = 60

		<LocalizedDescription("ReaderCommunicationFailure", GetType(My.Resources.EnumResource))>
		ReaderCommunicationFailure = 76

		<LocalizedDescription("ReaderTamperAlarm", GetType(My.Resources.EnumResource))>
		ReaderTamperAlarm = 77

		<LocalizedDescription("ReaderRestored", GetType(My.Resources.EnumResource))>
		ReaderRestored = 78

		<LocalizedDescription("ReaderTamperCleared", GetType(My.Resources.EnumResource))>
		ReaderTamperCleared = 163

		<LocalizedDescription("BatteryLowCritical ", GetType(My.Resources.EnumResource))>
		BatteryLowCritical = 165

		''' <summary>
		''' BatteryOK has the same value, 165, as BatteryLowCritical. The two compare equal, a Case
		''' for either also matches the other, and ToString on 165 can return either name.
		''' </summary>
		<LocalizedDescription("BatteryOK", GetType(My.Resources.EnumResource))>
		BatteryOK = 165

	End Enum
End Namespace
