/*
 * Exercises ItemConfig on a three-item sample: XML serialization and reloading, cloning, indexing
 * and replacing by name, removal, and loading from a file.
 */
using Dalvitix.Common;
using Xunit;

public class ItemConfigTests
{
	static ItemConfig<Item> Sample()
	{
		// The order SITE_NAME, SITE_THEME, EMPTY is what back[1] checks after the round trip, and
		// EMPTY shows that a blank value survives it.
		return new ItemConfig<Item>(new Item("SITE_NAME", "Blog"), new Item("SITE_THEME", "default"), new Item("EMPTY", ""));
	}

	[Fact]
	public void SerializeThenLoadStringKeepsEveryItemInOrder()
	{
		string xml = Sample().Serialize();
		Assert.Contains("<ArrayOfItem", xml);
		Assert.Contains("<Name>SITE_THEME</Name>", xml);
		ItemConfig<Item> back = new ItemConfig<Item>().LoadString(xml);
		Assert.Equal(3, back.Count);
		Assert.Equal("SITE_THEME", back[1].Name);
		Assert.Equal("Blog", back["SITE_NAME"].Value);
		Assert.Equal("", back["EMPTY"].Value);
	}

	[Fact]
	public void CloneIsIndependentOfTheOriginal()
	{
		ItemConfig<Item> c = Sample();
		ItemConfig<Item> copy = c.Clone();
		// Changing the copy leaves the original's value as Blog, so Clone copies the items and not
		// only the list.
		copy["SITE_NAME"].Value = "Other";
		Assert.Equal("Blog", c["SITE_NAME"].Value);
		Assert.Equal(c.Serialize(), Sample().Serialize());
	}

	class Setting : Item
	{
	}

	[Fact]
	public void IndexerReplacesTheItemOfItsKeyAndCloneKeepsTheItemType()
	{
		ItemConfig<Item> c = Sample();
		// Assigning to an existing key keeps the count at three, so the item is replaced rather
		// than appended.
		c["SITE_THEME"] = new Item("SITE_THEME", "copper");
		Assert.Equal(3, c.Count);
		Assert.Equal("copper", c["SITE_THEME"].Value);

		ItemConfig<Setting> settings = new ItemConfig<Setting>(new Setting { Name = "SITE_NAME", Value = "Blog" });
		Assert.Equal("Blog", settings.Clone()["SITE_NAME"].Value);
	}

	[Fact]
	public void RemoveByNameDropsTheItemFromKeysAndXml()
	{
		ItemConfig<Item> c = Sample();
		// Remove matches by Name, so a new Item with the same name but another value still removes
		// the stored one.
		Assert.True(c.Remove(new Item("SITE_THEME", "")));
		Assert.False(c.ContainsKey("SITE_THEME"));
		Assert.DoesNotContain("SITE_THEME", c.Serialize());
		Assert.Equal(2, new ItemConfig<Item>().LoadString(c.Serialize()).Count);
	}

	[Fact]
	public void LoadFileReadsTheSerializedForm()
	{
		string f = System.IO.Path.GetTempFileName();
		System.IO.File.WriteAllText(f, Sample().Serialize());
		Assert.Equal("default", new ItemConfig<Item>().LoadFile(f)["SITE_THEME"].Value);
		System.IO.File.Delete(f);
	}
}
