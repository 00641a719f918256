' License states 0 to 3, followed by registration results 4 to 6; the blank line does not break
' the numbering.
Namespace Enums
	Public Enum SoftwareTypeRegistered
		NoLicenseRegistered
		ModuleLicense
		AdditionalLicense
		ModuleAndAdditionalLicense

		RegistrationServiceFailed
		RegistrationServiceValidationFailed
		LicensesReregistered

	End Enum


End Namespace
