/*
 * WADTextTabberRE4 matches a tag attribute, capturing its name, its value without the quotes, and
 * the character after the closing quote.
 */
using dramevel.bi.et.wad.rtfis.re;
using Xunit;

public class WADTextTabberRETests
{
	[Fact]
	public void AttributeTagPatternCapturesNameValueAndNextCharacter()
	{
		var m = new WADTextTabberRE4().Match("<bi:item name='CHART_1' x");
		Assert.True(m.Success);
		Assert.Equal("name", m.Groups[1].Value);
		Assert.Equal("CHART_1", m.Groups[2].Value);
		Assert.Equal("x", m.Groups[3].Value);
	}
}
