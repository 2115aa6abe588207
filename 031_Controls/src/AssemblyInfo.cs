#pragma warning disable 1587
/// <summary>
/// Allows setting of various assembly attributes
/// </summary>
#pragma warning restore 1587

//
// General information about an assembly is controlled through the following 
// set of attributes. Change these attribute values to modify the information
// associated with an assembly.
//

[assembly: System.Reflection.AssemblyVersion("11.0.0.6153")]
[assembly: System.Reflection.AssemblyFileVersion("11.0.0.6153")]
