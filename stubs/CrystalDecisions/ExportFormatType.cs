// Stand-in for Crystal Reports' CrystalDecisions.Shared (not served here): the export format that
// 002 and 007 ask for.
namespace CrystalDecisions.Shared
{
    public enum ExportFormatType { PortableDocFormat }
}
