' Scan kinds numbered 0 to 2; their resource keys ScanDL, ScanBC and ScanImage differ from the
' member names.
Namespace Enums
	Public Enum ScanType
		<LocalizedDescription("ScanDL", GetType(My.Resources.EnumResource))>
		DriversLicense

		<LocalizedDescription("ScanBC", GetType(My.Resources.EnumResource))>
		BusinessCard

		<LocalizedDescription("ScanImage", GetType(My.Resources.EnumResource))>
		ImageOnly
	End Enum
End Namespace
