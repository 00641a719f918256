' Registration methods with implicit values, from RegisterOnline at 0 (which an unset field also
' holds) up to RegisterManually at 3.
Namespace Enums
	Public Enum RegistrationTypes
		<LocalizedDescription("RegisterOnline", GetType(My.Resources.EnumResource))>
		RegisterOnline

		<LocalizedDescription("ExportRegistrationFile", GetType(My.Resources.EnumResource))>
		ExportRegistrationFile

		<LocalizedDescription("RegisterFromImportFile", GetType(My.Resources.EnumResource))>
		RegisterFromImportFile

		<LocalizedDescription("RegisterManually", GetType(My.Resources.EnumResource))>
		RegisterManually
	End Enum



End Namespace
