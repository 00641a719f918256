' Defines durations from five seconds to ten minutes, each tagged with a key in
' My.Resources.EnumResource. Each value counts the duration in five-second steps, so multiplying
' it by five gives the seconds: TenSeconds is 2, which is 10 seconds, and TwoMinutes is 24, which
' is 120 seconds.
Namespace Enums
	Public Enum PhoneSelectionValues
		<LocalizedDescription("FiveSeconds", GetType(My.Resources.EnumResource))>
		FiveSeconds = 1

		<LocalizedDescription("TenSeconds", GetType(My.Resources.EnumResource))>
		TenSeconds = 2

		<LocalizedDescription("FifteenSeconds", GetType(My.Resources.EnumResource))>
		FifteenSeconds = 3

		<LocalizedDescription("TwentySeconds", GetType(My.Resources.EnumResource))>
		TwentySeconds = 4

		<LocalizedDescription("TwentyFiveSeconds", GetType(My.Resources.EnumResource))>
		TwentyFiveSeconds = 5

		<LocalizedDescription("ThirtySeconds", GetType(My.Resources.EnumResource))>
		ThirtySeconds = 6

		<LocalizedDescription("ThirtyFiveSeconds", GetType(My.Resources.EnumResource))>
		ThirtyFiveSeconds = 7

		<LocalizedDescription("FourtySeconds", GetType(My.Resources.EnumResource))>
		FourtySeconds = 8

		<LocalizedDescription("FourtyFiveSeconds", GetType(My.Resources.EnumResource))>
		FourtyFiveSeconds = 9

		<LocalizedDescription("FiftySeconds", GetType(My.Resources.EnumResource))>
		FiftySeconds = 10

		<LocalizedDescription("FiftyFiveSeconds", GetType(My.Resources.EnumResource))>
		FiftyFiveSeconds = 11

		<LocalizedDescription("SixtySeconds", GetType(My.Resources.EnumResource))>
		SixtySeconds = 12

		''' <summary>
		''' From here the steps widen to whole minutes, so the values go 12, 24, 36 and on up to 120
		''' with nothing in between. Casting an Integer such as 13 still gives a
		''' PhoneSelectionValues, but one with no named member.
		''' </summary>
		<LocalizedDescription("TwoMinutes", GetType(My.Resources.EnumResource))>
		TwoMinutes = 24

		<LocalizedDescription("ThreeMinutes", GetType(My.Resources.EnumResource))>
		ThreeMinutes = 36

		<LocalizedDescription("FourMinutes", GetType(My.Resources.EnumResource))>
		FourMinutes = 48

		<LocalizedDescription("FiveMinutes", GetType(My.Resources.EnumResource))>
		FiveMinutes = 60

		<LocalizedDescription("SixMinutes", GetType(My.Resources.EnumResource))>
		SixMinutes = 72

		<LocalizedDescription("SevenMinutes", GetType(My.Resources.EnumResource))>
		SevenMinutes = 84

		<LocalizedDescription("EightMinutes", GetType(My.Resources.EnumResource))>
		EightMinutes = 96

		<LocalizedDescription("NineMinutes", GetType(My.Resources.EnumResource))>
		NineMinutes = 108

		''' <summary>
		''' TenMinutes is the largest value: 120 steps of five seconds, or 600 seconds.
		''' </summary>
		<LocalizedDescription("TenMinutes", GetType(My.Resources.EnumResource))>
		TenMinutes = 120

	End Enum

End Namespace
