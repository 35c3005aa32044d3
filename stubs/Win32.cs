// Stand-in for kernel32's LoadLibrary (Windows DLLs are not to be had here): loads the named .NET
// module and returns a handle for it.
using System.Collections.Generic;
using System.Reflection;

public static class Win32
{
    private static readonly List<Module> Modules = new List<Module>();

    public static int api_LoadLibrary(string lpLibFileName)
    {
        Module module = Assembly.LoadFrom(lpLibFileName).ManifestModule;
        if (!Modules.Contains(module)) Modules.Add(module);
        return Modules.IndexOf(module) + 1;
    }
}
