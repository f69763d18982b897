/*
 * Turns Delete-key releases into a force push from the player, using a strength and radius read
 * from an ini file at startup. Every key release first collects the peds and vehicles within the
 * radius. F5 and F6 then step the strength down or up within 5 to 2000. Delete plays a sound,
 * pauses, ragdolls and pushes each collected ped, pushes each vehicle, then empties both arrays.
 */
using System;
using GTA;
using GTA.Native;
using GTA.Math;
using System.Windows.Forms;


public class Skyrim_Shout : Script
{
    private int shout_strength;
    private int shout_radius;
    private ScriptSettings config;

    public Skyrim_Shout()
    {
        config = ScriptSettings.Load("scripts\\skyrim_shout.ini");
        Tick += OnTick;
        KeyDown += OnKeyDown;
        KeyUp += OnKeyUp;
        Interval = 10;

        // Each setting falls back to 100 when the ini lacks it; loaded values are not clamped
        // until F5 or F6 is pressed.
        shout_strength = config.GetValue<int>("Strength", "ShoutStrength", 100);
        shout_radius = config.GetValue<int>("Radius", "ShoutRadius", 100);
    }

    void OnTick(object sender, EventArgs e)
    {
    }

    void OnKeyDown(object sender, KeyEventArgs e)
    {
    }

    void OnKeyUp(object sender, KeyEventArgs e)
    {
        Ped Player = Game.Player.Character;
        // These lists are built on every key release, not only for Delete.
        Ped[] pedObj = World.GetNearbyPeds(Player, shout_radius);
        Vehicle[] vObj = World.GetNearbyVehicles(Player, shout_radius);

        if (e.KeyCode == Keys.F6)
        {
            // Steps by 1, so 1999 becomes 2000 with the normal message, and the next press shows
            // the maximum message.
            if (!(shout_strength >= 2000))
            {
                shout_strength += 1;
                UI.ShowSubtitle("Shout Strength is now " + shout_strength);
            }
            else
            {
                shout_strength = 2000;
                UI.ShowSubtitle("Maximum Strength!");
            }
        }

        if (e.KeyCode == Keys.F5)
        {
            // Mirrors the F6 branch: 6 becomes 5, and a further press keeps 5 with the minimum
            // message.
            if (!(shout_strength <= 5))
            {
                shout_strength -= 1;
                UI.ShowSubtitle("Shout Strength is now " + shout_strength);
            }
            else
            {
                shout_strength = 5;
                UI.ShowSubtitle("Minimum strength!");
            }
        }

        if (e.KeyCode == Keys.Delete)
        {
            System.Media.SoundPlayer sp = new System.Media.SoundPlayer(SkyrimShout.Resource.fus_roh_dah);
            sp.Play();
            // The push comes about a second after the sound starts, using the lists gathered
            // before the pause.
            Wait(1000);

            // For each near ped
            for (int i = 0; i < pedObj.Length; i++)
            {
                shoutPed(Player, pedObj[i]);
            }

            // For each near vehicle
            for (int i = 0; i < vObj.Length; i++)
            {
                shoutVeh(Player, vObj[i]);
            }

            DeletePEDArray(pedObj);
            DeleteVEHArray(vObj);
        }
    }

    private void shoutPed(Ped Player, Ped ped)
    {
        Function.Call(Hash.SET_PED_TO_RAGDOLL, ped, 8000, 8000, 0, 1, 1, 1);

        ped.ApplyForce(Player.ForwardVector * shout_strength);
    }
    private void shoutVeh(Ped player, Vehicle veh)
    {
        // Vehicles get ten less force than peds, floored at zero: strength 100 gives 90, and
        // strength 5 gives 0.
        float modVelocity = Math.Max(0, this.shout_strength - 10);
        veh.ApplyForce(player.ForwardVector * modVelocity);
    }

    /// <summary>
    /// Nulls each element of the caller's array.
    /// </summary>
    private void DeletePEDArray(Ped[] pedObj)
    {
        for (int i = 0; i < pedObj.Length; i++)
        {
            pedObj[i] = null;
        }
        pedObj = null;
    }
    private void DeleteVEHArray(Vehicle[] vObj)
    {
        for (int i = 0; i < vObj.Length; i++)
        {
            vObj[i] = null;
        }
        vObj = null;
    }
}
