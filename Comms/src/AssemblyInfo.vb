<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Comms.Tests")>
