using System;
using System.Reflection;
using System.IO;

namespace DRANEBEX.HostTools.Common {
    /// <summary>
    /// Provides easy access to the information in an assembly's manifest.  
    /// By default retrieves information on the entry assembly if not 
    /// specified any other.
    /// </summary>
    public class AssemblyInfo {
        public static string Title() {
            return Title(Assembly.GetEntryAssembly());
        }

        public static string Title(Assembly assembly) {
            string returnValue = "";
            if (assembly != null) {
                returnValue = Path.GetFileNameWithoutExtension(assembly.CodeBase);
                object[] attribute = assembly.GetCustomAttributes(typeof(AssemblyTitleAttribute), false);
                if ( attribute.Length > 0 ) {
                    AssemblyTitleAttribute titleAttribute = (AssemblyTitleAttribute) attribute[0];
                    if (!String.IsNullOrEmpty(titleAttribute.Title)) {
                        returnValue = titleAttribute.Title;
                    }
                }
            }
            return returnValue;
        }

        public static string Version() {
            return Version(Assembly.GetEntryAssembly());
        }

        public static string Version(Assembly assembly) {
            string returnValue = "";
            if ( assembly != null )
            {
                returnValue = assembly.GetName().Version.ToString();
            }
            return returnValue;
        }

        public static string FileVersion() {
            return FileVersion(Assembly.GetEntryAssembly());
        }

        public static string FileVersion(Assembly assembly) {
            string returnValue = "";
            if ( assembly != null )
            {
                object[] attribute =
                    assembly.GetCustomAttributes(typeof(AssemblyFileVersionAttribute), false);
                if (attribute.Length > 0) { 
                    returnValue = ((AssemblyFileVersionAttribute)attribute[0]).Version; 
                }
            }
            return returnValue;
        }

        public static string InformationalVersion() {
            return InformationalVersion(Assembly.GetEntryAssembly());
        }

        public static string InformationalVersion(Assembly assembly) {
            string returnValue = "";
            if ( assembly != null )
            {
                object[] attribute =
                    assembly.GetCustomAttributes(typeof(AssemblyInformationalVersionAttribute), false);
                if (attribute.Length > 0) { 
                    returnValue = ((AssemblyInformationalVersionAttribute)attribute[0]).InformationalVersion; 
                }
            }
            return returnValue;
        }

        public static string Description() {
            return Description(Assembly.GetEntryAssembly());
        }

        public static string Description(Assembly assembly) {
            string returnValue = "";
            if ( assembly != null )
            {
                object[] attribute =
                    assembly.GetCustomAttributes(typeof(AssemblyDescriptionAttribute), false);
                if (attribute.Length > 0) { 
                    returnValue = ((AssemblyDescriptionAttribute)attribute[0]).Description; 
                }
            }
            return returnValue;
        }

        public static string Name() {
            return Name(Assembly.GetEntryAssembly());
        }

        public static string Name(Assembly assembly) {
            string returnValue = "";
            if ( assembly != null )
            {
                returnValue = assembly.GetName().Name;
            }
            return returnValue;
        }

        public static string Product() {
            return Product(Assembly.GetEntryAssembly());
        }

        public static string Product(Assembly assembly) {
            string returnValue = "";
            if ( assembly != null )
            {
                object[] attribute =
                    assembly.GetCustomAttributes(typeof(AssemblyProductAttribute), false);
                if (attribute.Length > 0) {
                    returnValue = ((AssemblyProductAttribute)attribute[0]).Product; 
                }
            }
            return returnValue;
        }

        public static string Copyright() {
            return Copyright(Assembly.GetEntryAssembly());
        }

        public static string Copyright(Assembly assembly) {
            string returnValue = "";
            if ( assembly != null )
            {
                object[] attribute =
                    assembly.GetCustomAttributes(typeof(AssemblyCopyrightAttribute), false);
                if (attribute.Length > 0) {
                    returnValue = ((AssemblyCopyrightAttribute)attribute[0]).Copyright; 
                }
            }
            return returnValue;
        }

        public static string Company() {
            return Company(Assembly.GetEntryAssembly());
        }

        public static string Company(Assembly assembly) {
            string returnValue = "";
            if ( assembly != null )
            {
                object[] attribute =
                    assembly.GetCustomAttributes(typeof(AssemblyCompanyAttribute), false);
                if (attribute.Length > 0) {
                    returnValue = ((AssemblyCompanyAttribute)attribute[0]).Company; 
                }
            }
            return returnValue;
        }
    }
}
