Namespace Enums
	''' <summary>
	''' These are states, not a Boolean: No = 0, Yes = 1, NoDatabaseConnection = 2, then the agent's. A
	''' nonzero test cannot tell Yes from a lost connection.
	''' </summary>
	Public Enum ReturnStatus
		No
		Yes
		NoDatabaseConnection
		Success
		Disallowed
		AgentNotRunning
	End Enum
End Namespace
