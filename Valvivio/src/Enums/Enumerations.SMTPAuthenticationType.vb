' SMTP authentication schemes with implicit values from Anonymous at 0 to Negotiate at 5. An unset
' field holds Anonymous, and moving a member changes the values of those after it.
Namespace Enums
	Public Enum SMTPAuthenticationType

		<LocalizedDescription("Anonymous", GetType(My.Resources.EnumResource))>
		Anonymous

		<LocalizedDescription("Basic", GetType(My.Resources.EnumResource))>
		Basic

		<LocalizedDescription("Digest", GetType(My.Resources.EnumResource))>
		Digest

		<LocalizedDescription("NTLM", GetType(My.Resources.EnumResource))>
		NTLM

		<LocalizedDescription("Kerberos", GetType(My.Resources.EnumResource))>
		Kerberos

		<LocalizedDescription("Negotiate", GetType(My.Resources.EnumResource))>
		Negotiate

	End Enum

End Namespace
