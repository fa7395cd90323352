using System.Reflection;
using System.Runtime.InteropServices;

// General Information about an assembly is controlled through the following
// set of attributes. Change these attribute values to modify the information
// associated with an assembly.

// Review the values of the assembly attributes

[assembly: System.Reflection.AssemblyTitleAttribute("PrinoRen.TimeStamp.Server")]
[assembly: System.Reflection.AssemblyDescriptionAttribute("")]
[assembly: System.Reflection.AssemblyConfigurationAttribute("")]
[assembly: System.Reflection.AssemblyCompanyAttribute("Example Company")]
[assembly: System.Reflection.AssemblyProductAttribute("PrinoRen.TimeStamp.Server")]
[assembly: System.Reflection.AssemblyCopyrightAttribute("Copyright © Example Company")]
[assembly: System.Reflection.AssemblyTrademarkAttribute("")]
[assembly: System.Reflection.AssemblyCultureAttribute("")]
[assembly: System.Reflection.AssemblyVersionAttribute("0.2.0.1")]

// The following GUID is for the ID of the typelib if this project is exposed to COM

[assembly: System.Runtime.InteropServices.GuidAttribute("1E0789BE-DE40-4622-AE89-8DB012025AE8")]
