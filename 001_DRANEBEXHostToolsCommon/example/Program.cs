/*
 * Prints nine manifest fields, one "Label: value" line each, through the AssemblyInfo calls that
 * take no assembly. AssemblyInfoTests loads AssemblyInfoExample.exe and expects the same nine
 * fields with fixed values, so the attributes behind this output must keep those values.
 */
using System;
using DRANEBEX.HostTools.Common;

namespace AssemblyInfoExample {
    /// <summary>
    /// Prints the manifest of this program, the entry assembly, as AssemblyInfo reads it.
    /// </summary>
    internal static class Program {
        private static void Main() {
            Console.WriteLine("Title: " + AssemblyInfo.Title());
            Console.WriteLine("Version: " + AssemblyInfo.Version());
            Console.WriteLine("FileVersion: " + AssemblyInfo.FileVersion());
            Console.WriteLine("InformationalVersion: " + AssemblyInfo.InformationalVersion());
            Console.WriteLine("Description: " + AssemblyInfo.Description());
            Console.WriteLine("Name: " + AssemblyInfo.Name());
            Console.WriteLine("Product: " + AssemblyInfo.Product());
            Console.WriteLine("Copyright: " + AssemblyInfo.Copyright());
            Console.WriteLine("Company: " + AssemblyInfo.Company());
        }
    }
}
