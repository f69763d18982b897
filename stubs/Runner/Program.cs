// Stands in for the game's script host: loads the script assemblies named on the command line, creates
// each Script as the host does, then reads one command a line from standard input (see README).
using System;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using GTA;
using GTA.Math;
using GTA.Native;

public static class Runner
{
    public static void Main(string[] args)
    {
        foreach (string path in args) Host.Load(path);
        string line;
        while ((line = Console.ReadLine()) != null && line.Trim() != "quit") Execute(line);
    }

    static float F(string s) => float.Parse(s, CultureInfo.InvariantCulture);
    static Vector3 At(string[] w, int i) => new Vector3(F(w[i]), F(w[i + 1]), F(w[i + 2]));
    static Keys Key(string name) => (Keys)Enum.Parse(typeof(Keys), name, true);

    public static void Execute(string line)
    {
        string[] w = line.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
        if (w.Length == 0 || w[0].StartsWith("#")) return;
        try
        {
            switch (w[0].ToLowerInvariant())
            {
                case "tick":
                    Host.RunTicks(w.Length > 1 ? int.Parse(w[1]) : 1);
                    if (Host.Drawn.Count > 0) Host.Log("[screen] " + string.Join(" | ", Host.Drawn));
                    break;
                case "wait":
                    // Game time here advances in fixed 16 ms frames, so wait rounds up to whole
                    // ticks: wait 20 runs (20 + 15) / 16 = 2 ticks and moves the clock 32 ms,
                    // while in the game a frame's length follows the frame rate.
                    Execute("tick " + (int.Parse(w[1]) + Host.FrameTime - 1) / Host.FrameTime);
                    break;
                case "sleep":
                    Thread.Sleep(int.Parse(w[1]));
                    break;
                case "key":
                    Host.KeyDown(Key(w[1]));
                    Host.KeyUp(Key(w[1]));
                    break;
                case "down":
                    Host.KeyDown(Key(w[1]));
                    break;
                case "up":
                    Host.KeyUp(Key(w[1]));
                    break;
                case "ped":
                    var ped = new Ped(new Model(w[1]), At(w, 2));
                    if (w.Length > 5) ped.RelationshipGroup = Function.Joaat(w[5]);
                    if (w.Length > 6) ped.Weapons.Give((WeaponHash)Enum.Parse(typeof(WeaponHash), w[6], true), w.Length > 7 && w[7] == "drawn");
                    Host.Log($"[host] spawned {ped} at {ped.Position}");
                    break;
                case "vehicle":
                    var vehicle = new Vehicle(new Model(w[1]), At(w, 2)) { Heading = w.Length > 5 ? F(w[5]) : 0 };
                    Host.Log($"[host] spawned {vehicle} at {vehicle.Position}");
                    break;
                case "player":
                    Host.Player.Character.Position = At(w, 1);
                    if (w.Length > 4) Host.Player.Character.Heading = F(w[4]);
                    break;
                case "enter":
                    Host.Player.Character.CurrentVehicle = Host.Find<Vehicle>(int.Parse(w[1]));
                    break;
                case "aim":
                    Host.AimTarget = w[1] == "none" ? null : Host.Find<Entity>(int.Parse(w[1]));
                    break;
                case "wanted":
                    Host.Player.WantedLevel = int.Parse(w[1]);
                    break;
                case "input":
                    Host.UserInput.Enqueue(line.Trim().Length > 5 ? line.Trim().Substring(6) : "");
                    break;
                case "state":
                    PrintState();
                    break;
                default:
                    Host.Log("[host] unknown command: " + w[0]);
                    break;
            }
        }
        catch (Exception ex) when (!(ex is OutOfMemoryException))
        {
            Host.Log($"[host] bad command '{line.Trim()}': {ex.Message}");
        }
    }

    static void PrintState()
    {
        Host.Log($"[state] game time {Host.GameTime} ms, time of day {Host.DayTime:hh\\:mm}, wanted level {Host.Player.WantedLevel}, aiming at {(object)Host.AimTarget ?? "nothing"}");
        foreach (Entity e in Host.Entities)
        {
            string line = $"[state] {e} at {e.Position} heading {e.Heading:0.#} velocity {e.Velocity} health {e.Health}";
            if (!e.IsVisible) line += " invisible";
            if (e is Ped p)
            {
                if (p.CurrentVehicle != null) line += $" in vehicle #{p.CurrentVehicle.Handle}";
                if (p.RelationshipGroup != 0) line += $" group {(Host.Names.TryGetValue(p.RelationshipGroup, out string g) ? g : p.RelationshipGroup.ToString())}";
                line += $" weapon {p.Weapons.Current}";
                if (p.Weapons.Carried.Any()) line += $" carries {string.Join(",", p.Weapons.Carried)}";
                if (p.IsRagdoll) line += " ragdoll";
                if (p.CurrentTask != "") line += $" task {p.CurrentTask}";
            }
            if (e is Vehicle v && v.AttachedTo != null) line += $" attached to #{v.AttachedTo.Handle}";
            Host.Log(line);
        }
    }
}
