' Report filter categories with explicit values that run without gaps from 0 to 18 in declaration
' order, so each value equals the member's position. Each member points to a key in
' My.Resources.EnumResource.
Namespace Enums
	Public Enum ReportFilterType

		<LocalizedDescription("Site", GetType(My.Resources.EnumResource))>
		Site = 0

		<LocalizedDescription("Transaction", GetType(My.Resources.EnumResource))>
		Transaction = 1

		<LocalizedDescription("Person", GetType(My.Resources.EnumResource))>
		Person = 2

		<LocalizedDescription("Panel", GetType(My.Resources.EnumResource))>
		Panel = 3

		<LocalizedDescription("Door", GetType(My.Resources.EnumResource))>
		Door = 4

		<LocalizedDescription("Reader", GetType(My.Resources.EnumResource))>
		Reader = 5

		<LocalizedDescription("AuxiliaryOutput", GetType(My.Resources.EnumResource))>
		AuxiliaryOutput = 6

		<LocalizedDescription("Input", GetType(My.Resources.EnumResource))>
		Input = 7

		<LocalizedDescription("IOCB", GetType(My.Resources.EnumResource))>
		IOCB = 8

		<LocalizedDescription("Floor", GetType(My.Resources.EnumResource))>
		Floor = 9

		''' <summary>
		''' Partition, Zone and Area (10, 11 and 15) look up keys prefixed with Intrusion, so for
		''' these three the key is not the member name.
		''' </summary>
		<LocalizedDescription("IntrusionPartition", GetType(My.Resources.EnumResource))>
		Partition = 10

		<LocalizedDescription("IntrusionZone", GetType(My.Resources.EnumResource))>
		Zone = 11

		<LocalizedDescription("Group", GetType(My.Resources.EnumResource))>
		Group = 12

		<LocalizedDescription("TimeZone", GetType(My.Resources.EnumResource))>
		TimeZone = 13

		<LocalizedDescription("Credential", GetType(My.Resources.EnumResource))>
		Credential = 14

		<LocalizedDescription("IntrusionArea", GetType(My.Resources.EnumResource))>
		Area = 15

		<LocalizedDescription("CommonOptionalField", GetType(My.Resources.EnumResource))>
		CommonOptionalField = 16

		''' <summary>
		''' EPlexDoor (17) and BestDoor (18) are values of their own, distinct from Door at 4.
		''' </summary>
		<LocalizedDescription("EPlexDoor", GetType(My.Resources.EnumResource))>
		EPlexDoor = 17

		<LocalizedDescription("BestDoor", GetType(My.Resources.EnumResource))>
		BestDoor = 18

	End Enum

End Namespace
