' The tests drive Startup, RuntimeOptions and the settings, which are Friend.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Security.Tests")>
