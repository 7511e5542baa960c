using Microsoft.VisualBasic.ApplicationServices;
namespace RomKeys.My
{
    /// <summary>
    /// The part of Visual Basic's My namespace that Module1 reads: the program's command-line
    /// arguments.
    /// </summary>
    internal static class MyProject
    {
        internal static readonly ConsoleApplicationBase Application = new ConsoleApplicationBase();
    }
}
