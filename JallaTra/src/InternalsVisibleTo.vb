Imports System.Runtime.CompilerServices

' The other communication services use the library's Friend members (TransactionData,
' PackageProcessing's package helpers).
<Assembly: InternalsVisibleTo("Comms")>
<Assembly: InternalsVisibleTo("GalriVex")>
<Assembly: InternalsVisibleTo("Comms.Tests")>
<Assembly: InternalsVisibleTo("GalriVex.Tests")>
<Assembly: InternalsVisibleTo("JallaTra.Tests")>
