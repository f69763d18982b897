// Stands in for the game's script host: namespace GTA of its .NET API, shaped as the scripts call it.
// Entities are plain objects in the in-memory world of Host; what the scripts do to them is printed.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using GTA.Math;
using GTA.Native;

namespace GTA
{
    public abstract partial class Script
    {
        public event EventHandler Tick;
        public event KeyEventHandler KeyDown;
        public event KeyEventHandler KeyUp;
        public int Interval { get; set; }
        internal int LastTick = int.MinValue / 2;
        internal bool Aborted;

        // The host resumes the script once the game clock has advanced by ms.
        public static void Wait(int ms) => Host.GameTime += System.Math.Max(ms, 0);

        internal void OnTick() => Tick?.Invoke(this, EventArgs.Empty);
        internal void OnKeyDown(KeyEventArgs e) => KeyDown?.Invoke(this, e);
        internal void OnKeyUp(KeyEventArgs e) => KeyUp?.Invoke(this, e);
    }

    public static partial class Game
    {
        public static Player Player => Host.Player;
        public static int GameTime => Host.GameTime;

        // Answers with the next text queued by the runner's input command, or null (cancelled).
        public static string GetUserInput(int maxLength)
        {
            if (Host.UserInput.Count == 0) return null;
            string text = Host.UserInput.Dequeue();
            return text.Length > maxLength ? text.Substring(0, maxLength) : text;
        }
    }

    public static partial class UI
    {
        public static void ShowSubtitle(string message) => Host.Log("[subtitle] " + message);
        /// <summary>
        /// The duration is ignored here and the text is only printed; ScriptHookVDotNet shows the
        /// subtitle on screen for that many milliseconds.
        /// </summary>
        public static void ShowSubtitle(string message, int duration) => ShowSubtitle(message);
        /// <summary>
        /// Only prints and always gives 0 in this stub; ScriptHookVDotNet posts the notification on
        /// screen and returns its handle.
        /// </summary>
        public static int Notify(string message) { Host.Log("[notification] " + message); return 0; }
        /// <summary>
        /// The blinking flag is ignored here, whereas the game makes the notification flash.
        /// </summary>
        public static int Notify(string message, bool blinking) => Notify(message);
    }

    public static partial class World
    {
        public static TimeSpan CurrentDayTime
        {
            get => Host.DayTime;
            set
            {
                if (value.ToString(@"hh\:mm") != Host.DayTime.ToString(@"hh\:mm"))
                    Host.Log($"[world] time of day {value:hh\\:mm}");
                Host.DayTime = value;
            }
        }

        /// <summary>
        /// Creation never fails in this stub; ScriptHookVDotNet gives null when the model is not
        /// valid or does not load in time.
        /// </summary>
        public static Ped CreatePed(Model model, Vector3 position) => Created(new Ped(model, position));
        /// <summary>
        /// Always uses the one model named here, whereas the game picks a random ped model.
        /// </summary>
        public static Ped CreateRandomPed(Vector3 position) => Created(new Ped(new Model("a_m_y_random"), position));
        public static Vehicle CreateVehicle(Model model, Vector3 position) => Created(new Vehicle(model, position));

        static T Created<T>(T entity) where T : Entity
        {
            Host.Log($"[world] created {entity} at {entity.Position}");
            return entity;
        }

        public static Ped[] GetNearbyPeds(Ped ped, float radius) =>
            Host.Entities.OfType<Ped>().Where(p => p != ped && p.Position.DistanceTo(ped.Position) <= radius).ToArray();

        public static Vehicle[] GetNearbyVehicles(Ped ped, float radius) =>
            Host.Entities.OfType<Vehicle>().Where(v => v.Position.DistanceTo(ped.Position) <= radius).ToArray();

        public static int AddRelationshipGroup(string name) => Function.Joaat(name);

        public static float GetDistance(Vector3 a, Vector3 b) => a.DistanceTo(b);
    }

    public partial class Entity
    {
        public int Handle { get; }
        public Model Model { get; }
        public Vector3 Position { get; set; }
        public float Heading { get; set; }
        public Vector3 Velocity { get; set; }
        public int Health { get; set; } = 200;
        public bool IsVisible { get; set; } = true;

        internal Entity(Model model, Vector3 position)
        {
            Handle = Host.nextHandle++;
            Model = model;
            Position = position;
            Host.Entities.Add(this);
        }

        // Heading 0 faces north (+Y) and grows counter-clockwise, as in the game.
        public Vector3 ForwardVector
        {
            get
            {
                double h = Heading * System.Math.PI / 180;
                return new Vector3((float)-System.Math.Sin(h), (float)System.Math.Cos(h), 0);
            }
        }

        public Vector3 RightVector
        {
            get
            {
                double h = Heading * System.Math.PI / 180;
                return new Vector3((float)System.Math.Cos(h), (float)System.Math.Sin(h), 0);
            }
        }

        /// <summary>
        /// Adds the direction straight to Velocity; in the game the force goes through the physics
        /// engine.
        /// </summary>
        public void ApplyForce(Vector3 direction)
        {
            Velocity += direction;
            Host.Log($"[world] {this} pushed by {direction}");
        }

        /// <summary>
        /// Only prints and the entity stays in Host.Entities, whereas the game releases it to be
        /// cleaned up.
        /// </summary>
        public void MarkAsNoLongerNeeded() => Host.Log($"[world] {this} no longer needed");

        public static bool operator ==(Entity a, Entity b) => ReferenceEquals(a, b) || (a is object && b is object && a.Handle == b.Handle);
        public static bool operator !=(Entity a, Entity b) => !(a == b);
        public override bool Equals(object obj) => obj is Entity e && e.Handle == Handle;
        public override int GetHashCode() => Handle;
        public override string ToString() => $"{GetType().Name.ToLowerInvariant()} #{Handle} ({Model})";
    }

    public partial class Ped : Entity
    {
        public Tasks Task { get; }
        public WeaponCollection Weapons { get; }
        public int RelationshipGroup { get; set; }
        public Vehicle CurrentVehicle { get; internal set; }
        public bool BlockPermanentEvents { get; set; }
        public bool AlwaysKeepTask { get; set; }
        public DrivingStyle DrivingStyle { get; set; }
        public bool IsRagdoll { get; internal set; }
        public string CurrentTask { get; internal set; } = "";

        public Ped(Model model, Vector3 position) : base(model, position)
        {
            Task = new Tasks(this);
            Weapons = new WeaponCollection(this);
        }

        public bool IsInVehicle() => CurrentVehicle != null;
    }

    public partial class Vehicle : Entity
    {
        public Vehicle(Model model, Vector3 position) : base(model, position) { Health = 1000; }

        bool engineRunning;
        public bool EngineRunning
        {
            get => engineRunning;
            set { engineRunning = value; Host.Log($"[world] {this} engine {(value ? "on" : "off")}"); }
        }
    }

    public sealed partial class Player
    {
        public Ped Character { get; }
        internal Player(Ped character) { Character = character; }

        public bool IsAiming => Host.AimTarget != null;
        public int WantedLevel { get; set; }
        public bool IsTargetting(Entity entity) => entity != null && entity == Host.AimTarget;
    }

    public partial struct Model
    {
        public int Hash { get; }
        readonly string name;

        public Model(int hash) { Hash = hash; name = null; }
        public Model(string name) { Hash = Function.Joaat(name); this.name = name; }

        public static implicit operator Model(string name) => new Model(name);
        public override string ToString() => name ?? Hash.ToString(CultureInfo.InvariantCulture);
    }

    // The ped's current task is a line of text; entering and leaving vehicles happen at once.
    public partial class Tasks
    {
        readonly Ped ped;
        internal Tasks(Ped ped) { this.ped = ped; }

        internal void Set(string task)
        {
            ped.CurrentTask = task;
            Host.Log($"[world] {ped} task {task}");
        }

        public void ClearAllImmediately() => Set("none");
        public void TurnTo(Entity target) => Set($"turn to {target}");
        public void Cower(int duration) => Set($"cower {duration}");
        public void HandsUp(int duration) => Set($"hands up {duration}");
        public void FleeFrom(Ped ped) => Set($"flee from {ped}");
        public void GoTo(Vector3 position) => Set($"go to {position}");
        public void CruiseWithVehicle(Vehicle vehicle, float speed) => Set($"cruise with {vehicle} at {speed}");

        public void WarpIntoVehicle(Vehicle vehicle, VehicleSeat seat)
        {
            ped.CurrentVehicle = vehicle;
            ped.Position = vehicle.Position;
            Set($"warped into {vehicle} seat {seat}");
        }

        public void EnterVehicle(Vehicle vehicle, VehicleSeat seat)
        {
            ped.CurrentVehicle = vehicle;
            ped.Position = vehicle.Position;
            Set($"enter {vehicle} seat {seat}");
        }

        public void LeaveVehicle()
        {
            if (ped.CurrentVehicle != null) ped.Position = ped.CurrentVehicle.Position + ped.CurrentVehicle.RightVector * -2;
            ped.CurrentVehicle = null;
            Set("leave vehicle");
        }
    }

    public sealed partial class Weapon
    {
        public WeaponHash Hash { get; }
        internal Weapon(WeaponHash hash) { Hash = hash; }
        public override string ToString() => Hash.ToString();
    }

    public sealed partial class WeaponCollection
    {
        readonly Ped owner;
        readonly List<Weapon> carried = new List<Weapon>();
        internal WeaponCollection(Ped owner) { this.owner = owner; Current = new Weapon(WeaponHash.Unarmed); }

        public Weapon Current { get; private set; }
        public Weapon BestWeapon => carried.LastOrDefault() ?? new Weapon(WeaponHash.Unarmed);
        internal IEnumerable<Weapon> Carried => carried;

        internal void Give(WeaponHash hash, bool equipNow)
        {
            carried.Add(new Weapon(hash));
            if (equipNow) Current = carried.Last();
        }

        /// <summary>
        /// equipNow is ignored here and a carried weapon is always made current.
        /// </summary>
        public bool Select(WeaponHash hash, bool equipNow)
        {
            var weapon = carried.FirstOrDefault(w => w.Hash == hash);
            if (weapon == null) return false;
            Current = weapon;
            Host.Log($"[world] {owner} draws {hash}");
            return true;
        }

        public void Drop()
        {
            if (Current.Hash == WeaponHash.Unarmed) return;
            carried.Remove(Current);
            Host.Log($"[world] {owner} drops {Current}");
            Current = new Weapon(WeaponHash.Unarmed);
        }
    }

    // Reads the real INI file; section and key names are matched without regard to case.
    public sealed partial class ScriptSettings
    {
        readonly Dictionary<string, string> values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public static ScriptSettings Load(string filename)
        {
            var settings = new ScriptSettings();
            string path = Kernel32.MapPath(filename);
            if (!File.Exists(path)) return settings;
            string section = "";
            foreach (string raw in File.ReadAllLines(path))
            {
                string line = raw.Trim();
                if (line.StartsWith("[") && line.EndsWith("]")) section = line.Substring(1, line.Length - 2).Trim();
                else if (line.Contains("=") && !line.StartsWith(";"))
                    settings.values[section + "\n" + line.Substring(0, line.IndexOf('=')).Trim()] = line.Substring(line.IndexOf('=') + 1).Trim();
            }
            return settings;
        }

        public T GetValue<T>(string section, string name, T defaultValue)
        {
            if (!values.TryGetValue(section + "\n" + name, out string text)) return defaultValue;
            try { return (T)TypeDescriptor.GetConverter(typeof(T)).ConvertFromInvariantString(text); }
            catch (Exception) { return defaultValue; }
        }
    }

    public enum VehicleSeat { Driver = -1 }

    public enum DrivingStyle { }
}
