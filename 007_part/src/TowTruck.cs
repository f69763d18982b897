/*
 * Lets the player, on foot, press and release T to call a tow truck for the nearest vehicle within
 * 20 units. Each call spawns a truck in front of that vehicle and a randomly chosen helper, who
 * hooks the vehicle up, walks over, plays a scenario and then drives away. A 60-second cooldown is
 * shared through timerStarted and startTime: the key handler sets it, and OnTick clears it once
 * game time passes the stored deadline. Every key release is also passed to OnKeyUpInVehicle
 * before the T check.
 */
using GTA;
using GTA.Native;
using System;
using System.Windows.Forms;
using System.Collections.Generic;
using GTA.Math;

public partial class TowTruck : Script
{
    Ped playerPed;
    Player player;
    bool actionCompleted;
    /// <summary>
    /// Holds the cooldown deadline, not a start moment, because StartTimer stores GameTime plus
    /// waitTime.
    /// </summary>
    int startTime;
    int waitTime;
    bool timerStarted;
    public TowTruck()
    {
        playerPed = Game.Player.Character;
        player = Game.Player;
        actionCompleted = false;
        // Cooldown length in milliseconds, so 60000 is one minute.
        waitTime = 60000;
        timerStarted = false;
        Tick += OnTick;
        KeyDown += OnKeyDown;
        KeyUp += OnKeyUp;
        // OnTick runs every 10 ms, so the cooldown clears soon after it expires.
        Interval = 10;
    }
    void StartTimer()
    {
        timerStarted = true;
        // For example, at game time 5000 the deadline becomes 65000, and a new call is refused
        // until GameTime exceeds 65000.
        startTime = Game.GameTime + waitTime;
    }
    void OnTick(object sender, EventArgs e)
    {
        // Check if the timer has started AND if the current game time has exceeded the start time plus the timer, the the current -
        // action/timer is complete, therefore if it exceeds, timerstarted=false
        if (timerStarted && Game.GameTime > startTime)
        {
            timerStarted = false;
        }
    }
    void OnKeyDown(object sender, KeyEventArgs e)
    {
    }
    void OnKeyUp(object sender, KeyEventArgs e)
    {
        OnKeyUpInVehicle(sender, e);
        Ped player = Game.Player.Character;
        if (e.KeyCode == Keys.T && !player.IsInVehicle() && !timerStarted)
        {
            StartTimer();
            float searchRadius = 20;
            Vector3 playerCord = player.Position;
            Vehicle foundVeh = Function.Call<Vehicle>(Hash.GET_CLOSEST_VEHICLE, playerCord.X, playerCord.Y, playerCord.Z, searchRadius, 0, 70);
            // If no vehicle is found, the cooldown is cancelled so the player can try again at
            // once.
            if (foundVeh == null)
            {
                timerStarted = false;
                return;
            }
            // The truck is placed 7 units ahead of the target along its forward direction and then
            // given the target's heading.
            Vehicle towtruck = World.CreateVehicle("TowTruck", foundVeh.Position + foundVeh.ForwardVector * 7);
            towtruck.Heading = foundVeh.Heading;
            
            towtruck.EngineRunning = true;
            List<string> npcModels = new List<string>();
            npcModels.Add("s_m_y_armymech_01");
            npcModels.Add("s_m_y_xmech_01");
            npcModels.Add("s_m_y_xmech_02");
            npcModels.Add("s_m_y_winclean_01");
            npcModels.Add("hc_driver");
            var rdm = new Random();
            // Next(0, Count) excludes the upper bound, so any of the five models can be picked;
            // the negated right vector puts the helper 12 units to the vehicle's left.
            Ped npcHelper = World.CreatePed(npcModels[rdm.Next(0, npcModels.Count)], foundVeh.Position + foundVeh.RightVector * -12);
            Script.Wait(300);
            npcHelper.Task.WarpIntoVehicle(towtruck, VehicleSeat.Driver);
            // The 300 ms pauses spread the spawn, the seating and the tow attach over later
            // frames.
            Script.Wait(300);

            Function.Call(Hash.ATTACH_VEHICLE_TO_TOW_TRUCK, towtruck, foundVeh, -1, 0d, 1.50d, 0d);
            
            Script.Wait(1000);
            npcHelper.Task.LeaveVehicle();
            towtruck.EngineRunning = false;
            npcHelper.Task.GoTo(foundVeh.Position + foundVeh.ForwardVector * -4);
            // Fixed 15-second waits give the walk and the scenario time to play, and the script
            // does not check whether the helper arrived.
            Script.Wait(15000);
            npcHelper.Heading = foundVeh.Heading;
            Function.Call(Hash.TASK_START_SCENARIO_IN_PLACE, npcHelper, "CODE_HUMAN_MEDIC_TIME_OF_DEATH", 1, true);
            Script.Wait(15000);
            npcHelper.Task.ClearAllImmediately();
            npcHelper.Task.EnterVehicle(towtruck, VehicleSeat.Driver);
            Script.Wait(2000);
            towtruck.EngineRunning = true;
            actionCompleted = true;
            if (actionCompleted == true)
            {
                npcHelper.Task.CruiseWithVehicle(towtruck, 10);
                npcHelper.DrivingStyle = (DrivingStyle)786603;
                GTA.UI.ShowSubtitle("~y~Tow Trucker~w~: Let me take care of that vehicle! Thanks for calling!");
                actionCompleted = false;
                Script.Wait(3000);

            }

        }

        else if (e.KeyCode == Keys.T && !player.IsInVehicle() && timerStarted && !actionCompleted && timerStarted && Game.GameTime <= startTime)
        {
            // Reached when T is pressed on foot while the cooldown is still running.
            GTA.UI.ShowSubtitle("~y~Tow Trucker~w~: You have already called Tow Truck Service recently. Please wait!", 2500);
        }
    }
}
