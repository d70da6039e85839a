// Stand-in for the maker's native terrain engine: its handle table (a handle is a small block of
// unmanaged memory whose address names a terrain model), reference counts, error status and the
// XYZ file import.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;

namespace TerrainEngine
{
    public static unsafe class Engine
    {
        public const int Success = 0, Error = 1;

        static readonly Dictionary<IntPtr, object> s_objects = new Dictionary<IntPtr, object>();
        static readonly Dictionary<IntPtr, int> s_references = new Dictionary<IntPtr, int>();

        /// <summary>The message and number of the last failed call.</summary>
        public static string LastErrorMessage { get; private set; }
        public static int LastErrorNumber { get; private set; }

        public static int Fail(int number, string message)
        {
            LastErrorNumber = number;
            LastErrorMessage = message;
            return Error;
        }

        static IntPtr NewHandle(object target)
        {
            lock (s_objects)
            {
                IntPtr handle = Marshal.AllocHGlobal(8);
                Marshal.WriteInt64(handle, 0);
                s_objects[handle] = target;
                s_references[handle] = 1;
                return handle;
            }
        }

        static T Find<T>(IntPtr handle) where T : class
        {
            lock (s_objects)
            {
                object target;
                return s_objects.TryGetValue(handle, out target) ? target as T : null;
            }
        }

        /// <summary>A new handle on the model, with one reference.</summary>
        public static IBcDTM* Wrap(DtmObject dtm)
        {
            return (IBcDTM*)NewHandle(dtm);
        }

        public static IBcDTM* Create()
        {
            return Wrap(new DtmObject());
        }

        public static DtmObject Get(IBcDTM* dtm)
        {
            return Find<DtmObject>(new IntPtr(dtm));
        }

        public static DtmObject Get(IntPtr dtm)
        {
            return Find<DtmObject>(dtm);
        }

        public static void AddRef(void* handle)
        {
            lock (s_objects)
            {
                IntPtr key = new IntPtr(handle);
                if (s_references.ContainsKey(key))
                {
                    s_references[key]++;
                }
            }
        }

        /// <summary>Drops one reference; the handle is freed with the last one.</summary>
        public static void Release(void* handle)
        {
            lock (s_objects)
            {
                IntPtr key = new IntPtr(handle);
                int count;
                if (!s_references.TryGetValue(key, out count))
                {
                    return;
                }
                if (count > 1)
                {
                    s_references[key] = count - 1;
                    return;
                }
                s_references.Remove(key);
                s_objects.Remove(key);
                Marshal.FreeHGlobal(key);
            }
        }

        /// <summary>The input side of a model: a handle of its own on the same model.</summary>
        public static IBcDTMInput* CreateInput(IBcDTM* dtm)
        {
            DtmObject target = Get(dtm);
            return target == null ? null : (IBcDTMInput*)NewHandle(target);
        }

        public static DtmObject Get(IBcDTMInput* input)
        {
            return Find<DtmObject>(new IntPtr(input));
        }

        public static DtmFeature Get(IBcDTMFeature* feature)
        {
            return Find<DtmFeature>(new IntPtr(feature));
        }

        /// <summary>
        /// Reads an XYZ file: one point a line, x, y and z separated by blanks, tabs, commas or
        /// semicolons (more fields are ignored); empty lines are skipped. Returns null and sets the
        /// last error on a missing file or a line that isn't a point.
        /// </summary>
        public static IBcDTM* ImportXyzFile(string fileName)
        {
            if (!File.Exists(fileName))
            {
                Fail(2, "Unable to open the file " + fileName + ".");
                return null;
            }
            List<_dPoint3d> points = new List<_dPoint3d>();
            int lineNumber = 0;
            foreach (string line in File.ReadAllLines(fileName))
            {
                lineNumber++;
                string[] fields = line.Split(new[] { ' ', '\t', ',', ';' }, StringSplitOptions.RemoveEmptyEntries);
                if (fields.Length == 0)
                {
                    continue;
                }
                double x = 0, y = 0, z = 0;
                if (fields.Length < 3 || !Parse(fields[0], out x) || !Parse(fields[1], out y) || !Parse(fields[2], out z))
                {
                    Fail(3, "Invalid XYZ point at line " + lineNumber + " of " + fileName + ": \"" + line + "\".");
                    return null;
                }
                points.Add(new _dPoint3d { x = x, y = y, z = z });
            }
            DtmObject dtm = new DtmObject();
            dtm.AddPoints(points);
            return Wrap(dtm);
        }

        static bool Parse(string text, out double value)
        {
            return double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out value);
        }
    }
}
