/*
 * Checks how TVersion parses the board's version reply: board model and role, product flags, and
 * replies it cannot use. Parse returns false for ERR, an unknown board or version 0. It returns
 * true for text that does not match and keeps the last board.
 */
using Loco;
using Xunit;

// The board's version reply as the driver and the firmware updater read it.
public class TVersionTests
{
    /// <summary>
    /// FwVersionWithModel joins a model tag to the three version digits, so 0:1.1.3 Beaver3mp gives
    /// 3MP-113; CaterpillarSSR 1.0.4 gives 104 with no tag.
    /// </summary>
    [Theory]
    [InlineData("0:1.1.3 Beaver3mp LOCo3mp 1.0 None Mode=Shut", "3MP-113", false, true)]
    [InlineData("8:1.2.0 Beaver", "2.2M-120", false, true)]
    [InlineData("0:1.0.1 CaterpillarR LOCo3mp 1.0 REB 1.0", "R-101", true, false)]
    [InlineData("0:1.0.4 CaterpillarSSR LOCo3mp 1.0", "104", true, false)]
    public void TellsBoardAndRole(string reply, string withModel, bool rotator, bool shutter)
    {
        var version = new TVersion();
        Assert.True(version.Parse(reply));
        Assert.Equal(withModel, version.FwVersionWithModel);
        Assert.Equal(rotator, version.RoleIsRotator);
        Assert.Equal(shutter, version.RoleIsShutter);
    }

    [Fact]
    public void KnowsTheUpdatersProducts()
    {
        var version = new TVersion();
        version.Parse("0:1.0.4 CaterpillarSSR LOCo3mp 1.0");
        Assert.True(version.IsCaterpillarSSR);
        Assert.False(version.IsCaterpillarR || version.CanEnableShutter);
        // A second Parse on the same instance replaces the product flags.
        version.Parse("0:2.0.1 Starling LOCo3mp 1.0");
        Assert.True(version.IsStarling);
        Assert.False(version.IsCaterpillarSSR);
        Assert.True(version.IsValid);
    }

    [Fact]
    public void KeepsTheLastBoardOnAnotherReply()
    {
        var version = new TVersion();
        Assert.False(version.Parse("ERR"));
        version.Parse("7:1.1.3 Beaver 2.2M rotator");
        Assert.True(version.Parse("garbage"));                   // no match: nothing changes
        Assert.True(version.IsBeaver2_2M);
        // An unknown board returns false and sets FwVersion to -1.
        Assert.False(version.Parse("9:1.1.3 Other"));           // an unknown board
        Assert.Equal(-1, version.FwVersion);
        Assert.False(new TVersion().Parse("0:0.0.0 Beaver3mp LOCo3mp 1.0 None Mode=Rot"));   // version 0
    }
}
