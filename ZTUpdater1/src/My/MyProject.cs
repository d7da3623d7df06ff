using System;

namespace ZTUpdater1.My
{
    // The path Module1 reads (VB's My.Computer.FileSystem.SpecialDirectories), reduced to the one folder it uses.
    internal static class MyProject
    {
        internal static class Computer
        {
            internal static class FileSystem
            {
                internal static class SpecialDirectories
                {
                    internal static string ProgramFiles => Microsoft.VisualBasic.FileIO.SpecialDirectories.ProgramFiles;
                }
            }
        }
    }
}
