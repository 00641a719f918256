<Assembly: Runtime.CompilerServices.InternalsVisibleTo("AuroraAgent.Tests")>
