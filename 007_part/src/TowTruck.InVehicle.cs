/*
 * On a T key event while the player's ped is in a vehicle, it takes the closest vehicle within 20
 * units of that ped and spawns a running tow truck 7 units ahead of it with the same heading. It
 * then warps a new random ped in as driver, hooks the vehicle to the truck and sets the driver
 * cruising at speed 10, pausing the script between steps.
 */
using System;
using GTA;
using GTA.Native;
using GTA.Math;
using System.Windows.Forms;

public partial class TowTruck : GTA.Script
{
    void OnKeyUpInVehicle(object sender, KeyEventArgs e)
    {
        if (e.KeyCode == Keys.T && playerPed.IsInVehicle())
        {
            UI.ShowSubtitle("TowTruck spawned!");
            float distance = 20.0f;
            GTA.Math.Vector3 posofPed = playerPed.Position;
            Vehicle towableVehicle = Function.Call<Vehicle>(Hash.GET_CLOSEST_VEHICLE, posofPed.X, posofPed.Y, posofPed.Z, distance, 0, 70);
            // When no vehicle is found, nothing is spawned, although the "spawned" subtitle has
            // already been shown.
            if (towableVehicle == null)
            {
                return;
            }
            Vehicle towtruck = World.CreateVehicle("TowTruck", towableVehicle.Position + towableVehicle.ForwardVector * 7.0f);
            towtruck.Heading = towableVehicle.Heading;
            towtruck.EngineRunning = true;
            Ped towTruckDriver = World.CreateRandomPed(towableVehicle.Position + towableVehicle.RightVector * -12.0f);
            Wait(300);
            towTruckDriver.Task.WarpIntoVehicle(towtruck, VehicleSeat.Driver);
            Wait(300);
            Function.Call(Hash.ATTACH_VEHICLE_TO_TOW_TRUCK, towtruck, towableVehicle, -1, 0.0, 1.5, 0.0);
            Wait(1000);
            towTruckDriver.Task.CruiseWithVehicle(towtruck, 10.0f);
            UI.ShowSubtitle("Vehicle attached and drived off!");
        }
    }
}
