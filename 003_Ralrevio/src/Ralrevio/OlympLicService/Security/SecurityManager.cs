/*
 * Holds the service's client sessions in a concurrent dictionary, so calls from several clients
 * can run at the same time. ProcessIntroduction stores the AES key under the Base64 form of the
 * encrypted key. Encrypt and Decrypt look the session up by the client id and use AES-CBC with a
 * random IV written before the data, the same layout LicServerClient uses. ProcessGoodBye removes
 * a session; otherwise sessions stay in memory.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace Ralrevio.OlympLicService.Security
{
    /// <summary>
    /// Sedenia klientov: každý klient pri predstavení pošle svoj verejný RSA kľúč a dostane
    /// náhodný AES kľúč sedenia zašifrovaný týmto kľúčom; ten istý šifrovaný kľúč je potom
    /// identitou klienta pri každej správe.
    /// </summary>
    internal class SecurityManager
    {
        /// <summary>
        /// Matches the anonymous object that LicServerClient serializes, with Name and PublicKey.
        /// </summary>
        private class Introduction
        {
            public string Name { get; set; }
            public string PublicKey { get; set; }
        }

        private class Session
        {
            public string Name;
            public byte[] Key;
        }

        /// <summary>
        /// Keyed by the Base64 form of the client id, because byte arrays compare by reference, not
        /// by content.
        /// </summary>
        private readonly ConcurrentDictionary<string, Session> _sessions = new ConcurrentDictionary<string, Session>();

        /// <summary>
        /// Spracuje predstavenie klienta (UTF-8 JSON s Name a PublicKey) a vráti identitu klienta.
        /// </summary>
        public byte[] ProcessIntroduction(byte[] message)
        {
            // Malformed JSON or a missing PublicKey makes this line or FromXmlString throw, and
            // then no session is stored.
            var intro = JsonConvert.DeserializeObject<Introduction>(Encoding.UTF8.GetString(message));
            var key = new byte[32];
            using (var rng = RandomNumberGenerator.Create())
                rng.GetBytes(key);

            byte[] clientId;
            using (var rsa = new RSACryptoServiceProvider())
            {
                rsa.FromXmlString(intro.PublicKey);
                // The OAEP padding (true) must match the client's rsa.Decrypt(clientId, true).
                clientId = rsa.Encrypt(key, true);
            }

            // OAEP encryption is randomized, so each introduction yields a new id and a new
            // session even for the same public key. Earlier sessions remain until goodbye.
            _sessions[Convert.ToBase64String(clientId)] = new Session { Name = intro.Name, Key = key };
            return clientId;
        }

        /// <summary>
        /// Zašifruje text kľúčom sedenia klienta; pre neznámeho klienta vráti null.
        /// </summary>
        public string Encrypt(byte[] client, string text)
        {
            var session = GetSession(client);
            if (session == null || text == null)
                return null;

            using (var aes = CreateAes(session.Key))
            using (var ms = new MemoryStream())
            {
                aes.GenerateIV();
                // The IV is written first so that Decrypt can take the first 16 bytes as the IV.
                ms.Write(aes.IV, 0, aes.IV.Length);
                // Disposing the CryptoStream flushes the final padded block into ms, so ToArray
                // below must run after this block.
                using (var cs = new CryptoStream(ms, aes.CreateEncryptor(), CryptoStreamMode.Write))
                {
                    var data = Encoding.UTF8.GetBytes(text);
                    cs.Write(data, 0, data.Length);
                }
                return Convert.ToBase64String(ms.ToArray());
            }
        }

        /// <summary>
        /// Dešifruje správu kľúčom sedenia klienta; neznámy klient alebo iný kľúč dá null.
        /// </summary>
        public string Decrypt(byte[] client, string message)
        {
            var session = GetSession(client);
            if (session == null || string.IsNullOrEmpty(message))
                return null;

            try
            {
                var data = Convert.FromBase64String(message);
                using (var aes = CreateAes(session.Key))
                {
                    var iv = new byte[16];
                    // Array.Copy throws when the data is shorter than 16 bytes, and the catch
                    // returns null.
                    Array.Copy(data, iv, iv.Length);
                    aes.IV = iv;
                    using (var decryptor = aes.CreateDecryptor())
                    {
                        var plain = decryptor.TransformFinalBlock(data, iv.Length, data.Length - iv.Length);
                        // The strict UTF-8 decoder (throwOnInvalid true) turns invalid byte
                        // sequences into an exception and so into null, rather than replacement
                        // characters.
                        return new UTF8Encoding(false, true).GetString(plain);
                    }
                }
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Ukončí sedenie klienta.
        /// </summary>
        public void ProcessGoodBye(byte[] client)
        {
            if (client != null)
                _sessions.TryRemove(Convert.ToBase64String(client), out _);
        }

        /// <summary>
        /// Mená pripojených klientov.
        /// </summary>
        public List<string> GetAllConnectedClients()
        {
            // A snapshot of names at call time. A name appears once per open session, so a client
            // that introduced itself several times appears several times.
            return _sessions.Values.Select(s => s.Name).ToList();
        }

        private Session GetSession(byte[] client)
        {
            if (client == null)
                return null;
            _sessions.TryGetValue(Convert.ToBase64String(client), out Session session);
            return session;
        }

        /// <summary>
        /// CBC with PKCS7 and a 32-byte key; the client's Aes.Create defaults must agree with these
        /// settings.
        /// </summary>
        private static Aes CreateAes(byte[] key)
        {
            var aes = Aes.Create();
            aes.KeySize = 256;
            aes.Mode = CipherMode.CBC;
            aes.Padding = PaddingMode.PKCS7;
            aes.Key = key;
            return aes;
        }
    }
}
