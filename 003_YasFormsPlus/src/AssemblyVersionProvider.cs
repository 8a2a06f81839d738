/// <summary>
/// Holds compile-time version constants; Version and FileVersion join the version prefix, the
/// revision number and zero.
/// </summary>
internal static class AssemblyVersionProvider
{
	internal const string YasperVersion = "2.1";
	internal const int LatestAssemblySVNRevision = 4024;
	internal const bool AssemblyHasUncommittedSVNChanges = false;

	internal const string Version = "2.1.4024.0";

	internal const string FileVersion = "2.1.4024.0";
}
