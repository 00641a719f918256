' Report columns numbered by position, from Site = 0 to Direction = 11, each tied to a resource
' key.
Namespace Enums
	Public Enum ReportColumns
		<LocalizedDescription("Site", GetType(My.Resources.EnumResource))>
		Site

		''' <summary>
		''' Panel looks up the key ACU and GroupName the key Group, so in this enum resource keys
		''' cannot be taken from member names.
		''' </summary>
		<LocalizedDescription("ACU", GetType(My.Resources.EnumResource))>
		Panel

		<LocalizedDescription("Reader", GetType(My.Resources.EnumResource))>
		Reader

		<LocalizedDescription("Group", GetType(My.Resources.EnumResource))>
		GroupName

		<LocalizedDescription("TimeZone", GetType(My.Resources.EnumResource))>
		TimeZone

		<LocalizedDescription("Device", GetType(My.Resources.EnumResource))>
		Device

		<LocalizedDescription("Transaction", GetType(My.Resources.EnumResource))>
		Transaction

		<LocalizedDescription("Person", GetType(My.Resources.EnumResource))>
		Person

		<LocalizedDescription("Credential", GetType(My.Resources.EnumResource))>
		Credential

		''' <summary>
		''' TransactionDate uses the key Date1, another key that differs from its member name.
		''' </summary>
		<LocalizedDescription("Date1", GetType(My.Resources.EnumResource))>
		TransactionDate

		<LocalizedDescription("PersonType", GetType(My.Resources.EnumResource))>
		PersonType

		<LocalizedDescription("Direction", GetType(My.Resources.EnumResource))>
		Direction

	End Enum

End Namespace
