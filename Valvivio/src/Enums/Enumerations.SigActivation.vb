' State has two members: Connected is 0 and Disconnected is 1.
Namespace Enums
	Public Enum State
		Connected
		Disconnected
	End Enum
End Namespace
