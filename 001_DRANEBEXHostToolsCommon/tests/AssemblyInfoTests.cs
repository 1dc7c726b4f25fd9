/*
 * Checks AssemblyInfo against two assemblies. The example executable must give all nine manifest
 * fields in the asserted order. For the test assembly itself, Title gives the file name and
 * Description an empty string.
 */
using System.IO;
using System.Reflection;
using Xunit;

namespace DRANEBEX.HostTools.Common.Tests {
    public class AssemblyInfoTests {
        [Fact]
        public void ReadsTheManifestOfAnAssembly() {
            // The path is built from this test assembly's Location, so the example executable has
            // to sit in the same output folder.
            Assembly example = Assembly.LoadFrom(Path.Combine(Path.GetDirectoryName(typeof(AssemblyInfoTests).Assembly.Location), "AssemblyInfoExample.exe"));

            Assert.Equal(
                new[] { "AssemblyInfo example", "1.2.3.4", "1.2.3.5", "1.2.3-example", "Prints what AssemblyInfo reads from its own manifest.", "AssemblyInfoExample", "DRANEBEX Host Tools", "Copyright DRANEBEX", "DRANEBEX" },
                new[] { AssemblyInfo.Title(example), AssemblyInfo.Version(example), AssemblyInfo.FileVersion(example), AssemblyInfo.InformationalVersion(example), AssemblyInfo.Description(example), AssemblyInfo.Name(example), AssemblyInfo.Product(example), AssemblyInfo.Copyright(example), AssemblyInfo.Company(example) });
        }

        [Fact]
        public void TitleFallsBackToTheFileName() {
            Assembly untitled = typeof(AssemblyInfoTests).Assembly;

            Assert.Equal("DRANEBEX.HostTools.Common.Tests", AssemblyInfo.Title(untitled));
            Assert.Equal("", AssemblyInfo.Description(untitled));
        }
    }
}
