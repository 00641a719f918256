<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("GalriVex.Tests")>
