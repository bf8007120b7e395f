using System.Reflection;
using System.Runtime.CompilerServices;

//
// Метаданные, которые описывают возникновение сборки
//
[assembly:AssemblyTitleAttribute("MIVERIX.Data")]
[assembly:AssemblyDescriptionAttribute("Объект доступа к любой СУБД одним способом")]
[assembly:AssemblyConfigurationAttribute("Release 10122005")]
[assembly:AssemblyCompanyAttribute("Contoso Software")]
[assembly:AssemblyProductAttribute("Contoso Objects")]
[assembly:AssemblyCopyrightAttribute("Open Source")]
[assembly:AssemblyTrademarkAttribute("")]
[assembly:AssemblyCultureAttribute("")]

//
// Номера версии могут иметь следующую структуру
//
//      Principal Version
//      Product Version
//      Build Number
//      Revision Number
//
[assembly:AssemblyVersionAttribute("1.0.3560.30160")]

//
// Add Assembly Flags e.g. debug, shared, etc
//
[assembly:AssemblyFlagsAttribute(AssemblyNameFlags.None)]
