/*
 * Drives the Cop_Surrender script through the runner: each test may write
 * scripts/Cop_Surrender.ini, loads the script, spawns cops, aims at them and ticks, then checks
 * each cop's relationship group, current task and best weapon, and the logged output.
 */
using System.Linq;
using Cop_Surrender;
using GTA;
using GTA.Native;
using Xunit;

public class CopSurrenderTests : Game
{
    Ped Cop(int handle) => Host.Find<Ped>(handle);

    [Fact]
    public void AimedUnarmedCopSurrendersAsTheSettingsSay()
    {
        // Drop_weapon=0 keeps the weapon, which the last assertion checks by finding no "drops" in
        // the output; the cower duration of 5000 appears as the tail of each task.
        Ini("Cop_Surrender.ini", "[Config]\nChance_for_cop_surrender=100\nDrop_weapon=0\nSurrender_Cower_duration=5000\n");
        Start(typeof(CopSurrenderScript));
        for (int i = 0; i < 12; i++)
            Run($"ped s_m_y_cop_01 {i} 5 0 COP Pistol", $"aim {i + 2}", "tick");
        var cops = Enumerable.Range(2, 12).Select(Cop).ToList();
        Assert.All(cops, c => Assert.Equal(Function.Joaat("surrendercop"), c.RelationshipGroup));
        Assert.All(cops, c => Assert.Matches("^(cower 5000|hands up 5000|flee from ped #1 .*)$", c.CurrentTask));
        Assert.Contains(cops, c => c.CurrentTask.EndsWith("5000"));
        Assert.Contains("_PLAY_AMBIENT_SPEECH1(ped #1", Output.ToString());
        Assert.DoesNotContain("drops", Output.ToString());
    }

    [Fact]
    public void DefaultsDropTheWeaponAndLetAboutThirtyInAHundredSurrender()
    {
        Start(typeof(CopSurrenderScript));
        for (int i = 0; i < 40; i++)
            Run($"ped s_m_y_cop_01 {i} 5 0 COP Pistol", $"aim {i + 2}", "tick");
        // A cop counts as surrendered when it has any current task; the bound of 1 to 39 out of 40
        // only rules out all or none.
        var surrendered = Enumerable.Range(2, 40).Select(Cop).Where(c => c.CurrentTask != "").ToList();
        Assert.InRange(surrendered.Count, 1, 39);
        Assert.All(surrendered, c => Assert.Matches("^(cower -1|hands up -1|flee from .*)$", c.CurrentTask));
        Assert.All(surrendered, c => Assert.Equal(WeaponHash.Unarmed, c.Weapons.BestWeapon.Hash));
    }

    [Theory]
    [InlineData("ped a_m_y_hipster_01 5 5 0 CIVMALE", "aim 2")]
    [InlineData("ped s_m_y_cop_01 5 5 0 COP Pistol drawn", "aim 2")]
    [InlineData("ped s_m_y_cop_01 51 0 0 COP", "aim 2")]
    [InlineData("ped s_m_y_cop_01 5 5 0 COP", "aim none")]
    public void NothingHappensUnlessAnUnarmedCopWithin50MetresIsAimedAt(string spawn, string aim)
    {
        Ini("Cop_Surrender.ini", "[Config]\nChance_for_cop_surrender=100\n");
        Start(typeof(CopSurrenderScript));
        Run(spawn, aim, "tick");
        Assert.NotEqual(Function.Joaat("surrendercop"), Cop(2).RelationshipGroup);
        Assert.DoesNotContain("AMBIENT_SPEECH", Output.ToString());
        Assert.Equal("", Cop(2).CurrentTask);
    }

    [Fact]
    public void AFailedChanceRollOnlyMovesTheCopToTheSurrenderGroup()
    {
        Ini("Cop_Surrender.ini", "[Config]\nChance_for_cop_surrender=-1\n");
        Start(typeof(CopSurrenderScript));
        // Unlike the theory cases, the cop still joins the surrender group and speaks, but it
        // keeps its pistol and gets no task.
        Run("ped s_m_y_cop_01 5 5 0 COP Pistol", "aim 2", "tick");
        Assert.Equal(Function.Joaat("surrendercop"), Cop(2).RelationshipGroup);
        Assert.Contains("_PLAY_AMBIENT_SPEECH1(ped #2", Output.ToString());
        Assert.Equal("", Cop(2).CurrentTask);
        Assert.Equal(WeaponHash.Pistol, Cop(2).Weapons.BestWeapon.Hash);
    }
}
