' Photo reduction settings with implicit values 0 to 4. The number is the list position, not a
' size, so Size256MB is 1 and Size1024MB is 4.
Namespace Enums
	Public Enum ReducePhotos

		<LocalizedDescription("NotUsed", GetType(My.Resources.EnumResource))>
		NotUsed

		<LocalizedDescription("Size256MB", GetType(My.Resources.EnumResource))>
		Size256MB

		<LocalizedDescription("Size512MB", GetType(My.Resources.EnumResource))>
		Size512MB

		<LocalizedDescription("Size768MB", GetType(My.Resources.EnumResource))>
		Size768MB

		<LocalizedDescription("Size1024MB", GetType(My.Resources.EnumResource))>
		Size1024MB

	End Enum
End Namespace
