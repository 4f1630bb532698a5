<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Security.Tests")>
