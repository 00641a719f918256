Imports System.Runtime.CompilerServices

' The comms services call the data layer (DAL.Common), which is Friend.
<Assembly: InternalsVisibleTo("Comms")>
<Assembly: InternalsVisibleTo("GalriVex")>
<Assembly: InternalsVisibleTo("JallaTra")>
<Assembly: InternalsVisibleTo("AuroraIntrusionComms")>
<Assembly: InternalsVisibleTo("Comms.Tests")>
<Assembly: InternalsVisibleTo("GalriVex.Tests")>
<Assembly: InternalsVisibleTo("JallaTra.Tests")>
<Assembly: InternalsVisibleTo("AuroraIntrusionComms.Tests")>
<Assembly: InternalsVisibleTo("Valvivio.Tests")>
<Assembly: InternalsVisibleTo("Valvivio.Reports.Tests")>
