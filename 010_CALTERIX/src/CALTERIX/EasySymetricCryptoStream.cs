using System;
using System.Text;
using System.IO;
using System.Security.Cryptography;
using System.IO.Compression;
using StringUtils = CALTERIX.StringUtils;
using ConvertUtils = CALTERIX.ConvertUtils;

namespace CALTERIX
{
    /// <summary>
    /// This class can be used to wrap a Stream to provide easily accessible Compression and Encryption.  All writes to this stream cannot be read
    /// without this class correctly and decrypting and decompressing the encrypted form, and vice versa: you cannot write uneccrypted data to
    /// an Encrypt_Stream() and expect correct decrypted/decompressed data out.
    /// 
    /// The encrypts and compresses in the appropriate order (Encrypt( Compress()))
    /// 
    /// Supports both raw (instantiate with your own stream),
    /// or filemode (instantiate with a filename & mode).. 
    /// where Write()ing data to this stream automatically
    /// writes data to the filename specified in constructor
    /// </summary>
    public class EasySymetricCryptoStream : IDisposable
    {
        public enum ModeID { Encrypt, Decrypt }

        private Stream File_Stream;
        private CryptoStream Crypto_Stream;
        private DeflateStream Deflate_Stream;

        public Stream Stream { get { return Is_Compressed ? (Stream)Deflate_Stream : Crypto_Stream ; } }
        public ModeID Mode { get { return _Mode; } }
        ModeID _Mode;

        public bool Is_Compressed { get { return Deflate_Stream != null; } }

        /// <summary>
        /// Creates a file-based stream
        /// </summary>
        /// <param name="mode"></param>
        /// <param name="key"></param>
        /// <param name="file"></param>
        public EasySymetricCryptoStream(ModeID mode, string key,string file, bool use_compression)
        {
            Stream stream;
            if (mode == ModeID.Encrypt)
                stream = new FileStream(file, System.IO.FileMode.Create, FileAccess.Write);
            else stream = new FileStream(file, System.IO.FileMode.Open, FileAccess.Read);

            Construct(mode, key, stream, use_compression);
        }

        public EasySymetricCryptoStream(ModeID mode, string key, Stream stream, bool use_compression)
        {
            Construct(mode, key, stream, use_compression);
        }

        public static EasySymetricCryptoStream Encrypter(string key, string outfile, bool compress)
        {
            return new EasySymetricCryptoStream(ModeID.Encrypt, key, outfile, compress);
        }

        public static EasySymetricCryptoStream Encrypter(string key, Stream stream, bool compress)
        {
            return new EasySymetricCryptoStream(ModeID.Encrypt, key, stream, compress);
        }
        public static EasySymetricCryptoStream Decrypter(string key, string infile, bool compressed)
        {
            return new EasySymetricCryptoStream(ModeID.Decrypt, key, infile, compressed);
        }
        public static EasySymetricCryptoStream Decrypter(string key, Stream stream, bool compressed)
        {
            return new EasySymetricCryptoStream(ModeID.Decrypt, key, stream, compressed);
        }
        

        /// <summary>
        /// closes everything
        /// </summary>
        public void Close()
        {
            if (Mode == ModeID.Encrypt)
            {
                if (Is_Compressed) Deflate_Stream.Close();
                Crypto_Stream.Close();
                File_Stream.Close();
            }
            else
            {
                File_Stream.Close();
                Crypto_Stream.Close();
                if (Is_Compressed) Deflate_Stream.Close();
            }
        }

        private static Rfc2898DeriveBytes Gen_Key(SymmetricAlgorithm algo, string key)
        {
            byte[] salt = System.Text.Encoding.ASCII.GetBytes("Example Vendor Product Salt");

            return new Rfc2898DeriveBytes(Get_Legal_Key(algo, key), salt);

        }
        /// <summary>
        /// returns an instance of DES initialized with the Salt
        /// </summary>
        /// <returns></returns>
        private static DESCryptoServiceProvider Create_Algorithm(string key)
        {
            DESCryptoServiceProvider des = new DESCryptoServiceProvider();

            Rfc2898DeriveBytes deriveBytes = Gen_Key(des, key);

            des.Key = deriveBytes.GetBytes(des.KeySize / 8);
            des.IV = deriveBytes.GetBytes(des.BlockSize / 8);

            return des;
        }

        private static ICryptoTransform Create_Encryptor(string key)
        {
            return Create_Algorithm(key).CreateEncryptor();
        }

        private static ICryptoTransform Create_Decryptor(string key)
        {
            return Create_Algorithm(key).CreateDecryptor();
        }

        private static string Get_Legal_Key(SymmetricAlgorithm algo,string key)
        {
            if (algo.LegalKeySizes.Length > 0)
            {
                // Key needs to match the required key size, so
                // adjust it accordingly

                int keySize = key.Length * 8;
                int minSize = algo.LegalKeySizes[0].MinSize;
                int maxSize = algo.LegalKeySizes[0].MaxSize;
                int skipSize = algo.LegalKeySizes[0].SkipSize;

                if (keySize > maxSize)
                {
                    // Extra key larger than needed..
                    // Truncate it.

                    key = key.Substring(0, maxSize / 8);
                }
                else if (keySize < maxSize)
                {
                    if (keySize <= minSize)
                    {
                        // Requested key is smaller than minimum, so
                        // set it to the minimum

                        keySize = minSize;
                    }
                    else
                    {
                        // Find the closest legal size to this key

                        keySize = keySize - (keySize % skipSize) + skipSize;
                    }

                    if (key.Length * 8 < keySize)
                    {
                        // Key not large enough, so pad it out
                        // with the '*' character

                        key = key.PadRight(keySize / 8, '*');
                    }
                }
            }
            return key;
        }

        private void Construct(ModeID mode, string key, Stream stream, bool use_compression)
        {
            _Mode = mode;
            if (mode == ModeID.Encrypt)
            {
                ICryptoTransform encrypt = Create_Encryptor(key);

                File_Stream = stream;

                Crypto_Stream = new CryptoStream(File_Stream, encrypt, CryptoStreamMode.Write);

                if (!use_compression) return;

                Deflate_Stream = new DeflateStream(Crypto_Stream, CompressionMode.Compress, false);
            }

            else
            {
                ICryptoTransform decrypt = Create_Decryptor(key);

                File_Stream = stream;

                Crypto_Stream = new CryptoStream(File_Stream, decrypt, CryptoStreamMode.Read);

                if (use_compression) Deflate_Stream = new DeflateStream(Crypto_Stream, CompressionMode.Decompress, false);
            }
        }

        #region IDisposable Members

        public void Dispose()
        {
            // Close disposes the streams in the order the mode needs: when encrypting, the file
            // must stay open until the compressor and cipher have flushed into it.
            Close();
        }

        #endregion
    }
}
