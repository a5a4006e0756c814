/*
 * Loads assemblies stored as manifest resources of the running assembly and keeps them in a static
 * map keyed by full name, which Get reads. Load first tries Assembly.Load on the resource bytes.
 * If that throws, it writes the bytes to a file in the temp folder, reusing an existing file only
 * when its SHA-1 matches, and loads from that path.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.IO;
using System.Security.Cryptography;

namespace ZeusConfigurator
{
    public class EmbeddedAssembly
    {
        /// <summary>
        /// Created on the first Load; until then Get returns null.
        /// </summary>
        static Dictionary<string, Assembly> dic = null;

        /// <summary>
        /// A missing resource throws. When loading from memory fails, the exception is swallowed
        /// and the temp-file path below is used instead.
        /// </summary>
        public static void Load(string embeddedResource, string fileName)
        {
            if (dic == null)
                dic = new Dictionary<string, Assembly>();

            byte[] ba = null;
            Assembly asm = null;

            using (var stm = Assembly.GetExecutingAssembly().GetManifestResourceStream(embeddedResource))
            {
                if (stm == null)
                    throw new Exception(embeddedResource + " is not found in Embedded Resources.");

                ba = new byte[(int)stm.Length];
                stm.Read(ba, 0, (int)stm.Length);
                try
                {
                    asm = Assembly.Load(ba);
                    dic.Add(asm.FullName, asm);
                    return;
                }
                catch
                {                    
                }
            }

            bool fileOK = false;
            string tempFile = "";

            using (SHA1CryptoServiceProvider sha1 = new SHA1CryptoServiceProvider())
            {
                // The hash is uppercase hex with the dashes removed, so the two hashes compare as
                // plain strings.
                string fileHash = BitConverter.ToString(sha1.ComputeHash(ba)).Replace("-", string.Empty);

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


            // The temp file is written only when it is missing or its hash differs.
            if (!fileOK)
            {
                File.WriteAllBytes(tempFile, ba);                
            }

            asm = Assembly.LoadFile(tempFile);

            dic.Add(asm.FullName, asm);
      }

        /// <summary>
        /// Needs an exact full-name match; an empty map or an unknown name gives null.
        /// </summary>
        public static Assembly Get(string assemblyFullName)
        {
            if (dic == null || dic.Count == 0)
                return null;

            if (dic.ContainsKey(assemblyFullName))
            {
                return dic[assemblyFullName];
            }

            return null;
        }

    }
}
