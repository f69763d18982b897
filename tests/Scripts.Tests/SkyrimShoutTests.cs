/*
 * Tests the Skyrim_Shout script through key presses: F6 and F5 step the shout strength by one
 * within 5 to 2000, reported in subtitles, and Delete ragdolls and pushes peds and vehicles within
 * the radius.
 */
using GTA;
using GTA.Math;
using Xunit;

public class SkyrimShoutTests : Game
{
    [Fact]
    public void SettingsAreReadWithDefaultsOf100()
    {
        Start(typeof(Skyrim_Shout));
        Run("key F6");
        Assert.Contains("[subtitle] Shout Strength is now 101", Output.ToString());

        // The second half reuses this test's game folder after Host.Reset and writes an ini the
        // first half lacked: 40 becomes 39 after F5, and with the radius at 30 only the ped at y =
        // 25 is ragdolled, not the one at y = 35.
        Host.Reset();
        Ini("skyrim_shout.ini", "[Strength]\nShoutStrength=40\n[Radius]\nShoutRadius=30\n");
        Start(typeof(Skyrim_Shout));
        Run("ped a_m_y_near 0 25 0", "ped a_m_y_far 0 35 0", "key F5", "key Delete");
        Assert.Contains("[subtitle] Shout Strength is now 39", Output.ToString());
        Assert.True(Host.Find<Ped>(2).IsRagdoll);
        Assert.False(Host.Find<Ped>(3).IsRagdoll);
    }

    [Fact]
    public void F6RaisesTheStrengthUpTo2000()
    {
        Ini("skyrim_shout.ini", "[Strength]\nShoutStrength=1999\n");
        Start(typeof(Skyrim_Shout));
        Run("key F6", "key F6", "key F5");
        Assert.Contains("[subtitle] Shout Strength is now 2000\r\n[subtitle] Maximum Strength!\r\n[subtitle] Shout Strength is now 1999".Replace("\r\n", System.Environment.NewLine), Output.ToString());
    }

    [Fact]
    public void F5LowersTheStrengthDownTo5()
    {
        Ini("skyrim_shout.ini", "[Strength]\nShoutStrength=6\n");
        Start(typeof(Skyrim_Shout));
        Run("key F5", "key F5", "key F6");
        Assert.Contains("[subtitle] Shout Strength is now 5\r\n[subtitle] Minimum strength!\r\n[subtitle] Shout Strength is now 6".Replace("\r\n", System.Environment.NewLine), Output.ToString());
    }

    [Fact]
    public void DeleteShoutsAtEveryPedAndVehicleWithinTheRadius()
    {
        Start(typeof(Skyrim_Shout));
        Run("player 0 0 0 90", "ped a_m_y_near 10 0 0", "vehicle adder 0 20 0", "ped a_m_y_far 200 0 0", "vehicle adder 0 300 0", "key Delete");
        Assert.Equal(1000, Host.GameTime);
        Assert.True(Host.Find<Ped>(2).IsRagdoll);
        // The player stands at the origin with heading 90, and both pushed targets move along -x
        // wherever they stand: the ped at speed 100 and the vehicle at 90.
        Assert.True(Host.Find<Ped>(2).Velocity.DistanceTo(new Vector3(-100, 0, 0)) < 0.001);
        Assert.True(Host.Find<Vehicle>(3).Velocity.DistanceTo(new Vector3(-90, 0, 0)) < 0.001);
        Assert.False(Host.Find<Ped>(4).IsRagdoll);
        Assert.Equal(Vector3.Zero, Host.Find<Ped>(4).Velocity);
        Assert.Equal(Vector3.Zero, Host.Find<Vehicle>(5).Velocity);
    }
}
