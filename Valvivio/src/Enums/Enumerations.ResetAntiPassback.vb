' Reset-hour choices in which NotSet is explicitly -1, so the implicit numbering that follows
' starts at 0.
Namespace Enums
	Public Enum ResetAntiPassback

		<LocalizedDescription("NotSet", GetType(My.Resources.EnumResource))>
		NotSet = -1

		''' <summary>
		''' AM12 is 0 and AM1 through AM6 are 1 to 6, so each value matches its hour, with midnight
		''' as 0.
		''' </summary>
		<LocalizedDescription("AM12", GetType(My.Resources.EnumResource))>
		AM12

		<LocalizedDescription("AM1", GetType(My.Resources.EnumResource))>
		AM1

		<LocalizedDescription("AM2", GetType(My.Resources.EnumResource))>
		AM2

		<LocalizedDescription("AM3", GetType(My.Resources.EnumResource))>
		AM3

		<LocalizedDescription("AM4", GetType(My.Resources.EnumResource))>
		AM4

		<LocalizedDescription("AM5", GetType(My.Resources.EnumResource))>
		AM5

		<LocalizedDescription("AM6", GetType(My.Resources.EnumResource))>
		AM6

	End Enum


End Namespace
