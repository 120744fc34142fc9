/*
 * Turns RSA keys from several sources into XML key strings, and uses them to sign, verify, encrypt
 * and decrypt strings, streams and files; it also models licences made of modules and reads signed
 * XML from the registry and key XML from assembly resources. Every key source class fills the
 * inherited m_XmlKey field in its constructor, and the Provider property builds a new
 * RSACryptoServiceProvider from that text on each access. CCryptoServiceProvider and
 * CFileCryptoProvider take any ISNCryptoService and call its Provider for each operation.
 * CLicenseProvider subclasses supply item lookups and module readers, and Read copies the licence
 * fields and builds one CLicenseModule per index. Most failures are caught and become null, empty
 * or false results rather than exceptions.
 */
using System;
using System.IO;
using System.Reflection;
using System.Globalization;
using System.Xml;
using System.Security.Cryptography;
using Microsoft.Win32;

using LANTAVIA.Libraries.Core;

namespace LANTAVIA.Libraries.Signature
{

	#region CXmlCryptoService

	/// <summary>
	/// Base key source: holds an RSA key as XML text and turns it into a provider on demand;
	/// subclasses only differ in how they fill m_XmlKey.
	/// </summary>
	public class CXmlCryptoService : ISNCryptoService
	{

		#region member

		/// <summary>
		/// RSA key in the XML form accepted by FromXmlString; empty means no usable key, and
		/// Provider then returns null.
		/// </summary>
		protected string m_XmlKey = string.Empty;

		#endregion

		#region constructors/destructors

		/// <summary>
		/// Lets subclasses start with an empty key and set m_XmlKey from their own constructors.
		/// </summary>
		protected CXmlCryptoService()
		{
		}

		public CXmlCryptoService(string xmlKey)
		{
			m_XmlKey = xmlKey;
		}

		/// <summary>
		/// With fromFile set, source is a path to an XML key file, otherwise it is the key XML
		/// itself.
		/// </summary>
		public CXmlCryptoService(string source, bool fromFile)
		{
			if (fromFile)
			{
				try
				{
					// A missing file or any load failure leaves m_XmlKey empty, so a bad path
					// shows up later as a null Provider and not as an exception here.
					if (!File.Exists(source))
						return;

					XmlDocument xmlDoc = new XmlDocument();
					// With no resolver, external references in the loaded document are not
					// fetched.
					xmlDoc.XmlResolver = null;
					xmlDoc.Load(source);
					// InnerXml re-serialises the whole document, so the stored key is the file's
					// markup as text.
					m_XmlKey = xmlDoc.InnerXml;
				}
				catch (Exception)
				{
				}
			}
			else
				m_XmlKey = source;
		}


		#endregion
		#region protected methods

		/// <summary>
		/// Enumeration of key number.
		/// </summary> 
		protected enum KeyNumber
		{
			/// <summary>
			/// Encrypting and decrypting.
			/// </summary>
			Exchange = 1,

			/// <summary>
			/// Signing and verifying.
			/// </summary>
			Signature = 2,
		}; // enum KeyNumber

		/// <summary>
		/// Create provider from the given public or private xml key.
		/// </summary>
		/// <param name="xmlKey">String containing either the public or the private key as xml.</param>
		/// <returns>RSACryptoServiceProvider using the public or private key from the string.</returns>
		protected System.Security.Cryptography.RSACryptoServiceProvider CreateProvider(string xmlKey)
		{
			// Reference comparison with string.Empty also matches any empty string here because of
			// the equality operator on strings; a null key skips this check and lands in the catch
			// below.
			if (xmlKey == string.Empty)
				return null;

			try
			{
				// A fresh provider per call: callers get their own instance, and nothing is cached
				// between calls.
				RSACryptoServiceProvider rsaCsp = new RSACryptoServiceProvider();
				// Malformed XML or a key that does not parse throws here, and the catch turns it
				// into a null result.
				rsaCsp.FromXmlString(xmlKey);
				return rsaCsp;
			}
			catch (Exception)
			{
			}

			return null;
		} // CreateProvider(string xmlKey)


        #endregion
        #region public serialization functions

        /// <summary>
        /// Converts the key to an xml document.
        /// </summary>
        /// <param name="filenname">The file the key is saved to.</param>
        /// <param name="publicOnly">True to export only the public key.</param>
        /// <returns>An xml document containing the key.</returns>
        public XmlDocument ToXmlDoc(string filenname, bool publicOnly)
        {
            // Provider parses m_XmlKey again; with no usable key, null is returned and no file is
            // written.
            RSACryptoServiceProvider provider = Provider;
            if (provider == null)
                return null;

            // ToXmlString(true) includes the private parts, so publicOnly false needs a private
            // key; with only a public key loaded the provider throws, and nothing here catches it.
            string sKey = provider.ToXmlString(!publicOnly);

            XmlDocument xmlDoc = new XmlDocument();
            // The key string is parsed into a document so it can be both saved and returned.
            xmlDoc.Load(new XmlTextReader(new StringReader(sKey)));
            // Save overwrites filenname if it already exists.
            xmlDoc.Save(filenname);
            return xmlDoc;
        } // ToXmlDoc(string filenname, bool publicOnly)


        #endregion
        #region public properties

        /// <summary>
        /// Gets the RSA crypto service provider for this object.
        /// </summary>
        public RSACryptoServiceProvider Provider
        {
            // Each read builds a new provider, so repeated access repeats the XML parse.
            get { return CreateProvider(m_XmlKey); }
        } // Provider


        #endregion

    } // CXmlCryptoService

	#endregion

	#region CXmlResourceCryptoService

	/// <summary>
	/// Key source whose XML text is an embedded resource in another assembly.
	/// </summary>
	public class CXmlResourceCryptoService : CXmlCryptoService
	{

        #region constructors/destructors

		/// <summary>
		/// Loads the named assembly with the version and public key token from sateliteInfo; if
		/// loading fails the reader has no assembly and ReadXml leaves the key empty.
		/// </summary>
		public CXmlResourceCryptoService(string assemblyName, CSateliteInfo sateliteInfo, string keyName)
		{
            CResourceStreamReader reader = new CResourceStreamReader(assemblyName, sateliteInfo);
            m_XmlKey = reader.ReadXml(keyName);
		}

		public CXmlResourceCryptoService(CSateliteInfo sateliteInfo, string keyName)
		{
			CResourceStreamReader reader = new CResourceStreamReader(sateliteInfo);
			// The resource name is keyName combined with MainNamespace; the reader's Contains also
			// retries under SateliteNamespace if that exact name is not found.
			m_XmlKey = reader.ReadXml(sateliteInfo.MainNamespace, keyName);
		}

        #endregion

    } // CXmlResourceCryptoService
  
    #endregion

	#region CContainerCryptoService

	/// <summary>
	/// Key source reading the key pair held in a named key container of the machine key store.
	/// </summary>
	public class CContainerCryptoService : CXmlCryptoService
	{

		#region constructors/destructors

		protected CContainerCryptoService()
		{
		}

		/// <summary>
		/// publicOnly false exports the private parts as well.
		/// </summary>
		public CContainerCryptoService(string containerName, bool publicOnly)
		{
			m_XmlKey = ReadXmlKey(containerName, publicOnly);
		}

		public CContainerCryptoService(string containerName)
			: this(containerName, false)
		{
		}


		#endregion
		#region protected methods

		/// <summary>
		/// Returns the container's key as XML, or an empty string if opening or exporting fails.
		/// </summary>
		protected string ReadXmlKey(string containerName, bool publicOnly)
		{
			try
			{
				// The constructor argument is the provider type, here the value 1 taken from
				// KeyNumber.Exchange; the key number itself is set to 2 two lines below.
				CspParameters parms = new CspParameters((Int32)KeyNumber.Exchange);
				// Uses the machine-wide store, not the current user's store.
				parms.Flags = CspProviderFlags.UseMachineKeyStore;
				parms.KeyContainerName = containerName;
				parms.KeyNumber = (Int32)KeyNumber.Signature;

				// Without the UseExistingKey flag, the provider creates a new key in a container
				// of that name if none exists, so an unknown name still yields a key.
				RSACryptoServiceProvider rsaCsp = new RSACryptoServiceProvider(parms);
				// ToXmlString(true) fails for a container holding only a public key; the catch
				// then returns an empty string.
				return rsaCsp.ToXmlString(!publicOnly);
			}
			catch (Exception)
			{
			}

			return string.Empty;
		} // ReadXmlKey(string containerName, bool publicOnly)


		#endregion

	} // CContainerCryptoService

	#endregion

	#region CSnkFileCryptoService

	/// <summary>
	/// Key source that parses a strong-name key blob, either a file with a full key pair or a
	/// public key buffer, into RSA parameters and then XML.
	/// </summary>
	public class CSnkFileCryptoService : CXmlCryptoService
	{

		#region constants

		/// <summary>
		/// Offsets of the four-byte marker that tells the layout: offset 8 in a private key pair
		/// blob, offset 20 in a 160-byte public key blob.
		/// </summary>
		public const Int32 _magic_priv_idx = 8;
		public const Int32 _magic_pub_idx = 20;
		public const Int32 _magic_size = 4;

		#endregion
		#region constructors/destructors

		protected CSnkFileCryptoService()
		{
		}

		public CSnkFileCryptoService(string fileName, bool publicOnly)
		{
			m_XmlKey = ReadXmlKey(fileName, publicOnly);
		}

		public CSnkFileCryptoService(byte[] snkPublicKey)
		{
			m_XmlKey = ReadXmlKey(snkPublicKey);
		}

		public CSnkFileCryptoService(string fileName)
			: this(fileName, false)
		{
		}


		#endregion
		#region protected methods

		#region protected static methods

		/// <summary>
		/// Returns a new array of size bytes taken from source at idx, or null when source is null
		/// or too short.
		/// </summary>
		protected static byte[] BlockCopy(byte[] source, Int32 idx, Int32 size)
		{
			// Example: a 160-byte source with idx 32 and size 128 ends exactly at 160 and is
			// copied; idx 33 would need 161 bytes and gives null.
			if (source == null || source.Length < idx + size)
				return null;

			byte[] target = new byte[size];
			System.Buffer.BlockCopy(source, idx, target, 0, size);
			return target;
		} // BlockCopy(byte[] source, Int32 idx, Int32 size)

		/// <summary>
		/// Only the length decides whether the buffer is treated as a public key blob; any other
		/// length is treated as a private key pair.
		/// </summary>
		public static Boolean SnkBufIsPubLength(byte[] keypair)
		{
			if (keypair == null)
				return false;

			// 160 bytes is exactly what FigureParams reads for a public key: 32 header bytes, as
			// traced there, plus a 128-byte modulus.
			return (keypair.Length == 160);
		} // SnkBufIsPubLength(byte[] keypair)

		/// <summary>
		/// Compares the four bytes at offset 20 with a fixed marker; used for public key blobs.
		/// </summary>
		protected static Boolean CheckRSA1(byte[] pubkey)
		{
			byte[] check = { 0x52, 0x53, 0x41, 0x31 };
			return (CheckMagic(pubkey, check, _magic_pub_idx));
		} // CheckRSA1(byte[] pubkey)

		/// <summary>
		/// Compares the four bytes at offset 8 with a different fixed marker; used for private key
		/// pair blobs.
		/// </summary>
		protected static Boolean CheckRSA2(byte[] pubkey)
		{
			byte[] check = { 0x52, 0x53, 0x41, 0x32 };
			return (CheckMagic(pubkey, check, _magic_priv_idx));
		} // CheckRSA2(byte[] pubkey)

		/// <summary>
		/// Returns false when the buffer is too short to hold four bytes at idx, so short input
		/// never throws here.
		/// </summary>
		protected static Boolean CheckMagic(byte[] keypair, byte[] check, Int32 idx)
		{
			byte[] magic = BlockCopy(keypair, idx, _magic_size);
			if (magic == null)
				return false;

			for (Int32 i = 0; i < _magic_size; i++)
			{
				if (check[i] != magic[i])
					return false;
			}
			return true;
		} // CheckMagic(byte[] keypair, byte[] check, Int32 idx)

		/// <summary>
		/// Maps the blob's fields to RSAParameters; any marker mismatch or empty input returns an
		/// empty parameter set.
		/// </summary>
		protected static RSAParameters FigureParams(byte[] keypair)
		{
			RSAParameters pars = new RSAParameters();

			if (keypair == null || keypair.Length < 1)
				return pars;

			// A 160-byte buffer must carry the public marker; any other length must carry the
			// private marker.
			Boolean pubOnly = SnkBufIsPubLength(keypair);
			if (pubOnly && !CheckRSA1(keypair))
				return pars;

			if (!pubOnly && !CheckRSA2(keypair))
				return pars;

			// Public layout: 20 + 4 = 24, then four bit-length bytes are skipped, so the exponent
			// sits at 28 to 31 and the modulus at 32 to 159.
			Int32 pos = (pubOnly ? _magic_pub_idx : _magic_priv_idx) + _magic_size;
			Int32 len = _magic_size;
			// skip the bit length
			pos += len;
			// The blob stores numbers least significant byte first while RSAParameters wants most
			// significant first, so each field is reversed after copying.
			pars.Exponent = BlockCopy(keypair, pos, len);
			Array.Reverse(pars.Exponent);

			pos += len;
			len = 128;
			// The field sizes here are fixed for a 1024-bit key: 128 bytes for modulus and D, 64
			// for each half-size value.
			pars.Modulus = BlockCopy(keypair, pos, len);
			Array.Reverse(pars.Modulus);
			// A public key blob ends after the modulus; the private fields below stay null.
			if (pubOnly)
				return pars;

			pos += len;
			len = 64;
			// Private layout: marker at 8, exponent at 16, modulus at 20 to 147, so P starts at
			// 148, then Q at 212, DP at 276, DQ at 340 and InverseQ at 404.
			pars.P = BlockCopy(keypair, pos, len);
			Array.Reverse(pars.P);

			pos += len;
			len = 64;
			pars.Q = BlockCopy(keypair, pos, len);
			Array.Reverse(pars.Q);

			pos += len;
			len = 64;
			pars.DP = BlockCopy(keypair, pos, len);
			Array.Reverse(pars.DP);

			pos += len;
			len = 64;
			pars.DQ = BlockCopy(keypair, pos, len);
			Array.Reverse(pars.DQ);

			pos += len;
			len = 64;
			pars.InverseQ = BlockCopy(keypair, pos, len);
			Array.Reverse(pars.InverseQ);

			pos += len;
			len = 128;
			// D takes bytes 468 to 595, so a full key pair blob needs 596 bytes; a shorter one
			// gives null from BlockCopy, Array.Reverse(null) throws, and ReadXmlKey's catch
			// returns an empty key.
			pars.D = BlockCopy(keypair, pos, len);
			Array.Reverse(pars.D);

			// A private result holds all eight fields, which ImportParameters needs to load a
			// private key.
			return pars;
		} // FigureParams(byte[] keypair)

		#endregion

		/// <summary>
		/// Reads a key blob file and returns its key as XML, or an empty string when the file is
		/// missing or anything fails.
		/// </summary>
		protected string ReadXmlKey(string fileName, bool publicOnly)
		{
			FileStream fs = null;
			BinaryReader reader = null;
			try
			{
				if (!File.Exists(fileName))
					return string.Empty;

				fs = new FileStream(fileName, FileMode.Open, FileAccess.Read);
				reader = new BinaryReader(fs);
				// The whole file is read in one call.
				byte[] sn = reader.ReadBytes((Int32)fs.Length);

				RSAParameters pars = FigureParams(sn);
				CspParameters cp = new CspParameters((Int32)KeyNumber.Exchange);
				cp.KeyNumber = (Int32)KeyNumber.Signature;
				// Created with a 1024-bit size that matches the fixed field sizes in FigureParams;
				// ImportParameters then replaces the key.
				RSACryptoServiceProvider rsaCsp = new RSACryptoServiceProvider(1024, cp);
				rsaCsp.ImportParameters(pars);

				// publicOnly false exports the private parts, which works only when the file held
				// a full key pair.
				return rsaCsp.ToXmlString(!publicOnly);
			}
			catch (Exception)
			{
			}

			if (fs != null) fs.Close();
			if (reader != null) reader.Close();
			return string.Empty;
		} // ReadXmlKey(string fileName, bool publicOnly)

		/// <summary>
		/// Builds a public key from a raw buffer by taking its modulus only; the exponent is kept
		/// from a freshly generated key.
		/// </summary>
		protected string ReadXmlKey(byte[] snkPublicKey)
		{
			try
			{
				// A 1024-bit key is generated only to get a parameter set with a 128-byte Modulus
				// array to overwrite.
				RSACryptoServiceProvider rsaCsp = new RSACryptoServiceProvider(1024);
				RSAParameters pars = rsaCsp.ExportParameters(false);

				// A copy is reversed so the caller's buffer is left as it was.
				byte[] nbuf = (byte[])snkPublicKey.Clone();
				Array.Reverse(nbuf);
				// Copies the first 128 bytes of the reversed buffer, which are the last 128 bytes
				// of the input; for a 160-byte public blob that is bytes 32 to 159, the modulus. A
				// shorter buffer throws, and the catch returns an empty string.
				Array.Copy(nbuf, pars.Modulus, pars.Modulus.Length);
				rsaCsp.ImportParameters(pars);

				return rsaCsp.ToXmlString(false);
			}
			catch (Exception)
			{
			}

			return string.Empty;
		} // ReadXmlKey(byte[] snkPublicKey)


        #endregion

    } // CSnkFileCryptoService

	#endregion

	#region CCryptoServiceProvider

	/// <summary>
	/// Signs, verifies, encrypts and decrypts streams and strings with the provider of an
	/// ISNCryptoService.
	/// </summary>
	public class CCryptoServiceProvider
	{

		#region constructors/destructors

		public CCryptoServiceProvider()
		{
			m_Buffer = new byte[1024];
		}


		#endregion
		#region member

		/// <summary>
		/// Padding flag passed to every Encrypt and Decrypt call; nothing here changes it, so
		/// PKCS#1 v1.5 padding is used.
		/// </summary>
		private bool m_OAEPPadding = false;
		private byte[] m_Buffer = null;

		#endregion
		#region protected methods

		protected delegate byte[] CryptDelegate(byte[] buffer, bool bOAEPPadding);

		/// <summary>
		/// Feeds sourceStream to pCryptFunc in chunks of size bytes and writes each result to
		/// targetStream one after another, returning false when anything throws.
		/// </summary>
		protected bool CryptStream(Stream sourceStream, Stream targetStream, CryptDelegate pCryptFunc, int size)
		{
			BinaryReader reader = null;
			BinaryWriter writer = null;
			bool bReady = false;
			try
			{
				reader = new BinaryReader(sourceStream);
				writer = new BinaryWriter(targetStream);

				int count = 0;
				byte[] buffer = new byte[size];
				byte[] tempbuf = buffer;
				// Read returns 0 at the end of the stream, which ends the loop; an empty source
				// therefore writes nothing and still succeeds.
				while ((count = reader.Read(buffer, 0, buffer.Length)) > 0)
				{
					// A read shorter than the current chunk array is copied into an array of
					// exactly count bytes before being passed on.
					if (count != tempbuf.Length)
					{
						tempbuf = new byte[count];
						System.Buffer.BlockCopy(buffer, 0, tempbuf, 0, count);
					}

					// Each chunk is handled as a separate RSA operation, so the output is a series
					// of key-sized blocks.
					byte[] crypted = pCryptFunc(tempbuf, m_OAEPPadding);
					writer.Write(crypted, 0, crypted.Length);
				}

				bReady = true;
			}
			catch (Exception)
			{
			}

			// Closing the reader and writer also closes sourceStream and targetStream, so callers
			// cannot reuse them; on failure targetStream may already hold part of the output.
			if (reader != null) reader.Close();
			if (writer != null) writer.Close();

			return bReady;
		} // CryptStream(Stream sourceStream, Stream targetStream, CryptDelegate pCryptFunc, int size)

		/// <summary>
		/// Same as CryptStream, but passes the whole stream to pCryptFunc in one call, so the input
		/// must fit in a single RSA block.
		/// </summary>
		protected bool CryptStreamX(Stream sourceStream, Stream targetStream, CryptDelegate pCryptFunc)
		{
			BinaryReader reader = null;
			BinaryWriter writer = null;
			bool bReady = false;
			try
			{
				reader = new BinaryReader(sourceStream);
				writer = new BinaryWriter(targetStream);

				// Length of the underlying stream, so the stream must support seeking and is read
				// from its current position.
				int size = (int)reader.BaseStream.Length;
				byte[] crypted = pCryptFunc(reader.ReadBytes(size), m_OAEPPadding);
				writer.Write(crypted, 0, crypted.Length);

				bReady = true;
			}
			catch (Exception)
			{
			}

			if (reader != null) reader.Close();
			if (writer != null) writer.Close();

			return bReady;
		} // CryptStreamX(Stream sourceStream, Stream targetStream, CryptDelegate pCryptFunc)


		#endregion
		#region public static methods

		/// <summary>
		/// Writes the string with BinaryWriter, which puts a length prefix in front of the UTF-8
		/// bytes; signatures made from this stream cover that prefix too.
		/// </summary>
		public static Stream StringToStream(string toStream)
		{
			MemoryStream stream = new MemoryStream();
			BinaryWriter bw = new BinaryWriter(stream);
			// The stream is left at its end; Sign and Verify reset Position to 0 before reading.
			bw.Write(toStream);
			return stream;
		} // Stream StringToStream(string toStream)

		public static string ByteArrayToString(byte[] toString)
		{
            return CByteArrayConverter.ToBase64String(toString);
		} // ByteArrayToString(byte[] toString)

		public static byte[] StringToByteArray(string toBytes)
		{
            return CByteArrayConverter.FromBase64String(toBytes);
		} // StringToByteArray(string toBytes)


		#endregion
		#region public methods

		/// <summary>
		/// Signs the whole stream with SHA-1 using privateKey's provider; returns null when there
		/// is no key or signing throws.
		/// </summary>
		public byte[] Sign(Stream stream, ISNCryptoService privateKey)
		{
			try
			{
				// Resets the position so content written just before, as with StringToStream, is
				// hashed from the start.
				stream.Position = 0;
				RSACryptoServiceProvider prov = privateKey.Provider;
				// SignData with a public-only key throws, and the catch then gives null.
				if (prov != null)
					return prov.SignData(stream, new SHA1CryptoServiceProvider());
			}
			catch (Exception)
			{
			}
			return null;
		} // byte[] Sign(Stream stream, ISNCryptoService privateKey)

		public byte[] Sign(string toSign, ISNCryptoService privateKey)
		{
			return Sign(StringToStream(toSign), privateKey);
		} // Sign(string toSign, ISNCryptoService privateKey)

		/// <summary>
		/// Checks a SHA-1 signature over the whole stream; returns false for a missing key, a
		/// mismatch or any exception.
		/// </summary>
		public bool Verify(Stream stream, ISNCryptoService publicKey, byte[] signature)
		{
			BinaryReader reader = null;
			Boolean bVerified = false;

			try
			{
				RSACryptoServiceProvider prov = publicKey.Provider;
				if (prov == null)
					return false;

				reader = new BinaryReader(stream);
				// Reads from the start whatever the current position is, so the stream must
				// support seeking.
				reader.BaseStream.Position = 0;
				int cnt = (int)reader.BaseStream.Length;
				byte[] toVerify = reader.ReadBytes(cnt);
				// The data must be byte-for-byte what was signed; the string overload only matches
				// signatures made over StringToStream output.
				bVerified = prov.VerifyData(toVerify, new System.Security.Cryptography.SHA1CryptoServiceProvider(), signature);
			}
			catch (Exception)
			{
			}

			// Closing the reader also closes the stream passed in.
			if (reader != null) reader.Close();

			return bVerified;
		} // bool Verify(Stream stream, ISNCryptoService publicKey, byte[] signature)

		public bool Verify(string toVerify, ISNCryptoService publicKey, byte[] signature)
		{
			return Verify(StringToStream(toVerify), publicKey, signature);
		} // bool Verify(string toVerify, ISNCryptoService publicKey, byte[] signature)

		/// <summary>
		/// Encrypts with the public key in blocks sized for the key.
		/// </summary>
		public bool Encrypt(Stream sourceStream, Stream targetStream, ISNCryptoService publicKey)
		{
			RSACryptoServiceProvider prov = publicKey.Provider;
			if (prov == null)
				return false;
			// Each plaintext chunk is key bytes minus 42; a 1024-bit key gives 128 - 42 = 86 bytes
			// per chunk, and each chunk turns into one 128-byte block.
			int size = prov.KeySize / 8 - 42;
			return this.CryptStream(sourceStream, targetStream, new CryptDelegate(prov.Encrypt), size);
		} // Encrypt(Stream sourceStream, Stream targetStream, ISNCryptoService publicKey)

		/// <summary>
		/// Reverses Encrypt: needs the private key and the block series written by Encrypt with the
		/// matching key.
		/// </summary>
		public bool Decrypt(Stream sourceStream, Stream targetStream, ISNCryptoService privateKey)
		{
			RSACryptoServiceProvider prov = privateKey.Provider;
			if (prov == null)
				return false;
			// Each ciphertext block is exactly key bytes long, 128 for a 1024-bit key, so the
			// source is read in those block sizes.
			int size = prov.KeySize / 8;
			return this.CryptStream(sourceStream, targetStream, new CryptDelegate(prov.Decrypt), size);
		} // Decrypt(Stream sourceStream, Stream targetStream, ISNCryptoService privateKey)


        #endregion

    } // CCryptoServiceProvider

	#endregion

	#region CFileCryptoProvider

	/// <summary>
	/// File-path front end for CCryptoServiceProvider; a missing source file gives null or false
	/// without opening anything.
	/// </summary>
	public class CFileCryptoProvider: CCryptoServiceProvider
	{

		#region constructors/destructors
		
		public CFileCryptoProvider()
		{
		}


        #endregion
        #region public methods

        /// <summary>
        /// The using block closes the file even though the base Sign does not.
        /// </summary>
        public byte[] Sign(string filename, ISNCryptoService privateKey)
		{
			if (!File.Exists(filename))
				return null;

			using (Stream stream = File.OpenRead(filename))
				return base.Sign(stream, privateKey);
		} // Sign(string filename, ISNCryptoService privateKey)

		public bool Verify(string filename, ISNCryptoService publicKey, byte[] signature)
		{
			if (!File.Exists(filename))
				return false;

			// The stream is handed to base Verify, whose reader closes it once it has been
			// created.
			Stream stream = File.OpenRead(filename);
			return base.Verify(stream, publicKey, signature);
		} // Verify(string filename, ISNCryptoService publicKey, byte[] signature)

		public bool Encrypt(string sourceFile, string targetFile, ISNCryptoService publicKey)
		{
			if (!File.Exists(sourceFile))
				return false;

			Stream sourceStream = File.OpenRead(sourceFile);
			// File.Create makes or truncates targetFile before encryption starts, so a failed run
			// can leave a partial or empty target.
			Stream targetStream = File.Create(targetFile);
			return base.Encrypt(sourceStream, targetStream, publicKey);
		} // Encrypt(string sourceFile, string targetFile, ISNCryptoService publicKey)

		public bool Decrypt(string sourceFile, string targetFile, ISNCryptoService privateKey)
		{
			if (!File.Exists(sourceFile))
				return false;

			Stream sourceStream = File.OpenRead(sourceFile);
			Stream targetStream = File.Create(targetFile);
			return base.Decrypt(sourceStream, targetStream, privateKey);
		} // Decrypt(string sourceFile, string targetFile, ISNCryptoService privateKey)


        #endregion

    } // CFileCryptoProvider

	#endregion

	#region CLicenseInfo

	public class CLicenseInfo
	{

		#region constructors/destructors

		protected CLicenseInfo()
		{
		}

        /// <summary>
        /// Both objects are stored as given and read on each property access, so later changes to
        /// them show here.
        /// </summary>
        public CLicenseInfo(CLicense license, IAssemblyInfo assemblyInfo)
		{
			m_License = license;
			m_AssemblyInfo = assemblyInfo;
		}


        #endregion
        #region member

		private CLicense m_License = null;

        private IAssemblyInfo m_AssemblyInfo = null;


        #endregion
        #region public properties

        /// <summary>
        /// Gets the name of the product.
        /// </summary>
        public string Product
        {
            get { return m_License.Product; }
        } // Product

        /// <summary>
        /// Gets the licensed version of the product.
        /// </summary>
        public string Version
        {
            get { return m_AssemblyInfo.Version; }
        } // Version

        /// <summary>
        /// Gets the right of the licensed product.
        /// </summary>
        public string Right
        {
            // Right comes from the General module, which GetModule also returns when the licence
            // holds only a single module.
            get { return m_License.GetModule(CLicenseModule.cGeneral).Right; }
        } // Right

        /// <summary>
        /// Gets the copyright of the product.
        /// </summary>
        public string Copyright
        {
            get { return m_AssemblyInfo.Copyright; }
        } // Copyright

        /// <summary>
        /// Gets the licensor of this product (e.g. company name).
        /// </summary>
        public string Licensor
        {
            get { return m_License.Licensor; }
        } // Licensor

        /// <summary>
        /// Gets the licensee name, the owner of the product.
        /// </summary>
        public string Licensee
        {
            get { return m_License.Name; }
        } // Licensee

        /// <summary>
        /// Gets the company the product is licensed for.
        /// </summary>
        public string Company
        {
            get { return m_License.Company; }
        } // Company

        /// <summary>
        /// Gets the city of the licensee.
        /// </summary>
        public string City
        {
            get { return m_License.City; }
        } // City

        /// <summary>
        /// Gets the country of the licensee.
        /// </summary>
        public string Country
        {
            get { return m_License.Country; }
        } // Country

        /// <summary>
        /// Gets the URL of the licensor.
        /// </summary>
        public string LicensorUrl
        {
            get { return m_License.LicensorUrl; }
        } // LicensorUrl

        /// <summary>
        /// Gets the URL of the licensee.
        /// </summary>
        public string LicenseeUrl
        {
            get { return m_License.LicenseeUrl; }
        } // LicenseeUrl


        #endregion

    } // CLicenseInfo

	#endregion

	#region CLicenseModule

	/// <summary>
	/// One licence module: its type, right, licensing and expiry dates, public key, ordered list of
	/// rights and named numeric limits, all read once from an IModuleReader.
	/// </summary>
	public class CLicenseModule
	{

		#region constants

		public const string cGeneral = "General";
		private const string cPublicKey = "publickey";
		private const string cModule = "module";
		private const string cType = "type";
		private const string cRight = "right";
		private const string cDate = "date";
		private const string cLicensing = "licensing";
		private const string cExpire = "expire";
		private const string cLimits = "limits";
		public const string cUnlimited = "Unlimited";
		public const string cNever = "Never";

        #endregion
        #region constructors/destructors

		protected CLicenseModule()
		{
		}


        #endregion
        #region member

		private string m_Name = string.Empty;
		private string m_Type = string.Empty;
		/// <summary>
		/// Both dates are overwritten by the public constructor; these initial values apply only to
		/// the protected constructor.
		/// </summary>
		private DateTime m_Date = DateTime.Now;
		private DateTime m_Expire = DateTime.MinValue;
		private string m_Right = string.Empty;
		private string m_PublicKey = string.Empty;

		private string[] m_Rights = null;
		private System.Collections.IDictionary m_Limits = null;

        #endregion
        #region public constructors/destructors

		/// <summary>
		/// Reads every field from reader at construction; nothing is re-read afterwards.
		/// </summary>
		public CLicenseModule(IModuleReader reader)
		{
			m_Name = reader.Name;
			m_Type = reader.ReadLicenseItem(cType, string.Empty);
			m_Right = reader.ReadLicenseItem(cRight, string.Empty);
			// Dates use the day.month.year pattern parsed with German culture; empty text gives
			// the current time and unparseable text gives DateTime.MinValue.
			m_Date = ToDate(reader.ReadLicenseItem(cDate, cLicensing), "dd.MM.yyyy", new CultureInfo("de-DE"));
			// cNever is passed as the third argument, and ToDate maps that exact text to
			// cExpireNever, which makes IsExpired false; an empty expire date becomes now and is
			// already expired.
			m_Expire = ToDate(reader.ReadLicenseItem(cDate, cExpire, cNever), "dd.MM.yyyy", new CultureInfo("de-DE"));
			m_PublicKey = reader.ReadLicenseItem(string.Empty, cPublicKey);
			// A module without its own public key uses the licence-wide one from the reader.
			if (m_PublicKey == string.Empty)
				m_PublicKey = reader.GlobalPublicKey;
			m_Rights = reader.GetRights;
			string[] limits = reader.GetLimits;
			// Maps each limit name to its integer value; a name listed twice makes Hashtable.Add
			// throw and ends the constructor with an exception.
			m_Limits = new System.Collections.Hashtable();
			for (int i = 0; i < limits.Length; i++)
			{
				string key = limits[i];
				// Unreadable values are stored as -1, which makes IsExceeded true for any value of
				// 0 or more.
				m_Limits.Add(key, ReadLimitValue(reader, key));
			}
		}

		#endregion
		#region protected methods

		/// <summary>
		/// Culture-dependent variant; maps cNever to DateTime.MaxValue, empty to now, and a parse
		/// failure to DateTime.MinValue.
		/// </summary>
		protected DateTime ToDate(string date)
		{
			if (date == cNever)
				return cExpireNever;

			if (date == string.Empty)
				return DateTime.Now;
			try
			{
				return DateTime.Parse(date);
			}
			catch (Exception)
			{
			}
			return DateTime.MinValue;
		} // ToDate(string date)

		/// <summary>
		/// Same mapping as the other overload but with an exact format, so text like the
		/// day.month.year form parses only when it matches the pattern fully.
		/// </summary>
		protected DateTime ToDate(string date, string format, CultureInfo culturInfo)
		{
			if (date == cNever)
				return cExpireNever;

			if (date == string.Empty)
				return DateTime.Now;
			try
			{
				return DateTime.ParseExact(date, format, culturInfo);
			}
			catch (Exception)
			{
			}
			return DateTime.MinValue;
		} // ToDate(string date, string format, CultureInfo culturInfo)

		/// <summary>
		/// Reads the limit text under the limits item: cUnlimited gives int.MaxValue, a number is
		/// parsed, anything else gives -1.
		/// </summary>
		protected int ReadLimitValue(IModuleReader reader, string key)
		{
			string text = reader.ReadLicenseItem(cLimits, key);
			try
			{
                // The check is inside the try so null text also ends in the catch, as int.Parse
                // throws on null.
                if (text == cUnlimited)
					return int.MaxValue;
				return int.Parse(text);
			}
			catch (Exception)
			{
			}
			return -1;
		} // ReadLimitValue(IModuleReader reader, string key)

		/// <summary>
		/// Returns -1 for a limit the module does not define.
		/// </summary>
		protected int GetLimit(string key)
		{
			if (!m_Limits.Contains(key))
				return -1;

			return (int)m_Limits[key];
		} // GetLimit(string key)


        #endregion
        #region public properties

		public string Name
		{
			get { return m_Name; }
		} // Name

		public string Type
		{
			get { return m_Type; }
		} // Type

		public DateTime Date
		{
			get { return m_Date; }
		} // Date

		public DateTime Expire
		{
			get { return m_Expire; }
		} // Expire

		public string Right
		{
			get { return m_Right; }
		} // Right

		public string PublicKey
		{
			get { return m_PublicKey; }
		} // PublicKey

		/// <summary>
		/// Compares against the current clock on every read, so the result changes over time.
		/// </summary>
		public bool IsExpired
		{
			get { return (DateTime.Now >= m_Expire); }
		} // IsExpired


        #endregion
        #region public static members

        /// <summary>
        /// Marker for a module without an expiry; equal to DateTime.MaxValue, which DateTime.Now
        /// never reaches.
        /// </summary>
        public static readonly DateTime cExpireNever = DateTime.MaxValue;


        #endregion

        #region public methods

        /// <summary>
        /// Treats m_Rights as ordered from weakest to strongest. With the list None, Files,
        /// Resources, Both, a module owning Resources (index 2) asked for Files (index 1) gives
        /// true, and asked for Both (index 3) gives false.
        /// </summary>
        public bool IsAtLeastGranted(string right)
		{
			if (m_Rights == null)
				return false;

            // get index for the right
			int idx = Array.IndexOf(m_Rights, right); 
			if (idx < 0)
				return false;

            // get index of the owning right
            int own = Array.IndexOf(m_Rights, m_Right);
            if (own < 0)
                return false; // not found

            // owning right has to be greater or at least equal to the requested right
            return own >= idx; 
		} // IsAtLeastGranted(string right)

        /// <summary>
        /// Mirror of IsAtLeastGranted: owning Files (index 1) in that same list gives true for Both
        /// (index 3) and false for None (index 0); an unknown right on either side gives false.
        /// </summary>
        public bool IsAtMostGranted(string right)
        {
            if (m_Rights == null)
                return false;

            // get index for the right
            int idx = Array.IndexOf(m_Rights, right);
            if (idx < 0)
                return false;

            // get index of the owning right
            int own = Array.IndexOf(m_Rights, m_Right);
            if (own < 0)
                return false; // not found

            // owning right has to be less or at most equal to the requested right
            return own <= idx;
        } // IsAtMostGranted(string right)

        /// <summary>
        /// Exact match only, with no ordering.
        /// </summary>
        public bool IsGranted(string right)
		{
			return (m_Right == right);
		} // IsGranted(string right)

		/// <summary>
		/// Example: a limit of 5 gives true for 6 and false for 5; an Unlimited limit is never
		/// exceeded, while a missing or unreadable limit of -1 is exceeded by any value of 0 or
		/// more.
		/// </summary>
		public bool IsExceeded(string key, int val)
		{
			int max = GetLimit(key);
			return (val > max);
		} // IsExceeded(string key, int val)


        #endregion

    } // CLicenseModule

	#endregion

	#region CXmlSignatureModule

	/// <summary>
	/// Module type whose rights have a fixed order, None, Files, Resources, Both; reading works
	/// exactly as in the base class.
	/// </summary>
	public sealed class CXmlSignatureModule : CLicenseModule
	{

		#region constants

		public const string cNone = "None";
		public const string cFiles = "Files";
		public const string cResources = "Resources";
		public const string cBoth = "Both";
		/// <summary>
		/// Listed from weakest to strongest so the index comparisons in IsAtLeastGranted and
		/// IsAtMostGranted follow this order.
		/// </summary>
		public static readonly string[] cRights = { cNone, cFiles, cResources, cBoth };

        #endregion
        #region constructors/destructors

		public CXmlSignatureModule(IModuleReader reader)
			: base(reader)
		{
		}


		#endregion

	} // CXmlSignatureModule

	#endregion

	#region CLicense

	/// <summary>
	/// Plain licence data with read-only properties; the fields and the module table are filled by
	/// subclasses such as CLicenseProvider.
	/// </summary>
	public class CLicense
	{

		protected string m_Product = string.Empty;
		#region public properties

		public string Product
		{
			get { return m_Product; }
		} // Product

		protected string m_Licensor = string.Empty;
		public string Licensor
		{
			get { return m_Licensor; }
		} // Licensor

		protected string m_Name = string.Empty;
		public string Name
		{
			get { return m_Name; }
		} // Name

		protected string m_Company = string.Empty;
		public string Company
		{
			get { return m_Company; }
		} // Company

		protected string m_City = string.Empty;
		public string City
		{
			get { return m_City; }
		} // City

		protected string m_Country = string.Empty;
		public string Country
		{
			get { return m_Country; }
		} // Country

		protected string m_PublicKey = string.Empty;
		public string PublicKey
		{
			get { return m_PublicKey; }
		} // PublicKey

		protected string m_LicensorUrl = string.Empty;
		public string LicensorUrl
		{
			get { return m_LicensorUrl; }
		} // LicensorUrl

		protected string m_LicenseeUrl = string.Empty;
		public string LicenseeUrl
		{
			get { return m_LicenseeUrl; }
		} // LicenseeUrl


        #endregion
		#region protected member

		protected System.Collections.Hashtable m_Modules = null;

		#endregion
		#region constructors/destructors

		public CLicense()
		{
		}


		#endregion
		#region public methods

		/// <summary>
		/// Returns the module of the given name, or null when it is absent or the licence was never
		/// read.
		/// </summary>
		public CLicenseModule GetModule(string name)
		{
			// An empty name means the General module.
			if (name == string.Empty)
				name = CLicenseModule.cGeneral;

			// a licence that was never read has no modules
			if (m_Modules == null)
				return null;

			// With a single module, asking for General returns that module whatever its own name
			// is.
			if (m_Modules.Count == 1 && name == CLicenseModule.cGeneral)
			{
				System.Collections.IEnumerator iter = m_Modules.Values.GetEnumerator();
				iter.MoveNext();
				return (CLicenseModule)iter.Current;
			}
			// Hashtable lookup returns null for a missing name, so the cast gives null, not an
			// exception.
			return (CLicenseModule)m_Modules[name];
		} // CLicenseModule GetModule(string name)


        #endregion

    } // CLicense

	#endregion

	#region CLicenseProvider

	/// <summary>
	/// Base for licence sources: subclasses supply item lookup and per-module readers, and Read
	/// builds the licence from them.
	/// </summary>
	public abstract class CLicenseProvider : CLicense
	{

		#region constants

		private const string cProduct = "product";
		private const string cLicensor = "licensor";
		private const string cLicensee = "licensee";
		private const string cName = "licensee/name";
		private const string cCompany = "licensee/company";
		private const string cCity = "licensee/city";
		private const string cCountry = "licensee/country";
		private const string cUrl = "url";
		protected const string cPublicKey = "publickey";

        #endregion
        #region abstract protected members

		/// <summary>
		/// key selects an element path and attrib an attribute; an empty attrib asks for the
		/// element's own value, as the calls in Read show.
		/// </summary>
		protected abstract string ReadLicenseItem(string key, string attrib);
		protected abstract int ModuleCount { get;}
		protected abstract IModuleReader GetModuleReader(int index);


        #endregion
        #region protected methods

        /// <summary>
        /// Returns null for an index outside 0 to ModuleCount - 1.
        /// </summary>
        protected CLicenseModule ReadModule(int index)
		{
			if (index < 0 || index >= ModuleCount)
				return null;

			IModuleReader reader = GetModuleReader(index);
			return CreateModule(reader);
		} // CLicenseModule ReadModule(int index)

        /// <summary>
        /// Must be called by a subclass after its source is ready; it fills every field and
        /// replaces any earlier module table.
        /// </summary>
        protected bool Read()
        {
            m_Product = ReadLicenseItem(cProduct, string.Empty);
            m_Licensor = ReadLicenseItem(cLicensor, string.Empty);
            m_Name = ReadLicenseItem(cName, string.Empty);
            m_Company = ReadLicenseItem(cCompany, string.Empty);
            m_City = ReadLicenseItem(cCity, string.Empty);
            m_Country = ReadLicenseItem(cCountry, string.Empty);
            // Both URLs are the url attribute, one on the licensor item and one on the licensee
            // item.
            m_LicensorUrl = ReadLicenseItem(cLicensor, cUrl);
            m_LicenseeUrl = ReadLicenseItem(cLicensee, cUrl);
            m_PublicKey = ReadLicenseItem(string.Empty, cPublicKey);

            // Modules are keyed by Name; a second module with the same name makes Hashtable.Add
            // throw.
            m_Modules = new System.Collections.Hashtable();
            for (int i = 0; i < ModuleCount; i++)
            {
                CLicenseModule module = ReadModule(i);
                if (module != null)
                    m_Modules.Add(module.Name, module);
            }
            // True only when each index produced a module; a null module leaves the count short
            // and gives false while the others are kept.
            return (m_Modules.Count == ModuleCount);
        } // bool Read()


        #endregion
        #region protected constructors/destructors

        protected CLicenseProvider() : base()
        {
        } // CLicenseProvider()

        #endregion

        #region protected

        /// <summary>
        /// Override point so a subclass can build a derived module type, such as a module with its
        /// own rights constants.
        /// </summary>
        protected virtual CLicenseModule CreateModule(IModuleReader reader)
		{
			return new CLicenseModule(reader);
		} // CLicenseModule CreateModule(IModuleReader reader)


		#endregion

    } // CLicenseProvider
	#endregion

	#region CRegistryReader

	/// <summary>
	/// Reads an XML string from the default value of a local machine registry key and accepts it
	/// only when the key's Signature value verifies.
	/// </summary>
	public class CRegistryReader
	{
		public CRegistryReader()
		{
		}

		/// <summary>
		/// Returns true when the signature matches; the default value must be a string, and
		/// Signature a base64 string.
		/// </summary>
		public bool Read(string regKeyPath, ISNCryptoService publicKey)
		{
			try
			{
				bool bVerify = false;
				// OpenSubKey opens the key read-only and returns null when it does not exist,
				// which gives false below.
				RegistryKey key = Registry.LocalMachine.OpenSubKey(regKeyPath);
				if (key != null)
				{
					m_XmlString = key.GetValue(null) as string;
					if (m_XmlString != null)
					{
						// An empty or missing signature value means the string is not verified.
						string signature = key.GetValue("Signature") as string;
						if (signature != null && signature.Length > 0)
						{
							// Invalid base64 throws and ends in the catch, which returns false.
							byte[] sig = System.Convert.FromBase64String(signature);
							CCryptoServiceProvider cp = new CCryptoServiceProvider();
							// The string overload verifies over StringToStream output, so the
							// signature must have been made over the length-prefixed UTF-8 form of
							// the stored text.
							bVerify = cp.Verify(m_XmlString, publicKey, sig);
						}
					}
				}
				// A failed check clears the stored text so XmlString does not expose an unverified
				// value after this path.
				if (!bVerify)
					m_XmlString = string.Empty;
				return bVerify;
			}
			catch (Exception)
			{
			}
			return false;
		} // bool Read(string regKeyPath, ISNCryptoService publicKey)

		/// <summary>
		/// Verifies with the public key taken from sateliteInfo, parsed as a strong-name public key
		/// buffer.
		/// </summary>
		public bool Read(string regKeyPath, CSateliteInfo sateliteInfo)
		{
			byte[] kbuf = sateliteInfo.GetPublicKey();
			if (kbuf == null)
				return false;

			// The byte-array constructor takes the modulus from the buffer's last 128 bytes.
			CSnkFileCryptoService cs = new CSnkFileCryptoService(kbuf);
			return this.Read(regKeyPath, cs);
		} // bool Read(string regKeyPath, CSateliteInfo sateliteInfo)

		private string m_XmlString = string.Empty;
		public string XmlString
		{
			get { return m_XmlString; }
		} // XmlString

	} // CRegistryReader

	#endregion

	#region CResourceStreamReader

	/// <summary>
	/// Finds and reads embedded resources of one assembly, as streams, text or XML documents.
	/// </summary>
	public class CResourceStreamReader
	{

		#region constructors/destructors

		public CResourceStreamReader(Assembly assembly)
		{
			m_Assembly = assembly;
		} // CResourceStreamReader(Assembly assembly)

		/// <summary>
		/// If the assembly cannot be loaded, m_Assembly stays null and every read returns null or
		/// an empty string.
		/// </summary>
		public CResourceStreamReader(string assemblyName, CSateliteInfo sateliteInfo)
		{
			LANTAVIA.Libraries.Core.CAssemblyLoader loader = new LANTAVIA.Libraries.Core.CAssemblyLoader();
			if (!loader.Load(assemblyName, sateliteInfo.SateliteVersion, sateliteInfo.PublicKeyToken))
				return;

			m_Assembly = loader.Assembly;
			m_SateliteInfo = sateliteInfo;
		} // CResourceStreamReader(string assemblyName, CSateliteInfo sateliteInfo)

		public CResourceStreamReader(string fullAssemblyPath)
		{
			LANTAVIA.Libraries.Core.CAssemblyLoader loader = new LANTAVIA.Libraries.Core.CAssemblyLoader();
			if (!loader.LoadFile(fullAssemblyPath))
				return;

			m_Assembly = loader.Assembly;
		} // CResourceStreamReader(string fullAssemblyPath)

		/// <summary>
		/// The assembly name is derived from SateliteNamespace, so the satellite assembly is
		/// located through its namespace and loaded with the version and token in sateliteInfo.
		/// </summary>
		public CResourceStreamReader(CSateliteInfo sateliteInfo)
		{
			string name = sateliteInfo.SateliteNamespace;
			string assemblyname = LANTAVIA.Libraries.Core.CAssemblyLoader.NamespaceToAssemblyName(name);
			LANTAVIA.Libraries.Core.CAssemblyLoader loader = new LANTAVIA.Libraries.Core.CAssemblyLoader();
			if (!loader.Load(assemblyname, sateliteInfo.SateliteVersion, sateliteInfo.PublicKeyToken))
				return;

			m_Assembly = loader.Assembly;
			m_SateliteInfo = sateliteInfo;
		} // CResourceStreamReader(CSateliteInfo sateliteInfo)


		#endregion
		#region member

		private Assembly m_Assembly = null;
		private CSateliteInfo m_SateliteInfo = null;

		#endregion
		#region properties

		public Assembly Assembly
		{
			get	{ return m_Assembly; }
		} // Assembly


		#endregion
		#region methods

		/// <summary>
		/// Returns the resource name that exists, trying the given name and then the name combined
		/// with SateliteNamespace, or an empty string when neither is found.
		/// </summary>
		public string Contains(string name)
		{
			if (m_Assembly == null || name == string.Empty)
				return string.Empty;

			string[] sa = m_Assembly.GetManifestResourceNames();
			if (Array.IndexOf(sa, name) == -1)
			{
				if (m_SateliteInfo == null)
					return string.Empty;
				// The fallback applies only when satellite info was given; the assembly-object and
				// file-path constructors leave it null.
				name = LANTAVIA.Libraries.Core.CAssemblyLoader.CombineNamespace(m_SateliteInfo.SateliteNamespace, name);
				if (Array.IndexOf(sa, name) == -1)
					return string.Empty;
			}
			return name;
		} // string Contains(string name)


		/// <summary> 
		/// Reads a resource stream.
		/// </summary> 
		/// <param name="name">A name/dataspace of the resource/symbol.</param> 
		/// <returns>A resource stream or null.</returns> 
		public Stream Read(string name)
		{
			if (m_Assembly == null)
				return null;

			// Resolves the name first so the satellite namespace fallback also applies here.
			name = Contains(name);
			if (name == string.Empty)
				return null;

			try
			{
				// The caller owns and must close the returned stream.
				return m_Assembly.GetManifestResourceStream(name);
			}
			catch (Exception)
			{
			}
			return null;
		} // Stream Read(string name)

		/// <summary> 
		/// Reads a resource stream.
		/// </summary> 
		/// <param name="nameSpace">A name/dataspace of the symbol in the 
		/// long version.</param> 
		/// <param name="name">The resource name or symbol.</param> 
		/// <returns>A resource stream or null.</returns> 
		public Stream Read(string nameSpace, string name)
		{
			return this.Read(LANTAVIA.Libraries.Core.CAssemblyLoader.CombineNamespace(nameSpace, name));
		} // Stream Read(string nameSpace, string name)


		/// <summary> 
		/// Reads a resource as xml string.
		/// </summary> 
		/// <param name="name">A name/dataspace of the resource/symbol.</param> 
		/// <returns>A resource as xml string.</returns> 
		public string ReadXml(string name)
		{
			string xml = string.Empty;

			try
			{
				Stream stream = Read(name);
				if (stream == null)
					return string.Empty;

				// The text is read with the reader's default encoding detection, and closing the
				// reader also closes the resource stream.
				StreamReader sc = new StreamReader(stream);
				xml = sc.ReadToEnd();
				sc.Close();
				return xml;
			}
			catch (Exception)
			{
			}
			return string.Empty;
		} // string ReadXml(string name)

		/// <summary> 
		/// Reads a resource as xml string.
		/// </summary> 
		/// <param name="nameSpace">A name/dataspace of the symbol in the 
		/// long version.</param> 
		/// <param name="name">The resource name or symbol.</param> 
		/// <returns>A resource as xml string.</returns> 
		public string ReadXml(string nameSpace, string name)
		{
			return ReadXml(LANTAVIA.Libraries.Core.CAssemblyLoader.CombineNamespace(nameSpace, name));
		} // string ReadXml(string nameSpace, string name)


		/// <summary> 
		/// Reads a resource as Xml document.
		/// </summary> 
		/// <param name="name">A name/dataspace of the resource/symbol.</param> 
		/// <returns>A resource as Xml document.</returns> 
		public XmlDocument ReadXmlDocument(string name)
		{
			string xml = ReadXml(name);
			if (xml == string.Empty)
				return null;

			try
			{
				XmlDocument doc = new XmlDocument();
				// With no resolver, external references in the resource are not fetched while
				// parsing.
				doc.XmlResolver = null;
                doc.LoadXml(xml);
                return doc;
            }
			catch (Exception)
			{
			}
			return null;
		} // XmlDocument ReadXmlDocument(string name)

		/// <summary> 
		/// Reads a resource as Xml document.
		/// </summary> 
		/// <param name="nameSpace">A name/dataspace of the symbol in the 
		/// long version.</param> 
		/// <param name="name">The resource name or symbol.</param> 
		/// <returns>A resource as Xml document.</returns> 
		public XmlDocument ReadXmlDocument(string nameSpace, string name)
		{
			return ReadXmlDocument(LANTAVIA.Libraries.Core.CAssemblyLoader.CombineNamespace(nameSpace, name));
		} // XmlDocument ReadXmlDocument(string nameSpace, string name)


		#endregion

	} // CResourceStreamReader

	#endregion

	#region CSateliteInfo

	/// <summary>
	/// Describes a satellite assembly next to a main one: the main namespace, an extension added to
	/// it, and the version to load.
	/// </summary>
	public class CSateliteInfo : LANTAVIA.Libraries.Core.CAssemblyInfoReader
	{
		#region constructors/destructors

		public CSateliteInfo(Assembly assembly, string className, string sateliteExtension, string sateliteVersion)
			: base(assembly)
		{
			m_Namespace = GetNamespace(className);
			m_Extension = sateliteExtension;
			m_Version = sateliteVersion;
		}

		public CSateliteInfo(Assembly assembly, string sateliteExtension, string sateliteVersion)
			: base(assembly)
		{
			m_Extension = sateliteExtension;
			m_Version = sateliteVersion;

			// Finds the namespace whose text without dots equals the assembly's simple name; for
			// an assembly named LANTAVIALibrariesSignature that is LANTAVIA.Libraries.Signature.
			string adesc = assembly.GetName().Name;
			string adescchk;

			Type[] types = assembly.GetTypes();
			foreach (Type type in types)
			{
				if (type.Namespace == null)
					continue;

				// The first matching type wins; if none matches, m_Namespace stays empty and
				// SateliteNamespace becomes a dot followed by the extension.
				adescchk = type.Namespace.Replace(".", string.Empty);
				if (adescchk == adesc)
				{
					m_Namespace = type.Namespace;
					break;
				}
			}
		}

		public CSateliteInfo(Type type, string sateliteExtension, string sateliteVersion)
			: base(type.Assembly)
		{
			m_Namespace = type.Namespace;
			m_Extension = sateliteExtension;
			m_Version = sateliteVersion;
		}

		#endregion
		#region member

		private string m_Version = string.Empty;
		private string m_Namespace = string.Empty;
		private string m_Extension = string.Empty;

		#endregion
		#region properties

		public string MainNamespace
		{
			get { return m_Namespace; }
		} // MainNamespace

		public string SateliteNamespace
		{
			// Example: namespace LANTAVIA.Libraries.Signature with extension Res gives
			// LANTAVIA.Libraries.Signature.Res.
			get { return m_Namespace + "." + m_Extension; }
		} // SateliteNamespace

		public string SateliteVersion
		{
			get { return m_Version; }
		} // SateliteVersion


		#endregion
	} // CSateliteInfo

	#endregion

} // LANTAVIA.Libraries.Signature
