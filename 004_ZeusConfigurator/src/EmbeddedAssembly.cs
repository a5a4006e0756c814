/*
 * Loads assemblies stored as embedded resources of the running executable and caches them by full
 * name, so a resolve handler can return them through Get. Load first tries Assembly.Load on the
 * raw bytes. If that throws, it writes the bytes to a file in the temp folder, reusing an existing
 * file whose SHA1 matches, and loads from that path. Load must run for an assembly before Get can
 * return it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.IO;
using System.Security.Cryptography;

namespace ZeusConfigurator
{
    // Pred pouzitim nutne nastavit pre pouzité assemblies 
    // properties.BuildAction = Embedded Resource.
    // Riešenie netreba použiť, ak je to v kóde 

    public class EmbeddedAssembly
    {
        /// <summary>
        /// Created on the first Load. Until then Get returns null.
        /// </summary>
        static Dictionary<string, Assembly> dic;

        public static void Load(String embeddedResource, String fileName)
        {
            if (dic == null)
                dic = new Dictionary<String, Assembly>();

            byte[] ba = null;
            Assembly asm = null;

            using (Stream stm = Assembly.GetExecutingAssembly().GetManifestResourceStream(embeddedResource))
            {
                // A wrong resource name fails here with an exception that names the resource.
                if (stm == null)
                    throw new Exception(embeddedResource + " is not found in Embedded Resources.");

                // Get byte array from embedded resources.
                ba = new byte[(int)stm.Length];
                stm.Read(ba, 0, (int)stm.Length);

                try
                {
                    // Load assembly directly from resources.
                    asm = Assembly.Load(ba);
                    dic.Add(asm.FullName, asm);
                    return;     // The end.
                }
                catch
                {
                    // An exception occurs when the assembly has dependencies on other assemblies.
                }
            }

            bool fileOK = false;
            string tempFile = String.Empty;
            using (SHA1CryptoServiceProvider sha1 = new SHA1CryptoServiceProvider())
            {
                // The hex digest of the embedded bytes is compared with the digest of any file
                // already at the temp path, so an unchanged file is not rewritten.
                string fileHash = BitConverter.ToString(sha1.ComputeHash(ba)).Replace("-", string.Empty);

                // GetTempPath ends with a directory separator, so plain concatenation yields a
                // full path.
                tempFile = Path.GetTempPath() + fileName;
                if (File.Exists(tempFile))
                {
                    byte[] bb = File.ReadAllBytes(tempFile);
                    string fileHash2 = BitConverter.ToString(sha1.ComputeHash(bb)).Replace("-", string.Empty);

                    if (fileHash == fileHash2)
                    {
                        fileOK = true;
                    }
                    else
                    {
                        fileOK = false;
                    }
                }
                else
                {
                    fileOK = false;
                }
            }

            if (!fileOK)
            {
                System.IO.File.WriteAllBytes(tempFile, ba);
            }

            // Whether it was just written or reused, the temp file is what gets loaded and cached.
            asm = Assembly.LoadFile(tempFile);
            dic.Add(asm.FullName, asm);

        }

        public static Assembly Get(string assemblyFullName)
        {
            // A name that was never loaded gives null, which a resolve handler passes back as not
            // found.
            if (dic == null || dic.Count == 0)
                return null;

            if (dic.ContainsKey(assemblyFullName))
                return dic[assemblyFullName];

            return null;
        }
    }
}
