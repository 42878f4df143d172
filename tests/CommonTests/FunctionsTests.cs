/*
 * Checks Functions.Current for hashing, e-mail checking and DES round trips.
 */
using System.Threading.Tasks;
using Dalvitix.Common;
using Xunit;

public class FunctionsTests
{
	[Fact]
	public void HashesTellNonAsciiTextsApart()
	{
		Functions f = Functions.Current;
		Assert.NotEqual(f.SHA256("绿茶"), f.SHA256("红茶"));
		Assert.NotEqual(f.SHA1("绿茶"), f.SHA1("红茶"));
		Assert.NotEqual(f.SHA512("绿茶"), f.SHA512("红茶"));
		Assert.NotEqual(f.MD5("绿茶"), f.MD5("红茶"));
		Assert.Equal("2bb1b87d13acad6621975845e70f331de99e587ba9d7a8235e210fccde5a0411", f.SHA256("secret"));
	}

	[Fact]
	public void EmailCheckAnswersALongAddressWithoutAnAtSignAtOnce()
	{
		// Task.Run with a five-second Wait makes a slow check fail the test instead of hanging it.
		// The long address has no at sign, so the expected answer is false.
		Task<bool> check = Task.Run(() => Functions.Current.CheckEmail("abcdefghijklmnopqrstuvwxyz0123456789abcdefgh!", ""));
		Assert.True(check.Wait(5000));
		Assert.False(check.Result);
		Assert.True(Functions.Current.CheckEmail("tea.keeper@example.org", ""));
	}

	[Fact]
	public void DesDecryptGivesBackEveryEncryptedText()
	{
		Functions f = Functions.Current;
		// Round-trips a hundred distinct texts with the same two key arguments.
		for (int i = 0; i < 100; i++)
		{
			string text = "note " + i;
			Assert.Equal(text, f.DESDecrypt(f.DESEncrypt(text, "tea4keep", "leaf2cup"), "tea4keep", "leaf2cup"));
		}
	}
}
