' Flags over a Byte: Front is 1, Rear is 2, both together are 3, and 0 has no name.
Namespace Enums

	<Flags>
	Public Enum TKESides As Byte

		<LocalizedDescription("Front", GetType(My.Resources.EnumResource))>
		Front = 1

		<LocalizedDescription("Rear", GetType(My.Resources.EnumResource))>
		Rear = 2

	End Enum

End Namespace
