' Two states; Vacant is 0, so an unset field reads as Vacant.
Namespace Enums
	Public Enum RoomOccupationState

		<LocalizedDescription("Vacant", GetType(My.Resources.EnumResource))>
		Vacant

		<LocalizedDescription("Occupied", GetType(My.Resources.EnumResource))>
		Occupied

	End Enum
End Namespace
