' Two report kinds with implicit values: AlarmWatchReport is 0 and TotalPeopleByHourReport is 1.
Namespace Enums
	Public Enum ReadersParentType
		AlarmWatchReport
		TotalPeopleByHourReport
	End Enum
End Namespace
