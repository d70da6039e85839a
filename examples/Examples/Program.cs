using System;
using System.Linq;
using System.Reflection;

namespace Examples
{
    /// <summary>Runs the example of the part named by the first argument (Examples.PartNNN.Run).</summary>
    public static class Program
    {
        [STAThread]
        public static int Main(string[] args)
        {
            Type example = args.Length == 0 ? null : typeof(Program).Assembly.GetType("Examples.Part" + args[0]);
            if (example == null)
            {
                Console.Error.WriteLine("usage: Examples.exe PART [arguments]; parts: " +
                    string.Join(" ", typeof(Program).Assembly.GetTypes().Where(t => t.Name.StartsWith("Part")).Select(t => t.Name.Substring(4)).OrderBy(n => n)));
                return 2;
            }
            object result = example.GetMethod("Run", BindingFlags.Public | BindingFlags.Static).Invoke(null, new object[] { args.Skip(1).ToArray() });
            return result is int ? (int)result : 0;
        }
    }
}
