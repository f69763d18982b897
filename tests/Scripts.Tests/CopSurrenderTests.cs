using Cop_Surrender;
using GTA;
using Xunit;

public class CopSurrenderTests : Game
{
    [Fact]
    public void AimedUnarmedCopSurrendersAndDropsItsWeapon()
    {
        Ini("Cop_Surrender.ini", "[Config]\nChance_for_cop_surrender=100\n");
        Start(typeof(CopSurrenderScript));
        Run("ped s_m_y_cop_01 5 5 0 COP Pistol", "aim 2", "tick");
        var cop = Host.Find<Ped>(2);
        Assert.Equal(GTA.Native.Function.Joaat("surrendercop"), cop.RelationshipGroup);
        Assert.Contains("drops Pistol", Output.ToString());
        Assert.Matches("cower -1|hands up -1|flee from", cop.CurrentTask);
    }
}
