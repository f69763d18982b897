/*
 * Tests for the TowTruck script, run through a scripted host: Start loads the script, Run feeds
 * commands such as spawning a vehicle, moving the player or pressing T, Host.Find looks entities
 * up by id, and Output collects the log. The tests check the truck and mechanic it spawns, the
 * order of the mechanic's tasks, a cooldown between calls, and towing the player's own car.
 */
using System.Linq;
using GTA;
using GTA.Math;
using Xunit;

public class TowTruckTests : Game
{
    const string Busy = "[subtitle] ~y~Tow Trucker~w~: You have already called Tow Truck Service recently. Please wait!";

    [Fact]
    public void TOnFootSendsAMechanicWhoTowsTheNearestVehicle()
    {
        Start(typeof(TowTruck));
        Run("vehicle blista 0 15 0 90", "key T");
        // The blista is entity #2, so the truck is #3 and the mechanic #4.
        var truck = Host.Find<Vehicle>(3);
        var mechanic = Host.Find<Ped>(4);
        Assert.Equal("TowTruck", truck.Model.ToString());
        Assert.True(truck.Position.DistanceTo(new Vector3(-7, 15, 0)) < 0.01);
        Assert.Equal(90, truck.Heading);
        Assert.Contains(mechanic.Model.ToString(), new[] { "s_m_y_armymech_01", "s_m_y_xmech_01", "s_m_y_xmech_02", "s_m_y_winclean_01", "hc_driver" });
        Assert.Equal(truck, Host.Find<Vehicle>(2).AttachedTo);
        string output = Output.ToString();
        string[] steps = { "warped into vehicle #3", "leave vehicle", "go to", "scenario CODE_HUMAN_MEDIC_TIME_OF_DEATH", "enter vehicle #3", "cruise with vehicle #3", "Let me take care of that vehicle!" };
        // Matching the indexes to their sorted copy shows the steps were logged in this order.
        Assert.Equal(steps.Select(s => output.IndexOf(s)).OrderBy(i => i), steps.Select(s => output.IndexOf(s)));
        // A missing step gives -1, which sorts first, so the order check alone would not catch it.
        Assert.DoesNotContain(-1, steps.Select(s => output.IndexOf(s)));
    }

    [Fact]
    public void TOnFootWaits60SecondsOfGameTimeBetweenCalls()
    {
        Start(typeof(TowTruck));
        Run("vehicle blista 0 15 0", "key T");
        int called = Host.GameTime - 36600;
        Output.GetStringBuilder().Clear();
        while (Host.GameTime + Host.FrameTime <= called + 60000) Run("tick");
        Run("key T");
        Assert.Equal(Busy, Output.ToString().Trim());
        Run("tick", "key T");
        Assert.Contains("[world] created vehicle #5 (TowTruck)", Output.ToString());
    }

    [Fact]
    public void TOnFootWithNoVehicleNearbyDoesNothingAndStartsNoWait()
    {
        Start(typeof(TowTruck));
        Run("vehicle blista 0 25 0", "key T");
        // With the car 25 units away no tow starts.
        Assert.DoesNotContain("stopped", Output.ToString());
        // A truck on this first working press shows the failed press began no cooldown.
        Run("player 0 15 0", "key T");
        Assert.Contains("[world] created vehicle #3 (TowTruck)", Output.ToString());
    }

    [Fact]
    public void TInAVehicleTowsItAway()
    {
        Start(typeof(TowTruck));
        Run("vehicle sultan 100 100 0", "player 100 100 0", "enter 2", "key T");
        var truck = Host.Find<Vehicle>(3);
        Assert.Equal(truck, Host.Find<Vehicle>(2).AttachedTo);
        Assert.StartsWith("cruise with vehicle #3", Host.Find<Ped>(4).CurrentTask);
        Assert.Contains("[subtitle] TowTruck spawned!", Output.ToString());
        Assert.EndsWith("[subtitle] Vehicle attached and drived off!", Output.ToString().Trim());
    }
}
