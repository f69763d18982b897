/*
 * Tests the RealTimeMod script, whose RealTimeMod.xml sits beside the test assembly rather than in
 * the per-test game folder, so each test deletes or writes the file first.
 */
using System;
using System.IO;
using GTA;
using Xunit;

public class RealTimeModTests : Game
{
    static readonly string Settings = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RealTimeMod.xml");

    [Fact]
    public void MissingSettingsAreCreatedEnabledAndTheClockFollowsTheMachineAfter30Ticks()
    {
        File.Delete(Settings);
        Start(typeof(RealTimeMod.RealTimeMod));
        Assert.Contains("<ModIsEnabled>true</ModIsEnabled>", File.ReadAllText(Settings));
        Run("tick 30");
        Assert.DoesNotContain("[notification]", Output.ToString());
        Run("tick");
        Assert.Contains("[notification] RealTimeMod has reloaded!", Output.ToString());
        // The reload tick notifies but leaves the clock at 12:00; the machine time shows only one
        // tick later, within five seconds.
        Assert.Equal(TimeSpan.FromHours(12), Host.DayTime);
        Run("tick");
        Assert.InRange((DateTime.Now.TimeOfDay - Host.DayTime).TotalSeconds, 0, 5);
    }

    [Fact]
    public void DisabledInItsSettingsTheScriptDoesNothing()
    {
        File.WriteAllText(Settings, "<?xml version=\"1.0\"?><ModSettings><ModIsEnabled>false</ModIsEnabled></ModSettings>");
        Start(typeof(RealTimeMod.RealTimeMod));
        Run("tick 40");
        Assert.Equal(TimeSpan.FromHours(12), Host.DayTime);
        Assert.DoesNotContain("[notification]", Output.ToString());
        File.Delete(Settings);
    }
}
