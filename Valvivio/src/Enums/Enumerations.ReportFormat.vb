' Output formats numbered pdf 0, csv 1 and transactions 2; ToString yields these lowercase names.
Namespace Enums
	Public Enum ReportFormat
		pdf
		csv
		transactions
	End Enum
End Namespace
