/*
 * Builds signed authorization tokens: the constructor turns a seed into a 16-byte key and keeps an
 * HMAC-SHA256 keyed with it. Each GetToken call stamps the application id and current Unix
 * seconds, then stores the Base64 HMAC of a text built from them. Dispose clears the hasher, so
 * tokens come only before it.
 */
using System;
using System.Text;
using System.Security.Cryptography;
using System.Diagnostics;

namespace Alsario.NamaAlert
{
	class TokenProcessor
		: IDisposable
	{
		static readonly DateTime TheEpoch = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);

		const string Prefix = "SIGNATURE";
		const int KeyLength = 16;
		const int TokenLength = 32;
		const long ConversionParameter = 10000000L;

		public string KeySeed { get; private set; }
		public string ApplicationId { get; private set; }

		readonly byte[] Key;
		readonly HMACSHA256 TokenHasher;

		public TokenProcessor(string ApplicationId, string KeySeed)
		{
			this.ApplicationId = ApplicationId;
			this.KeySeed = KeySeed;
			// The key must exist before the hasher, which is built from it.
			this.Key = GetKey(this.KeySeed);

			this.TokenHasher = new HMACSHA256(Key);
		}

		/// <summary>
		/// Recomputes from the seed, returning a new array rather than the stored Key.
		/// </summary>
		public byte[] GetKey()
		{
			return GetKey(KeySeed);
		}

		static byte[] GetKey(string KeySeed)
		{
			// A null seed hashes as the prefix alone, same as an empty one.
			if (KeySeed == null)
				KeySeed = "";
			var key = new byte[KeyLength];
			Trace.Assert(key.Length == KeyLength);
			var seedbytes = Encoding.Default.GetBytes(Prefix + KeySeed);
			byte[] hashedBytes = null;

			using (var cryptoPrimitive = SHA256.Create())
			{
				hashedBytes = cryptoPrimitive.ComputeHash(seedbytes);
			}

			// Keeps the first 16 of SHA-256's 32 bytes.
			for (int i = 0; i < KeyLength; i++)
			{
				key[i] = hashedBytes[i];
			}

			return key;
		}

		public static Int64 GetTime()
		{
			Int64 retval;
			var now = DateTime.UtcNow;
			retval = now.Ticks;
			retval -= TheEpoch.Ticks;
			// Returns whole seconds since 1970. DateTime.UtcNow is UTC like the epoch, so the
			// result does not depend on the machine's time zone; 10,000,000 ticks make one
			// second.
			return retval / ConversionParameter;
		}

		public Model.TagServer.AuthorizationToken GetToken()
		{
			var result = new Model.TagServer.AuthorizationToken();
			result.AppricationId = ApplicationId;
			result.Time = GetTime();
			// The digest depends on this exact text, spaces included, and on its UTF-16 encoding.
			string payload = string.Format("appid={0} & ts={1}", result.AppricationId, result.Time);
			Byte[] data = Encoding.Unicode.GetBytes(payload);
			data = TokenHasher.ComputeHash(data);

			result.HashValue = Convert.ToBase64String(data);
			return result;
		}

		public void Dispose()
		{
			if (TokenHasher != null)
				TokenHasher.Clear();
		}
	}
}
