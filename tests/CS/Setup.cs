// WinForms controls and the token game share state: run the tests one at a time.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace Tests.CS
{
    internal static class TestFiles
    {
        /// <summary>Full path of a file in tests/data, copied beside the test assembly.</summary>
        public static string DataFile(string name) =>
            System.IO.Path.Combine(System.IO.Path.GetDirectoryName(typeof(TestFiles).Assembly.Location), "data", name);
    }
}
