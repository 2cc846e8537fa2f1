using System.Runtime.CompilerServices;

// The report server API (005) reads the registry settings and the schema file path through the
// internal RegistryFunctions and Extensions.
[assembly: InternalsVisibleTo("Ixtelix.ReportServer.Api")]
