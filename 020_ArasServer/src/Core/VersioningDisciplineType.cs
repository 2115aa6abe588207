/*
 * Versioning discipline: None 0, Automatic 1, Baseline 2, Manual 3.
 */
namespace Aras.Server.Core
{
    internal enum VersioningDisciplineType
    {
        None = 0,
        Automatic = 1,
        Baseline = 2,
        Manual = 3
    }
}
