/*
 * Collects the assemblies whose full names start with a prefix, for the container to scan. It
 * starts from matching assemblies already loaded in the app domain and follows their references
 * depth-first, loading matching ones not yet collected. It then loads matching DLL files from the
 * base directory that no collected assembly was loaded from. Results are cached per prefix for the
 * life of the process.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using Autofac;
using ZalsaLio.Core.SharedKernel;

namespace ZalsaLio.Container
{
    public class AssemblyFinder
    {
        /// <summary>
        /// Keyed by prefix, so repeat calls return the first result and never pick up assemblies
        /// that appear later.
        /// </summary>
        private static readonly Dictionary<string, Assembly[]> Assemblies = new Dictionary<string, Assembly[]>();
        public static Assembly[] FindAssemblies(string startsWith = "Melroro")
        {
            if (AssemblyFinder.Assemblies.ContainsKey(startsWith))
            {
                return AssemblyFinder.Assemblies[startsWith];
            }
            List<Assembly> appAssemblies = AppDomain.CurrentDomain.GetAssemblies().Where(x => x.FullName.StartsWith(startsWith)).ToList<Assembly>();
            Stack<Assembly> assemblies = new Stack<Assembly>();
            foreach (Assembly appAssembly in appAssemblies.ToArray())
                assemblies.Push(appAssembly);
            // Each popped assembly pushes the references it newly loads, so the walk ends once
            // every matching reference is already in appAssemblies; names are compared by
            // FullName, so another version of an assembly counts as new.
            while (assemblies.Count > 0)
            {
                foreach (AssemblyName otherAssembly in assemblies.Pop().GetReferencedAssemblies().Where<AssemblyName>(x => x.FullName.StartsWith(startsWith)).Where<AssemblyName>(x => appAssemblies.All<Assembly>(loaded => loaded.FullName != x.FullName)))
                {
                    Assembly assembly = Assembly.Load(otherAssembly);
                    appAssemblies.Add(assembly);
                    assemblies.Push(assembly);
                }
            }
            string[] loadedPaths = appAssemblies.Select<Assembly, string>(a => a.Location).ToArray<string>();
            // Paths are compared ignoring case, so a DLL already loaded through a reference is not
            // loaded again.
            Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, startsWith + "*.dll").Where<string>(r => !loadedPaths.Contains<string>(r, StringComparer.InvariantCultureIgnoreCase)).ToList<string>().ForEach(path => appAssemblies.Add(AppDomain.CurrentDomain.Load(AssemblyName.GetAssemblyName(path))));
            AssemblyFinder.Assemblies.Add(startsWith, appAssemblies.ToArray());
            return appAssemblies.ToArray();
        }
    }
}
