using System;
using System.IO;
using System.Reflection;

namespace Telmevio.Common
{
    public static class Utils
    {
        /// <summary>Builds a T (for example an image) from the stream by its stream constructor.</summary>
        public static T GetFromStream<T>(Stream stream)
        {
            return (T)Activator.CreateInstance(typeof(T), stream);
        }

        /// <summary>The product name of the calling assembly.</summary>
        public static string GetProductName()
        {
            return Assembly.GetCallingAssembly().GetCustomAttribute<AssemblyProductAttribute>()?.Product ?? string.Empty;
        }

        /// <summary>The company name of the calling assembly.</summary>
        public static string GetCompanyName()
        {
            return Assembly.GetCallingAssembly().GetCustomAttribute<AssemblyCompanyAttribute>()?.Company ?? string.Empty;
        }
    }
}
