/*
 * Offers string helpers that are each used alone and share no state: XML escaping and tag
 * stripping, lowercase hex digests, regex checks with named shortcut patterns, literal text
 * substitution from a name/value set, and a random nine-digit name. It also builds and checks
 * arithmetic quiz questions, does DES encryption into a string, and appends missing closing HTML
 * tags. CreateQuestionAnswer builds quiz entries whose Value lists the correct answer first.
 * GetQuestionAnswer shuffles those answers for display, and CheckQuestionAnswer compares a reply
 * with that first field.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Collections.Generic;
using Microsoft.VisualBasic;

namespace Dalvitix.Common 
{
	public class Functions
	{
		/// <summary>
		/// Shared instance; since it is a public field and every method is virtual, a subclass
		/// instance can be assigned here to change behaviour everywhere it is used.
		/// </summary>
		public static Functions Current = new Functions();
		public virtual string XmlEncode(string s)
		{
			// The ampersand is escaped first so the entities added below are not escaped again;
			// "<" becomes "&lt;", not "&amp;lt;".
			s = Strings.Replace(s, "&", "&amp;");
			s = Strings.Replace(s, "<", "&lt;");
			s = Strings.Replace(s, ">", "&gt;");
			s = Strings.Replace(s, "\"", "&quot;");
			return s;
		}
		public virtual string HtmlRemove(string s)
		{
			// Removes everything from a "<" to the next ">", so "<b>hi</b>" gives "hi".
			return Regex.Replace(s, "<[^>]+>", string.Empty);
		}
		/// <summary>
		/// Each hash method returns lowercase hex with the dashes of BitConverter.ToString removed:
		/// 64 characters for SHA-256, 128 for SHA-512, 40 for SHA-1 and 32 for MD5. String input is
		/// hashed as UTF-8 bytes.
		/// </summary>
		public virtual string SHA256(string s)
		{
			byte[] bytes;
			SHA256Managed sha256m = new SHA256Managed();
			bytes = sha256m.ComputeHash(Encoding.UTF8.GetBytes(s));
			return BitConverter.ToString(bytes).Replace("-", string.Empty).ToLower();
		}
		/// <summary>
		/// The stream is hashed from its current position to its end.
		/// </summary>
		public virtual string SHA256(Stream Stream)
		{
			byte[] bytes;
			SHA256Managed sha256m = new SHA256Managed();
			bytes = sha256m.ComputeHash(Stream);
			return BitConverter.ToString(bytes).Replace("-", string.Empty).ToLower();
		}
		public virtual string SHA256(byte[] Bytes)
		{
			byte[] bytesOut;
			SHA256Managed sha256m = new SHA256Managed();
			bytesOut = sha256m.ComputeHash(Bytes);
			return BitConverter.ToString(bytesOut).Replace("-", string.Empty).ToLower();
		}
		public virtual string SHA512(string s)
		{
			byte[] bytes;
			SHA512Managed sha512m = new SHA512Managed();
			bytes = sha512m.ComputeHash(Encoding.UTF8.GetBytes(s));
			return BitConverter.ToString(bytes).Replace("-", string.Empty).ToLower();
		}
		public virtual string SHA512(Stream Stream)
		{
			byte[] bytes;
			SHA512Managed sha512m = new SHA512Managed();
			bytes = sha512m.ComputeHash(Stream);
			return BitConverter.ToString(bytes).Replace("-", string.Empty).ToLower();
		}
		public virtual string SHA512(byte[] Bytes)
		{
			byte[] bytes;
			SHA512Managed sha512m = new SHA512Managed();
			bytes = sha512m.ComputeHash(Bytes);
			return BitConverter.ToString(bytes).Replace("-", string.Empty).ToLower();
		}
		public virtual string SHA1(string s)
		{
			SHA1CryptoServiceProvider sha1m = new SHA1CryptoServiceProvider();
			byte[] bytes = sha1m.ComputeHash(Encoding.UTF8.GetBytes(s));
			return BitConverter.ToString(bytes).Replace("-", string.Empty).ToLower();
		}
		public virtual string SHA1(Stream Stream)
		{
			SHA1CryptoServiceProvider sha1m = new SHA1CryptoServiceProvider();
			byte[] bytes = sha1m.ComputeHash(Stream);
			return BitConverter.ToString(bytes).Replace("-", string.Empty).ToLower();
		}
		public virtual string SHA1(byte[] Bytes)
		{
			SHA1CryptoServiceProvider sha1m = new SHA1CryptoServiceProvider();
			byte[] bytes = sha1m.ComputeHash(Bytes);
			return BitConverter.ToString(bytes).Replace("-", string.Empty).ToLower();
		}
		public virtual string MD5(string s)
		{
			MD5CryptoServiceProvider md5 = new MD5CryptoServiceProvider();
			byte[] bytes = md5.ComputeHash(Encoding.UTF8.GetBytes(s));
			return BitConverter.ToString(bytes).Replace("-", string.Empty).ToLower();
		}
		public virtual string MD5(Stream Stream)
		{
			MD5CryptoServiceProvider md5 = new MD5CryptoServiceProvider();
			byte[] bytes = md5.ComputeHash(Stream);
			return BitConverter.ToString(bytes).Replace("-", string.Empty).ToLower();
		}
		public virtual string MD5(byte[] Bytes)
		{
			MD5CryptoServiceProvider md5 = new MD5CryptoServiceProvider();
			byte[] bytes = md5.ComputeHash(Bytes);
			return BitConverter.ToString(bytes).Replace("-", string.Empty).ToLower();
		}
		public virtual bool CheckRegExp(string s, string pattern)
		{
			// The pattern is matched against the shortcut tokens without regard to case, so
			// "[EMAIL]" also selects the built-in expression; any other text is used as a regular
			// expression as it stands.
			string tPattern = pattern.ToLower();
			if (tPattern == "[email]")
			{
				pattern = @"^([0-9a-zA-Z]([-.\w]*[0-9a-zA-Z])?@([0-9a-zA-Z][-\w]*\.)+[a-zA-Z]*)$";
			}
			else if (tPattern == "[url]")
			{
				pattern = "^[a-zA-Z]+://[^ '\":\\(\\)\\f\\n\\r\\t\\v]+?/*$";
			}
			else if (tPattern == "[name]")
			{
				pattern = @"^[._\-A-Za-z0-9\u3021-\u9fa5]+$";
			}
			else if (tPattern == "[password]")
			{
				// Only lowercase letters and digits are accepted, so "Abc1" fails.
				pattern = "^[a-z0-9]+$";
			}
			else if (tPattern == "[guid]")
			{
				// \w also matches letters beyond hex digits and underscores, so only the
				// 8-4-4-4-12 grouping is checked.
				pattern = @"^\w{8}\-\w{4}\-\w{4}\-\w{4}\-\w{12}$";
			}
			else if (tPattern == "[account]")
			{
				pattern = @"^[._A-Za-z0-9]+$";
			}
			if (Regex.IsMatch(s, pattern))
				return true;
			return false;
		}
		/// <summary>
		/// Each Check method uses its own shortcut when the pattern is null or empty, and otherwise
		/// passes the given pattern, which may itself be a shortcut token, to CheckRegExp.
		/// </summary>
		public virtual bool CheckName(string s, string pattern = "")
		{
			if (string.IsNullOrEmpty(pattern))
				return CheckRegExp(s, "[name]");
			return CheckRegExp(s, pattern);
		}
		public virtual bool CheckAccount(string s, string pattern = "")
		{
			if (string.IsNullOrEmpty(pattern))
				return CheckRegExp(s, "[account]");
			return CheckRegExp(s, pattern);
		}
		public virtual bool CheckPassWord(string s, string pattern = "")
		{
			if (string.IsNullOrEmpty(pattern))
				return CheckRegExp(s, "[password]");
			return CheckRegExp(s, pattern);
		}
		public virtual bool CheckEmail(string s, string pattern = "")
		{
			if (string.IsNullOrEmpty(pattern))
				return CheckRegExp(s, "[email]");
			return CheckRegExp(s, pattern);
		}
		public virtual bool CheckUrl(string s, string pattern = "")
		{
			if (string.IsNullOrEmpty(pattern))
				return CheckRegExp(s, "[url]");
			return CheckRegExp(s, pattern);
		}
		public virtual bool CheckGUID(string s, string pattern = "")
		{
			if (string.IsNullOrEmpty(pattern))
				return CheckRegExp(s, "[guid]");
			return CheckRegExp(s, pattern);
		}
		public virtual string GetUrlbyRegex(string s, ItemConfig<Item> config)
		{
			// Each key is replaced as literal text, not as a regular expression, in the order the
			// keys are enumerated, so later keys also act on text inserted by earlier ones.
			foreach (string key in config.Keys)
				s = Strings.Replace(s, key, config[key].Value);
			return s;
		}
		public virtual string GetRndName()
		{
			VBMath.Randomize();
			// Rnd is in [0, 1), so 9 × Rnd × 100,000,000 stays below 900,000,000, and adding
			// 100,000,000 gives a nine-digit number from 100,000,000 upward.
			int i = 100 * 1000 * 1000 + (int)Conversion.Int((10 - 1) * VBMath.Rnd() * (1000 * 1000 * 100));
			return i.ToString();
		}
		public virtual bool GetQuestionAnswer(ItemConfig<Item> qa, ref string q, ref int qid, ref List<string> a, int id = -1)
		{
			VBMath.Randomize();
			// Random entry index from 0 to Count − 1; a non-negative id overrides it so a known
			// question can be reloaded.
			int rid = (int)Conversion.Int(qa.Count * VBMath.Rnd());
			if (id > -1)
			{
				rid = id;
			}
			List<string> tmp;
			string ans = qa[rid].Value;
			q = qa[rid].Name;
			qid = rid;
			tmp = new List<string>();
			// The comma-separated answers are drawn one at a time without replacement, so a
			// receives every answer in random order. a is appended to, not cleared.
			foreach (string value in ans.Split(','))
				tmp.Add(value);
			tmp.Reverse();
			while (!tmp.Count.Equals(0))
			{
				rid = (int)Conversion.Int(tmp.Count * VBMath.Rnd());
				a.Add(tmp[rid]);
				tmp.RemoveAt(rid);
				rid = 1;
			}
			return true;
		}
		public virtual bool CheckQuestionAnswer(ItemConfig<Item> qa, string q, int qid, string a)
		{
			// Only the first comma-separated field counts as correct. The comparison is
			// case-sensitive and culture-aware.
			if (string.Compare(a, qa[qid].Value.Split(',')[0]) == 0)
			{
				return true;
			}
			return false;
		}
		public virtual ItemConfig<Item> CreateQuestionAnswer()
		{
			ItemConfig<Item> qa = new ItemConfig<Item>();
			// Five loops each make 10,000 random draws, counting from 1 until the counter reaches
			// 10,001. They cover: 1–9 plus 10–18, 1–9 plus 1–9, 1–9 times 1–9, 10–18 plus 1–9, and
			// 10–18 minus 1–9. With duplicate names skipped, each kind yields at most 81
			// questions, 405 in all.
			int addCount = 1;
			do
			{
				VBMath.Randomize();
				// Int(9 × Rnd + 1) gives 1 to 9, and Int(9 × Rnd + 10) gives 10 to 18.
				int left = (int)Conversion.Int((10 - 1) * VBMath.Rnd() + 1);
				int right = (int)Conversion.Int((10 - 1) * VBMath.Rnd() + 10);
				int sum = left + right;
				List<int> tmp = new List<int>();
				tmp.Add(sum);
				while (!tmp.Count.Equals(5))
				{
					VBMath.Randomize();
					// roll is 0 to 9, so in 4 of 10 cases (6 to 9) the distractor is 0 to 14 above
					// the answer, and otherwise 0 to 9 below it; it may be zero or negative.
					float roll = Conversion.Int(10 * VBMath.Rnd());
					int candidate = 0;
					if (roll > 5f)
					{
						candidate = sum + (int)Conversion.Int(15 * VBMath.Rnd());
					}
					else
					{
						candidate = sum - (int)Conversion.Int(10 * VBMath.Rnd());
					}
					// Skipping values already present keeps the five answers distinct. An offset
					// of 0 reproduces the correct answer and is dropped, so the loop runs until
					// four different wrong answers exist.
					if (!tmp.Contains(candidate))
					{
						tmp.Add(candidate);
					}
				}
				// The correct answer stays first, e.g. 3 + 12 gives "15,a,b,c,d", which is the
				// field CheckQuestionAnswer tests.
				string answers = sum.ToString() + "," + tmp[1].ToString() + "," + tmp[2].ToString() + "," + tmp[3].ToString() + "," + tmp[4].ToString();
				Item question = new Item(left.ToString() + " + " + right.ToString(), answers);
				// Entries are keyed by the question text, so a repeated draw is skipped rather
				// than replacing the entry, and ItemConfig.Add never sees a duplicate name.
				if (!qa.ContainsKey(question.Name))
				{
					qa.Add(question);
				}
				addCount += 1;
			} while (!addCount.Equals(10000 + 1));
			int smallAddCount = 1;
			do
			{
				VBMath.Randomize();
				int left = (int)Conversion.Int((10 - 1) * VBMath.Rnd() + 1);
				int right = (int)Conversion.Int((10 - 1) * VBMath.Rnd() + 1);
				int sum = left + right;
				List<int> tmp = new List<int>();
				tmp.Add(sum);
				while (!tmp.Count.Equals(5))
				{
					VBMath.Randomize();
					float roll = Conversion.Int(10 * VBMath.Rnd());
					int candidate = 0;
					if (roll > 5f)
					{
						candidate = sum + (int)Conversion.Int(15 * VBMath.Rnd());
					}
					else
					{
						candidate = sum - (int)Conversion.Int(10 * VBMath.Rnd());
					}
					if (!tmp.Contains(candidate))
					{
						tmp.Add(candidate);
					}
				}
				string answers = sum.ToString() + "," + tmp[1].ToString() + "," + tmp[2].ToString() + "," + tmp[3].ToString() + "," + tmp[4].ToString();
				Item question = new Item(left.ToString() + " + " + right.ToString(), answers);
				if (!qa.ContainsKey(question.Name))
					qa.Add(question);
				smallAddCount += 1;
			} while (!smallAddCount.Equals(10000 + 1));
			int productCount = 1;
			do
			{
				VBMath.Randomize();
				int left = (int)Conversion.Int((10 - 1) * VBMath.Rnd() + 1);
				int right = (int)Conversion.Int((10 - 1) * VBMath.Rnd() + 1);
				int product = left * right;
				List<int> tmp = new List<int>();
				tmp.Add(product);
				while (!tmp.Count.Equals(5))
				{
					VBMath.Randomize();
					float roll = Conversion.Int(10 * VBMath.Rnd());
					int candidate = 0;
					if (roll > 5f)
					{
						candidate = product + (int)Conversion.Int(15 * VBMath.Rnd());
					}
					else
					{
						candidate = product - (int)Conversion.Int(10 * VBMath.Rnd());
					}
					if (!tmp.Contains(candidate))
					{
						tmp.Add(candidate);
					}
				}
				string answers = product.ToString() + "," + tmp[1].ToString() + "," + tmp[2].ToString() + "," + tmp[3].ToString() + "," + tmp[4].ToString();
				// Products range from 1 to 81.
				Item question = new Item(left.ToString() + " × " + right.ToString(), answers);
				if (!qa.ContainsKey(question.Name))
					qa.Add(question);
				productCount += 1;
			} while (!productCount.Equals(10000 + 1));
			int largeAddCount = 1;
			do
			{
				VBMath.Randomize();
				int left = (int)Conversion.Int((10 - 1) * VBMath.Rnd() + 10);
				int right = (int)Conversion.Int((10 - 1) * VBMath.Rnd() + 1);
				int sum = left + right;
				List<int> tmp = new List<int>();
				tmp.Add(sum);
				while (!tmp.Count.Equals(5))
				{
					VBMath.Randomize();
					float roll = Conversion.Int(10 * VBMath.Rnd());
					int candidate = 0;
					if (roll > 5f)
					{
						candidate = sum + (int)Conversion.Int(15 * VBMath.Rnd());
					}
					else
					{
						candidate = sum - (int)Conversion.Int(10 * VBMath.Rnd());
					}
					if (!tmp.Contains(candidate))
					{
						tmp.Add(candidate);
					}
				}
				string answers = sum.ToString() + "," + tmp[1].ToString() + "," + tmp[2].ToString() + "," + tmp[3].ToString() + "," + tmp[4].ToString();
				Item question = new Item(left.ToString() + " + " + right.ToString(), answers);
				if (!qa.ContainsKey(question.Name))
					qa.Add(question);
				largeAddCount += 1;
			} while (!largeAddCount.Equals(10000 + 1));
			int differenceCount = 1;
			do
			{
				VBMath.Randomize();
				int left = (int)Conversion.Int((10 - 1) * VBMath.Rnd() + 10);
				int right = (int)Conversion.Int((10 - 1) * VBMath.Rnd() + 1);
				// left is at least 10 and right at most 9, so the difference runs from 1 to 17.
				int difference = left - right;
				List<int> tmp = new List<int>();
				tmp.Add(difference);
				while (!tmp.Count.Equals(5))
				{
					VBMath.Randomize();
					float roll = Conversion.Int(10 * VBMath.Rnd());
					int candidate = 0;
					if (roll > 5f)
					{
						candidate = difference + (int)Conversion.Int(15 * VBMath.Rnd());
					}
					else
					{
						candidate = difference - (int)Conversion.Int(10 * VBMath.Rnd());
					}
					if (!tmp.Contains(candidate))
					{
						tmp.Add(candidate);
					}
				}
				string answers = difference.ToString() + "," + tmp[1].ToString() + "," + tmp[2].ToString() + "," + tmp[3].ToString() + "," + tmp[4].ToString();
				Item question = new Item(left.ToString() + " - " + right.ToString(), answers);
				if (!qa.ContainsKey(question.Name))
					qa.Add(question);
				differenceCount += 1;
			} while (!differenceCount.Equals(10000 + 1));
			return qa;
		}
		public virtual string DESDecrypt(string strCipher, string strDESKey, string strDESIV)
		{
			byte[] DESKey, DESIV, cipherBytes;
			// DES takes an 8-byte key and IV, so each string should be eight ASCII characters.
			DESKey = Encoding.ASCII.GetBytes(strDESKey);
			DESIV = Encoding.ASCII.GetBytes(strDESIV);
			// Each character holds two bytes of the cipher text, as DESEncrypt packed them.
			cipherBytes = new byte[strCipher.Length * 2];
			Buffer.BlockCopy(strCipher.ToCharArray(), 0, cipherBytes, 0, cipherBytes.Length);
			CryptoStream CStream;
			DESCryptoServiceProvider DESProvider = new DESCryptoServiceProvider();
			MemoryStream MStream = new MemoryStream(cipherBytes);
			CStream = new CryptoStream(MStream, DESProvider.CreateDecryptor(DESKey, DESIV), CryptoStreamMode.Read);
			StreamReader SReader = new StreamReader(CStream);
			// Every line is read; only the line break that DESEncrypt's WriteLine added is dropped.
			string strPlain = Regex.Replace(SReader.ReadToEnd(), "\r?\n\\z", string.Empty);
			SReader.Close();
			CStream.Close();
			MStream.Close();
			return strPlain;
		}
		public virtual string DESEncrypt(string strPlain, string strDESKey, string strDESIV)
		{
			byte[] DESKey, DESIV, cipherBytes;
			DESKey = Encoding.ASCII.GetBytes(strDESKey);
			DESIV = Encoding.ASCII.GetBytes(strDESIV);
			CryptoStream CStream;
			DESCryptoServiceProvider DESProvider = new DESCryptoServiceProvider();
			MemoryStream MStream = new MemoryStream();
			CStream = new CryptoStream(MStream, DESProvider.CreateEncryptor(DESKey, DESIV), CryptoStreamMode.Write);
			StreamWriter SWriter = new StreamWriter(CStream);
			// WriteLine appends a line break, which DESDecrypt strips again. With the default CBC
			// mode and PKCS7 padding, the output is a whole number of 8-byte blocks; "abc" plus a
			// two-byte line break pads to 8 bytes, or 4 characters.
			SWriter.WriteLine(strPlain);
			// Closing the writer flushes it and makes the CryptoStream write its final padded
			// block; ToArray is read only after that.
			SWriter.Close();
			CStream.Close();
			cipherBytes = MStream.ToArray();
			MStream.Close();
			// The bytes are packed two to a character as they stand, since a UTF-16 decoder
			// would replace those that form no valid character.
			char[] chars = new char[cipherBytes.Length / 2];
			Buffer.BlockCopy(cipherBytes, 0, chars, 0, cipherBytes.Length);
			return new string(chars);
		}
		public virtual string CloseHtml(string s)
		{
			string[] htmlTag;
			int openCount = 0;
			int closeCount = 0;
			htmlTag = new string[] {
				"p",
				"div",
				"span",
				"table",
				"th",
				"tr",
				"td",
				"ul",
				"ol",
				"li",
				"form",
				"textarea",
				"font",
				"b",
				"u",
				"i",
				"h1",
				"h2",
				"h3",
				"h4",
				"h5",
				"h6"};
			// For each listed tag, the opening and closing tags are counted, and any shortfall of
			// closings is appended at the end in list order, not nesting order. Matching is
			// case-sensitive, and extra closing tags are left as they are.
			for (int tagIndex = 0; tagIndex < htmlTag.Length; tagIndex++)
			{
				openCount = 0;
				// An opening tag is the bare name or the name followed by a space and attributes,
				// so "<b" does not count "<br>" or "<body>".
				foreach (Match m1 in Regex.Matches(s, "\\<" + htmlTag[tagIndex] + "( [^\\<\\>]+|)\\>"))
					openCount += 1;
				closeCount = 0;
				foreach (Match m2 in Regex.Matches(s, "\\</" + htmlTag[tagIndex] + "\\>"))
					closeCount += 1;
				for (int j = 1; j <= openCount - closeCount; j++)
					s = s + "</" + htmlTag[tagIndex] + ">";
			}
			return s;
		}
	}
}
