Namespace Enums
	''' <summary>
	''' These are three states, not a Boolean: No = 0, Yes = 1 and NoDatabaseConnection = 2. A
	''' nonzero test cannot tell Yes from a lost connection.
	''' </summary>
	Public Enum ReturnStatus
		No
		Yes
		NoDatabaseConnection
	End Enum
End Namespace
