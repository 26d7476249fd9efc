/*
 * Encrypts and decrypts strings with DES, using one key and IV held by a single static provider,
 * and exchanges the ciphertext as Base64 text. Encryption writes the text through a StreamWriter
 * into a CryptoStream backed by a memory stream. Decryption reverses those steps with a
 * StreamReader.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using Criptografia.Dominio.Interfaces;

namespace Criptografia.Servico
{
    public class CriptografiaService : ICriptografiaService
    {
        /// <summary>
        /// Shared by every instance; each call makes its own encryptor or decryptor from it.
        /// </summary>
        private static readonly DESCryptoServiceProvider DesCryptoServiceProvider = new DESCryptoServiceProvider()
        {
            Key = Encoding.ASCII.GetBytes("KEY_HERE"),
            IV = Encoding.ASCII.GetBytes("KEY_HERE")
        };

        public string CriptografarString(string texto)
        {
            // Null or empty input throws, so an empty value cannot be encrypted.
            if (string.IsNullOrEmpty(texto))
                throw new ArgumentNullException("Sem Valores para criptografia!");

            var ms = new MemoryStream();
            ICryptoTransform desEncrypt = DesCryptoServiceProvider.CreateEncryptor();
            var encryptStream = new CryptoStream(ms, desEncrypt, CryptoStreamMode.Write);
            var sw = new StreamWriter(encryptStream);

            sw.Write(texto);
            sw.Flush();
            // FlushFinalBlock writes the padded last block; without it the ciphertext would lack
            // its final block and could not be decrypted.
            encryptStream.FlushFinalBlock();
            sw.Flush();

            // GetBuffer returns the whole internal buffer, which can be longer than the data, so
            // ms.Length limits the Base64 output to the bytes written.
            return Convert.ToBase64String(ms.GetBuffer(), 0, (int) ms.Length);
        }

        public string DescriptografarString(string cryptedString)
        {
            // Input must be Base64 produced with the same key and IV; otherwise FromBase64String
            // or the decryption throws.
            var ms = new MemoryStream(Convert.FromBase64String(cryptedString));
            ICryptoTransform desDecrypt = DesCryptoServiceProvider.CreateDecryptor();
            var decryptStream = new CryptoStream(ms, desDecrypt, CryptoStreamMode.Read);
            var sr = new StreamReader(decryptStream);

            return sr.ReadToEnd();
        }
    }
}
